' Master page that fits the shared tab strip to the current session. On every request it hides the
' reports, cardholders and manual-actions tabs when the signed-in user has no rights for their
' screens. On the first request it also hides the user and logout tabs when no one is signed in,
' or captions the user tab with the user's name, then shows the application name and translates
' the tab captions. Before render it selects the tab whose URL matches the requested file and uses
' that tab's text as the page title.
Imports Telerik.Web.UI

Public Class _Default1
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Load(ByVal s As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs before the first-request check, so screen rights are applied on postbacks too.
        applyAuth()
        If Not Page.IsPostBack Then
            Dim authTab As RadTab = RadTabStrip1.FindTabByValue("userTab")
            If Session("user") Is Nothing Then
                authTab.Visible = False
                RadTabStrip1.FindTabByValue("logoutTab").Visible = False
            Else
                Dim tr As Translation = Session("Translation")
                ' The caption is the translated label, a space, and the user's Name, e.g. "User: "
                ' followed by the name.
                authTab.Text = tr.tr("lblLabels_0", "User:", "frmLogin", "", "Field") + " " + Session("user").Name
            End If
            AppLabel.Text = Session("app_name")
            translatePage()
        End If

    End Sub

    Private Sub applyAuth()
        Dim tab As RadTab
        Dim aut_intervention, aut_cardholder As Integer
        Dim user As orm.User = Session("user")
        ' A visitor who is not signed in has no screen rights to apply.
        If user Is Nothing Then Return

        Dim autReports As Integer = user.getAuthForScreen(95)
        If autReports = 0 Then
            tab = RadTabStrip1.FindTabByValue("reportsTab")
            tab.Visible = False
        End If

        aut_cardholder = user.getAuthForScreen(11)
        If aut_cardholder = 0 Then
            tab = RadTabStrip1.FindTabByValue("cardholdersTab")
            tab.Visible = False
        End If

        ' Bitwise Or of two screen rights, so the tab is hidden only when both screens 70 and 88
        ' return 0; for example, 0 Or 2 gives 2 and keeps the tab visible.
        aut_intervention = (user.getAuthForScreen(70) Or user.getAuthForScreen(88))
        If aut_intervention = 0 Then
            tab = RadTabStrip1.FindTabByValue("manualActionsTab")
            tab.Visible = False
        End If

    End Sub

    Private Sub translatePage()
        Dim tr As Translation = Session("Translation")
        Dim tab As RadTab

        ' Tabs are reached by position, so the markup must keep this order of five tabs. Each
        ' tab's current text is passed along with its key.
        tab = RadTabStrip1.Tabs(0)  'home
        tab.Text = tr.tr("Home", tab.Text, "Web", "", "Field")

        tab = RadTabStrip1.Tabs(1)   'cardholders
        tab.Text = tr.tr("ID_Cardholders", tab.Text, "Menu", "", "Field")

        tab = RadTabStrip1.Tabs(2)   'interventions
        tab.Text = tr.tr("ID_Intervention", tab.Text, "Menu", "", "Field")

        tab = RadTabStrip1.Tabs(3)   'reports
        tab.Text = tr.tr("ID_Report", tab.Text, "Menu", "", "Field")

        tab = RadTabStrip1.Tabs(4)  'logout
        tab.Text = tr.tr("ID_Logoff", tab.Text, "Menu", "", "Field")

    End Sub

    Protected Sub Page_Prerender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' When no tab URL matches the request path, the selected tab and the page title stay as
        ' they were.
        Dim tab As RadTab = RadTabStrip1.FindTabByUrl(Request.FilePath)
        If tab IsNot Nothing Then
            RadTabStrip1.SelectedIndex = tab.Index
            Page.Title = tab.Text
        End If
    End Sub

End Class
