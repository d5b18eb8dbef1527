/*
 * Serves the latest sensor readings for the LoRa nodes in one group, choosing the readings by
 * their diagnostic sequence numbers. It selects the group's LoRa node IDs, then takes a window of
 * their newest Diagnostic rows. Group 0 returns each node's newest reading. Other groups return
 * the newest rows if they already share one sequence across all nodes. Otherwise they fall back to
 * the highest sequence that every node reported within the window.
 */
using System;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;

using System.Net;
using System.Net.Http;
using System.Web.Http;

using PelvaRen.Models;
using PelvaRen.Dtos;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        public async Task<IHttpActionResult> GetLoRaTALVITRANodeData(int group_id)
        {
            // The group number is shifted into bits 8 and up, so group 3 gives 768. Nodes match
            // when their NodeID masked with Utility.GROUP_PART equals this value.
            int partId = group_id << 8;
            var nodesLoRa = await db.NodeSettings.Where(o => o.NodeDetail.Contains("LoRa") &&
                        (o.NodeID & Utility.GROUP_PART) == partId).Select(c => c.NodeID).ToListAsync();
            if (nodesLoRa == null || nodesLoRa.Count == 0) { return NotFound(); }
            // This query is deferred and runs again at each later use. With 4 nodes the window
            // holds the newest 39 rows, newest first.
            var diagnosticLatest = db.Diagnostic.Where(o => nodesLoRa.Contains(o.NodeID)).OrderByDescending(o => o.Timestamp).Take(10 * nodesLoRa.Count - 1);
            if (!diagnosticLatest.Any()) { return Content(HttpStatusCode.BadRequest, "No data"); }

            // Group 0 skips the sequence check. Each node gets its newest row within the window,
            // joined to readings on node and timestamp.
            if (group_id == 0)
            {
                //Routine for group ID = 0;
                var check1 = diagnosticLatest.Where(c => c.Timestamp == diagnosticLatest.Where(d => d.NodeID == c.NodeID).Max(d => d.Timestamp));
                var joinResult = db.Readings_EngValue.Join(check1, r => new { r.NodeID, r.Timestamp }, d => new { d.NodeID, d.Timestamp },
                        (r, d) => new { Readings_EngValue = r, Diagnostic = d }).Where(c => c.Diagnostic.Timestamp == c.Readings_EngValue.Timestamp).OrderBy(c => c.Readings_EngValue.Description);
                var nodeReadings = joinResult.Select(o => new TALVITRALoRaNodeDataDto { TimeStamp = o.Readings_EngValue.Timestamp, NodeID = o.Readings_EngValue.NodeID, Reading = o.Readings_EngValue.Reading, Sequence = o.Diagnostic.Sequence });
                return Ok(nodeReadings);

            }

            // These are the N newest rows in the window, where N is the node count.
            var latest = diagnosticLatest.Take(nodesLoRa.Count);
            int diffNodeCount = latest.GroupBy(c => c.NodeID).Select(c => c.Key).Count();
            int diffSequenceCount = latest.GroupBy(c => c.Sequence).Select(c => c.Key).Count();
            // The readings count as synced only when those N rows come from N distinct nodes and
            // carry a single sequence. For example, with 3 nodes, (A,7),(B,7),(C,7) passes, while
            // (A,8),(A,7),(B,7) does not.
            if (diffNodeCount == nodesLoRa.Count && diffSequenceCount == 1)
            {
                //readings are synced.

                var joinResult = db.Readings_EngValue.Join(latest, r => new { r.NodeID, r.Timestamp }, d => new { d.NodeID, d.Timestamp },
                        (r, d) => new { Readings_EngValue = r, Diagnostic = d }).OrderBy(c => c.Readings_EngValue.Description);

                var nodeReadings = joinResult.Select(o => new TALVITRALoRaNodeDataDto
                {
                    TimeStamp = o.Readings_EngValue.Timestamp,
                    NodeID = o.Readings_EngValue.NodeID,
                    Reading = o.Readings_EngValue.Reading,
                    Sequence = o.Diagnostic.Sequence
                });
                return Ok(nodeReadings);
            }
            // Take only the latest synced sequence.
            var group = diagnosticLatest.GroupBy(e => new { e.Sequence, e.NodeID }).Select(f => new
            {
                f.Key.Sequence,
                f.Key.NodeID
            }).GroupBy(d => d.Sequence)
            .Select(g => new
            {
                Sequence = g.Key,
                NodeCount = g.Count()
            }).Where(g => g.NodeCount == nodesLoRa.Count).Select(h => h.Sequence).Max();

            // The value is null when no sequence in the window was reported by every node.
            if (!group.HasValue) { return NotFound(); }

            int nodeCount = diagnosticLatest.Where(c => c.Sequence == group).GroupBy(c => c.NodeID).Select(c => c.Key).Count();
            if (nodeCount < nodesLoRa.Count) { return NotFound(); }
            
            // For each node, this keeps its newest row that carries the chosen sequence.
            var latestSyncedSequence = diagnosticLatest.Where(c => c.Sequence == group && c.Timestamp == diagnosticLatest.Where(d => d.NodeID == c.NodeID && d.Sequence == group).Max(d => d.Timestamp));
            // Calling ToList runs the query here. Fewer rows than nodes gives a 400 response.
            if (latestSyncedSequence.ToList().Count < nodesLoRa.Count) { return Content(HttpStatusCode.BadRequest, "No synced sequence data"); }


            // Unlike the other branches, this result is ordered by NodeID.
            var joinResultSynced = db.Readings_EngValue.Join(latestSyncedSequence, r => new { r.NodeID, r.Timestamp }, d => new { d.NodeID, d.Timestamp },
                    (r, d) => new { Readings_EngValue = r, Diagnostic = d }).Where(c => c.Diagnostic.Sequence == group).OrderBy(c => c.Readings_EngValue.NodeID);

            var nodeReadingSynced = joinResultSynced.Select(o => new TALVITRALoRaNodeDataDto
            {
                TimeStamp = o.Readings_EngValue.Timestamp,
                NodeID = o.Readings_EngValue.NodeID,
                Reading = o.Readings_EngValue.Reading,
                Sequence = o.Diagnostic.Sequence
            });
            return Ok(nodeReadingSynced);
        }
    }
}
