/*
 * Returns, as a web API query, the LoRa node readings in a time window, each joined with the node
 * status and diagnostic rows stored for the same node at the exact same timestamp. The query is
 * built here but runs only when enumerated.
 */
using System;
using System.Linq;
using System.Web.Http;
using PelvaRen.Models;
using PelvaRen.Dtos;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        // GET api/LoRaNodeHealthCheckData/start date/end date
        [Route("api/LoRaNodeHealthCheckData/{startDateTime}/{endDateTime}")]
        public IQueryable<TALVITRALoRaNodeDataHealthCheckDto> GetHealthCheckReadings_EngValue(DateTime startDateTime, DateTime endDateTime)
        {
            // Both joins are inner, so a reading with no matching status or diagnostic row is
            // dropped, and duplicate matches repeat the reading. Both window bounds are inclusive.
            var result = (from r in db.Readings_EngValue
                          join s in db.Node_Status_and_Health on new { r.NodeID, r.Timestamp } equals new { s.NodeID, Timestamp = s.TimeStamp }
                          join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                          where r.NodeDetail.Contains("LoRa") && r.Timestamp >= startDateTime && r.Timestamp <= endDateTime
                          orderby r.Timestamp
                          select new TALVITRALoRaNodeDataHealthCheckDto()
                          {
                              // RSSI takes only the diagnostic's RSSI0 column.
                              TimeStampEx = r.Timestamp,
                              NodeID = r.NodeID,
                              Reading_Double = r.Reading,
                              BatteryStatus = s.BatteryStatus,
                              Above_UCL = r.Above_UCL,
                              Below_LCL = r.Below_LCL,
                              DetailInfo = r.NodeDetail,
                              RSSI = d.RSSI0,
                              Errors = s.Errors
                          });

            // Nothing has been read from the database yet.
            return result;
        }

    }
}
