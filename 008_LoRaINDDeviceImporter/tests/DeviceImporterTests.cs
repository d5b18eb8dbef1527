using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using LoRa_IND_DeviceImporter;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class DeviceImporterTests
{
    const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance;

    internal static T Field<T>(object form, string name) => (T)form.GetType().GetField(name, Private).GetValue(form);

    static string WriteCsv()
    {
        string path = Path.Combine(Path.GetTempPath(), "lora-importer-test.csv");
        File.WriteAllLines(path, new[] {
            "0080000000008002,8002,Line pressure east,300,0,100,2,2,1,1,2,4,MODBUS",
            "0080000000008001,8001,Tank pressure north,900,0,150,2,1,0,0,0,1,STANDALONE" });
        return path;
    }

    [Fact]
    public void MainFormStartsAndShows()
    {
        using (var form = new frmLoRaDeviceImporter())
        {
            form.Show();
            Application.DoEvents();
            Assert.True(form.Visible);
            Assert.Equal("192.168.2.1", Field<TextBox>(form, "txtGatewayIP").Text);
        }
    }

    [Fact]
    public void ImportedDevicesShowDerivedValuesAndSortableNodeSettings()
    {
        using (var form = new frmLoRaDeviceImporter())
        {
            form.Show();
            form.ImportCSV(WriteCsv());
            var devices = (List<DeviceInfo>)Field<DataGridView>(form, "deviceGridView").DataSource;
            Assert.Equal(2, devices.Count);
            Assert.Equal("00008002", devices[0].ELVONEXDeviceID);
            Assert.Equal(new CSVDeviceConfig { DeviceEUI = "0080000000008002" }.AppKey, devices[0].AppKey);
            Assert.Equal("MODBUS:300:0:100:4", devices[0].ExtraInfo);

            var seen = new List<string>();
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                var updater = Application.OpenForms.OfType<frmLoRaDeviceUpdater>().FirstOrDefault();
                if (updater == null) return;
                timer.Stop();
                DataGridView grid = updater.GridView;
                seen.Add(string.Join(",", grid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["NodeID"].Value + "/" + r.Cells["Units"].Value)));
                // The current cell moved from the last row to the first: the dialog stays open, the rows in their order.
                Action moveUp = () =>
                {
                    try { for (int i = grid.RowCount - 1; i >= 0; i--) grid.CurrentCell = grid.Rows[i].Cells[1]; }
                    catch (Exception ex) { seen.Add(ex.GetType().Name); }
                    seen.Add(string.Join(",", grid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["NodeID"].Value)) + (updater.Visible ? " open" : ""));
                };
                moveUp();
                var onHeaderClick = typeof(DataGridView).GetMethod("OnColumnHeaderMouseClick", Private);
                var click = new DataGridViewCellMouseEventArgs(grid.Columns["NodeID"].Index, -1, 0, 0, new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0));
                onHeaderClick.Invoke(grid, new object[] { click });
                onHeaderClick.Invoke(grid, new object[] { click });
                moveUp();
                var list = (SortableList<NodeSetting>)grid.DataSource;
                try { bool sorted = ((System.ComponentModel.IBindingList)list).IsSorted; list.RemoveSort(); seen.Add(sorted + " then " + ((System.ComponentModel.IBindingList)list).IsSorted); }
                catch (Exception ex) { seen.Add(ex.GetType().Name); }
                updater.Close();
            };
            timer.Start();
            Field<Button>(form, "btnNodeSettings").PerformClick();
            Assert.Equal(new[] { "8001/PSI,8002/PSI", "8001,8002 open", "8002,8001 open", "True then False" }, seen);
        }
    }

    [Fact]
    public void GatewayManagerSetsSubBandAndRefusesWrongPassword()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!Directory.Exists(Path.Combine(root, "stubs"))) root = Path.GetDirectoryName(root);
        Process.Start("bash", Path.Combine(root, "stubs/gateway/rest/start.sh")).WaitForExit();
        string saved = "/tmp/lora-suite/gateway/lora.json";
        File.Delete(saved);

        Assert.Contains("Saving Frequency Sub Band succeeded.", new GatewayManagerRun().Set("1", 6));
        Assert.Equal("{\"frequencySubBand\": 7}", File.ReadAllText(saved));

        // The program reads its settings once: a second AppDomain runs the manager with a wrong password in its config.
        string config = Path.Combine(Path.GetTempPath(), "lora-importer-wrong-password.config");
        File.WriteAllText(config, File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
            .Replace(ConfigurationManager.AppSettings["GW_Password"], "rWSDcMgQJerZTTAIpywmdMTKybOBKAO+Xm9HjKFsugH1w1bFed75erZ8eZCVZI3w")); // "not-the-password"
        var domain = AppDomain.CreateDomain("wrong password", null,
            new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = config });
        try
        {
            var run = (GatewayManagerRun)domain.CreateInstanceAndUnwrap(typeof(GatewayManagerRun).Assembly.FullName, typeof(GatewayManagerRun).FullName);
            Assert.StartsWith("Cannot connect to the Gateway...", run.Set("7", 2, 2)); // the second press tries again
            Assert.Equal("{\"frequencySubBand\": 7}", File.ReadAllText(saved));
        }
        finally { AppDomain.Unload(domain); }
    }

    [Fact]
    public void AppKeyComesFromTheLastFourBytesOfTheDevEUI()
    {
        string key = new CSVDeviceConfig { DeviceEUI = "00800000A1B2C3D4" }.AppKey;
        Assert.Equal("2BAE34D7DDB00E21FF2AB823F17CA26D", key);
        Assert.Equal(key, new CSVDeviceConfig { DeviceEUI = "FFFFFFFFA1B2C3D4" }.AppKey);
        Assert.Equal("", new CSVDeviceConfig { DeviceEUI = "A1B2C3D4" }.AppKey);
    }

    [Theory]
    [InlineData(DEVICE_BASE_TYPE_900.STANDALONE, "STANDALONE:600:5:50", 0)]
    [InlineData(DEVICE_BASE_TYPE_900.MODBUS, "MODBUS:600:5:50:3", 0)]
    [InlineData(DEVICE_BASE_TYPE_900.HUMIDITY, "HUMIDITY:600:5:50", 1)]
    public void ExtraInfoAndBaseTypeFollowTheDeviceBaseType(DEVICE_BASE_TYPE_900 type, string extraInfo, int baseType)
    {
        var device = new CSVDeviceConfig { BASE_TYPE = type, SampleRate = 600, MinGaugeValue = 5, MaxGaugeValue = 50, NumNodesPerDevice = 3 };
        Assert.Equal(extraInfo, device.ExtraInfo);
        Assert.Equal(baseType, device.GetBaseType());
    }

    [Fact]
    public void DevicesAreEqualByTheirGatewayFieldsOnly()
    {
        var comparer = new EqComparer();
        var a = new DeviceInfo { DevEUI = "0080000000008001", AppKey = "K1", Description = "one", ExtraInfo = "x" };
        var b = new DeviceInfo { DevEUI = "0080000000008001", AppKey = "K1", Description = "two", ExtraInfo = "y" };
        Assert.True(comparer.Equals(a, b));
        Assert.Equal(comparer.GetHashCode(a), comparer.GetHashCode(b));
        Assert.False(comparer.Equals(a, new DeviceInfo { DevEUI = a.DevEUI, AppKey = "K2" }));
        Assert.False(comparer.Equals(a, null));
    }
}

// Opens the gateway manager on the stand-in, picks a sub-band (combo index) and presses Set (presses times): returns what the form says.
public class GatewayManagerRun : MarshalByRefObject
{
    public string Set(string currentSubBand, int index, int presses = 1)
    {
        using (var manager = new frmGatewayManager())
        {
            manager.Show();
            manager.SetIPAddress("127.0.0.1:8443");
            manager.SetFreqSubband(currentSubBand);
            DeviceImporterTests.Field<ComboBox>(manager, "Manager_Combo_FSB").SelectedIndex = index;
            for (int i = 0; i < presses; i++) DeviceImporterTests.Field<Button>(manager, "Manager_Set_FSB_Button").PerformClick();
            return DeviceImporterTests.Field<TextBox>(manager, "tbGateway_Management").Text;
        }
    }
}
