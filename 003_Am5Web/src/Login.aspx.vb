' Handles sign-in and sign-out: a "logout" query action abandons the session and reloads the page,
' and any POST request is treated as a login attempt. Warnings left in the session are shown once
' and then cleared. A successful login redirects to the address stored under "RedirectAfterLogin",
' or to Home.aspx. PreRender sets the status line from the session user and translates the labels
' on every request.
Imports Telerik.Web.UI

Partial Public Class Login
    Inherits System.Web.UI.Page



    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        If Request.QueryString("action") = "logout" Then
            Session.Abandon()
            ' Passing True ends the response here, so the rest of Load does not run after logout.
            Response.Redirect("Login.aspx", True)
        End If

        LoginErrorLabel.Text = ""

        If Not (Session("warn_list") Is Nothing) Then
            WarningList.DataSource = Session("warn_list")
            WarningList.DataBind()
            ' Clearing the list shows these warnings only once.
            Session("warn_list") = Nothing
        End If

        AppLabel.Text = Session("app_name")

        VersionInfo.Text = Application("version")

        ' Every POST runs login, including ones not sent by the sign-in button.
        If Request.HttpMethod = "POST" Then
            login()
        End If

    End Sub

    Protected Sub page_PreRender(s As Object, e As System.EventArgs) Handles Me.PreRender

        Dim user As orm.User
        Dim tr As Translation

        user = Session("user")

        tr = Session("Translation")

        If Not (user Is Nothing) Then
            LoginStatus.Text = tr.tf("loggedInStatus", "You are logged in as {0}", user.Name)
            DisconnectLink.Text = tr.tr("Disconnect", "Web")
            GoToHomePageLabel.visible = True
        Else
            LoginStatus.Text = tr.tf("notLoggedInStatus", "You are not logged in")
            DisconnectLink.Text = tr.tr("Reload", "Web")
            GoToHomePageLabel.visible = False
        End If

        translatePage()
    End Sub

    Private Sub translatePage()
        Dim tr As Translation
        tr = Session("Translation")
        Label4.Text = tr.tr("lblLabels_0", Label4.Text, "frmLogin", "", "Field")
        Label5.Text = tr.tr("lblLabels_1", Label5.Text, "frmLogin", "", "Field")
        signIn.Text = tr.tr("btnLogin", signIn.Text, "frmLogin", "", "Field")


        GoToHomePageLabel.text = tr.tf("gotoHomePage", GoToHomePageLabel.Text)

    End Sub

    Protected Sub login()
        Dim dest As Object
        Dim app As Global_asax = Context.ApplicationInstance
        Dim usr As String = Request("Email")
        Dim pwd As String = Request("Passwd")
        Dim authenticated As Boolean = app.authenticate(usr, pwd)
        If authenticated Then
            dest = Session("RedirectAfterLogin")
            Log.debug("redirecting to: " + dest)
            ' A missing destination is Nothing, which VB compares as equal to "", so it falls
            ' through to Home.aspx.
            If dest <> "" Then
                Response.Redirect(dest)
            Else
                Response.Redirect("Home.aspx")
            End If
        Else
            Dim tr As Translation
            tr = Session("Translation")
            LoginErrorLabel.Text = tr.tr("Incorrect login or password", "Web")
        End If
    End Sub

End Class
