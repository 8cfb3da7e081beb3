// Stands in for Telerik Reporting (Telerik.Reporting, its Drawing and Charting namespaces) and its web
// ReportViewer: the report model the report classes build in InitializeComponent, the report's data read
// through the ADO.NET provider its SqlDataSource names, and a viewer that renders the report as one HTML
// page (no Telerik.ReportViewer.axd, no export): the page header, a row of the detail section for each data
// row, the page footer, a chart as a table of its data. Text box values: plain text, or expressions of
// the forms the reports use: =Fields.X, and '...' + PageNumber + PageCount + Now() + Fields.X joined by +.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Drawing;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Reporting.Drawing
{
    public enum HorizontalAlign { Left, Center, Right }
    public enum VerticalAlign { Top, Middle }
    public enum BorderType { None, Solid, Double }

    public struct Unit
    {
        public double Value; public string Type;
        public Unit(double value, string type) { Value = value; Type = type; }
        public static Unit Cm(double value) { return new Unit(value, "cm"); }
        public static Unit Point(double value) { return new Unit(value, "pt"); }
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
        public BorderType Bottom { get; set; }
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
    public enum FillType { Solid }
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

        /// <summary>Runs SelectCommand through the provider factory that the configuration registers for
        /// ProviderName (Mono's DbProviderFactories.GetFactory(name) keeps its own for System.Data.OleDb).</summary>
        public DataTable GetData()
        {
            DbProviderFactory factory = null;
            if (ConfigurationManager.GetSection("system.data") is DataSet config)
                foreach (DataRow row in config.Tables["DbProviderFactories"].Rows)
                    if ((string)row["InvariantName"] == ProviderName) factory = DbProviderFactories.GetFactory(row);
            factory = factory ?? DbProviderFactories.GetFactory(ProviderName);
            using (DbConnection connection = factory.CreateConnection())
            using (DbDataAdapter adapter = factory.CreateDataAdapter())
            {
                connection.ConnectionString = ConnectionString;
                adapter.SelectCommand = connection.CreateCommand();
                adapter.SelectCommand.CommandText = SelectCommand;
                var table = new DataTable();
                adapter.Fill(table);
                return table;
            }
        }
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
    }

    public class TextBox : ReportItem
    {
        public string Value { get; set; }
        public bool CanGrow { get; set; }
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
    using Telerik.Reporting;

    /// <summary>Shows a report on a page: its data is read when the page renders, all on one page.</summary>
    public class ReportViewer : WebControl
    {
        public IReportDocument Report { get; set; }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            var report = Report as Report;
            if (report == null) return;
            // Only a SqlDataSource works as the report's data here, read again at each render.
            // Telerik also accepts other data sources, such as an ObjectDataSource or a DataTable,
            // which this cast rejects.
            DataTable data = ((SqlDataSource)report.DataSource).GetData();
            int columns = report.Items.OfType<DetailSection>().Select(d => d.Items.Count).DefaultIfEmpty(1).Max();
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "report");
            writer.RenderBeginTag(HtmlTextWriterTag.Table);
            foreach (ReportSectionBase section in report.Items.OfType<PageHeaderSection>())
                RenderSection(writer, section, null, columns, "th");
            foreach (ReportSectionBase section in report.Items.OfType<DetailSection>())
                foreach (DataRow row in data.Rows)
                    RenderSection(writer, section, row, columns, "td");
            foreach (ReportSectionBase section in report.Items.OfType<PageFooterSection>())
                RenderSection(writer, section, null, columns, "td");
            writer.RenderEndTag();
        }

        /// <summary>A table row for the items of the section at each height, left to right.</summary>
        void RenderSection(HtmlTextWriter writer, ReportSectionBase section, DataRow row, int columns, string cell)
        {
            // Items become table rows grouped by equal Location.Y and ordered by X, and Size is
            // ignored. Telerik instead places each item at its Location with its Size. With 3
            // detail columns, a line of 2 items gives its last cell colspan 2.
            foreach (var line in section.Items.OfType<ReportItem>().GroupBy(i => i.Location.Y.Value).OrderBy(g => g.Key))
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, section.Name);
                writer.RenderBeginTag(HtmlTextWriterTag.Tr);
                List<ReportItem> items = line.OrderBy(i => i.Location.X.Value).ToList();
                foreach (ReportItem item in items)
                {
                    if (item == items.Last() && items.Count < columns) writer.AddAttribute(HtmlTextWriterAttribute.Colspan, (columns - items.Count + 1).ToString(CultureInfo.InvariantCulture));
                    // Of an item's style, only TextAlign and StyleName (as a CSS class) reach the
                    // page. Colours, fonts, borders and the report's StyleSheet rules are ignored
                    // here, whereas Telerik renders them.
                    if (item.Style.TextAlign != Reporting.Drawing.HorizontalAlign.Left) writer.AddStyleAttribute(HtmlTextWriterStyle.TextAlign, item.Style.TextAlign.ToString().ToLowerInvariant());
                    if (item.StyleName != null) writer.AddAttribute(HtmlTextWriterAttribute.Class, item.StyleName);
                    writer.RenderBeginTag(cell);
                    if (item is Chart chart) RenderChart(writer, chart);
                    else if (item is Reporting.TextBox box) writer.WriteEncodedText(Evaluate(box.Value, row));
                    writer.RenderEndTag();
                }
                writer.RenderEndTag();
            }
        }

        /// <summary>A chart as the table of its data: a row for each group.</summary>
        static void RenderChart(HtmlTextWriter writer, Chart chart)
        {
            // Series, axes, legend, title and ImageFormat have no effect here; Telerik draws the
            // chart as an image.
            DataTable data = ((SqlDataSource)chart.DataSource).GetData();
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "chart");
            writer.RenderBeginTag(HtmlTextWriterTag.Table);
            writer.RenderBeginTag(HtmlTextWriterTag.Tr);
            foreach (DataColumn c in data.Columns)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Th);
                writer.WriteEncodedText(c.ColumnName);
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
            foreach (DataRow r in data.Rows)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Tr);
                foreach (object v in r.ItemArray)
                {
                    writer.RenderBeginTag(HtmlTextWriterTag.Td);
                    writer.WriteEncodedText(Convert.ToString(v, CultureInfo.CurrentCulture));
                    writer.RenderEndTag();
                }
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
        }

        /// <summary>The text of a value: as it is, or, after "=", its terms joined by "+" (all on page 1 of 1).</summary>
        static string Evaluate(string value, DataRow row)
        {
            if (value == null || !value.StartsWith("=")) return value ?? "";
            var text = new System.Text.StringBuilder();
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(value.Substring(1), @"\s*('(?:[^']|'')*'|[^+]+?)\s*(\+|$)"))
            {
                string term = m.Groups[1].Value;
                if (term == "") continue;
                if (term.StartsWith("'")) text.Append(term.Substring(1, term.Length - 2).Replace("''", "'"));
                else if (term == "PageNumber" || term == "PageCount") text.Append(1);
                else if (term == "Now()") text.Append(DateTime.Now);
                else if (term.StartsWith("Fields.") && row != null) text.Append(Convert.ToString(row[term.Substring(7)], CultureInfo.CurrentCulture));
                else throw new NotSupportedException("Report expression: " + term);
            }
            return text.ToString();
        }
    }
}
