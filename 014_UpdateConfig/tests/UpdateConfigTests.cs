using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Xunit;

namespace UpdateConfig.Tests {
  public class UpdateConfigTests {
    const string Config = "DirectoryMonitorService.exe.config";

    static string RunIn (string configText) {
      string dir = Path.Combine (Path.GetTempPath (), "updcfg" + Guid.NewGuid ().ToString ("N"));
      Directory.CreateDirectory (dir);
      File.WriteAllText (Path.Combine (dir, Config), configText);
      string before = Environment.CurrentDirectory;
      Environment.CurrentDirectory = dir;
      try {
        Assembly.Load ("UpdateConfig").EntryPoint.Invoke (null, new object[] { new string[0] });
      } finally {
        Environment.CurrentDirectory = before;
      }
      return dir;
    }

    static string Node (int id, int offset) {
      string s = "    <add key=\"device.nodeID" + id + ".totalDigits\" value=\"7\"/>\n";
      for (int i = 0; i < 7; i++) s += "    <add key=\"device.nodeID" + id + ".centerX" + i + "\" value=\"" + (offset + i * 10) + "\"/>\n";
      for (int i = 0; i < 7; i++) s += "    <add key=\"device.nodeID" + id + ".centerY" + i + "\" value=\"" + (offset + 5) + "\"/>\n";
      s += "    <add key=\"device.nodeID" + id + ".digitColumns\" value=\"8\"/>\n";
      s += "    <add key=\"device.nodeID" + id + ".digitRows\" value=\"12\"/>\n";
      return s;
    }

    static string OldConfig () {
      return "<?xml version=\"1.0\"?>\n<configuration>\n  <appSettings>\n" +
        "    <add key=\"oldFilesTimeoutMinutes\" value=\"30\"/>\n" +
        "    <add key=\"totalFragmentsPerImage\" value=\"4\"/>\n" +
        Node (1000, 20) + Node (1001, 40) +
        "  </appSettings>\n</configuration>\n";
    }

    [Fact]
    public void OldTwoNodeConfigIsMigrated () {
      string dir = RunIn (OldConfig ());
      string[] lines = File.ReadAllLines (Path.Combine (dir, Config));
      Func<string, string> value = key => lines.Single (l => l.Contains ("key=\"" + key + "\"")).Split ('=')[2];

      Assert.Equal (OldConfig (), File.ReadAllText (Path.Combine (dir, Config + ".OLD")));
      Assert.DoesNotContain (lines, l => l.Contains ("totalFragmentsPerImage") || l.Contains ("centerX0"));
      Assert.Equal ("\"190\"/>", value ("initialPayloadBytes"));
      Assert.Equal ("\"198\"/>", value ("secondaryPayloadBytes"));
      foreach (int id in new[] { 1000, 1001 }) {
        int offset = id == 1000 ? 20 : 40;
        string n = "device.nodeID" + id + ".";
        Assert.Equal ("\"" + string.Join (", ", Enumerable.Range (0, 7).Select (i => offset + i * 10)) + "\"/>", value (n + "centerX"));
        Assert.Equal ("\"" + string.Join (", ", Enumerable.Repeat (offset + 5, 7)) + "\"/>", value (n + "centerY"));
        Assert.Equal ("\"8\"/>", value (n + "resizeCols"));
        Assert.Equal ("\"12\"/>", value (n + "resizeRows"));
        Assert.Equal ("\"200\"/>", value (n + "brightValueThreshold"));
        Assert.Equal ("\"2\"/>", value (n + "decimals"));
      }
    }

    [Fact]
    public void ResizeSettingsBeforeTheDigitRowsAreKept () {
      string digitColumns = "    <add key=\"device.nodeID1001.digitColumns\"";
      string resize = "    <add key=\"device.nodeID1001.resizeCols\" value=\"9\"/>\n    <add key=\"device.nodeID1001.resizeRows\" value=\"13\"/>\n";
      string[] lines = File.ReadAllLines (Path.Combine (RunIn (OldConfig ().Replace (digitColumns, resize + digitColumns)), Config));
      Assert.Equal (new[] { "\"9\"/>", "\"13\"/>" }, lines.Where (l => l.Contains ("nodeID1001.resize")).Select (l => l.Split ('=')[2]));
    }

    [Fact]
    public void NewConfigIsLeftAlone () {
      string text = OldConfig ().Replace ("</appSettings>", "  <add key=\"device.nodeID1000.brightValueThreshold\" value=\"200\"/>\n  </appSettings>");
      string dir = RunIn (text);
      Assert.Equal (text, File.ReadAllText (Path.Combine (dir, Config)));
      Assert.False (File.Exists (Path.Combine (dir, Config + ".OLD")));
    }
  }
}
