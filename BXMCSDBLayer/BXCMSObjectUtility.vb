''' <summary>
''' Argument bundles that the screens fill and PI passes on to the update procedures. A member left
''' Nothing reaches its procedure as NULL.
''' </summary>
Namespace Global.BXCMSObjectUtility

    Public Class ContentUpdate
        Public Property box_id As Integer?
        Public Property content_desc As String
        Public Property content_text As String
        Public Property expire_dt As Date?
        Public Property modUser As String
    End Class

    Public Class ContentBoxUpdate
        Public Property site_id As Integer?
        Public Property box_name As String
        Public Property box_desc As String
        Public Property box_relative_url As String
        Public Property modUser As String
    End Class

    Public Class SiteUpdate
        Public Property site_name As String
        Public Property site_url_prev As String
        Public Property site_url_prod As String
        Public Property site_svc_prev As String
        Public Property site_svc_prod As String
        Public Property site_max_file_size As Long?
        Public Property modUser As String
    End Class

    Public Class AccountUpdate
        Public Property account_uid As String
        Public Property account_pwd As String
        Public Property isAdmin As Boolean?
        Public Property site_str As String
        Public Property modUser As String
    End Class

    ''' <summary>
    ''' A site as the site lists show it, with the rights of one account on it; properties, so that
    ''' GenericComparer can sort by them.
    ''' </summary>
    Public Class SiteNameList
        Public Property site_id As Integer
        Public Property site_name As String
        Public Property isSite As Boolean
        Public Property isPublisher As Boolean?
        Public Property isDeployer As Boolean?
        Public Property isSiteAdmin As Boolean?
    End Class

End Namespace
