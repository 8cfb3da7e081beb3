// Stands in for Telerik Reporting (Telerik.Reporting, its Drawing and Charting namespaces) and its web
// ReportViewer: the report model the report classes build in InitializeComponent. Rendering a report
// (ReportViewer) is still to come: the viewer shows the report's name only.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Reporting.Drawing
{
    public enum HorizontalAlign { Left, Center, Right, Justify }
    public enum VerticalAlign { Top, Middle, Bottom }
    public enum BorderType { None, Solid, Dashed, Dotted, Double }

    public struct Unit
    {
        public double Value; public string Type;
        public Unit(double value, string type) { Value = value; Type = type; }
        public static Unit Cm(double value) { return new Unit(value, "cm"); }
        public static Unit Inch(double value) { return new Unit(value, "in"); }
        public static Unit Point(double value) { return new Unit(value, "pt"); }
        public static Unit Pixel(double value) { return new Unit(value, "px"); }
        public override string ToString() { return Value.ToString(System.Globalization.CultureInfo.InvariantCulture) + Type; }
    }

    public struct PointU
    {
        public Unit X, Y;
        public PointU(Unit x, Unit y) { X = x; Y = y; }
    }

    public struct SizeU
    {
        public Unit Width, Height;
        public SizeU(Unit width, Unit height) { Width = width; Height = height; }
    }

    public class BorderTypes
    {
        public BorderType Default { get; set; }
        public BorderType Top { get; set; }
        public BorderType Bottom { get; set; }
        public BorderType Left { get; set; }
        public BorderType Right { get; set; }
    }

    public class Font
    {
        public string Name { get; set; }
        public Unit Size { get; set; }
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public bool Strikeout { get; set; }
        public bool Underline { get; set; }
    }

    public class Style
    {
        public Color Color { get; set; }
        public Color BackgroundColor { get; set; }
        public HorizontalAlign TextAlign { get; set; }
        public VerticalAlign VerticalAlign { get; set; }
        public BorderTypes BorderStyle { get; } = new BorderTypes();
        public Font Font { get; } = new Font();
    }

    public interface ISelector { }

    public class StyleSelector : ISelector
    {
        public string StyleName { get; set; }
        public StyleSelector(string styleName) { StyleName = styleName; }
    }

    public class SelectorCollection : List<ISelector> { }

    public class StyleRule
    {
        public SelectorCollection Selectors { get; } = new SelectorCollection();
        public Style Style { get; } = new Style();
    }

    public class StyleSheet : List<StyleRule> { }
}

namespace Telerik.Reporting.Charting.Styles
{
    public enum FillType { Solid, Gradient, Hatch, Image, ComplexGradient }
}

namespace Telerik.Reporting.Charting
{
    using System.Drawing;
    using Telerik.Reporting.Charting.Styles;

    public class Visibility { public bool Visible { get; set; } = true; }
    public class TextBlock { public string Text { get; set; } }
    public class ShadowStyle { public float Blur { get; set; } public float Distance { get; set; } }
    public class TextProperties { public System.Drawing.Font Font { get; set; } }
    public class TextAppearance { public TextProperties TextProperties { get; } = new TextProperties(); }
    public class FillStyle { public FillType FillType { get; set; } public Color MainColor { get; set; } }

    public class Appearance : Visibility
    {
        public Visibility Border { get; } = new Visibility();
        public ShadowStyle Shadow { get; } = new ShadowStyle();
        public TextAppearance ItemTextAppearance { get; } = new TextAppearance();
        public FillStyle FillStyle { get; } = new FillStyle();
    }

    public class ChartTitle : Visibility
    {
        public Appearance Appearance { get; } = new Appearance();
        public TextBlock TextBlock { get; } = new TextBlock();
    }

    public class ChartLegend { public Appearance Appearance { get; } = new Appearance(); }

    public class ChartAxis
    {
        public int MaxItemsCount { get; set; }
        public double MinValue { get; set; }
        public double MaxValue { get; set; }
        public double Step { get; set; }
    }

    public class ChartPlotArea
    {
        public Appearance Appearance { get; } = new Appearance();
        public ChartAxis XAxis { get; } = new ChartAxis();
        public ChartAxis YAxis { get; } = new ChartAxis();
    }

    public class ChartSeries
    {
        public string Name { get; set; }
        public string DefaultLabelValue { get; set; }
    }

    public class ChartSeriesCollection : List<ChartSeries> { }
}

namespace Telerik.Reporting
{
    using Telerik.Reporting.Charting;
    using Telerik.Reporting.Drawing;

    /// <summary>The data of a report: SQL run through the ADO.NET provider named by ProviderName.</summary>
    public class SqlDataSource
    {
        public string Name { get; set; }
        public string ConnectionString { get; set; }
        public string ProviderName { get; set; }
        public string SelectCommand { get; set; }
    }

    public class ReportItemCollection : List<ReportItemBase> { }

    public class ReportItemBase
    {
        public string Name { get; set; }
        public Drawing.Style Style { get; } = new Drawing.Style();
        public string StyleName { get; set; }
        public ReportItemCollection Items { get; } = new ReportItemCollection();
    }

    public class ReportItem : ReportItemBase
    {
        public PointU Location { get; set; }
        public SizeU Size { get; set; }
        public bool Visible { get; set; } = true;
    }

    public class TextBox : ReportItem
    {
        public string Value { get; set; }
        public bool CanGrow { get; set; }
        public bool CanShrink { get; set; }
    }

    public class Chart : ReportItem
    {
        public float BitmapResolution { get; set; }
        public ChartTitle ChartTitle { get; } = new ChartTitle();
        public string DataGroupColumn { get; set; }
        public object DataSource { get; set; }
        public System.Drawing.Imaging.ImageFormat ImageFormat { get; set; }
        public bool IntelligentLabelsEnabled { get; set; }
        public ChartLegend Legend { get; } = new ChartLegend();
        public ChartPlotArea PlotArea { get; } = new ChartPlotArea();
        public ChartSeriesCollection Series { get; } = new ChartSeriesCollection();
    }

    public class ReportSectionBase : ReportItemBase
    {
        public Unit Height { get; set; }
    }

    public class PageHeaderSection : ReportSectionBase { }
    public class PageFooterSection : ReportSectionBase { }
    public class ReportHeaderSection : ReportSectionBase { }
    public class ReportFooterSection : ReportSectionBase { }
    public class DetailSection : ReportSectionBase { }

    public class MarginsU
    {
        public Unit Top { get; set; }
        public Unit Bottom { get; set; }
        public Unit Left { get; set; }
        public Unit Right { get; set; }
    }

    public class PageSettings
    {
        public bool Landscape { get; set; }
        public MarginsU Margins { get; } = new MarginsU();
        public System.Drawing.Printing.PaperKind PaperKind { get; set; }
    }

    public interface IReportDocument { string Name { get; } }

    /// <summary>A report: its sections in Items, its data in DataSource.</summary>
    public class Report : ReportItemBase, IReportDocument, ISupportInitialize
    {
        public object DataSource { get; set; }
        public PageSettings PageSettings { get; } = new PageSettings();
        public Drawing.StyleSheet StyleSheet { get; } = new Drawing.StyleSheet();
        public Unit Width { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace Telerik.ReportViewer.WebForms
{
    /// <summary>Shows a report on a page.</summary>
    public class ReportViewer : WebControl
    {
        public Telerik.Reporting.IReportDocument Report { get; set; }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (Report != null) writer.WriteEncodedText(Report.Name ?? Report.GetType().Name);
        }
    }
}
