Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Web.Hosting
Imports System.Security.Cryptography

Public Class CMS

    ''' <summary>
    ''' Decrypt takes the Triple DES key from the first 16 characters of this string and the IV from
    ''' its last 8, both as ASCII bytes.
    ''' </summary>
    Private Shared _key16 As String = "PLACEHOLDER_KEY_REPLACE_ME"

    ''' <summary>
    ''' Fetches a box's markup from the configured service and caches it per box in the page cache
    ''' with a sliding expiry of cache_expire hours; any exception yields "" instead of propagating.
    ''' </summary>
    Public Shared Function GetContent(box_id As Integer, Optional cache_expire As Double = 1) As String
        ' For example, box 42 gives "TBCMS_Content_42", the key shared by the clear path and the
        ' fetch path.
        Dim cacheName As String = "TBCMS_Content_" & box_id.ToString()

        If System.Configuration.ConfigurationManager.AppSettings("SERVICE_URL") Is Nothing = True Or System.Configuration.ConfigurationManager.AppSettings("SERVICE_URL") = "" Then
            Return ""
        End If

        Try
            ' TryCast gives Nothing when the handler is not a Page, and the Cache access below
            ' then throws, so the Catch returns "".
            Dim handler As System.Web.UI.Page = TryCast(System.Web.HttpContext.Current.Handler, System.Web.UI.Page)

            ' The service's forwarded clear: drop this box's cache
            If System.Web.HttpContext.Current.Request.QueryString("box_id") Is Nothing = False _
                And System.Web.HttpContext.Current.Request.QueryString("pwd") Is Nothing = False _
                And System.Web.HttpContext.Current.Request.QueryString("box_id") <> "" _
                And System.Web.HttpContext.Current.Request.QueryString("pwd") <> "" _
                And System.Configuration.ConfigurationManager.AppSettings("LOGON_NAME") Is Nothing = False _
                And System.Configuration.ConfigurationManager.AppSettings("LOGON_NAME") <> "" Then
                ' The clear applies only to the box named in the query, so other boxes on the same
                ' page still render; a pwd that fails to decrypt gives Nothing, which never equals
                ' the non-empty LOGON_NAME.
                If CMS.Decrypt(System.Web.HttpContext.Current.Request.QueryString("pwd")) = System.Configuration.ConfigurationManager.AppSettings("LOGON_NAME") And System.Web.HttpContext.Current.Request.QueryString("box_id") = box_id.ToString() Then
                    handler.Cache.Remove(cacheName)
                    ' The cleared box renders empty for this request, and the next call fetches it
                    ' again.
                    Return ""
                End If
            End If

            If handler.Cache(cacheName) Is Nothing = True Then
                Dim url As String = System.Configuration.ConfigurationManager.AppSettings("SERVICE_URL")

                ' A base ending in "api" becomes "api/cms/?rtype=cms&box_id=42" for box 42.
                If url.EndsWith("/") = False Then
                    url &= "/"
                End If

                url &= "cms/?rtype=cms&box_id=" & box_id.ToString()

                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
                request.ContentType = "text/plain"
                request.Method = "GET"
                ' A 5000 ms timeout throws and is caught, so nothing is cached and the next call
                ' retries.
                request.Timeout = 5000

                Dim strContent As String = ""
                Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                    Using dataStream As Stream = response.GetResponseStream()
                        Using sr As New StreamReader(dataStream)
                            strContent = sr.ReadToEnd()
                        End Using
                    End Using
                End Using

                ' The default expiry of 1 gives one hour counted from the last read, since each
                ' read renews a sliding entry.
                handler.Cache.Insert(cacheName, strContent, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromHours(cache_expire))

                Return strContent
            Else
                ' The cache holds the raw response, so the marker is removed only on cached reads
                ' and not from the first fetch's return value.
                Return CStr(handler.Cache(cacheName).Replace("&bxcmsoverwrite=true", ""))
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function Decrypt(strCipherText As String) As String
        Dim retVal As String
        Try
            Dim TDes As New TripleDESCryptoServiceProvider()
            Dim unicode As New UnicodeEncoding()
            Dim ascii As New ASCIIEncoding()
            Dim byteArrayInput As Byte() = Convert.FromBase64String(strCipherText)
            Dim memoEncryptionStream As New MemoryStream()
            Dim memoOriginal As New MemoryStream(byteArrayInput)

            ' A string shorter than 16 characters gives an invalid key size, and the exception
            ' returns Nothing.
            TDes.Key = ascii.GetBytes(Left(_key16, 16))
            TDes.IV = ascii.GetBytes(Right(_key16, 8))

            Dim cse As New CryptoStream(memoOriginal, TDes.CreateDecryptor(), CryptoStreamMode.Read)

            Dim sw As New StreamWriter(memoEncryptionStream, New UnicodeEncoding(False, False))
            ' The plaintext is read as UTF-16 little-endian, written back without a byte-order
            ' mark, and decoded again below.
            Dim sr As New StreamReader(cse, unicode)

            sw.Write(sr.ReadToEnd())
            sw.Flush()
            cse.Clear()
            TDes.Clear()

            retVal = unicode.GetString(memoEncryptionStream.ToArray())

        Catch ex As Exception
            Return Nothing
        End Try
        Return retVal
    End Function

End Class
