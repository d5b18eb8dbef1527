/*
 * Serves LoRa node data over HTTP GET by joining Readings_EngValue rows with Diagnostic rows that
 * share both NodeID and Timestamp, inside an inclusive time window. The SM route sends the request
 * to one of two private helpers, depending on whether part is zero. Each helper builds a masked
 * NodeID pattern, keeps readings whose NodeDetail mentions both "LoRa" and "Mode", and returns
 * them as time-ordered extended DTOs. The GW route first collects candidate IDs from Intsvalid and
 * then runs the same kind of join. An empty result becomes a 404.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Data.Entity.Infrastructure;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Description;
using PelvaRen.Dtos;
using PelvaRen.Models;

namespace PelvaRen.Controllers
{
    public partial class TALVITRALoRaNodeDataController : ApiController
    {
        // GET: api/TALVITRALoRaNodeDataSM?startDateTime=1656594357&endDateTime=1656794665&part=0&sub_id=0&node_id=1
        [HttpGet]
        [Route("api/TALVITRALoRaNodeDataSM")]
        public async Task<IHttpActionResult> GetLoRaNodeDataSM(DateTime startDateTime, DateTime endDateTime, ushort part, int sub_id, int node_id)
        {

            // Only zero and non-zero matter here: part itself is not passed on. Any non-zero value
            // switches to the sub-node query, which also uses sub_id.
            if (part == 0)
            {
                // node only
                return await GetLoRaNodeDataSMNodeOnly(startDateTime, endDateTime, sub_id, node_id);
            }
            else
            {
                // Get all for sub node list of node id's is 0 then part number must be set                     
                return await GetLoRaNodeDataSMSubNode(startDateTime, endDateTime, sub_id, node_id);
            }

            return NotFound();
        }

        [HttpGet]
        [Route("api/TALVITRALoRaNodeDataGW")]
        public IHttpActionResult GetLoRaNodeDataGW(DateTime startDateTime, DateTime endDateTime, int sub_id, int intsid)
        {

            // Get only what exist in database.

            List<int> nodesLoRa = db.Intsvalid.Where(l => l.ServiceMode == 17 && l.IntVal1 >= sub_id && l.IntVal1 <= sub_id + 2).Select(l => l.Intsid).ToList();

            // NodeID must be one of the Intsid values found above, where ServiceMode is 17 and
            // IntVal1 lies from sub_id to sub_id + 2 inclusive. If that list is empty, no reading
            // can match.
            var result = (from r in db.Readings_EngValue
                          join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                          where nodesLoRa.Contains(r.NodeID)
                                   && r.Timestamp >= startDateTime && r.Timestamp <= endDateTime && r.Intsid == intsid
                          orderby r.Timestamp
                          select new { r, d }).ToList();

            if (result == null || result.Count == 0)
            {
                return NotFound();
            }

            // Now that we have the matches records.
            return Ok();
        }


        [HttpGet]
        [Route("api/TALVITRALoRaNodeDataSMLast")]
        public async Task<IHttpActionResult> GetLoRaNodeDataSMLast(int sub_id, int node_id)
        {
            return NotFound();
        }

        [HttpGet]
        [Route("api/TALVITRALoRaNodeDataGWLast")]
        public IHttpActionResult GetLoRaNodeDataGWLast(int sub_id, int intsid)
        {

            return NotFound();
        }

        //Pull in node's own data
        private async Task<IHttpActionResult> GetLoRaNodeDataSMNodeOnly(DateTime startDateTime, DateTime endDateTime, int sub_id, int node_id)
        {
            // The pattern is the low byte of node_id, ORed with node_id shifted up one byte and
            // kept only to the NODE_ONLY_PART bits. The query compares it against each NodeID
            // masked the same way.
            int node_only_part = (((node_id << 8) & Utility.NODE_ONLY_PART) | (node_id & 0xff));



            // The inner join drops any reading that has no Diagnostic row at the same NodeID and
            // Timestamp. Both ends of the time range are included, and ordering by Timestamp
            // returns the oldest first. The filters and projection run in the database, and only
            // the DTO fields are fetched.
            var result = (from r in db.Readings_EngValue
                          join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                          where r.NodeDetail.Contains("LoRa") && r.NodeDetail.Contains("Mode")
                                   && (r.NodeID & Utility.NODE_ONLY_PART) == node_only_part
                                   && r.Timestamp >= startDateTime && r.Timestamp <= endDateTime
                          orderby r.Timestamp
                          select new { r, d }).Select(o => new TALVITRALoRaNodeDataExtendedDto
                          {
                              TimeStamp = o.r.Timestamp,
                              NodeID = o.r.NodeID,
                              Reading = o.r.Reading,
                              Sequence = o.d.Sequence,
                              DetailInfo = o.r.NodeDetail
                          })
                          .ToListAsync();

            // ToListAsync started the query above, and awaiting it here gives back the list of
            // DTOs.
            var output = await result;

            // A query with no matches yields an empty list, which is reported as NotFound rather
            // than as an empty 200.
            if (output == null || output.Count == 0)
            {
                return NotFound();
            }

            return Ok(output);
        }

        //Pull in all data from the sub pool.
        private async Task<IHttpActionResult> GetLoRaNodeDataSMSubNode(DateTime startDateTime, DateTime endDateTime, int sub_id, int node_id)
        {
            // sub_id is placed above node_id starting at bit 14. For example, sub_id 1 and node_id
            // 2 give 16384 | 2 = 16386.
            int part_id = (sub_id << 14) | node_id;
            // The combined value moves up one byte, so 16386 becomes 4194816. It is then cut to
            // the SUB_NODE_PART bits, and node_id's low byte is ORed back in to form the pattern
            // matched below.
            part_id = (((part_id << 8) & Utility.SUB_NODE_PART) | (node_id & 0xff));

            // This is the same join and projection as the node-only query, except that NodeID is
            // masked with SUB_NODE_PART, so every reading whose ID matches the sub-pool pattern is
            // returned.
            var result = (from r in db.Readings_EngValue
                          join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
                          where r.NodeDetail.Contains("LoRa") && r.NodeDetail.Contains("Mode")
                                   && (r.NodeID & Utility.SUB_NODE_PART) == part_id
                                   && r.Timestamp >= startDateTime && r.Timestamp <= endDateTime
                          orderby r.Timestamp
                          select new { r, d }).Select(o => new TALVITRALoRaNodeDataExtendedDto
                          {
                              TimeStamp = o.r.Timestamp,
                              NodeID = o.r.NodeID,
                              Reading = o.r.Reading,
                              Sequence = o.d.Sequence,
                              DetailInfo = o.r.NodeDetail
                          })
                          .ToListAsync();

            var output = await result;

            if (output == null || output.Count == 0)
            {
                return NotFound();
            }

            return Ok(output);
        }



    }
}
