/*
 * Serves LoRa node status and health readings over HTTP. Each action joins status rows with node
 * settings through one Entity Framework context and projects them into DTOs. Nodes are chosen by a
 * time window plus a "LoRa" text match on the node detail, or by packing node, sub and group
 * numbers into an integer that is compared with a bit-masked NodeID. Every query sorts newest
 * first, so the "latest" actions take the first row. Some actions return an unexecuted IQueryable
 * that runs later against the controller's context, which is released only in Dispose.
 */
using PelvaRen.Dtos; 
using System;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Description;
using System.Threading.Tasks;

namespace PelvaRen.Controllers
{
    /// <summary>
    /// One instance owns a single data context, db, which every action reads through.
    /// </summary>
    public class TALVITRALoRaNodeStatusController : ApiController
    {
        // GET: api/LoRaNodeStatus/2022-01-20 01:00:00.000/2022-12-20 01:00:00.000
        [Route("api/LoRaNodeStatus/{startDateTime}/{endDateTime}")]
        public IQueryable<TALVITRALoRaNodeStatusExtendedDto> GetNode_Status_and_Health(DateTime startDateTime, DateTime endDateTime)
        {
            // Inner join on NodeID, so status rows with no settings row are dropped. In Entity
            // Framework, Contains becomes a SQL substring match on NodeDetail, and both time
            // bounds are inclusive.
            var query = from nsh in db.Node_Status_and_Health
                        join ns in db.NodeSettings on nsh.NodeID equals ns.NodeID
                        where nsh.TimeStamp >= startDateTime && nsh.TimeStamp <= endDateTime && ns.NodeDetail.Contains("LoRa")
                        orderby nsh.TimeStamp descending
                        select new TALVITRALoRaNodeStatusExtendedDto
                        {
                            TimeStamp = nsh.TimeStamp,
                            NodeID = nsh.NodeID,
                            BatteryStatus = nsh.BatteryStatus,
                            Errors = nsh.Errors,
                            DetailInfo = ns.NodeDetail
                        };

            // Nothing runs here; the query runs when the result is enumerated, so db must still be
            // open at that point.
            return query;
        }
        // GET: api/LoRaNodeExtendedStatus/2022-01-20 01:00:00.000/2022-12-20 01:00:00.000
        [Route("api/LoRaNodeExtendedStatus/{startDateTime}/{endDateTime}")]
        public IQueryable<TALVITRALoRaNodeStatusExtendedDto> GetExtendedNode_Status_and_Health(DateTime startDateTime, DateTime endDateTime)
        {
            // Same query as the previous action, served under a second route.
            var query = from nsh in db.Node_Status_and_Health
                        join ns in db.NodeSettings on nsh.NodeID equals ns.NodeID
                        where nsh.TimeStamp >= startDateTime && nsh.TimeStamp <= endDateTime && ns.NodeDetail.Contains("LoRa")
                        orderby nsh.TimeStamp descending
                        select new TALVITRALoRaNodeStatusExtendedDto
                        {
                            TimeStamp = nsh.TimeStamp,
                            NodeID = nsh.NodeID,
                            BatteryStatus = nsh.BatteryStatus,
                            Errors = nsh.Errors,
                            DetailInfo= ns.NodeDetail
                        };

            return query;
        }
        // GET: api/LoRaNodeExtendedStatus/2/20000/2021-01-20 01:00:00.000/2022-12-20 01:00:00.000
        [ResponseType(typeof(TALVITRALoRaNodeStatusExtendedDto))]
        [Route("api/LoRaNodeExtendedStatus/{node_id}/{sub_id}/{startDateTime}/{endDateTime}")]
        public async Task<IHttpActionResult> GetExtednedNode_Status_and_Health(int node_id, int sub_id, DateTime startDateTime, DateTime endDateTime)
        {
            // In C#, & binds tighter than |, so the mask applies only to the shifted part before
            // the low byte of node_id is ORed in. For example, node 2 and sub 1 give (16384 | 2)
            // << 8 = 4194816, which is masked, and then 2 is added in the low byte.
            int part_id = ((sub_id << 14 | node_id) << 8) & Dtos.Utility.SUB_NODE_PART | node_id & 255;
            // Unlike the window-only routes, NodeDetail must also contain "Mode", and the masked
            // NodeID must equal part_id exactly.
            var query = from nsh in db.Node_Status_and_Health
                        join ns in db.NodeSettings on nsh.NodeID equals ns.NodeID
                        where (ns.NodeDetail.Contains("LoRa") && ns.NodeDetail.Contains("Mode")) && (ns.NodeID & Dtos.Utility.SUB_NODE_PART) == part_id && nsh.TimeStamp >= startDateTime && nsh.TimeStamp <= endDateTime
                        orderby nsh.TimeStamp descending
                        select new TALVITRALoRaNodeStatusExtendedDto
                        {
                            TimeStamp = nsh.TimeStamp,
                            NodeID = nsh.NodeID,
                            BatteryStatus = nsh.BatteryStatus,
                            Errors = nsh.Errors,
                            DetailInfo = ns.NodeDetail
                        };

            // Materializing here means an empty result can be turned into 404 instead of an empty
            // array.
            var LoRa = await query.ToListAsync();

            if (LoRa == null || LoRa.Count == 0)
            {
                return NotFound();
            }

            return Ok(LoRa);
        }
        // GET: api/LoRaNodeExtendedStatus/33/2021-01-20 01:00:00.000/2022-12-20 01:00:00.000
        [ResponseType(typeof(TALVITRALoRaNodeStatusExtendedDto))]
        [Route("api/LoRaNodeExtendedStatus/{node_id}/{startDateTime}/{endDateTime}")]
        public async Task<IHttpActionResult> GetExtendedNode_Status_and_Health(int node_id, DateTime startDateTime, DateTime endDateTime)
        {
            // Node 33 gives (33 << 8) = 8448, masked with NODE_ONLY_PART, ORed with 33 & 255 = 33.
            int part_id = (node_id << 8) & Dtos.Utility.NODE_ONLY_PART | node_id & 255;

            // A separate pre-check on settings alone. It returns 404 only when no matching LoRa
            // "Mode" node exists at all, regardless of the time window.
            var match_nodes = await db.NodeSettings.Where(o => (o.NodeDetail.Contains("LoRa") && o.NodeDetail.Contains("Mode")) &&
                (o.NodeID & Dtos.Utility.NODE_ONLY_PART) == part_id).Select(o => o.NodeID).ToListAsync();
            if (match_nodes == null || match_nodes.Count == 0)
            {
                return NotFound();
            }
            // The node can exist while no rows fall inside the window; that case returns 200 with
            // an empty list, not 404.
            var query = await(from nsh in db.Node_Status_and_Health
                        join ns in db.NodeSettings on nsh.NodeID equals ns.NodeID
                        where (ns.NodeDetail.Contains("LoRa") && ns.NodeDetail.Contains("Mode")) && (ns.NodeID & Dtos.Utility.NODE_ONLY_PART) == part_id && (nsh.TimeStamp >= startDateTime && nsh.TimeStamp <= endDateTime) && ns.NodeDetail.Contains("LoRa")
                        orderby nsh.TimeStamp descending
                        select new TALVITRALoRaNodeStatusExtendedDto
                        {
                            TimeStamp = nsh.TimeStamp,
                            NodeID = nsh.NodeID,
                            BatteryStatus = nsh.BatteryStatus,
                            Errors = nsh.Errors,
                            DetailInfo = ns.NodeDetail
                        }).ToListAsync();
            return Ok(query);
        }
        // GET: api/LoRaNodeExtendedStatusLatest/33
        [ResponseType(typeof(TALVITRALoRaNodeStatusExtendedDto))]
        [Route("api/LoRaNodeExtendedStatusLatest/{node_id}")]
        public async Task<IHttpActionResult> GetExtendedNode_Status_and_Health(int node_id)
        {
            // Packs the node number the same way as the windowed node-only route, so both address
            // the same set of NodeIDs.
            int part_id = (node_id << 8) & Dtos.Utility.NODE_ONLY_PART | node_id & 255;

            var match_nodes = await db.NodeSettings.Where(o => (o.NodeDetail.Contains("LoRa") && o.NodeDetail.Contains("Mode")) &&
                (o.NodeID & Dtos.Utility.NODE_ONLY_PART) == part_id).Select(o => o.NodeID).ToListAsync();
            if (match_nodes == null || match_nodes.Count == 0)
            {
                return NotFound();
            }
            // With no time filter and newest-first order, FirstOrDefaultAsync yields the most
            // recent reading across all matching sub nodes.
            var query = await (from nsh in db.Node_Status_and_Health
                               join ns in db.NodeSettings on nsh.NodeID equals ns.NodeID
                               where (ns.NodeDetail.Contains("LoRa") && ns.NodeDetail.Contains("Mode")) && (ns.NodeID & Dtos.Utility.NODE_ONLY_PART) == part_id && ns.NodeDetail.Contains("LoRa")
                               orderby nsh.TimeStamp descending
                               select new TALVITRALoRaNodeStatusExtendedDto
                               {
                                   TimeStamp = nsh.TimeStamp,
                                   NodeID = nsh.NodeID,
                                   BatteryStatus = nsh.BatteryStatus,
                                   Errors = nsh.Errors,
                                   DetailInfo = ns.NodeDetail
                               }).FirstOrDefaultAsync();

            // If the node exists but has no status rows, the value is null and is still sent as
            // 200.
            return Ok(query);
        }

        // GET: api/LoRaNodeExtendedStatusLatest/2/20000
        [ResponseType(typeof(TALVITRALoRaNodeStatusExtendedDto))]
        [Route("api/LoRaNodeExtendedStatusLatest/{node_id}/{sub_id}")]
        public async Task<IHttpActionResult> GetExtednedNode_Status_and_Health(int node_id, int sub_id)
        {
            // Same packing as the windowed sub-node route, so the two routes resolve the same
            // NodeID.
            int part_id = ((sub_id << 14 | node_id) << 8) & Dtos.Utility.SUB_NODE_PART | node_id & 255;
            // This existence check uses the mask only, without the "LoRa"/"Mode" text filter. A
            // node can therefore pass here and still give a null result below.
            var match_node = await db.NodeSettings.FirstOrDefaultAsync(o => (o.NodeID & Dtos.Utility.SUB_NODE_PART) == part_id);
            if(match_node == null)
            {
                return NotFound();
            }

            // Newest first, so the first row is the latest reading for that sub node.
            var query = await (from nsh in db.Node_Status_and_Health
                               join ns in db.NodeSettings on nsh.NodeID equals ns.NodeID
                               where (ns.NodeDetail.Contains("LoRa") && ns.NodeDetail.Contains("Mode")) && (ns.NodeID & Dtos.Utility.SUB_NODE_PART) == part_id
                               orderby nsh.TimeStamp descending
                               select new TALVITRALoRaNodeStatusExtendedDto
                               {
                                   TimeStamp = nsh.TimeStamp,
                                   NodeID = nsh.NodeID,
                                   BatteryStatus = nsh.BatteryStatus,
                                   Errors = nsh.Errors,
                                   DetailInfo = ns.NodeDetail
                               }).FirstOrDefaultAsync();

            return Ok(query);
            
        }
        /// <summary>
        /// Returns the narrower DTO without DetailInfo, and is likewise deferred until enumerated.
        /// </summary>
        public IQueryable<TALVITRALoRaNodeStatusDto> GetTALVITRANode_Status_and_Health(DateTime startDateTime, DateTime endDateTime)
        {
            var query = from nsh in db.Node_Status_and_Health
                        join ns in db.NodeSettings on nsh.NodeID equals ns.NodeID
                        where nsh.TimeStamp >= startDateTime && nsh.TimeStamp <= endDateTime && ns.NodeDetail.Contains("LoRa")
                        orderby nsh.TimeStamp descending
                        select new TALVITRALoRaNodeStatusDto
                        {
                            TimeStamp = nsh.TimeStamp,
                            NodeID = nsh.NodeID,
                            BatteryStatus = nsh.BatteryStatus,
                            Errors = nsh.Errors
                        };

            return query;
        }
        [ResponseType(typeof(TALVITRALoRaNodeStatusDto))]
        public async Task<IHttpActionResult> GetTALVITRANode_Status_and_Health(int node_id, int group_id, DateTime startDateTime, DateTime endDateTime)
        {
            // No mask or low-byte step here: group 2 and node 5 give (2 << 8) | 5 = 517, compared
            // against NodeID masked with GROUP_NODE_PART.
            int part_id = (group_id << 8 | node_id);

            // Looks only at status rows, with no time filter and no join to settings. 404 means no
            // reading ever existed for this group and node pair.
            var talviTraNode_Status_and_Health = await db.Node_Status_and_Health.Where(o=> ((o.NodeID & Dtos.Utility.GROUP_NODE_PART) == part_id)).FirstOrDefaultAsync();

            if (talviTraNode_Status_and_Health == null)
            {
                return NotFound();
            }

            // Unlike the other parameterized actions, this has no NodeSettings join, so there is
            // no "LoRa" filter.
            var query =

                from c in db.Node_Status_and_Health
                where (c.NodeID & Dtos.Utility.GROUP_NODE_PART) == part_id && (c.TimeStamp >= startDateTime && c.TimeStamp <= endDateTime)
                orderby c.TimeStamp descending
                select new TALVITRALoRaNodeStatusDto
                {
                    TimeStamp = c.TimeStamp,
                    NodeID = c.NodeID,
                    BatteryStatus = c.BatteryStatus,
                    Errors = c.Errors
                };

            // The query is passed unexecuted. It runs during serialization, and an empty window
            // gives 200 with an empty array.
            return Ok(query);
        }
        [ResponseType(typeof(TALVITRALoRaNodeStatusDto))]
        public async Task<IHttpActionResult> GetTALVITRANode_Status_and_Health(int group_id, DateTime startDateTime, DateTime endDateTime)
        {
            // Group 3 gives 768, compared with NodeID masked by GROUP_PART. The low byte is left
            // at zero, so every node in the group can match.
            int part_id = group_id << 8;

            var query =
                from nsh in db.Node_Status_and_Health
                join ns in db.NodeSettings on nsh.NodeID equals ns.NodeID
                where ns.NodeDetail.Contains("LoRa") && (ns.NodeID & Dtos.Utility.GROUP_PART) == part_id && (nsh.TimeStamp >= startDateTime && nsh.TimeStamp <= endDateTime) && ns.NodeDetail.Contains("LoRa")
                orderby nsh.TimeStamp descending
                select new TALVITRALoRaNodeStatusDto
                {
                    TimeStamp = nsh.TimeStamp,
                    NodeID = nsh.NodeID,
                    BatteryStatus = nsh.BatteryStatus,
                    Errors = nsh.Errors,
                };

            // Materialized so that an empty group or window returns 404.
            var LoRa = await query.ToListAsync();

            if (LoRa == null || LoRa.Count == 0)
            {
                return NotFound();
            }

            return Ok(LoRa);
        }
        /// <summary>
        /// Disposing db here ends any deferred IQueryable results, so they must be enumerated
        /// before the controller is disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if(disposing)
            {
                db.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Created per controller instance and shared by every query in it; the join and the
        /// pre-check in one action run on the same context.
        /// </summary>
        private Models.TALVITRADataContext db = new Models.TALVITRADataContext();
    }
}
