/*
 * Serves LoRa node readings from the db context: one node's latest reading paired with its
 * diagnostic sequence, every volume reading joined with its health status, and one node's readings
 * between two times. The single-node queries pack two ids into one key and compare it with NodeID
 * masked by Utility.SUB_NODE_PART, so bits of NodeID outside that mask do not affect a match.
 */
using System;
using System.Data.Entity;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Description;
using System.Web.Http.Cors;
using PelvaRen.Models;
using PelvaRen.Dtos;
using System.Threading.Tasks;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        async Task<IHttpActionResult> GetTALVITRALatestReadings(int sub_id, int node_id)
        {
            // Packs the sub id above the node id; for example, sub_id 1 and node_id 5 give 16389,
            // which the next line shifts to 4195584 before masking.
            int part_id = sub_id << 14 | node_id;
            // Only the bits inside SUB_NODE_PART survive the shift, and the low byte of node_id is
            // ORed back in so the key can be compared with masked NodeID values.
            part_id = (part_id << 8 & Utility.SUB_NODE_PART) | (node_id & 0xFF);

            Diagnostic latestDiagnostic = null;

            // The newest diagnostic fixes the timestamp the reading must share, and without one
            // the method returns NotFound.
            latestDiagnostic = await db.Diagnostic.Where(o => (o.NodeID & Utility.SUB_NODE_PART) == part_id)
                                                        .OrderByDescending(o => o.Timestamp)
                                                        .FirstOrDefaultAsync();

            if (latestDiagnostic == null)
                return NotFound();

            Readings_EngValue entity = null;

            // Requires an exact timestamp match, so if no LoRa Mode reading was stored at the
            // latest diagnostic's instant, the result is NotFound.
            entity = await db.Readings_EngValue.Where(o => o.NodeDetail.Contains("LoRa")
                                                        && o.NodeDetail.Contains("Mode")
                                                        && (o.NodeID & Utility.SUB_NODE_PART) == part_id
                                                        && o.Timestamp == latestDiagnostic.Timestamp)
                                                        .FirstOrDefaultAsync();

            if (entity == null)
                return NotFound();

            var dto = new TALVITRALoRaNodeDataExtendedDto();
            dto.TimeStamp = entity.Timestamp;
            dto.NodeID = entity.NodeID;
            dto.Reading = entity.Reading;
            // Sequence comes from the diagnostic because the reading entity supplies none here.
            dto.Sequence = latestDiagnostic.Sequence;
            dto.DetailInfo = entity.NodeDetail;
            return Ok(dto);
        }

        async Task<IHttpActionResult> GetTALVITRALatestReadingsAll()
        {
            // The join yields one row per reading and health report pair sharing a NodeID, so a
            // node with several reports appears several times.
            var readings = await (from a in db.Readings_EngValue
                                  join b in db.Health_Report
                                  on a.NodeID equals b.NodeID
                                  where a.NodeDetail.Contains("LoRa")
                                  && a.NodeDetail.Contains("Mode")
                                  && a.NodeDetail.Contains("Volume")
                                  select new TALVITRALoRaNodeDataHealthCheckDto
                                  {
                                      // Sequence is fixed at 0 in this list because no diagnostic
                                      // is looked up.
                                      NodeID = a.NodeID,
                                      NodeName = a.NodeDetail,
                                      Reading = a.Reading,
                                      TimeStamp = a.Timestamp,
                                      Health = b.Status,
                                      Sequence =  0
                                  }
                                  ).ToListAsync();

            if (readings == null)
                return NotFound();

            return Ok(readings);
        }

        async Task<IHttpActionResult> GetTALVITRAReadingsTimeSeries(DateTime startDateTime, DateTime endDateTime, int group_id, int node_id)
        {
            // Builds the same key as the latest-reading lookup, with group_id in the sub id's
            // place.
            int part_id = group_id << 14 | node_id;
            part_id = (part_id << 8 & Utility.SUB_NODE_PART) | (node_id & 0xFF);

            // Both time bounds are inclusive, and rows come back oldest first as entities rather
            // than DTOs.
            var readings = await db.Readings_EngValue.Where(o => o.NodeDetail.Contains("LoRa")
                                           && o.NodeDetail.Contains("Mode")
                                           && (o.NodeID & Utility.SUB_NODE_PART) == part_id
                                           && o.Timestamp >= startDateTime
                                           && o.Timestamp <= endDateTime)
                                    .OrderBy(o => o.Timestamp)
                                    .ToListAsync();

            if (readings == null)
                return NotFound();

            return Ok(readings);
        }
    }
}
