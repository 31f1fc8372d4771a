<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Uses the pages over HTTP as a browser does: cookies, redirects, and forms posted back with their fields
Public Class Browser
    ''' <summary>
    ''' Set APP_URL to test a server elsewhere; the default is a local port.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As New Uri(If(Environment.GetEnvironmentVariable("APP_URL"), "http://127.0.0.1:8080/"))
    ''' <summary>
    ''' The cookie container keeps the sign-in cookie between requests; automatic redirects are off
    ''' so Send can follow them and record each hop.
    ''' </summary>
    Private ReadOnly client As New System.Net.Http.HttpClient(New System.Net.Http.HttpClientHandler With {.CookieContainer = New System.Net.CookieContainer, .AllowAutoRedirect = False})
    Public Html As String = ""
    Public Url As Uri = BaseUrl
    ''' <summary>
    ''' Path and query of each hop of the last request, cleared at its start; index 0 is the first
    ''' redirect.
    ''' </summary>
    Public Redirects As New List(Of String)

    'Signs the staff in through the sign-in stand-in, which opens the page
    Public Sub New(Optional staffID As Integer = 2, Optional langID As Integer = 1)
        ' A staffID of 0 or less skips sign-in and leaves the browser on BaseUrl with no cookie.
        If staffID > 0 Then Open("/stubs/SignIn.aspx?StaffID=" & staffID & "&LangID=" & langID)
    End Sub

    Public Function Open(path As String) As String
        ' Relative paths resolve against the current page, so a path such as ../x works from
        ' wherever the last request ended.
        Return Send(New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Get, New Uri(Url, System.Net.WebUtility.HtmlDecode(path))))
    End Function

    'Posts the form back as when the control named target is used; changes are "name=value"
    Public Function Post(target As String, ParamArray changes() As String) As String
        Return PostFile(target, Nothing, changes)
    End Function

    Public Function PostFile(target As String, fileText As String, ParamArray changes() As String) As String
        ' Collects fields as a browser submits them: named inputs that are not disabled and not
        ' submit, button or file, with checkboxes and radios only when ticked.
        Dim fields As New List(Of KeyValuePair(Of String, String))
        For Each tag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim type = Attr(tag.Value, "type")
            If Attr(tag.Value, "name") Is Nothing OrElse tag.Value.Contains("disabled=") OrElse {"submit", "button", "file"}.Contains(type) Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not tag.Value.Contains("checked") Then Continue For
            fields.Add(New KeyValuePair(Of String, String)(Attr(tag.Value, "name"), If(Attr(tag.Value, "value"), "")))
        Next
        For Each sel As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            ' A list sends its option marked selected, or else its first option; a list with no
            ' options, or one marked disabled, sends nothing.
            Dim options = Regex.Matches(sel.Groups(2).Value, "<option\b[^>]*>").Cast(Of Match).Select(Function(o) o.Value).ToList()
            Dim chosen = If(options.FirstOrDefault(Function(o) o.Contains("selected")), options.FirstOrDefault())
            If chosen IsNot Nothing AndAlso Not sel.Groups(1).Value.Contains("disabled=") Then fields.Add(New KeyValuePair(Of String, String)(Attr(sel.Groups(1).Value, "name"), Attr(chosen, "value")))
        Next
        For Each change In changes
            ' Each change replaces every field of that name, and its value is all the text after
            ' the first "=", so a value may itself hold "=" or commas.
            Dim name = change.Split("="c)(0)
            fields.RemoveAll(Function(f) f.Key = name)
            fields.Add(New KeyValuePair(Of String, String)(name, change.Substring(name.Length + 1)))
        Next
        ' If target is a submit button, its name and value go as if it were clicked; otherwise
        ' target goes as __EVENTTARGET, as an auto-postback control sends it.
        Dim button = Regex.Match(Html, "<input type=""submit"" name=""" & target & """[^>]*>")
        ' The page's own hidden __EVENTTARGET would otherwise be sent twice.
        fields.RemoveAll(Function(f) f.Key = "__EVENTTARGET")
        fields.Add(New KeyValuePair(Of String, String)(If(button.Success, target, "__EVENTTARGET"), If(button.Success, Attr(button.Value, "value"), target)))
        Dim content As New System.Net.Http.MultipartFormDataContent
        For Each f In fields
            content.Add(New System.Net.Http.StringContent(f.Value), f.Key)
        Next
        If fileText IsNot Nothing Then content.Add(New System.Net.Http.ByteArrayContent(System.Text.Encoding.UTF8.GetBytes(fileText)), "FileUpload1", "import.txt")
        Dim action = Regex.Match(Html, "<form [^>]*action=""([^""]*)""").Groups(1).Value
        Return Send(New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, New Uri(Url, System.Net.WebUtility.HtmlDecode(action))) With {.Content = content})
    End Function

    Private Function Send(request As System.Net.Http.HttpRequestMessage) As String
        Redirects.Clear()
        Dim response = client.SendAsync(request).Result
        ' Only 302 is followed; each hop is a GET to Location resolved against the previous
        ' address, so a POST that redirects ends on a GET, as in a browser.
        While CInt(response.StatusCode) = 302
            request = New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Get, New Uri(request.RequestUri, response.Headers.Location))
            Redirects.Add(request.RequestUri.PathAndQuery)
            response = client.SendAsync(request).Result
        End While
        Url = request.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        ' Fails the test on a final status outside 2xx, with the body as the message; Html and Url
        ' are already set by then.
        Assert.True(response.IsSuccessStatusCode, Html)
        Return Html
    End Function

    Public Shared Function Attr(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\b" & name & "=""([^""]*)""")
        Return If(m.Success, System.Net.WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    'The text of the element with that id
    Public Function Text(id As String) As String
        ' Takes the text up to the element's next tag; with no such id it gives an empty string.
        Return System.Net.WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    'The value of an input, or the chosen option of a list
    Public Function Value(id As String) As String
        Dim input = Regex.Match(Html, "<input\b[^>]*id=""" & id & """[^>]*>")
        If input.Success Then Return If(Attr(input.Value, "value"), "")
        ' If no input has that id, looks in the list with that id for the option marked
        ' selected="selected"; with none it gives Nothing, whereas PostFile falls back to the
        ' first option.
        Dim sel = Regex.Match(Html, "id=""" & id & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return Attr(Regex.Match(sel, "<option selected=""selected""[^>]*>").Value, "value")
    End Function

    'The tag of the element with that id
    Public Function Tag(id As String) As String
        Return Regex.Match(Html, "<[a-z]+ [^>]*id=""" & id & """[^>]*>").Value
    End Function

End Class

'The page's database, for setting the scene of a test
Public Module Db

    ''' <summary>
    ''' Reads the connection string from the first add element of src/web.config, two folders up
    ''' from the test output, and opens a new connection per call; UPDATEs also run here and fill an
    ''' empty table.
    ''' </summary>
    Public Function List(sql As String) As Data.DataTable
        Dim config = Xml.Linq.XDocument.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src", "web.config"))
        Using cnn As New MySql.Data.MySqlClient.MySqlConnection(config...<add>.First().@connectionString)
            Dim dt As New Data.DataTable
            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter(sql, cnn)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    'Cancels what the staff left open, so that the page starts with no working document
    Public Sub ClearWorkingDocuments(staffID As Integer)
        ' Status 0 and 1 are the Incomplete and Working states the tests check, and 99 is
        ' Cancelled.
        List("UPDATE document SET DocumentStatus=99 WHERE InsertStaffID=" & staffID & " AND DocumentStatus IN (0,1)")
    End Sub

End Module

Public Module Flows

    'Staff 2 signed in on a new working document of vendor 1 in group 1, with a line of each material code
    Public Function WorkingDocument(ParamArray codes() As String) As Browser
        Db.ClearWorkingDocuments(2)
        Dim b As New Browser()
        b.Post("btnCreateDocument")
        ' Picking group 1 posts back so the vendor list holds that group's vendors before vendor 1
        ' is saved with the header.
        b.Post("ddlVendorGroup", "ddlVendorGroup=1")
        b.Post("btnSave", "ddlVendor=1", "txtInvoice=INV-1")
        For Each code In codes
            ' Typing a code posts back to look up the material and fill the line; saving then adds
            ' it.
            b.Post("txtCode", "txtCode=" & code)
            b.Post("btnSaveMaterial")
        Next
        Return b
    End Function

    'The page's address for a document, as its links give it to the staff
    Public Function DocumentPage(documentID As String, action As Integer, Optional staffID As Integer = 2) As String
        Return "/Inventory/ReceiveFromOrder.aspx?Action=" & action & "&DocumentID=" & documentID & "&DocumentShopID=1&LangID=1&StaffID=" & staffID & "&StaffRoleID=" & staffID & "&InvenID=1"
    End Function

End Module
