Imports System.Threading

Namespace ASP
    ''' <summary>
    ''' The application class that Global.asax inherits. On start it runs the content expiry every
    ''' minute.
    ''' </summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication

        Private Shared _expiryTimer As Timer

        Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
            _expiryTimer = New Timer(AddressOf ExpireContent, Nothing, 0, 60000)
        End Sub

        Private Shared Sub ExpireContent(ByVal state As Object)
            ' An exception on a timer thread would end the whole application, so it is only reported.
            Dim err_msg As String = ""
            Try
                If BXMCSDBLayer.PI.ContentExpired(err_msg) Is Nothing Then Console.Error.WriteLine(err_msg)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
        End Sub
    End Class
End Namespace
