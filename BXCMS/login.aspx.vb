' Handles sign-in by passing the trimmed username and the raw password to PI.LoginAccount, storing
' the first returned account's id, name and admin flag in SiteUtility, then redirecting to the
' application root.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BXMCSDBLayer

Partial Public Class Login
    Inherits System.Web.UI.Page

    Private Const _err_msg As String = "Error: Invalid Credentials"

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If Not (IsPostBack) Then
            ' Added only on first load; the script empties the password box each time it gets
            ' focus.
            account_pwd.Attributes.Add("onfocus", "this.value='';")
        End If

    End Sub

    Protected Sub btLogin_Click(sender As Object, e As EventArgs) Handles btLogin.Click
        ltError.Text = ""
        Dim strErrMsg As String = ""
        Dim uname As String = account_username.Text.Trim()
        Dim pwd As String = account_pwd.Text
        Dim accounts As List(Of sp_useraccount_selectResult) = PI.LoginAccount(uname, pwd, strErrMsg)

        ' Nothing means the lookup failed and strErrMsg holds the reason, while an empty list
        ' means no match and gets the generic message.
        If accounts Is Nothing Then
            ltError.Text = strErrMsg
            Exit Sub
        End If

        If accounts.Count = 0 Then
            ltError.Text = _err_msg
            Exit Sub
        End If

        ' Only the first row is used when several accounts come back.
        With accounts(0)
            SiteUtility.AccountID = .account_id
            SiteUtility.AccountName = .account_uid
            SiteUtility.isAccountAdmin = .isAdmin

        End With
        Response.Redirect(Request.ApplicationPath)
    End Sub
End Class
