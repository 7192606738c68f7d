' Lets an administrator list, add, edit, activate, deactivate and delete non-admin user accounts,
' and set each account's per-site rights. LoadAccounts fills the account grid. The Edit command
' and the new-account link switch to the edit panel and call BuildSiteList to fill the site grid.
' btUpdate_Click reads that grid back into a delimited site string and saves it. State between
' postbacks lives in ViewState (AccountID, isActiveUser, ControlError). Results go to the host
' page through the LogSuccess, LogError, LogSuccessReloadSites and CloseMyself events.
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports BXMCSDBLayer
Imports BXCMSObjectUtility

Partial Public Class Controls_UserAccount
    Inherits System.Web.UI.UserControl

    Protected WithEvents lnkClose As LinkButton
    Protected WithEvents lnkCloseEdit As LinkButton
    Protected WithEvents account_uid As TextBox
    Protected WithEvents lnkSetPWD As LinkButton
    Protected WithEvents trSetPWD As HtmlTableRow
    Protected WithEvents account_pwd As TextBox
    Protected WithEvents trPWD As HtmlTableRow
    Protected WithEvents repeat_pwd As TextBox
    Protected WithEvents trRepeatPWD As HtmlTableRow
    Protected WithEvents ltNoSiteRecords As Literal
    Protected WithEvents rptSite As Repeater
    Protected WithEvents btDelete As Button
    Protected WithEvents btActive As Button
    Protected WithEvents btUpdate As Button
    Protected WithEvents trEdit As HtmlTableRow
    Protected WithEvents lnkNewAccount As LinkButton
    Protected WithEvents trNewAccount As HtmlTableRow
    Protected WithEvents isShowActiveOnly As CheckBox
    Protected WithEvents ltNoUserRecords As Literal
    Protected WithEvents rpt As Repeater
    Protected WithEvents trGrid As HtmlTableRow

    '= variable declaration
    Dim _date_format As String = ConfigurationManager.AppSettings("DateFormat")
    '= event declaration and property definition
    Public Event LogSuccess(ByVal msg As String)
    ''' <summary>
    ''' Raised for validation failures, data-layer failures and caught exceptions; for exceptions
    ''' the message is the exception text plus stack trace joined by an HTML line break.
    ''' </summary>
    Public Event LogError(ByVal msg As String)
    Public Event CloseMyself()
    ''' <summary>
    ''' Raised after a save or delete, where site membership may have changed; activate and
    ''' deactivate raise LogSuccess instead.
    ''' </summary>
    Public Event LogSuccessReloadSites(ByVal msg As String)

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Attributes are kept in ViewState, so they are added only on the first request rather
        ' than on every postback.
        If Not Page.IsPostBack Then
            ' Returning false from the client handler stops the button from posting back, so the
            ' delete only runs when confirmDeletion allows it.
            btDelete.Attributes.Add("onclick", "return confirmDeletion('account');")
            UtilityLibrary.WebHelper.DisablePressEvent(account_uid)
            ' Clears the password box each time it gets focus, so typing always starts from an
            ' empty field.
            account_pwd.Attributes.Add("onfocus", "this.value='';")
        End If
    End Sub                           'Page_Load

    ''' <summary>
    ''' Handed to each data-layer call; when a call returns Nothing, this property's value is what
    ''' LogError reports.
    ''' </summary>
    Public Property ControlError() As String
        Get
            '= returns error message from this control
            Return ViewState("ControlError")
        End Get
        Set(value As String)
            ViewState("ControlError") = value
        End Set
    End Property                      'error

    '= INTERFACE
    Public Sub LoadAccounts(Optional ByVal isChecked As Boolean = True)
        '= encapsulates logic for finding and then loading data
        '==== Prep
        Try
            ' Starts in grid mode with no account selected, so a later Update, Activate or Delete
            ' cannot act on a stale record.
            toggleAreas(True)
            AccountID = Nothing
            isShowActiveOnly.Checked = isChecked
            rpt.Visible = False
            ' The grid stays hidden and this message stays shown on every early exit below; only a
            ' non-empty filtered result replaces them.
            ltNoUserRecords.Text = "No user accounts found."

            '==== SP call
            Dim _resultlist As List(Of sp_useraccount_selectResult) =
                BXMCSDBLayer.PI.GetUserAccount(Nothing, Nothing, Nothing, Nothing, Nothing, ControlError)
            ' Nothing means the data-layer call failed, while an empty list only means there are
            ' no accounts.
            If _resultlist Is Nothing Then
                RaiseEvent LogError(ControlError)
                Exit Sub
            ElseIf _resultlist.Count = 0 Then
                Exit Sub
            End If
            ' Admin accounts are never listed. When the checkbox is checked, only active accounts
            ' pass; when it is unchecked, the second clause is true for every row. For example, an
            ' inactive non-admin row shows only when the box is unchecked.
            Dim _result = From x In _resultlist
                          Where (x.isAdmin = False And
                          (x.isActive = isShowActiveOnly.Checked Or (isShowActiveOnly.Checked = False)))
            If _result.Count = 0 Then
                Exit Sub
            End If
            ' Binds new objects that carry only the listed fields; any other result fields keep
            ' their defaults.
            Dim _filterlist = _result.Select(Function(x) New sp_useraccount_selectResult With
                {.account_id = x.account_id, .account_uid = x.account_uid, .isAdmin = x.isAdmin, .isActive = x.isActive,
                .modUser = x.modUser, .SiteCounter = x.SiteCounter, .ActionCounter = x.ActionCounter,
                .modDT = x.modDT}).ToList
            rpt.Visible = True
            ltNoUserRecords.Text = ""
            rpt.DataSource = _filterlist
            rpt.DataBind()

            '==== exception handling
        Catch px As Exception
            ' Any exception inside the load is reported through LogError rather than thrown to the
            ' page.
            RaiseEvent LogError(px.Message & "<br />" & px.StackTrace)
        End Try
    End Sub                           'LoadAccounts

    ''' <summary>
    ''' Kept in ViewState so the id chosen by Edit survives until Update, Activate or Delete posts
    ''' back; Nothing means a new account is being added.
    ''' </summary>
    Public Property AccountID() As Integer?
        Get
            '= when loading record, this will be set so Update will know what 
            'record to turn updates into
            Return ViewState("AccountID")
        End Get
        Set(value As Integer?)
            ViewState("AccountID") = value
        End Set
    End Property                      'AccountID

    ''' <summary>
    ''' Set from the grid's Yes/No text on Edit and set to True for a new account; btActive_Click
    ''' reads it to choose the opposite state.
    ''' </summary>
    Public Property isActiveUser() As Boolean?
        Get
            '= story the active status so that it can be toggled upon Activate/Deactivate button click
            Return ViewState("isActiveUser")
        End Get
        Set(value As Boolean?)
            ViewState("isActiveUser") = value
        End Set
    End Property                      'isActiveUser

    '----------------- HANDLERS BELOW

    Protected Sub rpt_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rpt.ItemCommand
        '= executes when the Edit button is clicked
        '==== Prep
        Try
            '==== Edit button click
            If e.CommandName = "EditAccount" Then
                '= prepare account record for editing
                AccountID = Int32.Parse(CType(e.Item.FindControl("account_id"), HiddenField).Value)
                '=== To ensure account with actions cannot be deleted
                btDelete.Visible = (CType(e.Item.FindControl("ActionCounter"), Literal).Text = "0")
                btActive.Visible = True
                Dim _isActive As String = CType(e.Item.FindControl("isActive"), Literal).Text
                ' The grid shows "Yes" or "No" (see rpt_ItemDataBound), so "Yes" gives True and
                ' "No" gives False.
                isActiveUser = (_isActive.ToLower <> "no")
                btActive.Text = IIf(isActiveUser, "deactivate", "activate")
                btActive.CssClass = IIf(isActiveUser, "button_red", "button_green")
                account_uid.Text = CType(e.Item.FindControl("account_uid"), Literal).Text
                ' The user name cannot be changed when editing; lnkNewAccount_Click enables it
                ' again.
                account_uid.Enabled = False
                account_pwd.Text = ""
                repeat_pwd.Text = ""
                ' Password rows start hidden while editing, so a save without clicking lnkSetPWD
                ' skips password validation and sends no password.
                trPWD.Visible = False
                trRepeatPWD.Visible = False
                trSetPWD.Visible = True
                lnkSetPWD.Text = "Reset password"
                '= show section with controls
                toggleAreas(False)
                '= build list of sites with checkboxes based on selected user account
                BuildSiteList()
            End If

            '==== exception handling
        Catch px As Exception
            RaiseEvent LogError(px.Message & "<br />" & px.StackTrace)
        End Try
    End Sub                           'rpt_ItemCommand

    Protected Sub rpt_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt.ItemDataBound
        '= performs manipulation of specific cells during data-binding
        '==== Prep
        Try
            ' Header, footer and separator items have no data item, so only data rows are
            ' processed.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                '= maniuplate row
                Dim _trrowitem As HtmlTableRow = CType(e.Item.FindControl("rowItem"), HtmlTableRow)
                ' Item and AlternatingItem rows get different background colours for striping.
                If e.Item.ItemType = ListItemType.Item Then
                    _trrowitem.Attributes.Add("style", "background-color: #EEEEEE;")
                Else
                    _trrowitem.Attributes.Add("style", "background-color: white;")
                End If
                '= prepare a row of data
                Dim _rowview As sp_useraccount_selectResult = CType(e.Item.DataItem, sp_useraccount_selectResult)
                CType(e.Item.FindControl("account_id"), HiddenField).Value = _rowview.account_id.ToString
                CType(e.Item.FindControl("account_uid"), Literal).Text = _rowview.account_uid
                '=== populate columns on grid
                Dim _isActive As String = "No"
                If _rowview.isActive = True Then
                    _isActive = "Yes"
                End If
                CType(e.Item.FindControl("isActive"), Literal).Text = _isActive
                Dim _modDT As String = "N/A"
                ' A null modification date shows as "N/A" instead of being formatted.
                If _rowview.modDT.HasValue Then
                    _modDT = Format(_rowview.modDT, _date_format)
                End If
                CType(e.Item.FindControl("modDT"), Literal).Text = _modDT
                CType(e.Item.FindControl("SiteCounter"), Literal).Text = _rowview.SiteCounter.ToString
                ' This text is read back in rpt_ItemCommand to decide whether Delete is offered.
                CType(e.Item.FindControl("ActionCounter"), Literal).Text = _rowview.ActionCounter.ToString
            End If

            '==== exception handling
        Catch px As Exception
            RaiseEvent LogError(px.Message & "<br />" & px.StackTrace)
        End Try
    End Sub                           'rpt_ItemDataBound

    Protected Sub lnkClose_Click(sender As Object, e As EventArgs) Handles lnkClose.Click
        '= provokes closing of this window and return to main
        RaiseEvent CloseMyself()
    End Sub                           'lnkClose_Click

    ''' <summary>
    ''' Prepares the edit panel for a new account: no Delete or Activate buttons, an editable empty
    ''' user name, and password fields shown at once because a new account must have one.
    ''' </summary>
    Protected Sub lnkNewAccount_Click(sender As Object, e As EventArgs) Handles lnkNewAccount.Click
        btDelete.Visible = False
        btActive.Visible = False
        account_uid.Text = ""
        account_uid.Enabled = True
        account_pwd.Text = ""
        repeat_pwd.Text = ""
        trPWD.Visible = True
        trRepeatPWD.Visible = True
        trSetPWD.Visible = False
        ' Clearing AccountID makes btUpdate_Click treat the save as an insert and makes
        ' BuildSiteList leave every site unchecked.
        AccountID = Nothing
        isActiveUser = True
        '= show section with controls
        toggleAreas(False)
        '= build list of sites with checkboxes for a new account
        BuildSiteList()
    End Sub                           'lnkNewAccount_Click

    Protected Sub rptSite_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSite.ItemDataBound
        '= performs manipulation of specific cells during data-binding
        '==== Prep
        Try
            ' Site grid rows use the same striping as the account grid.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                '= prepare a row of data
                Dim _rowview As SiteNameList = CType(e.Item.DataItem, SiteNameList)
                '= maniuplate row
                Dim _trrowitem As HtmlTableRow = CType(e.Item.FindControl("rowItem"), HtmlTableRow)
                If e.Item.ItemType = ListItemType.Item Then
                    _trrowitem.Attributes.Add("style", "background-color: #EEEEEE;")
                Else
                    _trrowitem.Attributes.Add("style", "background-color: white;")
                End If
                '= populate controls
                CType(e.Item.FindControl("site_id"), HiddenField).Value = _rowview.site_id
                CType(e.Item.FindControl("site_name"), Literal).Text = _rowview.site_name
                CType(e.Item.FindControl("isSite"), CheckBox).Checked = _rowview.isSite
                '== publisher checkboxlist
                Dim _val_int As Integer = -1
                If _rowview.isPublisher.HasValue Then
                    _val_int = IIf(_rowview.isPublisher = True, 1, 0)
                End If
                CType(e.Item.FindControl("isPublisher"), RadioButtonList).SelectedIndex = _val_int
                '== deployer checkboxlist
                _val_int = -1
                If _rowview.isDeployer.HasValue Then
                    _val_int = IIf(_rowview.isDeployer = True, 1, 0)
                End If
                CType(e.Item.FindControl("isDeployer"), RadioButtonList).SelectedIndex = _val_int
                '== site admin checkboxlist
                _val_int = -1
                If _rowview.isSiteAdmin.HasValue Then
                    _val_int = IIf(_rowview.isSiteAdmin = True, 1, 0)
                End If
                CType(e.Item.FindControl("isSiteAdmin"), RadioButtonList).SelectedIndex = _val_int
            End If

            '==== exception handling
        Catch px As Exception
            RaiseEvent LogError(px.Message & "<br />" & px.StackTrace)
        End Try
    End Sub                           'rptSite_ItemDataBound

    ''' <summary>
    ''' Returns to the account grid without reloading it; unsaved edits are discarded.
    ''' </summary>
    Protected Sub lnkCloseEdit_Click(sender As Object, e As EventArgs) Handles lnkCloseEdit.Click
        toggleAreas(True)
    End Sub                           'lnkCloseEdit_Click

    ''' <summary>
    ''' Validates the input, builds the site string, saves through UpdateAccount, then reloads the
    ''' grid. Each validation failure raises LogError and returns before anything is saved.
    ''' </summary>
    Protected Sub btUpdate_Click(sender As Object, e As EventArgs) Handles btUpdate.Click
        '= doubles as both adding and updating and involves validation of input fields
        Dim _accountid As Integer?              'account id passed to and returned from the update
        Dim _newuid As String                   'arranged new account uid
        Dim _newpwd As String                   'arranged new account password
        Dim _newpwdrepeat As String             'arranged new account repeat password
        Dim _newsitestr As String               'arranged site string
        Dim _retval As Integer?  'function return value
        '==== Prep
        Try
            _newuid = account_uid.Text.Trim
            ' The name is trimmed first, so a name of only spaces counts as empty.
            If _newuid = "" Then
                RaiseEvent LogError("Please enter user name")
                Exit Sub
            End If
            '=== this rule necessitated by many problems, which are detailed in relation to 
            'various versions of SQL Statement that were utilzed (view CH to see for more details) 
            If UtilityLibrary.CommonUtility.isAlphaNum(_newuid, Nothing) = False And
                UtilityLibrary.CommonUtility.isEmail(_newuid) = False Then
                RaiseEvent LogError("User name must be either completely alphanumeric or an email")
                Exit Sub
            End If
            _newpwd = account_pwd.Text
            _newpwdrepeat = repeat_pwd.Text
            ' Password rows are visible for a new account and after "Reset password" is clicked
            ' while editing, so both cases need a non-empty password that matches the repeat box.
            If trPWD.Visible Then '-- a.k.a. adding new record
                If _newpwd = "" Then
                    RaiseEvent LogError("Please enter password")
                    Exit Sub
                End If
                If _newpwd <> _newpwdrepeat Then
                    RaiseEvent LogError("Passwords do not match")
                    Exit Sub
                End If
            End If

            '==== logic and SP call
            '== build updated sitestring
            _newsitestr = ""
            '=== applies to both add and edit but the logic is entirely different for each
            If rptSite.Visible Then
                ' Each checked site adds one entry of the form
                ' site_id^publisher^deployer^siteadmin, with entries joined by "|". For sites 3
                ' and 7 the result looks like "3^a^b^c|7^d^e^f", where each letter is the Value of
                ' the chosen radio item. Unchecked sites are left out.
                For Each item As RepeaterItem In rptSite.Items
                    If item.ItemType = ListItemType.Item Or item.ItemType = ListItemType.AlternatingItem Then
                        '=== only interested if site is checked
                        Dim _cb As CheckBox = CType(item.FindControl("isSite"), CheckBox)
                        If _cb.Checked = True Then
                            '= site id
                            If Not _newsitestr = "" Then
                                _newsitestr = _newsitestr & "|"
                            End If
                            _newsitestr = _newsitestr & CType(item.FindControl("site_id"), HiddenField).Value
                            '= publisher yes/no
                            Dim _publisherList As RadioButtonList = CType(item.FindControl("isPublisher"), RadioButtonList)
                            ' One checked site with a missing choice cancels the whole save; the
                            ' partly built string is discarded.
                            If _publisherList.SelectedIndex < 0 Then
                                RaiseEvent LogError("Please specify publisher option for each checked site")
                                Exit Sub
                            End If
                            _newsitestr = _newsitestr & "^" & _publisherList.Items.Item(_publisherList.SelectedIndex).Value
                            '= deployer yes/no
                            Dim _deployerList As RadioButtonList = CType(item.FindControl("isDeployer"), RadioButtonList)
                            If _deployerList.SelectedIndex < 0 Then
                                RaiseEvent LogError("Please specify deployer option for each checked site")
                                Exit Sub
                            End If
                            _newsitestr = _newsitestr & "^" & _deployerList.Items.Item(_deployerList.SelectedIndex).Value
                            '= site admin yes/no
                            Dim _siteAdminList As RadioButtonList = CType(item.FindControl("isSiteAdmin"), RadioButtonList)
                            If _siteAdminList.SelectedIndex < 0 Then
                                RaiseEvent LogError("Please specify site administrator option for each checked site")
                                Exit Sub
                            End If
                            _newsitestr = _newsitestr & "^" & _siteAdminList.Items.Item(_siteAdminList.SelectedIndex).Value
                        End If
                    End If
                Next
            End If
            '= save
            Dim _account As New AccountUpdate
            _account.account_uid = _newuid
            ' When the password box is empty (an edit without a reset), no password is assigned on
            ' the update object.
            If _newpwd <> "" Then
                _account.account_pwd = _newpwd
            End If
            _account.modUser = SiteUtility.AccountName
            _account.isAdmin = False
            _account.site_str = _newsitestr
            ' Nothing here (a new account) versus an id (an existing one) is what tells
            ' UpdateAccount whether to add or update.
            _accountid = AccountID
            _retval = BXMCSDBLayer.PI.UpdateAccount(_accountid, _account, ControlError)
            ' A result with no value means the save failed, and ControlError holds the reason.
            If Not _retval.HasValue Then
                RaiseEvent LogError(ControlError)
                Exit Sub
                '=== check for duplicate uid
            ElseIf _accountid = -1 Then
                RaiseEvent LogError("User name already exists for another account")
                Exit Sub
            End If

            ' Cleared only after a successful save; the same happens after a delete but not after
            ' activate or deactivate.
            Application("WebsitesUsers") = Nothing 'reset list cache for website list for current user into cache

            ' Reloading resets AccountID and goes back to grid mode, keeping the current
            ' active-only filter.
            LoadAccounts(isShowActiveOnly.Checked)
            RaiseEvent LogSuccessReloadSites("Account has been saved.")

            '==== exception handling
        Catch px As Exception
            RaiseEvent LogError(px.Message & "<br />" & px.StackTrace)
        End Try
    End Sub                           'btUpdate_Click

    ''' <summary>
    ''' Toggles the edited account's state. The new state is the opposite of isActiveUser, and the
    ''' account list is reloaded afterwards.
    ''' </summary>
    Protected Sub btActive_Click(sender As Object, e As EventArgs) Handles btActive.Click
        '= Activates / Deactivates current account depending on current state
        Dim _msg As String                            'notification message
        Dim _newstatus As Boolean                     'new status
        Dim _retval As Integer?          'function return value
        '==== Prep
        Try
            _msg = "activated."
            _newstatus = True
            ' If isActiveUser is Nothing, the comparison is not True, so the account is activated.
            If isActiveUser = True Then
                _msg = "deactivated."
                _newstatus = False
            End If

            '==== SP call
            _retval = BXMCSDBLayer.PI.ActivateDeactivateAccount(AccountID, _newstatus, SiteUtility.AccountName, ControlError)
            If Not _retval.HasValue Then
                RaiseEvent LogError(ControlError)
                Exit Sub
            End If

            ' Reloads with the current filter, so a just-deactivated account disappears when only
            ' active accounts are shown.
            LoadAccounts(isShowActiveOnly.Checked)
            RaiseEvent LogSuccess("Account has been " & _msg)

            '==== exception handling
        Catch px As Exception
            RaiseEvent LogError(px.Message & "<br />" & px.StackTrace)
        End Try
    End Sub                           'btActive_Click

    ''' <summary>
    ''' Deletes the account in AccountID. The button is shown only for edited accounts whose action
    ''' count was "0", and client-side confirmation runs first.
    ''' </summary>
    Protected Sub btDelete_Click(sender As Object, e As EventArgs) Handles btDelete.Click
        Dim _retval As Integer?     'function return value
        '==== Prep
        Try
            '==== SP call
            _retval = BXMCSDBLayer.PI.DeleteAccount(AccountID, SiteUtility.AccountName, ControlError)
            ' On failure the edit panel stays open and ControlError is reported.
            If Not _retval.HasValue Then
                RaiseEvent LogError(ControlError)
                Exit Sub
            End If

            Application("WebsitesUsers") = Nothing 'reset list cache for website list for current user into cache

            LoadAccounts(isShowActiveOnly.Checked)
            RaiseEvent LogSuccessReloadSites("Account has been deleted.")

            '==== exception handling
        Catch px As Exception
            RaiseEvent LogError(px.Message & "<br />" & px.StackTrace)
        End Try
    End Sub                           'btDelete_Click

    '== Utilities
    Private Sub toggleAreas(ByVal b As Boolean)
        ' True shows the account grid and the new-account link and hides the edit panel; False
        ' does the reverse. The grid and the edit panel are never shown together.
        trEdit.Visible = Not (b)
        trGrid.Visible = b
        trNewAccount.Visible = b
    End Sub                                       'toggleAreas

    ''' <summary>
    ''' Toggles the password rows while editing and clears both boxes each time, so text typed
    ''' before cancelling is not sent.
    ''' </summary>
    Protected Sub lnkSetPWD_Click(sender As Object, e As EventArgs) Handles lnkSetPWD.Click
        '= flip password control from shown to hidden
        account_pwd.Text = ""
        repeat_pwd.Text = ""
        If trPWD.Visible Then
            lnkSetPWD.Text = "Reset password"
            trPWD.Visible = False
            trRepeatPWD.Visible = False
        Else
            lnkSetPWD.Text = "Cancel password reset"
            trPWD.Visible = True
            trRepeatPWD.Visible = True
        End If
    End Sub                           'lnkSetPWD_Click

    ''' <summary>
    ''' Rebuilds the site grid for the current AccountID. It must run after AccountID is set, as
    ''' both callers do.
    ''' </summary>
    Private Sub BuildSiteList()
        '= lists every site, checked with the rights of the account being edited (none for a new one)
        rptSite.Visible = False
        ltNoSiteRecords.Text = "No sites found."
        ' A failed call leaves the grid hidden with "No sites found." shown and reports
        ' ControlError.
        Dim _sites As List(Of sp_site_selectResult) = BXMCSDBLayer.PI.GetSite(Nothing, Nothing, Nothing, ControlError)
        If _sites Is Nothing Then
            RaiseEvent LogError(ControlError)
            Exit Sub
        End If
        Dim _sitelist As New List(Of SiteNameList)
        For Each _site As sp_site_selectResult In _sites
            ' Rows can repeat a site_id (each row carries an account_id), so only the first row
            ' for a site creates an entry.
            If _sitelist.Exists(Function(x) x.site_id = _site.site_id) Then Continue For
            Dim _item As New SiteNameList With {.site_id = _site.site_id, .site_name = _site.site_name}
            '= rights of the edited account on this site, if it has any
            Dim _rights As sp_site_selectResult = _sites.Find(Function(x) x.site_id = _site.site_id AndAlso AccountID.HasValue AndAlso x.account_id = AccountID)
            ' A site without a matching row keeps its default values, which show as an unchecked
            ' box.
            If _rights IsNot Nothing Then
                _item.isSite = True
                _item.isPublisher = _rights.isPublisher
                _item.isDeployer = _rights.isDeployer
                _item.isSiteAdmin = _rights.isSiteAdmin
            End If
            _sitelist.Add(_item)
        Next
        ' With no sites, the grid stays hidden and "No sites found." stays shown.
        If _sitelist.Count = 0 Then Exit Sub
        ' Sorts by the site_name property, ascending, before binding.
        _sitelist.Sort(New UtilityLibrary.GenericComparer(Of SiteNameList)("site_name", SortDirection.Ascending))
        ltNoSiteRecords.Text = ""
        rptSite.Visible = True
        rptSite.DataSource = _sitelist
        rptSite.DataBind()
    End Sub                           'BuildSiteList

    Protected Sub isShowActiveOnly_CheckedChanged(sender As Object, e As EventArgs) Handles isShowActiveOnly.CheckedChanged
        ' Reloads using the box's new state; LoadAccounts sets the box to that same value, so
        ' nothing visible changes apart from the list.
        LoadAccounts(isShowActiveOnly.Checked)
    End Sub
End Class
