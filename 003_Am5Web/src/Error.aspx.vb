''' <summary>
''' Shows the two error messages kept in session, clearing each so it appears only once.
''' </summary>
Public Class _Error
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Label1.Text = Session("error_msg")
        Session("error_msg") = ""
        msg2Label.Text = Session("error_msg2")
        Session("error_msg2") = ""
    End Sub
End Class
