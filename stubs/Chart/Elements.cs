// Stand-in for the Windows Forms chart control (System.Windows.Forms.DataVisualization), which Mono
// does not implement: the chart's elements (areas, axes, series and their points, titles,
// annotations) kept in collections found by Name. Style-only properties are kept and draw nothing.
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;

namespace System.Windows.Forms.DataVisualization.Charting
{
    /// <summary>
    /// These enums hold only a few members of the real ones.
    /// </summary>
    public enum ChartDashStyle { NotSet, Dash }
    public enum DateTimeIntervalType { Number, Seconds }
    public enum ChartColorPalette { None, SeaGreen }
    public enum SeriesChartType { Line }
    public enum ChartValueType { Single, Time }
    public enum Docking { Top, Bottom }

    public abstract class ChartNamedElement
    {
        public string Name { get; set; }
        internal Chart Chart;
    }

    /// <summary>Elements of one kind, also found by Name; adding one ties it to the chart.</summary>
    public class NamedCollection<T> : Collection<T> where T : ChartNamedElement
    {
        readonly Chart chart;
        internal NamedCollection(Chart chart) { this.chart = chart; }
        public T this[string name] => this.FirstOrDefault(e => e.Name == name) ?? throw new ArgumentException("No chart element named " + name);
        protected override void InsertItem(int index, T item) { item.Chart = chart; base.InsertItem(index, item); chart.Invalidate(); }
    }

    public class ChartArea : ChartNamedElement
    {
        public Axis AxisX { get; } = new Axis();
        public Axis AxisY { get; } = new Axis();
    }

    public class Axis
    {
        public DateTimeIntervalType IntervalType { get; set; }
        public bool IsStartedFromZero { get; set; }
        public LabelStyle LabelStyle { get; } = new LabelStyle();
        public Grid MajorGrid { get; } = new Grid();
        public TickMark MajorTickMark { get; } = new TickMark();
        public TickMark MinorTickMark { get; } = new TickMark();
        /// <summary>NaN: taken from the data.</summary>
        public double Maximum { get; set; } = double.NaN;
        public double Minimum { get; set; } = double.NaN;
    }

    public class LabelStyle
    {
        public string Format { get; set; } = "";
        public double Interval { get; set; }
        public DateTimeIntervalType IntervalType { get; set; }
    }

    public class Grid { public bool Enabled { get; set; } = true; }

    public class TickMark
    {
        public double Interval { get; set; }
        public DateTimeIntervalType IntervalType { get; set; }
    }

    public class Series : ChartNamedElement
    {
        public Series() { Points = new DataPointCollection(this); }
        public string ChartArea { get; set; }
        public SeriesChartType ChartType { get; set; }
        /// <summary>
        /// Blue by default here. The real series starts with an empty colour that the chart's
        /// palette fills.
        /// </summary>
        public Color Color { get; set; } = Color.Blue;
        public bool IsVisibleInLegend { get; set; } = true;
        public ChartValueType XValueType { get; set; }
        public ChartValueType YValueType { get; set; }
        public DataPointCollection Points { get; }
    }

    public class DataPoint
    {
        /// <summary>
        /// This is an internal field here, so callers cannot read or set XValue, which the real
        /// DataPoint exposes as a public property.
        /// </summary>
        internal double XValue;
        public double[] YValues { get; set; }
    }

    public class DataPointCollection : Collection<DataPoint>
    {
        readonly Series series;
        internal DataPointCollection(Series series) { this.series = series; }

        /// <summary>A date X is kept as an OLE automation date, like the chart's own axis values.</summary>
        public int AddXY(object xValue, params object[] yValue)
        {
            var x = xValue is DateTime d ? d.ToOADate() : Convert.ToDouble(xValue);
            Add(new DataPoint { XValue = x, YValues = yValue.Select(v => v is DateTime t ? t.ToOADate() : Convert.ToDouble(v)).ToArray() });
            return Count - 1;
        }

        /// <summary>valueName "Y" or "Y1", "Y2"...; null when there are no points.</summary>
        public DataPoint FindMaxByValue(string valueName) => Find(valueName, 1);
        public DataPoint FindMinByValue(string valueName) => Find(valueName, -1);

        DataPoint Find(string valueName, int sign)
        {
            // Any one-letter name, "X" included, reads the first Y value here. The real collection
            // searches X values for "X". Ties keep the earliest point.
            int y = valueName.Length > 1 ? int.Parse(valueName.Substring(1)) - 1 : 0;
            DataPoint best = null;
            foreach (var p in this) if (best == null || sign * p.YValues[y].CompareTo(best.YValues[y]) > 0) best = p;
            return best;
        }

        protected override void InsertItem(int index, DataPoint item) { base.InsertItem(index, item); series.Chart?.Invalidate(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); series.Chart?.Invalidate(); }
        protected override void ClearItems() { base.ClearItems(); series.Chart?.Invalidate(); }
    }

    public class Title : ChartNamedElement
    {
        public string Text { get; set; } = "";
        public Font Font { get; set; }
        public ContentAlignment Alignment { get; set; } = ContentAlignment.MiddleCenter;
        public string DockedToChartArea { get; set; }
        public Docking Docking { get; set; }
        public bool IsDockedInsideChartArea { get; set; } = true;
        public bool Visible { get; set; } = true;
    }

    /// <summary>X is a percentage of the chart's width; Y (or AnchorY when Y is NaN) is a Y axis value.</summary>
    public abstract class Annotation : ChartNamedElement
    {
        public double X { get; set; } = double.NaN;
        public double Y { get; set; } = double.NaN;
        public double AnchorY { get; set; } = double.NaN;
        public string ClipToChartArea { get; set; }
        public string YAxisName { get; set; }
        public Color LineColor { get; set; } = Color.Black;
        public ChartDashStyle LineDashStyle { get; set; }
        public ContentAlignment AnchorAlignment { get; set; }
        public Font Font { get; set; }
        public Color ForeColor { get; set; } = Color.Black;
        public bool IsSizeAlwaysRelative { get; set; } = true;
        internal double PlaceY => double.IsNaN(Y) ? AnchorY : Y;
    }

    public class HorizontalLineAnnotation : Annotation { public bool IsInfinitive { get; set; } }

    public class TextAnnotation : Annotation { public string Text { get; set; } = ""; }
}
