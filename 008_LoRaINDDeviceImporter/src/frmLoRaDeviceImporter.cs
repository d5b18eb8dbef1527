using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace LoRa_IND_DeviceImporter
{
    // Main form: imports devices from a CSV file (one device a line:
    // DevEUI,NodeID,Description,SampleRate,MinGauge,MaxGauge,FreqSubBand,Port,Mode,SubChannel,SubID,NodesPerDevice,BaseType),
    // shows them as the gateway's device records, opens their node settings and the gateway manager.
    public class frmLoRaDeviceImporter : Form
    {
        private readonly List<CSVDeviceConfig> m_Devices = new List<CSVDeviceConfig>();
        private Label lblGatewayIP;
        private TextBox txtGatewayIP;
        private Button btnImport;
        private Button btnNodeSettings;
        private Button btnGatewayManager;
        private DataGridView deviceGridView;
        private Label lblStatus;

        public frmLoRaDeviceImporter()
        {
            ClientSize = new System.Drawing.Size(880, 380);
            lblGatewayIP = new Label { Text = "Gateway IP:", Left = 10, Top = 14, Width = 80 };
            txtGatewayIP = new TextBox { Name = "txtGatewayIP", Text = new NodeSetting().GW_IPAddress, Left = 90, Top = 10, Width = 150 };
            btnImport = new Button { Name = "btnImport", Text = "Import CSV...", Left = 250, Top = 8, Width = 110 };
            btnNodeSettings = new Button { Name = "btnNodeSettings", Text = "Node Settings...", Left = 365, Top = 8, Width = 120 };
            btnGatewayManager = new Button { Name = "btnGatewayManager", Text = "Gateway Manager...", Left = 490, Top = 8, Width = 140 };
            deviceGridView = new DataGridView { Left = 10, Top = 45, Width = 860, Height = 300, ReadOnly = true, AllowUserToAddRows = false,
                Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right };
            lblStatus = new Label { Name = "lblStatus", Left = 10, Top = 355, Width = 860, Anchor = AnchorStyles.Bottom | AnchorStyles.Left };
            btnImport.Click += btnImport_Click;
            btnNodeSettings.Click += btnNodeSettings_Click;
            btnGatewayManager.Click += btnGatewayManager_Click;
            Controls.AddRange(new Control[] { lblGatewayIP, txtGatewayIP, btnImport, btnNodeSettings, btnGatewayManager, deviceGridView, lblStatus });
            Text = "LoRa Device Importer";
        }

        private void btnImport_Click(object sender, EventArgs e)
        {
            using (var dlg = new OpenFileDialog { Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*" })
            {
                if (dlg.ShowDialog(this) == DialogResult.OK)
                    ImportCSV(dlg.FileName);
            }
        }

        public void ImportCSV(string fileName)
        {
            m_Devices.Clear();
            foreach (string line in File.ReadAllLines(fileName).Where(l => l.Trim().Length > 0))
            {
                string[] f = line.Split(',').Select(s => s.Trim()).ToArray();
                var device = new CSVDeviceConfig
                {
                    DeviceEUI = f[0], NodeID = int.Parse(f[1]), NodeDescription = f[2], SampleRate = int.Parse(f[3]),
                    MinGaugeValue = int.Parse(f[4]), MaxGaugeValue = int.Parse(f[5]), FreqSubBand = byte.Parse(f[6]),
                    PortNumber = byte.Parse(f[7]), Mode = byte.Parse(f[8]), SubChannel = byte.Parse(f[9]), SubID = byte.Parse(f[10]),
                    NumNodesPerDevice = int.Parse(f[11]), BASE_TYPE = (DEVICE_BASE_TYPE_900)Enum.Parse(typeof(DEVICE_BASE_TYPE_900), f[12], true)
                };
                // The device id is the DevEUI's last four bytes, the ones its AppKey is derived from.
                for (int i = 0; i < device.LoRaDeviceID.Length; i++)
                    device.LoRaDeviceID[i] = Convert.ToByte(f[0].Substring(8 + 2 * i, 2), 16);
                m_Devices.Add(device);
            }
            deviceGridView.DataSource = m_Devices.Select(d => new DeviceInfo
            {
                DevEUI = d.DeviceEUI, JoinEUI = d.JoinEUI, AppKey = d.AppKey, ELVONEXDeviceID = d.ELVONEXDeviceID,
                Description = d.NodeDescription, ExtraInfo = d.ExtraInfo
            }).Distinct(new EqComparer()).ToList();
            lblStatus.Text = m_Devices.Count + " devices imported from " + fileName;
        }

        private void btnNodeSettings_Click(object sender, EventArgs e)
        {
            var nodes = new SortableList<NodeSetting>(m_Devices.Select(d => new NodeSetting
            {
                NodeID = d.NodeID, Description = d.NodeDescription, SampleRateSec = d.SampleRate, MinValue = d.MinGaugeValue,
                MaxValue = d.MaxGaugeValue, DeviceIDStr = d.ELVONEXDeviceID, FreqSubBandStr = d.FreqSubBand.ToString(),
                PortNumberStr = d.PortNumber.ToString(), NodeIDStr = d.NodeID.ToString(), ModeStr = d.Mode.ToString(),
                SubChannelStr = d.SubChannel.ToString(), SubIDStr = d.SubID.ToString(), NumOfNodesPerDevice = d.NumNodesPerDevice,
                DeviceType = d.BASE_TYPE.ToString(), DEV_EUI = d.DeviceEUI, GW_IPAddress = txtGatewayIP.Text
            }).ToList());
            using (var updater = new frmLoRaDeviceUpdater())
            {
                updater.GridView.DataSource = nodes;
                // A click on a column header sorts by it, again reverses the order.
                updater.GridView.ColumnHeaderMouseClick += (s, args) =>
                {
                    var column = updater.GridView.Columns[args.ColumnIndex];
                    bool ascending = updater.SortPropertyName == column.Name && column.HeaderCell.SortGlyphDirection == SortOrder.Ascending;
                    updater.SortPropertyName = column.Name;
                    if (ascending) updater.DefaultSortDescending(); else updater.DefaultSort();
                };
                updater.Shown += (s, args) => updater.DefaultSort();
                updater.ShowDialog(this);
            }
        }

        private void btnGatewayManager_Click(object sender, EventArgs e)
        {
            using (var manager = new frmGatewayManager())
            {
                manager.SetIPAddress(txtGatewayIP.Text);
                manager.SetFreqSubband(m_Devices.Count > 0 ? m_Devices[0].FreqSubBand.ToString() : "1");
                manager.ShowDialog(this);
                if (manager.IsFrequencyChanged())
                    lblStatus.Text = "Gateway " + txtGatewayIP.Text + ": frequency sub-band changed.";
            }
        }
    }
}
