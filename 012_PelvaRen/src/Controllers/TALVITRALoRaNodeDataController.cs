/*
 * Serves Web API GET routes that read LoRa node readings joined with their diagnostic rows, plus
 * one route that reports gateway, service and network health. Each reading route builds an Entity
 * Framework query over db.Readings_EngValue and joins db.Diagnostic on the same node and
 * timestamp. It keeps only rows whose NodeDetail contains "LoRa" and projects them to
 * TALVITRALoRaNodeDataExtendedDto or to a smaller health-check DTO. The queries are returned as
 * IQueryable, so the database work runs when the response is serialized, not inside the action.
 * The "Latest" routes take their cut-off from a nested query for the newest timestamp, and the
 * health route runs GatewayCheck, ServiceCheck and PingCheck on a pool thread before it answers.
 */
using System;
using System.Data.Entity;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Description;
using PelvaRen.Models;
using PelvaRen.Dtos;
using System.ServiceProcess;
using System.Threading.Tasks;
using System.Collections.Concurrent;
using System.Net.NetworkInformation;

/*
*   Function Purpose : To get TALVITRA Node Data
*/

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        //GET: api/LoRaNodeData/1514782256/1515388283
        [Route("api/LoRaNodeData/{startDateTime}/{endDateTime}")]
        public IQueryable<TALVITRALoRaNodeDataExtendedDto> GetReadings_EngValue(DateTime startDateTime, DateTime endDateTime)
        {
            // The join key is the pair of NodeID and Timestamp. A reading with no Diagnostic row
            // at the same node and instant is dropped, and a reading matched by two Diagnostic
            // rows appears twice. Both date bounds are inclusive, and rows come out oldest first.
            var readings_EngValueList = from r in db.Readings_EngValue
                                        join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                                        where (r.NodeDetail.Contains("LoRa")) && (r.Timestamp >= startDateTime && r.Timestamp <= endDateTime)
                                        orderby r.Timestamp
                                        select new {
                                            // Both whole entities are carried forward so the
                                            // projection below can take fields from each side of
                                            // the join.
                                            Readings_EngValue = r,
                                            Diagnostic = d
                                        };


            // Sequence is the only field taken from the Diagnostic side; the timestamp, node id,
            // reading and detail all come from the reading row.
            return readings_EngValueList.Select(o => new TALVITRALoRaNodeDataExtendedDto
            {
                TimeStamp = o.Readings_EngValue.Timestamp,
                NodeID = o.Readings_EngValue.NodeID,
                Reading = o.Readings_EngValue.Reading,
                Sequence = o.Diagnostic.Sequence,
                DetailInfo = o.Readings_EngValue.NodeDetail
            });
        }

        //GET: api/LoRaNodeExtendedData/1514782256/1515388283
        [Route("api/LoRaNodeExtendedData/{startDateTime}/{endDateTime}")]
        public IQueryable<TALVITRALoRaNodeDataExtendedDto> GetExtendedReadings_EngValue(DateTime startDateTime, DateTime endDateTime)
        {
            // Builds the same join, filter and ascending order as the api/LoRaNodeData route, so
            // both routes return identical rows for the same range.
            var readings_EngValueList = from r in db.Readings_EngValue
                                        join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                                        where (r.NodeDetail.Contains("LoRa")) && (r.Timestamp >= startDateTime && r.Timestamp <= endDateTime)
                                        orderby r.Timestamp
                                        select new
                                        {
                                            Readings_EngValue = r,
                                            Diagnostic = d
                                        };

            // Projecting after the orderby keeps the ascending timestamp order in the translated
            // query.
            return readings_EngValueList.Select(o => new TALVITRALoRaNodeDataExtendedDto
                                        {
                                            TimeStamp = o.Readings_EngValue.Timestamp,
                                            NodeID = o.Readings_EngValue.NodeID,
                                            Reading = o.Readings_EngValue.Reading,
                                            Sequence = o.Diagnostic.Sequence,
                                            DetailInfo = o.Readings_EngValue.NodeDetail
                                        });
        }

        //GET api/LoRaNodeExtendedData/1000/2/1531785030/1531871430
        [ResponseType(typeof(TALVITRALoRaNodeDataExtendedDto))]
        [Route("api/LoRaNodeExtendedData/{node_id}/{sub_id}/{startDateTime}/{endDateTime}")]
        public async Task<IHttpActionResult> GetExtendedReadings_EngValue(int node_id, int sub_id, DateTime startDateTime, DateTime endDateTime)
        {
            // Builds the text that a matching NodeDetail must contain; for sub_id 2 this is "IO2".
            // Contains is a substring test, so a detail holding "IO21" also passes for sub_id 2.
            var readings_EngValueList_Detail_Content = "IO" + sub_id.ToString();

            // Narrows the range query to one node and one sub id, and orders the rows newest
            // first, the reverse of the two unfiltered range routes.
            IQueryable<TALVITRALoRaNodeDataExtendedDto> result = from r in db.Readings_EngValue
                                                            join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                                                            where (r.NodeDetail.Contains("LoRa")) &&
                                                                (r.NodeID == node_id) &&
                                                                (r.NodeDetail.Contains(readings_EngValueList_Detail_Content)) &&
                                                                (r.Timestamp >= startDateTime && r.Timestamp <= endDateTime)
                                                            orderby r.Timestamp descending
                                                            select new TALVITRALoRaNodeDataExtendedDto
                                                            {
                                                                // Projecting straight into the DTO inside the query
                                                                // lets the database return only these five columns
                                                                // instead of whole entities.
                                                                TimeStamp = r.Timestamp,
                                                                NodeID = r.NodeID,
                                                                Reading = r.Reading,
                                                                Sequence = d.Sequence,
                                                                DetailInfo = r.NodeDetail
                                                            };

            //If not found
            if (result == null)
            {
                return NotFound();
            }

            // The query has not run yet. Web API enumerates it when it writes the response body,
            // so a range with no matching rows gives an empty list.
            return Ok(result);
        }

        //GET api/LoRaNodeExtendedData/1000/1531785030/1531871430
        [ResponseType(typeof(TALVITRALoRaNodeDataExtendedDto))]
        [Route("api/LoRaNodeExtendedData/{node_id}/{startDateTime}/{endDateTime}")]
        public async Task<IHttpActionResult> GetExtendedReadings_EngValue(int node_id, DateTime startDateTime, DateTime endDateTime)
        {
         

            // Same as the sub id route but without the "IO" filter, so every LoRa detail of the
            // node within the inclusive range is returned, newest first.
            IQueryable<TALVITRALoRaNodeDataExtendedDto> result = from r in db.Readings_EngValue
                                                            join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                                                            where (r.NodeDetail.Contains("LoRa")) &&
                                                                (r.NodeID == node_id) &&                                                                
                                                                (r.Timestamp >= startDateTime && r.Timestamp <= endDateTime)
                                                            orderby r.Timestamp descending
                                                            select new TALVITRALoRaNodeDataExtendedDto
                                                            {
                                                                TimeStamp = r.Timestamp,
                                                                NodeID = r.NodeID,
                                                                Reading = r.Reading,
                                                                Sequence = d.Sequence,
                                                                DetailInfo = r.NodeDetail
                                                            };

            //If not found
            if (result == null)
            {
                return NotFound();
            }

            return Ok(result);
        }

        //GET: api/LoRaNodeExtendedDataLatest
        [ResponseType(typeof(TALVITRALoRaNodeDataExtendedDto))]
        [Route("api/LoRaNodeExtendedDataLatest")]
        public async Task<IHttpActionResult> GetExtendedReadings_EngValue()
        {


            // The inner query finds the newest timestamp among all LoRa readings. The outer filter
            // keeps every joined LoRa row at or after that timestamp, which means every row
            // sharing that exact newest timestamp, such as several nodes stamped with the same
            // instant. If no LoRa reading exists, the outer query has nothing to return either.
            IQueryable<TALVITRALoRaNodeDataExtendedDto> result = from r in db.Readings_EngValue
                                                            join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                                                            where (r.NodeDetail.Contains("LoRa")) &&                                                               
                                                                (r.Timestamp >= (from data in db.Readings_EngValue where data.NodeDetail.Contains("LoRa") orderby (data.Timestamp) descending select data.Timestamp).FirstOrDefault())
                                                            orderby r.Timestamp descending
                                                            select new TALVITRALoRaNodeDataExtendedDto
                                                            {
                                                                // Field mapping matches the range routes, so callers
                                                                // can read both kinds of response the same way.
                                                                TimeStamp = r.Timestamp,
                                                                NodeID = r.NodeID,
                                                                Reading = r.Reading,
                                                                Sequence = d.Sequence,
                                                                DetailInfo = r.NodeDetail
                                                            };

            //If not found
            if (result == null)
            {
                return NotFound();
            }

            return Ok(result);
        }

        //GET: api/LoRaNodeExtendedDataLatest/1000
        [ResponseType(typeof(TALVITRALoRaNodeDataExtendedDto))]
        [Route("api/LoRaNodeExtendedDataLatest/{node_id}")]
        public async Task<IHttpActionResult> GetExtendedReadings_EngValue(int node_id)
        {


            // The inner query looks at every reading of node_id, not only LoRa ones, so the
            // cut-off is the node's newest timestamp across all of its details. Only LoRa rows of
            // that node at or after that instant are then kept.
            IQueryable<TALVITRALoRaNodeDataExtendedDto> result = from r in db.Readings_EngValue
                                                            join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                                                            where (r.NodeDetail.Contains("LoRa")) &&
                                                                (r.NodeID == node_id) &&
                                                                (r.Timestamp >= (from data in db.Readings_EngValue where data.NodeID == node_id orderby (data.Timestamp) descending select data.Timestamp).FirstOrDefault())
                                                            orderby r.Timestamp descending
                                                            select new TALVITRALoRaNodeDataExtendedDto
                                                            {
                                                                TimeStamp = r.Timestamp,
                                                                NodeID = r.NodeID,
                                                                Reading = r.Reading,
                                                                Sequence = d.Sequence,
                                                                DetailInfo = r.NodeDetail
                                                            };

            //If not found
            if (result == null)
            {
                return NotFound();
            }

            return Ok(result);
        }

        //GET: api/LoRaNodeExtendedDataLatest/1000/2
        [ResponseType(typeof(TALVITRALoRaNodeDataExtendedDto))]
        [Route("api/LoRaNodeExtendedDataLatest/{node_id}/{sub_id}")]
        public async Task<IHttpActionResult> GetExtendedReadings_EngValue(int node_id, int sub_id)
        {
            // For sub_id 3 the required text is "IO3". The same string filters both the outer rows
            // and the inner newest-timestamp lookup.
            var readings_EngValueList_Detail_Content = "IO" + sub_id.ToString();

            // The inner query uses the same node and "IO" filter, so the cut-off is the newest
            // instant for this node and sub id. The result holds the LoRa rows of that sub id at
            // that instant, newest first.
            IQueryable<TALVITRALoRaNodeDataExtendedDto> result = from r in db.Readings_EngValue
                                                            join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                                                            where (r.NodeDetail.Contains("LoRa")) &&
                                                                (r.NodeID == node_id) &&
                                                                (r.NodeDetail.Contains(readings_EngValueList_Detail_Content)) &&
                                                                (r.Timestamp >= (from data in db.Readings_EngValue where data.NodeID == node_id && data.NodeDetail.Contains(readings_EngValueList_Detail_Content) orderby (data.Timestamp) descending select data.Timestamp).FirstOrDefault())
                                                            orderby r.Timestamp descending
                                                            select new TALVITRALoRaNodeDataExtendedDto
                                                            {
                                                                TimeStamp = r.Timestamp,
                                                                NodeID = r.NodeID,
                                                                Reading = r.Reading,
                                                                Sequence = d.Sequence,
                                                                DetailInfo = r.NodeDetail
                                                            };

            //If not found
            if (result == null)
            {
                return NotFound();
            }

            return Ok(result);
        }

        /// <summary>
        /// Fills a health DTO from the results of GatewayCheck, ServiceCheck and PingCheck. The
        /// service and PI flags are set here to a byte of 0 or 1, and the gateway fields are copied
        /// from whatever GatewayCheck hands back through its ref arguments.
        /// </summary>
        [ResponseType(typeof(TALVITRALoRaGBCDataHealthCheckDto))]
        [Route("api/LoRaHealthCheckGBCData/{ipAddress_PI}")]
        public async Task<IHttpActionResult> GetHealthCheckGBC(string ipAddress_PI)
        {
            //Sanity check
            //To handle http request with . in string, the request is typed with _ instead
            //Here we split on the _ and rejoin using . in between
            string[] tempIPs = ipAddress_PI.Split('_');
            // Dots are typed as underscores in the URL, so the address arrives as, say,
            // "10_0_0_5". Fewer than four parts cannot form a dotted four-part address and get a
            // 400 response. More than four parts are not rejected here and are joined as they
            // stand.
            if (tempIPs.Length < 4)
            {
                   return BadRequest("PI Connection IP is in incorrect format.");
            }
            ipAddress_PI = string.Join(".", tempIPs).Trim();

            // Starts from all-zero flags and an empty gateway text; the block run below then
            // overwrites every one of these fields.
            TALVITRALoRaGBCDataHealthCheckDto gbcDataHealthCheckDtos = new TALVITRALoRaGBCDataHealthCheckDto
            {
                Gateway_IPs = "",
                Gateway_Ping_OK = 0,
                Gateway_Software_OK = 0,
                Services_GBC_OK = 0,
                Connection_PI_OK = 0
            };

            // Runs the checks on a thread-pool thread. Awaiting the task means the response is
            // built only after every field has been written.
            await Task.Run(() =>
            {
                // Properties cannot be passed by ref in C#, so these locals are handed to
                // GatewayCheck by ref and then copied onto the DTO. Any value GatewayCheck leaves
                // untouched keeps the empty or zero start shown here.
                string tmp_GatewayIP = string.Empty;
                byte tmp_IsGatewaySoftwareUp = 0;
                byte tmp_IsGatewayPingable = 0;
                GatewayCheck(ref tmp_GatewayIP, ref tmp_IsGatewaySoftwareUp, ref tmp_IsGatewayPingable);
                gbcDataHealthCheckDtos.Gateway_IPs = tmp_GatewayIP;
                gbcDataHealthCheckDtos.Gateway_Software_OK = tmp_IsGatewaySoftwareUp;
                gbcDataHealthCheckDtos.Gateway_Ping_OK = tmp_IsGatewayPingable;

                //Data collector service and WGROPC server
                //Are they running?
                if (ServiceCheck("LoRaDataCollectorService") && ServiceCheck("WGROPCServer"))
                {
                    // Services_GBC_OK is 1 only when both ServiceCheck calls return true. Because
                    // && short-circuits, the second service is not checked when the first already
                    // returns false.
                    gbcDataHealthCheckDtos.Services_GBC_OK = 1;
                }
                else
                {
                    gbcDataHealthCheckDtos.Services_GBC_OK = 0;
                }

                //Pi Link connection checks
                if (PingCheck(ipAddress_PI))
                {
                    // Connection_PI_OK reflects PingCheck on the dotted address rebuilt above, not
                    // on the raw underscore form from the path.
                    gbcDataHealthCheckDtos.Connection_PI_OK = 1;
                }
                else
                {
                    gbcDataHealthCheckDtos.Connection_PI_OK = 0;
                }

            });

            //If not found
            if (gbcDataHealthCheckDtos == null)
            {
                return Content(System.Net.HttpStatusCode.BadRequest, "No data");
            }


            // The flags are serialized as bytes, so callers test each field against 1.
            return Ok(gbcDataHealthCheckDtos);
        }

        //GET: api/LoRaNodeHealthCheckDataLatest
        [ResponseType(typeof(TALVITRALoRaNodeDataHealthCheckDto))]
        [Route("api/LoRaNodeHealthCheckDataLatest")]
        public async Task<IHttpActionResult> GetHealthCheckReadings_EngValue()
        {


            // Uses the same newest-LoRa-timestamp cut-off as api/LoRaNodeExtendedDataLatest but
            // projects only the node id and the diagnostic Sequence. This gives one entry per
            // joined row at that instant, newest first.
            IQueryable<TALVITRALoRaNodeDataHealthCheckDto> result = from r in db.Readings_EngValue
                                                               join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                                                               where (r.NodeDetail.Contains("LoRa")) &&
                                                                   (r.Timestamp >= (from data in db.Readings_EngValue where data.NodeDetail.Contains("LoRa") orderby (data.Timestamp) descending select data.Timestamp).FirstOrDefault())
                                                               orderby r.Timestamp descending
                                                               select new TALVITRALoRaNodeDataHealthCheckDto
                                                               {
                                                                   // LoRaNodeID takes the reading's NodeID, while
                                                                   // Sequence comes from the matched Diagnostic row.
                                                                   LoRaNodeID = r.NodeID,
                                                                   Sequence = d.Sequence
                                                               };

           


            //If not found
            if (result == null)
            {
                return NotFound();
            }

            // Deferred like the other routes: the query runs only when Web API enumerates it to
            // write the body.
            return Ok(result);
        }
    }
}
