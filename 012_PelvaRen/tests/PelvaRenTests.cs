using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using Newtonsoft.Json.Linq;
using PelvaRen.Dtos;
using Xunit;

namespace PelvaRen.Tests
{
    // The read endpoints through the Web API pipeline as WebApiConfig joins the controllers, on rows of node 12001
    // (LoRa group 0x2E, node 0xE1) and 12002 (a humidity node) stored through the SQL Server stand-in.
    public class PelvaRenTests : IDisposable
    {
        const string Conn = "Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData;User ID=sa;Password=sa";
        const string Range = "2026-01-01T00:00:00/2026-12-31T23:00:00";
        static readonly HttpClient client = NewClient();

        static HttpClient NewClient()
        {
            var config = new HttpConfiguration();
            WebApiConfig.Register(config);
            config.EnsureInitialized();
            return new HttpClient(new HttpServer(config)) { BaseAddress = new Uri("http://localhost/") };
        }

        static void Sql(string text, params object[] values)
        {
            using (var cn = new SqlConnection(Conn))
            {
                cn.Open();
                var command = new SqlCommand(text, cn);
                for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
                command.ExecuteNonQuery();
            }
        }

        public PelvaRenTests()
        {
            Dispose();
            Sql("INSERT INTO NodeSettings (NodeID, Description, SampleRateSec, Units, MinValue, MaxValue, LCL, UCL, NodeDetail, DeviceType) " +
                "VALUES (12001, 'Tank', 60, 'F', 0, 100, 10, 30, 'LoRa, Valve', 'TALVITRA'), " +
                "(12002, 'Room', 60, 'C', 0, 100, 25640, 64060, 'LoRa, Mode_Standalone, Humidity', 'TALVITRA')");
            Sql("INSERT INTO Nodes (Node_ID, Part_ID, Parent_ID, NodeDetail, NodeID_Hex, SampleInterval) VALUES (12001, 46, NULL, 'LoRa waveguide', '2EE1', 5)");
            Sql("INSERT INTO Readings (Timestamp, NodeID, Data) VALUES ('2026-06-01 10:00:00', 12001, 25.5), ('2026-06-01 10:00:00', 12002, 185130)");
            Sql("INSERT INTO Diagnostic (NodeID, Timestamp, Sequence, RXPercent, RSSI0) VALUES (12001, '2026-06-01 10:00:00', 7, 90, -80), (12002, '2026-06-01 10:00:00', 7, 90, -70)");
            Sql("INSERT INTO NodeStatus (NodeID, Timestamp, BatteryStatus, Health1, Error1, Error2, Error3) VALUES (12001, '2026-06-01 10:00:00', 3, 0, 5, 0, 0)");
        }

        public void Dispose()
        {
            foreach (var table in new[] { "NodeSettings", "Readings", "Diagnostic", "NodeStatus" })
                Sql("DELETE FROM " + table + " WHERE NodeID IN (12001, 12002, 12003, 12258)");
            Sql("DELETE FROM Nodes WHERE Node_ID IN (12001, 12010)");
        }

        static JToken Get(string url, HttpStatusCode expected = HttpStatusCode.OK)
        {
            var response = client.GetAsync(url).Result;
            string body = response.Content == null ? "" : response.Content.ReadAsStringAsync().Result;
            Assert.True(expected == response.StatusCode, url + ": " + body);
            return body.Length > 0 && (body[0] == '[' || body[0] == '{') ? JToken.Parse(body) : body;
        }

        [Fact]
        public void NodeDataByRangeGroupAndNode()
        {
            var rows = Get("api/LoRaNodeData/" + Range);
            var row = (JObject)Assert.Single(rows, r => (int)r["NodeID"] == 12001);
            Assert.Equal(25.5, (double)row["Reading"]);
            Assert.Equal(7, (int)row["Sequence"]);
            Assert.Equal("LoRa, Valve", (string)row["DetailInfo"]);

            var byGroupNode = Get("api/TALVITRALoRaNodeData?node_id=12001&group_id=46&startDateTime=2026-01-01&endDateTime=2026-12-31");
            Assert.Equal(12001, (int)Assert.Single(byGroupNode)["NodeID"]);
            Assert.Equal(12001, (int)Get("TALVITRALoRaNodeData/46/225")["NodeID"]);
            Get("TALVITRALoRaNodeData/46/224", HttpStatusCode.NotFound);
            // a standalone node's own readings
            var standalone = Get("api/TALVITRALoRaNodeDataSM?startDateTime=2026-01-01&endDateTime=2026-12-31&part=0&sub_id=0&node_id=226");
            Assert.Equal(12002, (int)Assert.Single(standalone)["NodeID"]);
        }

        [Fact]
        public void LatestLoRaReadingsPassOverANewerWiredReading()
        {
            Sql("INSERT INTO NodeSettings (NodeID, Description, NodeDetail) VALUES (12003, 'Pipe', 'Wired')");
            Sql("INSERT INTO Readings (Timestamp, NodeID, Data) VALUES ('2026-06-02 10:00:00', 12003, 7)");
            Assert.Contains(Get("api/LoRaNodeExtendedDataLatest"), r => (int)r["NodeID"] == 12001);
            Assert.Contains(Get("api/LoRaNodeHealthCheckDataLatest"), r => (int)r["LoRaNodeID"] == 12001);
        }

        [Fact]
        public void AirTimeGivesTheGroupsLatestSequence()
        {
            var response = client.PostAsync("api/TALVITRALoRaNodeData?group_id=46", null).Result;
            Assert.Equal("{\"SequenceMax\":7}", response.Content.ReadAsStringAsync().Result);
        }

        [Fact]
        public void HumidityTemperatureData()
        {
            var row = Assert.Single(Get("api/LoRaNodeHTData/" + Range), r => (int)r["NodeID"] == 12002);
            Assert.Equal("C", (string)row["Units"]);
            Assert.Equal(185130, (double)row["Reading"]);

            // a second standalone humidity node (0x2FE2) that reports less often: each node's latest row, and the latest sequence both sent
            Sql("INSERT INTO NodeSettings (NodeID, Description, NodeDetail) VALUES (12258, 'Hall', 'LoRa, Mode_Standalone, Humidity')");
            Sql("INSERT INTO Readings (Timestamp, NodeID, Data) VALUES ('2026-06-01 09:10:00', 12258, 1), ('2026-06-01 09:30:00', 12002, 2)");
            Sql("INSERT INTO Diagnostic (NodeID, Timestamp, Sequence, RXPercent, RSSI0) VALUES (12258, '2026-06-01 09:10:00', 6, 90, -70), (12002, '2026-06-01 09:30:00', 6, 90, -70)");
            Assert.Equal(new[] { 12002, 12258 }, Get("api/LoRaNodeHTDataLatest/226").Select(r => (int)r["NodeID"]));
            var synced = Get("api/TALVITRALoRaNodeData?node_id=226");
            Assert.Equal(new[] { 30, 10 }, synced.Select(r => ((DateTime)r["TimeStamp"]).Minute));
        }

        [Fact]
        public void SettingsWithLoRaIdsAndLimits()
        {
            var tank = (JObject)Assert.Single(Get("api/LoRaNodeSettings"), r => (int)r["LoRa_NodeID"] == 225 && (string)r["Description"] == "Tank");
            Assert.Equal("50", (string)tank["LCLs"]);   // 10 °C shown in °F
            Assert.Equal("0/0/46/225", (string)tank["LoRa_DeviceAddress"]);
            var room = (JObject)Assert.Single(Get("api/LoRaNodeHealthCheckSettings"), r => (string)r["Description"] == "Room");
            Assert.Equal("40/10", (string)room["LCLs"]);   // (10.0 °C << 8) + 40 %
            Assert.Equal("60/25", (string)room["UCLs"]);
        }

        [Fact]
        public void StatusRows()
        {
            var row = Assert.Single(Get("api/LoRaNodeStatus/" + Range), r => (int)r["LoRa_NodeID"] == 225 && (int)r["BatteryStatus"] == 3);
            Assert.Equal(3, (int)row["BatteryStatus"]);
            Assert.Equal(5, (int)row["Error"]);
            Assert.Contains(Get("api/TALVITRALoRaNodeStatus?group_id=46&startDateTime=2026-01-01&endDateTime=2026-12-31"), r => (int)r["LoRa_NodeID"] == 225);
            // a waveguide node of the gateway's group that reported just now is up (0)
            Sql("UPDATE NodeSettings SET NodeDetail = 'LoRa waveguide' WHERE NodeID = 12001");
            Sql("INSERT INTO Nodes (Node_ID, Part_ID, NodeDetail, NodeID_Hex) VALUES (12010, 46, 'gateway', '2E00')");
            Sql("UPDATE Nodes SET Parent_ID = 12010 WHERE Node_ID = 12001");
            Sql("INSERT INTO Readings (Timestamp, NodeID, Data) VALUES (@p0, 12001, 3)", DateTime.UtcNow);
            var status = Assert.Single(Get("api/TALVITRALoRaNodeData?group_id=46&startDateTime=2026-01-01&endDateTime=" + DateTime.UtcNow.AddDays(1).ToString("s")));
            Assert.Equal(0, (int)status["Status"]);
        }

        [Fact]
        public void HealthCheckData()
        {
            var row = Assert.Single(Get("api/LoRaNodeHealthCheckData/" + Range), r => (int)r["NodeID"] == 12001);
            Assert.Equal(-80, (int)row["RSSI"]);
            Assert.Equal("", (string)row["Above_UCL"]);
            Assert.Contains("incorrect format", Get("api/LoRaHealthCheckGBCData/127_0_0", HttpStatusCode.BadRequest)["Message"].ToString());
        }

        [Fact]
        public void ServedSiteShowsHomeTakesDatesWithColonsAndChecksTheGateway()
        {
            // the collector's log as the start script links it: one gateway, heard from just now
            System.IO.Directory.CreateDirectory("/tmp/lora-suite/LoRaDataCollectorService");
            System.IO.File.WriteAllText("/tmp/lora-suite/LoRaDataCollectorService/LoRaDataCollectorLog.txt",
                DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + ",000 [1] INFO  LoRaDataCollector - Received message from 127.0.0.1:11100\n");
            var start = Process.Start(new ProcessStartInfo("bash", "-c \"$SUITE_ROOT/start.sh PelvaRen\"") { UseShellExecute = false });
            start.WaitForExit();
            using (var web = new WebClient())
            {
                Assert.Contains("PelvaRen", web.DownloadString("http://127.0.0.1:8081/"));
                Assert.Contains("\"NodeID\":12001", web.DownloadString("http://127.0.0.1:8081/api/LoRaNodeData/" + Range));
                var gateway = JObject.Parse(web.DownloadString("http://127.0.0.1:8081/api/LoRaHealthCheckGBCData/127_0_0_1"));
                Assert.Equal("127.0.0.1", (string)gateway["Gateway_IPs"]);
                Assert.Equal(1, (int)gateway["Gateway_Software_OK"]);
                Assert.Equal(1, (int)gateway["Gateway_Ping_OK"]);   // logged in to the gateway stand-in
            }
        }

        [Fact]
        public void LoRaIdLayoutsMatchTheSite()
        {
            Assert.Equal("2/1/42/5", Utility.GetLoRaDeviceAddressStr(0x412A05, LoRaType.UNKNOWN));
            Assert.Equal("3/2/300/1/1/2", Utility.GetLoRaDeviceAddressStr(0x81CB2C, LoRaType.STANDALONE));
            Assert.Equal(300, Utility.GetLoRaNodeID(0x81CB2C, LoRaType.VALVE_CONFIG));
            Assert.Equal(2, Utility.GetLoRaSubID(0x81CB2C, LoRaType.STANDALONE));
            Assert.Equal(0x81002C, 0x81CB2C & Utility.SUB_NODE_PART);
            Assert.Equal(0x2A05, 0x412A05 & Utility.GROUP_NODE_PART);
        }
    }
}
