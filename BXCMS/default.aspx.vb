' Serves as the signed-in landing page of the content manager. On first load it sends users
' without a numeric account id to login.aspx, then lists that account's sites in a repeater and
' shows the admin-only links. Four user controls (password change, account management, website
' editor and CMS editor) share the content area, and HideControls hides all four and clears
' messages before any one is shown. Each control reports back through CloseMyself, LogError and
' LogSuccess events, and some also raise LogSuccessReloadSites; the page routes these to the
' shared messenger or to a site-list rebuild. The website editor's ProceedToCMS event passes a
' site id on to the CMS editor.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.Security
Imports System.Web.HttpContext
Imports System.Net.HttpWebRequest
Imports System.Collections.Generic
Imports System.Web.Configuration

Imports System.Web.UI.HtmlControls


Imports BXMCSDBLayer
Imports BXCMSObjectUtility

Imports UtilityLibrary

Partial Public Class _Default
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Setup runs only on the first request; on postbacks the control visibility and repeater
        ' rows come back from view state, and the handlers below make the changes.
        If Not Page.IsPostBack Then
            Try
                ' A user with no account id at all is sent to the login page.
                If Not SiteUtility.AccountID.HasValue Then
                    Response.Redirect("login.aspx")
                    Exit Sub
                End If


                If Not IsNumeric(SiteUtility.AccountID) Then
                    Response.Redirect("login.aspx")
                    Exit Sub
                End If

                dvContent.Visible = True
                ' A Nothing result means the application path could not be resolved, so the page
                ' shows the text ControlError then holds and hides the content area.
                If SiteUtility.ApplicationPath(ControlError) Is Nothing Then
                    Messanger1.DisplayError(ControlError)
                    dvContent.Visible = False
                End If


                HideControls()
                dvManageAccounts.Visible = False
                ' Only account admins see the manage-accounts and new-site links.
                dvManageAccounts.Visible = SiteUtility.isAccountAdmin
                dvNewSite.Visible = SiteUtility.isAccountAdmin

                doLoadSites()


            Catch ex As Exception
                Messanger1.DisplayError(ex.Message)
            End Try
        End If


    End Sub


    ''' <summary>
    ''' Kept in ViewState so the text lasts across postbacks; SiteUtility calls receive it and the
    ''' page displays it when they return Nothing.
    ''' </summary>
    Public Property ControlError() As String
        Get
            Return ViewState("ControlError")
        End Get
        Set(ByVal value As String)
            ViewState("ControlError") = value
        End Set
    End Property

    Private Sub doLoadSites()
        Try

            Dim oList As List(Of sp_site_selectResult)

            oList = SiteUtility.WebsitesUsers(ControlError)
            ' Nothing signals a load failure, which hides the whole content area rather than just
            ' the list.
            If oList Is Nothing Then
                Messanger1.DisplayError(ControlError)
                dvContent.Visible = False
                Exit Sub
            End If

            ' These defaults are set before the early exits, so an empty or fully filtered list
            ' leaves the repeater hidden with the "no sites" message.
            rpt.Visible = False
            ltSiteMessage.Text = "You have no sites to manage"
            If oList.Count = 0 Then
                Exit Sub
            End If

            ' Keeps only rows of the current account; admins get every site, and other users get
            ' only active ones.
            Dim accountSites = From i In oList _
                Where (i.account_id = SiteUtility.AccountID) And (SiteUtility.isAccountAdmin Or ((SiteUtility.isAccountAdmin = False) And (i.isActive = True))) _
                Select New With {Key .site_id = i.site_id, Key .site_name = i.site_name}

            ' The anonymous type uses Key fields, so Distinct compares site_id and site_name by
            ' value; several rows for site 5 collapse into one entry.
            Dim sites = (From i In accountSites _
                Distinct).ToList()

            If sites.Count = 0 Then
                Exit Sub
            End If


            ' Copied into SiteNameList because the comparer sorts by the property named
            ' "site_name" and ItemDataBound casts each DataItem to SiteNameList.
            Dim newList As New List(Of SiteNameList)
            For Each i In sites
                Dim site As New SiteNameList
                site.site_id = i.site_id
                site.site_name = i.site_name

                newList.Add(site)
            Next

            ' set the sorting order
            newList.Sort(New UtilityLibrary.GenericComparer(Of SiteNameList)("site_name", SortDirection.Ascending))

            rpt.Visible = True
            ltSiteMessage.Text = "Manage your sites:"
            rpt.DataSource = newList
            rpt.DataBind()
        Catch ex As Exception
            Messanger1.DisplayError(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Messages are cleared here too, so callers must display any message after calling this.
    ''' </summary>
    Private Sub HideControls()
        ChangePWD1.Visible = False
        UserAccount1.Visible = False
        WebSite1.Visible = False
        CMS1.Visible = False

        Messanger1.CleanUpMessages()
    End Sub

    Protected Sub lnkChangePWD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkChangePWD.Click

        HideControls()
        ChangePWD1.Visible = True

    End Sub


    Protected Sub lnkManageAccounts_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkManageAccounts.Click

        HideControls()
        UserAccount1.Visible = True
        UserAccount1.LoadAccounts(True)

    End Sub


#Region " CHANGE PASSWORD EVENTS"
    Protected Sub ChangePWD1_CloseMyself() Handles ChangePWD1.CloseMyself
        HideControls()
    End Sub
    Protected Sub ChangePWD1_LogError(ByVal msg As String) Handles ChangePWD1.LogError
        Messanger1.DisplayError(msg)
    End Sub
    Protected Sub ChangePWD1_LogSuccess(ByVal msg As String) Handles ChangePWD1.LogSuccess
        Messanger1.DisplaySuccess(msg)
    End Sub
#End Region

#Region "SITE EVENTS"
    ''' <summary>
    ''' Only Item and AlternatingItem rows carry data; header, footer and separator rows are
    ''' skipped. The site id goes into a hidden field for ItemCommand to read back, and the name is
    ''' HTML-encoded before display.
    ''' </summary>
    Protected Sub rpt_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt.ItemDataBound
        Try
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim dr As SiteNameList = e.Item.DataItem

                Dim hd As HiddenField = e.Item.FindControl("site_id")
                hd.Value = dr.site_id.ToString()

                Dim l As LinkButton = e.Item.FindControl("site_name")
                l.Text = Server.HtmlEncode(dr.site_name)
            End If

        Catch ex As Exception
            Messanger1.DisplayError(ex.Message)
        End Try

    End Sub
    Protected Sub rpt_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rpt.ItemCommand
        Try
            If e.CommandName = "SelectSite" Then
                ' The id is read from posted form data, and a non-numeric value throws into the
                ' Catch below.
                Dim site_id As Integer = Integer.Parse(DirectCast(e.Item.FindControl("site_id"), HiddenField).Value)
                ' The posted id is checked against the current user's list before the site opens,
                ' so an unlisted id does nothing.
                If Not isListedSite(site_id) Then
                    Exit Sub
                End If
                HideControls()
                WebSite1.Visible = True
                WebSite1.OpenSite(site_id)
            End If

        Catch ex As Exception
            Messanger1.DisplayError(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Reloads the list and applies the same account and active-site filter as doLoadSites; it
    ''' returns False when the load fails.
    ''' </summary>
    Private Function isListedSite(ByVal site_id As Integer) As Boolean
        Dim oList As List(Of sp_site_selectResult) = SiteUtility.WebsitesUsers(ControlError)
        If oList Is Nothing Then
            Return False
        End If
        For Each i In oList
            If (i.site_id = site_id) And (i.account_id = SiteUtility.AccountID) And (SiteUtility.isAccountAdmin Or ((SiteUtility.isAccountAdmin = False) And (i.isActive = True))) Then
                Return True
            End If
        Next
        Return False
    End Function

    Protected Sub UserAccount1_CloseMyself() Handles UserAccount1.CloseMyself
        HideControls()
    End Sub

    Protected Sub UserAccount1_LogError(ByVal msg As String) Handles UserAccount1.LogError
        Messanger1.DisplayError(msg)
    End Sub

    Protected Sub UserAccount1_LogSuccess(ByVal msg As String) Handles UserAccount1.LogSuccess
        Messanger1.DisplaySuccess(msg)
    End Sub

    Protected Sub UserAccount1_LogSuccessReloadSites(ByVal msg As String) Handles UserAccount1.LogSuccessReloadSites


        ' Rebuilds the site list after the account control reports a change that affects sites.
        doLoadSites()
        Messanger1.DisplaySuccess(msg) ' put this last so that it doesn't get deleted
    End Sub


    Protected Sub lnkNewSite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNewSite.Click
        HideControls()
        WebSite1.Visible = True

        ' Nothing instead of a site id is what the new-site link passes to the editor.
        WebSite1.OpenSite(Nothing)

    End Sub


#End Region


#Region "WEBSITE EVENTS"

    Protected Sub WebSite1_CloseMyself() Handles WebSite1.CloseMyself
        HideControls()
    End Sub

    Protected Sub WebSite1_LogError(ByVal msg As String) Handles WebSite1.LogError
        Messanger1.DisplayError(msg)
    End Sub

    Protected Sub WebSite1_LogSuccess(ByVal msg As String) Handles WebSite1.LogSuccess
        Messanger1.DisplaySuccess(msg)
    End Sub

    Protected Sub WebSite1_LogSuccessReloadSites(ByVal msg As String) Handles WebSite1.LogSuccessReloadSites
        ' The site list is rebuilt after the editor reports a saved change.
        doLoadSites()
        Messanger1.DisplaySuccess(msg) ' put this last so that it doesn't get deleted

    End Sub

    ''' <summary>
    ''' The CMS editor opens on the site id the website editor hands over, replacing the editor in
    ''' the shared area.
    ''' </summary>
    Protected Sub WebSite1_ProceedToCMS(ByVal site_id As Integer) Handles WebSite1.ProceedToCMS
        HideControls()
        CMS1.Visible = True

        CMS1.OpenCMS(site_id)

    End Sub

#End Region

#Region "CMS EVENTS"
    Protected Sub CMS1_CloseMyself() Handles CMS1.CloseMyself
        HideControls()
    End Sub

    Protected Sub CMS1_LogError(ByVal msg As String) Handles CMS1.LogError
        Messanger1.DisplayError(msg)
    End Sub

    Protected Sub CMS1_LogSuccess(ByVal msg As String) Handles CMS1.LogSuccess
        Messanger1.DisplaySuccess(msg)
    End Sub

    Protected Sub CMS1_LogSuccessReloadSites(ByVal msg As String) Handles CMS1.LogSuccessReloadSites
        ' The CMS editor can also trigger a site-list rebuild, handled the same way as the other
        ' controls.
        doLoadSites()
        Messanger1.DisplaySuccess(msg) ' put this last so that it doesn't get deleted

    End Sub
#End Region

End Class
