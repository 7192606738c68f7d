Imports Microsoft.VisualBasic
Imports System.Net
Imports System.IO
Imports System.Web

Public Class CacheCleaner
    Public Shared Function ClearClientCache(ByVal url As String, ByRef err_msg As String) As Boolean
        Try
            Dim validatedUri As Uri = Nothing
            ' Only absolute URIs pass this check. A relative or malformed string sets err_msg and
            ' returns False without sending any request.
            If Uri.TryCreate(url, UriKind.Absolute, validatedUri) Then
                Dim cc_request As HttpWebRequest = WebRequest.Create(url)
                cc_request.ContentType = "text/html"
                cc_request.Method = WebRequestMethods.Http.Get
                cc_request.Timeout = 5000
                ' Success means only that the server answered within 5000 ms without an error
                ' status. The body is never read, and a timeout or WebException goes to the Catch,
                ' which returns its message.
                Dim cc_response As HttpWebResponse = CType(cc_request.GetResponse, HttpWebResponse)
                cc_response.Close()
                Return True
            Else
                err_msg = "Invalid URL"
                Return False
            End If
        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
End Class
