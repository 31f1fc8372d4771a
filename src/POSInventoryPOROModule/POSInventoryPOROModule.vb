Namespace POSInventoryPOROModule

    ''' <summary>
    ''' One document line; MaterialDiscount, MaterialNetPrice and MaterialVAT are the results that
    ''' CalculateDetail derives from the other inputs.
    ''' </summary>
    Public Class DocDetail_Data
        Public DocDetailID As Integer
        Public MaterialCode As String = ""
        Public MaterialName As String = ""
        Public UnitID As Integer
        Public UnitName As String = ""
        Public Amount As Decimal
        Public PricePerUnit As Decimal
        ''' <summary>
        ''' DiscountAmount and DiscountPercent are the user's inputs, while MaterialDiscount is the
        ''' money amount that results from them.
        ''' </summary>
        Public DiscountAmount As Decimal
        Public DiscountPercent As Decimal
        Public MaterialDiscount As Decimal
        Public MaterialNetPrice As Decimal
        Public MaterialVAT As Decimal
        Public MaterialVATType As Integer

        'The net price, with the VAT on top for VAT type 2
        Public ReadOnly Property LineTotal As Decimal
            Get
                ' For VAT type 1 the VAT is already inside the net price, and for type 0
                ' MaterialVAT stays 0, so only type 2 adds it.
                Return MaterialNetPrice + If(MaterialVATType = 2, MaterialVAT, 0)
            End Get
        End Property
    End Class

    Public Class DocSummary_Data
        ''' <summary>
        ''' Each total is summed by LoadDocumentDetail over the lines; SubTotal is amount times
        ''' price before any discount.
        ''' </summary>
        Public SubTotal As Decimal
        Public Discount As Decimal
        Public NetPrice As Decimal
        Public TotalVAT As Decimal
        Public GrandTotal As Decimal
    End Class

    Public Class Document_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
        Public DocumentTypeID As Integer
        Public DocumentTypeName As String = ""
        Public DocumentNumber As String = ""
        Public DocumentDate As Date = Date.MinValue
        ''' <summary>
        ''' The value -1 marks a document that has not been loaded; creation accepts only this state
        ''' in CheckState.
        ''' </summary>
        Public DocumentStatus As Integer = -1
        Public VendorID As Integer
        Public VendorGroupID As Integer
        Public VendorShopID As Integer
        Public InvoiceRef As String = ""
        Public DocumentNote As String = ""
        Public InsertStaffID As Integer
        Public UpdateStaffID As Integer
        Public ApproveDocStaffID As Integer
        Public CancelStaffID As Integer
        ''' <summary>
        ''' Each instance gets its own list, so reloading into a new Document_Data starts the lines
        ''' and totals from empty.
        ''' </summary>
        Public DocDetailList As New List(Of DocDetail_Data)
        Public DocSummary As New DocSummary_Data
    End Class

    Public Class ListInventory_Data
        Public InventoryID As Integer
        Public InventoryName As String = ""
    End Class

    Public Class ListVendorGroup_Data
        Public VendorGroupID As Integer
        Public VendorGroupName As String = ""
    End Class

    Public Class ListVendorDetail_Data
        Public VendorID As Integer
        Public VendorName As String = ""
    End Class

    Public Class ListMaterialDetail_Data
        Public MaterialID As Integer
        Public MaterialName As String = ""
        Public AddAmount As Decimal
        Public MaterialTaxType As Integer
    End Class

    Public Class MaterialUnitForDocDetail_Data
        Public UnitLargeID As Integer
        Public UnitLargeName As String = ""
        Public DefaultPrice As Decimal
        ''' <summary>
        ''' Set for the unit whose UnitSmallRatio is 1.
        ''' </summary>
        Public IsDefault As Boolean
    End Class

    'Documents of purchase and receipt (statuses: 0 incomplete, 1 working, 2 approved, 99 cancelled)
    Public Class POSInventoryPOROModule

        ''' <summary>
        ''' Used by CalculateDetail, both to take VAT out of a price and to add it on top.
        ''' </summary>
        Private Const VATPercent As Decimal = 7
        Private objDB As POSMySQL.POSControl.CDBUtil
        Private objCnn As MySql.Data.MySqlClient.MySqlConnection
        Private staffID As Integer
        ''' <summary>
        ''' The staff's staffrole row; it stays Nothing when the staff is not found, and then every
        ''' StaffCan property is False.
        ''' </summary>
        Private rights As DataRow

        Public Sub New(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal staffID As Integer, ByVal invID As Integer, ByVal langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.staffID = staffID
            ' The constructor queries at once, so objCnn must already be open.
            Dim dt As DataTable = Query("SELECT r.* FROM staffs s INNER JOIN staffrole r ON s.StaffRoleID=r.StaffRoleID WHERE s.StaffID=@p0", staffID)
            If dt.Rows.Count > 0 Then rights = dt.Rows(0)
        End Sub

        Public ReadOnly Property StaffCanPODocument As Boolean
            Get
                ' The right is granted only when the role column equals 1.
                Return rights IsNot Nothing AndAlso rights("CanPODocument") = 1
            End Get
        End Property

        Public ReadOnly Property StaffCanApproveDocument As Boolean
            Get
                Return rights IsNot Nothing AndAlso rights("CanApproveDocument") = 1
            End Get
        End Property

        Public ReadOnly Property StaffCanCancelDocument As Boolean
            Get
                Return rights IsNot Nothing AndAlso rights("CanCancelDocument") = 1
            End Get
        End Property

#Region "Look-ups"

        Public Function ListInventoryName(ByVal staffRoleID As Integer, ByVal documentTypeID As Integer, ByRef list As List(Of ListInventory_Data), ByRef errorMessage As String) As Boolean
            ' Entries are appended to the caller's list, and the result is True whenever that list
            ' is not empty.
            For Each shop In ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, 0, staffRoleID)
                list.Add(New ListInventory_Data With {.InventoryID = shop.ProductLevelID, .InventoryName = shop.ProductLevelName})
            Next
            Return list.Count > 0
        End Function

        Public Function Vendor_ListVendorGroup(ByRef list As List(Of ListVendorGroup_Data), ByRef sql As String) As Boolean
            ' sql hands the query text back to the caller; the function returns True even when no
            ' group exists.
            sql = "SELECT VendorGroupID, VendorGroupName FROM vendorgroup ORDER BY VendorGroupID"
            For Each row As DataRow In Query(sql).Rows
                list.Add(New ListVendorGroup_Data With {.VendorGroupID = row("VendorGroupID"), .VendorGroupName = row("VendorGroupName")})
            Next
            Return True
        End Function

        Public Function Vendor_ListVendor(ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByRef list As List(Of ListVendorDetail_Data), ByRef sql As String) As Boolean
            ' Vendors are filtered by both group and shop, so a vendor from another shop in the
            ' same group is left out.
            sql = "SELECT VendorID, VendorName FROM vendors WHERE VendorGroupID=@p0 AND ShopID=@p1 ORDER BY VendorID"
            For Each row As DataRow In Query(sql, vendorGroupID, vendorShopID).Rows
                list.Add(New ListVendorDetail_Data With {.VendorID = row("VendorID"), .VendorName = row("VendorName")})
            Next
            Return True
        End Function

        Public Function Material_GetMaterialByCode(ByVal materialCode As String, ByVal docData As Document_Data, ByRef list As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
            For Each row As DataRow In Query("SELECT MaterialID, MaterialName, AddAmount, MaterialTaxType FROM materials WHERE MaterialCode=@p0", materialCode).Rows
                list.Add(New ListMaterialDetail_Data With {.MaterialID = row("MaterialID"), .MaterialName = row("MaterialName"), .AddAmount = row("AddAmount"), .MaterialTaxType = row("MaterialTaxType")})
            Next
            ' Rows are appended, and "No Data" is set only when the list is still empty
            ' afterwards.
            If list.Count = 0 Then resultText = "No Data"
            Return list.Count > 0
        End Function

        'The units of a material with their default prices; the unit of ratio 1 is the default one
        Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal docData As Document_Data, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal isSmallUnit As Boolean, ByVal shopID As Integer) As List(Of MaterialUnitForDocDetail_Data)
            Dim list As New List(Of MaterialUnitForDocDetail_Data)
            ' Units follow the material's small unit through unitratio, with the smallest ratio
            ' first; DefaultPrice is 0 when no materialdefaultprice row matches, through the LEFT
            ' JOIN and IFNULL.
            For Each row As DataRow In Query("SELECT u.UnitLargeID, l.UnitLargeName, u.UnitSmallRatio, IFNULL(p.DefaultPrice,0) AS DefaultPrice FROM materials m INNER JOIN unitratio u ON m.UnitSmallID=u.UnitSmallID " &
                                             "INNER JOIN unitlarge l ON u.UnitLargeID=l.UnitLargeID LEFT JOIN materialdefaultprice p ON p.MaterialID=m.MaterialID AND p.UnitLargeID=u.UnitLargeID WHERE m.MaterialID=@p0 ORDER BY u.UnitSmallRatio", materialID).Rows
                list.Add(New MaterialUnitForDocDetail_Data With {.UnitLargeID = row("UnitLargeID"), .UnitLargeName = row("UnitLargeName"), .DefaultPrice = row("DefaultPrice"), .IsDefault = (row("UnitSmallRatio") = 1)})
            Next
            Return list
        End Function

        'The staff's own document of that type that is still incomplete or working
        Public Function SearchWorkingDocumentForThisStaff(ByVal staffID As Integer, ByVal documentTypeID As Integer, ByRef foundDocument As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' Of several open documents, only the one with the highest DocumentID is taken.
            Dim dt As DataTable = Query("SELECT DocumentID, ShopID FROM document WHERE InsertStaffID=@p0 AND DocumentTypeID=@p1 AND DocumentStatus IN (0,1) ORDER BY DocumentID DESC LIMIT 1", staffID, documentTypeID)
            ' Short-circuits: there is no load when no row is found, and a failed load also counts
            ' as not found.
            foundDocument = dt.Rows.Count > 0 AndAlso LoadDocumentDetail(dt.Rows(0)("DocumentID"), dt.Rows(0)("ShopID"), False, 0, 0, docData, resultText)
            ' Replaces docData, so the caller never keeps an earlier document's data.
            If Not foundDocument Then docData = New Document_Data
            Return foundDocument
        End Function

        Public Function LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal forUpdate As Boolean, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' A document is keyed by both DocumentID and ShopID.
            Dim dt As DataTable = Query("SELECT d.*, IFNULL(t.DocumentTypeName,'') AS DocumentTypeName FROM document d LEFT JOIN documenttype t ON d.DocumentTypeID=t.DocumentTypeID WHERE d.DocumentID=@p0 AND d.ShopID=@p1", documentID, shopID)
            If dt.Rows.Count = 0 Then
                resultText = "Document " & documentID & " of inventory " & shopID & " not found"
                Return False
            End If
            Dim row As DataRow = dt.Rows(0)
            ' docData is rebuilt from scratch, which makes the totals below restart from zero on
            ' every load.
            docData = New Document_Data With {.DocumentID = documentID, .DocumentShopID = shopID, .DocumentTypeID = row("DocumentTypeID"), .DocumentTypeName = row("DocumentTypeName"),
                .DocumentNumber = row("DocumentNumber"), .DocumentDate = row("DocumentDate"), .DocumentStatus = row("DocumentStatus"), .VendorID = row("VendorID"), .VendorGroupID = row("VendorGroupID"),
                .VendorShopID = row("VendorShopID"), .InvoiceRef = row("InvoiceRef"), .DocumentNote = row("DocumentNote"), .InsertStaffID = row("InsertStaffID"), .UpdateStaffID = row("UpdateStaffID"),
                .ApproveDocStaffID = row("ApproveStaffID"), .CancelStaffID = row("CancelStaffID")}
            ' Lines are loaded in DocDetailID order, and UpdateDocDetailForRODocument relies on
            ' this order for indexList.
            For Each row In Query("SELECT dd.*, m.MaterialCode, m.MaterialName, IFNULL(l.UnitLargeName,'') AS UnitLargeName FROM docdetail dd INNER JOIN materials m ON dd.MaterialID=m.MaterialID " &
                                  "LEFT JOIN unitlarge l ON dd.UnitLargeID=l.UnitLargeID WHERE dd.DocumentID=@p0 AND dd.ShopID=@p1 ORDER BY dd.DocDetailID", documentID, shopID).Rows
                Dim detail As New DocDetail_Data With {.DocDetailID = row("DocDetailID"), .MaterialCode = row("MaterialCode"), .MaterialName = row("MaterialName"),
                    .UnitID = row("UnitLargeID"), .UnitName = row("UnitLargeName"), .Amount = row("Amount"), .PricePerUnit = row("PricePerUnit"), .DiscountAmount = row("DiscountAmount"),
                    .DiscountPercent = row("DiscountPercent"), .MaterialDiscount = row("MaterialDiscount"), .MaterialNetPrice = row("MaterialNetPrice"), .MaterialVAT = row("MaterialVAT"), .MaterialVATType = row("MaterialVATType")}
                docData.DocDetailList.Add(detail)
                With docData.DocSummary
                    ' For example, amount 3 at price 10 with discount amount 5 and VAT type 2 adds
                    ' SubTotal 30, Discount 5, NetPrice 25, TotalVAT 1.75 and GrandTotal 26.75.
                    .SubTotal += detail.Amount * detail.PricePerUnit
                    .Discount += detail.MaterialDiscount
                    .NetPrice += detail.MaterialNetPrice
                    .TotalVAT += detail.MaterialVAT
                    .GrandTotal += detail.LineTotal
                End With
            Next
            Return True
        End Function

#End Region

#Region "Rules"

        'The line's total: amount times price less the discount (an amount, or a percent), with VAT on top for VAT type 2
        Public Function CalculateMaterialTotalPrice(ByVal amount As Decimal, ByVal pricePerUnit As Decimal, ByVal discount As Decimal, ByVal isPercentDiscount As Boolean, ByVal vatType As Integer) As Decimal
            ' The discount goes to one slot and the other gets 0; for example, 2 at 50 with 10
            ' percent gives net 90, so type 1 returns 90 and type 2 returns 96.3.
            Return CalculateDetail(amount, pricePerUnit, If(isPercentDiscount, 0, discount), If(isPercentDiscount, discount, 0), vatType).LineTotal
        End Function

        'VAT type 0 none, 1 included in the price, 2 added on top
        Private Function CalculateDetail(ByVal amount As Decimal, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer) As DocDetail_Data
            Dim detail As New DocDetail_Data With {.Amount = amount, .PricePerUnit = pricePerUnit, .DiscountAmount = discountAmount, .DiscountPercent = discountPercent, .MaterialVATType = vatType}
            ' A percent above 0 wins, and a percent of 0 falls back to the amount, so both may be
            ' passed.
            detail.MaterialDiscount = If(discountPercent > 0, amount * pricePerUnit * discountPercent / 100, discountAmount)
            detail.MaterialNetPrice = amount * pricePerUnit - detail.MaterialDiscount
            Select Case vatType
                Case 1
                    ' The VAT is taken out of a gross price: a net of 107 holds 7.
                    detail.MaterialVAT = detail.MaterialNetPrice * VATPercent / (100 + VATPercent)
                Case 2
                    ' The VAT is added on top: a net of 100 adds 7; any vatType other than 1 or 2
                    ' leaves the VAT at 0.
                    detail.MaterialVAT = detail.MaterialNetPrice * VATPercent / 100
            End Select
            Return detail
        End Function

        Private Function CheckState(ByVal docData As Document_Data, ByVal allowed As Boolean, ByVal statuses As Integer(), ByVal action As String, ByRef resultText As String) As Boolean
            Dim inState As Boolean = Array.IndexOf(statuses, docData.DocumentStatus) >= 0
            ' A missing right is reported before a wrong status.
            If Not allowed Then
                resultText = "This staff may not " & action & " this document"
            ElseIf Not inState Then
                resultText = "A document in status " & docData.DocumentStatus & " can't " & action
            End If
            Return allowed AndAlso inState
        End Function

#End Region

#Region "Changes"

        Public Function NewPODirectRODocument(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' A new Document_Data has status -1, so only the PO right decides the check.
            If Not CheckState(New Document_Data, StaffCanPODocument, {-1}, "create", resultText) Then Return False
            ' The value returned by Execute is used as the new DocumentID; the document starts at
            ' status 0 with no number.
            Dim documentID As Integer = Execute("INSERT INTO document (ShopID, DocumentTypeID, DocumentDate, DocumentStatus, InsertStaffID) VALUES (@p0,@p1,@p2,0,@p3)", inventoryID, documentTypeID, Date.Now.Date, staffID)
            Return LoadDocumentDetail(documentID, inventoryID, False, 0, 0, docData, resultText)
        End Function

        'A new incomplete document with the vendor and the lines of an earlier one
        Public Function NewPODirectRODocumentFromTemplate(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            Dim template As New Document_Data
            ' The right is checked before the template is loaded, and a missing template stops
            ' creation before any insert.
            If Not CheckState(template, StaffCanPODocument, {-1}, "create", resultText) OrElse Not LoadDocumentDetail(templateID, templateShopID, False, 0, 0, template, resultText) Then Return False
            Dim documentID As Integer = Execute("INSERT INTO document (ShopID, DocumentTypeID, DocumentDate, DocumentStatus, VendorID, VendorGroupID, VendorShopID, InsertStaffID) VALUES (@p0,@p1,@p2,0,@p3,@p4,@p5,@p6)",
                                                inventoryID, documentTypeID, documentDate, template.VendorID, template.VendorGroupID, template.VendorShopID, staffID)
            ' The lines are copied with their stored discount, net price and VAT values, without
            ' recalculating them.
            Execute("INSERT INTO docdetail (DocumentID, ShopID, MaterialID, UnitLargeID, Amount, PricePerUnit, DiscountAmount, DiscountPercent, MaterialDiscount, MaterialNetPrice, MaterialVAT, MaterialVATType) " &
                    "SELECT @p0, @p1, MaterialID, UnitLargeID, Amount, PricePerUnit, DiscountAmount, DiscountPercent, MaterialDiscount, MaterialNetPrice, MaterialVAT, MaterialVATType FROM docdetail WHERE DocumentID=@p2 AND ShopID=@p3 ORDER BY DocDetailID",
                    documentID, inventoryID, templateID, templateShopID)
            Return LoadDocumentDetail(documentID, inventoryID, False, 0, 0, docData, resultText)
        End Function

        'Stores the header; an incomplete document becomes a working one and gets the next number of its inventory and type
        Public Function SaveDirectRODocumentDataIntoDB(ByRef docData As Document_Data, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal note As String, ByVal invoiceNo As String, ByRef resultText As String) As Boolean
            ' No right is checked; only status 0 or 1 may be saved.
            If Not CheckState(docData, True, {0, 1}, "be saved", resultText) Then Return False
            Dim documentNumber As String = docData.DocumentNumber
            If docData.DocumentStatus = 0 Then
                ' Numbered counts the documents of this shop and type that already have a number,
                ' cancelled ones included; a documenttype row must exist for the next line.
                Dim dt As DataTable = Query("SELECT t.DocumentTypeHeader, (SELECT COUNT(*) FROM document d WHERE d.ShopID=@p0 AND d.DocumentTypeID=t.DocumentTypeID AND d.DocumentNumber<>'') AS Numbered FROM documenttype t WHERE t.DocumentTypeID=@p1", docData.DocumentShopID, docData.DocumentTypeID)
                ' For example, with 41 numbered documents, the new number is the type header
                ' followed by "000042".
                documentNumber = dt.Rows(0)("DocumentTypeHeader") & (CInt(dt.Rows(0)("Numbered")) + 1).ToString("000000")
            End If
            ' The status always becomes 1, and an already working document keeps its number.
            Execute("UPDATE document SET DocumentDate=@p0, VendorID=@p1, VendorGroupID=@p2, VendorShopID=@p3, DocumentNote=@p4, InvoiceRef=@p5, DocumentNumber=@p6, DocumentStatus=1, UpdateStaffID=@p7 WHERE DocumentID=@p8 AND ShopID=@p9",
                    documentDate, vendorID, vendorGroupID, vendorShopID, note, invoiceNo, documentNumber, staffID, docData.DocumentID, docData.DocumentShopID)
            Return LoadDocumentDetail(docData.DocumentID, docData.DocumentShopID, False, 0, 0, docData, resultText)
        End Function

        Public Function AddDocDetailForRODocument(ByRef docData As Document_Data, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean
            ' A DocDetailID of 0 tells SaveDocDetail to insert.
            Return SaveDocDetail(docData, 0, materialID, amount, unitID, pricePerUnit, discountAmount, discountPercent, vatType, resultText)
        End Function

        'Changes the line at indexList of DocDetailList
        Public Function UpdateDocDetailForRODocument(ByRef docData As Document_Data, ByVal indexList As Integer, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean
            ' Guards indexList against the loaded list, which may be out of date.
            If indexList < 0 OrElse indexList >= docData.DocDetailList.Count Then
                resultText = "The line to change is no longer in the document"
                Return False
            End If
            Return SaveDocDetail(docData, docData.DocDetailList(indexList).DocDetailID, materialID, amount, unitID, pricePerUnit, discountAmount, discountPercent, vatType, resultText)
        End Function

        Private Function SaveDocDetail(ByRef docData As Document_Data, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean
            ' Lines are accepted only at status 1, so a new document must be saved once before it
            ' takes lines.
            If Not CheckState(docData, True, {1}, "take lines", resultText) Then Return False
            Dim d As DocDetail_Data = CalculateDetail(amount, pricePerUnit, discountAmount, discountPercent, vatType)
            ' The array order matches @p0 to @p12: the insert uses up to @p11, and only the update
            ' reads docDetailID as @p12.
            Dim values As Object() = {docData.DocumentID, docData.DocumentShopID, materialID, unitID, amount, pricePerUnit, discountAmount, discountPercent, d.MaterialDiscount, d.MaterialNetPrice, d.MaterialVAT, vatType, docDetailID}
            If docDetailID = 0 Then
                Execute("INSERT INTO docdetail (DocumentID, ShopID, MaterialID, UnitLargeID, Amount, PricePerUnit, DiscountAmount, DiscountPercent, MaterialDiscount, MaterialNetPrice, MaterialVAT, MaterialVATType) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11)", values)
            Else
                ' The WHERE also names the document and shop, so an ID from another document
                ' changes nothing.
                Execute("UPDATE docdetail SET MaterialID=@p2, UnitLargeID=@p3, Amount=@p4, PricePerUnit=@p5, DiscountAmount=@p6, DiscountPercent=@p7, MaterialDiscount=@p8, MaterialNetPrice=@p9, MaterialVAT=@p10, MaterialVATType=@p11 WHERE DocDetailID=@p12 AND DocumentID=@p0 AND ShopID=@p1", values)
            End If
            ' Writes back the same status to record the UpdateStaffID, then reloads so that the
            ' lines and totals show the change.
            Return SetStatus(docData, docData.DocumentStatus, "UpdateStaffID", resultText)
        End Function

        Public Function DeleteDocDetail(ByVal docDetailID() As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            If Not CheckState(docData, True, {1}, "take lines", resultText) Then Return False
            For Each id In docDetailID
                ' Each delete is limited to this document, so IDs that do not belong to it remove
                ' nothing.
                Execute("DELETE FROM docdetail WHERE DocDetailID=@p0 AND DocumentID=@p1 AND ShopID=@p2", id, docData.DocumentID, docData.DocumentShopID)
            Next
            Return SetStatus(docData, docData.DocumentStatus, "UpdateStaffID", resultText)
        End Function

        Public Function ApprovePODocumentData(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' Approval requires the right and status 1, and it moves the document to status 2.
            Return CheckState(docData, StaffCanApproveDocument, {1}, "be approved", resultText) AndAlso SetStatus(docData, 2, "ApproveStaffID", resultText)
        End Function

        Public Function CancelDocument(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' A document at status 0, 1 or 2 may be cancelled; at 99 it is refused.
            Return CheckState(docData, StaffCanCancelDocument, {0, 1, 2}, "be cancelled", resultText) AndAlso SetStatus(docData, 99, "CancelStaffID", resultText)
        End Function

        'Sets the status and the staff column that records who did it, then reloads docData
        Private Function SetStatus(ByRef docData As Document_Data, ByVal status As Integer, ByVal staffColumn As String, ByRef resultText As String) As Boolean
            ' The column name goes into the SQL text itself; callers in this class pass
            ' UpdateStaffID, ApproveStaffID or CancelStaffID.
            Execute("UPDATE document SET DocumentStatus=@p0, " & staffColumn & "=@p1 WHERE DocumentID=@p2 AND ShopID=@p3", status, staffID, docData.DocumentID, docData.DocumentShopID)
            Return LoadDocumentDetail(docData.DocumentID, docData.DocumentShopID, False, 0, 0, docData, resultText)
        End Function

#End Region

        Private Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            ' Values bind by position to @p0, @p1 and so on, always on the connection given to the
            ' constructor.
            Return POSMySQL.POSControl.DBParam.List(objCnn, sql, values)
        End Function

        Private Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            ' Callers use the returned Integer as the new row's ID after an INSERT.
            Return POSMySQL.POSControl.DBParam.Execute(objCnn, sql, values)
        End Function

    End Class

End Namespace
