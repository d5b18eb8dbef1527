/*
 * Returns the engineering readings of every LoRa node in one node group, taken from a single
 * diagnostic sequence that all of those nodes reported. It finds the group's nodes in the settings
 * and reads a window of their newest diagnostics. If the newest rows already come one from each
 * node with one shared sequence, it joins those rows to the readings directly. Otherwise it picks
 * the highest sequence number seen from every node and uses each node's latest diagnostic at that
 * sequence.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Web.Http;
using PelvaRen.Dtos;
using PelvaRen.Models;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        public async Task<IHttpActionResult> GetLatestTALVITRALoRaNodeDataList(int node_id)
        {
            // Shifts node_id left 8 bits and masks it with Utility.NODE_ONLY_PART, then ORs in
            // node_id's low byte, so node_id 3 gives (768 & mask) | 3.
            int partial_id = ((node_id << 8) & Utility.NODE_ONLY_PART) | (node_id & 255);

            // Keeps only nodes whose detail text contains both "LoRa" and "Mode" and whose masked
            // ID equals partial_id.
            List<int> nodesLoRa = await db.NodeSettings
                .Where(o => o.NodeDetail.Contains("LoRa") && o.NodeDetail.Contains("Mode") && (o.NodeID & Utility.NODE_ONLY_PART) == partial_id)
                .Select(c => c.NodeID)
                .ToListAsync();

            if (nodesLoRa == null || nodesLoRa.Count == 0)
            {
                return NotFound();
            }

            // This query is deferred and runs again at each later use; with 3 nodes it reads up to
            // the 29 newest rows.
            IQueryable<Diagnostic> diagnosticLatest = db.Diagnostic
                .Where(o => nodesLoRa.Contains(o.NodeID))
                .OrderByDescending(o => o.Timestamp)
                .Take(nodesLoRa.Count * 10 - 1);

            if (!diagnosticLatest.Any())
            {
                return Content(HttpStatusCode.BadRequest, "No data");
            }

            // Fast path: with 3 nodes, the newest 3 rows must come from 3 distinct nodes and share
            // one sequence.
            IQueryable<Diagnostic> latestDiagnosticSet2 = diagnosticLatest.Take(nodesLoRa.Count);
            int num2 = latestDiagnosticSet2.GroupBy(c => c.NodeID).Select(c => c.Key).Count();
            int num3 = latestDiagnosticSet2.GroupBy(c => c.Sequence).Select(c => c.Key).Count();

            if (num2 == nodesLoRa.Count && num3 == 1)
            {
                // Readings are matched to diagnostics on both NodeID and Timestamp, so only
                // readings stored at a diagnostic's exact time are returned.
                IQueryable<TALVITRALoRaNodeDataExtendedDto> dtos2 = db.Readings_EngValue
                    .Join(latestDiagnosticSet2,
                        r => new { NodeID = r.NodeID, Timestamp = r.Timestamp },
                        d => new { NodeID = d.NodeID, Timestamp = d.Timestamp },
                        (r, d) => new { Readings_EngValue = r, Diagnostic = d })
                    .OrderBy(c => c.Readings_EngValue.NodeID)
                    .Select(o => new TALVITRALoRaNodeDataExtendedDto
                    {
                        TimeStamp = o.Readings_EngValue.Timestamp,
                        NodeID = o.Readings_EngValue.NodeID,
                        Reading = o.Readings_EngValue.Reading,
                        Sequence = o.Diagnostic.Sequence,
                        DetailInfo = o.Readings_EngValue.NodeDetail
                    });
                return Ok(dtos2);
            }

            // Counts distinct nodes per sequence, keeps sequences reported by all nodes, and takes
            // the largest sequence number; Max yields null when none qualifies.
            byte? sequenceMax = diagnosticLatest
                .GroupBy(c => new { Sequence = c.Sequence, NodeID = c.NodeID })
                .Select(d => new { Sequence = d.Key.Sequence, NodeID = d.Key.NodeID })
                .GroupBy(e => e.Sequence)
                .Select(f => new { Sequence = f.Key, NodeCount = f.Count() })
                .Where(g => g.NodeCount == nodesLoRa.Count)
                .Max(h => h.Sequence);

            if (!sequenceMax.HasValue)
            {
                return NotFound();
            }

            if (diagnosticLatest.Where(c => c.Sequence == sequenceMax).GroupBy(c => c.NodeID).Select(c => c.Key).Count() < nodesLoRa.Count)
            {
                return NotFound();
            }

            // For each node, keeps only its newest diagnostic row at the chosen sequence, found by
            // a correlated maximum over the same window.
            IQueryable<Diagnostic> latestDiagnosticSet = diagnosticLatest
                .Where(c => c.Sequence == sequenceMax && c.Timestamp == diagnosticLatest.Where(d => d.NodeID == c.NodeID && d.Sequence == sequenceMax).Max(d => d.Timestamp));

            // ToList runs the query here so that the rows can be counted.
            if (latestDiagnosticSet.ToList().Count < nodesLoRa.Count)
            {
                return Content(HttpStatusCode.BadRequest, "No synced sequence data");
            }

            IQueryable<TALVITRALoRaNodeDataExtendedDto> dtos = db.Readings_EngValue
                .Join(latestDiagnosticSet,
                    r => new { NodeID = r.NodeID, Timestamp = r.Timestamp },
                    d => new { NodeID = d.NodeID, Timestamp = d.Timestamp },
                    (r, d) => new { Readings_EngValue = r, Diagnostic = d })
                .Where(c => c.Diagnostic.Sequence == sequenceMax)
                .OrderBy(c => c.Readings_EngValue.NodeID)
                .Select(o => new TALVITRALoRaNodeDataExtendedDto
                {
                    TimeStamp = o.Readings_EngValue.Timestamp,
                    NodeID = o.Readings_EngValue.NodeID,
                    Reading = o.Readings_EngValue.Reading,
                    Sequence = o.Diagnostic.Sequence,
                    DetailInfo = o.Readings_EngValue.NodeDetail
                });
            return Ok(dtos);
        }
    }
}
