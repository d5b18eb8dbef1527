// Stand-in for the Syncfusion web chart (ChartWebControl), which can't be had here. Written from the
// site's graph pages: it draws each series' points as lines on its axes (set or automatic ranges,
// logarithmic and date-time values, extra vertical axes side by side), asks the page's
// ChartFormatAxisLabel handler for the labels and each series' PrepareStyle handler for the point
// tooltips, and puts the picture into the page as PNG/JPEG (System.Drawing) or SVG. SaveImage
// writes the same picture to a file. Only the members the pages use.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Syncfusion.Windows.Forms.Chart;

namespace Syncfusion.Drawing
{
    public enum GradientStyle { None, Horizontal, Vertical, ForwardDiagonal, BackwardDiagonal }
    public class BrushInfo
    {
        public BrushInfo(GradientStyle style, Color from, Color to) { Style = style; From = from; To = to; }
        public GradientStyle Style { get; }
        public Color From { get; }
        public Color To { get; }
    }
}

namespace Syncfusion.Web.UI
{
    public enum ImageProviderOutputFormat { Png, Jpeg, Svg }
}

namespace Syncfusion.Windows.Forms.Chart
{
    public enum ChartSeriesType { Line }
    public enum ChartSymbolShape { None, Circle, Ellipse }
    public enum ChartDock { Right, Bottom }
    public enum ChartColorPalette { Default, Custom, CustomPalette }
    public enum ChartBorderSkinStyle { None, Emboss, Frame, Raised, Rectangle }
    public enum ChartLabelIntersectAction { None, Rotate270, Trim }
    public enum ChartLegendRepresentationType { Custom, Marker, PointsAndSeries, Side_by_Side, SplineArea, SquareLine, Year }
    public enum ChartValueType { Double, DateTime, Logarithmic }
    public enum ChartAxisRangeType { Auto, Set }
    public enum ChartOrientation { Horizontal, Vertical }
    public enum ChartAxesLayoutMode { Stacking, SideBySide, DualYAxes }

    /// <summary>Points of a series: Count of them, X as a number, Y values.</summary>
    public interface IChartSeriesModel
    {
        int Count { get; }
        double GetX(int index);
        double[] GetY(int index);
    }

    public class MinMaxInfo
    {
        public MinMaxInfo(double min, double max, double interval) { Min = min; Max = max; Interval = interval; }
        public double Min { get; }
        public double Max { get; }
        public double Interval { get; }
    }

    public class ChartLineInfo { public Color ForeColor { get; set; } public Color BackColor { get; set; } public float Width { get; set; } = 1; }

    public class ChartAxis
    {
        MinMaxInfo range;
        public ChartAxis(ChartOrientation orientation) { Orientation = orientation; }
        public ChartOrientation Orientation { get; set; }
        public MinMaxInfo Range { get => range; set { range = value; RangeType = ChartAxisRangeType.Set; } }
        public ChartAxisRangeType RangeType { get; set; }
        public ChartValueType ValueType { get; set; }
        public string Title { get; set; }
        public bool DrawGrid { get; set; } = true;
        public ChartLineInfo GridLineType { get; } = new ChartLineInfo { ForeColor = Color.LightGray };
        public bool OpposedPosition { get; set; }
        public bool HidePartialLabels { get; set; }
        public ChartLabelIntersectAction LabelIntersectAction { get; set; }
        public double ZoomFactor { get; set; } = 1;
        public Color TickColor { get; set; }
        public Size TickSize { get; set; }
        public Size SmallTickSize { get; set; }
        public StringAlignment LabelAlignment { get; set; }
        public bool LabelRotate { get; set; }
        public int LabelRotateAngle { get; set; }
        public Font Font { get; set; }

        internal double Min, Max, Step;
        internal float Pos0, Len;
        internal bool Log => ValueType == ChartValueType.Logarithmic;
        internal double T(double v) => Log ? Math.Log10(v) : v;
        /// <summary>Pixel of a value along the axis.</summary>
        internal float Px(double v)
        {
            double f = (T(v) - T(Min)) / (T(Max) - T(Min));
            return Orientation == ChartOrientation.Horizontal ? Pos0 + (float)(f * Len) : Pos0 - (float)(f * Len);
        }
        internal void Fit(double lo, double hi)
        {
            if (RangeType == ChartAxisRangeType.Set && range != null) { Min = range.Min; Max = range.Max; Step = range.Interval; }
            else if (double.IsInfinity(lo)) { Min = 0; Max = 1; Step = 0.2; }
            else if (Log) { Min = Math.Pow(10, Math.Floor(Math.Log10(lo))); Max = Math.Pow(10, Math.Ceiling(Math.Log10(hi))); }
            else
            {
                if (hi == lo) { hi += 1; lo -= 1; }
                double raw = (hi - lo) / 8, mag = Math.Pow(10, Math.Floor(Math.Log10(raw)));
                Step = raw / mag > 5 ? 10 * mag : raw / mag > 2 ? 5 * mag : raw / mag > 1 ? 2 * mag : mag;
                Min = Math.Floor(lo / Step) * Step; Max = Math.Ceiling(hi / Step) * Step;
            }
            if (Log && Min <= 0) Min = Math.Max(Max / 1e6, 1e-3);
            if (Max <= Min) Max = Min + 1;
            if (!(Step > 0) || (Max - Min) / Step > 100) Step = (Max - Min) / 10;
        }
        internal IEnumerable<double> Ticks()
        {
            if (Log) { for (double v = Min; v <= Max * 1.0001; v *= 10) yield return v; yield break; }
            for (int i = 0; Min + i * Step <= Max + Step * 1e-6; i++) yield return Min + i * Step;
        }
    }

    public class ChartBorderInfo { public Color Color { get; set; } }
    public class ChartSymbolInfo
    {
        public ChartSymbolShape Shape { get; set; }
        public Size Size { get; set; } = new Size(4, 4);
        public Color Color { get; set; }
        public ChartBorderInfo Border { get; } = new ChartBorderInfo();
        public void ResetColor() => Color = Color.Empty;
    }

    public class ChartStyleInfo
    {
        public ChartSymbolInfo Symbol { get; } = new ChartSymbolInfo();
        public bool DisplayText { get; set; }
        public string ToolTip { get; set; }
    }

    public class ChartPrepareStyleInfoEventArgs : EventArgs
    {
        public int Index { get; internal set; }
        public ChartStyleInfo Style { get; } = new ChartStyleInfo();
        public bool Handled { get; set; }
    }
    public delegate void ChartPrepareStyleInfoHandler(object sender, ChartPrepareStyleInfoEventArgs args);

    public class ChartFormatAxisLabelEventArgs : EventArgs
    {
        public ChartOrientation AxisOrientation { get; internal set; }
        public double Value { get; internal set; }
        public string Label { get; set; }
        public bool Handled { get; set; }
    }
    public delegate void ChartFormatAxisLabelEventHandler(object sender, ChartFormatAxisLabelEventArgs e);

    public class ChartPointIndexer { readonly ChartSeries s; internal ChartPointIndexer(ChartSeries s) { this.s = s; } public int Count => s.SeriesModel?.Count ?? 0; }

    public class ChartSeries
    {
        Color backColor;
        internal Syncfusion.Web.UI.WebControls.Chart.ChartWebControl Chart;
        public ChartSeries(string name, ChartSeriesType type) { Name = Text = name; Type = type; Points = new ChartPointIndexer(this); }
        public string Name { get; set; }
        public string Text { get; set; }
        public ChartSeriesType Type { get; }
        public IChartSeriesModel SeriesModel { get; set; }
        public ChartPointIndexer Points { get; }
        public ChartStyleInfo Style { get; } = new ChartStyleInfo();
        public ChartAxis YAxis { get; set; }
        public string PointsToolTipFormat { get; set; }
        public event ChartPrepareStyleInfoHandler PrepareStyle;
        /// <summary>The series' colour: the one set, else the chart palette's entry for its place.</summary>
        public Color BackColor { get => !backColor.IsEmpty || Chart == null ? backColor : Chart.PaletteColor(Chart.Series.IndexOf(this)); set => backColor = value; }
        internal string ToolTip(int i)
        {
            if (PrepareStyle == null) return null;
            var a = new ChartPrepareStyleInfoEventArgs { Index = i };
            PrepareStyle(this, a);
            return a.Style.ToolTip;
        }
    }

    public class ChartSeriesCollection
    {
        readonly List<ChartSeries> list = new List<ChartSeries>();
        readonly Syncfusion.Web.UI.WebControls.Chart.ChartWebControl chart;
        internal ChartSeriesCollection(Syncfusion.Web.UI.WebControls.Chart.ChartWebControl chart) { this.chart = chart; }
        public int Count => list.Count;
        public ChartSeries this[int index] => list[index];
        public void Add(ChartSeries s) { s.Chart = chart; list.Add(s); }
        public void RemoveAt(int index) => list.RemoveAt(index);
        public void Clear() => list.Clear();
        public void BeginUpdate() { }
        public void EndUpdate() { }
        internal int IndexOf(ChartSeries s) => list.IndexOf(s);
    }

    public class ChartAxisCollection : List<ChartAxis> { }
    public class ChartLegend
    {
        public bool Visible { get; set; } = true;
        public string Text { get; set; }
        public bool ShowSymbol { get; set; }
        public ChartLegendRepresentationType RepresentationType { get; set; }
    }
    public class ChartArea
    {
        public Syncfusion.Drawing.BrushInfo BackInterior { get; set; }
        public ChartAxesLayoutMode YAxesLayoutMode { get; set; }
    }
    public class ChartBorderAppearance { public ChartBorderSkinStyle SkinStyle { get; set; } }
}

namespace Syncfusion.Web.UI.WebControls.Chart
{
    using Syncfusion.Web.UI;

    /// <summary>Drawing surface: System.Drawing for PNG/JPEG, SVG text for SVG.</summary>
    abstract class Canvas
    {
        public abstract void Rect(Color c, RectangleF r, bool fill);
        public abstract void Lines(Color c, float width, PointF[] p);
        public abstract void Dot(Color fill, Color border, PointF p, SizeF size);
        /// <summary>Text at p; align 0 left, 1 centre, 2 right; vertical text reads upwards.</summary>
        public abstract void Text(string s, Font f, Color c, PointF p, int align, bool vertical);
    }

    class GdiCanvas : Canvas
    {
        readonly Graphics g;
        public GdiCanvas(Graphics g) { this.g = g; g.SmoothingMode = SmoothingMode.AntiAlias; }
        public override void Rect(Color c, RectangleF r, bool fill)
        {
            if (fill) using (var b = new SolidBrush(c)) g.FillRectangle(b, r);
            else using (var p = new Pen(c)) g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height);
        }
        public override void Lines(Color c, float width, PointF[] p) { if (p.Length > 1) using (var pen = new Pen(c, width)) g.DrawLines(pen, p); }
        public override void Dot(Color fill, Color border, PointF p, SizeF s)
        {
            var r = new RectangleF(p.X - s.Width / 2, p.Y - s.Height / 2, s.Width, s.Height);
            using (var b = new SolidBrush(fill)) g.FillEllipse(b, r);
            using (var pen = new Pen(border)) g.DrawEllipse(pen, r);
        }
        public override void Text(string s, Font f, Color c, PointF p, int align, bool vertical)
        {
            var state = g.Save();
            g.TranslateTransform(p.X, p.Y);
            if (vertical) g.RotateTransform(-90);
            float w = g.MeasureString(s, f).Width;
            using (var b = new SolidBrush(c)) g.DrawString(s, f, b, -w * align / 2, -f.GetHeight(g) / 2);
            g.Restore(state);
        }
    }

    class SvgCanvas : Canvas
    {
        public readonly StringBuilder Sb = new StringBuilder();
        static string C(Color c) => c.A == 0 ? "none" : ColorTranslator.ToHtml(Color.FromArgb(c.R, c.G, c.B));
        static string N(float v) => v.ToString("0.#", CultureInfo.InvariantCulture);
        public override void Rect(Color c, RectangleF r, bool fill) =>
            Sb.Append($"<rect x='{N(r.X)}' y='{N(r.Y)}' width='{N(r.Width)}' height='{N(r.Height)}' " + (fill ? $"fill='{C(c)}'/>" : $"fill='none' stroke='{C(c)}'/>"));
        public override void Lines(Color c, float width, PointF[] p)
        {
            Sb.Append($"<polyline fill='none' stroke='{C(c)}' stroke-width='{N(width)}' points='");
            foreach (var q in p) Sb.Append(N(q.X)).Append(',').Append(N(q.Y)).Append(' ');
            Sb.Append("'/>");
        }
        public override void Dot(Color fill, Color border, PointF p, SizeF s) =>
            Sb.Append($"<ellipse cx='{N(p.X)}' cy='{N(p.Y)}' rx='{N(s.Width / 2)}' ry='{N(s.Height / 2)}' fill='{C(fill)}' stroke='{C(border)}'/>");
        public override void Text(string s, Font f, Color c, PointF p, int align, bool vertical) =>
            Sb.Append($"<text x='{N(p.X)}' y='{N(p.Y)}' font-family='{f.FontFamily.Name}' font-size='{N(f.SizeInPoints * 4 / 3)}'" + (f.Bold ? " font-weight='bold'" : "") +
                $" fill='{C(c)}' dominant-baseline='middle' text-anchor='{(align == 0 ? "start" : align == 1 ? "middle" : "end")}'" +
                (vertical ? $" transform='rotate(-90 {N(p.X)} {N(p.Y)})'" : "") + ">" + HttpUtility.HtmlEncode(s) + "</text>");
    }

    public class ChartWebControl : WebControl
    {
        public ChartWebControl() { Series = new ChartSeriesCollection(this); }
        public event ChartFormatAxisLabelEventHandler ChartFormatAxisLabel;
        public ChartSeriesCollection Series { get; }
        public ChartAxis PrimaryXAxis { get; } = new ChartAxis(ChartOrientation.Horizontal);
        public ChartAxis PrimaryYAxis { get; } = new ChartAxis(ChartOrientation.Vertical);
        public ChartAxisCollection Axes { get; } = new ChartAxisCollection();
        public ChartLegend Legend { get; } = new ChartLegend();
        public ChartArea ChartArea { get; } = new ChartArea();
        public ChartBorderAppearance BorderAppearance { get; } = new ChartBorderAppearance();
        public ChartDock LegendPosition { get; set; }
        public ChartColorPalette Palette { get; set; }
        public Color[] CustomPalette { get; set; }
        public Syncfusion.Drawing.BrushInfo BackInterior { get; set; }
        public Syncfusion.Drawing.BrushInfo ChartInterior { get; set; }
        public ImageProviderOutputFormat OutputFormat { get; set; }
        public string Text { get; set; }
        public bool ShowToolTips { get; set; }
        public bool CalcRegions { get; set; }
        public bool EnableXZooming { get; set; }
        public bool EnableYZooming { get; set; }
        public double ZoomOutIncrement { get; set; }
        public bool AutoTempFileCleanUp { get; set; }
        /// <summary>Indexed: points sit at their place in the series rather than at their X value.</summary>
        public bool Indexed { get; set; }

        static readonly Color[] DefaultPalette = { Color.RoyalBlue, Color.Red, Color.Green, Color.Orange, Color.Purple, Color.Brown, Color.Teal, Color.Black };
        internal Color PaletteColor(int i)
        {
            var p = Palette != ChartColorPalette.Default && CustomPalette != null && CustomPalette.Length > 0 ? CustomPalette : DefaultPalette;
            return p[Math.Max(i, 0) % p.Length];
        }

        int W => Width.IsEmpty ? 800 : (int)Width.Value;
        int H => Height.IsEmpty ? 500 : (int)Height.Value;
        readonly List<Tuple<PointF, string>> regions = new List<Tuple<PointF, string>>();

        string Label(ChartAxis a, double v)
        {
            var e = new ChartFormatAxisLabelEventArgs { AxisOrientation = a.Orientation, Value = v,
                Label = a.ValueType == ChartValueType.DateTime ? DateTime.FromOADate(v).ToString("g") : v.ToString("0.##") };
            ChartFormatAxisLabel?.Invoke(this, e);
            return e.Label;
        }

        double X(ChartSeries s, int i) => Indexed ? i : s.SeriesModel.GetX(i);

        /// <summary>Draws the whole chart: background, title, axes with labels, series, legend.</summary>
        void Draw(Canvas c)
        {
            regions.Clear();
            var font = new Font("Arial", 8);
            Color back = BackInterior?.From ?? Color.White;
            c.Rect(back.A == 0 ? Color.White : back, new RectangleF(0, 0, W, H), true);
            if (!string.IsNullOrEmpty(Text)) c.Text(Text, new Font("Arial", 11, FontStyle.Bold), Color.Black, new PointF(W / 2f, 14), 1, false);
            var series = new List<ChartSeries>();
            for (int i = 0; i < Series.Count; i++) if (Series[i].SeriesModel != null) series.Add(Series[i]);
            bool legend = Legend.Visible && series.Count > 0;
            var vAxes = new List<ChartAxis> { PrimaryYAxis };
            foreach (var a in Axes) if (a.Orientation == ChartOrientation.Vertical && !vAxes.Contains(a)) vAxes.Add(a);
            var left = vAxes.FindAll(a => !a.OpposedPosition); var right = vAxes.FindAll(a => a.OpposedPosition);
            float x0 = 20 + 70 * left.Count, x1 = W - 20 - 70 * right.Count - (legend && LegendPosition == ChartDock.Right ? 170 : 0);
            float bottom = PrimaryXAxis.LabelRotate ? 175 : 50, y0 = 35, y1 = H - bottom - (legend && LegendPosition == ChartDock.Bottom ? 16 * ((series.Count + 3) / 4) : 0);
            // Ranges from the data of the series each axis carries.
            double xl = double.PositiveInfinity, xh = double.NegativeInfinity;
            foreach (var s in series) for (int i = 0; i < s.SeriesModel.Count; i++) { double x = X(s, i); xl = Math.Min(xl, x); xh = Math.Max(xh, x); }
            PrimaryXAxis.Fit(xl, xh); PrimaryXAxis.Pos0 = x0; PrimaryXAxis.Len = x1 - x0;
            foreach (var a in vAxes)
            {
                double lo = double.PositiveInfinity, hi = double.NegativeInfinity;
                foreach (var s in series)
                    if ((s.YAxis ?? PrimaryYAxis) == a)
                        for (int i = 0; i < s.SeriesModel.Count; i++) { double y = s.SeriesModel.GetY(i)[0]; if (a.Log && y <= 0) continue; lo = Math.Min(lo, y); hi = Math.Max(hi, y); }
                a.Fit(lo, hi); a.Pos0 = y1; a.Len = y1 - y0;
            }
            c.Rect(Color.Gray, new RectangleF(x0, y0, x1 - x0, y1 - y0), false);
            foreach (var v in PrimaryXAxis.Ticks())
            {
                float px = PrimaryXAxis.Px(v);
                if (PrimaryXAxis.DrawGrid) c.Lines(PrimaryXAxis.GridLineType.ForeColor, 1, new[] { new PointF(px, y0), new PointF(px, y1) });
                c.Lines(Color.Gray, 1, new[] { new PointF(px, y1), new PointF(px, y1 + 4) });
                if (PrimaryXAxis.LabelRotate) c.Text(Label(PrimaryXAxis, v), PrimaryXAxis.Font ?? font, Color.Black, new PointF(px, y1 + 6), 2, true);
                else c.Text(Label(PrimaryXAxis, v), PrimaryXAxis.Font ?? font, Color.Black, new PointF(px, y1 + 12), 1, false);
            }
            if (!string.IsNullOrEmpty(PrimaryXAxis.Title)) c.Text(PrimaryXAxis.Title, font, Color.Black, new PointF((x0 + x1) / 2, H - 8 - (legend && LegendPosition == ChartDock.Bottom ? 16 * ((series.Count + 3) / 4) : 0)), 1, false);
            for (int k = 0; k < vAxes.Count; k++)
            {
                var a = vAxes[k];
                int side = a.OpposedPosition ? right.IndexOf(a) : left.IndexOf(a);
                float ax = a.OpposedPosition ? x1 + 70 * side : x0 - 70 * side;
                c.Lines(Color.Gray, 1, new[] { new PointF(ax, y0), new PointF(ax, y1) });
                foreach (var v in a.Ticks())
                {
                    float py = a.Px(v);
                    if (a.DrawGrid && k == 0) c.Lines(a.GridLineType.ForeColor, 1, new[] { new PointF(x0, py), new PointF(x1, py) });
                    c.Text(Label(a, v), font, Color.Black, new PointF(a.OpposedPosition ? ax + 4 : ax - 4, py), a.OpposedPosition ? 0 : 2, false);
                }
                if (!string.IsNullOrEmpty(a.Title)) c.Text(a.Title, font, Color.Black, new PointF(a.OpposedPosition ? ax + 60 : ax - 58, (y0 + y1) / 2), 1, true);
            }
            foreach (var s in series)
            {
                var a = s.YAxis ?? PrimaryYAxis;
                var pts = new List<PointF>();
                for (int i = 0; i < s.SeriesModel.Count; i++)
                {
                    double x = X(s, i), y = s.SeriesModel.GetY(i)[0];
                    if (x < PrimaryXAxis.Min || x > PrimaryXAxis.Max || (a.Log && y <= 0)) continue;
                    var p = new PointF(PrimaryXAxis.Px(x), Math.Max(y0, Math.Min(y1, a.Px(y))));
                    pts.Add(p);
                    if (ShowToolTips) { var t = s.ToolTip(i); if (!string.IsNullOrEmpty(t)) regions.Add(Tuple.Create(p, t)); }
                }
                c.Lines(s.BackColor, 2, pts.ToArray());
                if (s.Style.Symbol.Shape != ChartSymbolShape.None)
                    foreach (var p in pts) c.Dot(s.Style.Symbol.Color.IsEmpty ? s.BackColor : s.Style.Symbol.Color, s.Style.Symbol.Border.Color.IsEmpty ? s.BackColor : s.Style.Symbol.Border.Color, p, s.Style.Symbol.Size);
            }
            if (!legend) return;
            for (int i = 0; i < series.Count; i++)
            {
                var p = LegendPosition == ChartDock.Right ? new PointF(W - 180, y0 + 18 * i + 10) : new PointF(x0 + 180 * (i % 4), y1 + bottom + 16 * (i / 4));
                c.Lines(series[i].BackColor, 3, new[] { p, new PointF(p.X + 16, p.Y) });
                c.Text(series[i].Text, font, Color.Black, new PointF(p.X + 20, p.Y), 0, false);
            }
        }

        byte[] Picture(ImageFormat format)
        {
            // Saved through a file: libgdiplus' stream callbacks abort Mono after the site's app domain restarts.
            string tmp = Path.GetTempFileName();
            try
            {
                using (var bmp = new Bitmap(W, H))
                {
                    using (var g = Graphics.FromImage(bmp)) Draw(new GdiCanvas(g));
                    bmp.Save(tmp, format);
                }
                return File.ReadAllBytes(tmp);
            }
            finally { File.Delete(tmp); }
        }

        /// <summary>Writes the picture (PNG, or JPEG for a .jpg name) to the file.</summary>
        public void SaveImage(string path)
        {
            if (Path.DirectorySeparatorChar == '/') path = path.Replace('\\', '/'); // Windows paths on Mono
            var ext = Path.GetExtension(path).ToLowerInvariant();
            File.WriteAllBytes(path, Picture(ext == ".jpg" || ext == ".jpeg" ? ImageFormat.Jpeg : ImageFormat.Png));
        }

        protected override void Render(HtmlTextWriter w)
        {
            string map = ClientID + "_map";
            w.Write($"<div id='{ClientID}' style='width:{W}px;height:{H}px'>");
            if (OutputFormat == ImageProviderOutputFormat.Svg)
            {
                var c = new SvgCanvas();
                Draw(c);
                w.Write($"<svg xmlns='http://www.w3.org/2000/svg' width='{W}' height='{H}'>{c.Sb}");
                foreach (var r in regions) w.Write($"<circle cx='{r.Item1.X:0}' cy='{r.Item1.Y:0}' r='4' fill-opacity='0'><title>{HttpUtility.HtmlEncode(r.Item2)}</title></circle>");
                w.Write("</svg>");
            }
            else
            {
                bool jpeg = OutputFormat == ImageProviderOutputFormat.Jpeg;
                var data = Convert.ToBase64String(Picture(jpeg ? ImageFormat.Jpeg : ImageFormat.Png));
                w.Write($"<img src='data:image/{(jpeg ? "jpeg" : "png")};base64,{data}' usemap='#{map}' alt='{HttpUtility.HtmlAttributeEncode(Text)}'/><map name='{map}'>");
                foreach (var r in regions) w.Write($"<area shape='circle' coords='{r.Item1.X:0},{r.Item1.Y:0},4' title='{HttpUtility.HtmlAttributeEncode(r.Item2)}'/>");
                w.Write("</map>");
            }
            w.Write("</div>");
        }
    }
}
