''' <summary>
''' Ends the forms authentication sign-in and sends the visitor to the stubs sign-in page.
''' </summary>
Public Class Logout
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        System.Web.Security.FormsAuthentication.SignOut()
        Response.Redirect("stubs/SignIn.aspx")
    End Sub

End Class
