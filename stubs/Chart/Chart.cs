// Stand-in for the Windows Forms chart control (System.Windows.Forms.DataVisualization), which Mono
// does not implement: a Control that keeps the chart's elements, computes the series statistics and
// draws plainly (titles, each series as a polyline, line and text annotations).
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

namespace System.Windows.Forms.DataVisualization.Charting
{
    public class Chart : Control, ISupportInitialize
    {
        public Chart()
        {
            ChartAreas = new NamedCollection<ChartArea>(this);
            Series = new NamedCollection<Series>(this);
            Titles = new NamedCollection<Title>(this);
            Annotations = new NamedCollection<Annotation>(this);
            DataManipulator = new DataManipulator(this);
            BackColor = Color.White;
            SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint, true);
        }

        public NamedCollection<ChartArea> ChartAreas { get; }
        public NamedCollection<Series> Series { get; }
        public NamedCollection<Title> Titles { get; }
        public NamedCollection<Annotation> Annotations { get; }
        public DataManipulator DataManipulator { get; }
        /// <summary>
        /// Palette is stored and never read, so every series keeps its own Color. The real chart
        /// fills unset series colours from the palette.
        /// </summary>
        public ChartColorPalette Palette { get; set; }
        public void BeginInit() { }
        public void EndInit() { Invalidate(); }

        protected override void OnPaint(PaintEventArgs e)
        {
            var g = e.Graphics;
            var plot = new RectangleF(50, 10, Width - 70, Height - 40);
            foreach (var t in Titles.Where(t => t.Visible))
            {
                var font = t.Font ?? Font;
                var h = font.GetHeight(g) + 4;
                var col = (int)t.Alignment;   // Left, Center, Right columns of ContentAlignment repeat every 4 bits
                var align = (col & 0x111) != 0 ? StringAlignment.Near : (col & 0x444) != 0 ? StringAlignment.Far : StringAlignment.Center;
                var top = t.Docking == Docking.Top;
                var box = new RectangleF(0, top ? plot.Top : plot.Bottom - h + 20, Width, h);
                g.DrawString(t.Text, font, Brushes.Black, box, new StringFormat { Alignment = align });
                if (top) plot.Y += h;
                plot.Height -= h;
            }
            g.DrawRectangle(Pens.Gray, plot.X, plot.Y, plot.Width, plot.Height);
            if (ChartAreas.Count == 0 || plot.Width <= 0 || plot.Height <= 0) return;

            // Every series is drawn in the first chart area, whatever its ChartArea names. The Y
            // range is the plain minimum and maximum of the points, and IsStartedFromZero,
            // intervals, grids and tick marks are not used. The real chart places each series in
            // its own area and rounds an automatic range.
            var axisY = ChartAreas[0].AxisY;
            var points = Series.SelectMany(s => s.Points).ToList();
            double yMin = double.IsNaN(axisY.Minimum) ? (points.Count > 0 ? points.Min(p => p.YValues[0]) : 0) : axisY.Minimum;
            double yMax = double.IsNaN(axisY.Maximum) ? (points.Count > 0 ? points.Max(p => p.YValues[0]) : 1) : axisY.Maximum;
            if (yMax <= yMin) { yMax += 1; yMin -= 1; }
            double xMin = points.Count > 0 ? points.Min(p => p.XValue) : 0, xMax = points.Count > 0 ? points.Max(p => p.XValue) : 1;
            if (xMax <= xMin) xMax = xMin + 1;
            Func<double, float> toY = y => (float)(plot.Bottom - (y - yMin) / (yMax - yMin) * plot.Height);
            Func<double, float> toX = x => (float)(plot.Left + (x - xMin) / (xMax - xMin) * plot.Width);

            g.DrawString(yMax.ToString("0.##"), Font, Brushes.Black, 2, plot.Top);
            g.DrawString(yMin.ToString("0.##"), Font, Brushes.Black, 2, plot.Bottom - Font.Height);
            if (points.Count > 0)
            {
                var format = ChartAreas[0].AxisX.LabelStyle.Format;
                // X labels are always read as OLE dates, whatever XValueType says, and only the
                // first and last are drawn.
                g.DrawString(DateTime.FromOADate(xMin).ToString(format), Font, Brushes.Black, plot.Left, plot.Bottom);
                var last = DateTime.FromOADate(xMax).ToString(format);
                g.DrawString(last, Font, Brushes.Black, plot.Right - g.MeasureString(last, Font).Width, plot.Bottom);
            }

            g.SetClip(plot);
            g.SmoothingMode = SmoothingMode.AntiAlias;
            foreach (var s in Series.Where(s => s.Points.Count > 1))
                using (var pen = new Pen(s.Color))
                    g.DrawLines(pen, s.Points.Select(p => new PointF(toX(p.XValue), toY(p.YValues[0]))).ToArray());
            foreach (var a in Annotations.Where(a => !double.IsNaN(a.PlaceY)))
            {
                var y = toY(a.PlaceY);
                // IsInfinitive and ClipToChartArea are ignored, so a horizontal line always spans
                // the plot.
                if (a is HorizontalLineAnnotation)
                    using (var pen = new Pen(a.LineColor) { DashStyle = a.LineDashStyle == ChartDashStyle.Dash ? DashStyle.Dash : DashStyle.Solid })
                        g.DrawLine(pen, plot.Left, y, plot.Right, y);
                else if (a is TextAnnotation ta)
                {
                    var font = ta.Font ?? Font;
                    using (var brush = new SolidBrush(ta.ForeColor))
                        g.DrawString(ta.Text, font, brush, plot.Left + (float)(double.IsNaN(ta.X) ? 0 : ta.X) / 100 * plot.Width, y - font.GetHeight(g));
                }
            }
        }
    }

    public class DataManipulator
    {
        internal DataManipulator(Chart chart) { Statistics = new StatisticFormula(chart); }
        public StatisticFormula Statistics { get; }
    }

    /// <summary>Statistics over the first Y values of a series of the chart, found by name.</summary>
    public class StatisticFormula
    {
        readonly Chart chart;
        internal StatisticFormula(Chart chart) { this.chart = chart; }

        double[] Values(string seriesName) => chart.Series[seriesName].Points.Select(p => p.YValues[0]).ToArray();

        public double Mean(string inputSeriesName) => Values(inputSeriesName).Average();

        /// <summary>sampleVariance divides by n - 1, otherwise by n.</summary>
        public double Variance(string inputSeriesName, bool sampleVariance)
        {
            var v = Values(inputSeriesName);
            var mean = v.Average();
            return v.Sum(y => (y - mean) * (y - mean)) / (sampleVariance ? v.Length - 1 : v.Length);
        }
    }
}
