Imports System.Web
Imports System.Web.Security
Imports System.Text

Imports System.Configuration
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net

Imports UtilityLibrary
Imports BXMCSDBLayer.PI

''' <summary>
''' Shared helpers for a web CMS cover several jobs: per-user cookie values, site data cached in
''' Application state, checks of remote URLs, calls to remote cache-clearing services, moving files
''' and appending to a text log. The account id and admin flag are sealed with MachineKey.Protect,
''' using the cookie name as the purpose, so a value only unprotects under that same name. Their
''' getters return Nothing when the cookie is absent or cannot be unprotected. ApplicationPath and
''' WebsitesUsers fill Application state on their first call and reuse it afterwards, and
''' GetSiteInfo filters the cached list by the current AccountID cookie. ClearUpBoxCache and
''' ClearUpImageStore build query URLs and hand them to GetServiceResponse, which succeeds only on
''' an "ok" body.
''' </summary>
Public Class SiteUtility

    ''' <summary>
    ''' Encrypts and signs the UTF-8 bytes with the cookie name as purpose, then URL-token encodes
    ''' them so the result is safe as a cookie value; UnprotectCookieValue must be given the same
    ''' name.
    ''' </summary>
    Private Shared Function ProtectCookieValue(name As String, value As String) As String
        Return HttpServerUtility.UrlTokenEncode(MachineKey.Protect(Encoding.UTF8.GetBytes(value), name))
    End Function

    ''' <summary>
    ''' Reverses ProtectCookieValue; an empty, malformed or altered value, or one protected under
    ''' another name, yields Nothing instead of an exception.
    ''' </summary>
    Private Shared Function UnprotectCookieValue(name As String, value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return Nothing
        End If
        Try
            Dim data As Byte() = HttpServerUtility.UrlTokenDecode(value)
            If data Is Nothing OrElse data.Length = 0 Then
                Return Nothing
            End If
            ' A purpose or signature mismatch surfaces as a CryptographicException, caught below.
            Dim plain As Byte() = MachineKey.Unprotect(data, name)
            If plain Is Nothing Then
                Return Nothing
            End If
            Return Encoding.UTF8.GetString(plain)
        Catch ex As CryptographicException
            Return Nothing
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function

    Public Shared Property AccountID() As Integer?
        Set(value As Integer?)
            ' A Nothing value becomes an empty string, which is still protected and stored;
            ' reading it back gives "", IsNumeric fails, and the getter returns Nothing.
            HttpContext.Current.Response.Cookies("bxcmsuser_account_id").Value = ProtectCookieValue("bxcmsuser_account_id", value.ToString())
        End Set

        Get
            Dim account_id As Integer?

            If HttpContext.Current.Request.Cookies("bxcmsuser_account_id") Is Nothing Then
                Return Nothing
            Else
                Dim cookie_value As String = UnprotectCookieValue("bxcmsuser_account_id", HttpContext.Current.Request.Cookies("bxcmsuser_account_id").Value)
                ' An empty or non-numeric decrypted value yields Nothing rather than a parse
                ' exception.
                If cookie_value IsNot Nothing AndAlso IsNumeric(cookie_value) Then
                    account_id = Integer.Parse(cookie_value)
                Else
                    Return Nothing
                End If
            End If

            Return account_id
        End Get
    End Property


    Public Shared Property AccountName() As String
        Set(value As String)
            ' Written without ProtectCookieValue, so the getter returns the raw cookie text.
            HttpContext.Current.Response.Cookies("bxcmsuser_account_username").Value = value
        End Set

        Get
            Dim acc_name As String

            If HttpContext.Current.Request.Cookies("bxcmsuser_account_username") Is Nothing Then
                Return Nothing
            Else
                acc_name = HttpContext.Current.Request.Cookies("bxcmsuser_account_username").Value
            End If

            Return acc_name
        End Get
    End Property

    Public Shared Property isAccountAdmin() As Boolean?
        Set(value As Boolean?)
            HttpContext.Current.Response.Cookies("bxcmsuser_isSuperUser").Value = ProtectCookieValue("bxcmsuser_isSuperUser", value.ToString())
        End Set

        Get
            Dim isAdmin As Boolean?

            If HttpContext.Current.Request.Cookies("bxcmsuser_isSuperUser") Is Nothing Then
                Return Nothing
            Else
                Dim cookie_value As String = UnprotectCookieValue("bxcmsuser_isSuperUser", HttpContext.Current.Request.Cookies("bxcmsuser_isSuperUser").Value)
                If cookie_value Is Nothing Then
                    Return Nothing
                End If
                ' Reads the "True" or "False" text that the setter wrote through Boolean.ToString.
                isAdmin = Boolean.Parse(cookie_value)
            End If

            Return isAdmin
        End Get
    End Property

    'Returns the application path, e.g. testbed or bxcms without the actual website url 
    Public Shared Function ApplicationPath(ByRef err_msg As String) As String
        ' The first call in the application computes and caches the path, and later calls skip
        ' UpdateSiteSettings.
        If HttpContext.Current.Application("ApplicationPath") Is Nothing Then
            ' A Nothing result means failure; err_msg carries the detail and nothing is cached, so
            ' the next call tries again.
            Dim result As Boolean? = UpdateSiteSettings(HttpContext.Current.Request.ApplicationPath, HttpContext.Current.Request.PhysicalApplicationPath, err_msg) 'if returns true it means value was added to db
            If result.HasValue = False Then
                Return Nothing
            End If
            HttpContext.Current.Application("ApplicationPath") = HttpContext.Current.Request.ApplicationPath

        End If

        ' For an application mounted at /bxcms this returns "/bxcms".
        Return HttpContext.Current.Application("ApplicationPath").ToString()
    End Function


    ''' <summary>
    '''  Returns the list of websites with their users, cached in the application state.
    ''' </summary>
    ''' <param name="err_msg"></param>
    ''' <returns></returns>
    Public Shared Function WebsitesUsers(ByRef err_msg As String) As List(Of BXMCSDBLayer.sp_site_selectResult)
        ''holds the websites' users 
        'User1 - Site1, Site2, .. SiteN
        'User2 - Site1, Site3, Site4.. SiteN
        If HttpContext.Current.Application("WebsitesUsers") Is Nothing Then
            ' The list is stored once for all users in Application state, and nothing here
            ' refreshes it, so database changes are not seen until this entry is removed.
            Dim websites As List(Of BXMCSDBLayer.sp_site_selectResult) = GetSite(Nothing, Nothing, Nothing, err_msg)

            If websites Is Nothing Then
                Return Nothing
            End If


            HttpContext.Current.Application("WebsitesUsers") = websites
        End If

        Return DirectCast(HttpContext.Current.Application("WebsitesUsers"), List(Of BXMCSDBLayer.sp_site_selectResult))
    End Function

    ''' <summary>
    ''' Returns Website Information: name, maximum file size, preview and production urls, service urls, status and box counter
    ''' </summary>
    ''' <param name="site_id"></param>
    ''' <param name="err_msg"></param> 
    ''' <returns>List of BXMCSDBLayer.sp_site_selectResult class</returns>
    Public Shared Function GetSiteInfo(site_id As Integer, ByRef err_msg As String) As List(Of BXMCSDBLayer.sp_site_selectResult)
        Try
            Dim websites As List(Of BXMCSDBLayer.sp_site_selectResult) = WebsitesUsers(err_msg)

            If websites Is Nothing Then
                Return Nothing
            End If
            ' When the account cookie is missing, AccountID is Nothing, so the comparison is never
            ' true and the result is an empty list.
            Dim websitesel = (From w In websites Where w.site_id = site_id And w.account_id = AccountID Select w.site_name, w.site_max_file_size, w.site_url_prev, w.site_url_prod, w.site_svc_prev, w.site_svc_prod, w.isActive, w.BoxCounter).Distinct
            ' Rebuilds full result objects from the projection, taking site_id from the parameter
            ' because it was not projected; fields that were not projected keep their defaults.
            Dim websiteinfo = (From x In websitesel Select New BXMCSDBLayer.sp_site_selectResult With {.site_name = x.site_name, .site_max_file_size = x.site_max_file_size, .site_url_prev = x.site_url_prev, .site_url_prod = x.site_url_prod, .site_svc_prev = x.site_svc_prev, .site_svc_prod = x.site_svc_prod, .isActive = x.isActive, .site_id = site_id, .BoxCounter = x.BoxCounter}).ToList()


            Return websiteinfo

        Catch ex As Exception
            ' Joins the message and stack trace with an HTML break so the text can be shown on a
            ' page.
            err_msg = ex.Message & "<br />" & ex.StackTrace
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns only True or False despite the nullable type, and sets err_msg on every False.
    ''' </summary>
    Public Shared Function isValidLink(page_url As String, ByRef err_msg As String) As Boolean?
        Try
            Dim uriResult As Uri = Nothing

            'is the uri well formed
            If Uri.TryCreate(page_url, UriKind.Absolute, uriResult) = False Then
                err_msg = "URL is invalid"
                Return False
            End If

            ' Probes with a GET and a five-second timeout; GetResponse throws a WebException for
            ' error statuses such as 404, so those land in the Catch with a generic message.
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(page_url), HttpWebRequest)

            req.ContentType = "text/plain"
            req.Method = "GET"
            req.Timeout = 5000

            Dim response As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)

            Dim response_msg As String = response.StatusDescription() 'should be OK
            response.Close()

            ' The status description is compared without regard to case, so "OK" passes.
            If response_msg.ToLower() <> "ok" Then
                err_msg = response_msg
                Return False

            End If
        Catch ex As Exception
            err_msg = "URL is inaccessible"
            Return False
        End Try

        Return True
    End Function



    Private Shared Function GetServiceResponse(service_url As String, ByRef msg As String) As Boolean
        Try
            ' The LOGON_NAME setting is encrypted and sent as the pwd query parameter; when it is
            ' missing or empty, no request is made.
            Dim pwd As String = ConfigurationManager.AppSettings("LOGON_NAME")
            If pwd Is Nothing Or pwd = "" Then
                msg = "Global system password is not set"
                Return False
            End If

            pwd = CryptoCore.Encrypt(pwd, msg, Nothing) 'msg should be empty, i.e. no error
            ' Assumes service_url already has a query string, which both callers supply, so "&"
            ' joins correctly; the encrypted text is URL-encoded because it may contain reserved
            ' characters.
            service_url += "&pwd=" + HttpUtility.UrlEncode(pwd)

            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(service_url), HttpWebRequest)

            req.ContentType = "text/plain"
            req.Method = "GET"
            req.Timeout = 5000

            Dim response_msg As String = ""
            Using response As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
                Using stream As Stream = response.GetResponseStream()
                    Using reader As New StreamReader(stream)
                        response_msg = reader.ReadToEnd()
                    End Using
                End Using
            End Using


            ' The body must be exactly "ok" with any casing; any other text becomes msg together
            ' with the full URL, which includes pwd.
            If response_msg.ToLower() <> "ok" Then
                msg = response_msg & " - response to service call " & service_url
                Return False
            End If

        Catch ex As Exception
            ' The URL reported here also carries the appended pwd parameter.
            msg = "URL " & service_url & " is inaccessible"

            Return False
        End Try

        Return True
    End Function

    Public Shared Function ClearUpBoxCache(box_id As Integer, service_url As String, box_url As String, ByRef msg As String) As Boolean

        If service_url.EndsWith("/") = False Then
            service_url += "/"
        End If

        service_url = service_url + "cms/?rtype=clear&box_id=" + box_id.ToString() + "&box_url=" + HttpUtility.UrlEncode(box_url)

        Return GetServiceResponse(service_url, msg)

    End Function

    Public Shared Function ClearUpImageStore(service_url As String, ByRef msg As String) As Boolean

        If service_url.EndsWith("/") = False Then
            service_url += "/"
        End If

        ' Requests the service root with match=* after the slash.
        service_url = service_url + "?match=*"

        Return GetServiceResponse(service_url, msg)

    End Function

    ''' <summary>
    ''' Only top-level files are moved, and subdirectories are left in place.
    ''' </summary>
    Public Shared Function MoveFiles(src As String, dest As String, ByRef err_msg As String) As Boolean

        Try
            Dim filedestination = New DirectoryInfo(dest)
            If filedestination.Exists = False Then
                filedestination.Create()
            End If

            Dim dir As DirectoryInfo = New DirectoryInfo(src)

            For Each f As FileInfo In dir.GetFiles()
                ' CopyTo does not overwrite, so a file that already exists in dest throws and the
                ' method returns False.
                f.CopyTo(dest + "\" + f.Name)
            Next

            ' Deletion starts only after every copy has succeeded, so a failed copy leaves all
            ' source files in place, although earlier copies stay in dest.
            For Each f As FileInfo In dir.GetFiles()
                f.Delete()
            Next

        Catch ex As Exception

            err_msg = ex.Message & "<br />" & ex.StackTrace
            Return False
        End Try

        Return True

    End Function

    Public Shared Sub LogEntry(log_msg As String)

        Dim file As FileInfo
        Dim fname As String

        Dim w As StreamWriter
        Try

            ' Appends to errorlog.log under the application's bin folder; AppendText creates the
            ' file when it is missing.
            fname = HttpContext.Current.Request.PhysicalApplicationPath + "\bin" + "\errorlog.log"
            file = New FileInfo(fname)


            w = file.AppendText()
            ' Each entry is prefixed with the server's local time in the current culture's format.
            w.WriteLine(DateTime.Now.ToString() + ": " & log_msg)
            w.Close()

        Catch ex As Exception
            'if the error log file is in use, just ignore the exception, don't log error

        End Try


    End Sub

End Class
