// Stand-in for ComponentOne's 2D chart for WinForms (C1.Win.C1Chart), which this machine can't
// have: a control with one chart group whose series (X and Y value lists) it draws as lines with
// point symbols, between axes that fit the data's range. Only the members the parts call; the
// chart designer's saved layout (PropBag) is kept, not read.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;

namespace C1.Win.C1Chart
{
    /// <summary>
    /// Imitates a chart control: each paint fits the axes to the values of the first chart group's
    /// series (or to fixed Min and Max), draws the axis lines, end labels, axis titles and footer,
    /// then draws each series as a polyline with square markers.
    /// </summary>
    public enum FormatEnum { NumericManual, NumericCurrency, DateGeneral }
    public enum LinePatternEnum { Solid, Dash, Dot }
    public enum SymbolShapeEnum { None, Box, Dot }

    public class ChartDataArray
    {
        internal readonly List<double> Values = new List<double>();
        internal bool IsDate;
        /// <summary>Takes the values of an array of numbers or dates (dates as OLE Automation dates).</summary>
        public void CopyDataIn(object data)
        {
            Values.Clear();
            IsDate = false;
            if (data == null) return;
            foreach (object value in (IEnumerable)data)
            {
                if (value is DateTime) { IsDate = true; Values.Add(((DateTime)value).ToOADate()); }
                else Values.Add(Convert.ToDouble(value));
            }
        }
    }

    public class LineStyle
    {
        public Color Color { get; set; } = Color.Black;
        public LinePatternEnum Pattern { get; set; }
    }

    public class SymbolStyle
    {
        public Color Color { get; set; } = Color.Black;
        public SymbolShapeEnum Shape { get; set; }
        public int Size { get; set; } = 5;
    }

    public class ChartDataSeries
    {
        public ChartDataArray X { get; } = new ChartDataArray();
        public ChartDataArray Y { get; } = new ChartDataArray();
        public LineStyle LineStyle { get; } = new LineStyle();
        public SymbolStyle SymbolStyle { get; } = new SymbolStyle();
    }

    public class ChartDataSeriesCollection : List<ChartDataSeries>
    {
        public ChartDataSeries AddNewSeries() { var series = new ChartDataSeries(); Add(series); return series; }
    }

    public class ChartData
    {
        public ChartDataSeriesCollection SeriesList { get; } = new ChartDataSeriesCollection();
    }

    public class ChartGroup
    {
        public ChartData ChartData { get; } = new ChartData();
    }

    public class ChartGroups
    {
        readonly ChartGroup[] groups = { new ChartGroup(), new ChartGroup() };
        public ChartGroup this[int index] { get { return groups[index]; } }
    }

    public class Axis
    {
        public FormatEnum AnnoFormat { get; set; }
        public bool AutoMin { get; set; } = true;
        public bool AutoMax { get; set; } = true;
        public double Min { get; set; }
        public double Max { get; set; }
        public string Text { get; set; } = "";

        internal string Label(double value)
        {
            switch (AnnoFormat)
            {
                case FormatEnum.DateGeneral: return DateTime.FromOADate(value).ToShortDateString();
                case FormatEnum.NumericCurrency: return value.ToString("C0");
                default: return value.ToString("G4");
            }
        }
    }

    public class Area
    {
        public Axis AxisX { get; } = new Axis();
        public Axis AxisY { get; } = new Axis();
    }

    public class Title
    {
        public bool Visible { get; set; }
        public string Text { get; set; } = "";
    }

    public class Interaction
    {
        public bool Enabled { get; set; }
    }

    /// <summary>
    /// Header, Interaction and BorderStyle are held but never used in painting or input, unlike the
    /// real control, which draws the header and border and supports zooming and scrolling when
    /// interaction is enabled.
    /// </summary>
    public class C1Chart : Control, ISupportInitialize
    {
        public C1Chart()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.SupportsTransparentBackColor, true);
        }

        public ChartGroups ChartGroups { get; } = new ChartGroups();
        public Area ChartArea { get; } = new Area();
        public Title Header { get; } = new Title();
        public Title Footer { get; } = new Title();
        public Interaction Interaction { get; } = new Interaction();
        public BorderStyle BorderStyle { get; set; }
        /// <summary>The chart designer's saved layout: kept, not read.</summary>
        public string PropBag { get; set; }

        public void BeginInit() { }
        public void EndInit() { }

        static void Range(Axis axis, IEnumerable<double> values, out double min, out double max)
        {
            var list = values.ToList();
            min = axis.AutoMin ? (list.Count > 0 ? list.Min() : 0) : axis.Min;
            max = axis.AutoMax ? (list.Count > 0 ? list.Max() : 1) : axis.Max;
            if (max <= min) { max = min + 1; }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var g = e.Graphics;
            // Only the first group is drawn here, while the real chart also plots the second
            // group.
            var series = ChartGroups[0].ChartData.SeriesList;
            double xMin, xMax, yMin, yMax;
            Range(ChartArea.AxisX, series.SelectMany(s => s.X.Values), out xMin, out xMax);
            Range(ChartArea.AxisY, series.SelectMany(s => s.Y.Values), out yMin, out yMax);

            var plot = new Rectangle(70, 20, Math.Max(Width - 90, 10), Math.Max(Height - 60, 10));
            using (var pen = new Pen(ForeColor.IsEmpty ? Color.Black : ForeColor))
            {
                g.DrawLine(pen, plot.Left, plot.Bottom, plot.Right, plot.Bottom);
                g.DrawLine(pen, plot.Left, plot.Top, plot.Left, plot.Bottom);
                g.DrawString(ChartArea.AxisX.Label(xMin), Font, Brushes.Black, plot.Left, plot.Bottom + 2);
                g.DrawString(ChartArea.AxisX.Label(xMax), Font, Brushes.Black, plot.Right - 60, plot.Bottom + 2);
                g.DrawString(ChartArea.AxisY.Label(yMax), Font, Brushes.Black, 2, plot.Top);
                g.DrawString(ChartArea.AxisY.Label(yMin), Font, Brushes.Black, 2, plot.Bottom - Font.Height);
                g.DrawString(ChartArea.AxisX.Text, Font, Brushes.Black, plot.Left + plot.Width / 2, plot.Bottom + 2);
                g.DrawString(ChartArea.AxisY.Text, Font, Brushes.Black, 2, plot.Top + plot.Height / 2);
            }
            if (Footer.Visible) g.DrawString(Footer.Text, Font, Brushes.Black, plot.Left, Height - Font.Height - 2);

            foreach (var s in series)
            {
                int n = Math.Min(s.X.Values.Count, s.Y.Values.Count);
                var points = new PointF[n];
                for (int i = 0; i < n; i++)
                    points[i] = new PointF((float)(plot.Left + (s.X.Values[i] - xMin) / (xMax - xMin) * plot.Width),
                                           (float)(plot.Bottom - (s.Y.Values[i] - yMin) / (yMax - yMin) * plot.Height));
                using (var pen = new Pen(s.LineStyle.Color))
                {
                    pen.DashStyle = s.LineStyle.Pattern == LinePatternEnum.Dash ? DashStyle.Dash : s.LineStyle.Pattern == LinePatternEnum.Dot ? DashStyle.Dot : DashStyle.Solid;
                    if (n > 1) g.DrawLines(pen, points);
                }
                // Every shape other than None is drawn as a filled square, whereas the real chart
                // draws Dot as a round marker.
                if (s.SymbolStyle.Shape != SymbolShapeEnum.None)
                    using (var brush = new SolidBrush(s.SymbolStyle.Color))
                        foreach (var p in points)
                            g.FillRectangle(brush, p.X - s.SymbolStyle.Size / 2f, p.Y - s.SymbolStyle.Size / 2f, Math.Max(s.SymbolStyle.Size, 1), Math.Max(s.SymbolStyle.Size, 1));
            }
        }
    }
}
