''' <summary>
''' Points the menu's home and Receive from Order links at their pages, passing on the current
''' request's sign-in values so the next page gets them too.
''' </summary>
Public Class UserControl_Menu
    Inherits System.Web.UI.UserControl

    Protected WithEvents lnkHome As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkReceiveFromOrder As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkLogout As System.Web.UI.WebControls.HyperLink

    'The links carry the staff's LangID, StaffID, StaffRoleID and InvenID on
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Values are copied unencoded, and one absent from this request adds an empty value.
        Dim pms As String = "?LangID=" & Request.QueryString("LangID") & "&StaffID=" & Request.QueryString("StaffID") & "&StaffRoleID=" & Request.QueryString("StaffRoleID") & "&InvenID=" & Request.QueryString("InvenID")
        lnkHome.NavigateUrl = "~/default.aspx" & pms
        lnkReceiveFromOrder.NavigateUrl = "~/Inventory/ReceiveFromOrder.aspx" & pms
    End Sub

End Class
