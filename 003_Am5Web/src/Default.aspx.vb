''' <summary>
''' Sends every request for the default page straight to Home.aspx.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.Redirect("Home.aspx")
    End Sub
End Class
