''' <summary>
''' Adds, edits and deletes material lines on a working document and checks the sums the page shows
''' against the docdetail rows.
''' </summary>
Public Class LineTests

    Private Shared Function Lines(b As Browser) As Data.DataRowCollection
        ' Rows come in insert order, each with its material code.
        Return Db.List("SELECT d.*, m.MaterialCode FROM docdetail d INNER JOIN materials m ON d.MaterialID=m.MaterialID WHERE DocumentID=" & b.Value("hdfDocumentID") & " ORDER BY DocDetailID").Rows
    End Function

    <Fact>
    Public Sub LookUpFillsTheLineByVATType()
        Dim b = WorkingDocument()
        b.Post("txtCode", "txtCode=M003")
        Assert.Equal("Cooking Oil", b.Text("lbMaterialName"))
        Assert.Equal({"2.00", "3", "55.00", "2"}, {b.Value("txtAmount"), b.Value("ddlUnit"), b.Value("txtPricePerUnit"), b.Value("ddlVAT")})
        ' VAT type 2 adds 7%: 2 × 55 = 110, plus 7.70, gives 117.70; types 1 and 0 below show the
        ' price itself as the total.
        Assert.Equal("117.70", b.Text("lbTotal"))
        b.Post("txtCode", "txtCode=M002")
        Assert.Equal({"1", "35.00"}, {b.Value("ddlVAT"), b.Text("lbTotal")})
        b.Post("txtCode", "txtCode=M001")
        Assert.Equal({"0", "120.00"}, {b.Value("ddlVAT"), b.Text("lbTotal")})
        ' An unknown code shows No Data in red and disables saving the line.
        b.Post("txtCode", "txtCode=NOPE")
        Assert.Equal("No Data", b.Text("lbMaterialName"))
        Assert.Contains("color:Red", b.Tag("lbMaterialName"))
        Assert.Contains("disabled", b.Tag("btnSaveMaterial"))
    End Sub

    <Fact>
    Public Sub UnitPriceAndAPercentLineInTheTotals()
        Dim b = WorkingDocument("M001", "M002")
        b.Post("txtCode", "txtCode=M003")
        b.Post("ddlUnit", "ddlUnit=4")
        Assert.Equal("640.00", b.Value("txtPricePerUnit"))
        ' ddlDiscount 2 takes txtDiscount as a percent: 2 × 640 = 1280, 10% of that is 128, net is
        ' 1152, 7% VAT is 80.64, and the line total is 1232.64.
        b.Post("btnSaveMaterial", "txtDiscount=10", "ddlDiscount=2")
        Assert.StartsWith("?Action=2&", b.Url.Query)
        Dim line = Lines(b)(2)
        Assert.Equal({4, 2D, 640D, 10D, 128D, 1152D, 80.64D, 2}, {line("UnitLargeID"), line("Amount"), line("PricePerUnit"), line("DiscountPercent"), line("MaterialDiscount"), line("MaterialNetPrice"), line("MaterialVAT"), CInt(line("MaterialVATType"))})
        Assert.Contains(">1,232.64</td>", b.Html)
        ' Subtotal is 120 + 35 + 1280 = 1435, and net is 1435 − 128 = 1307; VAT is 2.29 (35 ×
        ' 7/107 on the type 1 line) + 80.64 = 82.93; only the type 2 VAT is added, so the grand
        ' total is 1307 + 80.64 = 1387.64.
        Assert.Equal({"1,435.00", "128.00", "1,307.00", "82.93", "1,387.64"}, {b.Text("lbSubTotal"), b.Text("lbDiscount"), b.Text("lbNetPrice"), b.Text("lbTotalVAT"), b.Text("lbGrandTotal")})
    End Sub

    <Fact>
    Public Sub EditALineAndCancelAnEdit()
        Dim b = WorkingDocument("M001", "M002")
        ' The edit address for the second line.
        Dim edit = DocumentPage(b.Value("hdfDocumentID"), 3) & "&ModeEdit=1&DocDetailID=" & Lines(b)(1)("DocDetailID")
        b.Open(edit)
        Assert.Equal({"M002", "1.00", "3"}, {b.Value("txtCode"), b.Value("txtAmount"), b.Value("ddlUnit")})
        Assert.Contains(">Chicken Breast</td>", b.Html.Substring(b.Html.IndexOf("id=""tr1""")))
        ' Cancel drops the changed amount, so the stored amount stays 1.
        b.Post("btnCancelMaterial", "txtAmount=5")
        Assert.StartsWith("?Action=2&", b.Url.Query)
        Assert.Equal(1D, CDec(Lines(b)(1)("Amount")))
        b.Open(edit)
        b.Post("btnSaveMaterial", "txtAmount=3", "txtDiscount=10", "ddlDiscount=2")
        ' 3 × 35 = 105, and 10% of that is 10.5.
        Assert.Equal({3D, 10D, 10.5D}, {Lines(b)(1)("Amount"), Lines(b)(1)("DiscountPercent"), Lines(b)(1)("MaterialDiscount")})
        b.Open(edit)
        ' The edit page reloads the saved discount; the total is 105 − 10.5 = 94.50.
        Assert.Equal({"10.00", "2", "94.50"}, {b.Value("txtDiscount"), b.Value("ddlDiscount"), b.Text("lbTotal")})
    End Sub

    <Fact>
    Public Sub DeleteTheTickedLines()
        Dim b = WorkingDocument("M001", "M002", "M003")
        Dim rows = Lines(b)
        ' One chk field holds both ids, comma-separated, as two ticked boxes of one name post
        ' them.
        b.Post("btnDelete", "chk=" & rows(0)("DocDetailID") & "," & rows(2)("DocDetailID"))
        Assert.Equal({"M002"}, Lines(b).Cast(Of Data.DataRow).Select(Function(r) CStr(r("MaterialCode"))))
        Assert.DoesNotContain("Chicken Breast", b.Html)
    End Sub

    <Fact>
    Public Sub ApprovedDocumentTakesNoLines()
        Dim b = WorkingDocument("M001")
        Dim other As New Browser()
        ' Opened before approve, so its later save comes from a stale page.
        other.Open(DocumentPage(b.Value("hdfDocumentID"), 2))
        b.Post("btnAppove")
        other.Post("txtCode", "txtCode=M002")
        other.Post("btnSaveMaterial")
        Assert.Equal("A document in status 2 can't take lines", other.Text("msgResponse"))
        Assert.Equal(1, Lines(b).Count)
    End Sub

End Class
