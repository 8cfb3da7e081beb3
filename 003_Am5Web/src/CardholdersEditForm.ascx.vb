' A Telerik grid edit form for cardholders that runs in insert or update mode, depending on
' whether the bound DataItem is a GridInsertionObject. DataBinding records the mode in the hidden
' isNewLbl, sets the access-group data source's isID parameter and gives the OK button its grid
' command. PreRender then applies the user's rights, fills defaults or selects combo entries, and
' translates the captions last. OK copies the fields into a new Cardholder that replaces DataItem,
' and two buttons add or remove entries in the access-group list box. The code reads the
' "Translation", "user" and "portraits_website" objects from Session.
Imports Telerik.Web.UI
Imports Am5Web.orm
Imports System.Web.UI.WebControls

Public Class CardholdersEditForm
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Holds a GridInsertionObject in insert mode and a row indexed by column name in edit mode;
    ''' after OK it holds a Cardholder.
    ''' </summary>
    Private _dataItem As Object = Nothing

    Public Property DataItem() As Object
        Get
            Return _dataItem
        End Get
        Set(ByVal Value As Object)
            _dataItem = Value
        End Set
    End Property

    ''' <summary>
    ''' The hidden isNewLbl keeps the mode across the postback so that OKButton_Click can set
    ''' card.isNew, and CommandName tells the grid whether OK means insert or update.
    ''' </summary>
    Private Sub MyEditForm_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DataBinding

        ' Readings the binded data item
        If (TypeOf DataItem Is Telerik.Web.UI.GridInsertionObject) Then
            'The details form is in insert mode
            isNewLbl.Value = "True"
            ' Insert mode has no row yet, so the access-group source is bound with isID 0.
            agDataSource.SelectParameters("isID").DefaultValue = 0
            OKButton.CommandName = "PerformInsert"
        Else
            isNewLbl.Value = "False"

            ' A photo URL is built only when myPhoto is neither an empty string nor DBNull and the
            ' site path is set; for example, site "portraits" and photo "p1.jpg" give
            ' "portraits/p1.jpg".
            Dim photoPath = DataItem("myPhoto")
            If (Not "".Equals(photoPath)) Then
                If (photoPath IsNot System.DBNull.Value) Then
                    If (Session("portraits_website") <> "") Then
                        Dim myImshow As String
                        myImshow = Session("portraits_website") + "/" + photoPath
                        Image1.ImageUrl = myImshow
                    End If
                End If
            End If

            agDataSource.SelectParameters("isID").DefaultValue = DataItem("isID")
            OKButton.CommandName = "Update"
        End If
    End Sub

    ''' <summary>
    ''' Turns DBNull into Nothing and returns any other value unchanged, so combo lookups never
    ''' receive DBNull; o is passed ByRef but is never modified.
    ''' </summary>
    Function n2n(ByRef o)
        If Not System.DBNull.Value.Equals(o) Then
            Return o
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Each caption is passed to tr.tr with a key, its current text and a section name. Items(0)
    ''' assumes both combos already contain at least one item.
    ''' </summary>
    Private Sub lateTranslatePage()
        Dim tr As Translation
        tr = Session("Translation")

        ' --- Labels translation ---
        GeneralLbl.Text = tr.tr("SSTab1Tab0", GeneralLbl.Text, "frmCardholder", "", "Field")
        Label2.Text = tr.tr("CardholderAccess", Label2.Text, "All", "", "Field")
        Label3.Text = tr.tr("Label1", Label3.Text, "frmCardholder", "", "Field")
        Label4.Text = tr.tr("Label2", Label4.Text, "frmCardholder", "", "Field")
        Label6.Text = tr.tr("Label5", Label6.Text, "frmCardholder", "", "Field")
        Label7.Text = tr.tr("Label42", Label7.Text, "frmCardholder", "", "Field")
        Label5.Text = tr.tr("frmBadge", Label5.Text, "frmBadge", "", "Field")
        getFromCardButton.Text = tr.tr("Command2_2", getFromCardButton.Text, "frmBadge", "", "Field")
        Label8.Text = tr.tr("Label6", Label8.Text, "frmCardholder", "", "Field")
        FromDateLabel.Text = tr.tr("Label37", FromDateLabel.Text, "frmCardholder", "", "Field")
        ToDatelabel.Text = tr.tr("Label38", ToDatelabel.Text, "frmCardholder", "", "Field")
        ValidCheckBox.Text = tr.tr("cValid", ValidCheckBox.Text, "frmCardholder", "", "Field")
        Label9.Text = tr.tr("Label4", Label9.Text, "frmMultipleAG", "", "Field")
        Label10.Text = tr.tr("Label5", Label10.Text, "frmMultipleAG", "", "Field")

        ' --- Buttons translation ---
        OKButton.Text = tr.tr("cmdOK", OKButton.Text, "frmAbout", "", "Field")
        RadButton3.Text = tr.tr("cmdOK", RadButton3.Text, "frmAbout", "", "Field")
        CancelButton.Text = tr.tr("CmdCancel", CancelButton.Text, "frmAddExceptionAG", "", "Field")
        RadButton2.Text = tr.tr("CmdCancel", RadButton2.Text, "frmAddExceptionAG", "", "Field")

        ' --- Textbox ---
        txtLastName.EmptyMessage = tr.tr("VerifName", txtLastName.EmptyMessage, "All", "", "Field")
        txtNum.EmptyMessage = tr.tr("VerifName", txtNum.EmptyMessage, "All", "", "Field")

        ' --- Combobox ---
        DepartmentCombo.Items(0).Text = tr.tr("None", DepartmentCombo.Items(0).Text, "All", "", "Field")
        BadgeComboBox.Items(0).Text = tr.tr("None", BadgeComboBox.Items(0).Text, "All", "", "Field")

    End Sub

    ''' <summary>
    ''' Only header items are translated, and each column is reached by its unique name.
    ''' </summary>
    Private Sub CardsReadGrid_ItemCreated(ByVal sender As Object, ByVal e As GridItemEventArgs) Handles CardsReadGrid.ItemCreated
        ' Item is any GridItem, not necessarily a data item (it could be a header or pagerGridItem.
        If (TypeOf e.Item Is GridHeaderItem) Then
            Dim item As GridHeaderItem = DirectCast(e.Item, GridHeaderItem)
            Dim tr As Translation
            tr = Session("Translation")
            item("Date").Text = tr.tr("Enrolment2", item("Date").Text, "All", "", "Field")
            item("From_Name").Text = tr.tr("Enrolment1", item("From_Name").Text, "All", "", "Field")
            item("Desc3").Text = tr.tr("Enrolment0", item("Desc3").Text, "All", "", "Field")
            ' <columnName>.Text - is the text in the column header.
            ' To access columns by name use item("columnName")
        End If
    End Sub


    ''' <summary>
    ''' Authorization runs first, the mode-specific values next, and the translation last, so the
    ''' translated captions are set after the mode setup.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        applyAuth()
        ' Read the binded data:
        If (TypeOf DataItem Is Telerik.Web.UI.GridInsertionObject) Then
            ' Insert mode
            Dim card As New Am5Web.orm.Cardholder

            ' A fresh Cardholder supplies the defaults for valid and type when inserting.
            ValidCheckBox.Checked = card.valid
            TypeComboBox.SelectedValue = card.type

            ' Only insert mode makes the card number writable here.
            txtNum.ReadOnly = False

        ElseIf (DataItem IsNot Nothing) Then
            ' Edit mode
            TypeComboBox.SelectedIndex = TypeComboBox.FindItemIndexByText(n2n(DataItem("Caption")))
            DepartmentCombo.SelectedIndex = DepartmentCombo.FindItemIndexByText(n2n(DataItem("DPT_Name")))
        End If

        lateTranslatePage()
    End Sub

    Private Sub applyAuth()
        Dim user As orm.User = Session("user")
        ' The user's rights are fetched for screen 11, which is the id this form uses.
        Dim auth As Integer = user.getAuthForScreen(11)

        ' Only Visualisation (2) hides the OK button. Any other value leaves saving available.
        If (auth = Authorizations.Visualisation) Then
            OKButton.Visible = False
        End If
    End Sub

    Protected Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
    End Sub

    Protected Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim card As orm.Cardholder = New Am5Web.orm.Cardholder
        ' Parses the "True" or "False" that DataBinding stored.
        card.isNew = Boolean.Parse(isNewLbl.Value)
        card.Last_Name = txtLastName.Text
        card.First_Name = txtFirstName.Text
        card.badge = BadgeComboBox.Text
        card.Num = txtNum.Text
        card.type = CType(TypeComboBox.SelectedValue, Integer)
        card.departmentName = DepartmentCombo.SelectedValue


        ' Each group is followed by a semicolon, so groups A and B give "A;B;", and an empty list
        ' gives "".
        Dim accessgroups As String = ""
        For Each accesgroup As RadListBoxItem In lstAccessGroups.Items
            accessgroups = accessgroups + accesgroup.Text + ";"
        Next

        card.accessGroup = accessgroups
        card.fromDate = FromDatePicker.SelectedDate
        card.toDate = ToDatePicker.SelectedDate
        card.valid = ValidCheckBox.Checked

        ' The filled Cardholder replaces the bound item, so code that reads DataItem after this
        ' click sees the form values.
        Me.DataItem = card

    End Sub

    Protected Sub RadButton1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadButton1.Click
        Dim accessgroup As String
        accessgroup = agCombo.SelectedValue


        ' A group already in the list is ignored. A new group is added as the only selected item.
        If lstAccessGroups.FindItemByText(accessgroup) Is Nothing Then
            If lstAccessGroups.SelectedItem IsNot Nothing Then
                'First we have to "deselect" the previous selected item.
                'Otherwise more than one items could be selected.
                lstAccessGroups.SelectedItem.Selected = False
            End If

            Dim accessgroupItem As New RadListBoxItem(accessgroup)
            accessgroupItem.Selected = True
            lstAccessGroups.Items.Add(accessgroupItem)
        End If
    End Sub

    Private Sub deleteFromAGButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles deleteFromAGButton.Click

        Dim itemToDelete As RadListBoxItem = lstAccessGroups.SelectedItem
        If itemToDelete IsNot Nothing Then
            ' The index is taken before deleting so that a neighbour can be selected afterwards.
            ' With 3 items, deleting index 2 leaves count 2, so the index is clamped to 1.
            ' Deleting index 0 selects what was the second item.
            Dim index As Integer = itemToDelete.Index
            lstAccessGroups.Delete(itemToDelete)

            ' Get the count of items
            Dim count As Integer = lstAccessGroups.Items.Count
            ' If there are no more items - do nothing
            If count > 0 Then
                ' If we are deleting the last item in the collection select the previous one
                If (index >= count) Then
                    index = (count - 1)
                End If

                'Select the next item being aware for stale indexes
                lstAccessGroups.SelectedIndex = (index)
            End If

        End If

    End Sub


End Class
