Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

''' <summary>
''' The simple journal: date, event, source and data of each log record of rptJournalSimple. The preview
''' page puts the TOP, WHERE and ORDER BY chosen on the reports page into SqlDataSource1's query.
''' </summary>
Partial Class Report1

    Friend WithEvents SqlDataSource1 As Telerik.Reporting.SqlDataSource
    Friend WithEvents pageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents TextBox2 As Telerik.Reporting.TextBox
    Friend WithEvents txtDate As Telerik.Reporting.TextBox
    Friend WithEvents txtTransaction As Telerik.Reporting.TextBox
    Friend WithEvents txtFrom As Telerik.Reporting.TextBox
    Friend WithEvents txtData As Telerik.Reporting.TextBox
    Friend WithEvents detail As Telerik.Reporting.DetailSection
    Friend WithEvents dateDataTextBox As Telerik.Reporting.TextBox
    Friend WithEvents transactionDataTextBox As Telerik.Reporting.TextBox
    Friend WithEvents fromDataTextBox As Telerik.Reporting.TextBox
    Friend WithEvents dataDataTextBox As Telerik.Reporting.TextBox
    Friend WithEvents pageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents TextBox3 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox9 As Telerik.Reporting.TextBox

    Private Sub InitializeComponent()
        Me.SqlDataSource1 = New Telerik.Reporting.SqlDataSource()
        Me.pageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.TextBox2 = New Telerik.Reporting.TextBox()
        Me.txtDate = New Telerik.Reporting.TextBox()
        Me.txtTransaction = New Telerik.Reporting.TextBox()
        Me.txtFrom = New Telerik.Reporting.TextBox()
        Me.txtData = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.dateDataTextBox = New Telerik.Reporting.TextBox()
        Me.transactionDataTextBox = New Telerik.Reporting.TextBox()
        Me.fromDataTextBox = New Telerik.Reporting.TextBox()
        Me.dataDataTextBox = New Telerik.Reporting.TextBox()
        Me.pageFooter = New Telerik.Reporting.PageFooterSection()
        Me.TextBox3 = New Telerik.Reporting.TextBox()
        Me.TextBox9 = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SqlDataSource1
        '
        Me.SqlDataSource1.ConnectionString = Am5Web.orm.ORM.ConnectionString
        Me.SqlDataSource1.Name = "SqlDataSource1"
        Me.SqlDataSource1.ProviderName = "System.Data.OleDb"
        Me.SqlDataSource1.SelectCommand = "SELECT EventDate, EventCaption, [From], Data FROM rptJournalSimple"
        '
        'pageHeader
        '
        Me.pageHeader.Height = Unit.Cm(2.4R)
        Me.pageHeader.Items.AddRange(New ReportItemBase() {Me.TextBox2, Me.txtDate, Me.txtTransaction, Me.txtFrom, Me.txtData})
        Me.pageHeader.Name = "pageHeader"
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Location = New PointU(Unit.Cm(0R), Unit.Cm(0R))
        Me.TextBox2.Size = New SizeU(Unit.Cm(17R), Unit.Cm(1.4R))
        Me.TextBox2.StyleName = "Title"
        Me.TextBox2.Value = "Simple journal"
        Me.txtDate.Name = "txtDate"
        Me.txtDate.Location = New PointU(Unit.Cm(0R), Unit.Cm(1.8R))
        Me.txtDate.Size = New SizeU(Unit.Cm(3.5R), Unit.Cm(0.6R))
        Me.txtDate.StyleName = "Caption"
        Me.txtDate.Value = "Date"
        Me.txtTransaction.Name = "txtTransaction"
        Me.txtTransaction.Location = New PointU(Unit.Cm(3.5R), Unit.Cm(1.8R))
        Me.txtTransaction.Size = New SizeU(Unit.Cm(5R), Unit.Cm(0.6R))
        Me.txtTransaction.StyleName = "Caption"
        Me.txtTransaction.Value = "Transaction"
        Me.txtFrom.Name = "txtFrom"
        Me.txtFrom.Location = New PointU(Unit.Cm(8.5R), Unit.Cm(1.8R))
        Me.txtFrom.Size = New SizeU(Unit.Cm(4R), Unit.Cm(0.6R))
        Me.txtFrom.StyleName = "Caption"
        Me.txtFrom.Value = "From"
        Me.txtData.Name = "txtData"
        Me.txtData.Location = New PointU(Unit.Cm(12.5R), Unit.Cm(1.8R))
        Me.txtData.Size = New SizeU(Unit.Cm(4.5R), Unit.Cm(0.6R))
        Me.txtData.StyleName = "Caption"
        Me.txtData.Value = "Data"
        '
        'detail
        '
        Me.detail.Height = Unit.Cm(0.6R)
        Me.detail.Items.AddRange(New ReportItemBase() {Me.dateDataTextBox, Me.transactionDataTextBox, Me.fromDataTextBox, Me.dataDataTextBox})
        Me.detail.Name = "detail"
        Me.dateDataTextBox.Name = "dateDataTextBox"
        Me.dateDataTextBox.Location = New PointU(Unit.Cm(0R), Unit.Cm(0R))
        Me.dateDataTextBox.Size = New SizeU(Unit.Cm(3.5R), Unit.Cm(0.6R))
        Me.dateDataTextBox.StyleName = "Data"
        Me.dateDataTextBox.Value = "=Fields.EventDate"
        Me.transactionDataTextBox.Name = "transactionDataTextBox"
        Me.transactionDataTextBox.Location = New PointU(Unit.Cm(3.5R), Unit.Cm(0R))
        Me.transactionDataTextBox.Size = New SizeU(Unit.Cm(5R), Unit.Cm(0.6R))
        Me.transactionDataTextBox.StyleName = "Data"
        Me.transactionDataTextBox.Value = "=Fields.EventCaption"
        Me.fromDataTextBox.Name = "fromDataTextBox"
        Me.fromDataTextBox.Location = New PointU(Unit.Cm(8.5R), Unit.Cm(0R))
        Me.fromDataTextBox.Size = New SizeU(Unit.Cm(4R), Unit.Cm(0.6R))
        Me.fromDataTextBox.StyleName = "Data"
        Me.fromDataTextBox.Value = "=Fields.From"
        Me.dataDataTextBox.Name = "dataDataTextBox"
        Me.dataDataTextBox.Location = New PointU(Unit.Cm(12.5R), Unit.Cm(0R))
        Me.dataDataTextBox.Size = New SizeU(Unit.Cm(4.5R), Unit.Cm(0.6R))
        Me.dataDataTextBox.StyleName = "Data"
        Me.dataDataTextBox.Value = "=Fields.Data"
        '
        'pageFooter
        '
        Me.pageFooter.Height = Unit.Cm(1R)
        Me.pageFooter.Items.AddRange(New ReportItemBase() {Me.TextBox3, Me.TextBox9})
        Me.pageFooter.Name = "pageFooter"
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Location = New PointU(Unit.Cm(0R), Unit.Cm(0.2R))
        Me.TextBox3.Size = New SizeU(Unit.Cm(8R), Unit.Cm(0.5R))
        Me.TextBox3.Value = "= 'Printed on ' + Now()"
        Me.TextBox9.Name = "TextBox9"
        Me.TextBox9.Location = New PointU(Unit.Cm(9R), Unit.Cm(0.2R))
        Me.TextBox9.Size = New SizeU(Unit.Cm(8R), Unit.Cm(0.5R))
        Me.TextBox9.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.TextBox9.Value = "= 'Page ' + PageNumber + ' / ' + PageCount"
        '
        'Report1
        '
        Me.DataSource = Me.SqlDataSource1
        Me.Items.AddRange(New ReportItemBase() {Me.pageHeader, Me.detail, Me.pageFooter})
        Me.Name = "Report1"
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.A4
        Me.Width = Unit.Cm(17R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
