using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Threading;
using LoRaDataCollectorService;
using Xunit;

// The service as its user starts it (./start.sh LoRaDataCollectorService), fed by UDP from 127.0.0.2 like a gateway.
public class ServiceFixture : IDisposable
{
    public static readonly string Root = FindRoot();
    public const string Folder = "/tmp/lora-suite/LoRaDataCollectorService";
    public const int Port = 11100;
    public const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData;User ID=sa;Password=sa";

    public ServiceFixture()
    {
        Run("stop");
        File.Delete(Path.Combine(Folder, "LoRaDataCollectorLog.txt"));
        Run();
        for (int i = 0; i < 100 && !Log().Contains("LoRaDataCollector started"); i++)
            Thread.Sleep(100);
        Thread.Sleep(500);
    }

    public void Dispose()
    {
        Run("stop");
    }

    static string FindRoot()
    {
        string dir = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(dir, "start.sh")))
            dir = Path.GetDirectoryName(dir.TrimEnd('/'));
        return dir;
    }

    static void Run(string argument = "")
    {
        var start = new ProcessStartInfo("bash", "start.sh LoRaDataCollectorService " + argument)
            { WorkingDirectory = Root, UseShellExecute = false };
        using (Process process = Process.Start(start))
            process.WaitForExit();
    }

    public static string Log()
    {
        string path = Path.Combine(Folder, "LoRaDataCollectorLog.txt");
        if (!File.Exists(path))
            return "";
        using (var reader = new StreamReader(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            return reader.ReadToEnd();
    }

    // Sends the packets from 127.0.0.2 (the gateway) and waits until the collector has handled them.
    public static void Send(params byte[][] packets)
    {
        using (var gateway = new UdpClient(new IPEndPoint(IPAddress.Parse("127.0.0.2"), 0)))
            foreach (byte[] packet in packets)
            {
                int seen = Count(Log(), "Received message from");
                gateway.Send(packet, packet.Length, new IPEndPoint(IPAddress.Loopback, Port));
                for (int i = 0; i < 100 && Count(Log(), "Received message from") == seen; i++)
                    Thread.Sleep(50);
            }
        Thread.Sleep(1500);
    }

    static int Count(string text, string part)
    {
        int count = 0;
        for (int i = text.IndexOf(part); i >= 0; i = text.IndexOf(part, i + 1))
            count++;
        return count;
    }

    public static void Sql(string sql, params object[] values)
    {
        using (var connection = new SqlConnection(ConnectionString))
        using (var command = new SqlCommand(sql, connection))
        {
            for (int i = 0; i < values.Length; i++)
                command.Parameters.AddWithValue("@p" + i, values[i]);
            connection.Open();
            command.ExecuteNonQuery();
        }
    }

    public static List<object[]> Rows(string sql, params object[] values)
    {
        var rows = new List<object[]>();
        using (var connection = new SqlConnection(ConnectionString))
        using (var command = new SqlCommand(sql, connection))
        {
            for (int i = 0; i < values.Length; i++)
                command.Parameters.AddWithValue("@p" + i, values[i]);
            connection.Open();
            using (SqlDataReader reader = command.ExecuteReader())
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    rows.Add(row);
                }
        }
        return rows;
    }

    public static byte[] Hex(string hex)
    {
        byte[] bytes = new byte[hex.Length / 2];
        for (int i = 0; i < bytes.Length; i++)
            bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
        return bytes;
    }

    // Odometer image of node 0x00HHMM LL: a start fragment with the first 40 bytes, then 30 bytes a fragment.
    public static byte[][] Image(int nodeID, int size)
    {
        var packets = new List<byte[]>();
        byte[] image = Enumerable.Range(0, size).Select(i => (byte)(i * 7)).ToArray();
        byte[] tail = { 0xC4, 0, 0, (byte)(nodeID >> 8), (byte)nodeID };   // RSSI -60, device address
        byte[] id = { (byte)nodeID, (byte)(nodeID >> 16), (byte)(nodeID >> 8) };
        packets.Add(new byte[] { 0x10, 0x00 }.Concat(id).Concat(new byte[] { (byte)(size >> 8), (byte)size, 0x60, 1, 8, 40 })
            .Concat(image.Take(40)).Concat(tail).ToArray());
        for (int pos = 40, fragment = 1; pos < size; pos += 30, fragment++)
        {
            byte[] chunk = image.Skip(pos).Take(30).ToArray();
            packets.Add(new byte[] { 0x10, (byte)(0x10 | fragment), (byte)chunk.Length }.Concat(chunk).Concat(tail).ToArray());
        }
        return packets.ToArray();
    }
}

[CollectionDefinition("service")]
public class ServiceCollection : ICollectionFixture<ServiceFixture> { }

[Collection("service")]
public class ServiceTests
{
    [Fact]
    public void ImageFragmentsAreWrittenUnderTheNamesDirectoryMonitorServiceParses()
    {
        const int node = 11020;
        string images = Path.Combine(ServiceFixture.Folder, "../DirectoryMonitorService/incoming");   // ImageFolder
        foreach (string old in Directory.GetFiles(images, node + "_*"))
            File.Delete(old);
        string otherNode = Path.Combine(images, node + "1_01_1_01_8_49_-60_100_0");
        File.WriteAllBytes(otherNode, new byte[30]);

        ServiceFixture.Send(ServiceFixture.Image(node, 100));
        // the start fragment removes this node's old fragments only
        Assert.True(File.Exists(otherNode));
        File.Delete(otherNode);

        // nodeID_imageType_imageNumber_fragment_rasterLength_battery_rssi_imageTotalBytes_timestamp; battery (0x60-24)*100/146
        string[] names = Directory.GetFiles(images, node + "_*").Select(Path.GetFileName).OrderBy(n => n).ToArray();
        Assert.Equal(new[] { "11020_00_1_00_8_49_-60_100", "11020_01_1_01_8_49_-60_100", "11020_01_1_02_8_49_-60_100" },
            names.Select(n => n.Substring(0, n.LastIndexOf('_'))));
        Assert.Equal(Enumerable.Range(40, 30).Select(i => (byte)(i * 7)), File.ReadAllBytes(Path.Combine(images, names[1])));
        foreach (string name in names)
            File.Delete(Path.Combine(images, name));
    }

    [Fact]
    public void IpcClientMakesTheCollectorSendTheMessage()
    {
        using (var node = new UdpClient(new IPEndPoint(IPAddress.Parse("127.0.0.2"), 0)))
        {
            ChannelServices.RegisterChannel(new IpcClientChannel(), false);
            var sender = (IDataSender)Activator.GetObject(typeof(IDataSender), "ipc://LoRaDataCollectorService/LoRaDataCollector");
            sender.SendMessage("PING 11030", (IPEndPoint)node.Client.LocalEndPoint);

            node.Client.ReceiveTimeout = 5000;
            IPEndPoint from = null;
            Assert.Equal("PING 11030", System.Text.Encoding.ASCII.GetString(node.Receive(ref from)));
            Assert.Equal(ServiceFixture.Port, from.Port);
        }
    }

    [Fact]
    public void ReadingOfEachFormatIsStoredAndAnUnknownNodeIsLogged()
    {
        // node: reading the packet carries (legacy 0x12, 0x14, WTR 0x18/0x19 two channels, humidity 0x22/0x24, ENG, Modbus);
        // a Modbus register n of converter c is node c+n, in the new scheme "0/1/c+n/0/0/0", which is NodeID c+n
        var expected = new Dictionary<int, float> {
            { 11001, 1234 }, { 11002, 2345 }, { 11003, 100 }, { 11003 + 0x400000, 200 }, { 11004, 300 }, { 11004 + 0x400000, 400 },
            { 11005, 74565 }, { 11006, 70000 }, { 11007, 12.5f }, { 100, 5 }, { 101, 6 } };
        // float packets of 9 registers from converters 110 and 120
        Func<int, string> floats = c => "1100" + c.ToString("X2") + string.Concat(Enumerable.Range(c, 9).Select(n =>
            { expected[n] = n + 0.5f; return BitConverter.ToString(BitConverter.GetBytes(n + 0.5f).Reverse().ToArray()).Replace("-", ""); })) + "C400000001";
        string[] modbus = { "11006400050006C400000001", floats(110), floats(120) };
        int[] nodes = expected.Keys.Concat(new[] { 11999 }).ToArray();
        Cleanup(nodes);
        foreach (int node in expected.Keys)
            ServiceFixture.Sql("INSERT INTO NodeSettings (NodeID, Description, Units) VALUES (@p0, 'test 011', 'PSI')", node);
        try
        {
            ServiceFixture.Send(new[] { "00120004D201C400002AF9", "0014000929015A14C400002AFA", "00180001006400C8C400002AFB",
                "00190001012C01905A14C400002AFC", "002201234501C400002AFD", "0024011170015A14C400002AFE",
                "030000FF002A014148000000C4", "001200000101C400002EDF" }.Concat(modbus).Select(ServiceFixture.Hex).ToArray());

            foreach (int node in nodes)
                Assert.Equal(node == 11999 ? new float[0] : new[] { expected[node] },
                    ServiceFixture.Rows("SELECT Data FROM Readings WHERE NodeID = @p0", node).Select(row => Convert.ToSingle(row[0])));
            Assert.Contains("Node ID 11999:6/1/223/0/5/0 does not exist in the database.", ServiceFixture.Log());
        }
        finally
        {
            Cleanup(nodes);
        }
    }

    [Fact]
    public void FinishedImageIsAnsweredWithTheBackChannelReading()
    {
        Cleanup(11040);
        ServiceFixture.Sql("INSERT INTO NodeSettings (NodeID, Description, Units, Precision, DeviceID, IPAddress, DEV_EUI) " +
            "VALUES (11040, 'test 011', 'PSI', 2, 11041, '127.0.0.2', '0011223344556677')");
        ServiceFixture.Sql("INSERT INTO Readings (Timestamp, NodeID, Data) VALUES (@p0, 11040, 123.45)", DateTime.Now.AddHours(1));
        try
        {
            // the downlink goes to 127.0.0.2 at the collector's own port, which this machine can't bind twice: watch it raw
            using (var raw = new Socket(AddressFamily.InterNetwork, SocketType.Raw, ProtocolType.Udp))
            {
                raw.Bind(new IPEndPoint(IPAddress.Parse("127.0.0.2"), 0));
                raw.ReceiveTimeout = 5000;
                ServiceFixture.Send(ServiceFixture.Image(11041, 70));
                byte[] buffer = new byte[2048];
                for (;;)
                {
                    int length = raw.Receive(buffer);
                    int udp = (buffer[0] & 0xF) * 4;
                    if ((buffer[udp + 2] << 8 | buffer[udp + 3]) != ServiceFixture.Port)
                        continue;
                    // 1 2 3 . 4 5 in BCD with the decimal position 3, unit 0 (PSI), then DEV_EUI
                    Assert.Equal("123453000011223344556677", BitConverter.ToString(buffer, udp + 8, length - udp - 8).Replace("-", ""));
                    break;
                }
            }
        }
        finally
        {
            Cleanup(11040);
        }
    }

    static void Cleanup(params int[] nodes)
    {
        foreach (int node in nodes)
            foreach (string table in new[] { "Readings", "Diagnostic", "NodeStatus", "WTRReadings", "NodeSettings" })
                ServiceFixture.Sql("DELETE FROM " + table + " WHERE NodeID = @p0", node);
    }
}
