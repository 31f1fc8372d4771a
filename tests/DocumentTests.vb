''' <summary>
''' Drives the Receive from Order page through Browser and checks the document table through Db,
''' following a document from Incomplete (status 0) to Working (1) on save, and then to Approved (2)
''' or Cancelled (99). The tests share staff 2 and one database and run one at a time, so most of
''' them first clear that staff's open documents.
''' </summary>
Public Class DocumentTests

    Private Shared Function Document(b As Browser) As Data.DataRow
        ' Reads the row whose id is in the current page's hdfDocumentID, and fails if the page has
        ' none.
        Return Db.List("SELECT * FROM document WHERE DocumentID=" & b.Value("hdfDocumentID")).Rows(0)
    End Function

    Private Shared Function Opened(documentID As String, Optional staffID As Integer = 2, Optional action As Integer = 2) As Browser
        ' Signs in as staffID first, since the page needs the cookie as well as the query.
        Dim b As New Browser(staffID)
        b.Open(DocumentPage(documentID, action, staffID))
        Return b
    End Function

    <Fact>
    Public Sub CreateMakesAnIncompleteDocumentOfToday()
        Db.ClearWorkingDocuments(2)
        Dim b As New Browser()
        b.Post("btnCreateDocument")
        ' Create redirects to Action=1 with the new id.
        Assert.StartsWith("?Action=1&DocumentID=", b.Url.Query)
        Assert.Equal("Incomplete", b.Text("lbDocumentStatus"))
        Dim doc = Document(b)
        Assert.Equal({39, 1, 0, 2}, {doc("DocumentTypeID"), doc("ShopID"), doc("DocumentStatus"), doc("InsertStaffID")})
        Assert.Equal(Date.Today, doc("DocumentDate"))
    End Sub

    <Fact>
    Public Sub SaveStoresTheHeaderAndNumbersTheDocument()
        ' An earlier numbered document, whose number the new one must differ from.
        Dim first = WorkingDocument()
        Db.ClearWorkingDocuments(2)
        Dim b As New Browser()
        b.Post("btnCreateDocument")
        b.Post("ddlVendorGroup", "ddlVendorGroup=2")
        ' There is no 30 February, so the save is refused and the document stays at status 0.
        b.Post("btnSave", "RdoDocs_DdlMonth=2", "RdoDocs_DdlDay=30")
        Assert.Equal("Invalid document date", b.Text("msgResponse"))
        Assert.Equal(0, Document(b)("DocumentStatus"))
        ' Day 1 of the current month always exists.
        b.Post("btnSave", "ddlVendor=3", "txtInvoice=INV-9", "txtNote=Morning delivery", "RdoDocs_DdlDay=1", "RdoDocs_DdlMonth=" & Now.Month)
        Assert.StartsWith("?Action=2&DocumentID=", b.Url.Query)
        Dim doc = Document(b)
        Assert.Equal({1, 3, 2, "INV-9", "Morning delivery", 2}, {doc("DocumentStatus"), doc("VendorID"), doc("VendorGroupID"), doc("InvoiceRef"), doc("DocumentNote"), doc("UpdateStaffID")})
        Assert.Equal(New Date(Now.Year, Now.Month, 1), doc("DocumentDate"))
        Assert.Equal("Working", b.Text("lbDocumentStatus"))
        Assert.Matches("^RO\d{6}$", b.Text("lbDocumentNumber"))
        Assert.NotEqual(first.Text("lbDocumentNumber"), b.Text("lbDocumentNumber"))
    End Sub

    <Fact>
    Public Sub VendorGroupListsItsVendors()
        Db.ClearWorkingDocuments(2)
        Dim b As New Browser()
        b.Post("btnCreateDocument")
        b.Post("ddlVendorGroup", "ddlVendorGroup=2")
        Assert.Contains(">Rice Mill Co.</option>", b.Html)
        Assert.DoesNotContain("Fresh Farm Co.", b.Html)
    End Sub

    <Fact>
    Public Sub ApproveNeedsLinesAndAWorkingDocument()
        Dim b = WorkingDocument()
        ' With no lines, approve is refused by an alert and the status stays 1.
        b.Post("btnAppove")
        Assert.Contains("alert('Add at least one material before approving.');", b.Html)
        Assert.Equal(1, Document(b)("DocumentStatus"))

        b = WorkingDocument("M001")
        ' Opened while the document is still Working, so its later approve comes from a stale page
        ' and is refused by the server.
        Dim other As New Browser()
        b.Post("btnAppove")
        Assert.Equal("Approved", b.Text("lbDocumentStatus"))
        Assert.Equal({2, 2}, {Document(b)("DocumentStatus"), Document(b)("ApproveStaffID")})
        Assert.Contains("Approve by: </span><span>Somchai  Jaidee", b.Html)
        other.Post("btnAppove")
        Assert.Equal("A document in status 2 can't be approved", other.Text("msgResponse"))
    End Sub

    <Fact>
    Public Sub CancelGoesHomeAndIsRefusedTwice()
        Dim b = WorkingDocument()
        Dim other As New Browser()
        b.Post("btnCancelDocment")
        Assert.StartsWith("/default.aspx?a=1&LangID=1&StaffID=2", b.Redirects(0))
        ' Read through other, which still shows the document, because b has gone home.
        Assert.Equal({99, 2}, {Document(other)("DocumentStatus"), Document(other)("CancelStaffID")})
        other.Post("btnCancelDocment")
        Assert.Equal("A document in status 99 can't be cancelled", other.Text("msgResponse"))
    End Sub

    <Fact>
    Public Sub OpeningThePageCancelsAnIncompleteDocument()
        Db.ClearWorkingDocuments(2)
        Dim b As New Browser()
        b.Post("btnCreateDocument")
        ' Signing in again opens the page, which cancels the Incomplete document b left.
        Dim again As New Browser()
        Assert.Equal("Cancelled", again.Text("lbDocumentStatus"))
        Assert.Equal(99, Document(b)("DocumentStatus"))
    End Sub

    <Fact>
    Public Sub FromTemplateCopiesVendorAndLines()
        Dim template = WorkingDocument("M001", "M002")
        template.Post("btnAppove")
        ' Action 5 on the approved document makes a new Incomplete one with its vendor and lines,
        ' dated today.
        Dim b = Opened(template.Value("hdfDocumentID"), action:=5)
        Assert.StartsWith("?Action=1&DocumentID=", b.Url.Query)
        Assert.NotEqual(template.Value("hdfDocumentID"), b.Value("hdfDocumentID"))
        Assert.Equal("Incomplete", b.Text("lbDocumentStatus"))
        Assert.Equal("1", b.Value("ddlVendor"))
        Assert.Contains(">Chicken Breast</td>", b.Html)
        Assert.Contains(">Fish Sauce</td>", b.Html)
        Assert.Equal(Date.Today, Document(b)("DocumentDate"))
    End Sub

    <Fact>
    Public Sub TemplateButtonHiddenWithoutTheFeature()
        ' PropertyID 20 at 0 hides the template button; Finally puts back 1 so later tests see the
        ' button.
        Db.List("UPDATE ProgramPropertyValue SET PropertyValue='0' WHERE ProgramTypeID=3 AND PropertyID=20")
        Try
            Assert.Contains("display:none", New Browser().Tag("btnCreateDocumentfromTemplate"))
        Finally
            Db.List("UPDATE ProgramPropertyValue SET PropertyValue='1' WHERE ProgramTypeID=3 AND PropertyID=20")
        End Try
    End Sub

    <Fact>
    Public Sub RoleWithoutRightsHasCreateApproveAndCancelDisabled()
        Dim b = WorkingDocument()
        Assert.DoesNotContain("disabled", b.Tag("btnAppove"))
        ' Staff 3 signs in with a role that has Create disabled.
        Dim clerk As New Browser(3)
        Assert.Contains("disabled", clerk.Tag("btnCreateDocument"))
        ' The query here carries staff 2's ids, yet with staff 3's cookie approve stays disabled.
        clerk.Open(DocumentPage(b.Value("hdfDocumentID"), 2))
        Assert.Contains("disabled", clerk.Tag("btnAppove"))
        clerk = Opened(b.Value("hdfDocumentID"), 3)
        Assert.Contains("disabled", clerk.Tag("btnAppove"))
        Assert.Contains("disabled", clerk.Tag("btnCancelDocment"))
    End Sub

End Class
