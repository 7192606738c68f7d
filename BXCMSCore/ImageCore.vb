Imports Microsoft.VisualBasic
Imports UtilityLibrary
Imports System.Web
Imports System.Configuration
Imports System.Web.UI
Imports System.IO

Public Class ImageCore
    ''' <summary>
    ''' Returns False for paths that look like system locations, have no extension, or end in a
    ''' blocked extension, then may check the request referrer. It returns True otherwise.
    ''' </summary>
    Public Shared Function GetSecurityClearance(ByVal path As String) As Boolean
        Dim extensions_list As String() = {".bat", ".bin", ".cmd", ".cmd", ".cpl", ".exe", ".gadget", ".inf", ".ins", ".inx", ".isu", ".job", ".jse", ".lnk", ".msc", ".msi", ".msp", ".mst", ".paf", ".pif", ".ps1", ".reg", ".rgs", ".sct", ".shb", ".shs", ".u3p", ".vb", ".vbe", ".vbs", ".vbscript", ".ws", ".wsf", ".wsh", ".ini", ".config", ".log", ".reg", ".scf", ".devicemetadata-ms", ".resourceconfig", ".sys"}

        Dim extension As String
        Dim path_parts As String()
        Dim file_part As String
        Dim referrer As String
        Dim name_parts As String()
        ' Normalising slashes and case lets one set of lowercase substring checks cover both
        ' URL-style and Windows paths. For example, "Img/Logo.PNG" becomes "img\logo.png".
        path = path.Replace("/", "\").ToLower()
        ' These are substring matches, so any path containing "system" anywhere, such as
        ' "mysystemfiles\a.png", is refused.
        If path.Contains(".\") Or path.Contains("syswow64") Or path.Contains("windows") Or path.Contains("system") Then Return False
        path_parts = path.Split("\")
        file_part = path_parts(path_parts.Length - 1)
        If Not file_part.Contains(".") Then Return False
        name_parts = file_part.Split(".")
        ' Only the text after the last dot counts. "photo.exe.png" yields ".png" and passes, while
        ' "archive.tar.vbs" yields ".vbs" and is blocked.
        extension = "." + name_parts(name_parts.Length - 1)
        For index = 0 To extensions_list.Length - 1
            If extension = extensions_list(index) Then
                Return False
            End If
        Next
        ' The referrer check runs only when isRequestValidator is exactly "1". In that mode a
        ' request with no referrer fails clearance.
        If ConfigurationManager.AppSettings("isRequestValidator") IsNot Nothing Then
            If ConfigurationManager.AppSettings("isRequestValidator") = "1" Then
                referrer = ""
                If HttpContext.Current.Request.UrlReferrer Is Nothing Then
                    Return False
                End If
                referrer = HttpContext.Current.Request.UrlReferrer.ToString.ToLower
                ' If ACCEPTED_URLS is absent or empty, any referrer passes. Otherwise the
                ' lowercased referrer must contain at least one of the pipe-separated entries.
                If ConfigurationManager.AppSettings("ACCEPTED_URLS") IsNot Nothing And ConfigurationManager.AppSettings("ACCEPTED_URLS") <> "" Then
                    Dim is_valid As Boolean = False
                    Dim Accepted_URLS As String()
                    Accepted_URLS = ConfigurationManager.AppSettings("ACCEPTED_URLS").Split("|")
                    For Index = 0 To Accepted_URLS.Length - 1
                        If referrer.Contains(Accepted_URLS(Index).ToLower()) Then
                            is_valid = True
                        End If
                    Next

                    Return is_valid
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Deletes files in the application's IMAGESTORE folder whose names contain clean_match,
    ''' ignoring case. A null or empty match deletes every file there, and a failure on one file is
    ''' swallowed so the loop continues.
    ''' </summary>
    Public Shared Sub CleanFilesByMatch(ByVal clean_match As String)

        Try
            Dim imageStorePath As String = HttpContext.Current.Request.PhysicalApplicationPath & "\IMAGESTORE"
            Dim imageStoreinfo As IO.DirectoryInfo = New IO.DirectoryInfo(imageStorePath)
            For Each fileInfo As IO.FileInfo In imageStoreinfo.GetFiles()
                If clean_match IsNot Nothing And clean_match <> "" Then
                    If InStr(fileInfo.Name.ToLower(), clean_match.ToLower()) > 0 Then
                        Try
                            fileInfo.Delete()
                        Catch ex As Exception

                        End Try
                    End If
                Else
                    Try
                        fileInfo.Delete()
                    Catch ex As Exception

                    End Try
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Deletes only files whose names contain both substrings. Both arguments are lowercased, so a
    ''' Nothing argument throws, and the outer Catch silently ends the whole pass.
    ''' </summary>
    Public Shared Sub CleanFilesByMatch(ByVal clean_match As String, ByVal clean_match2 As String)

        Try
            Dim imageStorePath As String = HttpContext.Current.Request.PhysicalApplicationPath & "\IMAGESTORE"
            Dim imageStoreinfo As IO.DirectoryInfo = New IO.DirectoryInfo(imageStorePath)
            For Each fileInfo As IO.FileInfo In imageStoreinfo.GetFiles()
                If InStr(fileInfo.Name.ToLower(), clean_match.ToLower()) > 0 And InStr(fileInfo.Name.ToLower(), clean_match2.ToLower()) > 0 Then
                    Try
                        fileInfo.Delete()
                    Catch ex As Exception

                    End Try

                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Fills buffer with the file's bytes and returns the MIME type for its extension. The
    ''' IMAGESTORE copy is used when it exists and isOverwrite is False. Otherwise the bytes come
    ''' from the CMS service (remote) or StreamGalore (local) and are saved to IMAGESTORE.
    ''' </summary>
    Public Shared Function LoadFile(ByVal file_full_name As String, ByVal isLocal As Boolean, ByRef buffer As Byte(), ByRef err_msg As String, Optional ByVal isOverwrite As Boolean = False) As String
        Try
            Dim file_name As String = ""
            Dim extension As String = ""

            Dim imageStorePath As String = HttpContext.Current.Request.PhysicalApplicationPath
            Dim save_file As Boolean = True
            ' The extension runs from the last dot and includes the dot, so "a/b.photo.jpg" gives
            ' ".jpg". With no dot it stays empty.
            If InStr(file_full_name, ".") > 0 Then extension = Mid(file_full_name, InStrRev(file_full_name, "."))

            file_name = CommonUtility.GetEvneriaFileNameForSave(file_full_name, isLocal, extension)


            Dim file_info As New IO.FileInfo(imageStorePath + "\IMAGESTORE\" + file_name)
            If (file_info.Exists And isOverwrite = False) Then
                Dim fileStream As New FileStream(file_info.FullName, FileMode.Open, FileAccess.Read)
                ' An upper bound of Length - 1 gives an array of exactly Length bytes, matching
                ' the single Read below.
                Dim streamByte(fileStream.Length - 1) As Byte
                fileStream.Read(streamByte, 0, fileStream.Length)
                buffer = streamByte
                fileStream.Close()
            Else
                If Not isLocal Then

                    ' ConnectServiceCMS keeps the client per thread, so the CloseService call in
                    ' the Finally closes this same client even when GetByteArray throws.
                    Dim service As sv_cms.IcmsClient = ServiceConnector.ConnectServiceCMS()
                    If service Is Nothing Then
                        err_msg = ServiceConnector.ConnectionError
                        Return Nothing
                    End If
                    Try
                        buffer = service.GetByteArray(file_full_name, err_msg)
                    Finally
                        ServiceConnector.CloseService()
                    End Try
                Else

                    buffer = StreamGalore.GetByteArray(file_full_name, err_msg)
                    ' A failed local read turns off the save. A null remote buffer is handled by
                    ' the check below.
                    If buffer Is Nothing Then save_file = False
                End If

            End If

            ' When no bytes were obtained, the result is Nothing and err_msg keeps whatever the
            ' loader set.
            If buffer Is Nothing Then Return Nothing
            If save_file Then
                IO.File.WriteAllBytes(imageStorePath + "IMAGESTORE\" + file_name, buffer)

            End If

            ' The MIME type comes only from the extension, not from the file contents.
            Return StreamGalore.GetMIMETypeFromExtension(extension)
        Catch ex As Exception
            ' Exceptions are written to the log and reported through err_msg, and the result is
            ' Nothing.
            err_msg = ex.Message
            Logger.LogEntry(err_msg)
            Return Nothing
        End Try
    End Function

End Class
