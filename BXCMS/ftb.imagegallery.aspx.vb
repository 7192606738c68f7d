Imports FreeTextBoxControls
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Public Class ftb_imagegallery
    Inherits System.Web.UI.Page

    Protected WithEvents ftb1 As ImageGallery
    Protected WithEvents form1 As HtmlForm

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

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not (Page.IsPostBack) Then 'we only want to run this stuff once...
            'allow the user to restrict the file types being uploaded.
            If (System.Configuration.ConfigurationManager.AppSettings("ACCEPTED_FILE_TYPES") IsNot Nothing) Then
                ftb1.AcceptedFileContents = System.Configuration.ConfigurationManager.AppSettings("ACCEPTED_FILE_TYPES")
            End If

            'max image size can be overridden by supplying a querystring
            'to the ftb.imagegallery.aspx url, eg. /ftb.imagegallery.aspx?mfs=100000
            If (Request.QueryString("mfs") IsNot Nothing) Then
                If (Int32.TryParse(Request.QueryString("mfs"), Nothing)) Then
                    ftb1.MaxFileSize = Int32.Parse(Request.QueryString("mfs"))
                End If
            End If

        End If
        ftb1.isCreateFolder = False
    End Sub

End Class
