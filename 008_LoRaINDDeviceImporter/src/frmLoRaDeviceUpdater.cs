/*
 * Shows node settings in a grid with eight fixed, bound text columns above a Close button. The
 * layout is a one-column table whose top row fills the form and whose bottom row is 43 pixels
 * high. The constructor builds the controls, turns off automatic columns, then adds the columns.
 * Data is supplied from outside through GridView, and DefaultSort or DefaultSortDescending orders
 * it by the column named in SortPropertyName, or by the first column when that is empty.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace LoRa_IND_DeviceImporter
{
    public class frmLoRaDeviceUpdater : Form
    {
        /// <summary>
        /// Sum of the widths passed to AddColumn; the eight fixed columns give 90 + 200 + 6*75 =
        /// 740.
        /// </summary>
        private int totalColumnWidth;                   //total width of columns
        private string sortPropertyName;                //name of column to sort by after the form loads
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.TableLayoutPanel tableLayoutUpdatePanel;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.DataGridView deviceGridView;

        /// <summary>
        /// InitializeComponent must run first because it creates deviceGridView, which the next two
        /// calls configure.
        /// </summary>
        public frmLoRaDeviceUpdater()
        {
            InitializeComponent();
            InitializeDataGrid();
            SetColumns();
        }

        public int GetTotalColumnWidth()
        {
            return totalColumnWidth;
        }

        /// <summary>
        /// Estimates the content height by treating every row as tall as the header, plus one row
        /// for the header itself. With a 23-pixel header and a 512-pixel grid, 21 rows give 22*23 =
        /// 506 and return false, while 22 rows give 529 and return true.
        /// </summary>
        public bool VerticalScrollNeeded()
        {
            if ((deviceGridView.RowCount + 1) * deviceGridView.ColumnHeadersHeight > deviceGridView.Height)
                return true;
            else
                return false;
        }

        public DataGridView GridView
        {
            get { return deviceGridView; }
        }

        private void InitializeDataGrid()
        {
            // With AutoGenerateColumns off, binding a list shows only the columns added in
            // SetColumns, not every public property of the items.
            this.deviceGridView.AllowUserToAddRows = false;
            this.deviceGridView.AutoGenerateColumns = false;
            this.deviceGridView.ColumnHeadersDefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.deviceGridView.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
        }

        /// <summary>
        /// These property names match NodeSetting members; the first column, NodeID, is the
        /// fallback sort column.
        /// </summary>
        private void SetColumns()
        {
            AddColumn("DB Device ID", "NodeID", 90);
            AddColumn("Description", "Description", 200);
            AddColumn("Sample Rate (Sec.)", "SampleRateSec", 75);
            AddColumn("Unit", "Units", 75);
            AddColumn("Min Gauge", "MinValue", 75);
            AddColumn("Max Gauge", "MaxValue", 75);
            AddColumn("Min Alarm Trigger", "LCL", 75);
            AddColumn("Max Alarm Trigger", "UCL", 75);

        }

        /// <summary>
        /// Passing int.MaxValue as the width makes the column fill the remaining space instead of
        /// taking a fixed width.
        /// </summary>
        public void AddColumn(string columnTitle, string boundPropertyName, int width)
        {
            var newColumn = CreateGridColumn(columnTitle, boundPropertyName);
            if (width == int.MaxValue)
            {
                newColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            }
            else
            {
                newColumn.Width = width;

            }
            deviceGridView.Columns.Add(newColumn);
            // Adds the width even for a fill column, so the total reflects the widths requested,
            // not the widths drawn.
            totalColumnWidth += width;
        }

        /// <summary>
        /// Name is set to the property name so a column can be looked up by it, as DefaultSort
        /// does. Programmatic sort mode means header clicks do not sort; only calls to Sort do.
        /// </summary>
        private static DataGridViewColumn CreateGridColumn(string columnTitle, string boundPropertyName)
        {
            return new DataGridViewTextBoxColumn()
            {
                DataPropertyName = boundPropertyName,
                Name = boundPropertyName,
                HeaderText = columnTitle,
                SortMode = DataGridViewColumnSortMode.Programmatic
            };
        }

        public string SortPropertyName
        {
            get { return sortPropertyName; }
            set { sortPropertyName = value; }
        }

        public void ShowMessage(string message)
        {
            MessageBox.Show(message, "Device Importer", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        public void ShowError(string errorMessage)
        {
            MessageBox.Show(errorMessage, "Device Importer", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// A null or empty SortPropertyName falls back to column 0 (NodeID); otherwise it must
        /// equal a column Name, that is, a bound property name such as "UCL". The glyph is set
        /// after sorting so the header arrow matches the order applied.
        /// </summary>
        public void DefaultSort()
        {
            DataGridViewColumn columnToSort;
            if (String.IsNullOrEmpty(SortPropertyName))
                columnToSort = deviceGridView.Columns[0];
            else
                columnToSort = deviceGridView.Columns[SortPropertyName];

            deviceGridView.Sort(columnToSort, ListSortDirection.Ascending);
            columnToSort.HeaderCell.SortGlyphDirection = SortOrder.Ascending;
        }

        /// <summary>
        /// Chooses the column the same way as DefaultSort but sorts descending.
        /// </summary>
        public void DefaultSortDescending()
        {
            DataGridViewColumn columnToSort;
            if (String.IsNullOrEmpty(SortPropertyName))
                columnToSort = deviceGridView.Columns[0];
            else
                columnToSort = deviceGridView.Columns[SortPropertyName];

            deviceGridView.Sort(columnToSort, ListSortDirection.Descending);
            columnToSort.HeaderCell.SortGlyphDirection = SortOrder.Descending;
        }

        /// <summary>
        /// Closing also ends a ShowDialog call, and the designer gives this button a DialogResult
        /// of Cancel.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The component container is released only on explicit disposal, and base.Dispose then
            // releases the form's controls.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayoutUpdatePanel = new System.Windows.Forms.TableLayoutPanel();
            this.btnClose = new System.Windows.Forms.Button();
            this.deviceGridView = new System.Windows.Forms.DataGridView();
            this.tableLayoutUpdatePanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.deviceGridView)).BeginInit();
            this.SuspendLayout();
            // 
            // tableLayoutUpdatePanel
            // 
            this.tableLayoutUpdatePanel.ColumnCount = 1;
            this.tableLayoutUpdatePanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutUpdatePanel.Controls.Add(this.btnClose, 0, 1);
            this.tableLayoutUpdatePanel.Controls.Add(this.deviceGridView, 0, 0);
            this.tableLayoutUpdatePanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutUpdatePanel.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutUpdatePanel.Margin = new System.Windows.Forms.Padding(4);
            this.tableLayoutUpdatePanel.Name = "tableLayoutUpdatePanel";
            this.tableLayoutUpdatePanel.RowCount = 2;
            this.tableLayoutUpdatePanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutUpdatePanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 43F));
            this.tableLayoutUpdatePanel.Size = new System.Drawing.Size(784, 561);
            this.tableLayoutUpdatePanel.TabIndex = 0;
            // 
            // btnClose
            // 
            this.btnClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Font = new System.Drawing.Font("Constantia", 13.8F);
            this.btnClose.Location = new System.Drawing.Point(694, 522);
            this.btnClose.Margin = new System.Windows.Forms.Padding(4);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(86, 30);
            this.btnClose.TabIndex = 56;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // deviceGridView
            // 
            this.deviceGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.deviceGridView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.deviceGridView.Location = new System.Drawing.Point(3, 3);
            this.deviceGridView.Name = "deviceGridView";
            this.deviceGridView.Size = new System.Drawing.Size(778, 512);
            this.deviceGridView.TabIndex = 57;
            // 
            // frmLoRaDeviceUpdater
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(784, 561);
            this.Controls.Add(this.tableLayoutUpdatePanel);
            this.MinimumSize = new System.Drawing.Size(130, 110);
            this.Name = "frmLoRaDeviceUpdater";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "LoRa Device Updater";
            this.tableLayoutUpdatePanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.deviceGridView)).EndInit();
            this.ResumeLayout(false);

        }
       

        #endregion
        
    }
}
