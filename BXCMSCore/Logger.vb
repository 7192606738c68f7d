Imports Microsoft.VisualBasic
Imports System.Web
Imports System.IO

Public Class Logger
    ''' <summary>
    ''' Appends a timestamped line to bin\errorlog.log under the application root. Any failure,
    ''' including having no current HTTP context, is silently ignored, so logging never throws to
    ''' the caller.
    ''' </summary>
    Public Shared Sub LogEntry(ByVal log_msg As String)
        Try
            Dim log_source As String = HttpContext.Current.Request.PhysicalApplicationPath() + "\bin\errorlog.log"
            Dim file_info As New FileInfo(log_source)
            Dim writer As StreamWriter = file_info.AppendText
            writer.WriteLine(DateTime.Now.ToString() + ": " + log_msg)
            writer.Close()
        Catch ex As Exception

        End Try
    End Sub
End Class
