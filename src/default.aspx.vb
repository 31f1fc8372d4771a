''' <summary>
''' Home page that sends any visitor not signed in by forms authentication to the logout page.
''' </summary>
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected WithEvents menu As UserControl_Menu

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not User.Identity.IsAuthenticated Then Response.Redirect("logout.aspx")
    End Sub

End Class
