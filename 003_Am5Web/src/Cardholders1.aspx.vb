Imports Telerik.Web.UI

Public Class Cardholders1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Looks up the filter combo box in the grid's command item on first use and caches it in
    ''' _combo; it returns Nothing while the grid has no command item, and a later call searches
    ''' again.
    ''' </summary>
    Private ReadOnly property combo() as RadComboBox
        get
            if _combo Is Nothing Then
                Dim it As GridItem() = RadGrid1.MasterTableView.GetItems(GridItemType.CommandItem)
                If it.Length<>0 Then
                    _combo= CType(it(0).FindControl("filterCombo"), RadComboBox)

                End If
            End if
            Return _combo
        End get
    End property
    Private _combo As RadComboBox

    Public filterTimeout As Integer
    ''' <summary>
    ''' Reads the filter timeout that the master page stored in the session; the grid texts are
    ''' translated only on the first request, not on postbacks.
    ''' </summary>
    Private Sub Cardholders1_Load(sender As Object, e As EventArgs) Handles Me.Load
        'This variable comes from the masterpage (now in the session)
        filterTimeout = Session.Item("filterTimeout")
        If Not Page.IsPostBack Then
            translatePage()
        End If
    End Sub

    ''' <summary>
    ''' Set by the doFilter command and read in PreRender, so focus returns to the filter box only
    ''' after a filter was applied in this request.
    ''' </summary>
    private focusFilter = False
    ''' <summary>
    ''' The order matters: applyAuth sets the edit caption before lateTranslatePage translates it,
    ''' and nextRefresh may register the next timed rebind.
    ''' </summary>
    Protected Sub page_PreRender(s As Object, e As EventArgs) handles Me.PreRender
        applyAuth()
        Dim it As GridItem = RadGrid1.MasterTableView.GetItems(GridItemType.CommandItem)(0)
        if Page.IsPostBack
            ' On a postback, the filter text is restored from the session value that the doFilter
            ' command saved, so the box keeps showing the active filter.
            Dim txt As RadTextBox = it.FindControl("filterTxt")
            txt.Text = Session.Item("filterString")
            If focusFilter Then txt.Focus()

        End If
        nextRefresh
        lateTranslatePage()
    End Sub

    Private Sub applyAuth()
        ' In read-only mode, the delete column and the New and Delete buttons are hidden. Update
        ' and insert are also refused on the server by isReadOnly.
        If isReadOnly() Then
            RadGrid1.MasterTableView.EditFormSettings.CaptionFormatString = "Warning: Read-only mode"
            RadGrid1.MasterTableView.GetColumn("DeleteColumn").Visible = False

            Dim it As GridItem = RadGrid1.MasterTableView.GetItems(GridItemType.CommandItem)(0)

            Dim btn As RadButton
            btn = it.FindControl("btnNew")
            btn.Visible = False
            btn = it.FindControl("btnDelete")
            btn.Visible = False
        End If
    End Sub

    ' Level 2 of screen 11 is read-only: no cardholder is saved or deleted.
    Private Function isReadOnly() As Boolean
        ' The user object is taken from the session. Read-only mode applies when the user's right
        ' for screen 11 is exactly Visualisation.
        Dim u As Am5Web.orm.User = Session.Item("user")
        Return u.getAuthForScreen(11) = Authorizations.Visualisation
    End Function

    ''' <summary>
    ''' Runs at PreRender on every request, so the toolbar captions and the empty-filter hint are
    ''' translated again after any change made earlier in the request.
    ''' </summary>
    Private Sub lateTranslatePage()
        Dim t As Translation = Session.Item("Translation")
        Dim radItem As GridItem = RadGrid1.MasterTableView.GetItems(GridItemType.CommandItem)(0)

        Dim btn As RadButton

        btn = radItem.FindControl("btnNew")
        btn.Text = t.tr("ID_New", btn.Text,"frmComputer","","Field")
        btn = radItem.FindControl("btnEdit")
        btn.Text = t.tr("docEdit", btn.Text,"frmCardholder","","Field")
        btn = radItem.FindControl("btnDelete")
        btn.Text = t.tr("ID_Delete", btn.Text,"frmComputer","","Field")
        btn = radItem.FindControl("btnRefresh")
        btn.Text = t.tr("ID_Refresh", btn.Text,"frmComputer","","Field")

        Dim txt As RadTextBox = radItem.FindControl("filterTxt")
        txt.EmptyMessage = t.tr("SearchCardholder", txt.EmptyMessage,"All","","Field")

        RadGrid1.MasterTableView.EditFormSettings.CaptionFormatString = t.tr(RadGrid1.MasterTableView.EditFormSettings.CaptionFormatString , "Web")
    End Sub

    Private Sub RadGrid1_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles RadGrid1.ItemCreated
        ' Header cells are recreated each time the grid builds its header, so the column titles
        ' are translated here rather than once per page.
        If TypeOf (e.Item) Is GridHeaderItem Then
            With CType(e.Item, GridHeaderItem)
                Dim t As Translation = Session.Item("Translation")
                .Item("Last_Name").Text = t.tr("Label1", .Item("Last_Name").Text,"frmCardholder","","Field")
                .Item("First_Name").Text = t.tr("Label2",.Item("First_Name").Text,"frmCardholder","","Field")
                .Item("Num").Text = t.tr("Label5",.Item("Num").Text,"frmCardholder","","Field")
            End With
        End If
    End Sub

    Private Sub translatePage()
        Dim t As Translation = Session.Item("Translation")

        Dim tableView As GridTableView = RadGrid1.MasterTableView
        tableView.NoMasterRecordsText = t.tr(tableView.NoMasterRecordsText, "RadGrid_Web")


        Dim pagerStyle As GridPagerStyle = RadGrid1.PagerStyle
        pagerStyle.PagerTextFormat = t.tr("pagerText", pagerStyle.PagerTextFormat,"RadGrid_Web","","Field")
        pagerStyle.PageSizeLabelText = t.tr("pageSize",pagerStyle.PageSizeLabelText,"RadGrid_Web","","Field")
    End Sub

    Protected Sub RadGrid1_UpdateCommand(ByVal source As Object, ByVal e As GridCommandEventArgs) Handles RadGrid1.UpdateCommand
        Dim form = CType(e.Item.FindControl("EditFormControl"), CardholdersEditForm)
        Dim card As orm.Cardholder = form.DataItem
        ' AndAlso short-circuits, so save is never called in read-only mode; a refused or failed
        ' save both lead to the error message.
        Dim resSave As Boolean = Not isReadOnly() AndAlso card.save
        If resSave Then
            setMessage("Item sent to update")
            autoRefresh()
        Else
            setMessage("Error: item could not be updated")
        End If
    End Sub

    ''' <summary>
    ''' Starts a refresh schedule of 3, 4 and 8 seconds. nextRefresh reads it one entry per render,
    ''' so the grid picks up the change once it has been processed.
    ''' </summary>
    Private Sub autoRefresh()
        Session.Item("autoRefreshList") = { 3, 4, 8 }
        Session.Item("autoRefreshPos") = 0
    End Sub
    Private sub nextRefresh()
        ' Example: after autoRefresh, the first render reads position 0 and schedules rebind() in
        ' 3000 ms. The next two renders schedule it in 4000 and then 8000 ms. At the last entry
        ' the list is cleared, so later renders schedule nothing.
        Dim arr() As Integer = Session.Item("autoRefreshList")
        If arr IsNot Nothing Then
            Dim i As Object = Session.Item("autoRefreshPos")
            If (i < Arr.Length) Then
                Dim ms As Integer = arr(i) * 1000
                Session.Item("autoRefreshPos") = i + 1
                If i = Arr.Length - 1 Then Session.Item("autoRefreshList") = Nothing

                ' Uses a fixed script key, so only one AutoRefresh timer is registered per
                ' response.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "AutoRefresh", "setTimeout('rebind()', "& ms.ToString &")", True)
            End If
        End If

    End sub

    Private Sub setMessage(ByRef msg As String)
        Dim t As Translation = Session.Item("Translation")
        ' The message text serves as both the translation key and the default. The translated text
        ' is added below the grid as a red div.
        msg = t.tr(msg, msg,"Web","","Field")
        RadGrid1.Controls.Add(New LiteralControl("<div style='padding: 5px; color:red'>" & msg  & "</div>"))
    End Sub

    Protected Sub RadGrid1_DeleteCommand(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles RadGrid1.DeleteCommand

        ' The row is identified by the grid's first data key name, read from the DataKeyValues of
        ' the row's owner table at the clicked item's index.
        Dim keyname = RadGrid1.MasterTableView.DataKeyNames(0)
        Dim keyValue = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)(keyname)
        Dim card As orm.Cardholder

        card = orm.Cardholder.getByID(keyValue)
        If Not isReadOnly() AndAlso card.delete() Then
            setMessage("Item sent to be deleted")
            autoRefresh()
        Else
            setMessage("Error: item could not be deleted")
        End If

    End Sub

    Protected Sub RadGrid1_InsertCommand(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles RadGrid1.InsertCommand
        Dim form = CType(e.Item.FindControl("EditFormControl"), CardholdersEditForm)
        Dim card As orm.Cardholder = form.DataItem
        Dim resSave As Boolean = Not isReadOnly() AndAlso card.save

        If resSave Then
            setMessage("Item sent to be inserted")
            autoRefresh()
        Else
            setMessage("Error: item could not be inserted")
        End If
    End Sub

    Protected Sub RadGrid1_ItemCommand(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles RadGrid1.ItemCommand
        If e.CommandName = "doFilter" Then
            ' Going back to page 0 keeps a short filtered result from being asked for at a page
            ' index beyond its end. The filter string is stored in the session for the data source
            ' and for PreRender.
            RadGrid1.CurrentPageIndex = 0
            Session.Item("filterString") = e.CommandArgument
            focusFilter = True
            RadGrid1.Rebind()
        ElseIf e.CommandName = "InitInsert" Then
            ' Clears any open edit form so that an insert form and an edit form are not shown
            ' together. The Edit branch closes the insert form for the same reason.
            RadGrid1.MasterTableView.ClearEditItems()
        ElseIf e.CommandName = "Edit" Then
            e.Item.OwnerTableView.IsItemInserted = False
        End If
    End Sub

    Protected Sub RadGrid1_NeedDataSource(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        RadGrid1.DataSource = getDataSource()
    End Sub

    Private Function getDataSource() As DataTable
        ' Passes the page size, the current page index and the session filter, so each data
        ' request fetches rows for the page being shown.
        Return orm.Cardholder.getCardholders(RadGrid1.PageSize, RadGrid1.CurrentPageIndex, Session.Item("filterString"))
    End Function

End Class
