'Stand-in for the Crystal Reports report of a Receive from Order document, which can't run here:
'a plain printable page of the document's header, lines and totals
Public Class Inventory_Report_CRReportReceiveOrder
    Inherits System.Web.UI.Page

    Protected WithEvents report As System.Web.UI.WebControls.Literal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Response.Redirect ends the current request, so nothing below runs for a user who is not
        ' signed in.
        If Not User.Identity.IsAuthenticated Then Response.Redirect("../../logout.aspx")
        Dim objDB As New POSMySQL.POSControl.CDBUtil
        Dim formatObject As New POSMySQL.POSControl.FormatClass
        ' Numbers are formatted with this fixed en-US culture, so separators do not follow the
        ' server thread's culture.
        Dim InvC As New Globalization.CultureInfo("en-US")
        Dim docData As New POSInventoryPOROModule.Document_Data
        Dim errorMessage As String = ""
        Using cnn As MySql.Data.MySqlClient.MySqlConnection = objDB.EstablishConnection()
            ' Val turns a missing or non-numeric query value into 0.
            Dim objInv As New POSInventoryPOROModule.POSInventoryPOROModule(objDB, cnn, Val(Request.QueryString("StaffID")), Val(Request.QueryString("InvenID")), Val(Request.QueryString("LangID")))
            ' Called before the line loop reads formatObject.MaterialQtyFormat and CurrencyFormat.
            Call New POSMySQL.POSControl.UtilityFunction().FormatParam(formatObject, Val(Request.QueryString("LangID")), cnn)
            ' On failure, the error text is HTML-encoded and shown in place of the report.
            If Not objInv.LoadDocumentDetail(Val(Request.QueryString("DocumentID")), Val(Request.QueryString("DocumentShopID")), False, 0, 0, docData, errorMessage) Then
                report.Text = Server.HtmlEncode(errorMessage)
                Return
            End If
            Dim vendors As New List(Of POSInventoryPOROModule.ListVendorDetail_Data)
            ' The vendors are listed by the document's group and shop and then matched by
            ' VendorID; when none matches, the vendor name is left blank.
            objInv.Vendor_ListVendor(docData.VendorGroupID, docData.VendorShopID, vendors, "")
            Dim vendor As POSInventoryPOROModule.ListVendorDetail_Data = vendors.Find(Function(v) v.VendorID = docData.VendorID)
            Dim html As New Text.StringBuilder
            html.Append("<h2>" & Server.HtmlEncode(docData.DocumentTypeName) & " " & Server.HtmlEncode(docData.DocumentNumber) & "</h2>")
            html.Append("<p>Date: " & docData.DocumentDate.ToString("yyyy-MM-dd") & "<br />Vendor: " & Server.HtmlEncode(If(vendor Is Nothing, "", vendor.VendorName)) &
                        "<br />Invoice: " & Server.HtmlEncode(docData.InvoiceRef) & "<br />Note: " & Server.HtmlEncode(docData.DocumentNote) & "</p>")
            ' The nine header cells set the table width; the total rows below use colspan 8 so
            ' that the amount falls in the ninth column.
            html.Append("<table border=""1"" cellspacing=""0""><tr><th>#</th><th>Code</th><th>Material</th><th>Amount</th><th>Unit</th><th>Price/Unit</th><th>Discount</th><th>VAT</th><th>Total</th></tr>")
            For i = 0 To docData.DocDetailList.Count - 1
                With docData.DocDetailList(i)
                    ' The VAT type indexes the three-letter string "NEV", so it must be 0, 1 or 2;
                    ' rows are numbered from 1.
                    html.Append("<tr><td>" & i + 1 & "</td><td>" & Server.HtmlEncode(.MaterialCode) & "</td><td>" & Server.HtmlEncode(.MaterialName) & "</td><td>" & .Amount.ToString(formatObject.MaterialQtyFormat, InvC) &
                                "</td><td>" & Server.HtmlEncode(.UnitName) & "</td><td>" & .PricePerUnit.ToString(formatObject.CurrencyFormat, InvC) & "</td><td>" & .MaterialDiscount.ToString(formatObject.CurrencyFormat, InvC) &
                                "</td><td>" & "NEV".Chars(.MaterialVATType) & "</td><td>" & .LineTotal.ToString(formatObject.CurrencyFormat, InvC) & "</td></tr>")
                End With
            Next
            Dim names As String() = {"Sub Total", "Discount", "Net Price", "Total VAT", "Grand Total"}
            ' These sums come from LoadDocumentDetail, and each totals(t) is shown under names(t).
            Dim totals As Decimal() = {docData.DocSummary.SubTotal, docData.DocSummary.Discount, docData.DocSummary.NetPrice, docData.DocSummary.TotalVAT, docData.DocSummary.GrandTotal}
            For t = 0 To names.Length - 1
                html.Append("<tr><td colspan=""8"">" & names(t) & "</td><td>" & totals(t).ToString(formatObject.CurrencyFormat, InvC) & "</td></tr>")
            Next
            report.Text = html.Append("</table>").ToString()
        End Using
    End Sub

End Class
