/*
 * Serves read-only HTTP endpoints over the NodeSettings table, always limited to rows whose
 * NodeDetail contains "LoRa", and projects each row into one of three DTO shapes. Lookups by node,
 * sub-node or group pack the route numbers into a bit pattern and compare it with NodeID after
 * masking it with a Utility constant, so one NodeID encodes several fields. The extended endpoints
 * require "Mode" in the detail text, while the group lookups leave such rows out of their checks.
 * All actions share one data context per controller instance, which Dispose releases.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using PelvaRen.Dtos;
using PelvaRen.Models;

namespace PelvaRen.Controllers
{
    public class TALVITRALoRaNodeSettingsController : System.Web.Http.ApiController
    {
        /// <summary>
        /// Single context shared by every action of this controller; the IQueryable results below
        /// are run against it only when the response enumerates them, and it is released in
        /// Dispose.
        /// </summary>
        private TALVITRADataContext db = new TALVITRADataContext();

        /// <summary>
        /// Returns a deferred query, so the "LoRa" filter and the projection run in the database
        /// when the response is serialized; the match is a substring test, so any detail text
        /// containing "LoRa" qualifies.
        /// </summary>
        [System.Web.Http.Route("api/LoRaNodeSettings")]
        public System.Linq.IQueryable<TALVITRALoRaNodeSettingExtendedDto> GetNodeSettings()
        {
            return
                from o in db.NodeSettings
                where (o.NodeDetail.Contains("LoRa"))
                select new TALVITRALoRaNodeSettingExtendedDto
                {
                    NodeID = o.NodeID,
                    Description = o.Description,
                    SampleRateSec = o.SampleRateSec,
                    Units = o.Units,
                    MinValue = o.MinValue,
                    MaxValue = o.MaxValue,
                    LCL = o.LCL,
                    UCL = o.UCL,
                    SMSAlarm = o.SMSAlarm,
                    LCL_Tripped = o.LCL_Tripped,
                    UCL_Tripped = o.UCL_Tripped,
                    Excursion_Limit = o.Excursion_Limit,
                    DetailInfo = o.NodeDetail,
                    DeviceID = o.DeviceID
                };
        }

        /// <summary>
        /// Same filter and projection as GetNodeSettings under a separate route, so both URLs
        /// return identical data.
        /// </summary>
        [System.Web.Http.Route("api/LoRaNodeExtendedSettings")]
        public System.Linq.IQueryable<TALVITRALoRaNodeSettingExtendedDto> GetExtendedNodeSettings()
        {
            return
                from o in db.NodeSettings
                where (o.NodeDetail.Contains("LoRa"))
                select new TALVITRALoRaNodeSettingExtendedDto
                {
                    NodeID = o.NodeID,
                    Description = o.Description,
                    SampleRateSec = o.SampleRateSec,
                    Units = o.Units,
                    MinValue = o.MinValue,
                    MaxValue = o.MaxValue,
                    LCL = o.LCL,
                    UCL = o.UCL,
                    SMSAlarm = o.SMSAlarm,
                    LCL_Tripped = o.LCL_Tripped,
                    UCL_Tripped = o.UCL_Tripped,
                    Excursion_Limit = o.Excursion_Limit,
                    DetailInfo = o.NodeDetail,
                    DeviceID = o.DeviceID
                };
        }

        [System.Web.Http.Route("api/LoRaNodeExtendedSettings/{node_id}/{sub_id}")]
        [System.Web.Http.Description.ResponseType(typeof(TALVITRALoRaNodeSettingExtendedDto))]
        public async Task<System.Web.Http.IHttpActionResult> GetExtendedNodeSetting(int node_id, int sub_id)
        {
            // Shift binds tighter than |: node_id 5 and sub_id 2 give (2 << 14) | 5 = 32773.
            int part_id = sub_id << 14 | node_id;
            part_id = part_id << 8 & Utility.SUB_NODE_PART | node_id & 255;

            // Requires both "LoRa" and "Mode" in the detail; no ordering is applied, so if several
            // rows match, which one is returned is not fixed.
            NodeSetting nodeSetting = await db.NodeSettings.Where(o => o.NodeDetail.Contains("LoRa") && o.NodeDetail.Contains("Mode") && (o.NodeID & Utility.SUB_NODE_PART) == part_id).FirstOrDefaultAsync();
            if (nodeSetting == null)
            {
                return NotFound();
            }

            // Copies the same fields as the extended projections above; a field added to the DTO
            // must be added here and there alike.
            TALVITRALoRaNodeSettingExtendedDto s = new TALVITRALoRaNodeSettingExtendedDto();
            s.NodeID = nodeSetting.NodeID;
            s.Description = nodeSetting.Description;
            s.SampleRateSec = nodeSetting.SampleRateSec;
            s.Units = nodeSetting.Units;
            s.MinValue = nodeSetting.MinValue;
            s.MaxValue = nodeSetting.MaxValue;
            s.LCL = nodeSetting.LCL;
            s.UCL = nodeSetting.UCL;
            s.SMSAlarm = nodeSetting.SMSAlarm;
            s.LCL_Tripped = nodeSetting.LCL_Tripped;
            s.UCL_Tripped = nodeSetting.UCL_Tripped;
            s.Excursion_Limit = nodeSetting.Excursion_Limit;
            s.DetailInfo = nodeSetting.NodeDetail;
            s.DeviceID = nodeSetting.DeviceID;

            return Ok(s);
        }

        [System.Web.Http.Route("api/LoRaNodeExtendedSettings/{node_id}")]
        [System.Web.Http.Description.ResponseType(typeof(TALVITRALoRaNodeSettingExtendedDto))]
        public async Task<System.Web.Http.IHttpActionResult> GetExtendedNodeSetting(int node_id)
        {
            int part_id = node_id << 8 & Utility.NODE_ONLY_PART | node_id & 255;

            List<TALVITRALoRaNodeSettingExtendedDto> list = await db.NodeSettings.Where(o => o.NodeDetail.Contains("LoRa") && o.NodeDetail.Contains("Mode") && (o.NodeID & Utility.NODE_ONLY_PART) == part_id)
                .Select(o => new TALVITRALoRaNodeSettingExtendedDto
                {
                    NodeID = o.NodeID,
                    Description = o.Description,
                    SampleRateSec = o.SampleRateSec,
                    Units = o.Units,
                    MinValue = o.MinValue,
                    MaxValue = o.MaxValue,
                    LCL = o.LCL,
                    UCL = o.UCL,
                    SMSAlarm = o.SMSAlarm,
                    LCL_Tripped = o.LCL_Tripped,
                    UCL_Tripped = o.UCL_Tripped,
                    Excursion_Limit = o.Excursion_Limit,
                    DetailInfo = o.NodeDetail,
                    DeviceID = o.DeviceID
                }).ToListAsync();
            // ToListAsync yields an empty list when nothing matches, which is turned into 404
            // rather than an empty array.
            if (list == null || list.Count == 0)
            {
                return NotFound();
            }

            // Unlike the sub-node route, every matching row comes back, as a list.
            return Ok(list);
        }

        /// <summary>
        /// Health-check shape: leaves out SMSAlarm, the tripped flags and Excursion_Limit, and adds
        /// DeviceType and Precision.
        /// </summary>
        [System.Web.Http.Route("api/LoRaNodeHealthCheckSettings")]
        public System.Linq.IQueryable<TALVITRALoRaNodeSettingHealthCheckDto> GetHealthCheckdNodeSettings()
        {
            return
                from o in db.NodeSettings
                where (o.NodeDetail.Contains("LoRa"))
                select new TALVITRALoRaNodeSettingHealthCheckDto
                {
                    NodeID = o.NodeID,
                    Description = o.Description,
                    SampleRateSec = o.SampleRateSec,
                    Units = o.Units,
                    MinValue = o.MinValue,
                    MaxValue = o.MaxValue,
                    LCL = o.LCL,
                    UCL = o.UCL,
                    DetailInfo = o.NodeDetail,
                    DeviceID = o.DeviceID,
                    DeviceType = o.DeviceType,
                    Precision = o.Precision
                };
        }

        /// <summary>
        /// Plain DTO without DetailInfo, sorted by Description in the database before projection.
        /// </summary>
        public System.Linq.IQueryable<TALVITRALoRaNodeSettingDto> GetTALVITRANodeSettings()
        {
            return
                from o in db.NodeSettings
                where (o.NodeDetail.Contains("LoRa"))
                orderby o.Description
                select new TALVITRALoRaNodeSettingDto()
                {
                    NodeID = o.NodeID,
                    Description = o.Description,
                    SampleRateSec = o.SampleRateSec,
                    Units = o.Units,
                    MinValue = o.MinValue,
                    MaxValue = o.MaxValue,
                    LCL = o.LCL,
                    UCL = o.UCL,
                    SMSAlarm = o.SMSAlarm,
                    LCL_Tripped = o.LCL_Tripped,
                    UCL_Tripped = o.UCL_Tripped,
                    Excursion_Limit = o.Excursion_Limit,
                    DeviceID = o.DeviceID
                };
        }

        [System.Web.Http.Description.ResponseType(typeof(TALVITRALoRaNodeSettingDto))]
        public async Task<System.Web.Http.IHttpActionResult> GetNodeSetting(int node_id, int group_id)
        {
            // Group 3 and node 5 give (3 << 8) | 5 = 773, compared with NodeID masked by
            // GROUP_NODE_PART.
            int part_id = group_id << 8 | node_id;

            // Rows whose detail mentions "Mode" are excluded here, the opposite of the extended
            // lookups.
            NodeSetting nodeSetting = await db.NodeSettings.Where(o => o.NodeDetail.Contains("LoRa") && !o.NodeDetail.Contains("Mode") && (o.NodeID & Utility.GROUP_NODE_PART) == part_id).FirstOrDefaultAsync();
            if (nodeSetting == null)
            {
                return NotFound();
            }

            var nodeDto = new TALVITRALoRaNodeSettingDto();
            nodeDto.NodeID = nodeSetting.NodeID;
            nodeDto.Description = nodeSetting.Description;
            nodeDto.SampleRateSec = nodeSetting.SampleRateSec;
            nodeDto.Units = nodeSetting.Units;
            nodeDto.MinValue = nodeSetting.MinValue;
            nodeDto.MaxValue = nodeSetting.MaxValue;
            nodeDto.LCL = nodeSetting.LCL;
            nodeDto.UCL = nodeSetting.UCL;
            nodeDto.SMSAlarm = nodeSetting.SMSAlarm;
            nodeDto.LCL_Tripped = nodeSetting.LCL_Tripped;
            nodeDto.UCL_Tripped = nodeSetting.UCL_Tripped;
            nodeDto.Excursion_Limit = nodeSetting.Excursion_Limit;
            nodeDto.DeviceID = nodeSetting.DeviceID;

            return Ok(nodeDto);
        }

        [System.Web.Http.Description.ResponseType(typeof(TALVITRALoRaNodeSettingDto))]
        public async Task<System.Web.Http.IHttpActionResult> GetTALVITRANodeSettings(int group_id)
        {
            int part_id = group_id << 8;

            // Existence check only: the action returns 404 unless the group has at least one
            // "LoRa" row without "Mode".
            NodeSetting nodeSetting = await db.NodeSettings.Where(o => o.NodeDetail.Contains("LoRa") && !o.NodeDetail.Contains("Mode") && (o.NodeID & Utility.GROUP_PART) == part_id).FirstOrDefaultAsync();
            if (nodeSetting == null)
            {
                return NotFound();
            }

            // This query has no "Mode" filter, so it can include rows the check above skipped; it
            // is deferred and runs when the response is serialized.
            var TALVITRANodeSettings = 
                from o in db.NodeSettings
                where (o.NodeDetail.Contains("LoRa"))
                where (o.NodeID & Utility.GROUP_PART) == part_id
                orderby o.Description
                select new TALVITRALoRaNodeSettingDto()
                {
                    NodeID = o.NodeID,
                    Description = o.Description,
                    SampleRateSec = o.SampleRateSec,
                    Units = o.Units,
                    MinValue = o.MinValue,
                    MaxValue = o.MaxValue,
                    LCL = o.LCL,
                    UCL = o.UCL,
                    SMSAlarm = o.SMSAlarm,
                    LCL_Tripped = o.LCL_Tripped,
                    UCL_Tripped = o.UCL_Tripped,
                    Excursion_Limit = o.Excursion_Limit,
                    DeviceID = o.DeviceID
                };

            return Ok(TALVITRANodeSettings);
        }

        protected override void Dispose(bool disposing)
        {
            // The context is released only on managed disposal; the base call runs in both cases.
            if (disposing)
            {
                db.Dispose();
            }
            base.Dispose(disposing);
        }

    }
}
