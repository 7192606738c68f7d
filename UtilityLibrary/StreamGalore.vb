' Static helpers for file system work, whole-file byte transfer, image resizing and re-encoding,
' MIME lookup and image signature checks. Most public methods catch any exception, put a message
' in the ByRef err_msg and return False or Nothing, so callers must check the return value before
' reading err_msg. Byte transfers share one pattern: a buffer sized to the whole stream, filled
' with a single Read or Write call up to 65536 bytes and one byte per call above that. The image
' validator relies on the private hex formatter to compare leading bytes against fixed signature
' strings.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web
Imports System.Data

Public Class StreamGalore

    ''' <summary>
    ''' DirectoryInfo.Create also creates any missing parent folders, and a folder that already
    ''' exists counts as success.
    ''' </summary>
    Public Shared Function CreateDirecotry(ByVal directory_name As String, ByRef err_msg As String) As Boolean
        Try

            Dim folder As New DirectoryInfo(directory_name)
            If Not folder.Exists Then folder.Create()

            Return True
        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies fl to file_name through a buffer the size of the whole source. When the source does
    ''' not exist, nothing is written and True is still returned.
    ''' </summary>
    Public Shared Function CopyLargeFile(ByVal fl As IO.FileInfo, ByVal file_name As String, ByRef err_msg As String) As Boolean
        Try

            Dim ByteArr() As Byte


            If fl.Exists Then
                Using FileStream As System.IO.FileStream = fl.OpenRead, NewFileStream As New System.IO.FileStream(file_name, System.IO.FileMode.Create)
                    ' For an empty file Length - 1 is -1, which gives a zero-length array, so both
                    ' reads and writes move nothing.
                    ReDim ByteArr(FileStream.Length - 1)

                    ' Above 65536 bytes each byte goes through its own Read and Write pair at the
                    ' same index, so source and target advance in lockstep.
                    If FileStream.Length > 65536 Then
                        Dim i As Integer
                        For i = 0 To ByteArr.Length - 1
                            FileStream.Read(ByteArr, i, 1)
                            NewFileStream.Write(ByteArr, i, 1)
                        Next
                    Else
                        FileStream.Read(ByteArr, 0, FileStream.Length)
                        NewFileStream.Write(ByteArr, 0, ByteArr.Length)
                    End If

                End Using
                Return True
            End If

            Return True
        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the whole file as one array, or Nothing with err_msg set when opening or reading
    ''' throws.
    ''' </summary>
    Public Shared Function GetByteArray(ByVal file_path As String, ByRef err_msg As String) As Byte()
        Try
            Dim fl As New FileInfo(file_path)
            Using strm As Stream = fl.OpenRead
                Dim buffer(strm.Length - 1) As Byte

                If buffer.Length > 65536 Then
                    Dim i As Integer
                    For i = 0 To buffer.Length - 1
                        strm.Read(buffer, i, 1)
                    Next
                Else
                    strm.Read(buffer, 0, strm.Length)
                End If

                Return buffer
            End Using
        Catch ex As Exception
            err_msg = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' FileMode.Create overwrites an existing file, so the result always holds exactly the bytes of
    ''' buffer. A Nothing buffer throws on Length and is reported as False.
    ''' </summary>
    Public Shared Function SaveFileFromByteArray(ByVal file_path As String, ByVal buffer() As Byte, ByRef err_msg As String) As Boolean
        Try
            Using strm As New FileStream(file_path, FileMode.Create)
                If buffer.Length > 65536 Then
                    Dim i As Integer
                    For i = 0 To buffer.Length - 1
                        strm.Write(buffer, i, 1)
                    Next
                Else
                    strm.Write(buffer, 0, buffer.Length)
                End If
            End Using
            Return True

        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The folder is created first, but file_path is used as given and is not joined to
    ''' file_folder.
    ''' </summary>
    Public Shared Function SaveFileFromByteArray(ByVal file_path As String, ByVal buffer() As Byte, ByVal file_folder As String, ByRef err_msg As String) As Boolean
        Try
            Dim finfo As New DirectoryInfo(file_folder)
            If Not finfo.Exists Then finfo.Create()

            Using strm As New FileStream(file_path, FileMode.Create)
                If buffer.Length > 65536 Then
                    Dim i As Integer
                    For i = 0 To buffer.Length - 1
                        strm.Write(buffer, i, 1)
                    Next
                Else
                    strm.Write(buffer, 0, buffer.Length)
                End If
            End Using
            Return True

        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Like CopyLargeFile, but it creates folder before opening dest, and a missing src throws from
    ''' OpenRead and returns False instead of True.
    ''' </summary>
    Public Shared Function CopyFileWithFolder(ByVal src As String, ByVal dest As String, ByVal folder As String, ByRef err_msg As String) As Boolean
        Try
            Dim finfo As New DirectoryInfo(folder)
            If Not finfo.Exists Then finfo.Create()

            Dim fileinfo As New FileInfo(src)
            Using strm As Stream = fileinfo.OpenRead, new_strm As New FileStream(dest, FileMode.Create)
                Dim buffer(strm.Length - 1) As Byte

                If strm.Length > 65536 Then
                    Dim i As Integer
                    For i = 0 To buffer.Length - 1
                        strm.Read(buffer, i, 1)
                        new_strm.Write(buffer, i, 1)
                    Next
                Else
                    strm.Read(buffer, 0, strm.Length)
                    new_strm.Write(buffer, 0, buffer.Length)
                End If
            End Using
            Return True
        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A path with no file still counts as success, so repeated calls are harmless.
    ''' </summary>
    Public Shared Function DeleteFile(ByVal file_path As String, ByRef err_msg As String) As Boolean
        Try
            Dim fileinfo As New FileInfo(file_path)
            If fileinfo.Exists Then fileinfo.Delete()
            Return True
        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only files directly inside the folder are removed; subfolders and their contents stay. If
    ''' one delete throws, the loop stops, files already deleted stay gone, and False is returned.
    ''' </summary>
    Public Shared Function DeleteAllFilesFromFolder(ByVal folder_path As String, ByRef err_msg As String) As Boolean
        Try
            Dim folder As New DirectoryInfo(folder_path)
            If folder.Exists Then
                Dim finfos() As FileInfo = folder.GetFiles()
                Dim finfo As FileInfo
                For Each finfo In finfos
                    finfo.Delete()
                Next
            End If
            Return True
        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' There is no Try here, so an exception from the FileInfo constructor, such as for a Nothing
    ''' path, reaches the caller.
    ''' </summary>
    Public Shared Function isFileExists(ByVal file_path As String) As Boolean
        Dim fileinfo As New FileInfo(file_path)
        Return fileinfo.Exists

    End Function
    ''' <summary>
    ''' Scales an image from file_path or strm to fit width_max by height_max without ever enlarging
    ''' it, optionally cropping or centring it on a padded canvas, and returns the encoded bytes.
    ''' The final drawn size comes back through img_width and img_height.
    ''' </summary>
    Public Shared Function GetImageByteArrayWithResize(ByVal file_path As String, _
                                         ByVal width_max As Integer, _
                                         ByVal height_max As Integer, _
                                         ByVal isPadX As Boolean, _
                                         ByVal isPadY As Boolean, _
                                         ByVal img_ext As String, _
                                         ByRef img_width As Integer, _
                                         ByRef img_height As Integer, _
                                         ByRef err_msg As String, _
                                         Optional ByVal web_color As String = Nothing, _
                                         Optional ByVal isCrop As Boolean = False, _
                                         Optional ByRef strm As System.IO.Stream = Nothing) As Byte()
        Try

            Dim img As System.Drawing.Image = Nothing
            ' A supplied stream takes priority over file_path; it is closed and the caller's
            ' variable set to Nothing because it is passed ByRef.
            If strm Is Nothing Then
                img = Image.FromFile(file_path)
            Else
                img = Image.FromStream(strm)
                strm.Close()
                strm = Nothing
            End If

            Dim img_w As Integer = img.Width
            Dim img_h As Integer = img.Height

            ' A limit of 0 means keep that side at its original size.
            If width_max = 0 Then width_max = img_w
            If height_max = 0 Then height_max = img_h

            ' Clamping both limits to the source size prevents upscaling, so the first branch
            ' below runs only when each limit equals the source side.
            If width_max > img_w Then width_max = img_w
            If height_max > img_h Then height_max = img_h

            Dim x_offset As Integer = 0
            Dim y_offset As Integer = 0
            Dim y_dim As Integer = 0
            Dim x_dim As Integer = 0
            Dim ratio As Double = 0

            ' In this branch x_dim always equals width_max, so the isPadY test never sets an
            ' offset and the image is drawn unscaled at the origin.
            If img_h <= height_max And img_w <= width_max Then
                y_dim = img_h
                x_dim = img_w

                If isPadY Then
                    If x_dim <> width_max Then
                        y_offset = (height_max - y_dim) / 2
                    End If
                End If

                If isPadX Then
                    If y_dim <> height_max Then
                        x_offset = (width_max - x_dim) / 2
                    End If
                End If

            ElseIf img_w > img_h Then
                ' Landscape case: width is fixed first and height follows the aspect ratio. For
                ' 800x600 into 400x400, ratio is 1.333 and y_dim = 400 / 1.333 = 300.
                x_dim = width_max
                If width_max >= img_w Then x_dim = img_w

                ratio = img_w / img_h
                y_dim = x_dim / ratio

                ' Cropping grows the height to fill height_max and lets the width overflow. For
                ' the 800x600 example, y_dim climbs to 400 and x_dim becomes 533, which the canvas
                ' later clips.
                If isCrop Then
                    If y_dim < height_max Then
                        Do While y_dim < height_max
                            y_dim = y_dim + 1
                            x_dim = y_dim * ratio
                        Loop
                    End If
                End If

                ' Steps the width down one pixel at a time until the height fits, keeping the
                ' ratio; assigning a Double to an Integer rounds each result.
                If y_dim > height_max Then
                    Do While y_dim > height_max
                        x_dim = x_dim - 1
                        y_dim = x_dim / ratio
                    Loop
                End If

                ' Offsets centre the drawn image on the padded canvas. In the crop example, isPadX
                ' gives x_offset = (400 - 533) / 2, about -66, so the overflow is trimmed evenly
                ' from both sides.
                If isPadY Then
                    If x_dim <> img_w Then
                        y_offset = (height_max - y_dim) / 2
                    End If
                End If

                If isPadX Then
                    If y_dim <> img_h Then
                        x_offset = (width_max - x_dim) / 2
                    End If
                End If

            Else
                ' Portrait and square images land here, mirroring the landscape branch with height
                ' fixed first and ratio = height / width.
                y_dim = height_max
                If height_max >= img_h Then y_dim = img_h
                ratio = img_h / img_w
                x_dim = y_dim / ratio

                ' Mirror of the landscape crop: width grows to fill width_max and height
                ' overflows.
                If isCrop Then
                    If x_dim < width_max Then
                        Do While x_dim < width_max
                            x_dim = x_dim + 1
                            y_dim = x_dim * ratio
                        Loop
                    End If
                End If

                ' Steps the height down until the width fits.
                If x_dim > width_max Then
                    Do While x_dim > width_max
                        y_dim = y_dim - 1
                        x_dim = y_dim / ratio
                    Loop
                End If

                If isPadX Then
                    If y_dim <> img_h Then
                        x_offset = (width_max - x_dim) / 2
                    End If
                End If

                If isPadY Then
                    If x_dim <> img_w Then
                        y_offset = (height_max - y_dim) / 2
                    End If
                End If

            End If

            ' w and h are the canvas size. Padding or cropping forces the full limit, so for
            ' 800x600 into 400x400 plain gives 400x300 and isPadY gives 400x400 with y_offset 50.
            Dim w, h As Integer
            w = x_dim
            h = y_dim

            If isPadX Or isCrop Then w = width_max
            If isPadY Or isCrop Then h = height_max

            Dim b As New System.Drawing.Bitmap(w, h)
            Dim g As Graphics = Graphics.FromImage(b)

            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

            Dim br As Brush
            Dim back_color As Color
            ' A Nothing web_color also equals "" in VB comparison, giving a nearly transparent
            ' white background.
            If web_color = "" Then
                back_color = Color.FromArgb(10, Color.White)
            Else
                ' The colour is read as a hex ARGB integer with alpha fixed at 0x7F, so "#FF0000"
                ' becomes "&H7FFF0000", a half-transparent red. Names that are not hex digits make
                ' CInt throw.
                web_color = "&H7F" & web_color.Replace("#", "")
                back_color = Color.FromArgb(CInt(web_color))
            End If
            br = New SolidBrush(back_color)

            g.FillRectangle(br, New Rectangle(0, 0, w, h))
            ' The background fill must come first so it shows through the padding and any
            ' transparent source pixels.
            g.DrawImage(img, x_offset, y_offset, x_dim, y_dim)

            img_ext = LCase(img_ext)
            ' The extension is normalised to lower case with a leading dot, so "PNG" and ".png"
            ' pick the same encoder.
            If Not InStr(img_ext, ".") = 1 Then img_ext = "." & img_ext

            Dim img_formatter As System.Drawing.Imaging.ImageFormat
            Select Case LCase(img_ext)
                Case ".gif"
                    img_formatter = System.Drawing.Imaging.ImageFormat.Gif
                Case ".jpeg", ".jpg", ".jpe"
                    img_formatter = System.Drawing.Imaging.ImageFormat.Jpeg
                Case ".png"
                    img_formatter = System.Drawing.Imaging.ImageFormat.Png
                Case ".tiff", ".tif"
                    img_formatter = System.Drawing.Imaging.ImageFormat.Tiff
                Case ".bmp"
                    img_formatter = System.Drawing.Imaging.ImageFormat.Bmp
                ' Unrecognised extensions are encoded as JPEG.
                Case Else
                    img_formatter = System.Drawing.Imaging.ImageFormat.Jpeg
            End Select


            Dim memstream As New IO.MemoryStream
            b.Save(memstream, img_formatter)

            ' Save leaves the position at the end, so it must be rewound before the bytes are
            ' copied out.
            memstream.Position = 0

            Dim merge_buffer(memstream.Length - 1) As Byte
            memstream.Read(merge_buffer, 0, memstream.Length)
            memstream.Close()

            br.Dispose()
            g.Dispose()
            b.Dispose()
            img.Dispose()
            Return merge_buffer

        Catch ex As Exception
            ' On failure err_msg receives the exception's stack trace.
            err_msg = ex.StackTrace
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' FileInfo.Extension includes the dot, matching the lookup below, and a name without an
    ''' extension passes an empty string.
    ''' </summary>
    Public Shared Function GetMIMEType(ByVal filepath As String) As String
        Try
            Dim fi As New System.IO.FileInfo(filepath)
            Dim extension As String = LCase(fi.Extension)
            Return GetMIMETypeFromExtension(extension)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Parses the mime resource into a DataSet on every call and scans the first table's rows for a
    ''' matching Extension column. A miss gives application/octet-stream; a parse or column error
    ''' gives Nothing.
    ''' </summary>
    Public Shared Function GetMIMETypeFromExtension(ByVal dotExt As String) As String
        Try
            Dim xml As String = My.Resources.mime
            Dim mimeTypes As New DataSet
            Dim reader As New IO.StringReader(xml)
            mimeTypes.ReadXml(reader)
            ' Lowercasing means entries are matched case-insensitively only if the resource stores
            ' them in lower case.
            dotExt = dotExt.ToLower
            Dim dr As DataRow
            For Each dr In mimeTypes.Tables(0).Rows
                If dr("Extension") = dotExt Then
                    Return dr("ContentType")
                End If
            Next
            Return "application/octet-stream"
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This matches a listed extension at the end of the name, so "a.jpg.txt" returns False.
    ''' </summary>
    Public Shared Function isValidImageExtension(ByVal file_name As String) As Boolean
        ' Every suffix tested below contains a dot, so this check only returns early for dotless
        ' names.
        If Not file_name.Contains(".") Then Return False

        If file_name.ToLower.EndsWith(".gif") Or _
            file_name.ToLower.EndsWith(".tif") Or _
            file_name.ToLower.EndsWith(".tiff") Or _
            file_name.ToLower.EndsWith(".jpg") Or _
            file_name.ToLower.EndsWith(".jpeg") Or _
            file_name.ToLower.EndsWith(".jpe") Or _
            file_name.ToLower.EndsWith(".png") Or _
            file_name.ToLower.EndsWith(".bmp") Then

            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Checks that buffer begins with the signature expected for file_name's extension. s returns
    ''' the hex text of the bytes last inspected. A signature mismatch or unknown extension returns
    ''' False without touching err_msg.
    ''' </summary>
    Public Shared Function isValidImage(ByVal file_name As String, ByVal buffer() As Byte, ByRef err_msg As String, ByRef s As String) As Boolean
        Try


            Dim ext As String
            If Not file_name.Contains(".") Then
                err_msg = "no file extension"
                Return False
            End If

            ' Only the text after the last dot counts, so "a.png.gif" is treated as a GIF.
            ext = file_name.Substring(file_name.LastIndexOf(".") + 1).ToLower

            Select Case ext
                Case "gif"
                    ' Each length guard runs before BuildHexString so it never reads past the end
                    ' of a short buffer.
                    If buffer.Length < 6 Then Return False
                    s = BuildHexString(buffer, 6, err_msg)
                    If s Is Nothing Then Return False
                    If Not s = "47 49 46 38 37 61" And Not s = "47 49 46 38 39 61" Then Return False
                Case "tif", "tiff"
                    If buffer.Length < 4 Then Return False
                    s = BuildHexString(buffer, 4, err_msg)
                    If s Is Nothing Then Return False
                    If Not s = "49 49 2A 00" And Not s = "4D 4D 00 2A" Then Return False
                Case "jpg", "jpeg", "jpe"
                    If buffer.Length < 4 Then Return False
                    s = BuildHexString(buffer, 4, err_msg)
                    If s Is Nothing Then Return False
                    ' When the four-byte form does not match, the first 12 bytes are rechecked for
                    ' either of two marker pairs. Contains finds each marker anywhere within those
                    ' bytes, not only at fixed offsets.
                    If Not s = "FF D8 FF DB" Then

                        If buffer.Length < 12 Then Return False
                        s = BuildHexString(buffer, 12, err_msg)
                        If s Is Nothing Then Return False
                        Dim bl As Boolean = False
                        If s.Contains("FF D8 FF E0") And s.Contains("4A 46 49 46 00 01") Then bl = True
                        If s.Contains("FF D8 FF E1") And s.Contains("45 78 69 66 00 00") Then bl = True
                        If Not bl Then Return False

                    End If
                Case "png"
                    If buffer.Length < 4 Then Return False
                    s = BuildHexString(buffer, 4, err_msg)
                    If s Is Nothing Then Return False
                    If Not s = "89 50 4E 47" Then Return False
                Case "bmp"
                    If buffer.Length < 2 Then Return False
                    s = BuildHexString(buffer, 2, err_msg)
                    If s Is Nothing Then Return False
                    If Not s = "42 4D" Then Return False
                ' Extensions outside this list are never valid, whatever the bytes are.
                Case Else
                    Return False
            End Select

            Return True
        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Formats the first n bytes as upper-case two-digit hex pairs separated by single spaces, for
    ''' example 10 and 255 give "0A FF". An n larger than the buffer throws inside the loop and
    ''' returns Nothing with err_msg set.
    ''' </summary>
    Private Shared Function BuildHexString(ByVal buffer() As Byte, ByVal n As Integer, ByRef err_msg As String) As String
        Try
            Dim s As String = ""
            Dim j As Integer
            For j = 0 To n - 1
                If Not s = "" Then s = s & " "
                ' ToString("X") drops leading zeros, so one-digit values are padded to keep each
                ' pair two characters wide for the exact string comparisons.
                Dim h As String = buffer(j).ToString("X")
                If h.Length = 1 Then h = "0" & h
                s = s & h
            Next
            Return s
        Catch ex As Exception
            err_msg = ex.Message
            Return Nothing
        End Try
    End Function
End Class
