using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;
using Service = DirectoryMonitorService.DirectoryMonitorService;

namespace DirectoryMonitorService.Tests
{
    // One class: the service runs in-process in one working folder (the config's folders are relative to it).
    public class DirectoryMonitorServiceTests : IDisposable
    {
        const int Node = 1000; // configured in App.config: 6 digits 12x16, 1 decimal
        const string Db = "Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData;User ID=sa;Password=sa";
        static readonly string[] Font = {
            "01110 10001 10011 10101 11001 10001 01110", "00100 01100 00100 00100 00100 00100 01110",
            "01110 10001 00001 00010 00100 01000 11111", "11111 00010 00100 00010 00001 10001 01110",
            "00010 00110 01010 10010 11111 00010 00010", "11111 10000 11110 00001 00001 10001 01110",
            "00110 01000 10000 11110 10001 10001 01110", "11111 00001 00010 00100 01000 01000 01000",
            "01110 10001 10001 01110 10001 10001 01110", "01110 10001 10001 01111 00001 00010 01100" };
        static readonly Service service;
        static int imageNumber;

        static DirectoryMonitorServiceTests()
        {
            string work = Path.Combine(Path.GetTempPath(), "dms" + Guid.NewGuid().ToString("N"));
            foreach (string d in new[] { "incoming", "assembled", "processed", "imageArchive", "digits", "rules" })
                Directory.CreateDirectory(Path.Combine(work, d));
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            Directory.CreateDirectory(Path.Combine(work, "model"));
            foreach (string f in Directory.GetFiles(Path.Combine(bin, "model")))
                File.Copy(f, Path.Combine(work, "model", Path.GetFileName(f)));
            Environment.CurrentDirectory = work;
            service = new Service();
        }

        // Digits 0-9 of DejaVu Sans Mono Bold, each scaled into a 12x16 cell as the 5x7 font is (rows 1-14, columns 1-10).
        static readonly byte[][,] DejaVu = Glyphs(new FontFamily("DejaVu Sans Mono"));

        static byte[][,] Glyphs(FontFamily family)
        {
            var paths = Enumerable.Range(0, 10).Select(d => new GraphicsPath()).ToArray();
            for (int d = 0; d < 10; d++)
                paths[d].AddString(d.ToString(), family, (int)FontStyle.Bold, 100, PointF.Empty, StringFormat.GenericTypographic);
            RectangleF all = paths.Select(p => p.GetBounds()).Aggregate(RectangleF.Union);
            return paths.Select(p =>
            {
                using (var bmp = new Bitmap(12, 16))
                using (var g = Graphics.FromImage(bmp))
                {
                    var m = new Matrix();
                    m.Translate(1, 1); m.Scale(10 / all.Width, 14 / all.Height); m.Translate(-all.X, -all.Y);
                    p.Transform(m);
                    g.Clear(Color.FromArgb(30, 30, 30));
                    g.SmoothingMode = SmoothingMode.AntiAlias;
                    g.FillPath(new SolidBrush(Color.FromArgb(220, 220, 220)), p);
                    var px = new byte[16, 12];
                    for (int y = 0; y < 16; y++)
                        for (int x = 0; x < 12; x++) px[y, x] = bmp.GetPixel(x, y).R;
                    return px;
                }
            }).ToArray();
        }

        // Odometer picture: one 12x16 cell per wheel; a wheel at 2.5 shows the lower half of 2 over the upper half of 3.
        static byte[] Picture(params double[] wheels) => Picture((d, row, x) => (byte)(row >= 1 && row <= 14 && x >= 1 && x <= 10
            && Font[d].Split(' ')[(row - 1) / 2][(x - 1) / 2] == '1' ? 220 : 30), wheels);

        static byte[] Picture(Func<int, int, int, byte> pixel, params double[] wheels)
        {
            var px = new byte[16, 12 * wheels.Length];
            for (int k = 0; k < wheels.Length; k++)
                for (int y = 0; y < 16; y++)
                {
                    int s = (int)Math.Round(wheels[k] * 16) + y, row = s % 16;
                    for (int x = 0; x < 12; x++)
                        px[y, 12 * k + x] = double.IsNaN(wheels[k]) ? (byte)30 : pixel(s / 16 % 10, row, x);
                }
            return px.Cast<byte>().ToArray();
        }

        // Fragment files as 011 writes them: 190 bytes, then 198 per fragment; returns their names.
        static string[] Fragments(string folder, int node, byte[] image, int width)
        {
            int number = Interlocked.Increment(ref imageNumber);
            long ticks = DateTime.Now.Ticks;
            var names = new System.Collections.Generic.List<string>();
            for (int i = 0, at = 0; at < image.Length; at += i++ == 0 ? 190 : 198)
            {
                string name = $"{node}_{(i == 0 ? "00" : "01")}_{number}_{i:D2}_{width}_80_200_{image.Length}_{ticks + i}";
                File.WriteAllBytes(Path.Combine("rules", "tmp"), image.Skip(at).Take(i == 0 ? 190 : 198).ToArray());
                File.Move(Path.Combine("rules", "tmp"), Path.Combine(folder, name));
                names.Add(name);
            }
            return names.ToArray();
        }

        static object Call(string method, params object[] args)
        {
            MethodInfo m = typeof(Service).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance);
            return m.Invoke(service, args);
        }

        static object Sql(string text, params object[] values)
        {
            using (var c = new SqlConnection(Db))
            using (var cmd = new SqlCommand(text, c))
            {
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                c.Open();
                return cmd.ExecuteScalar();
            }
        }

        static float WaitForReading(DateTime since)
        {
            for (int i = 0; i < 300; i++, Thread.Sleep(100))
            {
                object data = Sql("SELECT Data FROM Readings WHERE NodeID = @p0 AND Timestamp >= @p1", Node, since);
                if (data != null) return Convert.ToSingle(data);
            }
            throw new TimeoutException("no reading row for node " + Node);
        }

        static bool started;

        void StartService()
        {
            Sql("DELETE FROM NodeSettings WHERE NodeID = @p0", Node);
            Sql("INSERT INTO NodeSettings (NodeID, Description, Units) VALUES (@p0, 'odometer test', 'm3')", Node);
            if (!started) service.Start();
            started = true;
        }

        public void Dispose()
        {
            if (!started) return;
            foreach (string table in new[] { "Readings", "NodeStatus", "Diagnostic", "NodeSettings" })
                Sql("DELETE FROM " + table + " WHERE NodeID = @p0", Node);
        }

        [Fact]
        public void FragmentsBecomeReadingRowAndArchivedFiles()
        {
            StartService();
            DateTime since = DateTime.Now.AddSeconds(-1);
            string[] names = Fragments("incoming", Node, Picture(double.NaN, 0, 4, 5, 2, 7), 72);

            Assert.Equal(452.7f, WaitForReading(since), 3);
            Thread.Sleep(500);
            Assert.Equal(1, Convert.ToInt32(Sql("SELECT count(*) FROM Readings WHERE NodeID = @p0", Node)));
            Assert.All(names, n => Assert.True(File.Exists(Path.Combine("processed", n))));
            Assert.Empty(Directory.GetFiles("incoming"));
            // the assembled image is named after the fragment that completed it
            string image = Path.GetFileNameWithoutExtension(Assert.Single(Directory.GetFiles("imageArchive", names[0].Substring(0, 5) + "*_" + names[0].Split('_')[2] + "_*.pgm")));
            Assert.Equal(6, Directory.GetFiles("digits", image + "_?.pgm").Length);
        }

        [Fact]
        public void WheelsBetweenDigitsRollOverIntoTheNextDigit()
        {
            StartService();
            DateTime since = DateTime.Now.AddSeconds(-1);
            Fragments("incoming", Node, Picture(double.NaN, 0, 0, 1, 2.5, 9.5), 72); // 012.9 rolling to 013.0
            Assert.Equal(13.0f, WaitForReading(since), 3);
        }

        [Fact]
        public void DigitsOfACommonFontReadAsShown()
        {
            StartService();
            DateTime since = DateTime.Now.AddSeconds(-1);
            Fragments("incoming", Node, Picture((d, row, x) => DejaVu[d][row, x], double.NaN, 4, 5, 2, 7, 0), 72);
            Assert.Equal(4527.0f, WaitForReading(since), 3);
        }

        // A command in the repository's root folder (as the README gives it); returns what it prints.
        static string Shell(string command, bool output = false)
        {
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(root, "start.sh")))
                root = Path.GetDirectoryName(root.TrimEnd('/'));
            var start = new ProcessStartInfo("bash", "-c '" + command + "'") { WorkingDirectory = root, UseShellExecute = false, RedirectStandardOutput = output };
            using (Process process = Process.Start(start))
            {
                string text = output ? process.StandardOutput.ReadToEnd() : "";
                process.WaitForExit();
                return text;
            }
        }

        [Fact]
        public void PictureSentThroughTheGatewayBecomesReadingAndDownlink()
        {
            // both services as the README starts them; the collector writes fragments into this service's incoming/
            const string folder = "/tmp/lora-suite/", log = folder + "DirectoryMonitorService/logs/DirectoryMonitorService.log";
            StartService();
            Sql("UPDATE NodeSettings SET Precision = 1, DeviceID = @p0, IPAddress = '127.0.0.2', DEV_EUI = '0011223344556677' WHERE NodeID = @p0", Node);
            Shell("kill $(cat " + folder + "DirectoryMonitorService/DirectoryMonitorService.lock); rm -f " + log);
            Shell("./start.sh LoRaDataCollectorService stop; ./start.sh LoRaDataCollectorService; ./start.sh DirectoryMonitorService");
            try
            {
                for (int i = 0; i < 100 && !(File.Exists(log) && File.ReadAllText(log).Contains("File Watcher Started")); i++)
                    Thread.Sleep(100);
                string picture = Path.GetFullPath("rules/odometer.pgm");
                File.WriteAllBytes(picture, System.Text.Encoding.ASCII.GetBytes("P5\n72 16\n255\n").Concat(Picture(double.NaN, 8, 3, 9, 1, 5)).ToArray());
                DateTime since = DateTime.Now;

                string gateway = Shell("python3 stubs/gateway/udp/gateway.py --wait 5 image:node=" + Node + ",file=" + picture, true);

                Assert.Equal(8391.5f, WaitForReading(since), 3);
                // 8 3 9 1 5 in BCD with the decimal position 4, unit 25 (m3 is none of the downlink units: "(BLANK)"), DEV_EUI
                Assert.Contains("received from 127.0.0.1:11100 at port 11100: 839154190011223344556677", gateway);
            }
            finally
            {
                Shell("./start.sh LoRaDataCollectorService stop; kill $(cat " + folder + "DirectoryMonitorService/DirectoryMonitorService.lock)");
            }
        }

        [Fact]
        public void FragmentCountDuplicatesAndUnknownNodes()
        {
            if (!Service.GlobalVariables.deviceList.Contains(Node)) Service.GlobalVariables.deviceList.Add(Node);
            string folder = "rules/count/";
            Directory.CreateDirectory(folder);
            Directory.CreateDirectory("rules/archive");
            string[] names = Fragments(folder, Node, new byte[1152], 72);
            Func<string, object[]> check = name => new object[] { folder + name, folder, "rules/archive/", 0, 0 };

            // 190 bytes + 5 x 198: six fragments; ready only once all six are in
            File.Move(folder + names[5], "rules/" + names[5]);
            Assert.Equal((false, 6), Call("CheckAllFragmentsReceived", check(names[4])));
            File.Move("rules/" + names[5], folder + names[5]);
            // a second copy of fragment 2 goes to the archive when any fragment comes in
            File.Copy(folder + names[2], folder + names[2] + "1");
            Assert.Equal((true, 6), Call("CheckAllFragmentsReceived", check(names[5])));
            Assert.Single(Directory.GetFiles("rules/archive", names[2].Substring(0, 12) + "*"));
            Assert.Equal(6, Directory.GetFiles(folder).Length);
            // one fragment for 190 bytes, two for 191
            Assert.Equal(1, ((ValueTuple<bool, int>)Call("CheckAllFragmentsReceived", check(names[0].Replace("_1152_", "_190_")))).Item2);
            Assert.Equal(2, ((ValueTuple<bool, int>)Call("CheckAllFragmentsReceived", check(names[0].Replace("_1152_", "_191_")))).Item2);
            // a node missing from the configuration is never assembled
            string[] other = Fragments(folder, 1999, new byte[190], 72);
            Assert.Equal((false, 1), Call("CheckAllFragmentsReceived", check(other[0])));
            // a file that is no fragment is passed over; another image's fragments don't complete a new one
            File.WriteAllText(folder + Node + "_notes.txt", "");
            Assert.Equal((false, 0), Call("CheckAllFragmentsReceived", check(Node + "_notes.txt")));
            string[] next = Fragments(folder, Node, new byte[1152], 72);
            File.Delete(folder + next[3]);
            Assert.Equal((false, 6), Call("CheckAllFragmentsReceived", check(next[5])));
        }

        [Fact]
        public void FragmentsReassembleToPgmOfRasterWidth()
        {
            string folder = "rules/assemble/";
            Directory.CreateDirectory(folder);
            Directory.CreateDirectory("rules/assembled");
            byte[] image = Picture(1, 2, 3, 4, 5, 6);
            Fragments(folder, Node, new byte[190], 72); // another image of the node
            string[] names = Fragments(folder, Node, image, 72);

            var result = ((int, string, int, int, int, string, long))Call("ReconstructImage", folder + names[5], folder, "rules/assembled/", "rules/", 6, 0);

            Assert.Equal((Node, 72, 16), (result.Item1, result.Item4, result.Item5));
            byte[] pgm = File.ReadAllBytes("rules/assembled/" + result.Item6);
            Assert.Equal("P5\n72 16\n255\n", new string(pgm.Take(pgm.Length - image.Length).Select(b => (char)b).ToArray()));
            Assert.Equal(image, pgm.Skip(pgm.Length - image.Length));

            // a digit is cut around its center, also below the top rows
            var tall = new byte[32, 12];
            tall[24, 6] = 255;
            byte[] digit = File.ReadAllBytes("rules/" + ((ValueTuple<string, int>)Call("ExtractDigitPGM", tall, "tall.pgm", "rules/", 12, 32, Node, 1, 0, 6, 24, 12, 16)).Item1);
            Assert.Equal(255, digit[digit.Length - 16 * 12 + 8 * 12 + 6]);
        }

        [Fact]
        public void BlankDigitsAreTold()
        {
            Func<double, int> check = wheel =>
            {
                string file = "digits/blank" + wheel + ".pgm";
                File.WriteAllBytes(file, System.Text.Encoding.ASCII.GetBytes("P5\n12 16\n255\n").Concat(Picture(wheel)).ToArray());
                return (((int, int, int))Call("BlankDigitCheck", Node, 0, file)).Item1;
            };
            Assert.Equal(0, check(double.NaN));
            Assert.Equal(1, check(1));
        }
    }
}
