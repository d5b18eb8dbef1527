/*
 * Serves a GET that returns a LoRa node's engineering reading paired with the sequence number from
 * that node's newest diagnostic record. It finds the newest matching diagnostic, then looks for a
 * LoRa reading with exactly that timestamp, and answers 404 if either lookup finds nothing.
 */
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using System.Web.Http;
using PelvaRen.Dtos;
using PelvaRen.Models;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        [Route("TALVITRALoRaNodeData/{group_id}/{node_id}")]
        public async Task<IHttpActionResult> Get(int group_id, int node_id)
        {
            // Group goes above the low 8 bits and node goes in them, e.g. group 3, node 5 gives
            // 0x305 = 773; NodeIDs are masked before comparing against this.
            var part_id = (group_id << 8) | node_id;

            //Get the latest Diagnostics record for the specific node_id and group_id
            var latestDiagnostic = await db.Diagnostic.Where(o => (o.NodeID & Utility.GROUP_NODE_PART) == part_id)
                                                      .OrderByDescending(o => o.Timestamp).FirstOrDefaultAsync();
            if (latestDiagnostic == null)
                return NotFound();

            //Get the latest engineering reading for the LoRa node
            var reading = await db.Readings_EngValue.Where(o => o.NodeDetail.Contains("LoRa") && (o.NodeID & Utility.GROUP_NODE_PART) == part_id && o.Timestamp == latestDiagnostic.Timestamp)
                                                        .FirstOrDefaultAsync();
            // A reading only matches on the diagnostic's exact timestamp, so older readings never
            // stand in and their absence gives 404.
            if (reading == null)
                return NotFound();

            // Sequence comes from the diagnostic, while every other field comes from the reading.
            var dto = new TALVITRALoRaNodeDataDto
            {
                TimeStamp = reading.Timestamp,
                NodeID = reading.NodeID,
                Reading = reading.Reading,
                Sequence = latestDiagnostic.Sequence
            };
            return Ok(dto);
        }
    }
}
