Imports System.Data.OleDb
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' Runs a web form for a document of type 39 that receives materials against an order. The form can
''' create, load, edit, save, approve and cancel the document and its material lines, and every
''' operation goes through the POSInventoryPOROModule object built on each request. Page_Load checks
''' login, reads LangID, StaffID, StaffRoleID and InvenID, builds objInv and the captions, and on
''' first load branches on the Action query value (1, 2, 3 or 5) to load or create a document. Most
''' server events reload the document through LoadNewDocument, act on it, and then either redirect
''' with Action=2 and the document keys or re-render through CheckDocument, DisableButton and
''' ShowReport. The hidden fields hdfDocumentID and hdfDocumentShopID carry the current document
''' keys between these steps. A pipe-delimited upload is staged in a per-document MySQL table before
''' its rows become detail lines.
''' </summary>
Public Class Inventory_ReceiveFromOrder
    Inherits System.Web.UI.Page

    Protected WithEvents menu As UserControl_Menu
    Protected WithEvents lt As Label
    Protected WithEvents btnCreateDocument As HtmlButton
    Protected WithEvents btnCreateDocumentfromTemplate As HtmlButton
    Protected WithEvents btnSeachDocument As HtmlButton
    Protected WithEvents btnSave As HtmlButton
    Protected WithEvents btnTemplate As HtmlButton
    Protected WithEvents btnAppove As HtmlButton
    Protected WithEvents btnCancelDocment As HtmlButton
    Protected WithEvents btnPreview As HtmlButton
    Protected WithEvents btnPrint As HtmlButton
    Protected WithEvents hdfDocumentID As HiddenField
    Protected WithEvents hdfDocumentShopID As HiddenField
    Protected WithEvents hdfIndexList As HiddenField
    Protected WithEvents hdfAuthoizeWindows As HiddenField
    Protected WithEvents lbDocumentName As Label
    Protected WithEvents lb1 As Label
    Protected WithEvents lbDocumentStatus As Label
    Protected WithEvents lb2 As Label
    Protected WithEvents lbDocumentNumber As Label
    Protected WithEvents lb3 As Label
    Protected WithEvents ddlInv As DropDownList
    Protected WithEvents RequiredFieldValidator3 As RequiredFieldValidator
    Protected WithEvents lb7 As Label
    Protected WithEvents ddlVendorGroup As DropDownList
    Protected WithEvents lb4 As Label
    Protected WithEvents RdoDocs_DdlDay As DropDownList
    Protected WithEvents RdoDocs_DdlMonth As DropDownList
    Protected WithEvents RdoDocs_DdlYear As DropDownList
    Protected WithEvents lb8 As Label
    Protected WithEvents ddlVendor As DropDownList
    Protected WithEvents btnSearchVendor As Button
    Protected WithEvents lb5 As Label
    Protected WithEvents txtInvoice As TextBox
    Protected WithEvents lb6 As Label
    Protected WithEvents txtNote As TextBox
    Protected WithEvents FileUpload1 As FileUpload
    Protected WithEvents btnUpload As HtmlButton
    Protected WithEvents chk As HtmlGenericControl
    Protected WithEvents lh1 As Label
    Protected WithEvents lh2 As Label
    Protected WithEvents lh3 As Label
    Protected WithEvents lh5 As Label
    Protected WithEvents lh4 As Label
    Protected WithEvents lh6 As Label
    Protected WithEvents lh7 As Label
    Protected WithEvents lh8 As Label
    Protected WithEvents tr1 As Label
    Protected WithEvents btnDelete As HtmlButton
    Protected WithEvents btnCancelMaterial As HtmlButton
    Protected WithEvents txtCode As TextBox
    Protected WithEvents bts As HtmlGenericControl
    Protected WithEvents lbMaterialName As Label
    Protected WithEvents txtAmount As TextBox
    Protected WithEvents ddlUnit As DropDownList
    Protected WithEvents txtPricePerUnit As TextBox
    Protected WithEvents txtDiscount As TextBox
    Protected WithEvents ddlDiscount As DropDownList
    Protected WithEvents ddlVAT As DropDownList
    Protected WithEvents lbTotal As Label
    Protected WithEvents btnSaveMaterial As HtmlButton
    Protected WithEvents hdfMaterialID As HiddenField
    Protected WithEvents hdfMaterialUnitID As HiddenField
    Protected WithEvents hdfDocDetailID As HiddenField
    Protected WithEvents trEdit As HtmlTableRow
    Protected WithEvents tr2 As Label
    Protected WithEvents lf1 As Label
    Protected WithEvents lbSubTotal As Label
    Protected WithEvents lf2 As Label
    Protected WithEvents lbDiscount As Label
    Protected WithEvents lf3 As Label
    Protected WithEvents lbNetPrice As Label
    Protected WithEvents lf4 As Label
    Protected WithEvents lbTotalVAT As Label
    Protected WithEvents lf5 As Label
    Protected WithEvents lbGrandTotal As Label
    Protected WithEvents ft As Label
    Protected WithEvents responseText As HtmlGenericControl
    Protected WithEvents blValidateCode As Label
    Protected WithEvents msgResponse As Label
    Protected WithEvents hfd_action_button As HiddenField
    Protected WithEvents Footer1 As UserControl_Footer
    Protected WithEvents form1 As HtmlForm

    ''' <summary>
    ''' Every query in this page goes through objDB on the single connection objCnn. Page_Load opens
    ''' that connection before any other call and Page_Unload closes it, so no method here may run
    ''' outside the request lifecycle.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    Private objCnn As New MySql.Data.MySqlClient.MySqlConnection
    Private xUtilsFunc As New POSMySQL.POSControl.UtilityFunction
    Private formatObject As New POSMySQL.POSControl.FormatClass
    ''' <summary>
    ''' Shared decimal zero. It formats blank quantity, discount and price boxes, and it is passed
    ''' as the discount amount and percent for imported lines.
    ''' </summary>
    Private Zero As Decimal = 0

    ''' <summary>
    ''' The document currently held by the page. LoadNewDocument, CheckDocument and both
    ''' CreateNewDocument overloads replace it, and several methods read this field directly rather
    ''' than a parameter, so the last load decides what they see.
    ''' </summary>
    Dim docData As POSInventoryPOROModule.Document_Data
    ''' <summary>
    ''' Built in Page_Load after staffID, InvId and langID are known. Every business call on this
    ''' page (load, add, update, delete, approve, cancel, unit and material lookup) goes through
    ''' this instance.
    ''' </summary>
    Private objInv As POSInventoryPOROModule.POSInventoryPOROModule
    Private InvC As System.Globalization.CultureInfo
    ''' <summary>
    ''' These starting values are overwritten in Page_Load before objInv is built. If LangID,
    ''' StaffID or StaffRoleID is missing or not numeric, the request is redirected to logout
    ''' instead.
    ''' </summary>
    Private InvId As Integer = 1
    Private langID As Integer = 1
    Private staffID As Integer = 2
    Private staffRoleID As Integer = 2
    ''' <summary>
    ''' Reused by SetLanguage for each of its five caption groups. Each call replaces the whole
    ''' list, so indexes refer only to the group just loaded.
    ''' </summary>
    Private ListLangData As List(Of pRoMiSeLanguage.Language_Data) = New List(Of pRoMiSeLanguage.Language_Data)
    ''' <summary>
    ''' Query-string suffix carrying language, staff, role and inventory. It is appended to every
    ''' redirect and popup URL so that the next request passes the same checks in Page_Load.
    ''' </summary>
    Private pms_url As String = ""

    ''setting language
    Dim msgSave As String = ""
    ''' <summary>
    ''' These strings are filled from caption group 5 in SetLanguage. The save, approve, cancel and
    ''' delete texts become confirm prompts in DisableButton, and msgCheckMaterial is the alert
    ''' shown when approving a document with no lines.
    ''' </summary>
    Dim msgApprove As String = ""
    Dim msgCancel As String = ""
    Dim msgDelete As String = ""
    Dim msgCheckMaterial As String = ""
    ''' <summary>
    ''' Its HasTemplateFeature flag is read only in Page_Load, where 0 hides the
    ''' create-from-template button.
    ''' </summary>
    Dim ReceiveSetting As ClsWebInventory.PropertyValue_Data = New ClsWebInventory.PropertyValue_Data
    ''' <summary>
    ''' Loaded from ProgramPropertyValue in Page_Load. A value of 1 makes DisableButton replace the
    ''' approve and cancel confirms with scripts that always return false, and it is mirrored into
    ''' hdfAuthoizeWindows.
    ''' </summary>
    Private propertyAuthoizeWindows As Integer = 0
    ''' <summary>
    ''' Entry point for every request. It checks authentication, then does the setup that every
    ''' handler relies on: connection, staff context, objInv, captions, number formats and the
    ''' authorize flag. Only on a first (non-postback) load does it fill the dropdowns and dispatch
    ''' on Action. On postbacks, the event handlers that run after Load do the work.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated Then
            ' Registered on every request, before any early exit below, so the save-material
            ' button is prepared whether or not the page later redirects.
            ClsWebInventory.Documents.ClickOnceButton(Me.Page, Me.btnSaveMaterial)
            ' Must run before any database call below, including InventoryDefault and the property
            ' query.
            objCnn = objDB.EstablishConnection()
            ' VB's And evaluates both sides, but IsNumeric(Nothing) is False, so a missing LangID
            ' still takes the redirect branch. Response.Redirect with one argument ends the
            ' response, so no later code in this request runs.
            If Request.QueryString("LangID") IsNot Nothing And IsNumeric(Request.QueryString("LangID")) Then
                langID = Request.QueryString("LangID")
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Request.QueryString("StaffID") IsNot Nothing And IsNumeric(Request.QueryString("StaffID")) Then
                ' The staff number comes from the authenticated identity name; the StaffID query
                ' value only has to be present and numeric to pass this check.
                staffID = User.Identity.Name
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Request.QueryString("StaffRoleID") IsNot Nothing And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = Request.QueryString("StaffRoleID")
            Else
                Response.Redirect("../logout.aspx")
            End If

            ' Example: langID 1, staffID 5, staffRoleID 2 and InvenID 3 give
            ' "&LangID=1&StaffID=5&StaffRoleID=2&InvenID=3". InvenID is copied as the raw query
            ' text.
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID")
            Dim ErrorMessage As String = ""
            Dim InventoryList As List(Of ClsWebInventory.Shop_Data) = New List(Of ClsWebInventory.Shop_Data)
            ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, InventoryList, ErrorMessage)
            ' The raw InvenID text is converted implicitly to Integer. InvId then selects the
            ' inventory in ShopInfo and is passed to the objInv constructor and to ShowVendor.
            InvId = Request.QueryString("InvenID")
            ReceiveSetting = ClsWebInventory.Shops.GetPropertyValue(objDB, objCnn)
            ' A value of 0 for the template feature hides the create-from-template button.
            ' DisableButton may later hide or disable it for other reasons.
            If ReceiveSetting.HasTemplateFeature = 0 Then

                btnCreateDocumentfromTemplate.Style.Add("display", "none")

            End If
            docData = New POSInventoryPOROModule.Document_Data
            ' The constructor receives staffID, InvId and langID, so it has to come after those
            ' are set from the request. Building it earlier would bind the module to the field
            ' defaults.
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
            'Setting language
            Call SetLanguage()

            ' Fills formatObject for this language. CurrencyFormat and MaterialQtyFormat from it
            ' are used for every amount and quantity shown on the page.
            xUtilsFunc.FormatParam(formatObject, langID, objCnn)
            ' All numbers are formatted and dates parsed with en-US, so decimals always use a dot
            ' whatever the server culture is. Example: 1234.5 with a two-decimal format shows as
            ' 1234.50 rather than 1234,50.
            InvC = New Globalization.CultureInfo("en-US")
            Dim dtt As New DataTable
            Try

                ' Any exception from this query is swallowed, which leaves propertyAuthoizeWindows
                ' at its initial 0. No row also gives 0.
                dtt = objDB.List("SELECT * FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=18 AND  KeyID=1", objCnn)
                If dtt.Rows.Count > 0 Then
                    propertyAuthoizeWindows = dtt.Rows(0)("PropertyValue")
                Else
                    propertyAuthoizeWindows = 0
                End If
            Catch ex As Exception
            End Try

            ' Copies the flag to a hidden field so the client side can read it. Only 1 counts as
            ' on; any other stored value becomes 0.
            If propertyAuthoizeWindows = 1 Then
                hdfAuthoizeWindows.Value = 1
            Else
                hdfAuthoizeWindows.Value = 0
            End If

            ' Dropdowns and the Action dispatch run only on the first GET. Postbacks rely on
            ' ViewState for list items and on the event handlers.
            If Not Page.IsPostBack Then

                ' Passing 0 fills every year. Filling must come before SelectedValue, because a
                ' DropDownList rejects a value that is not among its items.
                Call ShowYear(0)
                RdoDocs_DdlYear.SelectedValue = Now.Year
                Call ShowMonth(0)
                RdoDocs_DdlMonth.SelectedValue = Now.Month
                Call ShowDay(0)
                RdoDocs_DdlDay.SelectedValue = Now.Day
                ' Fills the inventory list and selects InvId. It must run before ShowVendor, which
                ' receives ddlInv.SelectedValue.
                Call ShopInfo(0)
                Call ShowVendorGroup()
                ' ShowVendorGroup puts a "-- Select --" item with value 0 first when groups exist,
                ' so on a fresh load the vendor list is normally built for group 0.
                Call ShowVendor(ddlVendorGroup.SelectedValue, ddlInv.SelectedValue)

                ' Action 1 loads the given document, or falls back to the staff's working
                ' document. Action 2 loads a document for line entry and focuses the code box.
                ' Action 3 edits one line and needs ModeEdit. Action 5 creates a document from a
                ' template. Other numeric values, or a non-numeric Action, render nothing further.
                If Request.QueryString("Action") IsNot Nothing Then
                    If IsNumeric(Request.QueryString("Action")) Then
                        If CDbl(Request.QueryString("Action")) = 1 Then
                            ' CDbl of a missing DocumentID yields 0, so Action=1 without a
                            ' document key falls back to CheckDocument.
                            If CDbl(Request.QueryString("DocumentID")) > 0 Then
                                ' The query strings are converted implicitly to the Integer
                                ' parameters. A missing OldDocumentShopID or OldDocumentID becomes
                                ' 0.
                                If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), ErrorMessage) Then
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                Else
                                    ' When loading fails, CheckDocument searches for the staff's
                                    ' working document of type 39. If that document is still
                                    ' incomplete (status 0), CheckDocument cancels it.
                                    Call CheckDocument(staffID, ErrorMessage, False, docData)
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                End If
                            Else
                                Call CheckDocument(staffID, ErrorMessage, False, docData)
                                Call DisableButton(docData)
                                Call ShowReport(docData, FocusControl.Initail)
                            End If

                        ElseIf CDbl(Request.QueryString("Action")) = 2 Then
                            ' Action 2 is the landing state after save, add, update, delete and
                            ' approve. Those handlers redirect here with the document keys.
                            If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), ErrorMessage) Then
                                Call DisableButton(docData)
                                Call ShowReport(docData, FocusControl.Initail)
                                ' In line-edit mode, ShowReport has already placed the line's
                                ' values in the editor, so the code box is focused only when
                                ' adding new lines.
                                If Request.QueryString("ModeEdit") IsNot Nothing Then

                                Else
                                    txtCode.Focus()
                                End If
                            Else
                                msgResponse.Text = ErrorMessage
                                Call CheckDocument(staffID, ErrorMessage, False, docData)
                                Call DisableButton(docData)
                                Call ShowReport(docData, FocusControl.Initail)
                            End If
                        ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                            ' Action 3 without ModeEdit does nothing here. The old-document keys
                            ' are forced to 0, so a failed load sets the hidden fields to 0.
                            If Request.QueryString("ModeEdit") IsNot Nothing Then
                                If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), 0, 0, ErrorMessage) Then
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)

                                Else
                                    msgResponse.Text = ErrorMessage
                                    Call CheckDocument(staffID, ErrorMessage, False, docData)
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                End If
                            End If
                        ElseIf CDbl(Request.QueryString("Action")) = 5 Then
                            ' Action 5 passes the DocumentID and DocumentShopID from the query
                            ' string to the template overload as the template's keys. The new
                            ' document's keys come back in the hidden fields.
                            If CreateNewDocument(Request.QueryString("DocumentID"), Request.QueryString("DocumentShopID"), ErrorMessage) Then
                                ' Redirecting to Action=1 with the freshly created keys lets the
                                ' next request load the document through the Action 1 branch
                                ' above.
                                Response.Redirect("ReceiveFromOrder.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)

                            Else
                                msgResponse.Text = ErrorMessage
                                Call CheckDocument(staffID, ErrorMessage, False, docData)
                                Call DisableButton(docData)
                                Call ShowReport(docData, FocusControl.Initail)
                            End If

                        End If

                    End If
                Else

                    Call CheckDocument(staffID, ErrorMessage, False, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)

                End If


            End If
        Else
            ' An unauthenticated request never reaches any database code.
            Response.Redirect("../logout.aspx")
        End If
    End Sub

#Region "Procedure"

    ''' <summary>
    ''' Loads the captions for page 10003 from Resources\Language02.xml in five groups: buttons,
    ''' header labels, table heads, footer labels and messages. Each group is read by position, so
    ''' the order of entries in the file must match these assignments. Any exception, such as a
    ''' short list, is swallowed, which leaves the rest of the controls with their markup text.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim LangFile As String = "Language02.xml"
            Dim Path As String = Request.PhysicalApplicationPath
            Path = Path + "\Resources\"
            Path = Path + LangFile

            ' The same file path and page id are used for all five groups; only the group number
            ' (second argument) changes.
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10003, 1, -1, langID, Path)
            btnCreateDocument.InnerText = ListLangData(0).Lang
            btnSeachDocument.InnerText = ListLangData(1).Lang
            btnSave.InnerText = ListLangData(2).Lang
            btnAppove.InnerText = ListLangData(3).Lang
            btnCancelDocment.InnerText = ListLangData(4).Lang
            btnPrint.InnerText = ListLangData(5).Lang
            btnSaveMaterial.InnerText = ListLangData(6).Lang
            btnCancelMaterial.InnerText = ListLangData(7).Lang
            btnDelete.InnerText = ListLangData(8).Lang
            btnCreateDocumentfromTemplate.InnerText = ListLangData(9).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10003, 2, -1, langID, Path)
            lb1.Text = ListLangData(0).Lang
            lb2.Text = ListLangData(1).Lang
            lb3.Text = ListLangData(2).Lang
            lb4.Text = ListLangData(3).Lang
            lb5.Text = ListLangData(4).Lang
            lb6.Text = ListLangData(5).Lang
            lb7.Text = ListLangData(6).Lang
            lb8.Text = ListLangData(7).Lang
            ' The header label lt takes index 10, so indexes 8 and 9 of group 2 must exist but are
            ' not shown here.
            lt.Text = ListLangData(10).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10003, 3, -1, langID, Path)
            lh1.Text = ListLangData(0).Lang
            lh2.Text = ListLangData(1).Lang
            lh3.Text = ListLangData(2).Lang
            lh4.Text = ListLangData(3).Lang
            lh5.Text = ListLangData(4).Lang
            lh6.Text = ListLangData(5).Lang
            lh7.Text = ListLangData(6).Lang
            lh8.Text = ListLangData(7).Lang


            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10003, 4, -1, langID, Path)
            lf1.Text = ListLangData(0).Lang
            lf2.Text = ListLangData(1).Lang
            lf3.Text = ListLangData(2).Lang
            lf4.Text = ListLangData(3).Lang
            lf5.Text = ListLangData(4).Lang

            ' These message texts end up inside single-quoted JavaScript in DisableButton and
            ' btnAppove, so their content is part of the generated script.
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10003, 5, -1, langID, Path)
            msgSave = ListLangData(0).Lang
            msgApprove = ListLangData(1).Lang
            msgCancel = ListLangData(2).Lang
            msgDelete = ListLangData(3).Lang
            msgCheckMaterial = ListLangData(4).Lang


        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Records which editor input triggered a refresh. ShowReport and SetMaterialInControl use it
    ''' to move focus to the next input, and ShowReport uses it to decide whether the price box is
    ''' kept or reloaded. Initail (-1) means a plain first render.
    ''' </summary>
    Enum FocusControl
        Initail = -1
        Code = 0
        Amount = 1
        Price = 2
        Unit = 3
        Discount = 4
        isDiscount = 5
        VAT = 6
    End Enum

    ''' <summary>
    ''' Renders the whole document: status, header fields, vendor selection, button visibility, the
    ''' detail table and totals, footer staff names, and the line editor. One detail line, the line
    ''' named by DocDetailID in ModeEdit, is pulled out of the table into the editor. Lines before
    ''' it go into tr1 and lines after it into tr2, so the editor row sits between them in the
    ''' markup.
    ''' </summary>
    Sub ShowReport(ByVal objDocData As POSInventoryPOROModule.Document_Data, actionBy As FocusControl)

        ' Toggles between row1 and row0 classes for striping. The toggle carries across both
        ' tables, so striping stays continuous around the edited line.
        Dim rowGroup As Integer = 0
        ' -1 means no line is in edit mode. Only ModeEdit with a DocDetailID sets a real id below.
        Dim DocDetailIDEdit As Integer = -1
        Dim preClass As String = ""

        'Material Detail Value   
        Dim isGetMaterialDetail As Boolean = False
        Dim materialCode As String = ""
        Dim materialUnitID As Integer = 0
        Dim materialVatType As Integer
        Dim materialAmount As Decimal = 0.0
        Dim materialDiscountAmount As Decimal = 0.0
        Dim materialPricePerUnit As Decimal = 0.0
        Dim materialTotalPrice As Decimal = 0.0
        ' Stays 0 until the edited line is found, then becomes -1. Rows seen while it is 0 go to
        ' snbPreTable, and later rows go to snbPostTable. With no edited line, every row lands in
        ' snbPreTable.
        Dim materialRow As Integer = 0

        'Load StringBuilder
        Dim snbPreTable As Text.StringBuilder
        Dim snbPostTable As Text.StringBuilder
        Dim snbFoot As Text.StringBuilder
        Dim resultText As String = ""
        Dim isMaterialForOpenDiscount As Boolean = False

        ' Discount type 2 means the discount box is a percent. btnSaveMaterial uses the same rule
        ' to fill discountPercent instead of discountAmount.
        If Me.ddlDiscount.SelectedValue = 2 Then
            isMaterialForOpenDiscount = True
        End If

        'Document Status
        If objDocData.DocumentStatus = -1 Then
            lbDocumentStatus.Text = "-"
        Else

            ' Looks up the display text for the status in this language. If no entry matches, the
            ' label keeps its previous text.
            Dim listStatus As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)
            If listStatus.Count > 0 Then
                For it = 0 To listStatus.Count - 1

                    If listStatus(it).Value = objDocData.DocumentStatus Then
                        lbDocumentStatus.Text = listStatus(it).Text
                        Exit For
                    End If
                Next
            End If
        End If


        ' For a saved document, the date lists are rebuilt to hold only the document's own year,
        ' month and day, and the inventory list is re-filled and set to the document's shop, so
        ' those fields cannot be changed.
        If objDocData.DocumentStatus > 0 Then

            Call ShopInfo(objDocData.DocumentShopID)
            Call ShowYear(objDocData.DocumentDate.Year)
            Call ShowMonth(objDocData.DocumentDate.Month)
            Call ShowDay(objDocData.DocumentDate.Day)

            Me.ddlInv.SelectedValue = objDocData.DocumentShopID

        End If
        lbDocumentName.Text = objDocData.DocumentTypeName
        lbDocumentNumber.Text = objDocData.DocumentNumber


        ' Date.MinValue marks a document with no date yet, which shows as today.
        If objDocData.DocumentDate = Date.MinValue Then
            RdoDocs_DdlDay.SelectedValue = Now.Day
            RdoDocs_DdlMonth.SelectedValue = Now.Month
            RdoDocs_DdlYear.SelectedValue = Now.Year

        Else

            RdoDocs_DdlDay.SelectedValue = objDocData.DocumentDate.Day
            RdoDocs_DdlMonth.SelectedValue = objDocData.DocumentDate.Month
            RdoDocs_DdlYear.SelectedValue = objDocData.DocumentDate.Year

        End If

        Me.txtInvoice.Text = objDocData.InvoiceRef
        Me.txtNote.Text = objDocData.DocumentNote


        ' A vendorGroupID in the query string overrides the vendor stored on the document. The
        ' vendor list is rebuilt for that group before vendorID is selected, because the selected
        ' value must already exist in the list.
        If Not Request.QueryString("vendorGroupID") Is Nothing Then
            ddlVendorGroup.SelectedValue = Request.QueryString("vendorGroupID")
            ShowVendor(Request.QueryString("vendorGroupID"), InvId)

            ddlVendor.SelectedValue = Request.QueryString("vendorID")
        Else
            If objDocData.VendorGroupID > 0 Then

                ddlVendorGroup.SelectedValue = objDocData.VendorGroupID
                ShowVendor(objDocData.VendorGroupID, InvId)

                Me.ddlVendor.SelectedValue = objDocData.VendorID

            End If
        End If

        ' Action 2 adds lines (save and delete shown). Action 3 edits one line (save and
        ' cancel-edit shown, delete hidden). Any other Action behaves like 2. Without an Action,
        ' the markup defaults stay.
        If Request.QueryString("Action") IsNot Nothing Then
            If CDbl(Request.QueryString("Action")) = 2 Then
                Me.btnSaveMaterial.Visible = True
                Me.btnDelete.Visible = True
                Me.btnCancelMaterial.Visible = False
            ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                Me.btnSaveMaterial.Visible = True
                Me.btnDelete.Visible = False
                Me.btnCancelMaterial.Visible = True
            Else
                Me.btnSaveMaterial.Visible = True
                Me.btnDelete.Visible = True
                Me.btnCancelMaterial.Visible = False
            End If
        End If


        ' Emits the select-all checkbox markup; its chks_11 class is the hook for client script.
        chk.InnerHtml = " <input type=""checkbox"" id=""chks_11"" type=""checkbox"" class=""chks_11"">"
        ' Builds the material-search button as raw HTML. It opens SearchMaterials.aspx in a popup
        ' with the current Action, the document keys and pms_url. The runat text inside InnerHtml
        ' is plain markup and creates no server control.
        Me.bts.InnerHtml = "<button id=""btnSearchMaterial"" type=""button"" runat=""server"" style=""width: 100%;"" onclick=""JavaScript: newWindow = window.open( '../Inventory/SearchMaterials.aspx?Action=" & Request.QueryString("Action") & "&RequestFormID=ReceiveFromOrder&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">...</button>"

        snbPreTable = New Text.StringBuilder
        snbPostTable = New Text.StringBuilder
        snbFoot = New Text.StringBuilder

        ' Delete is disabled when the document has no lines.
        If objDocData.DocDetailList.Count > 0 Then
            Me.btnDelete.Disabled = False
        Else
            Me.btnDelete.Disabled = True
        End If

        ' With no lines, the table strings stay empty and the editor is handled by the else branch
        ' after the footer.
        If objDocData.DocDetailList.Count > 0 Then
            ' A material picked in the search popup (selMaterial) on a first render leaves no line
            ' in edit mode. On refreshes triggered by an editor input, or without selMaterial,
            ' ModeEdit chooses the line by DocDetailID.
            If Not Request.QueryString("selMaterial") Is Nothing Then
                Select Case actionBy
                    Case FocusControl.Initail
                        DocDetailIDEdit = -1
                    Case Else
                        If Not Request.QueryString("ModeEdit") Is Nothing Then
                            DocDetailIDEdit = Request.QueryString("DocDetailID")
                        End If
                End Select
            Else
                If Not Request.QueryString("ModeEdit") Is Nothing Then
                    DocDetailIDEdit = Request.QueryString("DocDetailID")
                End If
            End If


            ' One pass over DocDetailList does three jobs: it pulls the edited line into the
            ' editor variables, renders the other lines, and decides which table each line goes
            ' to.
            For i = 0 To objDocData.DocDetailList.Count - 1

                ' The matched line is not rendered in either table. Its values are loaded into the
                ' editor variables instead.
                If DocDetailIDEdit = objDocData.DocDetailList(i).DocDetailID Then

                    isGetMaterialDetail = True
                    materialCode = objDocData.DocDetailList(i).MaterialCode
                    materialUnitID = objDocData.DocDetailList(i).UnitID
                    materialVatType = objDocData.DocDetailList(i).MaterialVATType
                    materialAmount = objDocData.DocDetailList(i).Amount
                    materialPricePerUnit = objDocData.DocDetailList(i).PricePerUnit

                    ' A discount amount wins over a percent. Example: DiscountAmount 0 and
                    ' DiscountPercent 10 give 10 in the box with type 2 (percent). When both are
                    ' 0, the discount type is left unchanged and the box shows 0.
                    If objDocData.DocDetailList(i).DiscountAmount > 0 Then

                        materialDiscountAmount = objDocData.DocDetailList(i).DiscountAmount
                        Me.ddlDiscount.SelectedValue = 1

                    ElseIf objDocData.DocDetailList(i).DiscountPercent > 0 Then

                        materialDiscountAmount = objDocData.DocDetailList(i).DiscountPercent
                        Me.ddlDiscount.SelectedValue = 2

                    End If


                    materialTotalPrice = objDocData.DocDetailList(i).MaterialNetPrice
                    materialRow = -1
                    ' Stores the line's list position, not its DocDetailID. btnSaveMaterial passes
                    ' this index to UpdateMaterialInDocDetial.
                    Me.hdfIndexList.Value = i
                    ' Recomputed because the discount type may have just been changed from the
                    ' line's stored discount.
                    isMaterialForOpenDiscount = (Me.ddlDiscount.SelectedValue = 2)
                Else
                    ' materialRow is -1 only after the edited line has passed.
                    If materialRow > -1 Then
                        If rowGroup = 0 Then
                            snbPreTable.Append("<tr class=""row1""" & preClass & ">")
                            rowGroup = 1
                        Else
                            snbPreTable.Append("<tr class=""row0""" & preClass & ">")
                            rowGroup = 0
                        End If

                        ' Row number is the position in DocDetailList plus one, so numbering stays
                        ' continuous across both tables and skips the edited line.
                        snbPreTable.Append("<td style=""text-align:center;"">" & i + 1 & "</td>")
                        ' All line checkboxes share the name chk and carry the DocDetailID. The
                        ' browser posts the ticked ones as one comma-joined value, which btnDelete
                        ' splits.
                        snbPreTable.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & objDocData.DocDetailList(i).DocDetailID & """></td>")
                        ' Only a status-1 (created) document gets edit links, which reopen the
                        ' page with Action=3, ModeEdit=1 and the line's DocDetailID.
                        If objDocData.DocumentStatus = 1 Then
                            snbPreTable.Append("<td style=""text-align:left;""><a href=""ReceiveFromOrder.aspx?Action=3&ModeEdit=1&DocDetailID=" & objDocData.DocDetailList(i).DocDetailID & "&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" & objDocData.DocDetailList(i).MaterialCode & "</a></td>")
                        Else
                            snbPreTable.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).MaterialCode & "</td>")
                        End If

                        snbPreTable.Append(" <td style=""text-align:left;"">" & objDocData.DocDetailList(i).MaterialName & "</td>")
                        snbPreTable.Append("<td style=""text-align:center;"">" & (objDocData.DocDetailList(i).Amount).ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        snbPreTable.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).UnitName & "</td>")
                        snbPreTable.Append("<td style=""text-align:right;"">" & (objDocData.DocDetailList(i).PricePerUnit).ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        snbPreTable.Append("<td style=""text-align:right;"">" & (objDocData.DocDetailList(i).MaterialDiscount).ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        ' VAT type 0 shows N, 1 shows E and 2 shows V. Any other type adds no cell
                        ' for this column.
                        Select Case objDocData.DocDetailList(i).MaterialVATType
                            Case 0
                                snbPreTable.Append("<td style=""text-align:center;"">N</td>")
                            Case 1
                                snbPreTable.Append("<td style=""text-align:center;"">E</td>")
                            Case 2
                                snbPreTable.Append("<td style=""text-align:center;"">V</td>")
                        End Select

                        ' For VAT type 2, the line total shown is net plus VAT. Example: net 100
                        ' and VAT 7 display 107 in CurrencyFormat. Other types show the net price
                        ' alone.
                        If objDocData.DocDetailList(i).MaterialVATType = 2 Then
                            snbPreTable.Append("<td style=""text-align:right;"">" & (objDocData.DocDetailList(i).MaterialVAT + objDocData.DocDetailList(i).MaterialNetPrice).ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        Else
                            snbPreTable.Append("<td style=""text-align:right;"">" & objDocData.DocDetailList(i).MaterialNetPrice.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        End If
                        snbPreTable.Append("<td>")

                        snbPreTable.Append("</td>")
                        snbPreTable.Append("</tr>")
                    Else
                        If rowGroup = 0 Then
                            snbPostTable.Append("<tr class=""row1""" & preClass & ">")
                            rowGroup = 1
                        Else
                            snbPostTable.Append("<tr class=""row0""" & preClass & ">")
                            rowGroup = 0
                        End If

                        snbPostTable.Append("<td style=""text-align:center;"">" & i + 1 & "</td>")
                        snbPostTable.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & objDocData.DocDetailList(i).DocDetailID & """></td>")
                        If objDocData.DocumentStatus = 1 Then
                            snbPostTable.Append("<td style=""text-align:left;""><a href=""ReceiveFromOrder.aspx?Action=3&ModeEdit=1&DocDetailID=" & objDocData.DocDetailList(i).DocDetailID & "&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" & objDocData.DocDetailList(i).MaterialCode & "</a></td>")
                        Else
                            snbPostTable.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).MaterialCode & "</td>")
                        End If

                        snbPostTable.Append(" <td style=""text-align:left;"">" & objDocData.DocDetailList(i).MaterialName & "</td>")
                        snbPostTable.Append("<td style=""text-align:center;"">" & (objDocData.DocDetailList(i).Amount).ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        snbPostTable.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).UnitName & "</td>")
                        snbPostTable.Append("<td style=""text-align:right;"">" & (objDocData.DocDetailList(i).PricePerUnit).ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        snbPostTable.Append("<td style=""text-align:right;"">" & (objDocData.DocDetailList(i).MaterialDiscount).ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        Select Case objDocData.DocDetailList(i).MaterialVATType
                            Case 0
                                snbPostTable.Append("<td style=""text-align:center;"">N</td>")
                            Case 1
                                snbPostTable.Append("<td style=""text-align:center;"">E</td>")
                            Case 2
                                snbPostTable.Append("<td style=""text-align:center;"">V</td>")
                        End Select
                        If objDocData.DocDetailList(i).MaterialVATType = 2 Then
                            snbPostTable.Append("<td style=""text-align:right;"">" & (objDocData.DocDetailList(i).MaterialVAT + objDocData.DocDetailList(i).MaterialNetPrice).ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        Else
                            snbPostTable.Append("<td style=""text-align:right;"">" & objDocData.DocDetailList(i).MaterialNetPrice.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        End If
                        snbPostTable.Append("<td>")

                        snbPostTable.Append("</td>")
                        snbPostTable.Append("</tr>")
                    End If
                End If
            Next
        End If

        ' Totals come from DocSummary only for statuses 1 and above. Lower statuses keep whatever
        ' the labels already hold.
        If objDocData.DocumentStatus >= 1 Then
            lbSubTotal.Text = objDocData.DocSummary.SubTotal.ToString(formatObject.CurrencyFormat, InvC)
            lbDiscount.Text = objDocData.DocSummary.Discount.ToString(formatObject.CurrencyFormat, InvC)
            lbNetPrice.Text = objDocData.DocSummary.NetPrice.ToString(formatObject.CurrencyFormat, InvC)
            lbTotalVAT.Text = objDocData.DocSummary.TotalVAT.ToString(formatObject.CurrencyFormat, InvC)
            lbGrandTotal.Text = objDocData.DocSummary.GrandTotal.ToString(formatObject.CurrencyFormat, InvC)
        End If

        ' The footer spans 11 columns and lists who created, updated, approved and cancelled the
        ' document. Each name is a separate lookup through StaffInfo.
        snbFoot.Append("<tfoot>")
        snbFoot.Append("<tr style=""height:25px;"">")
        snbFoot.Append("<td colspan=""11"">")
        snbFoot.Append("<div class=""pagination"">")

        If objDocData.InsertStaffID > 0 Then
            snbFoot.Append("<span style=""font-weight : bold;"">Created by: </span><span>" & StaffInfo(objDocData.InsertStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.UpdateStaffID > 0 Then
            snbFoot.Append("<span style=""font-weight : bold;"">Updated by: </span><span>" & StaffInfo(objDocData.UpdateStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.ApproveDocStaffID > 0 Then
            snbFoot.Append("<span style=""font-weight : bold;"">Approve by: </span><span>" & StaffInfo(objDocData.ApproveDocStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If objDocData.CancelStaffID > 0 Then
            snbFoot.Append("<span style=""font-weight : bold;"">Cancel by: </span><span>" & StaffInfo(objDocData.CancelStaffID) & "</span> &nbsp;&nbsp;")
        End If

        snbFoot.Append("</div>")
        snbFoot.Append("</td>")
        snbFoot.Append("</tr>")

        snbFoot.Append("</tfoot>")
        ' Reads the page-level docData rather than the objDocData parameter. The editor row is
        ' hidden unless that document's status is 1.
        If docData.DocumentStatus <> 1 Then
            Me.trEdit.Style.Add("display", "none")
        End If

        ' The table rows go into Label text as raw HTML. Material code, name and unit name are
        ' concatenated without encoding.
        Me.tr1.Text = snbPreTable.ToString
        Me.tr2.Text = snbPostTable.ToString

        Me.ft.Text = snbFoot.ToString
        ' Fills the editor for the line in edit mode. The material is searched again by code to
        ' get its name and ID, the unit list is rebuilt with the line's unit selected, and the
        ' total is recalculated.
        If isGetMaterialDetail Then

            Dim searchDetail As List(Of POSInventoryPOROModule.ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, materialCode, resultText)
            If searchDetail.Count > 0 Then
                Me.btnSaveMaterial.Disabled = False
                Me.txtCode.Text = materialCode
                Me.txtAmount.Text = materialAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                Me.lbMaterialName.Text = searchDetail(0).MaterialName
                Me.lbMaterialName.ForeColor = System.Drawing.Color.Black

                Me.txtDiscount.Text = materialDiscountAmount.ToString(formatObject.CurrencyFormat, InvC)

                ' Passing the line's unit makes UnitName select it and, when it matches, overwrite
                ' the price box with that unit's DefaultPrice. This happens before the branch
                ' below reads the box.
                Call UnitName(docData, FocusControl.Price, DocDetailIDEdit, searchDetail(0).MaterialID, materialUnitID, Request.QueryString("DocumentShopID"))
                Me.txtDiscount.Text = materialDiscountAmount.ToString(formatObject.CurrencyFormat, InvC)
                Me.ddlVAT.SelectedValue = materialVatType
                ' For refreshes triggered by amount, price, discount or VAT, the price is read
                ' from the box as it stands after UnitName. For any other trigger, the line's
                ' stored PricePerUnit is written back to the box. CDec throws on non-numeric text.
                Select Case actionBy
                    Case FocusControl.Amount, FocusControl.Price, FocusControl.Discount, FocusControl.VAT
                        materialPricePerUnit = CDec(Me.txtPricePerUnit.Text)
                        materialTotalPrice = objInv.CalculateMaterialTotalPrice(materialAmount, materialPricePerUnit, materialDiscountAmount, isMaterialForOpenDiscount, materialVatType)
                    Case Else
                        Me.txtPricePerUnit.Text = materialPricePerUnit
                        materialTotalPrice = objInv.CalculateMaterialTotalPrice(materialAmount, materialPricePerUnit, materialDiscountAmount, isMaterialForOpenDiscount, materialVatType)
                End Select
                Me.lbTotal.Text = materialTotalPrice.ToString(formatObject.CurrencyFormat, InvC)

            End If
            ' Focus moves along the editor in this order: amount to price, price to discount,
            ' discount to discount type, discount type to VAT, VAT to save. A unit change goes to
            ' discount.
            Select Case actionBy

                Case FocusControl.Amount

                    Me.txtPricePerUnit.Focus()
                Case FocusControl.Price

                    Me.txtDiscount.Focus()
                Case FocusControl.Discount

                    Me.ddlDiscount.Focus()
                Case FocusControl.isDiscount

                    Me.ddlVAT.Focus()
                Case FocusControl.VAT
                    If Request.QueryString("Action") IsNot Nothing Then
                        If CDbl(Request.QueryString("Action")) = 2 Then
                            Me.btnSaveMaterial.Focus()
                        ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                            Me.btnSaveMaterial.Focus()
                        End If
                    End If

                Case FocusControl.Unit

                    Me.txtDiscount.Focus()
            End Select
        Else
            ' A material chosen in the search popup (selMaterial with MaterialCode) on a first
            ' render is loaded into an empty editor. Its quantity comes from AddAmount, its
            ' discount is zero, and its price comes from the default unit chosen by UnitName.
            If Not Request.QueryString("selMaterial") Is Nothing And actionBy = FocusControl.Initail Then
                Dim searchDetail As List(Of POSInventoryPOROModule.ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, Request.QueryString("MaterialCode"), resultText)

                If searchDetail.Count > 0 Then

                    Me.btnSaveMaterial.Disabled = False
                    Me.txtCode.Text = Request.QueryString("MaterialCode")
                    Me.lbMaterialName.Text = searchDetail(0).MaterialName
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Black
                    Me.txtAmount.Text = searchDetail(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    Me.txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    Me.ddlVAT.SelectedValue = searchDetail(0).MaterialTaxType
                    ' A unit id of -1 makes UnitName select the unit flagged IsDefault. The price
                    ' box is filled from that unit's DefaultPrice.
                    Call UnitName(docData, FocusControl.Code, DocDetailIDEdit, searchDetail(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                    ' Each box is parsed only if numeric. A box that is not numeric leaves its
                    ' variable at 0 in the total calculation.
                    If IsNumeric(txtAmount.Text) Then

                        materialAmount = CDec(txtAmount.Text)

                    End If

                    If IsNumeric(txtPricePerUnit.Text) Then

                        materialPricePerUnit = CDec(txtPricePerUnit.Text)

                    End If
                    If IsNumeric(txtDiscount.Text) Then


                        materialDiscountAmount = CDec(txtDiscount.Text)

                    End If
                    Me.ddlVAT.SelectedValue = searchDetail(0).MaterialTaxType


                    materialTotalPrice = objInv.CalculateMaterialTotalPrice(materialAmount, materialPricePerUnit, materialDiscountAmount, isMaterialForOpenDiscount, searchDetail(0).MaterialTaxType)
                    Me.lbTotal.Text = materialTotalPrice.ToString(formatObject.CurrencyFormat, InvC)

                Else

                    ' An unknown code disables saving, shows "No Data" in red, clears the unit
                    ' list to the "--" placeholder and zeroes the amount, discount and price
                    ' boxes.
                    Me.btnSaveMaterial.Disabled = True
                    Me.lbMaterialName.Text = "No Data"
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Red
                    Me.txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)

                    Me.txtCode.Focus()
                    Me.txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    Call UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                    Me.lbTotal.Text = ""
                    Me.txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    Me.txtPricePerUnit.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)

                End If

            Else
                ' Without a picked material, only focus is moved, following the same order as
                ' above.
                Select Case actionBy

                    Case FocusControl.Amount

                        Me.txtPricePerUnit.Focus()
                    Case FocusControl.Price

                        Me.txtDiscount.Focus()
                    Case FocusControl.Discount

                        Me.ddlDiscount.Focus()
                    Case FocusControl.isDiscount

                        Me.ddlVAT.Focus()
                    Case FocusControl.VAT
                        If Request.QueryString("Action") IsNot Nothing Then
                            If CDbl(Request.QueryString("Action")) = 2 Then
                                Me.btnSaveMaterial.Focus()
                            ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                                Me.btnSaveMaterial.Focus()
                            End If
                        End If

                    Case FocusControl.Unit

                        Me.txtDiscount.Focus()
                End Select
            End If

        End If


    End Sub

    ''' <summary>
    ''' Fills the year list. With 0 it lists every year from DropDownListDate.Year(langID, 3). With
    ''' a year, it lists only the matching entry, which locks the field to that value. A year
    ''' missing from the source leaves the list empty.
    ''' </summary>
    Sub ShowYear(ByVal selYear As Integer)
        RdoDocs_DdlYear.Items.Clear()
        Dim YearList As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, 3)

        Dim listItem As ListItem
        If YearList.Count > 0 Then
            ' Items.Clear above means the list always ends with exactly what this call adds.
            If selYear = 0 Then

                For y = 0 To YearList.Count - 1
                    listItem = New ListItem
                    listItem.Text = YearList(y).Text
                    listItem.Value = YearList(y).Value
                    RdoDocs_DdlYear.Items.Add(listItem)
                Next
            Else
                ' Exit For stops at the first matching value, so at most one item is added.
                For itemSelect = 0 To YearList.Count - 1
                    If selYear = YearList(itemSelect).Value Then
                        listItem = New ListItem
                        listItem.Text = YearList(itemSelect).Text
                        listItem.Value = YearList(itemSelect).Value
                        RdoDocs_DdlYear.Items.Add(listItem)
                        Exit For
                    End If
                Next

            End If

        End If
    End Sub
    ''' <summary>
    ''' Same two modes as ShowYear for months: 0 lists all months for the language, and a month
    ''' number lists only that one.
    ''' </summary>
    Sub ShowMonth(ByVal selMonth As Integer)

        RdoDocs_DdlMonth.Items.Clear()
        Dim MonthList As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)

        Dim listItem As ListItem
        If MonthList.Count > 0 Then
            If selMonth = 0 Then

                For m = 0 To MonthList.Count - 1
                    listItem = New ListItem
                    listItem.Text = MonthList(m).Text
                    listItem.Value = MonthList(m).Value
                    RdoDocs_DdlMonth.Items.Add(listItem)
                Next

            Else

                For itemSelect = 0 To MonthList.Count - 1
                    If selMonth = MonthList(itemSelect).Value Then
                        listItem = New ListItem
                        listItem.Text = MonthList(itemSelect).Text
                        listItem.Value = MonthList(itemSelect).Value
                        RdoDocs_DdlMonth.Items.Add(listItem)
                        Exit For
                    End If
                Next

            End If

        End If
    End Sub
    ''' <summary>
    ''' Same two modes as ShowYear for days: 0 lists every day, and a day number lists only that
    ''' one. Day and month are independent lists, so impossible combinations are caught only by the
    ''' date parse in btnSave.
    ''' </summary>
    Sub ShowDay(ByVal selDay As Integer)
        RdoDocs_DdlDay.Items.Clear()
        Dim DayList As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)
        Dim listItem As ListItem
        If DayList.Count > 0 Then
            If selDay = 0 Then

                For m = 0 To DayList.Count - 1
                    listItem = New ListItem
                    listItem.Text = DayList(m).Text
                    listItem.Value = DayList(m).Value
                    RdoDocs_DdlDay.Items.Add(listItem)
                Next
            Else

                For itemSelect = 0 To DayList.Count - 1
                    If selDay = DayList(itemSelect).Value Then
                        listItem = New ListItem
                        listItem.Text = DayList(itemSelect).Text
                        listItem.Value = DayList(itemSelect).Value
                        RdoDocs_DdlDay.Items.Add(listItem)
                        Exit For
                    End If

                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Fills the inventory list from ListInventoryName for this role and document type 39. If that
    ''' returns nothing, it falls back to GetInventoryView for InvId. In both cases it then selects
    ''' InvId, which must be among the listed values because DropDownList throws
    ''' ArgumentOutOfRangeException otherwise.
    ''' </summary>
    Sub ShopInfo(ByVal selShop As Integer)
        Dim listStockInfo As List(Of ClsWebInventory.Shop_Data) = New List(Of ClsWebInventory.Shop_Data)
        Dim ListInventory As List(Of POSInventoryPOROModule.ListInventory_Data) = New List(Of POSInventoryPOROModule.ListInventory_Data)
        Dim errorMessage As String = ""
        ' Failures are reported only through errorMessage, which is not displayed. An empty result
        ' takes the fallback branch.
        objInv.ListInventoryName(staffRoleID, 39, ListInventory, errorMessage)
        If ListInventory.Count > 0 Then
            Me.ddlInv.Items.Clear()

            ' Items were cleared on the line above, so this check always passes and the loop
            ' rebuilds the list.
            If Me.ddlInv.Items.Count = 0 Then

                For ns = 0 To ListInventory.Count - 1
                    Me.ddlInv.Items.Insert(ns, ListInventory(ns).InventoryName)
                    Me.ddlInv.Items(ns).Value = ListInventory(ns).InventoryID

                Next

            End If
        Else
            ' Fallback list keyed by ProductLevelID, with ProductLevelName as text.
            listStockInfo = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
            Me.ddlInv.Items.Clear()


            If Me.ddlInv.Items.Count = 0 Then

                For ns = 0 To listStockInfo.Count - 1
                    Me.ddlInv.Items.Insert(ns, listStockInfo(ns).ProductLevelName)
                    Me.ddlInv.Items(ns).Value = listStockInfo(ns).ProductLevelID

                Next

            End If
        End If


        ' Skipped when both sources return nothing, which leaves an empty list.
        If Me.ddlInv.Items.Count > 0 Then
            Me.ddlInv.SelectedValue = InvId
        End If
    End Sub

    ''' <summary>
    ''' Appends vendor groups without clearing the list first. It is called only on the first load,
    ''' and ViewState keeps the items on postbacks, so another call would duplicate them.
    ''' </summary>
    Sub ShowVendorGroup()

        Dim item As ListItem
        Dim sqlVendorGroup As String
        Dim objListVendorGroup As List(Of POSInventoryPOROModule.ListVendorGroup_Data) = New List(Of POSInventoryPOROModule.ListVendorGroup_Data)
        sqlVendorGroup = ""

        ' A false return, as well as an empty list, leaves a single "-- No Data --" item with
        ' value 0.
        If objInv.Vendor_ListVendorGroup(objListVendorGroup, sqlVendorGroup) Then
            If objListVendorGroup.Count > 0 Then

                For i = 0 To objListVendorGroup.Count - 1
                    item = New ListItem
                    item.Text = objListVendorGroup(i).VendorGroupName
                    item.Value = objListVendorGroup(i).VendorGroupID
                    ddlVendorGroup.Items.Add(item)
                Next

                ' The "-- Select --" item with value 0 is inserted at the top after the groups are
                ' added, so a fresh list selects group 0.
                ddlVendorGroup.Items.Insert(0, "-- Select --")
                ddlVendorGroup.Items(0).Value = "0"
            Else
                item = New ListItem
                item.Text = "-- No Data --"
                item.Value = "0"
                ddlVendorGroup.Items.Add(item)
            End If
        Else
            item = New ListItem
            item.Text = "-- No Data --"
            item.Value = "0"
            ddlVendorGroup.Items.Add(item)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the vendor list for a group. The shop passed in is replaced by the group's own
    ''' shopid from the vendorgroup table, or by 1 when that group row is missing. Example: group 4
    ''' stored with shop 2 lists Vendor_ListVendor(4, 2, ...) regardless of the second argument.
    ''' </summary>
    Sub ShowVendor(ByVal vendorGroupID As Integer, ByVal vendorShop As Integer)

        Dim item As ListItem
        Dim sqlVendor As String
        Dim objVendors As List(Of POSInventoryPOROModule.ListVendorDetail_Data) = New List(Of POSInventoryPOROModule.ListVendorDetail_Data)

        sqlVendor = ""
        Me.ddlVendor.Items.Clear()
        Dim dtVendorGroup As New DataTable
        ' vendorGroupID is an Integer, so only digits reach this SQL text.
        dtVendorGroup = objDB.List("select * from vendorgroup where vendorgroupid=" & vendorGroupID, objCnn)
        If dtVendorGroup.Rows.Count > 0 Then
            vendorShop = dtVendorGroup.Rows(0)("shopid")
        Else
            vendorShop = 1
        End If

        ' Every path ends with a "-- Select --" item of value 0, either as the first of several
        ' items or as the only one. Callers can therefore always set SelectedValue to "0".
        If objInv.Vendor_ListVendor(vendorGroupID, vendorShop, objVendors, sqlVendor) Then
            If objVendors.Count > 0 Then

                For i = 0 To objVendors.Count - 1
                    item = New ListItem
                    item.Text = objVendors(i).VendorName
                    item.Value = objVendors(i).VendorID
                    ddlVendor.Items.Add(item)
                Next
                ddlVendor.Items.Insert(0, "-- Select --")
                ddlVendor.Items(0).Value = "0"
            Else
                item = New ListItem
                item.Text = "-- Select --"
                item.Value = "0"
                ddlVendor.Items.Add(item)
            End If
        Else

            item = New ListItem
            item.Text = "-- Select --"
            item.Value = "0"
            ddlVendor.Items.Add(item)
        End If

    End Sub
    ''' <summary>
    ''' Sets the header buttons from the document status. First it attaches confirm prompts, then it
    ''' enables, disables, shows or hides buttons and locks inputs for statuses 0, -1, 1, and
    ''' 2/3/4/99. Any other status leaves the markup defaults apart from the onclick scripts.
    ''' </summary>
    Sub DisableButton(ByVal docData As POSInventoryPOROModule.Document_Data)
        ' The confirm text is inserted inside a single-quoted JavaScript string, so the caption
        ' text becomes part of the script.
        btnSave.Attributes("onclick") = "if (! confirm('" & msgSave & "')) return false;"
        btnDelete.Attributes("onclick") = "if (! confirm('" & msgDelete & "')) return false;"
        ' When the authorize flag is 1, approve and cancel clicks are stopped by the returned
        ' false and their server events do not fire from a plain click.
        If propertyAuthoizeWindows = 0 Then

            btnAppove.Attributes("onclick") = "if (! confirm('" & msgApprove & "')) return false;"
            btnCancelDocment.Attributes("onclick") = "if (! confirm('" & msgCancel & "')) return false;"
        Else
            btnAppove.Attributes("onclick") = "return false;"
            btnCancelDocment.Attributes("onclick") = "return false;"
        End If

        Select Case docData.DocumentStatus

            ' Status 0 (incomplete): saving and cancelling are allowed. Creating, searching,
            ' approving, printing, uploading and template creation are hidden.
            Case 0 'Incomplete

                btnCreateDocument.Disabled = True
                btnSeachDocument.Disabled = True
                btnSave.Disabled = False
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = True
                Me.btnUpload.Style.Add("display", "none")
                FileUpload1.Style.Add("display", "none")
                Me.btnCreateDocument.Style.Add("display", "none")
                Me.btnSeachDocument.Style.Add("display", "none")
                Me.btnAppove.Style.Add("display", "none")
                Me.btnPrint.Style.Add("display", "none")
                Me.btnCreateDocumentfromTemplate.Style.Add("display", "none")

                Me.btnCreateDocumentfromTemplate.Disabled = True
                Me.btnSearchVendor.Style.Add("display", "")

            ' Status -1 (nothing inserted yet): creation is offered only to staff allowed by
            ' StaffCanPODocument. All header inputs are locked, and every button except create,
            ' search and template is hidden.
            Case -1 ' new document not insert data

                If objInv.StaffCanPODocument Then
                    btnCreateDocument.Disabled = False
                Else
                    btnCreateDocument.Disabled = True
                End If
                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = True
                btnPrint.Disabled = True

                Me.btnCreateDocumentfromTemplate.Disabled = False
                ''Condition of control
                ddlInv.Enabled = False
                RdoDocs_DdlDay.Enabled = False
                RdoDocs_DdlMonth.Enabled = False
                RdoDocs_DdlYear.Enabled = False
                ddlVendorGroup.Enabled = False
                ddlVendor.Enabled = False
                txtInvoice.ReadOnly = True
                txtInvoice.ReadOnly = True
                txtNote.ReadOnly = True
                Me.btnUpload.Style.Add("display", "none")
                FileUpload1.Style.Add("display", "none")
                Me.btnSave.Style.Add("display", "none")
                Me.btnAppove.Style.Add("display", "none")
                Me.btnCancelDocment.Style.Add("display", "none")
                Me.btnPrint.Style.Add("display", "none")
                Me.btnSearchVendor.Style.Add("display", "none")

            ' Status 1 (created): saving and printing are allowed. Approve and cancel depend on
            ' the staff's permissions, the inventory cannot change, and vendor search and file
            ' upload are shown.
            Case 1 ' created
                btnCreateDocument.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = False
                If objInv.StaffCanApproveDocument Then
                    btnAppove.Disabled = False
                Else
                    btnAppove.Disabled = True
                End If
                If objInv.StaffCanCancelDocument Then
                    btnCancelDocment.Disabled = False
                Else
                    btnCancelDocment.Disabled = True
                End If

                btnPrint.Disabled = False
                btnPrint.Style.Add("display", "")
                Me.btnCreateDocumentfromTemplate.Disabled = False
                ''Condition of control
                ddlInv.Enabled = False
                Me.btnSearchVendor.Style.Add("display", "")
                Me.btnUpload.Style.Add("display", "")
                FileUpload1.Style.Add("display", "")
            ' Statuses 2, 3, 4 and 99 are read-only. Save and approve are hidden, inventory and
            ' vendor are locked, and cancel still depends on permission.
            Case 2, 3, 4, 99
                ddlInv.Enabled = False
                ddlVendor.Enabled = False
                ddlVendorGroup.Enabled = False
                btnCreateDocument.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnPrint.Disabled = False
                Me.btnCreateDocumentfromTemplate.Disabled = False
                Me.btnSave.Style.Add("display", "none")
                Me.btnAppove.Style.Add("display", "none")
                If objInv.StaffCanCancelDocument Then
                    btnCancelDocment.Disabled = False
                Else
                    btnCancelDocment.Disabled = True
                End If
                Me.btnSearchVendor.Style.Add("display", "none")
        End Select

    End Sub

    ''' <summary>
    ''' Fills ddlUnit with the units allowed for a material on this document and picks one. A
    ''' non-negative selUnitID selects that unit; -1 selects the unit flagged IsDefault. When a unit
    ''' is picked, its DefaultPrice goes into the price box. The material, unit and line ids are
    ''' then kept in hidden fields for btnSaveMaterial and ddlUnit_SelectedIndexChanged.
    ''' </summary>
    Sub UnitName(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal actionby As FocusControl, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal selUnitID As Integer, ByVal ShopID As Integer)

        Dim sqlUnit As String = ""
        Dim objListUnitOfMaterial As List(Of POSInventoryPOROModule.MaterialUnitForDocDetail_Data) = New List(Of POSInventoryPOROModule.MaterialUnitForDocDetail_Data)
        Dim item As ListItem

        Dim ErrorMessage As String = ""

        ' The list is rebuilt from scratch on every call, so the previous selection is lost unless
        ' selUnitID names it again.
        Me.ddlUnit.Items.Clear()
        Dim defaultUnitID As Integer = 0
        Dim defaultUnitPrice As Decimal = 0.0


        ''search unit
        objListUnitOfMaterial = objInv.GetMaterialUnitNameForAddUpdateDocDetail(docData, editDocDetailID, materialID, False, ShopID)

        ' Units come from GetMaterialUnitNameForAddUpdateDocDetail for the edited line, or for a
        ' new line when editDocDetailID is -1.
        If objListUnitOfMaterial.Count > 0 Then

            For i = 0 To objListUnitOfMaterial.Count - 1
                item = New ListItem
                item.Text = objListUnitOfMaterial(i).UnitLargeName
                item.Value = objListUnitOfMaterial(i).UnitLargeID
                Me.ddlUnit.Items.Add(item)

                ' If several units match, the last one wins. Example: units (3, default, 12.5) and
                ' (5, 150) with selUnitID -1 select 3 and put 12.5 in CurrencyFormat into the
                ' price box.
                If selUnitID > -1 Then

                    If objListUnitOfMaterial(i).UnitLargeID = selUnitID Then

                        defaultUnitID = objListUnitOfMaterial(i).UnitLargeID
                        defaultUnitPrice = objListUnitOfMaterial(i).DefaultPrice

                    End If

                Else

                    If objListUnitOfMaterial(i).IsDefault = True Then

                        defaultUnitID = objListUnitOfMaterial(i).UnitLargeID
                        defaultUnitPrice = objListUnitOfMaterial(i).DefaultPrice

                    End If

                End If

            Next

        Else

            ' With no units, a single "--" item of value -1 is added and defaultUnitID stays 0.
            Me.ddlUnit.Items.Insert(0, "--")
            Me.ddlUnit.Items(0).Value = -1


        End If

        ' When no unit matched, the price box keeps whatever it held before this call.
        If defaultUnitID > 0 Then
            Me.ddlUnit.SelectedValue = defaultUnitID
            txtPricePerUnit.Text = defaultUnitPrice.ToString(formatObject.CurrencyFormat, InvC)
        End If

        ' For a unit change, the price is written again only when it is positive, so a zero
        ' default price does not clear the box a second time.
        Select Case actionby
            Case FocusControl.Unit
                If defaultUnitPrice > 0 Then

                    Me.txtPricePerUnit.Text = defaultUnitPrice.ToString(formatObject.CurrencyFormat, InvC)

                End If

        End Select

        ' hdfMaterialUnitID gets 0 when no unit matched. hdfDocDetailID gets -1 when the editor is
        ' adding a new line.
        Me.hdfMaterialID.Value = materialID
        Me.hdfMaterialUnitID.Value = defaultUnitID
        Me.hdfDocDetailID.Value = editDocDetailID

    End Sub

    ''' <summary>
    ''' Handles a typed material code. It reloads the document from the query keys, sets the
    ''' buttons, then looks up the code and fills the editor with its name, default quantity,
    ''' default unit, price, VAT type and total. If the reload fails, it falls back to the staff's
    ''' working document with the error shown.
    ''' </summary>
    Sub InitailMaterialInControl(ByVal actionBy As FocusControl)
        'Search Material
        Dim searchDetail As List(Of POSInventoryPOROModule.ListMaterialDetail_Data)
        Dim resultText As String = ""
        Dim totalAmount As Decimal = 0.0
        Dim itemPrice As Decimal = 0.0
        Dim totalPrice As Decimal = 0.0
        Dim discountAmount As Decimal = 0.0
        Dim isMaterialForOpenDiscount As Boolean = False

        ' Discount type 2 (percent) is passed to CalculateMaterialTotalPrice as the open-discount
        ' flag.
        If Me.ddlDiscount.SelectedValue = 2 Then
            isMaterialForOpenDiscount = True
        End If

        ' Reloading here matters because docData is not kept between postbacks; without it, the
        ' unit and material lookups would see an empty document.
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) Then
            Call DisableButton(docData)
            ' txtCode_TextChanged passes Code, so that call always takes the search branch below.
            If Not Request.QueryString("ModeEdit") Is Nothing And actionBy = FocusControl.Initail Then
                Call ShowReport(docData, FocusControl.Initail)
            Else

                ' The search uses the raw text of the code box. An empty list means the code was
                ' not found.
                searchDetail = SearchMaterialByCodeAndName(docData, Me.txtCode.Text, resultText)

                If searchDetail.Count > 0 Then

                    Me.btnSaveMaterial.Disabled = False
                    Me.lbMaterialName.Text = searchDetail(0).MaterialName
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Black
                    ' AddAmount from the material lookup becomes the default quantity for a new
                    ' line.
                    Me.txtAmount.Text = searchDetail(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    Me.txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    ' -1 for both the line and the unit means a new line with the default unit
                    ' selected and priced.
                    Call UnitName(docData, FocusControl.Code, -1, searchDetail(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                    If IsNumeric(txtAmount.Text) Then

                        totalAmount = CDec(txtAmount.Text)

                    End If

                    If IsNumeric(txtPricePerUnit.Text) Then

                        itemPrice = CDec(txtPricePerUnit.Text)

                    End If
                    If IsNumeric(txtDiscount.Text) Then


                        discountAmount = CDec(txtDiscount.Text)

                    End If
                    Me.ddlVAT.SelectedValue = searchDetail(0).MaterialTaxType


                    totalPrice = objInv.CalculateMaterialTotalPrice(totalAmount, itemPrice, discountAmount, isMaterialForOpenDiscount, searchDetail(0).MaterialTaxType)
                    Me.lbTotal.Text = totalPrice.ToString(formatObject.CurrencyFormat, InvC)


                Else

                    ' Same reset as in ShowReport for an unknown code: saving disabled, "No Data"
                    ' in red, zeroed inputs and a "--" unit list.
                    Me.btnSaveMaterial.Disabled = True
                    Me.lbMaterialName.Text = "No Data"
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Red
                    Me.txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)

                    Me.txtCode.Focus()
                    Me.txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    Call UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                    Me.lbTotal.Text = ""
                    Me.txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    Me.txtPricePerUnit.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)


                End If

            End If
        Else
            ' The load failure message is shown, then CheckDocument replaces docData with the
            ' staff's working document before rendering.
            msgResponse.Text = resultText
            Call CheckDocument(staffID, resultText, False, docData)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)

        End If
    End Sub

    ''' <summary>
    ''' Refreshes the editor after one of its inputs changes. It keeps the current amount, discount
    ''' and unit, reloads the price for that unit, recalculates the total and moves focus to the
    ''' next input. In ModeEdit it hands everything to ShowReport instead.
    ''' </summary>
    Sub SetMaterialInControl(ByVal focusControls As FocusControl, ByVal materialCode As String, ByVal updateRows As Boolean)
        'Search Material
        Dim searchDetail As List(Of POSInventoryPOROModule.ListMaterialDetail_Data)
        Dim resultText As String = ""
        Dim searchCode As String = ""
        Dim totalAmount As Decimal = 0.0
        Dim discountAmount As Decimal = 0.0
        Dim pricePerUnit As Decimal = 0.0
        Dim totalPrice As Decimal = 0.0

        Dim isMaterialForOpenDiscount As Boolean = False

        If Me.ddlDiscount.SelectedValue = 2 Then
            isMaterialForOpenDiscount = True
        End If


        ' updateRows picks the code source: false uses the code box, true uses the materialCode
        ' argument.
        If updateRows = False Then
            searchCode = txtCode.Text
        Else
            searchCode = materialCode
        End If

        ' CDec throws on non-numeric text, and nothing in this method catches it. The amount and
        ' discount boxes must already hold numbers.
        totalAmount = CDec(Me.txtAmount.Text)
        discountAmount = CDec(Me.txtDiscount.Text)
        Dim errorMessage As String = ""
        ' Old-document keys from the query string are passed through, so a failed load falls back
        ' to them in the hidden fields.
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), errorMessage) Then
            Call DisableButton(docData)
            ' When a line is being edited, ShowReport receives the trigger so its price rule and
            ' focus order apply.
            If Request.QueryString("ModeEdit") IsNot Nothing Then
                Call ShowReport(docData, focusControls)
            Else

                searchDetail = SearchMaterialByCodeAndName(docData, searchCode, resultText)

                If searchDetail.Count > 0 Then

                    Me.btnSaveMaterial.Disabled = False
                    Me.lbMaterialName.Text = searchDetail(0).MaterialName
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Black
                    Me.txtAmount.Text = totalAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    Me.txtDiscount.Text = discountAmount.ToString(formatObject.CurrencyFormat, InvC)


                    ' Passing the currently selected unit keeps the user's unit. Its DefaultPrice
                    ' then replaces the price box whenever that unit is found.
                    Call UnitName(docData, focusControls, -1, searchDetail(0).MaterialID, ddlUnit.SelectedValue, Request.QueryString("DocumentShopID"))
                    If IsNumeric(txtAmount.Text) Then

                        totalAmount = CDec(txtAmount.Text)

                    End If
                    If IsNumeric(txtPricePerUnit.Text) Then

                        pricePerUnit = CDec(txtPricePerUnit.Text)

                    End If
                    If IsNumeric(txtDiscount.Text) Then


                        discountAmount = CDec(txtDiscount.Text)

                    End If
                    Me.ddlVAT.SelectedValue = searchDetail(0).MaterialTaxType


                    totalPrice = objInv.CalculateMaterialTotalPrice(totalAmount, pricePerUnit, discountAmount, isMaterialForOpenDiscount, searchDetail(0).MaterialTaxType)
                    Me.lbTotal.Text = totalPrice.ToString(formatObject.CurrencyFormat, InvC)


                Else

                    Me.btnSaveMaterial.Disabled = True
                    Me.lbMaterialName.Text = "No Data"
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Red
                    Me.txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)

                    Me.txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    ' For an unknown code, the unit list shrinks to "--"; the boxes are zeroed
                    ' after it.
                    Call UnitName(docData, focusControls, -1, 0, ddlUnit.SelectedValue, Request.QueryString("DocumentShopID"))
                    Me.txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    Me.txtPricePerUnit.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)


                End If
                ' Same focus order as ShowReport. For a VAT change it lands on save only under
                ' Action 2 or 3.
                Select Case focusControls

                    Case FocusControl.Amount

                        Me.txtPricePerUnit.Focus()
                    Case FocusControl.Price

                        Me.txtDiscount.Focus()
                    Case FocusControl.Discount

                        Me.ddlDiscount.Focus()
                    Case FocusControl.isDiscount

                        Me.ddlVAT.Focus()
                    Case FocusControl.VAT
                        If Request.QueryString("Action") IsNot Nothing Then
                            If CDbl(Request.QueryString("Action")) = 2 Then
                                Me.btnSaveMaterial.Focus()
                            ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                                Me.btnSaveMaterial.Focus()
                            End If
                        End If

                    Case FocusControl.Unit

                        Me.txtDiscount.Focus()
                End Select
            End If
        Else
            msgResponse.Text = errorMessage
            Call CheckDocument(staffID, errorMessage, False, docData)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)
        End If



    End Sub

    ''' <summary>
    ''' Adds a detail line to the document named in the query string. The document is reloaded first
    ''' so AddDocDetailForRODocument works on current data. It returns false with resultText set if
    ''' either the load or the add fails.
    ''' </summary>
    Function AddMaterialInDocDetial(ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByVal price As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) Then

            If Not objInv.AddDocDetailForRODocument(docData, materialId, Amount, UnitId, price, discountAmount, discountPercent, vatType, resultText) Then

                Return False

            Else
                Return True
            End If

        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Updates the line at position indexList in DocDetailList. That is the position ShowReport
    ''' stored in hdfIndexList, so it must come from the same document state. It reloads first and
    ''' returns false on any failure.
    ''' </summary>
    Function UpdateMaterialInDocDetial(ByVal indexList As Integer, ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByVal price As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) Then

            If Not objInv.UpdateDocDetailForRODocument(docData, indexList, materialId, Amount, UnitId, price, discountAmount, discountPercent, vatType, resultText) Then

                Return False

            Else
                Return True
            End If

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes the lines whose DocDetailIDs are given, after reloading the document. It returns
    ''' false with resultText on any failure.
    ''' </summary>
    Function DeleteMaterialInDocDetail(ByVal docDetailId() As Integer, ByRef resultText As String) As Boolean
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) Then

            If objInv.DeleteDocDetail(docDetailId, docData, resultText) Then

                Return True

            Else

                Return False

            End If

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Both outcomes return the list. An empty list therefore stands for no match and for a failed
    ''' lookup alike, and only resultText tells them apart.
    ''' </summary>
    Function SearchMaterialByCodeAndName(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal searchCode As String, ByRef resultText As String) As List(Of POSInventoryPOROModule.ListMaterialDetail_Data)
        Dim searchDetail As List(Of POSInventoryPOROModule.ListMaterialDetail_Data) = New List(Of POSInventoryPOROModule.ListMaterialDetail_Data)
        If objInv.Material_GetMaterialByCode(searchCode, docData, searchDetail, resultText) Then

            Return searchDetail

        Else

            Return searchDetail


        End If

    End Function

    ''' <summary>
    ''' Returns the staff name for the footer, or an empty string when the lookup fails.
    ''' </summary>
    Function StaffInfo(ByVal staffId As Integer) As String
        Dim errorMessage As String = ""
        Dim otherStaff As ClsWebInventory.Staff_Data
        If ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, staffId, otherStaff, errorMessage) Then
            ' First and last names are joined with two spaces.
            Return otherStaff.StaffFirstName & "  " & otherStaff.StaffLastName
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Creates an empty document of type 39 in inventory InvId. The hidden fields take docData's
    ''' keys whether or not creation succeeded.
    ''' </summary>
    Function CreateNewDocument(ByRef resultText As String) As Boolean

        If objInv.NewPODirectRODocument(39, InvId, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID

            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False
        End If

    End Function

    ''' <summary>
    ''' Creates a type-39 document from a template into the inventory selected in ddlInv, dated
    ''' today without a time part. The hidden fields follow docData either way.
    ''' </summary>
    Function CreateNewDocument(ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef resultText As String) As Boolean


        ' ddlInv.SelectedValue is converted implicitly to the Integer parameter.
        If objInv.NewPODirectRODocumentFromTemplate(39, ddlInv.SelectedValue, Date.Now.Date, templateID, templateShopID, docData, resultText) Then

            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID

            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes header fields (inventory, date, vendor, group, vendor shop, note, invoice) for
    ''' docData into the database. docData must already be loaded. The hidden fields follow docData
    ''' on success and on failure.
    ''' </summary>
    Function SaveDocument(ByVal inventoryID As Integer, ByVal DocumentDate As Date, ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal note As String, ByVal invoiceNo As String, ByRef resultText As String) As Boolean
        If objInv.SaveDirectRODocumentDataIntoDB(docData, inventoryID, DocumentDate, vendorID, vendorGroupID, vendorShopID, note, invoiceNo, resultText) Then

            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True

        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False

        End If
    End Function

    ''' <summary>
    ''' Cancels docData, which the caller must have loaded. It returns the module's result
    ''' unchanged.
    ''' </summary>
    Function CancelDocment(ByRef docData As POSInventoryPOROModule.Document_Data, ByRef resultText As String) As Boolean

        If objInv.CancelDocument(docData, resultText) Then
            Return True

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Approves docData, which the caller must have loaded. It returns the module's result
    ''' unchanged.
    ''' </summary>
    Function ApproveDocument(ByRef docData As POSInventoryPOROModule.Document_Data, ByRef resultText As String) As Boolean

        If objInv.ApprovePODocumentData(docData, resultText) Then

            Return True

        Else

            Return False

        End If

    End Function


    ''' <summary>
    ''' Finds the staff's working document of type 39 and makes it current. If that document is
    ''' still incomplete (status 0), it is cancelled and rendered at once. The hidden fields then
    ''' point to docData whether or not the search succeeded.
    ''' </summary>
    Public Function CheckDocument(ByVal StaffID As Integer, ByRef resultText As String, ByRef foundDocument As Boolean, ByRef docData As POSInventoryPOROModule.Document_Data) As Boolean

        If objInv.SearchWorkingDocumentForThisStaff(StaffID, 39, foundDocument, docData, resultText) Then
            ' An incomplete document left from an earlier session is cancelled rather than
            ' reopened.
            If docData.DocumentStatus = 0 Then
                objInv.CancelDocument(docData, resultText)
                ShowReport(docData, FocusControl.Initail)
            End If
            ' Hidden fields are set after ShowReport, so rendered links that read them in that
            ' call still use their earlier values.
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False

        End If

    End Function

    ''' <summary>
    ''' Loads a document by shop and id into docData, together with the old keys. On success, the
    ''' hidden fields hold the loaded keys. On failure, they hold the old keys, which callers pass
    ''' as 0, 0 or the query's OldDocument values.
    ''' </summary>
    Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean

        ' The module takes the document id before the shop id, which is the reverse of this
        ' method's parameter order.
        If objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docData, resultText) Then

            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else

            hdfDocumentID.Value = oldDocID
            hdfDocumentShopID.Value = oldShopID
            Return False
        End If

    End Function

#End Region

    ''' <summary>
    ''' Closes the connection opened in Page_Load, once per request.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload

        objCnn.Close()

    End Sub

    ''' <summary>
    ''' Creates an empty document. On success it redirects to Action=1 so the next request loads the
    ''' new document. On failure it shows the message and falls back to the staff's working
    ''' document.
    ''' </summary>
    Protected Sub btnCreateDocument_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateDocument.ServerClick

        Dim result As Boolean
        Dim errorMessage As String = ""

        If CreateNewDocument(errorMessage) Then

            Response.Redirect("ReceiveFromOrder.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)

        Else

            msgResponse.Text = errorMessage
            Call CheckDocument(staffID, errorMessage, result, docData)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)

        End If
    End Sub

    ''' <summary>
    ''' Saves the header of the current document. It builds the date from the three lists, works out
    ''' which document to load, reloads it, saves, and then redirects to Action=2. Stripped note and
    ''' invoice texts are saved with the selected inventory and vendor.
    ''' </summary>
    Protected Sub btnSave_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.ServerClick
        Dim result As Boolean
        Dim errorMessage As String = ""
        Dim documentDate As Date
        ' The exact parse rejects impossible combinations. Example: month 2 with day 30 fails, so
        ' the save stops with a message before any database call.
        If Not Date.TryParseExact(RdoDocs_DdlYear.SelectedValue & "-" & RdoDocs_DdlMonth.SelectedValue & "-" & RdoDocs_DdlDay.SelectedValue, "yyyy-M-d", InvC, Globalization.DateTimeStyles.None, documentDate) Then
            msgResponse.Text = "Invalid document date"
            Exit Sub
        End If
        Dim documentOldID As Integer = 0
        Dim documentOldShopID As Integer = 0
        Dim invShop As Integer = ddlInv.SelectedValue
        Dim vendorGroup As Integer = 0
        Dim vendor As Integer = 0
        If ddlVendorGroup.SelectedValue = -1 Then

            vendorGroup = 0

        Else

            vendorGroup = ddlVendorGroup.SelectedValue

        End If

        If ddlVendor.SelectedValue = -1 Then

            vendor = 0

        Else

            vendor = ddlVendor.SelectedValue

        End If

        ' Without an Action, or with Action 1, the keys come from the hidden fields set during the
        ' last render. Otherwise they come from the query string. CDbl of a missing Action is 0,
        ' so the Or does not throw.
        If Request.QueryString("Action") Is Nothing Or CDbl(Request.QueryString("Action")) = 1 Then
            documentOldID = hdfDocumentID.Value
            documentOldShopID = hdfDocumentShopID.Value
        Else

            If Not Request.QueryString("DocumentID") Is Nothing Then

                documentOldID = Request.QueryString("DocumentID")
            End If

            If Not Request.QueryString("DocumentShopID") Is Nothing Then

                documentOldShopID = Request.QueryString("DocumentShopID")
            End If

        End If

        ' Nothing further happens when this load fails.
        If LoadNewDocument(documentOldShopID, documentOldID, 0, 0, errorMessage) Then
            ' Apostrophes and equals signs are removed from the note and invoice. Example: "A'B=C"
            ' is saved as "ABC". ddlInv's value is passed as both the inventory and the vendor
            ' shop.
            If SaveDocument(ddlInv.SelectedValue, documentDate, ddlVendor.SelectedValue, ddlVendorGroup.SelectedValue, ddlInv.SelectedValue, txtNote.Text.Replace("'", "").Replace("=", ""), txtInvoice.Text.Replace("'", "").Replace("=", ""), errorMessage) = False Then
                msgResponse.Text = errorMessage
                Call CheckDocument(staffID, errorMessage, result, docData)
                Call DisableButton(docData)
                Call ShowReport(docData, FocusControl.Initail)

            Else
                ' Redirecting to Action=2 reloads the saved document for line entry.
                Response.Redirect("ReceiveFromOrder.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the vendor list whenever the group changes. ShowVendor replaces InvId with the
    ''' group's own shop.
    ''' </summary>
    Protected Sub ddlVendorGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlVendorGroup.SelectedIndexChanged
        ShowVendor(ddlVendorGroup.SelectedValue, InvId)
    End Sub

    ''' <summary>
    ''' Cancels the current document, finding its keys the same way as btnSave. On success it
    ''' returns to ../default.aspx with a=1 and the same language, staff, role and inventory values.
    ''' On failure it re-renders the staff's working document.
    ''' </summary>
    Protected Sub btnCancelDocment_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelDocment.ServerClick
        Dim documentOldID As Integer = 0
        Dim documentOldShopID As Integer = 0
        Dim errorMessage As String = ""
        ' Same key rule as btnSave: hidden fields for a missing Action or Action 1, query string
        ' otherwise.
        If Request.QueryString("Action") Is Nothing Or CDbl(Request.QueryString("Action")) = 1 Then

            documentOldID = hdfDocumentID.Value
            documentOldShopID = hdfDocumentShopID.Value
        Else

            If Not Request.QueryString("DocumentID") Is Nothing Then

                documentOldID = Request.QueryString("DocumentID")

            End If

            If Not Request.QueryString("DocumentShopID") Is Nothing Then

                documentOldShopID = Request.QueryString("DocumentShopID")
            End If

        End If
        Dim result As Boolean
        If LoadNewDocument(documentOldShopID, documentOldID, 0, 0, errorMessage) Then
            If CancelDocment(docData, errorMessage) = False Then
                msgResponse.Text = errorMessage
                Call CheckDocument(staffID, errorMessage, result, docData)
                Call DisableButton(docData)
                Call ShowReport(docData, FocusControl.Initail)
            Else
                ' Builds the URL by hand instead of using pms_url, with the same four values.
                Response.Redirect("../default.aspx?a=1&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID"))


            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens SearchDocument.aspx in a new window for type 39 with the current keys. It is
    ''' registered under the key "KEY", the same key used by the other popup handlers, but only one
    ''' of them runs per postback.
    ''' </summary>
    Protected Sub btnSeachDocument_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSeachDocument.ServerClick
        Dim msg = ""
        msg = "window.open('SearchDocument.aspx?RequestFormID=ReceiveFromOrder&DocumentTypeID=39&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)

    End Sub

    ''' <summary>
    ''' Typing a code refreshes the editor. FocusControl.Code steers InitailMaterialInControl into
    ''' its search branch.
    ''' </summary>
    Protected Sub txtCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCode.TextChanged

        InitailMaterialInControl(FocusControl.Code)


    End Sub

    ''' <summary>
    ''' Saves the editor line. It parses amount, price and discount, routes the discount into an
    ''' amount or a percent by discount type, then adds (Action 2) or updates the line at
    ''' hdfIndexList (Action 3). On success it redirects to Action=2. Other Action values do
    ''' nothing, and exceptions only set msgResponse.
    ''' </summary>
    Protected Sub btnSaveMaterial_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveMaterial.ServerClick
        Dim result As Boolean
        Dim resultText As String = ""
        Dim amount As Decimal = 0.0
        Dim price As Decimal = 0.0
        Dim discountAmount As Decimal = 0.0
        Dim discountPercent As Decimal = 0.0

        Try

            ' Boxes that are not numeric are left at 0 rather than rejected.
            If IsNumeric(txtAmount.Text) Then
                amount = CDec(txtAmount.Text)
            End If

            If IsNumeric(txtPricePerUnit.Text) Then
                price = CDec(txtPricePerUnit.Text)
            End If
            ' Example: discount type 2 with "10" in the box sends percent 10 and amount 0; any
            ' other type sends amount 10 and percent 0.
            If Me.ddlDiscount.SelectedValue = 2 Then
                If IsNumeric(txtDiscount.Text) Then


                    discountPercent = CDec(txtDiscount.Text)

                End If
            Else

                If IsNumeric(txtDiscount.Text) Then


                    discountAmount = CDec(txtDiscount.Text)

                End If

            End If
            ' hdfMaterialID and the unit list come from the last UnitName call, so they describe
            ' the material currently shown in the editor.
            If CDbl(Request.QueryString("Action")) = 2 Then
                If AddMaterialInDocDetial(hdfMaterialID.Value, amount, ddlUnit.SelectedValue, price, discountAmount, discountPercent, ddlVAT.SelectedValue, resultText) Then

                    Response.Redirect("ReceiveFromOrder.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)


                Else

                    msgResponse.Text = resultText
                    Call CheckDocument(staffID, resultText, result, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)

                End If
            ElseIf CDbl(Request.QueryString("Action")) = 3 Then

                ' hdfIndexList is the list position that ShowReport stored for the edited line.
                If UpdateMaterialInDocDetial(hdfIndexList.Value, hdfMaterialID.Value, amount, ddlUnit.SelectedValue, price, discountAmount, discountPercent, ddlVAT.SelectedValue, resultText) Then
                    Response.Redirect("ReceiveFromOrder.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)

                Else
                    msgResponse.Text = resultText
                    Call CheckDocument(staffID, resultText, result, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)

                End If

            End If
        Catch ex As Exception
            msgResponse.Text = ex.Message
        End Try


    End Sub

    ''' <summary>
    ''' Leaves line-edit mode by reloading with Action=2 and no ModeEdit or DocDetailID.
    ''' </summary>
    Protected Sub btnCancelMaterial_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelMaterial.ServerClick
        Response.Redirect("ReceiveFromOrder.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)

    End Sub

    ''' <summary>
    ''' Approves the current document, finding its keys like btnSave. A document without lines is
    ''' not approved and gets a client alert instead. On success it redirects to Action=2, and on
    ''' failure it re-renders the staff's working document.
    ''' </summary>
    Protected Sub btnAppove_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAppove.ServerClick

        Dim documentOldID As Integer = 0
        Dim documentOldShopID As Integer = 0
        Dim errorMessage As String = ""
        If Request.QueryString("Action") Is Nothing Or CDbl(Request.QueryString("Action")) = 1 Then

            documentOldID = hdfDocumentID.Value
            documentOldShopID = hdfDocumentShopID.Value
        Else

            If Not Request.QueryString("DocumentID") Is Nothing Then

                documentOldID = Request.QueryString("DocumentID")

            End If

            If Not Request.QueryString("DocumentShopID") Is Nothing Then

                documentOldShopID = Request.QueryString("DocumentShopID")
            End If

        End If

        If LoadNewDocument(documentOldShopID, documentOldID, 0, 0, errorMessage) Then
            Dim result As Boolean
            ' Checked after the reload, so it counts the lines stored for the document.
            If docData.DocDetailList.Count > 0 Then

                If ApproveDocument(docData, errorMessage) = False Then

                    msgResponse.Text = errorMessage
                    Call CheckDocument(staffID, errorMessage, result, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)
                Else

                    Response.Redirect("ReceiveFromOrder.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)


                End If
            Else

                ' msgCheckMaterial is placed inside a single-quoted alert call.
                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & msgCheckMaterial & "');", True)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the ticked detail lines. It reads the comma-joined chk values posted by the table
    ''' checkboxes, turns them into an id array, and deletes them under Action 2 or 3, then
    ''' redirects to Action=2.
    ''' </summary>
    Protected Sub btnDelete_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.ServerClick


        Dim cSelect As String
        Dim Select_ As String = ""
        Dim result As Boolean
        Dim resultText As String = ""
        Dim sArrSelect As String()
        Dim docDetailID As Integer()
        Dim I As Integer
        cSelect = Request.Form("chk")

        If cSelect <> "" Then
            Select_ = cSelect
            ' With a comma, each part becomes one element. Without one, the single value is used.
            ' Each string is converted implicitly to Integer, so a non-numeric value throws.
            If Select_.IndexOf(",") >= 0 Then ' More Than One Selection
                sArrSelect = Select_.Split(",")
                ReDim docDetailID(-1)

                For I = 0 To sArrSelect.Length - 1
                    ' Grows the array by one slot each pass. ReDim(-1) above starts it empty, so
                    ' "12,15" ends as {12, 15}.
                    ReDim Preserve docDetailID(docDetailID.Length)
                    docDetailID(docDetailID.Length - 1) = sArrSelect(I)

                Next
            Else

                ReDim docDetailID(-1)
                ReDim Preserve docDetailID(docDetailID.Length)
                docDetailID(docDetailID.Length - 1) = Select_
            End If

        Else

            ' With nothing ticked, the array ends with one element holding 0, so the Count check
            ' below still passes and {0} is sent for deletion.
            ReDim docDetailID(-1)
            ReDim Preserve docDetailID(docDetailID.Length)

        End If

        ' Under any Action other than 2 or 3, nothing is deleted and the page just renders.
        If docDetailID.Count > 0 Then
            If CDbl(Request.QueryString("Action")) = 2 Then

                If DeleteMaterialInDocDetail(docDetailID, resultText) Then

                    Response.Redirect("ReceiveFromOrder.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)

                Else
                    msgResponse.Text = resultText
                    Call CheckDocument(staffID, resultText, result, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)

                End If


            ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                If DeleteMaterialInDocDetail(docDetailID, resultText) Then
                    Response.Redirect("ReceiveFromOrder.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)

                Else
                    msgResponse.Text = resultText
                    Call CheckDocument(staffID, resultText, result, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)

                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Opens SearchDocumentTemplate.aspx with Action=5, the selected inventory, type 39 and the
    ''' current keys. Action 5 is the value Page_Load handles by creating a document from a
    ''' template.
    ''' </summary>
    Protected Sub btnCreateDocumentfromTemplate_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateDocumentfromTemplate.ServerClick
        Dim msg = ""
        msg = "window.open('SearchDocumentTemplate.aspx?Action=5&RequestFormID=ReceiveFromOrder&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & "&DocumentTypeID=39" & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)
    End Sub

    ''' <summary>
    ''' Opens the CRReportReceiveOrder report page for the current document, inventory and type 39
    ''' in a new window.
    ''' </summary>
    Protected Sub btnPrint_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrint.ServerClick

        Dim msg = ""

        msg = "window.open('Report/CRReportReceiveOrder.aspx?DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & "&DocumentTypeID=39" & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"

        Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)

    End Sub

    ''' <summary>
    ''' Opens SearchVendors.aspx, passing the page's Action, or 1 when the query string has none, so
    ''' the popup can return to the same mode.
    ''' </summary>
    Protected Sub btnSearchVendor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearchVendor.Click
        Dim msg = ""
        Dim action As Integer = 0
        If Not Request.QueryString("Action") Is Nothing Then
            action = Request.QueryString("Action")
        Else
            action = 1
        End If

        msg = "window.open('SearchVendors.aspx?Action=" & action & "&RequestFormID=ReceiveFromOrder&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"

        Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)

    End Sub

    ''' <summary>
    ''' Imports lines from an uploaded file into the current document. The upload is saved to a
    ''' uniquely named temp file, parsed and staged by SetListOFString, and the temp file is then
    ''' deleted. On success it redirects to Action=2. On failure it shows the message and re-renders
    ''' the document.
    ''' </summary>
    Protected Sub btnUpload_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpload.ServerClick
        Dim documentOldID As Integer = 0
        Dim documentOldShopID As Integer = 0
        Dim errorMessage As String = ""
        Dim arrListString As New List(Of String())
        ' Unlike the other handlers, the query keys are read without a presence check, so a
        ' missing DocumentID converts to 0.
        If Request.QueryString("Action") Is Nothing Or CDbl(Request.QueryString("Action")) = 1 Then

            documentOldID = hdfDocumentID.Value
            documentOldShopID = hdfDocumentShopID.Value
        Else

            documentOldID = Request.QueryString("DocumentID")
            documentOldShopID = Request.QueryString("DocumentShopID")
        End If

        ' A GUID name keeps concurrent uploads from sharing a temp file.
        Dim pathFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        If FileUpload1.HasFile Then FileUpload1.SaveAs(pathFile)
        Dim imported As Boolean = SetListOFString(pathFile, arrListString, documentOldID, documentOldShopID, errorMessage)
        ' File.Delete does not throw for a missing file, so this is harmless when no file was
        ' uploaded.
        IO.File.Delete(pathFile)
        ' The redirect uses the keys computed above rather than the hidden fields.
        If imported Then
            Response.Redirect("ReceiveFromOrder.aspx?Action=2&DocumentID=" & documentOldID & "&DocumentShopID=" & documentOldShopID & pms_url)
        Else
            msgResponse.Text = errorMessage
            Call LoadNewDocument(documentOldShopID, documentOldID, 0, 0, errorMessage)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)
        End If
    End Sub

    ''' <summary>
    ''' Reads a pipe-delimited file, stages its rows in a MySQL table named for this document and
    ''' date, and checks every material code. It then replaces the document's lines with the staged
    ''' rows and stores the first row's document number as the invoice reference. Any exception is
    ''' caught and returned as a false result with a message.
    ''' </summary>
    Function SetListOFString(ByVal pathFile As String, ByRef arrListString As List(Of String()), ByVal documentId As Integer, ByVal shopId As Integer, ByRef resultText As String) As Boolean
        Dim arr As String() = New String(6) {}
        Dim intIndex As Integer
        Dim objSBuildder As New Text.StringBuilder
        Dim NowDatetxt As String = ""
        Dim strLine As String = ""
        Dim sql As String = ""
        NowDatetxt = Now.ToString("yyyyMMdd", InvC)
        ' Example: documentId 12 and shopId 3 give a name ending "_<yyyyMMdd>_123", with the date
        ' written in InvC.
        Dim tableDummy = "dummymaterialforcratedocument_" & NowDatetxt & "_" & documentId & shopId
        Try
            If IO.File.Exists(pathFile) Then
                ' A missing file skips reading, and the rest runs with no staged rows.
                Using objReader As StreamReader = IO.File.OpenText(pathFile)

                While (objReader.EndOfStream = False)
                    strLine = objReader.ReadLine()
                    If Trim(strLine) <> "" Then
                        ReDim Preserve arr(6)
                        ' intIndex counts every physical line, blank ones included, so only the
                        ' first line of the file is skipped as a header.
                        If intIndex > 0 Then
                            ' Columns are shop code, document number, date, material code,
                            ' quantity, net price and VAT. A line with fewer than seven fields
                            ' throws IndexOutOfRangeException, which the Catch below reports.
                            arr(0) = Split(strLine, "|")(0)
                            arr(1) = Split(strLine, "|")(1)
                            arr(2) = Split(strLine, "|")(2)
                            arr(3) = Split(strLine, "|")(3)
                            arr(4) = Split(strLine, "|")(4)
                            arr(5) = Split(strLine, "|")(5)
                            arr(6) = Split(strLine, "|")(6)
                            arrListString.Add(arr)


                            ' Text fields are escaped with MySqlHelper.EscapeString. Numeric
                            ' fields go through Val, which keeps the leading number and gives 0
                            ' for text, then are written with a dot decimal. Example: "12.5kg"
                            ' becomes 12.5.
                            objSBuildder.Append("INSERT INTO " & tableDummy & "(shopcode ,documentnumber,documentdate,materialcode,qty , NetPrice,VAT )" & "VALUES('" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Split(strLine, "|")(0)) & "','" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Split(strLine, "|")(1)) & "','" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Split(strLine, "|")(2)) & "','" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Split(strLine, "|")(3)) & "'," & Val(Split(strLine, "|")(4)).ToString(InvC) & "," & Val(Split(strLine, "|")(5)).ToString(InvC) & "," & Val(Split(strLine, "|")(6)).ToString(InvC) & ");")

                        End If

                    End If

                    ' Counts every line read, not only data lines.
                    intIndex += 1


                End While

                End Using

            End If

            ' Dropping first means the table holds only this upload's rows, even if an earlier
            ' upload that day used the same name.
            objDB.sqlExecute("DROP TABLE IF EXISTS " & tableDummy & ";", objCnn)
            ' Quantity and price keep four decimals. VAT is a small integer.
            sql = "CREATE TABLE IF NOT EXISTS " & tableDummy & " (shopcode VARCHAR(20),documentnumber VARCHAR(25),documentdate VARCHAR(15),materialcode VARCHAR(30),qty DECIMAL(18,4), NetPrice DECIMAL(18,4),VAT TINYINT(4));"
            objDB.sqlExecute(sql, objCnn)
            ' All INSERT statements run as one batch on the shared connection.
            objDB.sqlExecute(objSBuildder.ToString, objCnn)

            'Check material to Compare Dummy Data With Material (Have Or Have Not)
            Dim dtMaterials As New DataTable
            Dim sumMaterialChk As Integer = 0

            ' Counts staged rows whose code has no row in materials. The count arrives in the
            ' first result row.
            sql = "SELECT COUNT(*)AS totalRecord, mtp.* FROM  " & tableDummy & "  mtp LEFT JOIN materials mm ON mtp.materialcode=mm.materialcode WHERE mm.materialid IS NULL"
            dtMaterials = objDB.List(sql, objCnn)
            sumMaterialChk = dtMaterials.Rows(0)("totalRecord")
            Dim chklegth As Boolean = True

            ' If any code is unknown, nothing is imported. Every staged row is listed in an HTML
            ' table with unknown codes on a red background, the table goes into blValidateCode,
            ' and false is returned.
            If sumMaterialChk > 0 Then

                responseText.Style.Add("display", "none")
                Dim strResponse As New Text.StringBuilder
                strResponse.Append(" <table class=""adminlist"" cellspacing=""1"">")
                strResponse.Append("<thead>")
                strResponse.Append("<tr>")
                strResponse.Append("<th nowrap=""nowrap"" style=""width: 2%; height: 25px;"">")
                strResponse.Append("#")
                strResponse.Append("</th>")

                strResponse.Append("<th nowrap=""nowrap"" style=""width:5%;"">DocumentNumber")
                strResponse.Append("</th>")
                strResponse.Append("<th nowrap=""nowrap"" style=""width: 5%;"">DocumentDate")
                strResponse.Append("</th>")

                strResponse.Append("<th nowrap=""nowrap"" style=""width: 5%;"">MaterialCode")
                strResponse.Append("</th>")

                strResponse.Append("<th nowrap=""nowrap"">MaterialName")
                strResponse.Append("</th>")
                strResponse.Append("<th nowrap=""nowrap"" style=""width: 5%;"">Qty")
                strResponse.Append("</th>")

                strResponse.Append("<th nowrap=""nowrap"" style=""width: 5%;"">NetPrice")
                strResponse.Append("</th>")

                strResponse.Append("</tr>")

                strResponse.Append("</thead>")
                strResponse.Append("<tbody>")

                ' This second query fetches all staged rows with their material name, which is
                ' null for unknown codes.
                sql = "SELECT mtp.*,mm.materialid,mm.materialname FROM  " & tableDummy & "  mtp LEFT JOIN materials mm ON mtp.materialcode=mm.materialcode "
                dtMaterials = objDB.List(sql, objCnn)

                Dim styleCell As String = "#fff;"
                If dtMaterials.Rows.Count > 0 Then
                    For i = 0 To dtMaterials.Rows.Count - 1
                        ' A null MaterialName marks an unknown code. Its cells get the red
                        ' background and a fixed message in place of the name.
                        If IsDBNull(dtMaterials.Rows(i)("MaterialName")) Then
                            styleCell = "#B60808;" & "color:#fff;"
                        Else
                            styleCell = ""
                        End If
                        strResponse.Append("<tr>")

                        strResponse.Append(" <td style=""text-align:center;background-color:" & styleCell & """>" & i + 1 & ".</td>")

                        strResponse.Append(" <td style=""text-align:left;background-color:" & styleCell & """>" & dtMaterials.Rows(i)("DocumentNumber") & ".</td>")

                        strResponse.Append(" <td style=""text-align:left;background-color:" & styleCell & """>" & dtMaterials.Rows(i)("DocumentDate") & ".</td>")
                        strResponse.Append(" <td style=""text-align:left;background-color:" & styleCell & """>" & dtMaterials.Rows(i)("MaterialCode") & ".</td>")
                        If IsDBNull(dtMaterials.Rows(i)("MaterialName")) Then
                            strResponse.Append(" <td style=""text-align:left;background-color:" & styleCell & """>" & "ไม่พบรหัสวัตถุดิบนี้ในระบบ" & "</td>")
                        Else

                            strResponse.Append(" <td style=""text-align:left;background-color:" & styleCell & """>" & dtMaterials.Rows(i)("MaterialName") & ".</td>")

                        End If

                        strResponse.Append(" <td style=""text-align:left;background-color:" & styleCell & """>" & dtMaterials.Rows(i)("Qty") & ".</td>")
                        strResponse.Append(" <td style=""text-align:left;background-color:" & styleCell & """>" & dtMaterials.Rows(i)("NetPrice") & ".</td>")
                        strResponse.Append("</tr>")
                    Next

                End If
                resultText = "!เกิดข้อผิลพลาดในการ Import File ตรวจสอบไฟล์ที่ใช้ในการ Import อีกครั้ง เนื่องไม่พบวัตถุดิบบางตัวที่ไม่มีในระบบ"
                strResponse.Append("<tfoot>")
                strResponse.Append("<tr style=""height:25px;"">")
                strResponse.Append("<td colspan=""11"">")
                strResponse.Append("<div class=""pagination""><h3>" & resultText)
                strResponse.Append("</h3></div>")
                strResponse.Append("</td>")
                strResponse.Append("</tr>")
                strResponse.Append("</tfoot>")
                strResponse.Append("</table>")
                ' Staged values are concatenated into the HTML without encoding.
                blValidateCode.Text = strResponse.ToString

                ' Returns before the import branch, so the document's lines are untouched.
                Return False
            Else
                'Import data 
                Dim dtDocumentNumberChecker As New DataTable
                ' Each material's large unit comes from its unitratio row with unitsmallratio 1.
                ' Because of the INNER JOIN, a staged row without such a row drops out of the
                ' import.
                sql = "SELECT mtp.*,mm.materialid,mm.materialcode,mm.materialname,un.unitlargeid FROM   " & tableDummy & "   mtp  LEFT JOIN materials mm ON mtp.materialcode=mm.materialcode INNER JOIN unitratio un ON mm.unitsmallid=un.unitsmallid  WHERE(un.unitsmallratio = 1)"
                dtMaterials = objDB.List(sql, objCnn)

                ' Only the first row's document number is checked against approved (status 2)
                ' type-39 documents. Any match rejects the whole file. With no rows, Rows(0)
                ' throws and the Catch reports it.
                sql = "SELECT COUNT(*)AS total FROM document WHERE  invoiceref='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(dtMaterials.Rows(0)("documentnumber").ToString()) & "' AND  documenttypeid=39 AND documentstatus=2"
                dtDocumentNumberChecker = objDB.List(sql, objCnn)
                Dim cc As Integer = 0
                cc = dtDocumentNumberChecker.Rows(0)("total")
                If cc > 0 Then
                    resultText = "!!! ตรวจสอบไฟล์ที่ใช้ในการ Import ใหม่อีกครั้ง เนื่องพบเลขที่ InvoiceRef นี้มีอยู่ในระบบอยู่แล้ว.."
                    Return False
                End If
                Dim itemPrice As Decimal = 0.0
                Dim totalPrice As Decimal = 0.0
                Dim netPriceDetail As Decimal = 0.0
                Dim vatDetail As Decimal = 0.0
                Dim totalAmount As Decimal = 0.0

                If dtMaterials.Rows.Count > 0 Then

                    ' The document is reloaded before lines are added so that
                    ' AddDocDetailForRODocument works on its current state.
                    If LoadNewDocument(shopId, documentId, Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) Then

                        ' Existing lines are deleted first, so an import replaces the document's
                        ' lines rather than appending to them.
                        objDB.sqlExecute("DELETE FROM docdetail WHERE documentid=" & documentId & " AND shopid=" & shopId, objCnn)
                        ' Each staged row becomes one line, with its quantity, its large unit, a
                        ' price per unit derived from the row's net price, no discount, and the
                        ' row's VAT type.
                        For ip = 0 To dtMaterials.Rows.Count - 1
                            netPriceDetail = dtMaterials.Rows(ip)("netprice")
                            totalAmount = dtMaterials.Rows(ip)("qty")
                            If dtMaterials.Rows(ip)("netprice") = 2 Then
                                vatDetail = (netPriceDetail * 7) / 100
                                itemPrice = (netPriceDetail + vatDetail) / totalAmount
                            Else
                                ' Price per unit is the net price divided by the quantity.
                                ' Example: net 150 and quantity 12 give 12.5. A quantity of 0
                                ' throws DivideByZeroException, which the Catch reports.
                                itemPrice = netPriceDetail / totalAmount
                            End If

                            ' The first failed add stops the loop. The lines added so far are
                            ' removed below.
                            If Not objInv.AddDocDetailForRODocument(docData, dtMaterials.Rows(ip)("materialid"), dtMaterials.Rows(ip)("qty"), dtMaterials.Rows(ip)("unitlargeid"), itemPrice, Zero, Zero, dtMaterials.Rows(ip)("VAT"), resultText) Then
                                chklegth = False
                                Exit For
                            End If


                        Next

                        ' A partial import is undone by deleting all of the document's lines
                        ' again.
                        If chklegth = False Then
                            objDB.sqlExecute("DELETE FROM docdetail WHERE documentid=" & documentId & " AND shopid=" & shopId, objCnn)
                            resultText = "!เกิดข้อผิลพลาดในการ Import File ตรวจสอบไฟล์ที่ใช้ในการ Import อีกครั้ง เนื่องไม่พบวัตถุดิบบางตัวที่ไม่มีในระบบ"
                            Return False
                        Else

                            ' Stores the first row's document number as the invoice reference,
                            ' which is the value the duplicate check above compares against.
                            objDB.sqlExecute("UPDATE document SET invoiceref='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(dtMaterials.Rows(0)("documentnumber").ToString()) & "' WHERE documentid=" & documentId & " AND shopid=" & shopId, objCnn)
                            Return True

                        End If

                    Else
                        resultText = "!เกิดข้อผิลพลาดในการ Import File ตรวจสอบไฟล์ที่ใช้ในการ Import อีกครั้ง เนื่องไม่พบวัตถุดิบบางตัวที่ไม่มีในระบบ"
                        Return False

                    End If

                End If
            End If

        Catch ex As Exception
            ' Apostrophes are removed from the exception text before it becomes the result
            ' message.
            resultText = "!เกิดข้อผิลพลาดในการ Import File :" & ex.Message.Replace("'", "")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Handles a unit change in the editor. It reloads the document, finding its keys like btnSave,
    ''' then reruns UnitName with the chosen unit so the price box shows that unit's default price.
    ''' </summary>
    Protected Sub ddlUnit_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlUnit.SelectedIndexChanged

        Dim documentOldID As Integer = 0
        Dim documentOldShopID As Integer = 0
        Dim errorMessage As String = ""
        If Request.QueryString("Action") Is Nothing Or CDbl(Request.QueryString("Action")) = 1 Then

            documentOldID = hdfDocumentID.Value
            documentOldShopID = hdfDocumentShopID.Value
        Else

            If Not Request.QueryString("DocumentID") Is Nothing Then

                documentOldID = Request.QueryString("DocumentID")

            End If

            If Not Request.QueryString("DocumentShopID") Is Nothing Then

                documentOldShopID = Request.QueryString("DocumentShopID")
            End If

        End If
        If LoadNewDocument(documentOldShopID, documentOldID, 0, 0, errorMessage) Then
            ' The material and line ids come from the hidden fields written by the previous
            ' UnitName call, so they describe the material already in the editor.
            Call UnitName(docData, FocusControl.Price, hdfDocDetailID.Value, hdfMaterialID.Value, ddlUnit.SelectedValue, Request.QueryString("DocumentShopID"))

        End If
    End Sub

End Class
