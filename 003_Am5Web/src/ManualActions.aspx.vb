Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Imports Am5Web.orm
Imports acAPI.API

''' <summary>
''' Lets the signed-in user trigger manual operations: running a process, sending an action, setting
''' a relay's state for a duration, and disarming an input group. Each button handler reads its
''' combo box selection, passes it to a QueueMsg call, logs any exception and reports the boolean
''' result through the shared status label. On every load the page first hides the tabs the session
''' user has no rights for, then translates captions using the Translation object held in session.
''' Both the session "user" and "Translation" entries must be set, or the load and status code fail
''' with a null reference.
''' </summary>
Public Class ManualActions1
    Inherits System.Web.UI.Page


    Protected Sub RadButton1_Click(sender As Object, e As System.EventArgs) Handles RadButton1.Click
        ' SelectedValue is passed on as a string, so an empty selection goes to executeProcess
        ' unchanged.
        Dim processId As String = RadComboBox1.SelectedValue
        ' Starting at False means an exception from the call is logged and shown as an error
        ' message instead of propagating out of the page.
        Dim success As Boolean = False

        Try
            success = QueueMsg.executeProcess(processId)
        Catch ex As Exception
            Log.err(ex, "Could not execute requested Process ID: " + processId)
        End Try

        setStatus(success)
    End Sub

    Protected Sub RadButton2_Click(sender As Object, e As System.EventArgs) Handles RadButton2.Click
        Dim actionId As String = RadComboBox2.SelectedValue
        Dim success As Boolean = False

        Try
            success = QueueMsg.executeAction(actionId)
        Catch ex As Exception
            Log.err(ex, "Could not execute requested Action ID: " + actionId)
        End Try

        setStatus(success)
    End Sub

    Protected Sub RadButton3_Click(sender As Object, e As System.EventArgs) Handles RadButton3.Click
        Dim relayId As String = RadComboBox3.SelectedValue
        Dim state As String = RelayStateComboBox.SelectedValue
        ' The duration is passed exactly as typed, with no parsing here; any conversion is left to
        ' setRelayState.
        Dim duration As String = DelayTextBox.Text
        Dim success As Boolean = False

        Try
            success = QueueMsg.setRelayState(relayId, state, duration)
        Catch ex As Exception
            Log.err(ex, "Could not set Relay ID " & relayId & " to State " & state & " during " & duration & " seconds")
        End Try

        setStatus(success)
    End Sub

    Protected Sub RadButton4_Click(sender As Object, e As System.EventArgs) Handles RadButton4.Click
        Dim inputGroupId As String = RadComboBox4.SelectedValue
        Dim success As Boolean = False

        Try
            ' The disarm length is fixed at 30 minutes, and the log message repeats that figure,
            ' so changing one means changing the other.
            success = QueueMsg.setInputGroupState(inputGroupId, InputGroupStates.Disarm_DuringMinutes, 30)
        Catch ex As Exception
            Log.err(ex, "Could not set InputGroup ID " & inputGroupId & " to State " & InputGroupStates.Disarm_DuringMinutes.ToString() & " during 30 minutes")
        End Try

        setStatus(success)
    End Sub

    ''' <summary>
    ''' Picks the translated success or error text, then sets display to block so the status
    ''' fieldset shows after any button press.
    ''' </summary>
    Private Sub setStatus(ByRef success As Boolean)
        Dim trl As Translation = Session("Translation")

        If success Then
            StatusLabel.Text = trl.tr("Request sent", "ManualActions_Web")
        Else
            StatusLabel.Text = trl.tr("Error: Could not send request", "ManualActions_Web")
        End If

        statusFielset.Style("display") = "block"
    End Sub

    ''' <summary>
    ''' Authorization runs before translation, but translatePage finds tabs by value whatever their
    ''' visibility, so hidden tabs are still translated.
    ''' </summary>
    Private Sub ManualActions1_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        applyAuth()
        translatePage()
    End Sub

    Private Sub applyAuth()

        Dim user As orm.User = Session("user")

        ' Relays
        Dim authRelayScr As Integer = user.getAuthForScreen(70)
        ' A zero right hides both the tab and its page view, so the content can't be shown by
        ' selecting the page directly.
        If authRelayScr = 0 Then
            Dim tab As RadTab = Me.RadTabStrip1.FindTabByValue("relaysTab")
            tab.Visible = False

            Me.RelaysControlPageView.Visible = False
        End If

        ' Send Action or Execute Process
        Dim authReadScr As Integer = user.getAuthForScreen(88)
        ' One screen right governs both the action tab and the process tab.
        If authReadScr = 0 Then
            Dim actionTab As RadTab = Me.RadTabStrip1.FindTabByValue("actionTab")
            actionTab.Visible = False

            Me.ExecuteActionPageView.Visible = False

            Dim processTab As RadTab = Me.RadTabStrip1.FindTabByValue("processTab")
            processTab.Visible = False

            Me.ExecuteProcessPageView.Visible = False
        End If

        ' Only the first load picks a tab; a postback keeps the user's.
        If Not IsPostBack Then selectFirstVisibleTab()
    End Sub

    ''' <summary>
    ''' Both strip and multipage get the same index, so the page views must be ordered like the
    ''' tabs. If tabs 0 and 1 are hidden, index 2 is selected in both; if none are visible, nothing
    ''' changes.
    ''' </summary>
    Private Sub selectFirstVisibleTab()
        For Each tab As RadTab In Me.RadTabStrip1.Tabs
            If tab.Visible Then
                Me.RadTabStrip1.SelectedIndex = tab.Index
                Me.RadMultiPage1.SelectedIndex = tab.Index

                Exit For
            End If
        Next
    End Sub

    Private Sub translatePage()
        Dim trl As Translation = Session("Translation")

        ' Titles
        Dim actionTab As RadTab = Me.RadTabStrip1.FindTabByValue("actionTab")
        ' The current caption is passed as the fallback text, followed by the key's context
        ' arguments.
        actionTab.Text = trl.tr("ID_ExecuteAction", actionTab.Text, "frmLOG", "", "Field")

        Dim processTab As RadTab = Me.RadTabStrip1.FindTabByValue("processTab")
        processTab.Text = trl.tr("frmListChoice", processTab.Text, "frmListChoice", "", "Field")

        Dim relaysTab As RadTab = Me.RadTabStrip1.FindTabByValue("relaysTab")
        relaysTab.Text = trl.tr("IOOutputStatus", relaysTab.Text, "", "", "Field")

        Dim inputGroupTab As RadTab = Me.RadTabStrip1.FindTabByValue("inputGroupTab")
        inputGroupTab.Text = trl.tr("IGActions", inputGroupTab.Text, "", "", "Field")

        ' Buttons
        Me.RadButton1.Text = trl.tr("ID_Execute", Me.RadButton1.Text, "frmListChoice", "", "Field")
        Me.RadButton2.Text = trl.tr("ID_Execute", Me.RadButton2.Text, "frmListChoice", "", "Field")
        Me.RadButton3.Text = trl.tr("ID_Execute", Me.RadButton3.Text, "frmListChoice", "", "Field")
        Me.RadButton4.Text = trl.tr("ID_Execute", Me.RadButton4.Text, "frmListChoice", "", "Field")

        ' Combo boxes
        Me.Label1.Text = trl.tr("Label3", Me.Label1.Text, "frmProcess", "", "Field")
        Me.Label2.Text = trl.tr("Label3", Me.Label2.Text, "frmAction", "", "Field")

        ' This two-argument form uses the label's own text as the lookup key.
        Me.Label3.Text = trl.tr(Me.Label3.Text, "ManualActions_Web")
        Me.Label4.Text = trl.tr(Me.Label4.Text, "ManualActions_Web")
        Me.Label5.Text = trl.tr(Me.Label5.Text, "ManualActions_Web")
        Me.Label6.Text = trl.tr("Seconds", Me.Label6.Text, "All", "", "Field")


        Dim opt As RadComboBoxItem

        ' Items are addressed by position 0 to 3, each keyed by id "1" to "4", so the relay state
        ' list must keep at least four items in this order or indexing throws.
        opt = RelayStateComboBox.Items(0)
        opt.Text = trl.tr("1", opt.Text, "", "ActionChoice", "id")

        opt = RelayStateComboBox.Items(1)
        opt.Text = trl.tr("2", opt.Text, "", "ActionChoice", "id")

        opt = RelayStateComboBox.Items(2)
        opt.Text = trl.tr("3", opt.Text, "", "ActionChoice", "id")

        opt = RelayStateComboBox.Items(3)
        opt.Text = trl.tr("4", opt.Text, "", "ActionChoice", "id")

    End Sub
End Class
