Imports System.Web.UI
Imports System.Web
Imports System.Text
Imports System.Configuration
Imports BXMCSDBLayer
Imports UtilityLibrary


''' <summary>
''' Answers a content request for one content box as plain UTF-8 text, or clears this application's
''' stored copy of a box's content. Only rtype "cms" (read) and "clear" (clear, token-checked) are
''' handled.
''' </summary>
Public Class cms_Default
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected ReadOnly Property Profile As System.Web.Profile.DefaultProfile
        Get
            Return DirectCast(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property [ApplicationInstance] As ASP.global_asax
        Get
            Return DirectCast(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Handles only the first request, never postbacks. The installation check runs before any
    ''' query parameter is read. A failed check writes its message as the whole response body.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Dim messageText As String = ""

            ' Fails when the BXCMS connection string is absent or empty, and returns the reason in
            ' messageText.
            If Not (BXValidator.Validator.ValidateInstallation(messageText)) Then
                doExecuteContent(messageText)
                Response.End()
            Else
                doProcessRequest()
            End If
        End If
    End Sub

    Private Sub doProcessRequest()
        Dim messageText As String = ""

        ' Both rtype and box_id must be present and non-empty. Otherwise the request ends with an
        ' error before box_id is parsed.
        If Request.QueryString("rtype") Is Nothing Or Request.QueryString("rtype") = "" Or Request.QueryString("box_id") Is Nothing Or Request.QueryString("box_id") = "" Then
            doExecuteContent("Error: missing parameters")
            Response.End()
        Else
            Dim strBox_id As String = Request.QueryString("box_id")

            ' TryParse is used only as a test. Values such as "12a" or numbers beyond the Integer
            ' range are rejected here.
            If Not Integer.TryParse(strBox_id, Nothing) Then
                doExecuteContent("Error: invalid parameters")
                Response.End()
            Else
                ' The parse round-trip normalises the id, so "007" becomes "7". The Application
                ' key built here then matches the key that GetContent builds from the Integer.
                strBox_id = Integer.Parse(strBox_id).ToString()
                Dim pwd As String = Request.QueryString("pwd")

                ' rtype is matched case-insensitively, so "Clear" and "CLEAR" both take the clear
                ' branch.
                Select Case Request.QueryString("rtype").ToLower()
                    Case "clear"
                        ' The clear branch requires a token in pwd.
                        If pwd Is Nothing Or pwd = "" Then
                            doExecuteContent("Error: missing token parameter")
                            Response.End()
                        ElseIf ConfigurationManager.AppSettings.Item("LOGON_NAME") Is Nothing Or ConfigurationManager.AppSettings.Item("LOGON_NAME") = "" Then
                            doExecuteContent("Error: token is missing in application configuration")
                        ElseIf CryptoCore.Decrypt(pwd, messageText, Nothing) <> ConfigurationManager.AppSettings.Item("LOGON_NAME") Then
                            doExecuteContent("Access denied")
                            Response.End()
                        Else
                            Dim intIsDeploy As Integer = 0

                            ' Only "0" or "1" are accepted. A missing or other value leaves 0.
                            ' GetContent uses the same rule, so both build the same key; isDeploy
                            ' "1" with box 7 gives "bxcms_1_box_id_7".
                            If Not (ConfigurationManager.AppSettings.Item("isDeploy") Is Nothing) AndAlso ((ConfigurationManager.AppSettings.Item("isDeploy") = "1") Or (ConfigurationManager.AppSettings.Item("isDeploy") = "0")) Then
                                intIsDeploy = Integer.Parse(ConfigurationManager.AppSettings.Item("isDeploy"))
                            End If

                            ' Setting the entry to Nothing makes the next "cms" request for this
                            ' box miss the cache and reload from the database or service.
                            Me.Application.Item("bxcms_" & intIsDeploy.ToString() & "_box_id_" & strBox_id) = Nothing

                            ' box_url is optional. When given, the clear is passed on to that
                            ' address with the same token and box id, so the site's own copy is
                            ' cleared too.
                            If Not Request.QueryString("box_url") Is Nothing And Request.QueryString("box_url") <> "" Then
                                ' The separator depends on whether box_url already has a query
                                ' string: "&" is appended if it contains "?", otherwise "?". pwd
                                ' is URL-encoded so it travels as one query value.
                                Dim server_url As String = Request.QueryString("box_url") & IIf(Request.QueryString("box_url").Contains("?"), "&", "?") & "pwd=" & Server.UrlEncode(pwd) & "&box_id=" & strBox_id

                                ' The local entry is already cleared at this point, so a failed
                                ' forward reports its message even though this application's copy
                                ' is gone.
                                If Not (CacheCleaner.ClearClientCache(server_url, messageText)) Then
                                    doExecuteContent(messageText)
                                    Response.End()
                                    Exit Select
                                End If
                            End If

                            ' "OK" is written only after the local clear and, when box_url was
                            ' given, a successful forward.
                            doExecuteContent("OK")
                            Response.End()
                        End If
                    ' Reading content needs no token.
                    Case "cms"
                        GetContent(Integer.Parse(strBox_id))
                    Case Else
                        doExecuteContent("Error: request type is not recognized")
                        Response.End()
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Serves a box from an Application-level store keyed by deploy flag and box id. On a miss it
    ''' fetches rows from the local database (PI) or from the CMS service, rewrites matching img/a
    ''' URLs of the first row, stores the result and writes it. On a hit it writes the stored text
    ''' with the overwrite marker removed.
    ''' </summary>
    Private Sub GetContent(box_id As Integer)
        Dim content As String = ""
        Dim messageText As String
        Dim intIsDeploy As Integer = 0

        If Not (ConfigurationManager.AppSettings.Item("isDeploy") Is Nothing) AndAlso ((ConfigurationManager.AppSettings.Item("isDeploy") = "1") Or (ConfigurationManager.AppSettings.Item("isDeploy") = "0")) Then
            intIsDeploy = Integer.Parse(ConfigurationManager.AppSettings.Item("isDeploy"))
        End If

        If Me.Application.Item("bxcms_" & intIsDeploy.ToString() & "_box_id_" & box_id.ToString()) Is Nothing Then
            Dim use_local_db As Boolean = False
            Dim listResult As List(Of sp_content_deliveryResult) = Nothing
            messageText = ""

            ' Only the exact value "1" selects the local database. Any other value, or none, uses
            ' the service.
            If Not ConfigurationManager.AppSettings.Item("isLocalDB") Is Nothing AndAlso ConfigurationManager.AppSettings.Item("isLocalDB") = "1" Then
                use_local_db = True
            End If

            If use_local_db Then
                ' A Nothing result means failure, with the reason in messageText. The reason is
                ' logged and the caller gets an empty body.
                listResult = PI.DeliverContent(box_id, intIsDeploy, messageText)

                If listResult Is Nothing Then
                    Logger.LogEntry(messageText)
                    doExecuteContent("")
                    Response.End()
                    Exit Sub
                End If
            Else
                ' ConnectServiceCMS gives Nothing when it cannot connect, and its ConnectionError
                ' property then holds the reason.
                Dim ics As sv_cms.IcmsClient = ServiceConnector.ConnectServiceCMS()

                If ics Is Nothing Then
                    messageText = ServiceConnector.ConnectionError
                    Logger.LogEntry(messageText)
                    doExecuteContent("")
                    Response.End()
                    Exit Sub
                End If

                Dim cms_content_results As sp_content_deliveryResult() = Nothing
                ' The Finally closes the service connection even when DeliverContent throws.
                Try
                    cms_content_results = ics.DeliverContent(box_id, intIsDeploy, messageText)
                Finally
                    ServiceConnector.CloseService()
                End Try

                If cms_content_results Is Nothing Then
                    Logger.LogEntry(messageText)
                    doExecuteContent("")
                    Response.End()
                    Exit Sub
                Else
                    ' The array is turned into a list so both sources share the code below.
                    listResult = cms_content_results.ToList()
                End If
            End If

            ' No rows gives an empty body and nothing is stored, so the next request queries
            ' again.
            If listResult.Count() = 0 Then
                doExecuteContent("")
                Response.End()
            Else
                ' Only the first row is used. Its path_original and path_new are lower-cased
                ' because rewritten tags are lower-cased before matching.
                Dim item As sp_content_deliveryResult = listResult(0)
                content = item.content_text
                Dim path_original_lower As String = item.path_original.ToLower()
                Dim path_new_lower As String = item.path_new.ToLower()

                Dim textAfterTags As String = ""
                ' A quick pre-check over the whole text. Content without path_original, an "<img "
                ' or "<a ", and a ">" is stored unchanged.
                Dim hasTag As Boolean = (content.ToLower().Contains(path_original_lower) And (content.ToLower().Contains("<img ") Or content.ToLower().Contains("<a ")) And content.Contains(">"))

                If hasTag Then
                    Try
                        Dim textBeforeTag As String = ""
                        Dim tag As String = ""
                        Dim i As Integer = 0
                        Dim rewritten As String = ""
                        Dim isTerminatedSlash As String = ""
                        Dim attribute As String = ""

                        ' Each pass cuts the text before the first "<" and the tag up to the next
                        ' ">" off the front of content and appends both to rewritten. The loop
                        ' stops when no "<" is followed by a ">".
                        While InStr(content, "<") > 0 And InStr(InStr(content, "<") + 1, content, ">") > 0
                            ' Mid and InStr are 1-based. For "ab<img x>cd", "<" is at 3 and ">" at
                            ' 9, so tag is Mid(content,3,7)="<img x>". textBeforeTag is "ab" and
                            ' content becomes Mid(content,10)="cd".
                            tag = Mid(content, InStr(content, "<"), InStr(InStr(content, "<"), content, ">") - InStr(content, "<") + 1)
                            textBeforeTag = Mid(content, 1, InStr(content, "<") - 1)
                            content = Mid(content, textBeforeTag.Length + tag.Length + 1)
                            i = 0
                            isTerminatedSlash = ""

                            ' Other tags, including img/a tags that do not contain path_original,
                            ' pass through with their original case.
                            If tag.ToLower().Contains(path_original_lower) And (tag.ToLower().Contains("<img ") Or tag.ToLower().Contains("<a ")) Then
                                ' a tag that is rewritten is lower-cased first:
                                tag = tag.ToLower()

                                ' add attributes (if necessary):
                                Dim width As String = ""
                                Dim height As String = ""
                                ' Every rewritten URL gets this marker. It stays in the first
                                ' response after a load and is stripped from cached responses.
                                Dim attributes As String = "&bxcmsoverwrite=true"
                                Dim words() As String = Nothing

                                ' Brackets are dropped and the tag is split on single spaces.
                                ' Words are rejoined with single spaces, so runs of spaces
                                ' collapse to one.
                                If tag.Contains("<img ") Then
                                    'if set sizes: 
                                    tag = tag.Replace("<", "").Replace(">", "")
                                    words = tag.Split(" "c)
                                    tag = ""

                                    For i = 0 To words.Length - 1
                                        ' Quotes are stripped only for the width and height test.
                                        ' The words used to rebuild the tag keep their quotes.
                                        attribute = words(i).Replace("'", "").Replace("""", "")

                                        If attribute.Contains("width=") Then
                                            ' The word width="120"/ gives width "120/" and then
                                            ' "120", so "&width=120" is added. A value like "50%"
                                            ' is not numeric and is dropped.
                                            width = Mid(attribute, Len("width=") + 1)

                                            If width.EndsWith("/") Then
                                                width = Mid(width, 1, width.Length - 1)
                                            End If

                                            If Not IsNumeric(width) Then
                                                width = ""
                                            Else
                                                attributes = attributes & "&width=" & width
                                            End If
                                        End If

                                        ' Height follows the same rule as width.
                                        If attribute.Contains("height=") Then
                                            height = Mid(attribute, Len("height=") + 1)

                                            If height.EndsWith("/") Then
                                                height = Mid(height, 1, height.Length - 1)
                                            End If

                                            If Not IsNumeric(height) Then
                                                height = ""
                                            Else
                                                attributes = attributes & "&height=" & height
                                            End If
                                        End If
                                    Next

                                    ' A second pass rebuilds the tag. Only src words that contain
                                    ' path_original are changed.
                                    For i = 0 To words.Length - 1
                                        If tag <> "" Then
                                            tag = tag & " "
                                        End If

                                        ' Every occurrence of path_original in the value is
                                        ' replaced. With "/old/" to "/new/", src="/old/a.png"/
                                        ' becomes src="/new/a.png&bxcmsoverwrite=true&width=120"/,
                                        ' and the self-closing slash moves outside the quotes.
                                        If words(i).Contains("src=") And words(i).Contains(path_original_lower) Then
                                            Dim value As String = Mid(words(i), Len("src=") + 1).Replace("'", "").Replace("""", "")

                                            If value.EndsWith("/") Then
                                                value = Mid(value, 1, value.Length - 1)
                                                isTerminatedSlash = "/"
                                            End If

                                            value = "src=""" & value.Replace(path_original_lower, path_new_lower) & attributes & """" & isTerminatedSlash
                                            tag = tag & value
                                        Else
                                            tag = tag & words(i)
                                        End If
                                    Next
                                ElseIf tag.Contains("<a ") Then
                                    tag = tag.Replace("<", "").Replace(">", "")
                                    words = tag.Split(" "c)
                                    tag = ""

                                    For i = 0 To words.Length - 1
                                        If tag <> "" Then
                                            tag = tag & " "
                                        End If

                                        If words(i).Contains("href=") And words(i).Contains(path_original_lower) Then
                                            Dim value As String = Mid(words(i), Len("href=") + 1).Replace("'", "").Replace("""", "")

                                            If value.EndsWith("/") Then
                                                value = Mid(value, 1, value.Length - 1)
                                                isTerminatedSlash = "/"
                                            End If

                                            value = "href=""" & value.Replace(path_original_lower, path_new_lower) & attributes & """" & isTerminatedSlash
                                            tag = tag & value
                                        Else
                                            tag = tag & words(i)
                                        End If
                                    Next
                                End If

                                ' The rebuilt tag is lower-case and its rewritten value is
                                ' double-quoted.
                                tag = "<" & tag & ">"
                            End If

                            rewritten = rewritten & textBeforeTag & tag
                        End While

                        ' Text after the last complete tag, including a trailing "<" with no ">",
                        ' is kept.
                        If content <> "" Then
                            textAfterTags = content
                        End If

                        content = rewritten & textAfterTags
                    Catch ex As Exception
                        Logger.LogEntry(ex.Message & vbCrLf & ex.StackTrace)
                        content = item.content_text
                    End Try
                End If

                Me.Application.Item("bxcms_" & intIsDeploy.ToString() & "_box_id_" & box_id.ToString()) = content
                doExecuteContent(content)
                Response.End()
            End If
        Else
            ' On a hit the marker is removed from every URL, so later responses ask for files
            ' without the overwrite flag.
            content = CStr(Me.Application.Item("bxcms_" & intIsDeploy.ToString() & "_box_id_" & box_id.ToString())).Replace("&bxcmsoverwrite=true", "")
            doExecuteContent(content)
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Clears any earlier output and headers, so the body is exactly content_text as UTF-8 plain
    ''' text.
    ''' </summary>
    Private Sub doExecuteContent(ByVal content_text As String)
        Response.ClearContent()
        Response.ClearHeaders()

        ' An expiry one day back, together with no-cache and no-store, makes clients and proxies
        ' ask again each time. Clearing then reaches readers on their next request.
        Response.Cache.SetExpires(DateTime.UtcNow.AddDays(-1))
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetRevalidation(HttpCacheRevalidation.AllCaches)
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetNoStore()

        Response.ContentType = "text/plain"
        Response.ContentEncoding = Encoding.UTF8
        Response.Write(content_text)
    End Sub

End Class
