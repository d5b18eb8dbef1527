/*
 * Serves two Web API POST actions with LoRa network data for one node group, both reading through
 * the shared db context. Each shifts group_id left eight bits into a part id and keeps only rows
 * whose NodeID, masked with Utility.GROUP_PART, equals it and whose NodeDetail contains "LoRa".
 * Post pairs each matching reading with the Diagnostic row that has the same NodeID and Timestamp
 * inside the date range, sorted by time. PostAirTime finds the group's LoRa nodes, takes each
 * node's newest Diagnostic row, and reports the highest Sequence among them.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Description;
using PelvaRen.Dtos;
using PelvaRen.Models;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        /// <summary>
        /// A POST action to return LoRa heartbeat data response object in a Task wrapper.
        /// </summary>
        public async Task<IHttpActionResult> Post(DateTime startDateTime, DateTime endDateTime, int group_id)
        {
            // The group sits above the low eight bits of a node ID, so group 3 gives part_id 768
            // (3 × 256) for the masked comparison.
            int part_id = group_id << 8;

            // grab the first applicable reading
            Readings_EngValue readings_EngValue = await db.Readings_EngValue
                .Where(o => o.NodeDetail.Contains("LoRa") && ((o.NodeID & Utility.GROUP_PART) == part_id))
                .FirstOrDefaultAsync();

            // The fetched reading is used only as an existence check: a group with no LoRa
            // readings at all gets 404 before the join is built, whatever the date range.
            if (readings_EngValue == null)
                return NotFound();

            // join 'readings_EngValue' and middle node's 'diagnostic' data on basis of 'NodeID' and 'Timestamp'
            var readingsDiagnostic = db.Readings_EngValue.Join(db.Diagnostic,
                r => new { r.NodeID, r.Timestamp },
                d => new { d.NodeID, d.Timestamp },
                (r, d) => new { Readings_EngValue = r, Diagnostic = d })
                .Where(c => c.Readings_EngValue.NodeDetail.Contains("LoRa") &&
                    ((c.Readings_EngValue.NodeID & Utility.GROUP_PART) == part_id) && // fiter by project and LoRa network data
                    c.Readings_EngValue.Timestamp >= startDateTime &&
                    c.Readings_EngValue.Timestamp <= endDateTime)
                .OrderBy(c => c.Readings_EngValue.Timestamp);

            // assign DTO props to 'readingsDiagnostic' inner prop values into response
            IQueryable<TALVITRALoRaNodeDataDto> response = readingsDiagnostic.Select(o => new TALVITRALoRaNodeDataDto()
            {
                TimeStamp = o.Readings_EngValue.Timestamp,
                NodeID = o.Readings_EngValue.NodeID,
                Reading = o.Readings_EngValue.Reading,
                Sequence = o.Diagnostic.Sequence
            });

            // The response is still an unexecuted query, so the join only runs when the result is
            // enumerated for serialization.
            return Ok(response);
        }

        /// <summary>
        /// A POST action to return a airtime utilization for a node.
        /// </summary>
        public async Task<IHttpActionResult> PostAirTime(int group_id)
        {
            // For example, group 5 gives 1280.
            int part_id = group_id << 8; // convert group ID to equivalent part id

            // Stays null when the group has no LoRa nodes.
            IQueryable<Diagnostic> diagnosticLatest = null;
            // Stays null too in that case, so the client gets 200 with a null SequenceMax, unlike
            // Post, which returns 404.
            byte? sequenceMax = null;

            // filter list of applicable node IDs to those with LoRa data in the database
            List<int> nodesLoRa = await db.Readings_EngValue
                .Where(o => o.NodeDetail.Contains("LoRa") && ((o.NodeID & Utility.GROUP_PART) == part_id))
                .Select(o => o.NodeID)
                .Distinct()
                .ToListAsync();

            // only proceed if there is indeed LoRa node data
            if (nodesLoRa.Count > 0)
            {
                // get the most recent Diagnostic records of interest (filter by node IDs with LoRa data)
                diagnosticLatest = db.Diagnostic.Where(o => (o.NodeID & Utility.GROUP_PART) == part_id && nodesLoRa.Contains(o.NodeID))
                .GroupBy(o => o.NodeID).Select(o => o.OrderByDescending(p => p.Timestamp).FirstOrDefault());

                // Running Max executes the grouped query. Each node contributes only its newest
                // Diagnostic row, so nodes with Sequence 4 and 9 yield 9.
                sequenceMax = diagnosticLatest.Max(o => o.Sequence);
            }

            // return the response object
            return Ok(new DiagnosticsDto()
            {
                SequenceMax = sequenceMax
            });
        }
    }
}
