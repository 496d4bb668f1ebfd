Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' A browser's part for the tests: keeps the session cookie, remembers the last page's form
''' fields and posts them back with the changes a test makes, as a user's postback would.
''' </summary>
Public Class WebSession
    ''' <summary>
    ''' The site under test is read from INSPECT_URL, falling back to a local address.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("INSPECT_URL"), "http://127.0.0.1:8080")

    Private ReadOnly client As HttpClient
    Public Html As String
    Public Url As String
    Public LastResponse As HttpResponseMessage
    Public Bytes As Byte()

    Public Sub New()
        ' The cookie container carries the session cookie between requests. Redirects are
        ' followed, so Url ends up as the final address.
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = True})
        client.Timeout = TimeSpan.FromMinutes(3)
    End Sub

    ''' <summary>A session signed in through the sign-in stand-in for this Republic of China year.</summary>
    Public Shared Function SignedIn() As WebSession
        Dim s As New WebSession()
        ' The sign-in page has to be fetched first, because Post posts back the form of the last
        ' page.
        s.GetPage("/stubs/SignIn.aspx")
        s.Post("BtnSignIn", New Dictionary(Of String, String) From {
            {"TBUserNo", "T01"}, {"TBUserName", "測試者"}, {"TBUnitNo", "U1"}, {"TBUnitName", "測試單位"},
            {"TBTeamNo", "T1"}, {"TBTeamName", "測試組"}})
        Assert.Contains("已登入", s.Html)
        Return s
    End Function

    Public Function GetPage(ByVal path As String) As String
        ' The path is appended to BaseUrl as it stands, so it must start with "/".
        Return Send(New HttpRequestMessage(HttpMethod.Get, BaseUrl & path))
    End Function

    ''' <summary>Posts the last page's form back, pressing the named button (or raising an event target).</summary>
    Public Function Post(ByVal button As String, Optional ByVal changes As Dictionary(Of String, String) = Nothing, Optional ByVal eventTarget As String = "", Optional ByVal eventArgument As String = "") As String
        ' Starting from every field of the last page keeps hidden state such as view state in the
        ' post. Changes then override fields, and a Nothing value removes a field.
        Dim fields As Dictionary(Of String, String) = FormFields()
        fields("__EVENTTARGET") = eventTarget
        fields("__EVENTARGUMENT") = eventArgument
        If changes IsNot Nothing Then
            For Each kv In changes
                If kv.Value Is Nothing Then fields.Remove(FieldName(kv.Key)) Else fields(FieldName(kv.Key)) = kv.Value
            Next
        End If
        ' An empty button name posts only the event target, as a postback raised by script would.
        If button <> "" Then fields(FieldName(button)) = "x"
        ' Takes the first form's action, resolved against the page address.
        Dim action As String = Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value
        Dim target As New Uri(New Uri(Url), WebUtility.HtmlDecode(action))
        Dim req As New HttpRequestMessage(HttpMethod.Post, target)
        req.Content = New FormUrlEncodedContent(fields)
        Return Send(req)
    End Function

    ''' <summary>The full name of the form field whose name ends with the given control ID.</summary>
    Public Function FieldName(ByVal id As String) As String
        ' Names starting with "__" are page-level hidden fields and are posted unchanged.
        If id.StartsWith("__") Then Return id
        ' Matches a name that is the ID alone or ends in "$" plus the ID; the first such field on
        ' the page wins. An unmatched ID is posted as given, so it can add a new field.
        Dim m As Match = Regex.Match(Html, "name=""([^""]*\$)?" & Regex.Escape(id) & """")
        If Not m.Success Then Return id
        Return m.Groups(1).Value & id
    End Function

    ''' <summary>The fields a browser would post: inputs with values, checked boxes, selected options, text areas.</summary>
    Public Function FormFields() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim tag As String = m.Value
            Dim type As String = Attr(tag, "type").ToLower()
            Dim name As String = Attr(tag, "name")
            If name = "" OrElse type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
            ' Unticked boxes and radios are not posted. A ticked box without a value posts "on",
            ' as a browser does.
            If (type = "checkbox" OrElse type = "radio") AndAlso Not tag.Contains("checked") Then Continue For
            fields(name) = If(type = "checkbox" AndAlso Attr(tag, "value") = "", "on", Attr(tag, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim opts As MatchCollection = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            Dim chosen As String = Nothing
            For Each o As Match In opts
                ' The first option is the default until a selected one is found. A select with no
                ' options posts nothing.
                If chosen Is Nothing OrElse o.Value.Contains("selected") Then chosen = Attr(o.Value, "value")
                If o.Value.Contains("selected") Then Exit For
            Next
            If chosen IsNot Nothing Then fields(WebUtility.HtmlDecode(m.Groups(1).Value)) = chosen
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            ' The newline right after the opening tag is dropped, as a browser drops it.
            fields(WebUtility.HtmlDecode(m.Groups(1).Value)) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        Return fields
    End Function

    ''' <summary>The names of the checkboxes with this ID, one per grid row, in page order.</summary>
    Public Function CheckBoxes(ByVal id As String) As List(Of String)
        ' Only boxes written exactly as type="checkbox" are found.
        Return (From m As Match In Regex.Matches(Html, "<input\b[^>]*type=""checkbox""[^>]*>")
                Let n = Attr(m.Value, "name") Where n.EndsWith("$" & id) Select n).ToList()
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        ' The attribute name goes into the pattern unescaped. A missing attribute gives "".
        Dim m As Match = Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function

    Private Function Send(ByVal req As HttpRequestMessage) As String
        LastResponse = client.SendAsync(req).Result
        Bytes = LastResponse.Content.ReadAsByteArrayAsync().Result
        Url = LastResponse.RequestMessage.RequestUri.ToString()
        Dim text As String = System.Text.Encoding.UTF8.GetString(Bytes)
        ' Html is replaced only by text responses or ones with no content type. After a file
        ' download it still holds the last page, so a later Post can post that form again.
        If LastResponse.Content.Headers.ContentType Is Nothing OrElse LastResponse.Content.Headers.ContentType.MediaType.StartsWith("text") Then Html = text
        Return text
    End Function
End Class
