Imports System.IO
Imports System.Web.UI.WebControls
Imports FreeTextBoxControls

Partial Class Controls_ftbc
    Inherits System.Web.UI.UserControl

    Protected Overloads ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected Overloads ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If ftb.Text = "" Then ftb.Text = "&nbsp;"

    End Sub

    Property Width As Integer
        Get
            Return CInt(ftb.Width.Value)
        End Get
        Set(value As Integer)
            ftb.Width = Unit.Pixel(value)
        End Set
    End Property

    Property Height As Integer
        Get
            Return CInt(ftb.Height.Value)
        End Get
        Set(value As Integer)
            ftb.Height = Unit.Pixel(value)
        End Set
    End Property

    Property HtmlModeCssClass As String
        Get
            Return ftb.HtmlModeCssClass
        End Get
        Set(value As String)
            ftb.HtmlModeCssClass = value
        End Set
    End Property


    Property Language As String
        Get
            Return ftb.Language
        End Get
        Set(value As String)
            ftb.Language = value
        End Set
    End Property

    ''' <summary>
    ''' Translates relative path to physical path (on server).
    ''' Maps any files and folders requested to the "BXCMS_ContentFolder" folder.  This is done to restrict
    ''' control centers to maintain files only in the defined content folder.
    ''' </summary>
    ''' <value>path is translated to actual path</value>
    Property ImageGalleryPath As String
        Get
            ' The getter returns a physical server path while the setter stores a virtual one, so
            ' reading and assigning back does not round-trip.
            Return Server.MapPath(ftb.ImageGalleryPath)
        End Get
        Set(value As String)
            ' set the folder where files can be browsed to folder relative to "BXCMS_ContentFolder"
            ftb.ImageGalleryPath = ManageContentFolder(value)
        End Set
    End Property

    Property Text As String
        Get
            Dim s As String = ""
            If Not (ftb.Text Is Nothing) And Not ftb.Text = "" Then

                s = ftb.Text

                ' Only one trailing "<br>" is cut, then one "<br />", so "x<br /><br>" becomes "x"
                ' but "x<br><br>" only becomes "x<br>".
                If s.EndsWith("<br>") Then
                    s = s.Substring(0, s.LastIndexOf("<br>"))
                End If
                If s.EndsWith("<br />") Then
                    s = s.Substring(0, s.LastIndexOf("<br />"))
                End If
            End If
            Return s.Trim
        End Get
        Set(value As String)
            ' The editor never holds empty text, so the getter then returns "&nbsp;" rather than
            ' "".
            If value Is Nothing Or value = "" Then value = "&nbsp;"
            ftb.Text = value
        End Set
    End Property

    Property MaxFileSize As Integer
        Get
            Return ftb.MaxFileSize
        End Get
        Set(value As Integer)
            ftb.MaxFileSize = value
        End Set
    End Property


    ''' <summary>
    ''' Maps any files and folders requested to the "BXCMS_ContentFolder" folder, creating the folders
    ''' that do not exist yet.  This is done to restrict control centers to maintain files only in the
    ''' defined content folder.
    ''' </summary>
    ''' <param name="path">Folder path used to browse files</param>
    ''' <returns>Virtual path to folder of browsable content</returns>
    Private Function ManageContentFolder(path As String) As String
        ' Any failure, such as Substring throwing on a path shorter than the content folder path,
        ' falls back to the root content folder.
        Try
            ' PhysicalApplicationPath ends with a backslash, so the folder name is appended
            ' directly.
            Dim masterContentFolder As String = Request.PhysicalApplicationPath & "BXCMS_ContentFolder"
            Dim di As New DirectoryInfo(masterContentFolder)
            If Not di.Exists Then
                di.Create()
            End If

            ' cms folder
            Dim filesRelativePath As String = (Request.ApplicationPath & "/BXCMS_ContentFolder").Replace("//", "/")

            ' get remaining content folder path
            Dim contentPath As String = path.Substring(masterContentFolder.Length)
            If Not contentPath = path Then
                ' A lone backslash means the requested path is the content folder itself, so its
                ' root virtual path is returned.
                If contentPath = "\" Then
                    Return filesRelativePath
                End If
                contentPath = contentPath.Substring(1)
                ' remove leading \ (backslash)

                ' split paths into parts
                Dim paths As String() = contentPath.Split("\"c)

                ' loop thru relative paths
                Dim syncFolderPath As String = masterContentFolder
                ' Each segment extends the physical and virtual paths together, creating any
                ' missing folder on the way.
                For i As Integer = 0 To paths.Length - 1
                    syncFolderPath &= "\" & paths(i)
                    filesRelativePath &= "/" & paths(i)

                    ' make sure folder exists in BXCMS_ContentFolder
                    Dim cti As New DirectoryInfo(syncFolderPath)
                    If Not cti.Exists Then
                        cti.Create()
                    End If
                Next
            End If

            ' Without a remainder this is the root content folder; at a site root ApplicationPath
            ' is "/", hence the doubled slash being collapsed.
            Return filesRelativePath
        Catch ex As Exception
            ' return the content folder path by default
            Return (Request.ApplicationPath & "/BXCMS_ContentFolder").Replace("//", "/")
        End Try

    End Function

End Class
