' Lets the signed-in account change its password. The button handler checks the entered fields,
' then confirms the old password by looking up the account with it, then writes the new password
' along with the modifying account name. The control shows no messages itself: every outcome is
' raised as LogError or LogSuccess for the hosting page to display, and the close link raises
' CloseMyself. Database calls get ControlError as an argument, and when a call returns Nothing,
' its value is what gets raised.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Public Class Controls_ChangePWD
    Inherits System.Web.UI.UserControl

    Protected WithEvents lnkClose As Global.System.Web.UI.WebControls.LinkButton

    Protected WithEvents old_pwd As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents account_pwd As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents repeat_pwd As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents btChangePWD As Global.System.Web.UI.WebControls.Button

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' Runs only on the first load, and covers the new and repeat boxes but not the old
            ' password box.
            UtilityLibrary.WebHelper.DisablePressEvent(New TextBox() {account_pwd, repeat_pwd})

        End If
    End Sub

    ''' <summary>
    ''' Kept in ViewState, so the value survives postbacks.
    ''' </summary>
    Public Property ControlError() As String
        Get
            Return CStr(ViewState("ControlError"))
        End Get
        Set(ByVal value As String)
            ViewState("ControlError") = value
        End Set
    End Property

    Public Event LogSuccess As LogSuccessEventHandler
    Public Delegate Sub LogSuccessEventHandler(ByVal msg As String)

    Public Event LogError As LogErrorEventHandler
    Public Delegate Sub LogErrorEventHandler(ByVal msg As String)

    Public Event CloseMyself As CloseMyselfEventHandler
    Public Delegate Sub CloseMyselfEventHandler()

    Protected Sub btChangePWD_Click(sender As Object, e As System.EventArgs) Handles btChangePWD.Click
        Dim pwd As String = account_pwd.Text
        Dim repeat As String = repeat_pwd.Text
        Dim old As String = old_pwd.Text

        ' Checks stop at the first failure, so each click raises at most one error. For example,
        ' "abc12" entered in both boxes fails the length check (5 < 6) before the match check is
        ' reached.
        If old = "" Then
            RaiseEvent LogError("Please enter old password")
            Return
        End If
        If pwd = "" Then
            RaiseEvent LogError("Please enter password")
            Return
        End If

        If pwd.Length < 6 Then
            RaiseEvent LogError("Password must be at least 6 character long")
            Return
        End If

        If pwd <> repeat Then
            RaiseEvent LogError("Passwords do not match")
            Return

        End If

        Dim retval As Integer? = Nothing
        ' Nothing means the lookup itself failed. An empty list means no account matched the
        ' current ID, name and old password, which is reported as a wrong old password.
        Dim ds As List(Of BXMCSDBLayer.sp_useraccount_selectResult) = BXMCSDBLayer.PI.GetUserAccount(SiteUtility.AccountID, SiteUtility.AccountName, old, True, Nothing, ControlError)
        If ds Is Nothing Then
            RaiseEvent LogError(ControlError)
            Return
        ElseIf ds.Count = 0 Then
            RaiseEvent LogError("Old password is incorrect")
            Return

        End If

        Dim pwdUpdate As New BXCMSObjectUtility.AccountUpdate
        pwdUpdate.account_pwd = pwd
        pwdUpdate.modUser = SiteUtility.AccountName

        ' Only a Nothing result is treated as failure; any returned value counts as success.
        retval = BXMCSDBLayer.PI.UpdateAccount(SiteUtility.AccountID, pwdUpdate, ControlError)
        If retval Is Nothing Then
            RaiseEvent LogError(ControlError)
            Return
        End If

        RaiseEvent LogSuccess("Password has been changed")

    End Sub

    Protected Sub lnkClose_Click(sender As Object, e As System.EventArgs) Handles lnkClose.Click
        RaiseEvent CloseMyself()
    End Sub
End Class
