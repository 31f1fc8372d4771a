Namespace ClsWebInventory

    Public Class ListItem_Data
        ''' <summary>
        ''' Status lists carry the stored code 0, 1, 2 or 99 here; the date lists carry the year,
        ''' month or day number.
        ''' </summary>
        Public Value As Integer
        Public Text As String = ""
    End Class

    ''' <summary>
    ''' Adds no members of its own, so the date lists get a separate type while keeping the same
    ''' Value and Text pair.
    ''' </summary>
    Public Class DropDownListDate_Data
        Inherits ListItem_Data
    End Class

    ''' <summary>
    ''' ProductLevelID and ProductLevelName come straight from a productlevel row whose IsInventory
    ''' is 1.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelID As Integer
        Public ProductLevelName As String = ""
    End Class

    Public Class PropertyValue_Data
        ''' <summary>
        ''' Stays 0 unless GetPropertyValue finds the property row.
        ''' </summary>
        Public HasTemplateFeature As Integer
    End Class

    Public Class Staff_Data
        Public StaffFirstName As String = ""
        Public StaffLastName As String = ""
    End Class

    Public Class Documents

        'The button disables itself when clicked, so that the form is posted once
        Public Shared Sub ClickOnceButton(ByVal page As System.Web.UI.Page, ByVal button As System.Web.UI.HtmlControls.HtmlButton)
            ' Assigning the attribute replaces any onclick handler already set on the button.
            button.Attributes("onclick") = "this.disabled=true;"
        End Sub

        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            ' Language 2 gets the second set of names; every other langID, including 0, gets the
            ' English set.
            Dim names As String() = If(langID = 2, {"ไม่สมบูรณ์", "ระหว่างดำเนินการ", "อนุมัติแล้ว", "ยกเลิกแล้ว"}, {"Incomplete", "Working", "Approved", "Cancelled"})
            ' The codes match the document statuses that POSInventoryPOROModule stores (0, 1, 2
            ' and 99), and names(i) pairs with values(i), so both arrays must keep the same order
            ' and length.
            Dim values As Integer() = {0, 1, 2, 99}
            Dim list As New List(Of ListItem_Data)
            For i = 0 To values.Length - 1
                list.Add(New ListItem_Data With {.Value = values(i), .Text = names(i)})
            Next
            Return list
        End Function

    End Class

    Public Class Shops

        Public Class DropDownListDate

            'The current year and the count years before it; LangID 2 names them in the Buddhist era
            Public Shared Function Year(ByVal langID As Integer, ByVal count As Integer) As List(Of DropDownListDate_Data)
                Dim list As New List(Of DropDownListDate_Data)
                ' Years run oldest first; for example, count 2 gives three entries ending at the
                ' current year, count 0 gives only the current year, and a negative count gives an
                ' empty list.
                For y = Now.Year - count To Now.Year
                    ' Only Text is shifted by 543 for language 2, so the posted Value is always
                    ' the Gregorian year.
                    list.Add(New DropDownListDate_Data With {.Value = y, .Text = If(langID = 2, y + 543, y)})
                Next
                Return list
            End Function

            Public Shared Function Month(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                ' Month names come from the culture's own calendar text, so no month names are
                ' kept in this code.
                Dim names As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo(If(langID = 2, "th-TH", "en-US")).DateTimeFormat
                Dim list As New List(Of DropDownListDate_Data)
                For m = 1 To 12
                    list.Add(New DropDownListDate_Data With {.Value = m, .Text = names.GetMonthName(m)})
                Next
                Return list
            End Function

            Public Shared Function Day(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim list As New List(Of DropDownListDate_Data)
                ' Always 31 entries, whatever the chosen month; Text is the day number itself.
                For d = 1 To 31
                    list.Add(New DropDownListDate_Data With {.Value = d, .Text = d})
                Next
                Return list
            End Function

        End Class

        Public Shared Function InventoryDefault(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal cnn As MySql.Data.MySqlClient.MySqlConnection, ByVal staffRoleID As Integer, ByRef list As List(Of Shop_Data), ByRef errorMessage As String) As Boolean
            ' Entries are appended to the caller's list without clearing it, so True can also come
            ' from items that were already there.
            list.AddRange(GetInventoryView(objDB, cnn, 0, staffRoleID))
            Return list.Count > 0
        End Function

        'The inventory invID, or every inventory when invID is 0
        Public Shared Function GetInventoryView(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal cnn As MySql.Data.MySqlClient.MySqlConnection, ByVal invID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            Dim list As New List(Of Shop_Data)
            ' The one query serves both cases: with invID 0 the test @p0=0 holds for every row,
            ' and otherwise only the row with that ProductLevelID passes.
            For Each row As DataRow In POSMySQL.POSControl.DBParam.List(cnn, "SELECT ProductLevelID, ProductLevelName FROM productlevel WHERE IsInventory=1 AND (@p0=0 OR ProductLevelID=@p0) ORDER BY ProductLevelID", invID).Rows
                list.Add(New Shop_Data With {.ProductLevelID = row("ProductLevelID"), .ProductLevelName = row("ProductLevelName")})
            Next
            Return list
        End Function

        'ProgramPropertyValue of ProgramTypeID 3, PropertyID 20: 1 when documents may be made from a template
        Public Shared Function GetPropertyValue(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal cnn As MySql.Data.MySqlClient.MySqlConnection) As PropertyValue_Data
            Dim data As New PropertyValue_Data
            Dim dt As DataTable = objDB.List("SELECT PropertyValue FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=20 AND KeyID=1", cnn)
            ' Only the first matching row is read; with no row, HasTemplateFeature stays 0.
            If dt.Rows.Count > 0 Then data.HasTemplateFeature = dt.Rows(0)("PropertyValue")
            Return data
        End Function

    End Class

    Public Class Staffs

        Public Shared Function StaffInfo(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal cnn As MySql.Data.MySqlClient.MySqlConnection, ByVal staffID As Integer, ByRef staff As Staff_Data, ByRef errorMessage As String) As Boolean
            Dim dt As DataTable = POSMySQL.POSControl.DBParam.List(cnn, "SELECT StaffFirstName, StaffLastName FROM staffs WHERE StaffID=@p0", staffID)
            ' On a miss, staff keeps whatever the caller passed in, and errorMessage names the
            ' missing ID.
            If dt.Rows.Count = 0 Then
                errorMessage = "Staff " & staffID & " not found"
                Return False
            End If
            ' A new object is assigned through ByRef, so the caller's variable is replaced rather
            ' than filled in.
            staff = New Staff_Data With {.StaffFirstName = dt.Rows(0)("StaffFirstName"), .StaffLastName = dt.Rows(0)("StaffLastName")}
            Return True
        End Function

    End Class

End Namespace
