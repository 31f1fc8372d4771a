''' <summary>
''' Checks what the page shows on sign-in, when a document is opened, in Thai, and when sign-in or
''' parameters are absent.
''' </summary>
Public Class PageTests

    <Fact>
    Public Sub SignedInWithNoWorkingDocument()
        Db.ClearWorkingDocuments(2)
        Dim b As New Browser()
        ' Sign-in lands on this page.
        Assert.Equal("/Inventory/ReceiveFromOrder.aspx", b.Url.AbsolutePath)
        Assert.Equal("Receive from Order", b.Text("lt"))
        Assert.Equal("Vendor Group", b.Text("lb7"))
        Assert.Equal("Price/Unit", b.Text("lh4"))
        Assert.Equal("Grand Total", b.Text("lf5"))
        Assert.Contains(">Main Warehouse</option>", b.Html)
        Assert.Contains(">Fresh Food</option>", b.Html)
        ' The date lists start at today.
        Assert.Equal({CStr(Now.Day), CStr(Now.Month), CStr(Now.Year)}, {b.Value("RdoDocs_DdlDay"), b.Value("RdoDocs_DdlMonth"), b.Value("RdoDocs_DdlYear")})
        ' With no document, the status shows "-" and the Save button is hidden.
        Assert.Equal("-", b.Text("lbDocumentStatus"))
        Assert.DoesNotContain("disabled", b.Tag("btnCreateDocument"))
        Assert.Contains("display:none", b.Tag("btnSave"))
    End Sub

    <Fact>
    Public Sub AuthorizeWindowsSettingStopsApproveAndCancelClicks()
        Dim b = WorkingDocument()
        ' PropertyID 18 at 1 stops approve and cancel clicks; the page is reopened to read it, and
        ' Finally restores 0.
        Db.List("UPDATE ProgramPropertyValue SET PropertyValue='1' WHERE ProgramTypeID=3 AND PropertyID=18")
        Try
            b.Open(b.Url.PathAndQuery)
            Assert.Equal("1", b.Value("hdfAuthoizeWindows"))
            Assert.Contains("onclick=""return false;", b.Tag("btnCancelDocment"))
        Finally
            Db.List("UPDATE ProgramPropertyValue SET PropertyValue='0' WHERE ProgramTypeID=3 AND PropertyID=18")
        End Try
    End Sub

    <Fact>
    Public Sub RefusedWithoutSignInOrParameters()
        ' With no cookie, the first hop is to logout.
        Dim b As New Browser(0)
        b.Open("/Inventory/ReceiveFromOrder.aspx?LangID=1&StaffID=2&StaffRoleID=2&InvenID=1")
        Assert.Equal("/logout.aspx", b.Redirects(0))
        b = New Browser()
        ' Signed in but without LangID, the visitor is also sent to logout.
        b.Open("/Inventory/ReceiveFromOrder.aspx?StaffID=2&StaffRoleID=2&InvenID=1")
        Assert.Equal("/logout.aspx", b.Redirects(0))
    End Sub

    <Fact>
    Public Sub DocumentWithTwoLinesOpened()
        Dim b = WorkingDocument("M001", "M002")
        b.Open(DocumentPage(b.Value("hdfDocumentID"), 2))
        Assert.Equal("Working", b.Text("lbDocumentStatus"))
        Assert.StartsWith("RO", b.Text("lbDocumentNumber"))
        Assert.Equal("INV-1", b.Value("txtInvoice"))
        Assert.Equal("1", b.Value("ddlVendor"))
        Assert.Contains(">Chicken Breast</td>", b.Html)
        Assert.Contains(">Fish Sauce</td>", b.Html)
        ' 120 + 35 = 155 with no discount; the type 1 line's VAT is 35 × 7/107 = 2.29 and is not
        ' added, so the grand total stays 155.
        Assert.Equal({"155.00", "0.00", "155.00", "2.29", "155.00"}, {b.Text("lbSubTotal"), b.Text("lbDiscount"), b.Text("lbNetPrice"), b.Text("lbTotalVAT"), b.Text("lbGrandTotal")})
        Assert.Contains("Created by: </span><span>Somchai  Jaidee</span>", b.Html)
    End Sub

    <Fact>
    Public Sub ThaiTexts()
        Db.ClearWorkingDocuments(2)
        ' LangID 2 gives the Thai texts.
        Dim b As New Browser(2, 2)
        Assert.Equal("รับสินค้าจากใบสั่งซื้อ", b.Text("lt"))
        Assert.Equal("สร้างเอกสาร", b.Text("btnCreateDocument"))
        Assert.Equal("รวมทั้งสิ้น", b.Text("lf5"))
        ' Years are listed in the Thai Buddhist era, 543 on from the Gregorian year.
        Assert.Contains(">" & (Now.Year + 543) & "</option>", b.Html)
    End Sub

End Class
