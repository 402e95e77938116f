// Stand-in for the chart control of System.Windows.Forms.DataVisualization: Mono ships that assembly only as an
// unimplemented shell (adding a chart area throws NotImplementedException), so this one takes its place. It binds a
// DataTable's columns to series and draws them for real with GDI+ (axes, grid, labels, legend, the palette's colours),
// on screen and into an image file. Only the members the project's files call, and each series' bound Points.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.Linq;

namespace System.Windows.Forms.DataVisualization.Charting
{
    /// <summary>
    /// DataBind fills each series' Points, and one Draw routine, called by both OnPaint and
    /// SaveImage, lays out the picture from them, so the screen and the saved file match.
    /// </summary>
    public enum SeriesChartType { Point, Line, Spline, StepLine, Bar, StackedBar, Column, StackedColumn, StackedArea }
    public enum ChartColorPalette { None, Bright, Grayscale, Excel, Light, Pastel, EarthTones, SemiTransparent, Berry, Chocolate, Fire, SeaGreen, BrightPastel }
    public enum ChartDashStyle { NotSet, Dash, DashDot, DashDotDot, Dot, Solid }

    public class Title { public string Text { get; set; } }
    public class Legend { public string Name { get; set; } }
    public class LabelStyle { public double Angle { get; set; } }
    public class Grid { public Color LineColor { get; set; } = Color.Black; }
    public class Axis
    {
        public LabelStyle LabelStyle { get; } = new LabelStyle();
        public Grid MajorGrid { get; } = new Grid();
        public double Interval { get; set; }
    }
    public class ChartArea
    {
        public string Name { get; set; }
        public Axis AxisX { get; } = new Axis();
        public Axis AxisY { get; } = new Axis();
    }
    public class DataPoint
    {
        public string AxisLabel { get; set; }
        public double[] YValues { get; set; }
    }
    public class Series
    {
        public string Name { get; set; }
        public SeriesChartType ChartType { get; set; }
        public Color BorderColor { get; set; }
        public int BorderWidth { get; set; } = 1;
        public ChartDashStyle BorderDashStyle { get; set; }
        public string XValueMember { get; set; }
        public string YValueMembers { get; set; }
        public List<DataPoint> Points { get; } = new List<DataPoint>();
    }

    public class ChartAreaCollection : Collection<ChartArea> { }
    public class LegendCollection : Collection<Legend> { }
    public class TitleCollection : Collection<Title>
    {
        public Title Add(string text) { Title t = new Title { Text = text }; Add(t); return t; }
    }
    public class SeriesCollection : Collection<Series>
    {
        public Series Add(string name) { Series s = new Series { Name = name }; Add(s); return s; }
    }

    public class Chart : Control, ISupportInitialize
    {
        static readonly Dictionary<ChartColorPalette, int[]> s_palettes = new Dictionary<ChartColorPalette, int[]>
        {
            { ChartColorPalette.None, new[] { 0x4472C4 } },
            { ChartColorPalette.Bright, new[] { 0x0050EF, 0xFF8000, 0x00A000, 0xE00000, 0x8000FF, 0xFFD000 } },
            { ChartColorPalette.Grayscale, new[] { 0x404040, 0x707070, 0xA0A0A0, 0xC8C8C8 } },
            { ChartColorPalette.Excel, new[] { 0x9999FF, 0x993366, 0xFFFFCC, 0xCCFFFF, 0x660066, 0xFF8080 } },
            { ChartColorPalette.Light, new[] { 0xE6E6FA, 0xFFF0F5, 0xFFDAB9, 0xFFFACD, 0xE0FFFF, 0xF0FFF0 } },
            { ChartColorPalette.Pastel, new[] { 0x87CEEB, 0x32CD32, 0xBA55D3, 0xF08080, 0x4682B4, 0x9ACD32 } },
            { ChartColorPalette.EarthTones, new[] { 0xFF8000, 0xB8860B, 0xC04000, 0x6B8E23, 0xCD853F, 0xC0C000 } },
            { ChartColorPalette.SemiTransparent, new[] { unchecked((int)0x96FF0000), unchecked((int)0x9600FF00), unchecked((int)0x960000FF), unchecked((int)0x96FFFF00) } },
            { ChartColorPalette.Berry, new[] { 0x8A2BE2, 0xBA55D3, 0x4169E1, 0xC71585, 0x0000FF, 0x8B008B } },
            { ChartColorPalette.Chocolate, new[] { 0xA0522D, 0xD2691E, 0x8B0000, 0xCD853F, 0xA52A2A, 0xF4A460 } },
            { ChartColorPalette.Fire, new[] { 0xFFD700, 0xFF0000, 0xFF1493, 0xDC143C, 0xFF8C00, 0xFF00FF } },
            { ChartColorPalette.SeaGreen, new[] { 0x2E8B57, 0x66CDAA, 0x4682B4, 0x008B8B, 0x5F9EA0, 0x3CB371 } },
            { ChartColorPalette.BrightPastel, new[] { 0x418CF0, 0xFCB441, 0xE0400A, 0x056492, 0xBFBFBF, 0x1A3B69 } },
        };

        public Chart() { SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true); BackColor = Color.White; }
        public ChartAreaCollection ChartAreas { get; } = new ChartAreaCollection();
        public LegendCollection Legends { get; } = new LegendCollection();
        public SeriesCollection Series { get; } = new SeriesCollection();
        public TitleCollection Titles { get; } = new TitleCollection();
        public object DataSource { get; set; }
        public ChartColorPalette Palette { get; set; }
        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>Fills each series' points from the data source: X labels from XValueMember, Y from YValueMembers.</summary>
        public void DataBind()
        {
            DataTable table = DataSource as DataTable ?? (DataSource as DataView)?.Table;
            foreach (Series s in Series)
            {
                s.Points.Clear();
                if (table == null) continue;
                foreach (DataRow row in table.Rows)
                {
                    double y;
                    object v = string.IsNullOrEmpty(s.YValueMembers) ? null : row[s.YValueMembers];
                    if (!double.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out y)) y = 0;
                    string x = string.IsNullOrEmpty(s.XValueMember) ? "" : Convert.ToString(row[s.XValueMember], CultureInfo.InvariantCulture);
                    s.Points.Add(new DataPoint { AxisLabel = x, YValues = new[] { y } });
                }
            }
            Invalidate();
        }

        public void SaveImage(string imageFileName, ImageFormat format)
        {
            using (Bitmap bmp = new Bitmap(Math.Max(1, Width), Math.Max(1, Height)))
            {
                using (Graphics g = Graphics.FromImage(bmp)) Draw(g, new Rectangle(0, 0, bmp.Width, bmp.Height));
                bmp.Save(imageFileName, format);
            }
        }

        protected override void OnPaint(PaintEventArgs e) { Draw(e.Graphics, ClientRectangle); }

        Color SeriesColor(int i) { int[] p = s_palettes[Palette]; int c = p[i % p.Length]; return Color.FromArgb((c >> 24) == 0 ? 255 : (c >> 24) & 255, (c >> 16) & 255, (c >> 8) & 255, c & 255); }

        void Draw(Graphics g, Rectangle r)
        {
            g.Clear(BackColor);
            g.SmoothingMode = SmoothingMode.AntiAlias;
            int top = r.Top + 10;
            foreach (Title t in Titles) { g.DrawString(t.Text, Font, Brushes.Black, r.Left + r.Width / 2f - g.MeasureString(t.Text, Font).Width / 2, top); top += Font.Height + 4; }
            List<Series> series = Series.Where(s => s.Points.Count > 0).ToList();
            if (series.Count == 0 || ChartAreas.Count == 0) return;
            // Only the first chart area is drawn, and every series goes into it. This Series has
            // no ChartArea property, whereas the library's Series names the area it is drawn in.
            ChartArea area = ChartAreas[0];
            int n = series.Max(s => s.Points.Count);
            bool stacked = series[0].ChartType == SeriesChartType.StackedBar || series[0].ChartType == SeriesChartType.StackedColumn || series[0].ChartType == SeriesChartType.StackedArea;
            bool horizontal = series[0].ChartType == SeriesChartType.Bar || series[0].ChartType == SeriesChartType.StackedBar;
            Func<Series, int, double> Y = (s, i) => i < s.Points.Count ? s.Points[i].YValues[0] : 0;
            // Stacked: per point, the total of the series drawn so far (what the next series sits on); else all 0.
            double[] below = new double[n];
            double max = Enumerable.Range(0, n).Max(i => stacked ? series.Sum(s => Math.Max(0, Y(s, i))) : series.Max(s => Y(s, i)));
            double min = Math.Min(0, series.Min(s => s.Points.Min(p => p.YValues[0])));
            if (max <= min) max = min + 1;

            int legendWidth = Legends.Count > 0 ? 20 + (int)series.Max(s => g.MeasureString(s.Name, Font).Width) : 0;
            Rectangle plot = Rectangle.FromLTRB(r.Left + 60, top + 10, r.Right - 20 - legendWidth, r.Bottom - 70);
            if (plot.Width < 10 || plot.Height < 10) return;
            // Value axis position v -> pixel; category i -> centre pixel along the category axis.
            Func<double, float> V = v => horizontal ? plot.Left + (float)((v - min) / (max - min) * plot.Width) : plot.Bottom - (float)((v - min) / (max - min) * plot.Height);
            float slot = (horizontal ? plot.Height : plot.Width) / (float)n;
            Func<int, float> C = i => horizontal ? plot.Top + slot * (i + 0.5f) : plot.Left + slot * (i + 0.5f);
            Func<float, float, PointF> P = (c, v) => horizontal ? new PointF(v, c) : new PointF(c, v);

            using (Pen grid = new Pen(area.AxisY.MajorGrid.LineColor))
                for (int k = 0; k <= 5; k++)
                {
                    double v = min + (max - min) * k / 5;
                    float p = V(v);
                    if (horizontal) g.DrawLine(grid, p, plot.Top, p, plot.Bottom); else g.DrawLine(grid, plot.Left, p, plot.Right, p);
                    string label = v.ToString("G4", CultureInfo.CurrentCulture);
                    if (horizontal) g.DrawString(label, Font, Brushes.Black, p - 10, plot.Bottom + 4); else g.DrawString(label, Font, Brushes.Black, r.Left + 4, p - Font.Height / 2f);
                }
            int every = Math.Max(1, (int)Math.Round(area.AxisX.Interval));
            using (Pen grid = new Pen(area.AxisX.MajorGrid.LineColor))
                for (int i = 0; i < n; i += every)
                {
                    float c = C(i);
                    if (horizontal) g.DrawLine(grid, plot.Left, c, plot.Right, c); else g.DrawLine(grid, c, plot.Top, c, plot.Bottom);
                    GraphicsState state = g.Save();
                    if (horizontal) g.TranslateTransform(plot.Left - 4, c); else g.TranslateTransform(c, plot.Bottom + 4);
                    g.RotateTransform((float)area.AxisX.LabelStyle.Angle);
                    string label = series[0].Points.Count > i ? series[0].Points[i].AxisLabel : "";
                    SizeF size = g.MeasureString(label, Font);
                    g.DrawString(label, Font, Brushes.Black, horizontal || area.AxisX.LabelStyle.Angle < 0 ? -size.Width : -size.Width / 2, horizontal ? -size.Height / 2 : 0);
                    g.Restore(state);
                }
            g.DrawRectangle(Pens.Black, plot);

            for (int k = 0; k < series.Count; k++)
            {
                Series s = series[k];
                Color color = SeriesColor(k);
                using (Brush fill = new SolidBrush(color))
                using (Pen border = new Pen(s.BorderColor.IsEmpty ? color : s.BorderColor, s.BorderWidth))
                using (Pen line = new Pen(color, Math.Max(1, s.BorderWidth)))
                {
                    border.DashStyle = line.DashStyle = s.BorderDashStyle == ChartDashStyle.Dash ? DashStyle.Dash : s.BorderDashStyle == ChartDashStyle.Dot ? DashStyle.Dot : DashStyle.Solid;
                    PointF[] pts = Enumerable.Range(0, s.Points.Count).Select(i => P(C(i), V(below[i] + Y(s, i)))).ToArray();
                    switch (s.ChartType)
                    {
                        case SeriesChartType.Bar: case SeriesChartType.Column: case SeriesChartType.StackedBar: case SeriesChartType.StackedColumn:
                            float w = slot * 0.8f / (stacked ? 1 : series.Count);
                            for (int i = 0; i < s.Points.Count; i++)
                            {
                                float c0 = C(i) - slot * 0.4f + (stacked ? 0 : k * w), a = V(below[i]), b = V(below[i] + Y(s, i));
                                RectangleF bar = horizontal ? RectangleF.FromLTRB(Math.Min(a, b), c0, Math.Max(a, b), c0 + w) : RectangleF.FromLTRB(c0, Math.Min(a, b), c0 + w, Math.Max(a, b));
                                g.FillRectangle(fill, bar);
                                g.DrawRectangle(border, bar.X, bar.Y, bar.Width, bar.Height);
                            }
                            break;
                        case SeriesChartType.StackedArea:
                            PointF[] under = Enumerable.Range(0, s.Points.Count).Reverse().Select(i => P(C(i), V(below[i]))).ToArray();
                            if (pts.Length > 1) { g.FillPolygon(fill, pts.Concat(under).ToArray()); g.DrawLines(border, pts); }
                            break;
                        case SeriesChartType.Point:
                            foreach (PointF p in pts) { g.FillEllipse(fill, p.X - 4, p.Y - 4, 8, 8); g.DrawEllipse(border, p.X - 4, p.Y - 4, 8, 8); }
                            break;
                        case SeriesChartType.StepLine:
                            if (pts.Length > 1) g.DrawLines(line, pts.SelectMany((p, i) => i == 0 ? new[] { p } : new[] { new PointF(p.X, pts[i - 1].Y), p }).ToArray());
                            break;
                        case SeriesChartType.Spline:
                            if (pts.Length > 1) g.DrawCurve(line, pts);
                            break;
                        default:
                            if (pts.Length > 1) g.DrawLines(line, pts);
                            break;
                    }
                }
                if (stacked) for (int i = 0; i < n; i++) below[i] += Y(s, i);
            }
            for (int k = 0; k < series.Count && Legends.Count > 0; k++)
                using (Brush fill = new SolidBrush(SeriesColor(k)))
                {
                    float y = plot.Top + k * (Font.Height + 4);
                    g.FillRectangle(fill, plot.Right + 10, y + 2, 10, Font.Height - 4);
                    g.DrawString(series[k].Name, Font, Brushes.Black, plot.Right + 24, y);
                }
        }
    }
}
