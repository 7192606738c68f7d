Imports BXMCSDBLayer
Imports UtilityLibrary.WebHelper
Imports BXCMSObjectUtility
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' User control for managing a site's content containers and the content items inside them. It
''' keeps its whole working state in ViewState-backed properties, so each postback handler can act
''' on the site, container and item chosen earlier. Results and failures reach the hosting page only
''' through the LogSuccess, LogError and CloseMyself events. OpenCMS must run first, because it sets
''' SiteID, the role flags and the container list that every other handler relies on.
''' </summary>
Public Class Controls_CMS
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Picker for the expiration date. Its SelectedDate is combined with the lbHours and lbMinues
    ''' choices into the expire_dt text box, which is the value that is actually saved.
    ''' </summary>
    Protected WithEvents cal As Global.System.Web.UI.WebControls.Calendar
    Protected WithEvents lnkCloseCalendar As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Pop-up wrapper for the calendar. imgCalendar shows it; choosing a date, lnkCloseCalendar or
    ''' ClearExpirationDate hides it again.
    ''' </summary>
    Protected WithEvents divCalendar As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkClose As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents site_name As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents site_url_prev As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents ltPrevOK As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents site_url_prod As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents ltProdOK As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents ActionHistory1 As Controls_ActionHistory
    Protected WithEvents ltContentBoxItemsHeader As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents ltContentHeader As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lnkCloseContent As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents content_desc As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Holds the expiration as text in the form "yyyy-MM-dd HH:mm:00". doSaveContentItem parses it
    ''' with CDate, and an empty box means no expiration.
    ''' </summary>
    Protected WithEvents expire_dt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgCalendar As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lbHours As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents lbMinues As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents lnkClearExpiration As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents trExpire As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents btDelete As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btDeploy As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btPublish As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btDefault As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btUpdate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lnkReplicate As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Rich text editor for the content body. Its ImageGalleryPath is pointed at a per-item folder
    ''' by doLoadContentItem and ClearContentEdit, and its MaxFileSize comes from the site record in
    ''' OpenCMS.
    ''' </summary>
    Protected WithEvents ftbc1 As Controls_ftbc
    Protected WithEvents trEditContent As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents ltContentBoxItemsHeaderEdit As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lnkClearPreviewCache As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClearProductionCache As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ltContainerInfo As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lnkReloadContentItems As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNewContent As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCloseContainerList As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents rptContentItems As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents trContentInfo As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents ltContentBoxHeader As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lnkCloseCointentBox As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents box_name As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents box_relative_url As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents box_desc As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btDeleteBox As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btActivateBox As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btUpdateBox As Global.System.Web.UI.WebControls.Button
    Protected WithEvents trEditContentBox As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents ltContainerBoxInfo As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lnkReloadBoxes As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNewBox As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents rptBoxes As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents trContentBoxInfo As Global.System.Web.UI.HtmlControls.HtmlTableRow

    ''' <summary>
    ''' Format string applied to the expiration and modification dates shown in both repeaters. It
    ''' is read from the DateFormat application setting once, when the control instance is created.
    ''' </summary>
    Private _date_format As String = ConfigurationManager.AppSettings("DateFormat")

    '****************************************************************************************
    'Page events
    '****************************************************************************************
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The list items are built only on the first request. On postbacks the ListBoxes keep
        ' their items and selections through ViewState, and rebinding would reset the user's
        ' chosen hour and minute.
        If Not Me.Page.IsPostBack Then
            Dim hours As New ArrayList
            Dim minutes As New ArrayList
            ' Index 0 is an empty entry meaning "not chosen". SetExpirationDate treats
            ' SelectedIndex 0 as "00", and ClearExpirationDate resets both lists to this index.
            hours.Add("")
            For h As Integer = 0 To 23
                Dim hs As String = h.ToString
                ' Values are zero-padded to two digits (7 becomes "07"). This keeps them in the
                ' same form that doSetExpirationDate produces when it looks up a stored time.
                If h < 10 Then hs = "0" & hs
                hours.Add(hs)
            Next
            minutes.Add("")
            ' Minutes run 00 to 59. With the blank entry this gives 61 items, while the hour list
            ' has 25.
            For m As Integer = 0 To 59
                Dim ms As String = m.ToString
                If m < 10 Then ms = "0" & ms
                minutes.Add(ms)
            Next
            Me.lbHours.DataSource = hours
            Me.lbHours.DataBind()
            Me.lbMinues.DataSource = minutes
            Me.lbMinues.DataBind()
        End If
    End Sub

    '****************************************************************************************
    'Control properties
    '****************************************************************************************
    Public Property ControlError As String
        Get
            ' Every property below stores its value in ViewState, so it survives postbacks for
            ' this control instance. ControlError is also passed to the data and utility calls,
            ' and LogError reports whatever text it holds after a failed call.
            Return CType(ViewState("ControlError"), String)
        End Get
        Set(value As String)
            ViewState("ControlError") = value
        End Set
    End Property

    ''' <summary>
    ''' Identifies the site opened by OpenCMS. Handlers convert it with CInt when calling OpenCMS
    ''' again or GetSiteInfo.
    ''' </summary>
    Public Property SiteID As Nullable(Of Integer)
        Get
            Return CType(ViewState("SiteID"), Nullable(Of Integer))
        End Get
        Set(value As Nullable(Of Integer))
            ViewState("SiteID") = value
        End Set
    End Property

    ''' <summary>
    ''' Outcome of the link check on the preview site URL, stored by OpenCMS. It stays Nothing until
    ''' a check has succeeded.
    ''' </summary>
    Public Property isPrevOK As Nullable(Of Boolean)
        Get
            Return CType(ViewState("isPrevOK"), Nullable(Of Boolean))
        End Get
        Set(value As Nullable(Of Boolean))
            ViewState("isPrevOK") = value
        End Set
    End Property

    Public Property isProdOK As Nullable(Of Boolean)
        Get
            Return CType(ViewState("isProdOK"), Nullable(Of Boolean))
        End Get
        Set(value As Nullable(Of Boolean))
            ViewState("isProdOK") = value
        End Set
    End Property

    ''' <summary>
    ''' Identifies the container being edited or browsed. Nothing means a new container in
    ''' doSaveBox. ClearBoxEdit resets it, and the repeater commands set it from a hidden field.
    ''' </summary>
    Public Property BoxID As Nullable(Of Integer)
        Get
            Return CType(ViewState("BoxID"), Nullable(Of Integer))
        End Get
        Set(value As Nullable(Of Integer))
            ViewState("BoxID") = value
        End Set
    End Property

    ''' <summary>
    ''' Active flag of the container loaded by the EditBox command. btActivateBox inverts it to
    ''' decide whether to activate or deactivate.
    ''' </summary>
    Public Property isBoxActive As Nullable(Of Boolean)
        Get
            Return CType(ViewState("isBoxActive"), Nullable(Of Boolean))
        End Get
        Set(value As Nullable(Of Boolean))
            ViewState("isBoxActive") = value
        End Set
    End Property

    ''' <summary>
    ''' Display name of the opened container, taken from the repeater row, used only in the content
    ''' list headers.
    ''' </summary>
    Public Property BoxName As String
        Get
            Return CType(ViewState("BoxName"), String)
        End Get
        Set(value As String)
            ViewState("BoxName") = value
        End Set
    End Property

    ''' <summary>
    ''' Preview service address read from the site record. ClearUpBoxCache receives it when clearing
    ''' the preview cache for the current container.
    ''' </summary>
    Public Property ServiceURLPrev As String
        Get
            Return CStr(ViewState("ServiceURLPrev"))
        End Get
        Set(value As String)
            ViewState("ServiceURLPrev") = value
        End Set
    End Property

    Public Property ServiceURLProd As String
        Get
            Return CStr(ViewState("ServiceURLProd"))
        End Get
        Set(value As String)
            ViewState("ServiceURLProd") = value
        End Set
    End Property

    ''' <summary>
    ''' Counts of the container's preview and deployed items, captured by the EditBox command. When
    ''' a container is deactivated, btActivateBox clears a cache only if the matching count is above
    ''' zero.
    ''' </summary>
    Public Property PreviewContentCount As Nullable(Of Integer)
        Get
            Return CType(ViewState("PreviewContentCount"), Nullable(Of Integer))
        End Get
        Set(value As Nullable(Of Integer))
            ViewState("PreviewContentCount") = value
        End Set
    End Property

    Public Property DeployedContentCount As Nullable(Of Integer)
        Get
            Return CType(ViewState("DeployedContentCount"), Nullable(Of Integer))
        End Get
        Set(value As Nullable(Of Integer))
            ViewState("DeployedContentCount") = value
        End Set
    End Property

    ''' <summary>
    ''' Identifies the content item in the editor. Nothing means a new item: doSaveContentItem then
    ''' moves the uploaded files into the item's own folder.
    ''' </summary>
    Public Property ContentID As Nullable(Of Integer)
        Get
            Return CType(ViewState("ContentID"), Nullable(Of Integer))
        End Get
        Set(value As Nullable(Of Integer))
            ViewState("ContentID") = value
        End Set
    End Property

    Public Property isSiteAdmin As Boolean
        Get
            ' The three role flags default to False when they have never been set. The getter
            ' writes that default back into ViewState, so reading the property also stores it.
            If ViewState("isSiteAdmin") Is Nothing Then
                ViewState("isSiteAdmin") = False
            End If
            Return CType(ViewState("isSiteAdmin"), Boolean)
        End Get
        Set(value As Boolean)
            ViewState("isSiteAdmin") = value
        End Set
    End Property

    Public Property isPublisher As Boolean
        Get
            If ViewState("isPublisher") Is Nothing Then
                ViewState("isPublisher") = False
            End If
            Return CType(ViewState("isPublisher"), Boolean)
        End Get
        Set(value As Boolean)
            ViewState("isPublisher") = value
        End Set
    End Property

    Public Property isDeployer As Boolean
        Get
            If ViewState("isDeployer") Is Nothing Then
                ViewState("isDeployer") = False
            End If
            Return CType(ViewState("isDeployer"), Boolean)
        End Get
        Set(value As Boolean)
            ViewState("isDeployer") = value
        End Set
    End Property


    ''' <summary>
    ''' Status of the loaded item, set by doLoadContentItem. The status buttons read it to choose
    ''' between the apply and remove actions, and doPostSaveContentItem reads it to decide which
    ''' caches to clear.
    ''' </summary>
    Public Property isContentPublished As Nullable(Of Boolean)
        Get
            Return CType(ViewState("isContentPublished"), Nullable(Of Boolean))
        End Get
        Set(value As Nullable(Of Boolean))
            ViewState("isContentPublished") = value
        End Set
    End Property

    Public Property isContentDeployed As Nullable(Of Boolean)
        Get
            Return CType(ViewState("isContentDeployed"), Nullable(Of Boolean))
        End Get
        Set(value As Nullable(Of Boolean))
            ViewState("isContentDeployed") = value
        End Set
    End Property

    Public Property isContentDefault As Nullable(Of Boolean)
        Get
            Return CType(ViewState("isContentDefault"), Nullable(Of Boolean))
        End Get
        Set(value As Nullable(Of Boolean))
            ViewState("isContentDefault") = value
        End Set
    End Property

    ''' <summary>
    ''' Full addresses of the opened container on the preview and production sites: the site URL
    ''' followed by the container's relative URL. They are set by the OpenBoxItems command and
    ''' passed to every ClearUpBoxCache call.
    ''' </summary>
    Public Property URLPrev As String
        Get
            Return CStr(ViewState("URLPrev"))
        End Get
        Set(value As String)
            ViewState("URLPrev") = value
        End Set
    End Property

    Public Property URLProd As String
        Get
            Return CStr(ViewState("URLProd"))
        End Get
        Set(value As String)
            ViewState("URLProd") = value
        End Set
    End Property

    '****************************************************************************************
    'Events
    '****************************************************************************************
    Public Event LogSuccess(msg As String)
    ''' <summary>
    ''' The host page receives every message through these events. Stack traces are appended with an
    ''' HTML line break, so the host is expected to render the text as HTML.
    ''' </summary>
    Public Event LogError(msg As String)
    Public Event CloseMyself()
    Public Event CleanUpMyErrors()
    Public Event LogSuccessReloadSites(msg As String)

    '****************************************************************************************
    'Public Sub
    '****************************************************************************************
    Public Sub OpenCMS(site_id As Integer)
        Try
            ' Stored first so that later handlers and repeated OpenCMS calls can refer to the
            ' site.
            Me.SiteID = site_id
            Dim lsite_info As List(Of sp_site_selectResult) = SiteUtility.GetSiteInfo(CInt(Me.SiteID), Me.ControlError)
            ' Nothing from GetSiteInfo means the lookup itself failed, with the reason in
            ' ControlError. An empty list means the site does not exist.
            If lsite_info Is Nothing Then
                RaiseEvent CloseMyself()
                RaiseEvent LogError(Me.ControlError)
                Exit Sub
            ElseIf lsite_info.Count = 0 Then
                RaiseEvent CloseMyself()
                RaiseEvent LogError("Site not found")
                Exit Sub
            End If

            With lsite_info(0)
                ' An inactive site closes the control without any message.
                If .isActive = False Then
                    RaiseEvent CloseMyself()
                    Exit Sub
                End If
                Me.site_name.Text = .site_name
                Me.site_url_prev.Text = .site_url_prev
                Me.site_url_prev.NavigateUrl = .site_url_prev
                Me.site_url_prod.Text = .site_url_prod
                Me.site_url_prod.NavigateUrl = .site_url_prod

                ' isValidLink returns a nullable result. Nothing means the check could not be
                ' carried out and aborts opening, while False only shows "Invalid URL" next to the
                ' link.
                Dim prevOK As Nullable(Of Boolean) = SiteUtility.isValidLink(.site_url_prev, Me.ControlError)
                If prevOK.HasValue = False Then
                    RaiseEvent CloseMyself()
                    RaiseEvent LogError(Me.ControlError)
                    Exit Sub
                End If
                Dim prodOK As Nullable(Of Boolean) = SiteUtility.isValidLink(.site_url_prod, Me.ControlError)
                If prodOK.HasValue = False Then
                    RaiseEvent CloseMyself()
                    RaiseEvent LogError(Me.ControlError)
                    Exit Sub
                End If
                Me.isPrevOK = prevOK
                Me.isProdOK = prodOK
                ' Both values are known to hold a value here, because each one was checked for
                ' HasValue above.
                Me.ltPrevOK.Text = IIf(Me.isPrevOK, "URL is OK", "Invalid URL")
                Me.ltProdOK.Text = IIf(Me.isProdOK, "URL is OK", "Invalid URL")

                Me.ftbc1.MaxFileSize = CInt(.site_max_file_size)
            End With

            ' The account's role flags for this site come from the combined site-user list. They
            ' are filtered by both site_id and the current SiteUtility.AccountID, and the first
            ' match wins.
            Dim lusers As List(Of sp_site_selectResult) = SiteUtility.WebsitesUsers(Me.ControlError)
            If lusers Is Nothing Then
                RaiseEvent LogError(Me.ControlError)
                Exit Sub
            End If

            Dim luser = From x In lusers Where x.site_id = Me.SiteID AndAlso x.account_id = SiteUtility.AccountID Select x
            If luser.Count = 0 Then
                RaiseEvent LogError("Site account information is not found")
                Exit Sub
            End If
            ' These flags control which buttons appear. The edit link per container needs
            ' isSiteAdmin, publishing needs isPublisher, and deploying or editing deployed content
            ' needs isDeployer.
            Me.isSiteAdmin = luser(0).isSiteAdmin
            Me.isPublisher = luser(0).isPublisher
            Me.isDeployer = luser(0).isDeployer

            ' Resets both editors, hides the content panels and rebinds the container list. The
            ' handlers for saving, activating and deleting a container call OpenCMS again so that
            ' this rebuilds the whole view.
            Me.ClearAll()
            Me.trEditContent.Visible = False
            Me.trContentInfo.Visible = False
            Me.ToggleContentBoxEdit(False)
            Me.doBindContentBoxRepeater()
        Catch ex As Exception
            ' Any exception is reported through LogError, so the host page sees the failure rather
            ' than an unhandled error.
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    '****************************************************************************************
    'Private Sub
    '****************************************************************************************
    Private Function doBindContentBoxRepeater() As Boolean
        ' Defaults assume an empty result. For an empty list the method returns True and leaves
        ' the "no containers" text showing with the repeater hidden.
        Me.rptBoxes.Visible = False
        Me.ltContainerBoxInfo.Text = "No content containers found for selected site"

        ' Lists the containers belonging to SiteID. Nothing signals a failed query, which hides
        ' the info row and returns False, so the reload link shows no success message.
        Dim ls As List(Of sp_contentbox_selectResult) = PI.GetContentBox(Nothing, Nothing, Me.SiteID, Me.ControlError)
        If ls Is Nothing Then
            RaiseEvent LogError(Me.ControlError)
            Me.trContentBoxInfo.Visible = False
            Return False
        ElseIf ls.Count = 0 Then
            Return True
        Else
            Me.rptBoxes.Visible = True
            Me.ltContainerBoxInfo.Text = "Content containers: " & ls.Count.ToString
            Me.rptBoxes.DataSource = ls
            Me.rptBoxes.DataBind()
            Return True
        End If
    End Function

    Private Function doSaveBox(ByRef msg As String) As Boolean
        Try
            Dim name As String = Me.box_name.Text.Trim
            Dim desc As String = Me.box_desc.Text.Trim
            Dim url As String = Me.box_relative_url.Text.Trim

            ' Name and relative URL are required, while the description may be blank. Values are
            ' trimmed, so input made only of spaces counts as empty.
            If name = "" Or url = "" Then
                RaiseEvent LogError("Please fill out all fields marked by asterisk")
                Return False
            End If

            ' A relative URL without a leading "/" is rejected before anything is written.
            If url.StartsWith("/") = False Then
                RaiseEvent LogError("Relative URL for container must always start with slash (""/"")") : Return False
            End If


            Dim cbu As New ContentBoxUpdate
            With cbu
                .box_name = name
                .box_desc = desc
                .box_relative_url = url
                ' The current account name is recorded as the user who changed the container.
                .modUser = SiteUtility.AccountName
                .site_id = Me.SiteID
            End With

            ' A BoxID of Nothing is passed through for a new container. A failed update is
            ' detected through a Nothing return in lid.
            Dim save_id As Nullable(Of Integer) = Me.BoxID
            Dim lid As Nullable(Of Integer) = PI.UpdateContentBox(save_id, cbu, Me.ControlError)
            If lid.HasValue = False Then
                RaiseEvent LogError(Me.ControlError)
                Return False
            End If

            If save_id < 0 Then
                RaiseEvent LogError("Container content name already exists for another container")
                Return False
            End If

            ' BoxID receives the value of save_id after the update call. For an existing container
            ' this is the same id that was passed in.
            Me.BoxID = save_id
            ' Clears the application-wide WebsitesUsers entry, which is shared by every session of
            ' the application.
            Application("WebsitesUsers") = Nothing

            Dim content_saved As String = "Content container has been saved."
            ' Service addresses are refreshed from the site record on every save. The code indexes
            ' the first row directly, so it assumes the site still exists.
            Dim ls As List(Of sp_site_selectResult) = SiteUtility.GetSiteInfo(CInt(Me.SiteID), Me.ControlError)
            Me.ServiceURLPrev = ls(0).site_svc_prev
            Me.ServiceURLProd = ls(0).site_svc_prod

            Dim err_prev As String = ""
            Dim err_prod As String = ""
            Dim err_srvc_prev As String = ""
            Dim err_srvc_prod As String = ""
            ' The container is checked on both sites by joining the site URL, "/" and the relative
            ' URL, and both service addresses are checked too. A failing check only adds a
            ' warning: the save has already happened and the method still returns True.
            Dim validatePrev As Boolean = SiteUtility.isValidLink(ls(0).site_url_prev & "/" & url, err_prev)
            Dim validateProd As Boolean = SiteUtility.isValidLink(ls(0).site_url_prod & "/" & url, err_prod)
            Dim validateSrvcPrev As Boolean = SiteUtility.isValidLink(Me.ServiceURLPrev, err_srvc_prev)
            Dim validateSrvcProd As Boolean = SiteUtility.isValidLink(Me.ServiceURLProd, err_srvc_prod)
            If validatePrev = False Or validateProd = False Or validateSrvcPrev = False Or validateSrvcProd = False Then
                content_saved &= " Warning! "
                If validatePrev = False Then
                    content_saved &= "Preview " & err_prev & " for this container. "
                End If
                If validateProd = False Then
                    content_saved &= "Production " & err_prod & " for this container. "
                End If
                If validateSrvcPrev = False Then
                    content_saved &= "Service for preview site: " & err_srvc_prev & ". "
                End If
                If validateSrvcProd = False Then
                    content_saved &= "Service for production site: " & err_srvc_prod & ". "
                End If
            End If

            ' msg is ByRef, so callers receive the saved text together with any warnings and pass
            ' it on to LogSuccess.
            msg = content_saved & " "

            Return True
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
            Return False
        End Try
    End Function

    Private Function doLoadContentItemsForBox(isShowEdit As Boolean) As Boolean
        Try
            ' Shows or hides the editor row first. The list is then rebuilt whatever the result,
            ' so the header and counts always match BoxID.
            Me.ToggleContentEdit(isShowEdit)
            Me.ltContentBoxItemsHeader.Text = "Manage content for container ID=" & Me.BoxID.ToString & " - " & Me.BoxName
            Me.ltContentBoxItemsHeaderEdit.Text = Me.ltContentBoxItemsHeader.Text

            ' As in doBindContentBoxRepeater, an empty list returns True and leaves the "no
            ' content items" text with the repeater hidden.
            Me.rptContentItems.Visible = False
            Me.ltContainerInfo.Text = "No content items found for selected container"

            ' Lists the items for BoxID. The first argument selects a single item elsewhere and is
            ' Nothing here.
            Dim ls As List(Of sp_content_selectResult) = PI.GetContent(Nothing, Me.BoxID, Me.ControlError)
            If ls Is Nothing Then
                RaiseEvent LogError(Me.ControlError)
                Return False
            ElseIf ls.Count = 0 Then
                Return True
            Else
                Me.rptContentItems.Visible = True
                Me.ltContainerInfo.Text = "Content items: " & ls.Count.ToString
                Me.rptContentItems.DataSource = ls
                Me.rptContentItems.DataBind()
                Return True
            End If
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
            Return False
        End Try
    End Function

    Private Sub doLoadContentItem()
        ' Fills the editor from the row for ContentID. Fields for which the row has no value are
        ' not cleared here, so both callers run ClearContentEdit first.
        Dim ls As List(Of sp_content_selectResult) = PI.GetContent(Me.ContentID, Nothing, Me.ControlError)
        If ls Is Nothing Then
            RaiseEvent LogError(Me.ControlError)
            Exit Sub
        ElseIf ls.Count = 0 Then
            RaiseEvent LogError("Item not found")
            Exit Sub
        End If

        ' Replicating is offered only for an item that already exists. ClearContentEdit hides the
        ' link again for new items.
        Me.lnkReplicate.Visible = True

        With ls(0)
            Me.content_desc.Text = .content_desc
            Me.ftbc1.Text = .content_text
            Me.isContentDefault = .isDefault
            Me.isContentDeployed = .isDeployed
            Me.isContentPublished = .isPublished
            ' A stored expiration in the past is cleared from the editor instead of being shown.
            ' Saving afterwards therefore sends no expiration for such an item.
            If .expire_dt.HasValue Then
                If .expire_dt > Date.Now Then
                    Me.doSetExpirationDate(.expire_dt)
                Else
                    Me.ClearExpirationDate()
                End If
            End If

            ' Uploads for an existing item go to a folder named after the container id and then
            ' the item id, under BXCMS_ContentFolder in the application's physical path.
            Me.ftbc1.ImageGalleryPath = Request.PhysicalApplicationPath & "BXCMS_ContentFolder\" & Me.BoxID.ToString & "\" & Me.ContentID.ToString

            Me.ltContentHeader.Text = "Editing content item ID=" & Me.ContentID.ToString & ". "
            Me.ltContentHeader.Text &= "Status: published to preview - " & IIf(Me.isContentPublished, "Yes", "No") & "; deployed - " & IIf(Me.isContentDeployed, "Yes", "No") & ". "
            ' For a non-default item, a DefaultContentForBox of 0 adds nothing to the header. Any
            ' other value names the item that is currently the container's default.
            Me.ltContentHeader.Text &= IIf(CBool(Me.isContentDefault), "Default content for this container.", IIf(CBool(.DefaultContentForBox = 0), "", "Another item is default for this container - ID=" & .DefaultContentForBox.ToString))

            ' Both links are the site URL of the opened site followed directly by the container's
            ' relative URL. Each is HTML-encoded before it is placed in the attribute.
            Me.ltContentHeader.Text &= "<br /><a target='_blank' href='" & Server.HtmlEncode(Me.site_url_prev.NavigateUrl & .box_relative_url) & "'>Content's container on preview site</a>&nbsp;&nbsp;&nbsp;<a target='_blank' href='" & Server.HtmlEncode(Me.site_url_prod.NavigateUrl & .box_relative_url) & "'>Content's container on production site</a>"

            Me.btDefault.Text = "save as default"
            Me.btDefault.CssClass = "button"
            ' The default button turns into "save and un-default" when the item is already the
            ' default. btDefault_Click then sends action 9 instead of 8.
            If Me.isContentDefault Then
                Me.btDefault.CssClass = "button_red"
                Me.btDefault.Text = "save and un-default"
            End If
            Me.btDelete.Visible = True
            Me.btUpdate.Visible = True
            ' Published or deployed items cannot be deleted from the editor. They have to be
            ' withdrawn first.
            If Me.isContentDeployed = True Or Me.isContentPublished = True Then Me.btDelete.Visible = False

            ' Deployed items: only deployers see the un-deploy and update buttons, and publishing
            ' is hidden.
            If Me.isContentDeployed Then
                Me.btPublish.Visible = False
                Me.btDeploy.CssClass = "button_red"
                Me.btDeploy.Text = "save and un-deploy"
                Me.btDeploy.Visible = Me.isDeployer
                Me.btUpdate.Visible = Me.isDeployer
            Else
                ' Published but not deployed: publishers may un-publish or update, and deployers
                ' may deploy. Items in neither state can be published by publishers and updated by
                ' anyone, and the deploy button is hidden.
                Me.btPublish.Visible = Me.isPublisher
                If Me.isContentPublished Then
                    Me.btPublish.Text = "save and un-publish"
                    Me.btPublish.CssClass = "button_red"
                    Me.btDeploy.Visible = Me.isDeployer
                    Me.btDeploy.CssClass = "button_green"
                    Me.btDeploy.Text = "save and deploy"
                    Me.btUpdate.Visible = Me.isPublisher
                Else
                    Me.btPublish.Text = "save and publish"
                    Me.btPublish.CssClass = "button_green"
                    Me.btDeploy.Visible = False
                End If
            End If

            ' Points the history panel at this content item.
            Me.ActionHistory1.Visible = True
            Me.ActionHistory1.ObjectName = "ContentText"
            Me.ActionHistory1.ItemID = Me.ContentID
        End With
    End Sub

    ''' <summary>
    ''' Puts the editor into "new item" state. ContentID becomes Nothing and all status flags become
    ''' False, so the buttons and doSaveContentItem treat the next save as an insert.
    ''' </summary>
    Private Sub ClearContentEdit()
        Me.content_desc.Text = ""
        Me.ClearExpirationDate()
        Me.btDelete.Visible = False
        Me.btDefault.Text = "save as default"
        Me.btDefault.CssClass = "button"
        Me.btPublish.Text = "save and publish"
        Me.btPublish.CssClass = "button_green"
        Me.btPublish.Visible = Me.isPublisher
        Me.btDeploy.Visible = False
        Me.btUpdate.Visible = True
        Me.ftbc1.Text = ""
        Me.ltContentHeader.Text = "Adding new content item"
        Me.ContentID = Nothing
        ' New items upload into a folder named after the account, inside the container's folder.
        ' When the item is first saved, doSaveContentItem moves those files into a folder named
        ' after the item.
        If Me.BoxID IsNot Nothing Then Me.ftbc1.ImageGalleryPath = Request.PhysicalApplicationPath & "BXCMS_ContentFolder\" & Me.BoxID.ToString & "\" & SiteUtility.AccountName
        Me.isContentPublished = False
        Me.isContentDefault = False
        Me.isContentDeployed = False
        Me.lnkReplicate.Visible = False
        Me.ActionHistory1.Visible = False
    End Sub

    Private Function doSaveContentItem(ByRef msg As String) As Boolean
        Try
            ' Text made only of spaces, &nbsp; and br tags (in any letter case) counts as empty
            ' and is rejected before saving.
            If Me.ftbc1.Text.Trim.ToLower.Replace("&nbsp;", "").Replace("<br />", "").Replace("<br>", "") = "" Then
                RaiseEvent LogError("Please enter content text") : Return False
            End If

            Dim save_content_id As Nullable(Of Integer) = Me.ContentID
            Dim save_expire_dt As New Nullable(Of Date)
            ' expire_dt holds either nothing or the "yyyy-MM-dd HH:mm:00" text built by
            ' SetExpirationDate or doSetExpirationDate, which CDate parses back into a Date.
            If Me.expire_dt.Text <> "" Then save_expire_dt = CDate(Me.expire_dt.Text)
            Dim save_desc As String = Nothing
            ' A blank description is sent as Nothing rather than as an empty string.
            If Me.content_desc.Text.Trim <> "" Then save_desc = Me.content_desc.Text.Trim

            Dim cu As New ContentUpdate
            With cu
                .box_id = Me.BoxID
                .content_desc = save_desc
                .content_text = Me.ftbc1.Text
                .expire_dt = save_expire_dt
                .modUser = SiteUtility.AccountName
            End With
            ' A Nothing return means the save failed, and the error text is in ControlError.
            Dim lid As Nullable(Of Integer) = PI.UpdateContent(save_content_id, cu, Me.ControlError)
            If lid.HasValue = False Then
                RaiseEvent LogError(Me.ControlError)
                Return False
            End If

            ' Only a new item moves its files. The parent of the gallery path is joined with
            ' save_content_id, so a folder ending in the account name becomes a sibling folder
            ' named by the value held in save_content_id after the update call.
            If Me.ContentID Is Nothing Then
                Dim NewPath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.ftbc1.ImageGalleryPath), save_content_id.ToString)
                If SiteUtility.MoveFiles(Me.ftbc1.ImageGalleryPath, NewPath, Me.ControlError) = False Then
                    RaiseEvent LogError(Me.ControlError)
                    Return False
                End If
            End If

            ' From here on the editor refers to the saved item, so a status change that follows
            ' acts on it.
            Me.ContentID = save_content_id

            ' Both lists are rebound so that their counts and columns show the saved state.
            Me.doBindContentBoxRepeater()
            Me.doLoadContentItemsForBox(True)
            msg = "Content has been saved. "

            Return True
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
            Return False
        End Try
    End Function


    Private Function doContentStatusChange(action_id As Integer, ByRef msg As String) As Boolean
        ' Every status button saves the editor contents first. A failed save stops the status
        ' change, and the save message is returned through msg.
        If Me.doSaveContentItem(msg) = False Then
            Return False
        End If

        ' The meaning of action_id is decided by the caller: 6 and 7 publish and un-publish, 8 and
        ' 9 set and remove default, 10 and 11 deploy and un-deploy.
        Dim lid As Nullable(Of Integer) = PI.ChangeContentStatus(Me.ContentID, action_id, SiteUtility.AccountName, Me.ControlError)
        If lid.HasValue = False Then
            RaiseEvent LogError(Me.ControlError)
            Return False
        End If
        Return True
    End Function

    Private Sub doPostSaveContentItem(msg As String, Optional isClearCacheAfterSave As Boolean = False)
        Me.doBindContentBoxRepeater()
        Me.doLoadContentItemsForBox(True)
        ' ClearContentEdit sets ContentID to Nothing, so it is saved here and put back before the
        ' item is reloaded with its new status.
        Dim save_content_id As Integer? = Me.ContentID
        Me.ClearContentEdit()
        Me.ContentID = save_content_id
        Me.doLoadContentItem()
        ' Cache clearing uses the status just reloaded, so only the sites that now hold the item
        ' are cleared. If clearing fails, the error is logged and no success message is raised.
        If isClearCacheAfterSave Then
            If Me.isContentPublished Then
                If SiteUtility.ClearUpBoxCache(CInt(Me.BoxID), Me.ServiceURLPrev, Me.URLPrev, Me.ControlError) = False Then
                    RaiseEvent LogError(Me.ControlError)
                    Exit Sub
                End If
            End If

            If Me.isContentDeployed Then
                If SiteUtility.ClearUpBoxCache(CInt(Me.BoxID), Me.ServiceURLProd, Me.URLProd, Me.ControlError) = False Then
                    RaiseEvent LogError(Me.ControlError)
                    Exit Sub
                End If
            End If
        End If
        RaiseEvent LogSuccess(msg)
    End Sub

    '***************************************************************************************************************************
    'Controlling expiration day of teh content
    '***************************************************************************************************************************
    Private Sub SetExpirationDate()
        Try
            ' For a Date, Nothing is its minimum value, which is the calendar's value when no day
            ' is selected. In that case the expiration is cleared.
            If Me.cal.SelectedDate = Nothing Then
                Me.ClearExpirationDate() : Exit Sub
            End If

            ' SelectedDate carries a midnight time, so choosing today is always earlier than
            ' Date.Now and is rejected together with any past day.
            If Me.cal.SelectedDate < Date.Now Then
                Me.ClearExpirationDate()
                RaiseEvent LogError("Today's date is unavailable for scheduling. Chose a later date.")
                Exit Sub
            End If

            Dim day, hour, minutes, month As String

            Dim c As Date = Me.cal.SelectedDate
            month = c.Month.ToString
            ' Month and day are padded to two digits, so month 3 becomes "03".
            If c.Month < 10 Then month = "0" & month

            day = c.Day.ToString
            If c.Day < 10 Then day = "0" & day

            hour = "00"
            ' Index 0 is the blank entry, so an hour or minute that was not chosen defaults to
            ' "00".
            If Me.lbHours.SelectedIndex > 0 Then hour = Me.lbHours.Items.Item(Me.lbHours.SelectedIndex).Value

            minutes = "00"
            If Me.lbMinues.SelectedIndex > 0 Then minutes = Me.lbMinues.Items.Item(Me.lbMinues.SelectedIndex).Value

            ' The seconds are always written as ":00". doSetExpirationDate writes the same layout,
            ' and CDate reads it back when saving.
            Me.expire_dt.Text = c.Year.ToString & "-" & month & "-" & day & " " & hour & ":" & minutes & ":00"
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a stored expiration in the editor. It pads the parts as SetExpirationDate does and
    ''' also selects the hour and minute list entries and the calendar day, so that later changes
    ''' start from the stored value.
    ''' </summary>
    Private Sub doSetExpirationDate(dt As Date)
        Try
            Dim day, month, hour, minutes As String
            month = dt.Month.ToString
            If dt.Month < 10 Then month = "0" & month
            day = dt.Day.ToString
            If dt.Day < 10 Then day = "0" & day
            hour = dt.Hour.ToString
            If dt.Hour < 10 Then hour = "0" & hour
            ' The padded hour must match the "00"–"23" values built in Page_Load for a list entry
            ' to correspond.
            SingleListSetValue(lbHours, hour)
            minutes = dt.Minute.ToString
            If dt.Minute < 10 Then minutes = "0" & minutes
            SingleListSetValue(lbMinues, minutes)
            Me.expire_dt.Text = dt.Year.ToString & "-" & month & "-" & day & " " & hour & ":" & minutes & ":00"
            Me.cal.SelectedDate = dt
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    Private Sub ClearExpirationDate()
        ' Returns every expiration input to "no expiration". Index 0 of each list is the blank
        ' entry.
        Me.divCalendar.Visible = False
        Me.expire_dt.Text = ""
        Me.lbHours.SelectedIndex = 0
        Me.lbMinues.SelectedIndex = 0

        Me.cal.SelectedDate = Nothing
    End Sub

    Private Sub ClearBoxEdit()
        Me.box_name.Text = ""
        Me.box_relative_url.Text = ""
        Me.box_desc.Text = ""
        ' A new container has no delete or activate option. BoxID becomes Nothing, so doSaveBox
        ' inserts a new container.
        Me.btDeleteBox.Visible = False
        Me.btActivateBox.Visible = False
        Me.ltContentBoxHeader.Text = "Adding new content container"
        Me.ActionHistory1.Visible = False
        Me.BoxID = Nothing
    End Sub

    Private Sub ClearAll()
        ' Clears both the container editor and the content editor. This resets BoxID and
        ' ContentID, along with the content status flags.
        Me.ClearBoxEdit()
        Me.ClearContentEdit()
    End Sub

    Private Sub ToggleContentBoxEdit(b As Boolean)
        ' The editor row and the info row are mutually exclusive. The history panel follows the
        ' editor, so callers that open an editor for a new record hide it again.
        Me.trEditContentBox.Visible = b
        Me.trContentBoxInfo.Visible = Not b
        Me.ActionHistory1.Visible = b
    End Sub

    Private Sub ToggleContentEdit(b As Boolean)
        Me.trEditContent.Visible = b
        Me.trContentInfo.Visible = Not b
        Me.ActionHistory1.Visible = b
    End Sub

    '****************************************************************************************
    'Events. Main control
    '****************************************************************************************
    Protected Sub lnkClose_Click(sender As Object, e As EventArgs) Handles lnkClose.Click
        RaiseEvent CloseMyself()
    End Sub


    '****************************************************************************************
    'Events. SetExpirationDate
    '****************************************************************************************
    Protected Sub lnkCloseCalendar_Click(sender As Object, e As EventArgs) Handles lnkCloseCalendar.Click
        ' Hides the calendar without changing the chosen expiration.
        Me.divCalendar.Visible = False
    End Sub

    Protected Sub imgCalendar_Click(sender As Object, e As ImageClickEventArgs) Handles imgCalendar.Click
        Me.divCalendar.Visible = True
    End Sub

    Protected Sub cal_SelectionChanged(sender As Object, e As System.EventArgs) Handles cal.SelectionChanged
        ' Choosing a day builds the expiration text immediately and closes the pop-up. A day that
        ' is rejected also clears the expiration.
        Me.SetExpirationDate()
        Me.divCalendar.Visible = False
    End Sub

    Protected Sub lnkClearExpiration_Click(sender As Object, e As EventArgs) Handles lnkClearExpiration.Click
        Me.ClearExpirationDate()
    End Sub

    Protected Sub lbHours_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbHours.SelectedIndexChanged
        ' Changing the hour or minute rebuilds the text from the calendar's current day. Without a
        ' selected day, this clears the expiration instead.
        Me.SetExpirationDate()
    End Sub

    Protected Sub lbMinues_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbMinues.SelectedIndexChanged
        Me.SetExpirationDate()
    End Sub


    '****************************************************************************************
    'Events. Content items
    '****************************************************************************************
    Protected Sub lnkNewContent_Click(sender As Object, e As EventArgs) Handles lnkNewContent.Click
        ' Opens an empty editor for a new item in the current container, with no history panel.
        Me.ClearContentEdit()
        Me.ToggleContentEdit(True)
        Me.ActionHistory1.Visible = False
    End Sub


    Protected Sub lnkCloseContent_Click(sender As Object, e As EventArgs) Handles lnkCloseContent.Click
        Me.ToggleContentEdit(False)
    End Sub

    Protected Sub lnkCloseContainerList_Click(sender As Object, e As EventArgs) Handles lnkCloseContainerList.Click
        ' Hides the item list and returns to the container list.
        Me.trContentInfo.Visible = False
        Me.ToggleContentBoxEdit(False)
    End Sub

    Protected Sub rptContentItems_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptContentItems.ItemCommand
        Try
            If e.CommandName = "EditContent" Then
                Me.ClearContentEdit()
                Me.ToggleContentEdit(True)
                ' The item id comes from the hidden field filled in rptContentItems_ItemDataBound.
                ' The editor is cleared first, so values of the previous item do not remain when
                ' the new one lacks them.
                Me.ContentID = Integer.Parse(CType(e.Item.FindControl("content_id"), HiddenField).Value)
                Me.doLoadContentItem()
                Me.ActionHistory1.Visible = True
                Me.ActionHistory1.ObjectName = "ContentText"
                Me.ActionHistory1.ItemID = Me.ContentID
            End If
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    Protected Sub rptContentItems_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptContentItems.ItemDataBound
        Try
            ' Only data rows are styled and filled. Header and footer templates have no such
            ' controls. Item and AlternatingItem rows get different background colours.
            If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
                Dim row As HtmlTableRow = CType(e.Item.FindControl("rowItem"), HtmlTableRow)
                If e.Item.ItemType = ListItemType.Item Then
                    row.Attributes.Add("style", "background-color: #EEEEEE;")
                Else
                    row.Attributes.Add("style", "background-color: white;")
                End If

                With CType(e.Item.DataItem, sp_content_selectResult)
                    CType(e.Item.FindControl("content_id"), HiddenField).Value = .content_id.ToString
                    CType(e.Item.FindControl("ContentID"), Literal).Text = .content_id.ToString
                    ' The description is HTML-encoded because the Literal writes its text
                    ' unchanged into the page.
                    CType(e.Item.FindControl("content_name"), Literal).Text = Server.HtmlEncode(.content_desc)
                    Dim isDefault As String = "No"
                    If .isDefault Then isDefault = "Yes"
                    CType(e.Item.FindControl("isDefault"), Literal).Text = isDefault
                    Dim isPublished As String = "No"
                    If .isPublished Then isPublished = "Yes"
                    CType(e.Item.FindControl("isPublished"), Literal).Text = isPublished
                    Dim isDeployed As String = "No"
                    If .isDeployed Then isDeployed = "Yes"
                    CType(e.Item.FindControl("isDeployed"), Literal).Text = isDeployed
                    Dim expire_dt As String = ""
                    ' An expiration is shown only when the row has one, formatted with the
                    ' DateFormat setting.
                    If .expire_dt.HasValue Then expire_dt = Format(.expire_dt, _date_format)
                    CType(e.Item.FindControl("expire_dt"), Literal).Text = expire_dt
                    CType(e.Item.FindControl("modUser"), Literal).Text = .modUser
                    CType(e.Item.FindControl("modDT"), Literal).Text = Format(.modDT, _date_format)
                End With
            End If
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub


    '****************************************************************************************
    'Events. Edit content
    '****************************************************************************************
    Protected Sub lnkCloseCointentBox_Click(sender As Object, e As EventArgs) Handles lnkCloseCointentBox.Click
        Me.ToggleContentBoxEdit(False)
    End Sub


    '---------------------------------------------------------------------------------------------------------
    'Btn Deploy.
    '---------------------------------------------------------------------------------------------------------
    Protected Sub btDeploy_Click(sender As Object, e As EventArgs) Handles btDeploy.Click
        ' The action follows the deploy state loaded into the editor: 10 deploys and 11
        ' un-deploys. The label was chosen from the same flag in doLoadContentItem.
        Dim action_id As Integer = 10
        Dim msg As String = "Content has been deployed to production site."
        If Me.isContentDeployed Then
            action_id = 11
            msg = "Content has been un-deployed from production site."
        End If
        Dim lmsg As String = ""
        If Me.doContentStatusChange(action_id, lmsg) Then

            ' After a successful status change the production cache for the container is cleared
            ' before reloading. A failed clear is logged, and the editor is then not refreshed.
            If SiteUtility.ClearUpBoxCache(CInt(Me.BoxID), Me.ServiceURLProd, Me.URLProd, Me.ControlError) = False Then
                RaiseEvent LogError(Me.ControlError)
            Else
                ' The cache flag is left off here because the production cache was cleared just
                ' above.
                Me.doPostSaveContentItem(lmsg & msg)
            End If
        End If
    End Sub

    '---------------------------------------------------------------------------------------------------------
    'Btn published.
    '---------------------------------------------------------------------------------------------------------
    Protected Sub btPublish_Click(sender As Object, e As EventArgs) Handles btPublish.Click
        ' Same flow as deploy, but for the preview site: 6 publishes, 7 un-publishes, and the
        ' preview cache is cleared afterwards.
        Dim action_id As Integer = 6
        Dim msg As String = "Content has been published to preview site."
        If Me.isContentPublished Then
            action_id = 7
            msg = "Content has been un-published from preview site."
        End If
        Dim lmsg As String = ""
        If Me.doContentStatusChange(action_id, lmsg) Then

            If SiteUtility.ClearUpBoxCache(CInt(Me.BoxID), Me.ServiceURLPrev, Me.URLPrev, Me.ControlError) = False Then
                RaiseEvent LogError(Me.ControlError)
            Else
                Me.doPostSaveContentItem(lmsg & msg)
            End If
        End If
    End Sub

    '---------------------------------------------------------------------------------------------------------
    'Btn default.
    '---------------------------------------------------------------------------------------------------------
    Protected Sub btDefault_Click(sender As Object, e As EventArgs) Handles btDefault.Click
        Try
            '8 - apply default on content, 9 - removes default status from content
            Dim action_id As Integer = 8
            Dim msg As String = "Default status has been applied to this item."
            ' Changing the default status clears no cache.
            If Me.isContentDefault Then
                action_id = 9
                msg = "Default status has been removed for this item."
            End If
            Dim lmsg As String = ""
            If Me.doContentStatusChange(action_id, lmsg) Then
                Me.doPostSaveContentItem(lmsg & msg)
            End If
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------------------
    'Btn delete.
    '---------------------------------------------------------------------------------------------------------
    Protected Sub btDelete_Click(sender As Object, e As EventArgs) Handles btDelete.Click
        Try
            ' Deletion uses the ContentID in the editor and records the current account. A Nothing
            ' return means failure.
            Dim id As Integer? = PI.DeleteContent(Me.ContentID, SiteUtility.AccountName, Me.ControlError)
            If id Is Nothing Then
                RaiseEvent LogError(Me.ControlError) : Exit Sub
            End If

            Me.doBindContentBoxRepeater()
            ' The lists are reloaded with the editor hidden, because the deleted item can no
            ' longer be edited.
            Me.doLoadContentItemsForBox(False)
            RaiseEvent LogSuccess("Content item has been deleted.")
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------------------
    'Btn update.
    '---------------------------------------------------------------------------------------------------------
    Protected Sub btUpdate_Click(sender As Object, e As EventArgs) Handles btUpdate.Click
        Try
            Dim LocalMsg As String = ""
            ' Saving through the update button clears the cache on each site that holds the
            ' reloaded item, so those sites show the new text.
            If Me.doSaveContentItem(LocalMsg) Then Me.doPostSaveContentItem(LocalMsg, True)
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    '****************************************************************************************
    'Events. Edit content boxes
    '****************************************************************************************
    Protected Sub btActivateBox_Click(sender As Object, e As EventArgs) Handles btActivateBox.Click
        Dim NewActionName As String = "activated" 'activate default.
        ' The target state is the opposite of the state loaded by the EditBox command. True means
        ' activate.
        Dim activate_deactivate As Boolean = Not Me.isBoxActive()
        If activate_deactivate = False Then NewActionName = "deactivated"

        Dim msg As String = ""
        ' The container's fields are saved first, and a failed save leaves the active state
        ' unchanged.
        If Me.doSaveBox(msg) = False Then Exit Sub

        Dim id As Nullable(Of Integer) = PI.ActivateDeactivateContentBox(Me.BoxID, activate_deactivate, SiteUtility.AccountName, Me.ControlError)
        If id.HasValue = False Then
            RaiseEvent LogError(Me.ControlError) : Exit Sub
        End If
        'If container is active now, there is no point to send cleanup message.
        If activate_deactivate = False Then
            Dim tmp As String = ""
            'Perform cleanup only when there is any content item to un-publish of un-deploy.
            If Me.PreviewContentCount > 0 Then
                ' The cleanup result is not checked. Whatever text ends up in tmp is added to the
                ' success message, and tmp is reused for the production call.
                SiteUtility.ClearUpBoxCache(CInt(Me.BoxID), Me.ServiceURLPrev, Me.URLPrev, tmp)
                msg &= " Container preview destination cleanup status: " & tmp & "."
            End If
            If Me.DeployedContentCount > 0 Then
                SiteUtility.ClearUpBoxCache(CInt(Me.BoxID), Me.ServiceURLProd, Me.URLProd, tmp)
                msg &= " Container production destination cleanup status: " & tmp & "."
            End If
        End If

        msg &= " Container has been " & NewActionName & "."
        ' OpenCMS rebuilds the whole view with both editors cleared, so the changed state shows in
        ' the container list.
        Me.OpenCMS(CInt(Me.SiteID))
        RaiseEvent LogSuccess(msg)
    End Sub

    Protected Sub btUpdateBox_Click(sender As Object, e As EventArgs) Handles btUpdateBox.Click
        Try
            Dim msg As String = ""
            ' After a successful save, the view is rebuilt and the message, with any link
            ' warnings, is passed to the host.
            If Me.doSaveBox(msg) Then
                Me.OpenCMS(CInt(Me.SiteID))
                RaiseEvent LogSuccess(msg)
            End If
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub


    Protected Sub btDeleteBox_Click(sender As Object, e As EventArgs) Handles btDeleteBox.Click
        ' Delete is offered only for containers without content (see EditBox), and it acts on
        ' BoxID.
        Dim id As Nullable(Of Integer) = PI.DeleteContentBox(Me.BoxID, SiteUtility.AccountName, Me.ControlError)
        If id.HasValue = False Then
            RaiseEvent LogError(Me.ControlError) : Exit Sub
        End If

        ' Clears the application-wide WebsitesUsers entry, as doSaveBox does after a save.
        Application("WebsitesUsers") = Nothing
        Me.OpenCMS(CInt(Me.SiteID))
        RaiseEvent LogSuccess("Container has been deleted")
    End Sub


    Protected Sub rptBoxes_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptBoxes.ItemCommand
        Try
            If e.CommandName = "EditBox" Then
                Me.ToggleContentBoxEdit(True)
                ' The container id comes from the hidden field filled in rptBoxes_ItemDataBound.
                ' The full record is then read again, so the editor shows current data rather than
                ' the repeater's copy.
                Me.BoxID = Integer.Parse(CType(e.Item.FindControl("box_id"), HiddenField).Value)

                Dim ls_box As List(Of sp_contentbox_selectResult) = PI.GetContentBox(Me.BoxID, Nothing, Nothing, Me.ControlError)
                If ls_box Is Nothing Then
                    RaiseEvent LogError(Me.ControlError) : Exit Sub
                ElseIf ls_box.Count = 0 Then
                    RaiseEvent LogError("Container box not found for selected ID") : Exit Sub
                End If

                With ls_box(0)
                    Me.box_name.Text = .box_name
                    Me.box_relative_url.Text = .box_relative_url
                    Me.box_desc.Text = .box_desc

                    Me.btDeleteBox.Visible = False
                    ' Only a container with no content items can be deleted.
                    If .ContentCount = 0 Then Me.btDeleteBox.Visible = True
                    Me.btActivateBox.Visible = True
                    ' The activate button defaults to the deactivate form. It is switched to "save
                    ' and activate" below when the container is inactive.
                    Me.btActivateBox.Text = "save and deactivate"
                    Me.btActivateBox.CssClass = "button_red"
                    Me.isBoxActive = .isActive
                    If .isActive = False Then
                        Me.btActivateBox.Text = "save and activate"
                        Me.btActivateBox.CssClass = "button_green"
                    End If

                    Me.ltContentBoxHeader.Text = "Editing container box ID " & Me.BoxID.ToString & " " & Server.HtmlEncode(.box_name) & "."
                    If .PreviewContentCount Or .DeployedContentCount > 0 Then
                        Me.ltContentBoxHeader.Text &= "<br />If this container is deactivated, all associated content items will be un-published, un-deployed and lose default status."
                    End If

                    ' Stored for btActivateBox, which uses them to decide whether the preview or
                    ' production cache needs clearing on deactivation.
                    Me.PreviewContentCount = .PreviewContentCount
                    Me.DeployedContentCount = .DeployedContentCount

                    Me.ActionHistory1.Visible = True
                    Me.ActionHistory1.ObjectName = "ContentBox"
                    Me.ActionHistory1.ItemID = Me.BoxID
                End With
            ElseIf e.CommandName = "OpenBoxItems" Then
                ' Opens the item list for the chosen container, hiding both container panels.
                Me.trContentBoxInfo.Visible = False
                Me.trEditContentBox.Visible = False
                Me.trContentInfo.Visible = True
                Me.BoxID = Integer.Parse(CType(e.Item.FindControl("box_id"), HiddenField).Value)
                ' The name is taken from the repeater Literal, which holds the HTML-encoded form
                ' of the name.
                Me.BoxName = CType(e.Item.FindControl("box_name"), Literal).Text

                Dim ls_site As List(Of sp_site_selectResult) = SiteUtility.GetSiteInfo(CInt(Me.SiteID), Me.ControlError)
                If ls_site Is Nothing Then
                    RaiseEvent LogError(Me.ControlError) : Exit Sub
                ElseIf ls_site.Count = 0 Then
                    RaiseEvent LogError("Item not found") : Exit Sub
                End If
                With ls_site(0)
                    ' The service addresses and container URLs set here are what the status
                    ' buttons, cache links and doPostSaveContentItem pass to ClearUpBoxCache.
                    Me.ServiceURLPrev = .site_svc_prev
                    Me.ServiceURLProd = .site_svc_prod
                End With

                Dim ls_box As List(Of sp_contentbox_selectResult) = PI.GetContentBox(Me.BoxID, Nothing, Nothing, Me.ControlError)
                If ls_box Is Nothing Then
                    RaiseEvent LogError(Me.ControlError) : Exit Sub
                ElseIf ls_box.Count = 0 Then
                    RaiseEvent LogError("Container box not found for selected ID") : Exit Sub
                End If
                With ls_box(0)
                    ' The site URL and the relative URL are joined with no extra separator,
                    ' because the relative URL already starts with "/".
                    Me.URLPrev = ls_site(0).site_url_prev & .box_relative_url
                    Me.URLProd = ls_site(0).site_url_prod & .box_relative_url
                End With

                ' Loads the list with the editor hidden, so the user picks an item or starts a new
                ' one.
                Me.doLoadContentItemsForBox(False)
            End If
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    Protected Sub rptBoxes_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptBoxes.ItemDataBound
        Try
            If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
                Dim row As HtmlTableRow = CType(e.Item.FindControl("rowItem"), HtmlTableRow)
                If e.Item.ItemType = ListItemType.Item Then
                    row.Attributes.Add("style", "background-color: #EEEEEE;")
                Else
                    row.Attributes.Add("style", "background-color: white;")
                End If

                With CType(e.Item.DataItem, sp_contentbox_selectResult)
                    ' The hidden box_id and the box_name Literal are read back by
                    ' rptBoxes_ItemCommand, so their control IDs must stay in step with that
                    ' handler.
                    CType(e.Item.FindControl("box_id"), HiddenField).Value = .box_id.ToString
                    CType(e.Item.FindControl("ltBoxID"), Literal).Text = .box_id.ToString
                    CType(e.Item.FindControl("box_name"), Literal).Text = Server.HtmlEncode(.box_name)
                    CType(e.Item.FindControl("box_relative_url"), Literal).Text = Server.HtmlEncode(.box_relative_url)

                    Dim isActive As String = "Yes"
                    If .isActive = False Then isActive = "No"
                    CType(e.Item.FindControl("isActive"), Literal).Text = isActive
                    CType(e.Item.FindControl("ContentCount"), Literal).Text = .ContentCount.ToString
                    CType(e.Item.FindControl("PreviewContentCount"), Literal).Text = .PreviewContentCount.ToString
                    CType(e.Item.FindControl("DeployedContentCount"), Literal).Text = .DeployedContentCount.ToString
                    CType(e.Item.FindControl("modUser"), Literal).Text = .modUser
                    CType(e.Item.FindControl("modDT"), Literal).Text = Format(.modDT, _date_format)

                    Dim lnkEdit As LinkButton = CType(e.Item.FindControl("lnkEdit"), LinkButton)
                    ' Only site admins see the edit link. Inactive containers show no link to
                    ' their items, so content cannot be opened for them.
                    lnkEdit.Visible = Me.isSiteAdmin

                    Dim lnkSelectBox As LinkButton = CType(e.Item.FindControl("lnkSelectBox"), LinkButton)
                    lnkSelectBox.Visible = .isActive
                End With

            End If
        Catch ex As Exception
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    Protected Sub lnkNewBox_Click(sender As Object, e As EventArgs) Handles lnkNewBox.Click
        ' Opens an empty container editor with no history panel. BoxID is Nothing after
        ' ClearBoxEdit, so saving creates a container.
        Me.ClearBoxEdit()
        Me.ToggleContentBoxEdit(True)
        Me.ActionHistory1.Visible = False
    End Sub


    Protected Sub lnkReplicate_Click(sender As Object, e As System.EventArgs) Handles lnkReplicate.Click
        ' Reads the stored row again rather than using the editor fields, so unsaved edits are not
        ' copied. The description is not copied either.
        Dim prev_id As Integer = CInt(Me.ContentID)
        Dim ls As List(Of sp_content_selectResult) = PI.GetContent(Me.ContentID, Nothing, Me.ControlError)
        If ls Is Nothing Then
            RaiseEvent LogError(Me.ControlError)
            Exit Sub
        ElseIf ls.Count = 0 Then
            RaiseEvent LogError("Item is not found")
            Exit Sub
        End If

        Dim cu As New ContentUpdate

        With ls(0)
            cu.box_id = .box_id
            cu.content_text = .content_text
            cu.expire_dt = .expire_dt
            cu.modUser = SiteUtility.AccountName
        End With

        'Updating content without content ID. 
        'This is replication process, second copy will be marked as: isDefault=False, isDeployed=False, isPublished=False
        Dim save_id As New Nullable(Of Integer)
        ' A new, empty nullable id makes this an insert of the copied text, expiration and
        ' container.
        Dim lid As Nullable(Of Integer) = PI.UpdateContent(save_id, cu, Me.ControlError)
        If lid.HasValue = False Then
            RaiseEvent LogError(Me.ControlError)
            Exit Sub
        End If
        Me.doBindContentBoxRepeater()
        Me.doLoadContentItemsForBox(True)
        ' After the copy the editor is cleared and reopened. ContentID is set to the value held in
        ' save_id after the update call, and that item is loaded, so the editor shows the new
        ' copy.
        Me.ClearContentEdit()
        Me.ToggleContentEdit(True)
        Me.ContentID = save_id
        Me.doLoadContentItem()
        RaiseEvent LogSuccess("Original content ID " & prev_id.ToString & " has been replicated for container ID " & Me.BoxID.ToString)
    End Sub

    Protected Sub lnkReloadContentItems_Click(sender As Object, e As EventArgs) Handles lnkReloadContentItems.Click
        ' A success message is raised only when the reload worked. Failures have already been
        ' reported through LogError.
        If Me.doLoadContentItemsForBox(False) Then RaiseEvent LogSuccess("Most recent data for container ID=" & Me.BoxID.ToString & " item list has been obtained.")
    End Sub

    Protected Sub lnkReloadBoxes_Click(sender As Object, e As EventArgs) Handles lnkReloadBoxes.Click
        If Me.doBindContentBoxRepeater() Then RaiseEvent LogSuccess("Most recent data for container list has been obtained.")
    End Sub


    '****************************************************************************************
    'Events. Clear cache
    '****************************************************************************************
    Protected Sub lnkClearPreviewCache_Click(sender As Object, e As EventArgs) Handles lnkClearPreviewCache.Click
        ' Clears the preview cache for the opened container with the service address and URL set
        ' by the OpenBoxItems command. Success or failure is passed on to the host.
        If SiteUtility.ClearUpBoxCache(CInt(Me.BoxID), Me.ServiceURLPrev, Me.URLPrev, Me.ControlError) = False Then
            RaiseEvent LogError(Me.ControlError)
        Else
            RaiseEvent LogSuccess("Preview service cache has been cleared.")
        End If
    End Sub

    Protected Sub lnkClearProductionCache_Click(sender As Object, e As EventArgs) Handles lnkClearProductionCache.Click
        ' Same as the preview link, using the production service address and container URL.
        If SiteUtility.ClearUpBoxCache(CInt(Me.BoxID), Me.ServiceURLProd, Me.URLProd, Me.ControlError) = False Then
            RaiseEvent LogError(Me.ControlError)
        Else
            RaiseEvent LogSuccess("Production service cache has been cleared.")
        End If
    End Sub
End Class
