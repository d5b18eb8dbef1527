/*
 * Returns, for every node configured in LoRa mode, its newest engineering reading merged with the
 * diagnostic row stamped at the same moment. The node list is loaded first, and the rest stays one
 * database query until it is tested and returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Entity;
using System.Web.Http;
using System.Threading.Tasks;
using PelvaRen.Models;
using PelvaRen.Dtos;
using System.Net;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        /// <summary>
        /// Nodes qualify only when NodeDetail contains both "LoRa" and "Mode"; if none do, the
        /// result is 404.
        /// </summary>
        public async Task<IHttpActionResult> GetTALVITRALoRaDataTest()
        {
            //	elenco NodeID in modalità LoRa
            List<int> nodesLoRa = await db.NodeSettings.Where(o => o.NodeDetail.Contains("LoRa") && o.NodeDetail.Contains("Mode")).Select(c => c.NodeID).ToListAsync();
            if (nodesLoRa == null || nodesLoRa.Count == 0)
                return NotFound();

            //	estrazione dei dati LoRa da Readings_EngValue con timestamp più recente per ognuno dei dispositivi LoRa
            var readings = db.Readings_EngValue.Where(o => nodesLoRa.Contains(o.NodeID)).
                GroupBy(c => c.NodeID).Select(o => new { NodeID = o.Key, MaxTimeStamp = o.Max(c => c.Timestamp) });
            // Joining back on NodeID and the maximum Timestamp keeps only the newest rows:
            // readings at 10:00 and 10:05 for node 5 leave the 10:05 row, and tied timestamps keep
            // both.
            var readLast = readings.Join(db.Readings_EngValue, m => new { m.NodeID, Timestamp = m.MaxTimeStamp }, r => new { r.NodeID, r.Timestamp }, (m, r) => new { m, r });

            //	estrazione dei dati LoRa da Diagnostic corrispondenti a quelli di Readings_EngValue
            var latest = readLast.Join(db.Diagnostic, x => new { x.r.NodeID, x.r.Timestamp }, d => new { d.NodeID, d.Timestamp },
                (x, d) => new { x, d }).OrderBy(c => c.x.r.NodeID);

            //	combina i dati ottenuti col modello specifico per dispositivi LoRa
            var combined = from x in latest
                           select new TALVITRALoRaNodeDataExtendedDto()
                           {
                               // Sequence comes from Diagnostic; everything else comes from the
                               // reading.
                               TimeStamp = x.x.r.Timestamp,
                               NodeID = x.x.r.NodeID,
                               Reading = x.x.r.Reading,
                               Sequence = x.d.Sequence,
                               DetailInfo = x.x.r.NodeDetail
                           };

            // The diagnostic join is inner, so nodes lacking a matching diagnostic row drop out,
            // and if none remain the result is 400 rather than 404.
            if (!combined.Any())
                return Content(HttpStatusCode.BadRequest, "No data");

            return Ok(combined);
        }
    }
}
