Imports System.Web.UI
Imports Telerik.Reporting
Imports System.Reflection
Imports System.Text.RegularExpressions

Public Class ReportPreview
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadStyleSheetManager1 As Global.Telerik.Web.UI.RadStyleSheetManager
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadSkinManager1 As Global.Telerik.Web.UI.RadSkinManager
    Protected WithEvents RadFormDecorator1 As Global.Telerik.Web.UI.RadFormDecorator
    Protected WithEvents ReportViewer1 As Global.Telerik.ReportViewer.WebForms.ReportViewer

    Public ReportName As String

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Only the first request reads the "report" parameter and keeps it in Session, so later
        ' postbacks from the viewer find the same report without the query string.
        If Not Page.IsPostBack Then
            Session("_report") = Request.Params("report")
        End If

        Dim reportKey As Object = Session("_report")
        ' With no stored key the page renders with an empty viewer.
        If (reportKey Is Nothing) Then
            Return
        End If

        Dim reportAssembly As Assembly = Assembly.GetAssembly(GetType(ReportPreview))
        ' The key becomes a type name under "Am5Web." in this assembly and is instantiated by
        ' reflection, so a key such as "Report1" yields an Am5Web.Report1 instance.
        Dim report As Report = CType(reportAssembly.CreateInstance("Am5Web." + reportKey), Telerik.Reporting.Report)
        ' The report's DataSource must be a SqlDataSource; its query is the base that the filter
        ' below rewrites.
        Dim sql As String = CType(report.DataSource, SqlDataSource).SelectCommand

        ' Non QUERY mode reports defines the filter in Session(reportname)
        Dim reportFilter As Object = Session(reportKey)

        ' A string stored under the key replaces the whole query; any other value, including
        ' Nothing, goes to applyFilter, which leaves the query unchanged for Nothing.
        If (TypeOf reportFilter Is String) Then
            sql = reportFilter
        Else
            ' A generic mode report defines its filter values in a dictionary
            sql = applyFilter(sql, reportFilter)
        End If
        CType(report.DataSource, SqlDataSource).SelectCommand = sql
        ' translatePage also rewrites the report's captions, so it runs before the report reaches
        ' the viewer; the title ends with the time, e.g. "Top 10 - 14:05:09".
        Page.Title = translatePage(report) & Now.ToString(" - HH:mm:ss")
        ReportViewer1.Report = report

    End Sub

    ''' <summary>
    ''' Returns the translated title for Report1 and Report2 and an empty string for every other
    ''' report type, whose captions stay untouched.
    ''' </summary>
    Private Function translatePage(ByRef report As Telerik.Reporting.Report) As String

        Dim tr As Translation = Session("Translation")
        Dim reportTitle As String = ""

        If TypeOf report Is Report1 Then
            Dim r As Report1 = report
            reportTitle = tr.tr("rptChoice_JournalSimple", r.TextBox2.Value, "All", "", "Field")
            r.TextBox2.Value = reportTitle
            r.txtDate.Value = tr.tr("Date", r.txtDate.Value, "rptJournal", "", "Field")
            r.txtTransaction.Value = tr.tr("Transaction", r.txtTransaction.Value, "rptJournal", "", "Field")
            r.txtFrom.Value = tr.tr("From", r.txtFrom.Value, "rptJournal", "", "Field")
            r.txtData.Value = tr.tr("Data", r.txtData.Value, "rptJournal", "", "Field")
            r.TextBox3.Value = tr.tr("FootNote", "Printed on", "rptJournal", "", "Field") & " " & Now
            ' The leading "=" makes the value a report expression, so the translated word is
            ' joined to live page counters, e.g. "Page 3 / 7".
            r.TextBox9.Value = "= '" & tr.tr("Page", "Page", "rptJournal", "", "Field") & " ' + PageNumber + ' / ' + PageCount"
        ElseIf TypeOf report Is Report2 Then
            Dim r As Report2 = report
            reportTitle = tr.tr("Top10Events", r.titleTextBox.Value, "Web", "", "Field")
            r.titleTextBox.Value = reportTitle
            r.TextBox3.Value = tr.tr("FootNote", "Printed on", "rptJournal", "", "Field") & " " & Now
            r.TextBox9.Value = "= '" & tr.tr("Page", "Page", "rptJournal", "", "Field") & " ' + PageNumber + ' / ' + PageCount"
            r.eventCaptionCaptionTextBox.Value = tr.tr("EventCaption", r.eventCaptionCaptionTextBox.Value, "Web", "", "Field")
            r.cntCaptionTextBox.Value = tr.tr("Count", r.cntCaptionTextBox.Value, "Web", "", "Field")
        End If

        Return reportTitle

    End Function

    ''' <summary>
    ''' The keys "top", "where" and "orderby" are each optional and their values are inserted
    ''' verbatim.
    ''' </summary>
    Private Function applyFilter(ByVal sql As String, ByVal dict As Dictionary(Of String, String)) As String
        If Not dict Is Nothing Then
            Dim top As String
            If dict.ContainsKey("top") Then
                ' Filtering by TOP condition
                top = dict("top")
                ' Every SELECT, including one in a subquery, is matched case-insensitively
                ' together with any existing "TOP n", so "SELECT TOP 10 a" with top "TOP 5"
                ' becomes "SELECT TOP 5  a".
                sql = Regex.Replace(sql, "SELECT (TOP \d+)?", "SELECT " & top & " ", RegexOptions.IgnoreCase)
            End If

            If dict.ContainsKey("where") Then
                ' Filtering by additional conditions
                Dim where As String = dict("where")
                sql &= " " & where
            End If

            ' Appended after the "where" text, so ordering lands at the end of the query.
            If dict.ContainsKey("orderby") Then
                ' Filtering by ordering
                Dim order As String = dict("orderby")
                sql &= " " & order
            End If
        End If
        Log.debug("Report " & ReportName & " SQL : " & sql, "")
        Return sql
    End Function
End Class
