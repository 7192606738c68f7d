Imports System.Data.SqlClient
Imports BXCMSObjectUtility
''' <summary>
''' Wraps a CMS database's stored procedures as shared functions with no instance state, grouped
''' into content, content box, site, user account, action history and scheduled expiry operations.
''' Each function creates its own BXCMSDataContext, passes its arguments unchanged to one
''' stored-procedure call, and returns that call's result as an Integer? or a materialised list.
''' Failures are not rethrown. The exception message goes into the ByRef err_msg, prefixed with
''' "SQL: " and the procedure name, and Nothing is returned. LoginAccount is the only function that
''' calls another member here instead of the context directly.
''' </summary>
Public Class PI

#Region "Content Mapping"
    ''' <summary>
    ''' err_msg is written only in the Catch, so on success it keeps whatever the caller put there.
    ''' To tell success from failure, test the return value for Nothing rather than err_msg. Every
    ''' function that calls the context follows this pattern.
    ''' </summary>
    Public Shared Function DeleteContent(ByVal content_id As Integer?, ByVal modUser As String, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_content_delete(content_id, modUser)
        Catch ex As Exception
            err_msg = "SQL: sp_content_delete: " & ex.Message
            Return Nothing
        End Try
    End Function

    Public Shared Function DeliverContent(ByVal box_id As Integer?, ByVal isDeploy As Integer?, ByRef err_msg As String) As List(Of sp_content_deliveryResult)
        Dim db As New BXCMSDataContext
        Try
            ' ToList copies the rows into a List inside the Try, so an exception raised while they
            ' are read is also caught and reported here. An empty list means the call ran and
            ' returned no rows, and Nothing means it failed.
            Return db.sp_content_delivery(box_id, isDeploy).ToList
        Catch ex As Exception
            err_msg = "SQL: sp_content_delivery: " & ex.Message
            Return Nothing
        End Try
    End Function

    Public Shared Function GetContent(ByVal content_id As Integer?, ByVal box_id As Integer?, ByRef err_msg As String) As List(Of sp_content_selectResult)
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_content_select(content_id, box_id).ToList
        Catch ex As Exception
            err_msg = "SQL: sp_content_select: " & ex.Message
            Return Nothing
        End Try
    End Function

    Public Shared Function ChangeContentStatus(ByVal content_id As Integer?, ByVal action_id As Integer?, ByVal modUser As String, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_content_status_change(content_id, action_id, modUser)
        Catch ex As Exception
            err_msg = "SQL: sp_content_status_change: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' content_id is ByRef and handed on to sp_content_update. A value that call assigns reaches
    ''' the caller's variable only if that call's parameter is ByRef too. The same holds for box_id,
    ''' site_id and account_id in the other Update functions.
    ''' </summary>
    Public Shared Function UpdateContent(ByRef content_id As Integer?, ByVal cu As ContentUpdate, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            With cu
                ' The Return inside With still sits within the Try. If cu is Nothing, reading
                ' .box_id throws a NullReferenceException, which the Catch reports as "SQL:
                ' sp_content_update: " plus its message, even though no SQL ran.
                Return db.sp_content_update(content_id, .box_id, .content_desc, .content_text, .expire_dt, .modUser)
            End With
        Catch ex As Exception
            err_msg = "SQL: sp_content_update: " & ex.Message
            Return Nothing
        End Try
    End Function

#End Region
#Region "Content Box Mapping"
    ''' <summary>
    ''' isActive is a nullable Boolean, so Nothing can be passed through as well as True or False.
    ''' What each value does is decided by the procedure, not here.
    ''' </summary>
    Public Shared Function ActivateDeactivateContentBox(ByVal box_id As Integer?, ByVal isActive As Nullable(Of Boolean), ByVal modUser As String, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_contentbox_activatiton(box_id, isActive, modUser)
        Catch ex As Exception
            err_msg = "SQL: sp_contentbox_activatiton: " & ex.Message
            Return Nothing
        End Try
    End Function
    Public Shared Function DeleteContentBox(ByVal box_id As Integer?, ByVal modUser As String, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_contentbox_delete(box_id, modUser)
        Catch ex As Exception
            err_msg = "SQL: sp_contentbox_delete: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' All three filters are nullable and forwarded as given. This function adds no filtering,
    ''' defaulting or validation of its own.
    ''' </summary>
    Public Shared Function GetContentBox(ByVal box_id As Integer?, ByVal isActive As Nullable(Of Boolean), ByVal site_id As Integer?, ByRef err_msg As String) As List(Of sp_contentbox_selectResult)
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_contentbox_select(box_id, isActive, site_id).ToList
        Catch ex As Exception
            err_msg = "SQL: sp_contentbox_select: " & ex.Message
            Return Nothing
        End Try
    End Function

    Public Shared Function UpdateContentBox(ByRef box_id As Integer?, ByVal cbu As ContentBoxUpdate, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            With cbu
                ' Arguments are positional, so box_id and the five cbu fields must stay in the
                ' order sp_contentbox_update declares them.
                Return db.sp_contentbox_update(box_id, .site_id, .box_name, .box_desc, _
                                                .box_relative_url, .modUser)
            End With
        Catch ex As Exception
            err_msg = "SQL: sp_contentbox_update: " & ex.Message
            Return Nothing
        End Try
    End Function

#End Region
#Region "Site Mapping"

    Public Shared Function ActivateDeactivateSite(ByVal site_id As Integer?, ByVal isActive As Nullable(Of Boolean), ByVal modUser As String, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_site_activation(site_id, isActive, modUser)
        Catch ex As Exception
            err_msg = "SQL: sp_site_activation: " & ex.Message
            Return Nothing
        End Try
    End Function

    Public Shared Function DeleteSite(ByVal site_id As Integer?, ByVal modUser As String, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_site_delete(site_id, modUser)
        Catch ex As Exception
            err_msg = "SQL: sp_site_delete: " & ex.Message
            Return Nothing
        End Try
    End Function

    Public Shared Function GetSite(ByVal site_id As Integer?, ByVal isActive As Nullable(Of Boolean), ByVal account_id As Integer?, ByRef err_msg As String) As List(Of sp_site_selectResult)
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_site_select(site_id, isActive, account_id).ToList
        Catch ex As Exception
            err_msg = "SQL: sp_site_select: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' site_id and seven fields of su make eight positional arguments. Reordering su's members here
    ''' silently swaps values if their types match, such as the two URL pairs.
    ''' </summary>
    Public Shared Function UpdateSite(ByRef site_id As Integer?, ByVal su As SiteUpdate, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            With su
                Return db.sp_site_update(site_id, .site_name, .site_url_prev, .site_url_prod, _
                                            .site_svc_prev, .site_svc_prod, .site_max_file_size, _
                                          .modUser)
            End With
        Catch ex As Exception
            err_msg = "SQL: sp_site_update: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' These parameters have no ByVal keyword, which in VB still means ByVal. Unlike the other
    ''' update functions, this one takes no modUser.
    ''' </summary>
    Public Shared Function UpdateSiteSettings(applicationPath As String, physicalApplicationPath As String, ByRef err_msg As String) As Integer?

        Dim db As New BXCMSDataContext
        Try
            Return db.sp_sitesettings_update(applicationPath, physicalApplicationPath)
        Catch ex As Exception
            err_msg = "SQL: sp_sitesettings_update: " & ex.Message
            Return Nothing
        End Try
    End Function

#End Region

#Region "Account Mapping"
    Public Shared Function ActivateDeactivateAccount(ByVal account_id As Integer?, ByVal isActive As Nullable(Of Boolean), ByVal modUser As String, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_useraccount_activation(account_id, isActive, modUser)
        Catch ex As Exception
            err_msg = "SQL: sp_useraccount_activation: " & ex.Message
            Return Nothing
        End Try
    End Function
    Public Shared Function DeleteAccount(ByVal account_id As Integer?, ByVal modUser As String, ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_useraccount_delete(account_id, modUser)
        Catch ex As Exception
            err_msg = "SQL: sp_useraccount_delete: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' account_pwd is forwarded exactly as received. Any comparison with stored values takes place
    ''' inside sp_useraccount_select.
    ''' </summary>
    Public Shared Function GetUserAccount(ByVal account_id As Integer?, ByVal account_uid As String, ByVal account_pwd As String, ByVal isActive As Nullable(Of Boolean), _
                         ByVal isAdmin As Nullable(Of Boolean), ByRef err_msg As String) As List(Of sp_useraccount_selectResult)
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_useraccount_select(account_id, account_uid, account_pwd, isActive, isAdmin).ToList
        Catch ex As Exception
            err_msg = "SQL: sp_useraccount_select: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Login is a GetUserAccount call with isActive fixed to True and account_id and isAdmin left
    ''' Nothing. A failure therefore reports "SQL: sp_useraccount_select: ..." in err_msg. An empty
    ''' list, unlike Nothing, means the query ran and returned no rows.
    ''' </summary>
    Public Shared Function LoginAccount(ByVal account_uid As String, ByVal account_pwd As String, _
                         ByRef err_msg As String) As List(Of sp_useraccount_selectResult)

        Dim account_id As Integer? = Nothing
        Dim isAdmin As Nullable(Of Boolean) = Nothing

        ' err_msg is passed ByRef through GetUserAccount, so its failure message reaches this
        ' function's caller unchanged.
        Return GetUserAccount(account_id, account_uid, account_pwd, True, isAdmin, err_msg)
    End Function

    Public Shared Function UpdateAccount(ByRef account_id As Integer?, ByVal au As AccountUpdate, _
                         ByRef err_msg As String) As Integer?
        Dim db As New BXCMSDataContext
        Try
            With au
                ' site_str is passed as one string. This function does not split or check it.
                Return db.sp_useraccount_update(account_id, .account_uid, .account_pwd, .isAdmin, _
                                                  .site_str, .modUser)
            End With
        Catch ex As Exception
            err_msg = "SQL: sp_useraccount_update: " & ex.Message
            Return Nothing
        End Try
    End Function

#End Region
#Region "History Log Mapping"

    ''' <summary>
    ''' Both filters go to sp_actionhistory_select unchanged. Its result type differs from
    ''' GetUserActionHistory's, so the two lists cannot be merged without converting one.
    ''' </summary>
    Public Shared Function GetActionHistory(ByVal item_id As Integer?, ByVal object_name As String, ByRef err_msg As String) As List(Of sp_actionhistory_selectResult)
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_actionhistory_select(item_id, object_name).ToList
        Catch ex As Exception
            err_msg = "SQL: sp_actionhistory_select: " & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only the user name is taken here. Passing Nothing forwards a null filter, and what it
    ''' matches is decided by the procedure.
    ''' </summary>
    Public Shared Function GetUserActionHistory(ByVal modUser As String, ByRef err_msg As String) As List(Of sp_actionhistory_user_selectResult)
        Dim db As New BXCMSDataContext
        Try
            Return db.sp_actionhistory_user_select(modUser).ToList
        Catch ex As Exception
            err_msg = "SQL: sp_actionhistory_user_select: " & ex.Message
            Return Nothing
        End Try
    End Function

#End Region

#Region "Scheduler Task Mapping"
    ''' <summary>
    ''' This function takes no inputs and returns whatever rows sp_content_expire yields. Any change
    ''' to content happens inside that procedure, so a scheduled caller that gets Nothing should
    ''' read err_msg, because the list cannot tell it whether any work was done.
    ''' </summary>
    Public Shared Function ContentExpired(ByRef err_msg As String) As List(Of sp_content_expireResult)
        Dim db As New BXCMSDataContext
        Try
            ' The empty parentheses call the context method with no arguments. ToList runs inside
            ' the Try, so a failure while reading the rows is also reported through err_msg.
            Return db.sp_content_expire().ToList
        Catch ex As Exception
            err_msg = "SQL: sp_content_expire: " & ex.Message
            Return Nothing
        End Try
    End Function
#End Region

End Class
