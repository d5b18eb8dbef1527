/*
 * Serves HTTP GET endpoints that return humidity readings from LoRa nodes. Each reading is paired
 * with the Sequence of the Diagnostic row that has the same NodeID and Timestamp. The range
 * actions filter on an inclusive timestamp window. The node-specific actions compare a masked
 * NodeID with a packed id built from node_id and an optional sub_id. The "latest" actions first
 * find the newest diagnostic timestamp and then fetch the reading taken at that moment. One data
 * context per controller instance serves all queries and is disposed with the controller.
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

namespace PelvaRen.Controllers {

	public class TALVITRALoRaNodeHTDataController : ApiController {

		/// <summary>
		/// The single context runs every query in the request and is released in Dispose; the
		/// unmaterialized query results that some actions return are enumerated after the action
		/// method has returned.
		/// </summary>
		private TALVITRADataContext db = new TALVITRADataContext();

		/// <summary>
		/// Returns every LoRa humidity reading in the inclusive range across all nodes; the inner
		/// join drops readings with no Diagnostic at the same NodeID and Timestamp, and yields one
		/// row per diagnostic if several share that key.
		/// </summary>
		[Route("api/LoRaNodeHTData/{startDateTime}/{endDateTime}")]
		public IQueryable<TALVITRALoRaNodeHTDataDto> GetReadings_EngValue(DateTime startDateTime, DateTime endDateTime) {
			var results = from r in db.Readings_EngValue
						  join d in db.Diagnostic on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
						  where r.NodeDetail.Contains("LoRa")
						  && r.NodeDetail.Contains("Humidity")
						  && r.Timestamp >= startDateTime
						  && r.Timestamp <= endDateTime
						  orderby r.Timestamp
			              select new { Readings_EngValue = r, Diagnostic = d };

			// The projection stays inside the query, so only the DTO columns are selected; nothing
			// is run here, only when the caller or serializer enumerates it.
			return results
							 .Select(o => new TALVITRALoRaNodeHTDataDto
							 {
								 TimeStamp = o.Readings_EngValue.Timestamp,
								 NodeID = o.Readings_EngValue.NodeID,
								 Reading = o.Readings_EngValue.Reading,
								 Units = o.Readings_EngValue.Units,
								 Sequence = o.Diagnostic.Sequence
							 });
		}

		[ResponseType(typeof(TALVITRALoRaNodeHTDataDto))]
		[Route("api/LoRaNodeHTData/{node_id}/{sub_id}/{startDateTime}/{endDateTime}")]
		public async Task<IHttpActionResult> GetReadings_EngValue(int node_id, int sub_id, DateTime startDateTime, DateTime endDateTime) {
			// Packs sub_id above node_id, shifts the pair up one byte, keeps only the
			// SUB_NODE_PART bits, and puts node_id's low byte back underneath. For node_id 3 and
			// sub_id 2: (2<<14)|3 = 32771, shifted by 8 gives 8389376 before masking, and the low
			// byte is 3.
			int part_id = ((sub_id << 14) | node_id);
			part_id = ((part_id << 8) & Utility.SUB_NODE_PART) | (node_id & 0xff);

			List<TALVITRALoRaNodeHTDataDto> findLoRaHTDataDetail = await (from r in db.Readings_EngValue
																	 join d in db.Diagnostic on new { r.NodeID, r.Timestamp }
																	 equals new { d.NodeID, d.Timestamp }
																	 where r.NodeDetail.Contains("LoRa")
																	 && r.NodeDetail.Contains("Humidity")
																	 && (r.NodeID & Utility.SUB_NODE_PART) == part_id
																	 && r.Timestamp >= startDateTime
																	 && r.Timestamp <= endDateTime
																	 orderby r.Timestamp
																	 select new { Readings_EngValue = r, Diagnostic = d }
																	 ).Select(
																	 o => new TALVITRALoRaNodeHTDataDto() {
																		 TimeStamp = o.Readings_EngValue.Timestamp,
																		 NodeID = o.Readings_EngValue.NodeID,
																		 Reading = o.Readings_EngValue.Reading,
																		 Units = o.Readings_EngValue.Units,
																		 Sequence = o.Diagnostic.Sequence
																	 }).ToListAsync();

			// An empty list means no joined rows fell in the range, so the action returns 404
			// rather than an empty 200.
			if (findLoRaHTDataDetail == null || findLoRaHTDataDetail.Count == 0) {
				return NotFound();
			}

			return Ok(findLoRaHTDataDetail);
		}

		[ResponseType(typeof(TALVITRALoRaNodeHTDataDto))]
		[Route("api/LoRaNodeHTData/{node_id}/{startDateTime}/{endDateTime}")]
		public async Task<IHttpActionResult> GetReadings_EngValue(int node_id, DateTime startDateTime, DateTime endDateTime) {
			// Same packing without a sub id: node_id shifted one byte is masked with
			// NODE_ONLY_PART and its low byte is kept, so every NodeID whose NODE_ONLY_PART bits
			// agree will match.
			int part_id = ((node_id << 8) & Utility.NODE_ONLY_PART) | (node_id & 0xff);

			List<TALVITRALoRaNodeHTDataDto> findLoRaHTDataDetail = await (from r in db.Readings_EngValue
																	 join d in db.Diagnostic on new { r.NodeID, r.Timestamp }
																	 equals new { d.NodeID, d.Timestamp }
																	 where r.NodeDetail.Contains("LoRa")
																	 && r.NodeDetail.Contains("Humidity")
																	 && (r.NodeID & Utility.NODE_ONLY_PART) == part_id
																	 && r.Timestamp >= startDateTime
																	 && r.Timestamp <= endDateTime
																	 orderby r.Timestamp
																	 select new { Readings_EngValue = r, Diagnostic = d }
																	 ).Select(
																	 o => new TALVITRALoRaNodeHTDataDto() {
																		 TimeStamp = o.Readings_EngValue.Timestamp,
																		 NodeID = o.Readings_EngValue.NodeID,
																		 Reading = o.Readings_EngValue.Reading,
																		 Units = o.Readings_EngValue.Units,
																		 Sequence = o.Diagnostic.Sequence
																	 }).ToListAsync();

			if (findLoRaHTDataDetail == null || findLoRaHTDataDetail.Count == 0) {
				return NotFound();
			}

			return Ok(findLoRaHTDataDetail);
		}

		[ResponseType(typeof(TALVITRALoRaNodeHTDataDto))]
		[Route("api/LoRaNodeHTDataLatest/{node_id}")]
		public async Task<IHttpActionResult> GetLatestReadings_EngValue(int node_id) {
			int part_id = ((node_id << 8) & Utility.NODE_ONLY_PART) | (node_id & 0xff);

			// Collects the matching node ids from NodeSettings first; if there are none, 404 is
			// returned before any Diagnostic query runs.
			List<int> nodesLoRa = await (from c in db.NodeSettings
										 where c.NodeDetail.Contains("LoRa")
										 && c.NodeDetail.Contains("Humidity")
										 && (c.NodeID & Utility.NODE_ONLY_PART) == part_id
										 select c.NodeID).ToListAsync();

			if (nodesLoRa == null || nodesLoRa.Count == 0) {
				return NotFound();
			}

			// Groups those nodes' diagnostics by NodeID and keeps each group's newest row, giving
			// one row per node; when timestamps tie, only one of the tied rows is kept.
			IQueryable<Diagnostic> diagnosticLatest = (from c in db.Diagnostic
													   where nodesLoRa.Contains(c.NodeID)
													   orderby c.Timestamp descending
													   group c by c.NodeID into g
													   select g.OrderByDescending(x => x.Timestamp).FirstOrDefault());

			// Any executes the query here; known nodes with no diagnostics produce 400 with the
			// text "No data", not 404.
			if (!diagnosticLatest.Any()) {
				return Content(System.Net.HttpStatusCode.BadRequest, "No data");
			}

			// Keeps only the rows whose Timestamp equals the maximum for their node within
			// diagnosticLatest.
			IQueryable<Diagnostic> latestPerNode = diagnosticLatest.Where(c => c.Timestamp == diagnosticLatest
																		.Where(d => d.NodeID == c.NodeID)
																		.Max(d => d.Timestamp));

			// Joining on NodeID and Timestamp pairs each node's newest diagnostic with the reading
			// taken at that moment; nodes with no reading at that time are left out, and the
			// results are ordered by NodeID.
			var results = from r in db.Readings_EngValue
						  join d in latestPerNode on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
						  where d.Timestamp == r.Timestamp
						  orderby r.NodeID
						  select new { Readings_EngValue = r, Diagnostic = d };

			return Ok(results
							 .Select(o => new TALVITRALoRaNodeHTDataDto
							 {
								 TimeStamp = o.Readings_EngValue.Timestamp,
								 NodeID = o.Readings_EngValue.NodeID,
								 Reading = o.Readings_EngValue.Reading,
								 Units = o.Readings_EngValue.Units,
								 Sequence = o.Diagnostic.Sequence
							 }));
		}

		[ResponseType(typeof(TALVITRALoRaNodeHTDataDto))]
		[Route("api/LoRaNodeHTDataLatest/{node_id}/{sub_id}")]
		public async Task<IHttpActionResult> GetLatestReadings_EngValue(int node_id, int sub_id) {
			int part_id = ((sub_id << 14) | node_id);
			part_id = ((part_id << 8) & Utility.SUB_NODE_PART) | (node_id & 0xff);

			// Finds the newest diagnostic across all NodeIDs that match the packed id; its
			// timestamp then selects the reading.
			Diagnostic latestDiagnostic = await (from c in db.Diagnostic
												 where (c.NodeID & Utility.SUB_NODE_PART) == part_id
												 orderby c.Timestamp descending
												 select c).FirstOrDefaultAsync();

			if (latestDiagnostic == null) {
				return NotFound();
			}
			Readings_EngValue readings_EngValue = await (from c in db.Readings_EngValue
														 where c.NodeDetail.Contains("LoRa")
														 && c.NodeDetail.Contains("Humidity")
														 && (c.NodeID & Utility.SUB_NODE_PART) == part_id
														 && c.Timestamp == latestDiagnostic.Timestamp
														 select c).FirstOrDefaultAsync();
			// A diagnostic with no LoRa humidity reading at the same timestamp also yields 404.
			if (readings_EngValue == null) {
				return NotFound();
			}

			// Returns a single DTO, not a list as the other actions do.
			TALVITRALoRaNodeHTDataDto results = new TALVITRALoRaNodeHTDataDto {
				TimeStamp = readings_EngValue.Timestamp,
				NodeID = readings_EngValue.NodeID,
				Reading = readings_EngValue.Reading,
				Units = readings_EngValue.Units,
				Sequence = latestDiagnostic.Sequence
			};

			return Ok(results);
		}

		/// <summary>
		/// disposing is true only on an explicit Dispose, so the context is released then, while
		/// the base controller cleanup always runs.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (disposing) {
				db.Dispose();
			}
			base.Dispose(disposing);
		}

		private bool Readings_EngValueExists(int id) {
			return db.Readings_EngValue.Count(e => e.NodeID == id) > 0;
		}
	}
}
