/*
 * Looks up LoRa node readings for one group and node within a time range. It first confirms a
 * matching LoRa reading exists, returning not-found otherwise, then returns time-ordered readings
 * paired with diagnostic sequence numbers.
 */
using System;
using System.Data.Entity;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Description;
using PelvaRen.Dtos;
using PelvaRen.Models;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {

        [ResponseType(typeof(TALVITRALoRaNodeDataDto))]
        [NonAction]
        public async System.Threading.Tasks.Task<IHttpActionResult> GetTALVITRALoRaNodeData(DateTime startDateTime, DateTime endDateTime, int group_id, int node_id)
        {
            // Group goes in the high bits and node in the low eight, so group 3, node 5 gives 773.
            int part_id = group_id << 8 | node_id;

            // Masking NodeID keeps only the group and node bits before comparing with part_id.
            Readings_EngValue WGRLRNodeData = await db.Readings_EngValue.Where(o => o.NodeDetail.Contains("LoRa") && (o.NodeID & Dtos.Utility.GROUP_NODE_PART) == part_id)
                .FirstOrDefaultAsync();

            if (WGRLRNodeData == null)
            {
                return NotFound();
            }

            // The join keeps only readings with a diagnostic row at the same NodeID and Timestamp;
            // both range bounds are inclusive.
            var LQandRData = db.Readings_EngValue
                .Join(db.Diagnostic, r => new { r.NodeID, r.Timestamp }, d => new { d.NodeID, d.Timestamp }, (r, d) => new { Readings_EngValue = r, Diagnostic = d }) 
                .Where(c => c.Readings_EngValue.NodeDetail.Contains("LoRa") && (c.Readings_EngValue.NodeID & Dtos.Utility.GROUP_NODE_PART) == part_id && c.Readings_EngValue.Timestamp >= startDateTime && c.Readings_EngValue.Timestamp <= endDateTime)
                .OrderBy(c => c.Readings_EngValue.Timestamp)
                .Select(o =>
                new Dtos.TALVITRALoRaNodeDataDto
                {
                    TimeStamp = o.Readings_EngValue.Timestamp,
                    NodeID = o.Readings_EngValue.NodeID,
                    Reading = o.Readings_EngValue.Reading,
                    Sequence = o.Diagnostic.Sequence
                });


            // The query is not run here; it runs when the response is serialized.
            return Ok(LQandRData);
        }
    }
}
