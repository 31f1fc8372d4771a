''' <summary>
''' Tests the pop-ups and links of the receive-from-order page. Most tests post a button or load a
''' working document, read the address the page's script passes to window.open, open it in the same
''' browser, and check the list shown or the fields filled after following a link back. Window and
''' Link read the current HTML, so each call must come before the next Open replaces it. The last
''' test checks the home page link, and that signing out makes the order page redirect.
''' </summary>
Public Class WindowTests

    'The address of the last window that the page's script opens
    Private Shared Function Window(b As Browser) As String
        ' RightToLeft makes this match the last window.open call in the page. With no match,
        ' Groups(1).Value is an empty string, so a missing pop-up fails the StartsWith checks
        ' instead of throwing.
        Return Regex.Match(b.Html, "window\.open\(\s*'([^']*)'", RegexOptions.RightToLeft).Groups(1).Value
    End Function

    'The address that a listed item's link returns to
    Private Shared Function Link(b As Browser, text As String) As String
        ' Decoding turns &amp; back into & so the address can be opened. The text must equal the
        ' whole link text, and no match yields an empty string.
        Return System.Net.WebUtility.HtmlDecode(Regex.Match(b.Html, "<a href=""([^""]*)""[^>]*>" & Regex.Escape(text) & "</a>").Groups(1).Value)
    End Function

    <Fact>
    Public Sub SearchDocumentOpensAChosenDocument()
        Dim b = WorkingDocument("M001")
        Dim number = b.Text("lbDocumentNumber")
        Db.ClearWorkingDocuments(2)
        b.Post("btnSeachDocument")
        ' StartsWith allows further query parameters after StaffID.
        Assert.StartsWith("SearchDocument.aspx?RequestFormID=ReceiveFromOrder&DocumentTypeID=39&DocumentID=" & b.Value("hdfDocumentID") & "&DocumentShopID=1&LangID=1&StaffID=2", Window(b))
        b.Open(Window(b))
        Assert.Contains("<td>Fresh Farm Co.</td><td>INV-1</td>", b.Html)
        b.Open(Link(b, number))
        Assert.Equal(number, b.Text("lbDocumentNumber"))
        Assert.Contains(">Chicken Breast</td>", b.Html)
    End Sub

    <Fact>
    Public Sub TemplateWindowListsApprovedDocuments()
        Dim template = WorkingDocument("M002")
        template.Post("btnAppove")
        Dim b = WorkingDocument()
        Dim working = b.Text("lbDocumentNumber")
        b.Post("btnCreateDocumentfromTemplate")
        Assert.StartsWith("SearchDocumentTemplate.aspx?Action=5&RequestFormID=ReceiveFromOrder&DocumentID=", Window(b))
        b.Open(Window(b))
        ' An empty result means the working document, which is never approved here, has no link in
        ' the template list.
        Assert.Equal("", Link(b, working))
        Assert.StartsWith("ReceiveFromOrder.aspx?Action=5&DocumentID=" & template.Value("hdfDocumentID") & "&DocumentShopID=1&LangID=1", Link(b, template.Text("lbDocumentNumber")))
    End Sub

    <Fact>
    Public Sub SearchVendorChoosesGroupAndVendor()
        Dim b = WorkingDocument()
        b.Post("btnSearchVendor")
        Assert.StartsWith("SearchVendors.aspx?Action=2&RequestFormID=ReceiveFromOrder&DocumentID=" & b.Value("hdfDocumentID"), Window(b))
        b.Open(Window(b))
        b.Open(Link(b, "Rice Mill Co."))
        Assert.Equal({"2", "3"}, {b.Value("ddlVendorGroup"), b.Value("ddlVendor")})
    End Sub

    <Fact>
    Public Sub SearchMaterialFillsTheEntryRow()
        Dim b = WorkingDocument()
        ' No button is posted because this pop-up's address is already in the page as first
        ' loaded.
        Assert.StartsWith("../Inventory/SearchMaterials.aspx?Action=2&RequestFormID=ReceiveFromOrder&DocumentID=" & b.Value("hdfDocumentID"), Window(b))
        b.Open(Window(b))
        b.Open(Link(b, "M003"))
        Assert.Equal({"M003", "Cooking Oil", "117.70"}, {b.Value("txtCode"), b.Text("lbMaterialName"), b.Text("lbTotal")})
    End Sub

    <Fact>
    Public Sub PrintShowsTheDocument()
        Dim b = WorkingDocument("M001", "M003")
        b.Post("btnPrint")
        Assert.StartsWith("Report/CRReportReceiveOrder.aspx?DocumentID=" & b.Value("hdfDocumentID"), Window(b))
        b.Open(Window(b))
        Assert.Contains("<td>M001</td><td>Chicken Breast</td><td>1.00</td><td>Kg</td><td>120.00</td>", b.Html)
        Assert.Contains("<td>Cooking Oil</td>", b.Html)
        ' The grand total 237.70 is 120.00 for M001 plus 117.70 for M003, the total shown in the
        ' material test.
        Assert.Contains("Grand Total</td><td>237.70</td>", b.Html)
    End Sub

    <Fact>
    Public Sub HomeLinksThePageAndLogoutSignsOut()
        Dim b As New Browser()
        b.Open("/default.aspx?LangID=1&StaffID=2&StaffRoleID=2&InvenID=1")
        ' The raw HTML is not decoded here, so the query separators appear as &amp;.
        Assert.Contains("href=""Inventory/ReceiveFromOrder.aspx?LangID=1&amp;StaffID=2&amp;StaffRoleID=2&amp;InvenID=1""", b.Html)
        b.Open("/logout.aspx")
        Assert.Equal("/stubs/SignIn.aspx", b.Url.AbsolutePath)
        b.Open("/Inventory/ReceiveFromOrder.aspx?LangID=1&StaffID=2&StaffRoleID=2&InvenID=1")
        ' After logout, the first hop of the redirect chain is back to the logout page.
        Assert.Equal("/logout.aspx", b.Redirects(0))
    End Sub

End Class
