Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Telerik.Reporting.Charting

''' <summary>
''' Builds a Telerik report of the ten event captions with the most LogID rows in rptJournalSimple,
''' shown as detail rows with their counts and again as a chart in the page footer.
''' InitializeComponent sets up the layout, data source and styles, and the constructor then swaps
''' in the ORM connection string.
''' </summary>
Public Class Report2
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Feeds both the detail rows and the chart, which groups on its EventCaption column, so query
    ''' changes affect both.
    ''' </summary>
    Friend WithEvents SqlDataSource1 As Telerik.Reporting.SqlDataSource
    Friend WithEvents pageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents titleTextBox As Telerik.Reporting.TextBox
    Friend WithEvents cntCaptionTextBox As Telerik.Reporting.TextBox
    Friend WithEvents eventCaptionCaptionTextBox As Telerik.Reporting.TextBox
    Friend WithEvents pageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Placed in the page footer, so it repeats on every page; its Y axis maximum is fixed at 100
    ''' in steps of 10.
    ''' </summary>
    Friend WithEvents Top10Chart As Telerik.Reporting.Chart
    ''' <summary>
    ''' Renders as "Page n / m".
    ''' </summary>
    Friend WithEvents TextBox9 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox3 As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Has no text; only its double bottom border shows, as a rule above the footer lines.
    ''' </summary>
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    Friend WithEvents eventCaptionDataTextBox As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows cnt, the Count(LogID) for the row's event caption.
    ''' </summary>
    Friend WithEvents cntDataTextBox As Telerik.Reporting.TextBox

    Private Sub InitializeComponent()
        Dim ChartSeries1 As Telerik.Reporting.Charting.ChartSeries = New Telerik.Reporting.Charting.ChartSeries()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.SqlDataSource1 = New Telerik.Reporting.SqlDataSource()
        Me.pageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.titleTextBox = New Telerik.Reporting.TextBox()
        Me.cntCaptionTextBox = New Telerik.Reporting.TextBox()
        Me.eventCaptionCaptionTextBox = New Telerik.Reporting.TextBox()
        Me.pageFooter = New Telerik.Reporting.PageFooterSection()
        Me.Top10Chart = New Telerik.Reporting.Chart()
        Me.TextBox9 = New Telerik.Reporting.TextBox()
        Me.TextBox3 = New Telerik.Reporting.TextBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.eventCaptionDataTextBox = New Telerik.Reporting.TextBox()
        Me.cntDataTextBox = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SqlDataSource1
        '
        Me.SqlDataSource1.ConnectionString = "<%$ Code:Am5Web.orm.ORM.ConnectionString %>"
        Me.SqlDataSource1.Name = "SqlDataSource1"
        Me.SqlDataSource1.ProviderName = "System.Data.OleDb"
        Me.SqlDataSource1.SelectCommand = "select top 10 EventCaption, Count(LogID) as cnt from rptJournalSimple group by EventCaption order by Count(LogID) desc"
        '
        'pageHeader
        '
        Me.pageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.4142746925354004R)
        Me.pageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.titleTextBox, Me.cntCaptionTextBox, Me.eventCaptionCaptionTextBox})
        Me.pageHeader.Name = "pageHeader"
        '
        'titleTextBox
        '
        Me.titleTextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.titleTextBox.Name = "titleTextBox"
        Me.titleTextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.814167022705078R), Telerik.Reporting.Drawing.Unit.Cm(1.385525107383728R))
        Me.titleTextBox.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.titleTextBox.StyleName = "Title"
        Me.titleTextBox.Value = "Top 10 Events"
        '
        'cntCaptionTextBox
        '
        Me.cntCaptionTextBox.CanGrow = True
        Me.cntCaptionTextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.313333511352539R), Telerik.Reporting.Drawing.Unit.Cm(1.814175009727478R))
        Me.cntCaptionTextBox.Name = "cntCaptionTextBox"
        Me.cntCaptionTextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.461250305175781R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.cntCaptionTextBox.Style.BackgroundColor = System.Drawing.Color.LightGray
        Me.cntCaptionTextBox.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.cntCaptionTextBox.Style.Font.Bold = True
        Me.cntCaptionTextBox.Style.Font.Name = "Arial"
        Me.cntCaptionTextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.cntCaptionTextBox.StyleName = "Caption"
        Me.cntCaptionTextBox.Value = "Count"
        '
        'eventCaptionCaptionTextBox
        '
        Me.eventCaptionCaptionTextBox.CanGrow = True
        Me.eventCaptionCaptionTextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.05291666463017464R), Telerik.Reporting.Drawing.Unit.Cm(1.814175009727478R))
        Me.eventCaptionCaptionTextBox.Name = "eventCaptionCaptionTextBox"
        Me.eventCaptionCaptionTextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.047082901000977R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.eventCaptionCaptionTextBox.Style.BackgroundColor = System.Drawing.Color.LightGray
        Me.eventCaptionCaptionTextBox.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.eventCaptionCaptionTextBox.Style.Font.Bold = True
        Me.eventCaptionCaptionTextBox.Style.Font.Name = "Arial"
        Me.eventCaptionCaptionTextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.eventCaptionCaptionTextBox.StyleName = "Caption"
        Me.eventCaptionCaptionTextBox.Value = "Event Caption"
        '
        'pageFooter
        '
        Me.pageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(13.273640632629395R)
        Me.pageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Top10Chart, Me.TextBox9, Me.TextBox3, Me.TextBox1})
        Me.pageFooter.Name = "pageFooter"
        '
        'Top10Chart
        '
        Me.Top10Chart.BitmapResolution = 96.0!
        Me.Top10Chart.ChartTitle.Appearance.Visible = False
        Me.Top10Chart.ChartTitle.TextBlock.Text = "Top 10 events"
        Me.Top10Chart.ChartTitle.Visible = False
        Me.Top10Chart.DataGroupColumn = "EventCaption"
        Me.Top10Chart.DataSource = Me.SqlDataSource1
        Me.Top10Chart.ImageFormat = System.Drawing.Imaging.ImageFormat.Emf
        Me.Top10Chart.IntelligentLabelsEnabled = True
        Me.Top10Chart.Legend.Appearance.Border.Visible = False
        Me.Top10Chart.Legend.Appearance.ItemTextAppearance.TextProperties.Font = New System.Drawing.Font("Verdana", 8.0!)
        Me.Top10Chart.Legend.Appearance.Shadow.Blur = 2.0!
        Me.Top10Chart.Legend.Appearance.Shadow.Distance = 2.0!
        Me.Top10Chart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.06624918431043625R), Telerik.Reporting.Drawing.Unit.Cm(0.573440432548523R))
        Me.Top10Chart.Name = "Top10Chart"
        Me.Top10Chart.PlotArea.Appearance.Border.Visible = False
        Me.Top10Chart.PlotArea.Appearance.FillStyle.FillType = Telerik.Reporting.Charting.Styles.FillType.Solid
        Me.Top10Chart.PlotArea.Appearance.FillStyle.MainColor = System.Drawing.Color.White
        Me.Top10Chart.PlotArea.XAxis.MaxItemsCount = 10
        Me.Top10Chart.PlotArea.XAxis.MinValue = 1.0R
        Me.Top10Chart.PlotArea.YAxis.MaxValue = 100.0R
        Me.Top10Chart.PlotArea.YAxis.Step = 10.0R
        ChartSeries1.DefaultLabelValue = ""
        ChartSeries1.Name = "Series 1"
        Me.Top10Chart.Series.AddRange(New Telerik.Reporting.Charting.ChartSeries() {ChartSeries1})
        Me.Top10Chart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.814167022705078R), Telerik.Reporting.Drawing.Unit.Cm(11.259366989135742R))
        '
        'TextBox9
        '
        Me.TextBox9.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(12.773740768432617R))
        Me.TextBox9.Name = "TextBox9"
        Me.TextBox9.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.08104133605957R), Telerik.Reporting.Drawing.Unit.Cm(0.499799907207489R))
        Me.TextBox9.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.TextBox9.Value = "= 'Page ' + PageNumber + ' / ' + PageCount"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.06624918431043625R), Telerik.Reporting.Drawing.Unit.Cm(12.773740768432617R))
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.933750629425049R), Telerik.Reporting.Drawing.Unit.Cm(0.499799907207489R))
        Me.TextBox3.Value = "= 'Printed on ' + Now()"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.08041659742593765R), Telerik.Reporting.Drawing.Unit.Cm(12.373539924621582R))
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.799999237060547R), Telerik.Reporting.Drawing.Unit.Cm(0.39999979734420776R))
        Me.TextBox1.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.[Double]
        Me.TextBox1.Value = ""
        '
        'detail
        '
        Me.detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.652916669845581R)
        Me.detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.eventCaptionDataTextBox, Me.cntDataTextBox})
        Me.detail.Name = "detail"
        '
        'eventCaptionDataTextBox
        '
        Me.eventCaptionDataTextBox.CanGrow = True
        Me.eventCaptionDataTextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.05291666463017464R), Telerik.Reporting.Drawing.Unit.Cm(0.05291666463017464R))
        Me.eventCaptionDataTextBox.Name = "eventCaptionDataTextBox"
        Me.eventCaptionDataTextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.246883392333984R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.eventCaptionDataTextBox.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.eventCaptionDataTextBox.Style.Font.Name = "Arial"
        Me.eventCaptionDataTextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.eventCaptionDataTextBox.StyleName = "Data"
        Me.eventCaptionDataTextBox.Value = "=Fields.EventCaption"
        '
        'cntDataTextBox
        '
        Me.cntDataTextBox.CanGrow = True
        Me.cntDataTextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.300000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0.05291666463017464R))
        Me.cntDataTextBox.Name = "cntDataTextBox"
        Me.cntDataTextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.461250305175781R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.cntDataTextBox.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.cntDataTextBox.Style.Font.Name = "Arial"
        Me.cntDataTextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.cntDataTextBox.StyleName = "Data"
        Me.cntDataTextBox.Value = "=Fields.cnt"
        '
        'Report2
        '
        Me.DataSource = Me.SqlDataSource1
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.pageHeader, Me.pageFooter, Me.detail})
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins.Bottom = Telerik.Reporting.Drawing.Unit.Cm(2.5399999618530273R)
        Me.PageSettings.Margins.Left = Telerik.Reporting.Drawing.Unit.Cm(2.5399999618530273R)
        Me.PageSettings.Margins.Right = Telerik.Reporting.Drawing.Unit.Cm(2.5399999618530273R)
        Me.PageSettings.Margins.Top = Telerik.Reporting.Drawing.Unit.Cm(2.5399999618530273R)
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.A4
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.Black
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Italic = False
        StyleRule1.Style.Font.Name = "Tahoma"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        StyleRule1.Style.Font.Strikeout = False
        StyleRule1.Style.Font.Underline = False
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule2.Style.Color = System.Drawing.Color.Black
        StyleRule2.Style.Font.Name = "Tahoma"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule3.Style.Font.Name = "Tahoma"
        StyleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("PageInfo")})
        StyleRule4.Style.Font.Name = "Tahoma"
        StyleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        StyleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3, StyleRule4})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(15.981040954589844R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first; the connection string assigned here then replaces the
    ''' designer expression set inside it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        '
        'Set connection string of ReportDataSource
        '
        Me.SqlDataSource1.ConnectionString = orm.ORM.ConnectionString
    End Sub
End Class
