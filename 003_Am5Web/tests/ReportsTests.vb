Imports System.Globalization
Imports System.Net
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The reports: filters picked on Reports.aspx, the report shown by ReportPreview.aspx.
''' </summary>
<Collection("Served")>
Public Class ReportsTests
    Private Const C As String = "ctl00$Content$"

    ''' <summary>The date of a seeded log record, as the served database holds it.</summary>
    Private Shared Function LogDate(ByVal id As Integer) As DateTime
        ' Reads the date back through the Sql helper as invariant yyyy-MM-dd HH:mm:ss text.
        ' Callers shift it by a minute so a range bound falls just before or after that record.
        Return DateTime.ParseExact(CardholdersTests.Sql("SELECT Date FROM LOG WHERE ID=" & id & ";")(0), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Shown(ByVal d As DateTime) As String
        ' Writes a date day first with seconds, the form the report date fields carry. For
        ' example, 4 March 2026 05:06:07 becomes 04/03/2026 05:06:07.
        Return d.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Checks the items of a check box list by their text. The posted name is repeated in other
    ''' letter cases: the form collection joins them under one name as a browser's repeated name.</summary>
    Private Shared Sub Check(ByVal fields As Dictionary(Of String, String), ByVal html As String, ByVal list As String, ParamArray texts() As String)
        ' Each text gets its own casing of the name, so the dictionary keeps three separate keys.
        ' Only three names exist, so at most three texts can be checked per list.
        Dim names = {C & list, (C & list).ToUpperInvariant(), (C & list).ToLowerInvariant()}
        For i As Integer = 0 To texts.Length - 1
            ' The value is the item number taken from the markup where the input's name and value
            ' are followed directly by the text. A text that is not found gives an empty value.
            fields(names(i)) = Regex.Match(html, "name=""" & Regex.Escape(C & list) & """ value=""(\d+)"" />" & Regex.Escape(texts(i)) & "<").Groups(1).Value
        Next
    End Sub

    Private Shared Function Cells(ByVal html As String, ByVal css As String) As List(Of String)
        ' Answers the decoded text of each cell with exactly that class, in page order. Cells that
        ' contain markup are skipped.
        Return Regex.Matches(html, "<td class=""" & css & """>([^<]*)</td>").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    <Fact>
    Public Sub Simple_journal_shows_the_rows_of_the_picked_dates_sources_and_events_in_order_and_number()
        Using b As New Browser()
            b.Login("guard", "guard")
            Dim page = Browser.Body(b.Get("/Reports.aspx"))
            ' Controller 2's "Mains failure" is the warehouse's, not guard's.
            Dim fields As New Dictionary(Of String, String) From {
                {C & "FromCheckBox", "on"}, {C & "FromDate1", Shown(LogDate(2).AddMinutes(1))},
                {C & "ToCheckBox", "on"}, {C & "ToDate1", Shown(LogDate(22).AddMinutes(-1))},
                {C & "TopComboBox", "3"}, {C & "RadListBox1", ""}, {C & "RadListBox1_ClientState", "1:2,0:1,2:0,3:0"}}
            ' The range runs from a minute after record 2 to a minute before record 22, so both
            ' are left out. Three sources and three event types are then ticked.
            Check(fields, page, "SourceListBox", "Enrolment reader", "Main entrance", "Controller 2")
            Check(fields, page, "EventTypeListBox", "Card read", "Access granted", "Mains failure")
            ' The filters are posted with an empty event target to the showReport action, and the
            ' report is fetched by a separate request. The filters must therefore be kept on the
            ' server between the two requests.
            b.PostBack("/Reports.aspx?action=showReport", page, "", fields)
            ' Each report row has four Data cells, the date first. The assertions drop every cell
            ' whose index is a multiple of four, so the seeded dates are not compared.
            Dim report = Browser.Body(b.Get("/ReportPreview.aspx?report=Report1"))
            ' Transaction descending, then date ascending: ids 19, 20, 21 (the dates left out).
            Assert.Equal({"Card read", "Enrolment reader", "00A1B2C3", "Card read", "Enrolment reader", "00D4E5F6",
                          "Access granted", "Main entrance", "DOE Jane"}, Cells(report, "Data").Where(Function(c, i) i Mod 4 <> 0))
            Assert.Contains("<th colspan=""4"" class=""Title"">Simple journal</th>", report)
            ' The footer holds the print time, matched loosely, and the page count.
            Assert.Matches("<td>Printed on [^<]+</td><td colspan=""3"" style=""text-align:right;"">Page 1 / 1</td>", report)

            ' A top of 1 keeps a single row, that is, four Data cells.
            fields(C & "TopComboBox") = "1"
            b.PostBack("/Reports.aspx?action=showReport", page, "", fields)
            Assert.Equal(4, Cells(Browser.Body(b.Get("/ReportPreview.aspx?report=Report1")), "Data").Count)

            ' "n percent" keeps the first n percent of the rows, rounded up: 2 of the 3.
            fields(C & "TopComboBox") = "50 percent"
            b.PostBack("/Reports.aspx?action=showReport", page, "", fields)
            ' The two kept rows are the first two in the sort order, so the access record is the
            ' one that goes.
            Assert.Equal({"Card read", "Enrolment reader", "00A1B2C3", "Card read", "Enrolment reader", "00D4E5F6"},
                         Cells(Browser.Body(b.Get("/ReportPreview.aspx?report=Report1")), "Data").Where(Function(c, i) i Mod 4 <> 0))
        End Using
    End Sub

    <Fact>
    Public Sub Top_ten_events_counts_each_event_of_the_picked_dates()
        Using b As New Browser()
            b.Login("guard", "guard")
            ' Tab 1 is posted back first, so the form answered is the second report's: it links
            ' Report2 and has no source list.
            Dim page = Browser.Body(b.PostBack("/Reports.aspx", Browser.Body(b.Get("/Reports.aspx")), C & "RadTabStrip1",
                                               New Dictionary(Of String, String) From {{"__EVENTARGUMENT", "1"}}))
            Assert.Contains("ReportPreview.aspx?report=Report2", page)
            Assert.DoesNotContain("SourceListBox", page)
            ' Only a from date a minute before record 19 is set, so records from 19 onward are
            ' counted.
            b.PostBack("/Reports.aspx?action=showReport", page, "", New Dictionary(Of String, String) From {
                {C & "FromCheckBox", "on"}, {C & "FromDate1", Shown(LogDate(19).AddMinutes(-1))}})
            Dim report = Browser.Body(b.Get("/ReportPreview.aspx?report=Report2"))
            ' Each event gives a name cell and a count cell, larger count first: three card reads,
            ' then one access granted.
            Assert.Equal({"Card read", "3", "Access granted", "1"}, Cells(report, "Data"))
            ' The chart, as a table of its data.
            Assert.Contains("<td>Card read</td><td>3</td>", report)
            Assert.Contains("<td>Access granted</td><td>1</td>", report)
            Assert.Contains("Page 1 / 1", report)
            ' Without filters, still only the records of guard's organisations.
            b.PostBack("/Reports.aspx?action=showReport", page, "", New Dictionary(Of String, String))
            report = Browser.Body(b.Get("/ReportPreview.aspx?report=Report2"))
            ' Card read stays at 3 without any date, so all of guard's card reads already lie
            ' within the earlier range.
            Assert.Contains("<td>Card read</td><td>3</td>", report)
            Assert.DoesNotContain("Mains", report)
        End Using
    End Sub

    <Fact>
    Public Sub Date_buttons_fill_the_range_and_clear_fields_keeps_the_report()
        Using b As New Browser()
            b.Login("admin", "admin")
            Dim page = Browser.Body(b.Get("/Reports.aspx"))
            ' A fresh form shows today's date at midnight in its date fields.
            Assert.Contains("value=""" & Shown(DateTime.Today) & """", page)
            ' The last month button fills From with the same day a month back at midnight, and To
            ' with the last second of today, 23:59:59.
            page = Browser.Body(b.PostBack("/Reports.aspx", page, C & "LastMonthButton1", New Dictionary(Of String, String)))
            Assert.Contains("name=""" & C & "FromDate1"" value=""" & Shown(DateTime.Today.AddMonths(-1)) & """", page)
            Assert.Contains("name=""" & C & "ToDate1"" value=""" & Shown(DateTime.Today.AddDays(1).AddSeconds(-1)) & """", page)

            ' The form switches to tab 1 before clearing, so the test can show that the chosen
            ' report survives the clear.
            page = Browser.Body(b.PostBack("/Reports.aspx", page, C & "RadTabStrip1", New Dictionary(Of String, String) From {{"__EVENTARGUMENT", "1"}}))
            ' Clear is posted as a named button, not as the event target. It answers a redirect to
            ' the same page, which then shows today's date again while staying on Report2.
            Dim cleared = b.PostBack("/Reports.aspx", page, "", New Dictionary(Of String, String) From {{C & "ClearFieldsButton", "Clear fields"}})
            Assert.Equal("/Reports.aspx", Browser.Location(cleared))
            page = Browser.Body(b.Get("/Reports.aspx"))
            Assert.Contains("ReportPreview.aspx?report=Report2", page)
            Assert.Contains("value=""" & Shown(DateTime.Today) & """", page)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyFilter_puts_top_where_and_order_into_the_report_sql()
        ' applyFilter is private, so it is reached by reflection on an instance created directly,
        ' outside any request.
        Dim applyFilter = GetType(Am5Web.ReportPreview).GetMethod("applyFilter", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim preview As New Am5Web.ReportPreview()
        ' The SQL is taken from Report1's own data source, so the expected string below depends on
        ' that query text.
        Dim sql = CType(New Am5Web.Report1().DataSource, Telerik.Reporting.SqlDataSource).SelectCommand
        ' Traced: TOP 5 is inserted after SELECT, and the where text is appended with a space
        ' before it, so its own leading space makes the double space. Then ORDER BY follows after
        ' one space.
        Dim filters As New Dictionary(Of String, String) From {{"top", "TOP 5"}, {"where", " WHERE mSoc = 1"}, {"orderby", "ORDER BY [From] DESC"}}
        Assert.Equal("SELECT TOP 5 EventDate, EventCaption, [From], Data FROM rptJournalSimple  WHERE mSoc = 1 ORDER BY [From] DESC",
                     applyFilter.Invoke(preview, {sql, filters}))
        ' A TOP already there is replaced; no filters leave the SQL as it is.
        Assert.Equal("SELECT TOP 0  EventCaption FROM LOG", applyFilter.Invoke(preview, {"select top 10 EventCaption FROM LOG", New Dictionary(Of String, String) From {{"top", "TOP 0"}}}))
        Assert.Equal(sql, applyFilter.Invoke(preview, {sql, Nothing}))
    End Sub
End Class
