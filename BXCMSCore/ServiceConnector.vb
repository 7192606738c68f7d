Imports Microsoft.VisualBasic

Public Class ServiceConnector
    ''' <summary>
    ''' ThreadStatic gives each thread its own client, so concurrent requests that open and close
    ''' connections work on separate clients.
    ''' </summary>
    <ThreadStatic> Private Shared _client As sv_cms.IcmsClient = Nothing
    ''' <summary>
    ''' Holds the message from the last failed open or close, and is read through ConnectionError.
    ''' </summary>
    Private Shared _connection_error As String = Nothing
    ''' <summary>
    ''' Each call creates and opens a new client, replacing this thread's previous one. On failure
    ''' it records the message and returns Nothing.
    ''' </summary>
    Public Shared Function ConnectServiceCMS() As sv_cms.IcmsClient
        Try
            _client = New sv_cms.IcmsClient()
            _client.Open()
            Return _client
        Catch ex As Exception
            _connection_error = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Closes the client from this thread's latest ConnectServiceCMS call. If closing throws, the
    ''' message is stored and the result is False.
    ''' </summary>
    Public Shared Function CloseService() As Boolean
        Try
            _client.Close()
            Return True
        Catch ex As Exception
            _connection_error = ex.Message
            Return False
        End Try
    End Function
    Public Shared ReadOnly Property ConnectionError() As String
        Get
            Return _connection_error
        End Get
    End Property
End Class
