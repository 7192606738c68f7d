' Master page that, on the first load of each page, validates the installation and redirects to
' the error page with the returned message if validation fails. Otherwise it shows the logout link
' and a welcome line, except on the login page. Logging out clears the account ID and returns the
' user to login.
Imports BXValidator

Public Class SiteMaster
    Inherits System.Web.UI.MasterPage

    Protected WithEvents HeadContent As System.Web.UI.WebControls.ContentPlaceHolder
    Protected WithEvents ScriptManager1 As System.Web.UI.ScriptManager
    Protected WithEvents pnUpdate As System.Web.UI.UpdateProgress
    Protected WithEvents ltWelcome As System.Web.UI.WebControls.Literal
    Protected WithEvents lnkLogOut As System.Web.UI.WebControls.LinkButton
    Protected WithEvents MainContent As System.Web.UI.WebControls.ContentPlaceHolder

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Lets content pages make a control cause a full postback instead of a partial update.
    ''' </summary>
    Public Sub RegisterPostBackTrigger(ByVal trigger As System.Web.UI.Control)
        ScriptManager1.RegisterPostBackControl(trigger)
    End Sub

    Protected Sub lnkLogOut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkLogOut.Click
        ' Cleared before the redirect because Response.Redirect ends the request by default.
        SiteUtility.AccountID = Nothing
        Response.Redirect("login.aspx")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first load; on postbacks the literal and link keep their view-state
        ' values.
        If Not Page.IsPostBack Then
            Dim sError As String = ""
            If Not Validator.ValidateInstallation(sError) Then
                Response.Redirect("ErrorPage.aspx?error=" & Server.UrlEncode(sError))
                Exit Sub
            End If
            ltWelcome.Text = ""
            ' This is a substring match, so any path containing "login.aspx" hides the link.
            If Page.AppRelativeVirtualPath.Contains("login.aspx") Then
                lnkLogOut.Visible = False
            Else
                lnkLogOut.Visible = True
                ' A Nothing name leaves the welcome text blank, as reset above.
                If SiteUtility.AccountName IsNot Nothing Then
                    ltWelcome.Text = "Welcome, " & SiteUtility.AccountName
                End If
            End If
        End If
    End Sub
End Class
