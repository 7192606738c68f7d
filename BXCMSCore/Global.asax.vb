Imports System.Threading

Namespace ASP
    ''' <summary>
    ''' The application class that Global.asax inherits. On start it runs the content expiry every
    ''' minute and clears the expired items' containers on their content services.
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
                Dim expired As List(Of BXMCSDBLayer.sp_content_expireResult) = BXMCSDBLayer.PI.ContentExpired(err_msg)
                If expired Is Nothing Then Console.Error.WriteLine(err_msg) : Return
                ' The services keep a container's content until it is cleared, as un-publish and un-deploy do.
                For Each box_id As Integer In expired.Select(Function(x) x.box_id).Distinct()
                    Try
                        Dim box As BXMCSDBLayer.sp_contentbox_selectResult = BXMCSDBLayer.PI.GetContentBox(box_id, Nothing, Nothing, err_msg)(0)
                        Dim site As BXMCSDBLayer.sp_site_selectResult = BXMCSDBLayer.PI.GetSite(box.site_id, Nothing, Nothing, err_msg)(0)
                        If Not SiteUtility.ClearUpBoxCache(box_id, site.site_svc_prev, site.site_url_prev & box.box_relative_url, err_msg) Then Console.Error.WriteLine(err_msg)
                        If Not SiteUtility.ClearUpBoxCache(box_id, site.site_svc_prod, site.site_url_prod & box.box_relative_url, err_msg) Then Console.Error.WriteLine(err_msg)
                    Catch ex As Exception
                        Console.Error.WriteLine(ex.Message)
                    End Try
                Next
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
        End Sub
    End Class
End Namespace
