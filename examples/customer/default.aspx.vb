''' <summary>
''' An example customer page: shows the content of the container given as ?box_id=N through
''' BXCMSCLIENT, which also drops its cached copy when the content service forwards a clear here.
''' </summary>
Public Class CustomerPage
    Inherits System.Web.UI.Page

    Protected WithEvents ltContent As System.Web.UI.WebControls.Literal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsNumeric(Request.QueryString("box_id")) Then
            ltContent.Text = BXCMSCLIENT.CMS.GetContent(CInt(Request.QueryString("box_id")))
        End If
    End Sub
End Class
