// Stand-in for the Syncfusion web grid (GridGroupingControl and friends), which can't be had here.
// Written from the site's pages: it renders its data as an HTML table, raises QueryCellStyleInfo per
// header and record cell and renders what the handler set; GridExcelExport sends the same table as a
// spreadsheet download. Only the members the pages use.
using System;
using System.Collections.Generic;
using System.Collections;
using System.Data;
using System.Drawing;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Syncfusion.Grouping;
using Syncfusion.Windows.Forms.Grid;

namespace Syncfusion.ComponentModel
{
    public class SyncfusionHandledEventArgs : EventArgs { public bool Handled { get; set; } }
}

namespace Syncfusion.Grouping
{
    /// <summary>One data row of the grid.</summary>
    public class Record
    {
        readonly DataRowView row;
        public Record(DataRowView row) { this.row = row; }
        public object GetValue(string name) => row.Row.Table.Columns.Contains(name) ? row[name] : null;
    }
    public class Element { public Record ParentRecord { get; set; } }
}

namespace Syncfusion.Windows.Forms.Grid
{
    public enum GridHorizontalAlignment { Left, Center, Right }
    public enum GridCellAppearance { Flat, Raised, Sunken }
    public class GridFontInfo { public bool Underline { get; set; } }
    /// <summary>A cell's look and value, as the pages set it.</summary>
    public class GridStyleInfo
    {
        public Color BackColor { get; set; }
        public object CellValue { get; set; }
        public GridHorizontalAlignment? HorizontalAlignment { get; set; }
        public string CellTipText { get; set; }
        public GridCellAppearance CellAppearance { get; set; }
        public GridFontInfo Font { get; } = new GridFontInfo();
        public string Format { get; set; }
        public bool WrapText { get; set; } = true;
    }
}

namespace Syncfusion.Web.UI.WebControls.Grid.Grouping
{
    using Syncfusion.ComponentModel;

    public enum GridTableCellType { ColumnHeaderCell, RecordFieldCell, AlternateRecordFieldCell, SummaryFieldCell, CaptionCell }

    public class GridColumnDescriptor
    {
        public GridColumnDescriptor(string name) { Name = name; }
        public string Name { get; }
        public GridAppearance Appearance { get; } = new GridAppearance();
    }
    public class GridAppearance { public GridStyleInfo AnyCell { get; } = new GridStyleInfo(); }

    public class GridColumnDescriptorCollection
    {
        internal readonly Dictionary<string, GridColumnDescriptor> Map = new Dictionary<string, GridColumnDescriptor>(StringComparer.OrdinalIgnoreCase);
        public GridColumnDescriptor GetColumnDescriptor(string name)
        {
            if (!Map.TryGetValue(name, out var d)) Map[name] = d = new GridColumnDescriptor(name);
            return d;
        }
    }

    /// <summary>The shown columns: all data columns less the removed ones, or the added ones in order.</summary>
    public class GridVisibleColumnDescriptorCollection
    {
        internal List<string> Added = new List<string>();
        internal List<string> Removed = new List<string>();
        public void Add(string name) { Removed.Remove(name); if (!Added.Contains(name)) Added.Add(name); }
        public void Remove(string name) { Added.Remove(name); if (!Removed.Contains(name)) Removed.Add(name); }
        public void Reset() { Added.Clear(); Removed.Clear(); }
        internal List<string> Resolve(DataTable t)
        {
            if (Added.Count > 0) return new List<string>(Added);
            var l = new List<string>();
            foreach (DataColumn c in t.Columns) if (!Removed.Contains(c.ColumnName)) l.Add(c.ColumnName);
            return l;
        }
    }

    public class GridTableDescriptor
    {
        public GridColumnDescriptorCollection Columns { get; } = new GridColumnDescriptorCollection();
        public GridVisibleColumnDescriptorCollection VisibleColumns { get; } = new GridVisibleColumnDescriptorCollection();
        public bool AllowColumnResize { get; set; }
    }

    public class GridTableCellStyleInfoIdentity
    {
        public GridTableCellType TableCellType { get; internal set; }
        public GridColumnDescriptor Column { get; internal set; }
        public Element DisplayElement { get; internal set; }
    }

    public class GridTableCellStyleInfoEventArgs : SyncfusionHandledEventArgs
    {
        public GridStyleInfo Style { get; internal set; }
        public GridTableCellStyleInfoIdentity TableCellIdentity { get; internal set; }
    }
    public delegate void GridTableCellStyleInfoEventHandler(object sender, GridTableCellStyleInfoEventArgs e);

    public class GridRow { public Record Record { get; set; } }
    public class GridSummaryRow : GridRow { }
    public class GridCell { public GridRow RowElement { get; set; } }
    public class TemplateCommandEventArgs : EventArgs { public GridRow GridRow { get; set; } }
    public delegate void TemplateCommandEventHandler(object sender, TemplateCommandEventArgs e);
    public class GridDataSourceControlRowUpdateEventArgs : SyncfusionHandledEventArgs { public bool Cancel { get; set; } }
    public class GridDataSourceControlRowDeleteEventArgs : GridDataSourceControlRowUpdateEventArgs { }

    /// <summary>
    /// Grid of a DataTable/DataView (DataSource) or of a SqlDataSource (DataSourceID). The bound data is
    /// kept in the session so a postback that doesn't bind again still shows it; column choices and
    /// formats are kept in view state.
    /// </summary>
    public class GridGroupingControl : WebControl
    {
        object dataSource; bool dataSourceSet;
        public event GridTableCellStyleInfoEventHandler QueryCellStyleInfo;
        public event TemplateCommandEventHandler TemplateCommand;
        public event EventHandler<GridDataSourceControlRowUpdateEventArgs> RowUpdating;
        public GridTableDescriptor TableDescriptor { get; } = new GridTableDescriptor();
        public GridAppearance Appearance { get; } = new GridAppearance();
        public int PageSize { get; set; }
        public int CurrentPage { get; set; }
        public string DataSourceID { get; set; }

        string Key => "sfgrid:" + Page?.AppRelativeVirtualPath + ":" + UniqueID;
        System.Web.SessionState.HttpSessionState Session => Context?.Session;

        public object DataSource
        {
            get => dataSourceSet ? dataSource : Session?[Key];
            set { dataSource = value; dataSourceSet = true; }
        }

        public override void DataBind() { base.DataBind(); if (dataSourceSet && Session != null) Session[Key] = dataSource; }

        internal DataView View()
        {
            object d = dataSourceSet || string.IsNullOrEmpty(DataSourceID) ? DataSource : null;
            if (d == null && !string.IsNullOrEmpty(DataSourceID))
            {
                var ds = (IDataSource)(NamingContainer.FindControl(DataSourceID) ?? Page.FindControl(DataSourceID));
                ds.GetView("").Select(DataSourceSelectArguments.Empty, r => d = r);
            }
            if (d is DataTable t) return t.DefaultView;
            if (d is DataSet s) return s.Tables[0].DefaultView;
            return d as DataView;
        }

        protected override object SaveViewState()
        {
            var fm = new List<string>();
            foreach (var c in TableDescriptor.Columns.Map.Values) if (c.Appearance.AnyCell.Format != null) fm.Add(c.Name + "\t" + c.Appearance.AnyCell.Format);
            var v = TableDescriptor.VisibleColumns;
            return new object[] { base.SaveViewState(), v.Added.ToArray(), v.Removed.ToArray(), fm.ToArray(), Appearance.AnyCell.WrapText };
        }

        protected override void LoadViewState(object state)
        {
            var a = (object[])state;
            base.LoadViewState(a[0]);
            TableDescriptor.VisibleColumns.Added = new List<string>((string[])a[1]);
            TableDescriptor.VisibleColumns.Removed = new List<string>((string[])a[2]);
            foreach (string f in (string[])a[3]) { var p = f.Split('\t'); TableDescriptor.Columns.GetColumnDescriptor(p[0]).Appearance.AnyCell.Format = p[1]; }
            Appearance.AnyCell.WrapText = (bool)a[4];
        }

        GridStyleInfo Cell(GridTableCellType type, string column, object value, Record record)
        {
            var col = TableDescriptor.Columns.GetColumnDescriptor(column);
            var style = new GridStyleInfo { CellValue = value, WrapText = Appearance.AnyCell.WrapText, Format = type == GridTableCellType.ColumnHeaderCell ? null : col.Appearance.AnyCell.Format };
            QueryCellStyleInfo?.Invoke(this, new GridTableCellStyleInfoEventArgs
            {
                Style = style,
                TableCellIdentity = new GridTableCellStyleInfoIdentity { TableCellType = type, Column = col, DisplayElement = new Element { ParentRecord = record } }
            });
            return style;
        }

        static string Text(GridStyleInfo s)
        {
            object v = s.CellValue;
            if (v == null || v is DBNull) return "";
            return !string.IsNullOrEmpty(s.Format) && v is IFormattable f ? f.ToString(s.Format, null) : v.ToString();
        }

        /// <summary>The visible columns and the rows, each cell as the page's handler styled it.</summary>
        internal List<List<GridStyleInfo>> Cells()
        {
            var rows = new List<List<GridStyleInfo>>();
            DataView view = View();
            if (view == null) return rows;
            var cols = TableDescriptor.VisibleColumns.Resolve(view.Table);
            var head = new List<GridStyleInfo>();
            foreach (var c in cols) head.Add(Cell(GridTableCellType.ColumnHeaderCell, c, c, null));
            rows.Add(head);
            for (int i = 0; i < view.Count; i++)
            {
                var rec = new Record(view[i]);
                var row = new List<GridStyleInfo>();
                foreach (var c in cols)
                    row.Add(Cell(i % 2 == 0 ? GridTableCellType.RecordFieldCell : GridTableCellType.AlternateRecordFieldCell, c, rec.GetValue(c), rec));
                rows.Add(row);
            }
            return rows;
        }

        internal static void WriteTable(HtmlTextWriter w, List<List<GridStyleInfo>> rows, string id)
        {
            if (id != null) w.AddAttribute(HtmlTextWriterAttribute.Id, id);
            w.AddAttribute(HtmlTextWriterAttribute.Border, "1");
            w.AddAttribute(HtmlTextWriterAttribute.Style, "border-collapse:collapse");
            w.RenderBeginTag(HtmlTextWriterTag.Table);
            for (int r = 0; r < rows.Count; r++)
            {
                w.RenderBeginTag(HtmlTextWriterTag.Tr);
                foreach (var s in rows[r])
                {
                    var css = "";
                    if (!s.BackColor.IsEmpty) css += "background-color:" + ColorTranslator.ToHtml(s.BackColor) + ";";
                    if (s.HorizontalAlignment != null) css += "text-align:" + s.HorizontalAlignment.ToString().ToLower() + ";";
                    if (s.Font.Underline) css += "text-decoration:underline;";
                    if (!s.WrapText) css += "white-space:nowrap;";
                    if (css != "") w.AddAttribute(HtmlTextWriterAttribute.Style, css);
                    if (!string.IsNullOrEmpty(s.CellTipText)) w.AddAttribute(HtmlTextWriterAttribute.Title, s.CellTipText);
                    w.RenderBeginTag(r == 0 ? HtmlTextWriterTag.Th : HtmlTextWriterTag.Td);
                    w.WriteEncodedText(Text(s));
                    w.RenderEndTag();
                }
                w.RenderEndTag();
            }
            w.RenderEndTag();
        }

        protected override void Render(HtmlTextWriter w) => WriteTable(w, Cells(), ClientID);
    }

    /// <summary>Sends the grid's shown columns and rows as an HTML table a spreadsheet opens.</summary>
    public class GridExcelExport
    {
        readonly GridGroupingControl grid; readonly string fileName;
        public GridExcelExport(GridGroupingControl grid, string fileName) { this.grid = grid; this.fileName = fileName; }
        public bool ExportNestedTable { get; set; }
        public void Export()
        {
            var sw = new StringWriter();
            GridGroupingControl.WriteTable(new HtmlTextWriter(sw), grid.Cells(), null);
            var r = HttpContext.Current.Response;
            r.Clear();
            r.ContentType = "application/vnd.ms-excel";
            r.AddHeader("Content-Disposition", "attachment; filename=" + fileName);
            r.Write("<html><head><meta charset=\"utf-8\"></head><body>" + sw + "</body></html>");
            r.Flush(); r.SuppressContent = true;   // Mono's End does not always stop the page
            r.End();
        }
    }

    /// <summary>Pager of a grid; the grid shows all its rows, so there is nothing to page.</summary>
    public class GridPager : WebControl { protected override void Render(HtmlTextWriter w) { } }
}

namespace Syncfusion.Web.UI.WebControls.Shared
{
    /// <summary>"Please wait" popup: nothing to show once the page has loaded.</summary>
    public class WaitingPopup : WebControl { protected override void Render(HtmlTextWriter w) { } }

    /// <summary>Date box: a text box whose Value is the date of its text.</summary>
    public class DropDownCalendarControl : TextBox
    {
        public DateTime Value
        {
            get => DateTime.Parse(Text, System.Globalization.CultureInfo.GetCultureInfo("en-US"));
            set => Text = value.ToString("M/d/yyyy", System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}

namespace Syncfusion.Web.UI.WebControls.Tools
{
    /// <summary>Menu the home page declares and never fills.</summary>
    public class Menu : WebControl { }
}
