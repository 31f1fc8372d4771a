''' <summary>
''' Uploads a pipe-separated file to a working document through btnUpload and checks the document's
''' lines in docdetail.
''' </summary>
Public Class ImportTests

    Private Shared Function ImportFile(invoice As String, ParamArray codes() As String) As String
        ' A header row, then one row per code string, where each string supplies
        ' materialcode|qty|NetPrice|VAT after the shop, invoice and date.
        Return "shopcode|documentnumber|documentdate|materialcode|qty|NetPrice|VAT" & vbLf & String.Join(vbLf, codes.Select(Function(c) "S1|" & invoice & "|2026-12-16|" & c))
    End Function

    Private Shared Function Lines(b As Browser) As String()
        Return Db.List("SELECT CONCAT(m.MaterialCode,' ',d.Amount,' ',d.PricePerUnit,' ',d.MaterialVATType) AS Line FROM docdetail d INNER JOIN materials m ON d.MaterialID=m.MaterialID WHERE DocumentID=" & b.Value("hdfDocumentID") & " ORDER BY DocDetailID").Rows.Cast(Of Data.DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub ImportReplacesTheLinesAndSetsTheInvoice()
        ' Ticks make the invoice new on each run, since an invoice already on an approved document
        ' is refused.
        Dim invoice = "IMP-" & Now.Ticks
        Dim b = WorkingDocument("M003")
        b.PostFile("btnUpload", ImportFile(invoice, "M001|2|240|0", "M002|3|105|1"))
        Assert.StartsWith("?Action=2&", b.Url.Query)
        ' NetPrice is divided by qty, so 240/2 = 120 and 105/3 = 35; the M003 line is gone because
        ' the import replaced it.
        Assert.Equal({"M001 2.0000 120.0000 0", "M002 3.0000 35.0000 1"}, Lines(b))
        Assert.Equal(invoice, b.Value("txtInvoice"))
    End Sub

    <Fact>
    Public Sub UnknownMaterialShowsTheCodesAndLeavesTheLines()
        Dim b = WorkingDocument("M003")
        b.PostFile("btnUpload", ImportFile("IMP-" & Now.Ticks, "M001|2|240|0", "ZZZ9|1|10|0"))
        ' The search starts at blValidateCode, so the code must be in that list.
        Assert.Contains(">ZZZ9.</td>", b.Html.Substring(b.Html.IndexOf("id=""blValidateCode""")))
        Assert.Contains("ไม่พบรหัสวัตถุดิบนี้ในระบบ", b.Html)
        Assert.Equal({"M003 2.0000 55.0000 2"}, Lines(b))
    End Sub

    <Fact>
    Public Sub InvoiceOfAnApprovedDocumentIsRefused()
        Dim file = ImportFile("IMP-" & Now.Ticks, "M001|1|120|0")
        Dim b = WorkingDocument()
        b.PostFile("btnUpload", file)
        b.Post("btnAppove")
        ' A new document gets the same file after the first document with it was approved.
        b = WorkingDocument("M003")
        b.PostFile("btnUpload", file)
        Assert.StartsWith("!!! ", b.Text("msgResponse"))
        Assert.Equal({"M003 2.0000 55.0000 2"}, Lines(b))
    End Sub

End Class
