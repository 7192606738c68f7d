''' <summary>
''' Site.Master's redirect target: shows the error text of the query string, HTML-encoded.
''' </summary>
Public Class ErrorPage
    Inherits System.Web.UI.Page

    Protected WithEvents ltError As System.Web.UI.WebControls.Literal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ltError.Text = Server.HtmlEncode(Request.QueryString("error"))
    End Sub
End Class
