' Shows recent log records in a Telerik grid fed by an object data source, with a combo box for
' how many records to show, a refresh timer and a translated interface. The chosen count lives in
' the session key "log_count": the Load handler validates or restores it, and the data source's
' Selecting handler passes it as the "count" argument. Selection errors are logged and shown
' inside the grid, each row is coloured from its data item, and PreRender adds a note giving the
' refresh interval.
Imports Telerik.Web.UI
Imports Project_Infrastructure

Partial Public Class Home
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Sets each data row's text colour from the Color property of its bound record; header, footer
    ''' and other items are skipped.
    ''' </summary>
    Protected Sub RadGrid1_ItemDataBound(sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles RadGrid1.ItemDataBound
        If TypeOf e.Item Is GridDataItem Then
            ' based on vb code from 
            ' http://www.telerik.com/help/aspnet-ajax/grid-changing-color-text-of-rows-dynamically.html
            e.Item.ForeColor = e.Item.DataItem.Color
        End If
    End Sub

    Private Sub ObjectDataSource1_Selected(sender As Object, e As System.Web.UI.WebControls.ObjectDataSourceStatusEventArgs) Handles ObjectDataSource1.Selected
        If e.Exception Is Nothing Then

        Else
            ' Handle the Exception
            Dim err As String = "An error occurred when getting the log data"
            ' Logs the inner exception, the one from the select method when it arrives wrapped.
            Log.err(e.Exception.InnerException, err)
            RadGrid1.Controls.Add(New LiteralControl("<div style='padding: 5px; color: red'>" & err & "</div>"))

            ' Marks the error as handled so the page still renders, with the red message inside
            ' the grid.
            e.ExceptionHandled = True
        End If
    End Sub

    Private Sub ObjectDataSource1_Selecting(sender As Object, e As System.Web.UI.WebControls.ObjectDataSourceSelectingEventArgs) Handles ObjectDataSource1.Selecting
        ' Load runs before the grid binds, so this reads the count manageLogCount has just stored.
        e.InputParameters("count") = Session("log_count")
    End Sub

    Private Sub RadGrid1_PreRender(sender As Object, e As System.EventArgs) Handles RadGrid1.PreRender
        Dim tr As Translation = Session("Translation")
        ' Interval is in milliseconds and "/" gives a Double, so 30000 shows as 30 and 1500 as
        ' 1.5.
        Dim refreshIntervalText As String = tr.tf("refreshInterval", "Refresh interval : {0} seconds", Timer1.Interval / 1000)
        RadGrid1.Controls.Add(New LiteralControl("<div style='padding: 5px; float: right; color: blue'>" & refreshIntervalText & "</div>"))
    End Sub

    Private Sub manageLogCount()
        Dim combo As RadComboBox = RadComboBox1
        If Page.IsPostBack Then
            Dim val As Integer
            ' Only positive whole numbers are kept: "50" is stored, while "0", "-3" or "abc"
            ' restore the previous session value and show the warning.
            If Integer.TryParse(combo.Text, val) AndAlso val > 0 Then
                Session("log_count") = val
                warningLabel.Visible = False
            Else
                ' load previously saved value 
                loadLogCountFromSession(combo)
                warningLabel.Visible = True
            End If
        Else
            ' first load
            loadLogCountFromSession(combo)
        End If
    End Sub

    Private Sub loadLogCountFromSession(ByVal combo As RadComboBox)
        ' Selects the list item whose text equals the stored count; otherwise the count is written
        ' into the combo as free text.
        Dim item As RadComboBoxItem = combo.FindItemByText(Session("log_count"))
        If item IsNot Nothing Then
            item.Selected = True
        Else
            combo.Text = Session("log_count")
        End If
    End Sub

    Private Sub Home_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        manageLogCount()
        If Not (Page.IsPostBack) Then
            ' Labels are translated only on the first request; on postbacks the texts already
            ' translated are kept.
            translatePage()
        End If
    End Sub

    Private Sub translatePage()
        Dim tr As Translation
        tr = Session("Translation")
        ShowLastLabel.Text = tr.tr("ShowLastLabel", ShowLastLabel.Text, "Web", "", "Field")
        RecordsLabel.Text = tr.tr("records", RecordsLabel.Text, "Web", "", "Field")
        warningLabel.Text = tr.tr("warningLabel", warningLabel.Text, "Web", "", "Field")
    End Sub

    Private Sub autoRefresh_CheckedChanged(sender As Object, e As System.EventArgs) Handles autoRefresh.CheckedChanged
        ' Turning auto refresh off disables the timer, which stops the periodic refresh.
        Timer1.Enabled = autoRefresh.Checked
    End Sub
End Class
