Imports System.Web.UI
Imports System.Web
Imports System.Text
Imports System.Configuration
Imports BXMCSDBLayer
Imports UtilityLibrary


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

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Dim messageText As String = ""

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

        If Request.QueryString("rtype") Is Nothing Or Request.QueryString("rtype") = "" Or Request.QueryString("box_id") Is Nothing Or Request.QueryString("box_id") = "" Then
            doExecuteContent("Error: missing parameters")
            Response.End()
        Else
            Dim strBox_id As String = Request.QueryString("box_id")

            If Not Integer.TryParse(strBox_id, Nothing) Then
                doExecuteContent("Error: invalid parameters")
                Response.End()
            Else
                strBox_id = Integer.Parse(strBox_id).ToString()
                Dim pwd As String = Request.QueryString("pwd")

                Select Case Request.QueryString("rtype").ToLower()
                    Case "clear"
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

                            If Not (ConfigurationManager.AppSettings.Item("isDeploy") Is Nothing) AndAlso ((ConfigurationManager.AppSettings.Item("isDeploy") = "1") Or (ConfigurationManager.AppSettings.Item("isDeploy") = "0")) Then
                                intIsDeploy = Integer.Parse(ConfigurationManager.AppSettings.Item("isDeploy"))
                            End If

                            Me.Application.Item("bxcms_" & intIsDeploy.ToString() & "_box_id_" & strBox_id) = Nothing

                            If Not Request.QueryString("box_url") Is Nothing And Request.QueryString("box_url") <> "" Then
                                Dim server_url As String = Request.QueryString("box_url") & IIf(Request.QueryString("box_url").Contains("?"), "&", "?") & "pwd=" & Server.UrlEncode(pwd) & "&box_id=" & strBox_id

                                If Not (CacheCleaner.ClearClientCache(server_url, messageText)) Then
                                    doExecuteContent(messageText)
                                    Response.End()
                                    Exit Select
                                End If
                            End If

                            doExecuteContent("OK")
                            Response.End()
                        End If
                    Case "cms"
                        GetContent(Integer.Parse(strBox_id))
                    Case Else
                        doExecuteContent("Error: request type is not recognized")
                        Response.End()
                End Select
            End If
        End If
    End Sub

    Private Sub GetContent(box_id As Integer)
        Dim content As String = ""
        Dim messageText As String
        Dim intIsDeploy As Integer = 0

        If Not (ConfigurationManager.AppSettings.Item("isDeploy") Is Nothing) AndAlso ((ConfigurationManager.AppSettings.Item("isDeploy") = "1") Or (ConfigurationManager.AppSettings.Item("isDeploy") = "0")) Then
            intIsDeploy = Integer.Parse(ConfigurationManager.AppSettings.Item("isDeploy"))
        End If

        If Me.Application.Item("bxcms_" & intIsDeploy.ToString() & "_box_id_" & box_id.ToString()) Is Nothing Then
            Dim use_local_db As Boolean = False
            Dim listLocalResult As List(Of sp_content_deliveryResult) = Nothing
            messageText = ""

            If Not ConfigurationManager.AppSettings.Item("isLocalDB") Is Nothing AndAlso ConfigurationManager.AppSettings.Item("isLocalDB") = "1" Then
                use_local_db = True
            End If

            If use_local_db Then
                listLocalResult = PI.DeliverContent(box_id, intIsDeploy, messageText)

                If listLocalResult Is Nothing Then
                    Logger.LogEntry(messageText)
                    doExecuteContent("")
                    Response.End()
                    Exit Sub
                End If
            Else
                Dim ics As sv_cms.IcmsClient = ServiceConnector.ConnectServiceCMS()

                If ics Is Nothing Then
                    messageText = ServiceConnector.ConnectionError
                    Logger.LogEntry(messageText)
                    doExecuteContent("")
                    Response.End()
                    Exit Sub
                End If

                Dim cms_content_results As sp_content_deliveryResult() = Nothing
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
                    listLocalResult = cms_content_results.ToList()
                End If
            End If

            If listLocalResult.Count() = 0 Then
                doExecuteContent("")
                Response.End()
                'exit from the functio
            Else
                Dim item As sp_content_deliveryResult = listLocalResult(0)
                Dim path_original_lower As String = ""
                Dim path_new_lower As String = ""

                content = item.content_text
                path_original_lower = item.path_original
                path_new_lower = item.path_new

                path_original_lower = path_original_lower.ToLower()
                path_new_lower = path_new_lower.ToLower()

                Dim myTag As String = ""
                Dim hasTag As Boolean = False
                hasTag = (content.ToLower().Contains(path_original_lower) And (content.ToLower().Contains("<img ") Or content.ToLower().Contains("<a ")) And content.Contains(">"))

                If hasTag Then
                    Try
                        Dim myteks As String = ""
                        Dim mytext1 As String = ""
                        Dim indexText As Integer = 0
                        Dim myIndex As Integer = 0
                        Dim ikenyaKucing As String = ""
                        Dim isTerminatedSlash As String = ""
                        Dim c As String = ""

                        While InStr(content, "<") > 0 And InStr(InStr(content, "<") + 1, content, ">") > 0
                            mytext1 = Mid(content, InStr(content, "<"), InStr(InStr(content, "<"), content, ">") - InStr(content, "<") + 1)
                            myteks = Mid(content, 1, InStr(content, "<") - 1)
                            indexText = 0

                            If content.Length > (myteks.Length + mytext1.Length) Then
                                indexText = 1
                            End If

                            content = Mid(content, myteks.Length + mytext1.Length + 1)
                            myIndex = 0
                            isTerminatedSlash = ""

                            If mytext1.ToLower().Contains(path_original_lower) And (mytext1.ToLower().Contains("<img ") Or mytext1.ToLower().Contains("<a ")) Then
                                ' always lower when mendeteksi tag tersebut:
                                mytext1 = mytext1.ToLower()

                                ' add attributes (if necessary):
                                Dim mywidth As String = ""
                                Dim myheight As String = ""
                                Dim attributes As String = "&" & "bxcmsoverwrite" & "=" & "true"
                                Dim myarr() As String = Nothing

                                If mytext1.Contains("<img ") Then
                                    'if set sizes: 
                                    mytext1 = mytext1.Replace("<", "").Replace(">", "")
                                    myarr = mytext1.Split(" "c)
                                    mytext1 = ""

                                    For myIndex = 0 To myarr.Length - 1
                                        c = myarr(myIndex).Replace("'", "").Replace("""", "")

                                        If c.Contains("width=") Then
                                            mywidth = Mid(c, Len("width=") + 1)

                                            If mywidth.EndsWith("/") Then
                                                mywidth = Mid(mywidth, 1, mywidth.Length - 1)
                                            End If

                                            If Not IsNumeric(mywidth) Then
                                                mywidth = ""
                                            Else
                                                attributes = attributes & "&" & "width" & "=" & mywidth
                                            End If
                                        End If

                                        If c.Contains("height=") Then
                                            myheight = Mid(c, Len("height=") + 1)

                                            If myheight.EndsWith("/") Then
                                                myheight = Mid(myheight, 1, myheight.Length - 1)
                                            End If

                                            If Not IsNumeric(myheight) Then
                                                myheight = ""
                                            Else
                                                attributes = attributes & "&" & "height" & "=" & myheight
                                            End If
                                        End If
                                    Next

                                    For myIndex = 0 To myarr.Length - 1
                                        If mytext1 <> "" Then
                                            mytext1 = mytext1 & " "
                                        End If

                                        If myarr(myIndex).Contains("src=") And myarr(myIndex).Contains(path_original_lower) Then
                                            Dim getSource As String = Mid(myarr(myIndex), Len("src=") + 1).Replace("'", "").Replace("""", "")

                                            If getSource.EndsWith("/") Then
                                                getSource = Mid(getSource, 1, getSource.Length - 1)
                                                isTerminatedSlash = "/"
                                            End If

                                            getSource = "src=""" & getSource.Replace(path_original_lower, path_new_lower) & attributes & """" & isTerminatedSlash
                                            mytext1 = mytext1 & getSource
                                        Else
                                            mytext1 = mytext1 & myarr(myIndex)
                                        End If
                                    Next
                                ElseIf mytext1.Contains("<a ") Then
                                    mytext1 = mytext1.Replace("<", "").Replace(">", "")
                                    myarr = mytext1.Split(" "c)
                                    mytext1 = ""

                                    For myIndex = 0 To myarr.Length - 1
                                        If mytext1 <> "" Then
                                            mytext1 = mytext1 & " "
                                        End If

                                        If myarr(myIndex).Contains("href=") And myarr(myIndex).Contains(path_original_lower) Then
                                            Dim getSource As String = Mid(myarr(myIndex), Len("href=") + 1).Replace("'", "").Replace("""", "")

                                            If getSource.EndsWith("/") Then
                                                getSource = Mid(getSource, 1, getSource.Length - 1)
                                                isTerminatedSlash = "/"
                                            End If

                                            getSource = "href=""" & getSource.Replace(path_original_lower, path_new_lower) & attributes & """" & isTerminatedSlash
                                            mytext1 = mytext1 & getSource
                                        Else
                                            mytext1 = mytext1 & myarr(myIndex)
                                        End If
                                    Next
                                End If

                                mytext1 = "<" & mytext1 & ">"
                            End If

                            ikenyaKucing = ikenyaKucing & myteks & mytext1
                        End While

                        If content <> "" Then
                            myTag = content
                        End If

                        content = ikenyaKucing & myTag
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
            content = CStr(Me.Application.Item("bxcms_" & intIsDeploy.ToString() & "_box_id_" & box_id.ToString())).Replace("&bxcmsoverwrite=true", "")
            doExecuteContent(content)
            Response.End()
        End If
    End Sub

    Private Sub doExecuteContent(ByVal content_text As String)
        Response.ClearContent()
        Response.ClearHeaders()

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
