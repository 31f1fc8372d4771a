'The windows that Receive from Order opens (SearchDocument, SearchDocumentTemplate, SearchVendors, SearchMaterials):
'a list whose choice sends the opener back to ReceiveFromOrder.aspx with the query string that it reads
Public Class Inventory_SearchList
    Inherits System.Web.UI.Page

    Protected WithEvents list As System.Web.UI.WebControls.Literal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not User.Identity.IsAuthenticated Then Response.Redirect("../logout.aspx")
        Dim q As System.Collections.Specialized.NameValueCollection = Request.QueryString
        ' These context values are appended to every choice link, so ReceiveFromOrder.aspx gets
        ' the language, staff and inventory back.
        Dim pms As String = "&LangID=" & q("LangID") & "&StaffID=" & q("StaffID") & "&StaffRoleID=" & q("StaffRoleID") & "&InvenID=" & q("InvenID")
        Dim documentIDs As String = "&DocumentID=" & q("DocumentID") & "&DocumentShopID=" & q("DocumentShopID")
        Dim sql As String
        ' The request's file name chooses the list; every name other than SearchVendors and
        ' SearchMaterials falls through to the document list.
        Select Case IO.Path.GetFileNameWithoutExtension(Request.Path)
            Case "SearchVendors"
                ' @p1 is the current Action and @p2 is documentIDs, so choosing a vendor keeps the
                ' open document, as in
                ' "Action=1&DocumentID=..&DocumentShopID=..&vendorGroupID=..&vendorID=..".
                sql = "SELECT v.VendorName AS Vendor, g.VendorGroupName AS `Vendor Group`, CONCAT('Action=', @p1, @p2, '&vendorGroupID=', v.VendorGroupID, '&vendorID=', v.VendorID) AS Choice " &
                      "FROM vendors v INNER JOIN vendorgroup g ON v.VendorGroupID=g.VendorGroupID ORDER BY g.VendorGroupID, v.VendorID"
            Case "SearchMaterials"
                ' A material choice always sends Action=2 with selMaterial=1 and the current
                ' document IDs, so the opener adds a line to that document.
                sql = "SELECT MaterialCode AS Code, MaterialName AS Material, CONCAT('Action=2&selMaterial=1&MaterialCode=', MaterialCode, @p2) AS Choice FROM materials ORDER BY MaterialCode"
            ' A document without a number shows as "#" and its ID, for example "#17"; the choice
            ' sends Action 5 only when the incoming Action is 5, and otherwise sends 2.
            Case Else
                'SearchDocument lists every document of the type, SearchDocumentTemplate (Action=5) the approved ones
                sql = "SELECT IF(d.DocumentNumber='', CONCAT('#', d.DocumentID), d.DocumentNumber) AS Document, d.DocumentDate AS `Date`, d.DocumentStatus AS Status, IFNULL(v.VendorName,'') AS Vendor, d.InvoiceRef AS Invoice, " &
                      "CONCAT('Action=', IF(@p1='5', 5, 2), '&DocumentID=', d.DocumentID, '&DocumentShopID=', d.ShopID) AS Choice FROM document d LEFT JOIN vendors v ON d.VendorID=v.VendorID " &
                      "WHERE d.DocumentTypeID=@p0 AND (@p1<>'5' OR d.DocumentStatus=2) ORDER BY d.DocumentID DESC"
        End Select
        Dim objDB As New POSMySQL.POSControl.CDBUtil
        Using cnn As MySql.Data.MySqlClient.MySqlConnection = objDB.EstablishConnection()
            ' Parameters are positional: @p0 is DocumentTypeID, @p1 is Action (or "1" when
            ' missing), and @p2 is documentIDs.
            Dim dt As DataTable = POSMySQL.POSControl.DBParam.List(cnn, sql, q("DocumentTypeID"), If(q("Action"), "1"), documentIDs)
            Dim statuses As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(Val(q("LangID")))
            Dim html As New Text.StringBuilder("<table class=""adminlist""><tr>")
            ' The loops stop one short of the end because every query puts Choice last; that
            ' column only feeds the link.
            For c = 0 To dt.Columns.Count - 2
                html.Append("<th>" & dt.Columns(c).ColumnName & "</th>")
            Next
            For Each row As DataRow In dt.Rows
                ' Each row begins by closing the previous row, which also closes the header row;
                ' inside a popup, the link moves the opener and closes the popup, and otherwise
                ' the browser follows href in the same window.
                html.Append("</tr><tr><td><a href=""ReceiveFromOrder.aspx?" & Server.HtmlEncode(row("Choice") & pms) & """ onclick=""if (window.opener) { window.opener.location.href = this.href; window.close(); return false; }"">" & Server.HtmlEncode(row(0)) & "</a></td>")
                For c = 1 To dt.Columns.Count - 2
                    Dim text As String = If(TypeOf row(c) Is Date, CDate(row(c)).ToString("yyyy-MM-dd"), row(c).ToString())
                    ' The Status value must be one of the codes that Documents.Status returns, so
                    ' that Find yields an item.
                    If dt.Columns(c).ColumnName = "Status" Then text = statuses.Find(Function(s) s.Value = row(c)).Text
                    html.Append("<td>" & Server.HtmlEncode(text) & "</td>")
                Next
            Next
            list.Text = html.Append("</tr></table>").ToString()
        End Using
    End Sub

End Class
