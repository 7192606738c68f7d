Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' The tests share one database and the started sites (the admin's site settings, the cached
' content), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCollectionOrderer("Tests.RestartsFirst", "Tests")>

''' <summary>
''' Sends the requests a browser sends to a Web Forms page: GET, then full postbacks of the last
''' page's form with its hidden fields, current input values and the event target or button.
''' </summary>
Public Class Browser
    Public Shared ReadOnly AdminUrl As String = If(Environment.GetEnvironmentVariable("BXCMS_ADMIN_URL"), "http://127.0.0.1:8080/")
    Public ReadOnly Cookies As CookieContainer
    Private ReadOnly _client As HttpClient
    Public Property Html As String = ""
    Public Property Url As Uri

    ''' <summary>With the cookies of another browser: a second window of the same session (a popup).</summary>
    Public Sub New(Optional ByVal sharedCookies As CookieContainer = Nothing)
        Cookies = If(sharedCookies, New CookieContainer())
        _client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = True})
        _client.Timeout = TimeSpan.FromMinutes(3)
    End Sub

    Public Function [Get](ByVal address As String) As String
        Return Keep(_client.GetAsync(New Uri(New Uri(AdminUrl), address)).Result)
    End Function

    ''' <summary>Posts the form; target is an event target (link) or, with isButton, a button's name.</summary>
    Public Function Post(ByVal target As String, Optional ByVal fields As Dictionary(Of String, String) = Nothing, Optional ByVal isButton As Boolean = False, Optional ByVal argument As String = "") As String
        Dim values As Dictionary(Of String, String) = FormValues()
        values("__EVENTTARGET") = If(isButton, "", target)
        values("__EVENTARGUMENT") = argument
        If isButton Then values(target) = "x"
        If fields IsNot Nothing Then
            For Each f In fields
                ' Nothing leaves the field out, as a browser does with an unchecked box.
                If f.Value Is Nothing Then values.Remove(f.Key) Else values(f.Key) = f.Value
            Next
        End If
        Dim action As String = Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value
        ' Encoded here: Mono's FormUrlEncodedContent refuses values over 65519 characters (large view states).
        Dim content As New StringContent(String.Join("&", values.Select(Function(v) WebUtility.UrlEncode(v.Key) & "=" & WebUtility.UrlEncode(v.Value))),
                                         Text.Encoding.UTF8, "application/x-www-form-urlencoded")
        Return Keep(_client.PostAsync(New Uri(Url, WebUtility.HtmlDecode(action)), content).Result)
    End Function

    ''' <summary>The name of the first input/select whose name ends with the given id, else the event target of such a link.</summary>
    Public Function NameOf_(ByVal id As String) As String
        Dim m As Match = Regex.Match(Html, "name=""([^""]*\$" & Regex.Escape(id) & ")""")
        If Not m.Success Then m = Regex.Match(Html, "name=""(" & Regex.Escape(id) & ")""")
        If Not m.Success Then m = Regex.Match(Html, "__doPostBack\(&#39;([^&]*\$" & Regex.Escape(id) & ")&#39;")
        Return m.Groups(1).Value
    End Function

    ''' <summary>The event target of the first link whose text is the given text.</summary>
    Public Function LinkTarget(ByVal text As String) As String
        Return Regex.Match(Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & Regex.Escape(WebUtility.HtmlEncode(text)) & "</a>").Groups(1).Value
    End Function

    ''' <summary>Posts the form as multipart/form-data, pressing the button, with a file in the file input fileField.</summary>
    Public Function Upload(ByVal button As String, ByVal fileField As String, ByVal fileName As String, ByVal data As Byte()) As String
        Dim content As New MultipartFormDataContent()
        Dim values As Dictionary(Of String, String) = FormValues()
        values("__EVENTTARGET") = ""
        values("__EVENTARGUMENT") = ""
        values(button) = "x"
        For Each v In values
            content.Add(New StringContent(v.Value), v.Key)
        Next
        content.Add(New ByteArrayContent(data), fileField, fileName)
        Dim action As String = Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value
        Return Keep(_client.PostAsync(New Uri(Url, WebUtility.HtmlDecode(action)), content).Result)
    End Function

    Private Function FormValues() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim tag As String = m.Value
            Dim name As String = Attr(tag, "name")
            If name Is Nothing OrElse tag.Contains(" disabled=") Then Continue For
            Dim type As String = If(Attr(tag, "type"), "text").ToLower()
            If type = "submit" OrElse type = "button" OrElse type = "image" OrElse type = "file" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not tag.Contains("checked") Then Continue For
            values(name) = WebUtility.HtmlDecode(If(Attr(tag, "value"), If(type = "checkbox", "on", "")))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim sel As Match = Regex.Match(m.Groups(2).Value, "<option[^>]*selected[^>]*value=""([^""]*)""|<option[^>]*value=""([^""]*)""[^>]*selected")
            If sel.Success Then values(m.Groups(1).Value) = WebUtility.HtmlDecode(sel.Groups(1).Value & sel.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            ' A browser drops one line break right after <textarea>.
            values(m.Groups(1).Value) = Regex.Replace(WebUtility.HtmlDecode(m.Groups(2).Value), "^\r?\n", "")
        Next
        Return values
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    Private Function Keep(ByVal response As HttpResponseMessage) As String
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function
End Class
