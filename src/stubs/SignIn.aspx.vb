'Stand-in for the sign-in system, which is another program: signs a staff in by id with forms authentication
'and sends them on to the Receive from Order page of the first inventory
Public Class Stubs_SignIn
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsNumeric(Request.QueryString("StaffID")) Then Return
        Dim objDB As New POSMySQL.POSControl.CDBUtil
        Using cnn As MySql.Data.MySqlClient.MySqlConnection = objDB.EstablishConnection()
            Dim staff As DataTable = POSMySQL.POSControl.DBParam.List(cnn, "SELECT StaffRoleID, (SELECT MIN(ProductLevelID) FROM productlevel WHERE IsInventory=1) AS InvenID FROM staffs WHERE StaffID=@p0", CInt(Request.QueryString("StaffID")))
            If staff.Rows.Count = 0 Then Return
            System.Web.Security.FormsAuthentication.SetAuthCookie(Request.QueryString("StaffID"), False)
            Response.Redirect("../Inventory/ReceiveFromOrder.aspx?LangID=" & If(Request.QueryString("LangID"), "1") & "&StaffID=" & CInt(Request.QueryString("StaffID")) & "&StaffRoleID=" & staff.Rows(0)("StaffRoleID") & "&InvenID=" & staff.Rows(0)("InvenID"))
        End Using
    End Sub

End Class
