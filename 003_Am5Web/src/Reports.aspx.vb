' Builds the filter criteria for the report chosen on a tab strip and stores them in the session
' for a preview page to read. Pressing Show Report, or opening the page with action=showReport,
' runs storeReportFilter. It turns the date pickers, check lists and sort list into TOP, WHERE and
' ORDER BY fragments. Report1 stores these fragments as a dictionary under its tab value, while
' Report2 stores a full SQL string built from a Report2 select command. Page_Load restores the tab
' saved by the clear button, sets up translations and today's range on first load, and shows the
' filter panels for the current tab. PreRender on first load copies each sort item's text into a
' "column" attribute before translating it, and storeReportFilter later reads that attribute.
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Am5Web.orm
Imports Telerik.Web.UI


Public Class Reports
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The Value of the selected tab ("Report1" or "Report2") decides which panels are shown, which
    ''' query is built and which session key gets the result.
    ''' </summary>
    Protected WithEvents RadTabStrip1 As Global.Telerik.Web.UI.RadTabStrip
    Protected WithEvents RadMultiPage1 As Global.Telerik.Web.UI.RadMultiPage
    Protected WithEvents SimpleJournalPageView As Global.Telerik.Web.UI.RadPageView
    Protected WithEvents DateFilterPanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DateFilterLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RadAjaxPanel1 As Global.Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents FromCheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents FromDate1 As Global.Telerik.Web.UI.RadDateTimePicker
    Protected WithEvents ToCheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ToDate1 As Global.Telerik.Web.UI.RadDateTimePicker
    Protected WithEvents TodayButton1 As Global.Telerik.Web.UI.RadButton
    Protected WithEvents LastWeekButton1 As Global.Telerik.Web.UI.RadButton
    Protected WithEvents LastMonthButton1 As Global.Telerik.Web.UI.RadButton
    Protected WithEvents ShowReportButton As Global.Telerik.Web.UI.RadButton
    Protected WithEvents ClearFieldsButton As Global.Telerik.Web.UI.RadButton
    Protected WithEvents showLastContainer As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents ShowLastLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents TopComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents RecordsLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SourceFilterPanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents SourceFilterLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SourceListBox As Global.Telerik.Web.UI.RadListBox
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents EventFilterPanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents EventFilterLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents EventTypeListBox As Global.Telerik.Web.UI.RadListBox
    Protected WithEvents SqlDataSource2 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents OrderbyFilterPanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents OrderbyFilterLabel As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Each item's Value is "0" for no sorting, "1" for ascending or "2" for descending, as
    ''' storeReportFilter reads it.
    ''' </summary>
    Protected WithEvents RadListBox1 As Global.Telerik.Web.UI.RadListBox

    ''' <summary>
    ''' Page_Load also calls this with Nothing arguments, so it must not use sender or e.
    ''' </summary>
    Private Sub ShowReport_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles ShowReportButton.Command
        storeReportFilter()
    End Sub

    Private Sub storeReportFilter()
        ' Dizionario dei criteri di filtraggio
        Dim filters As New Generic.Dictionary(Of String, String)
        ' Valore del report selezionato (Report1, Report2, ecc...)
        Dim selectedValue As String = RadTabStrip1.SelectedTab.Value

        ' Le voci TOP e il WHERE sono facili da generare, anche se non è proprio detto che serva il WHERE
        ' Numero di voci
        Dim topText As String = TopComboBox.Text
        ' Only a whole number, with an optional PERCENT in any case and surrounding spaces, is
        ' accepted; "50 percent" gives "TOP 50 percent", while empty or other text such as "abc"
        ' gives "TOP 0".
        If topText Is Nothing OrElse Not Regex.IsMatch(topText, "^\s*\d+(\s+PERCENT)?\s*$", RegexOptions.IgnoreCase) Then
            topText = "0"
        End If
        Dim topString As String = "TOP " & topText
        filters("top") = topString

        ' Query string
        Dim id As Long
        Dim whereList As New Generic.List(Of String)
        Dim orderbyList As Generic.List(Of String)

        ' Filtro per Amministrazione associata
        id = Session("user").ID
        ' The organisation condition matches a row when either mSoc or mSoc2 is a company linked
        ' to the session user with Mode>0; id comes from Session("user").
        Dim whereString As String = " WHERE ( ( mSoc in (SELECT SOC_ID From userSOC WHERE USER_ID=" & id _
                                  & " AND Mode>0) ) or ( mSoc2 in (SELECT SOC_ID From userSOC WHERE USER_ID=" & id _
                                  & " AND Mode>0) ) )"
        ' Filtro per data
        If FromCheckBox.Checked Then
            ' Each checked bound adds its own condition, so one or both ends of the range may be
            ' open.
            whereList.Add("EventDate >= " & orm.ORM.getSQLDateTime(CDate(FromDate1.SelectedDate)))
        End If
        If ToCheckBox.Checked Then
            whereList.Add("EventDate <= " & orm.ORM.getSQLDateTime(CDate(ToDate1.SelectedDate)))
        End If

        If selectedValue = "Report1" Then
            ' Filtro per Sorgente
            If Not SourceListBox.Items(0).Checked Then
                Dim sourceListString As String = checkedItemsToSQLList(SourceListBox)
                whereList.Add("[From] IN " & sourceListString)
            End If
            ' Filtro per Tipo di evento
            If Not EventTypeListBox.Items(0).Checked Then
                Dim EventTypeListString As String = checkedItemsToSQLList(EventTypeListBox)
                whereList.Add("[EventCaption] IN " & EventTypeListString)
            End If
            ' Criteri di ordinamento
            orderbyList = New Generic.List(Of String)
            ' The "column" attribute holds the untranslated column name, set in Page_PreRender on
            ' first load; list order gives the sort precedence.
            For Each item As RadListBoxItem In RadListBox1.Items
                If item.Value <> "0" Then
                    Dim columnName As String = item.Attributes("column")
                    Dim ordering As Integer = CInt(item.Value)
                    ' Value "1" picks index 0 (ASC) and "2" picks index 1 (DESC); for example,
                    ' column "EventDate" with Value "2" adds "EventDate DESC".
                    Dim direction As String = {"ASC", "DESC"}(ordering - 1)
                    orderbyList.Add(columnName & " " & direction)
                End If
            Next
            ' The "orderby" key is added only when at least one item is sorted, so readers of the
            ' dictionary must allow for it being absent.
            If orderbyList.Count <> 0 Then
                Dim orderbyString As String = "ORDER BY " & String.Join(", ", orderbyList.ToArray)
                filters("orderby") = orderbyString
            End If
        End If

        ' The "where" entry always holds the organisation filter, followed by any date, source or
        ' event filters.
        If whereList.Count > 0 Then
            ' With both dates and a source filter, the organisation clause is followed by " AND
            ' EventDate >= ... AND EventDate <= ... AND [From] IN (...)".
            whereString += " AND " & String.Join(" AND ", whereList.ToArray)
        End If
        filters("where") = whereString

        ' Formazione della query completa
        If selectedValue = "Report2" Then
            ' A Report2 instance is created only to read its select command; Replace puts the
            ' WHERE clause after every occurrence of "rptJournalSimple" in it, and the top and
            ' orderby entries are not used.
            Dim r2 As New Report2()
            Dim sql As String = r2.SqlDataSource1.SelectCommand
            If filters.ContainsKey("where") Then
                sql = Replace(sql, "rptJournalSimple", "rptJournalSimple " & filters("where"))
            End If
            ' Report2 stores a String and every other tab stores a Dictionary, so whoever reads
            ' Session(selectedValue) must handle both types.
            Session(selectedValue) = sql
        Else
            Session(selectedValue) = filters
        End If
    End Sub

    ''' <summary>
    ''' Uses item Text rather than Value and doubles single quotes; checked "ATAP" and "O'X" give
    ''' "('ATAP', 'O''X')", and no checked items give "('')".
    ''' </summary>
    Private Function checkedItemsToSQLList(ByVal listBox As RadListBox) As String
        ' Recupera una lista di indici degli elementi checked e prepara una stringa adatta al comando IN
        ' di SQL: ('ATAP','AURRG')
        Dim checked() As Integer = listBox.GetCheckedIndices
        Dim strList As New Generic.List(Of String)
        For Each i In checked
            Dim text As String
            text = listBox.Items(i).text
            text = text.Replace("'", "''")
            strList.Add(text)
        Next
        Return "('" & String.Join("', '", strList.ToArray) & "')"
    End Function

    Private Sub TodayButton1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TodayButton1.Click
        ' The date is formatted as text and parsed back with the current culture, giving a range
        ' from midnight to 23:59:59 today.
        FromDate1.SelectedDate = CDate(Format(Now, "Short Date") & " 00:00")
        ToDate1.SelectedDate = CDate(Format(Now, "Short Date") & " 23:59:59")
    End Sub

    Private Sub LastWeekButton1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LastWeekButton1.Click
        ' The range starts at midnight seven days ago and ends at the end of today.
        FromDate1.SelectedDate = CDate(Format(DateAdd(DateInterval.Day, -7, Now), "Short Date") & " 00:00")
        ToDate1.SelectedDate = CDate(Format(Now, "Short Date") & " 23:59:59")
    End Sub

    Private Sub LastMonthButton1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LastMonthButton1.Click
        ' DateAdd by month keeps the day where possible and otherwise uses the month's last day,
        ' so March 31 gives a start at the end of February.
        FromDate1.SelectedDate = CDate(Format(DateAdd(DateInterval.Month, -1, Now), "Short Date") & " 00:00")
        ToDate1.SelectedDate = CDate(Format(Now, "Short Date") & " 23:59:59")
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Ripristina l'eventuale report selezionato in caso di Back nel browser
        ' Il 'back', in questa pagina, ha un comportamento strano -> resetta il radtabstrip, di conseguenza nessun report è selezionato, il MultiPage è spento,
        ' i filtri sono spenti. Con questo codice viene ripristinato il report selezionato PRIMA dell'ultimo 'ShowReport'. Non vengono ripristinati i controlli dei filtri
        If Session("report") IsNot Nothing Then
            ' L'ultimo report mostrato è salvato nella chiave "report"
            Me.RadTabStrip1.FindTabByValue(CStr(Session("report"))).Selected = True
            ' Elimina la variabile di sessione
            Session("report") = Nothing
        End If

        ' A GET request with ?action=showReport stores the filters without a button postback; it
        ' runs after the tab restore above, so it uses the restored tab.
        If "showReport".Equals(Request("action")) Then
            ShowReport_Command(Nothing, Nothing)
        End If

        If Not Page.IsPostBack Then
            ' The default range of today is set only on first load, so the dates a user picks
            ' survive postbacks.
            TodayButton1_Click(Nothing, Nothing)
            ' Both branches use the key "IsPostBack", so only one isPostBack declaration reaches
            ' client script.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "IsPostBack", "var isPostBack = false;", True)
            translatePage()
        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "IsPostBack", "var isPostBack = true;", True)
        End If

        ' Mostra/nasconde i filtri in base al Report selezionato
        setVisibleFilters()

        ' Imposta il formato delle date sui calendari e sugli input di testo dei calendari
        ' The date format comes from the session on every load, so it follows the user's setting,
        ' not the server culture.
        FromDate1.DateInput.DateFormat = CStr(Session("date_format"))
        ' The session value sets both the parse format and the display format of both pickers on
        ' every load.
        ToDate1.DateInput.DateFormat = CStr(Session("date_format"))
        FromDate1.DateInput.DisplayDateFormat = CStr(Session("date_format"))
        ToDate1.DateInput.DisplayDateFormat = CStr(Session("date_format"))

        Dim query As String = "select top 1 [EventCaption] from rptJournalSimple"
        orm.ORM.getDataTable(query)
    End Sub

    ' Traduce la pagina
    Private Sub translatePage()
        ' Tabs are matched by Value, so replacing their Text here does not change report
        ' selection.
        Dim tr As Translation = CType(Me.Session("Translation"), Translation)
        For Each tab As RadTab In RadTabStrip1.Tabs
            Select Case tab.Value
                Case "Report1"
                    tab.Text = tr.tr("rptChoice_JournalSimple", tab.Text, "All")
                Case "Report2"
                    tab.Text = tr.tf("Top10Events", tab.Text)
            End Select
        Next

        DateFilterLabel.Text = tr.tr("FieldType2", DateFilterLabel.Text, "All")
        FromCheckBox.Text = tr.tr("Label37", FromCheckBox.Text, "frmCardholder")
        ToCheckBox.Text = tr.tr("Label38", ToCheckBox.Text, "frmCardholder")
        TodayButton1.Text = tr.tf("today", TodayButton1.Text)
        LastWeekButton1.Text = tr.tf("lastWeek", LastWeekButton1.Text)
        LastMonthButton1.Text = tr.tf("lastMonth", LastMonthButton1.Text)
        SourceFilterLabel.Text = tr.tr("From", SourceFilterLabel.Text, "rptJournal")
        ShowReportButton.Text = tr.tr("OptPreview", ShowReportButton.Text, "frmReports")
        ClearFieldsButton.Text = tr.tf("clearFields", ClearFieldsButton.Text)
        ShowLastLabel.Text = tr.tf("showLast", ShowLastLabel.Text)
        RecordsLabel.Text = tr.tf("records", RecordsLabel.Text)
        EventFilterLabel.Text = tr.tr("Transaction", EventFilterLabel.Text, "rptJournal")
        OrderbyFilterLabel.Text = tr.tr("Frame3", OrderbyFilterLabel.Text, "frmQuery")
    End Sub

    Private Sub setVisibleFilters()
        Dim selectedValue As String = RadTabStrip1.SelectedTab.Value
        ' The link passes the same tab value that storeReportFilter uses as the session key.
        ShowReportButton.NavigateUrl = "ReportPreview.aspx?report=" + selectedValue
        ' A tab value other than the two handled leaves the panels as they are.
        Select Case selectedValue
            Case "Report1"
                DateFilterPanel.Visible = True
                EventFilterPanel.Visible = True
                SourceFilterPanel.Visible = True
                OrderbyFilterPanel.Visible = True
                showLastContainer.Visible = True

            Case "Report2"
                DateFilterPanel.Visible = True
                EventFilterPanel.Visible = False
                SourceFilterPanel.Visible = False
                OrderbyFilterPanel.Visible = False
                showLastContainer.Visible = False
        End Select
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        If Not Page.IsPostBack Then
            Dim tr As Translation = CType(Me.Session("Translation"), Translation)
            For Each item As RadListBoxItem In RadListBox1.Items
                ' The attribute must be set before the Text is translated below, because
                ' storeReportFilter uses it as the SQL column name.
                item.Attributes("column") = item.Text
                Select Case item.Text
                    Case "EventDate"
                        item.Text = tr.tr("Date", "rptJournal")
                    Case "EventCaption"
                        item.Text = tr.tr("Transaction", "rptJournal")
                    Case "[From]"
                        item.Text = tr.tr("From", "rptJournal")
                    Case "Data"
                        item.Text = tr.tr("Data", "rptJournal")
                End Select
            Next
            ' Only item 0 is relabelled; the other items keep their text, which
            ' checkedItemsToSQLList puts into the IN list.
            SourceListBox.Items(0).Text = tr.tr("ChkAll", SourceListBox.Items(0).Text, "frmReports")
            EventTypeListBox.Items(0).Text = tr.tr("ChkAll", EventTypeListBox.Items(0).Text, "frmReports")
        End If
    End Sub

    Private Sub ClearFieldsButton_Command(ByVal sender As Object, ByVal e As CommandEventArgs) Handles ClearFieldsButton.Command
        ' After the redirect, Page_Load reads this key to reselect the tab and then clears it. The
        ' new request is not a postback, so the filters return to their defaults and first-load
        ' setup runs again.
        Session("report") = RadTabStrip1.SelectedTab.Value
        Response.Redirect("Reports.aspx")
    End Sub
End Class
