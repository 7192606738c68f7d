''' <summary>
''' Static helpers that check and reshape strings, and share no state. Dates without a year get the
''' current year appended. Text is tested against ASCII letters and digits or against fixed regular
''' expressions, and non-alphanumeric characters can be swapped for a replacement string. File paths
''' are flattened into one name by turning "/", "\" and ":" into "_". Both save-name overloads and
''' GetMatchFromFullFileName flatten the path the same way, so for a given path the match string is
''' the start of every save name built from it.
''' </summary>
Public Class CommonUtility
    Public Shared Function ShortDateFixer(ByVal date_value As String) As String
        ' Input that IsDate rejects returns an empty string, not the original text.
        If IsDate(date_value) = False Then
            Return ""
        End If
        ' Fewer than three "/"-separated parts is taken to mean the year is missing, so "3/15"
        ' becomes "3/15/" plus the current year.
        If date_value.Split("/"c).Length < 3 Then
            Return date_value + "/" + Date.Now.Year.ToString
        Else
            Return date_value
        End If
    End Function
    ''' <summary>
    ''' Empty input, and Nothing (which equals "" in VB), returns False. Every character must be
    ''' ASCII 0-9 (48-57), A-Z (65-90) or a-z (97-122), or equal an entry of d. Entries longer than
    ''' one character never match. Example: "ab-1" with d = {"-"} gives True, and "ab 1" gives
    ''' False.
    ''' </summary>
    Public Shared Function isAlphaNum(ByVal s As String, Optional ByVal d() As String = Nothing) As Boolean
        If s = "" Then
            Return False
        End If
        Dim s_char() As Char = s.ToCharArray
        For i As Integer = 0 To s_char.Length - 1
            Dim isA_0_Z_N As Boolean = False
            If (Asc(s_char(i)) >= 48 And Asc(s_char(i)) <= 57) Or (Asc(s_char(i)) >= 65 And Asc(s_char(i)) <= 90) Or (Asc(s_char(i)) >= 97 And Asc(s_char(i)) <= 122) Then
                isA_0_Z_N = True
            End If
            If d Is Nothing = False Then
                For j As Integer = 0 To d.Length - 1
                    If CStr(s_char(i)) = d(j) Then
                        isA_0_Z_N = True
                    End If
                Next
            End If
            If isA_0_Z_N = False Then
                Return False
            End If
        Next
        Return True
    End Function
    Public Shared Function isEmail(ByVal s As String) As Boolean
        Dim r As New System.Text.RegularExpressions.Regex("^\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$")
        Dim m As System.Text.RegularExpressions.Match = r.Match(s)
        Return m.Success
    End Function
    Public Shared Function isFileName(ByVal s As String) As Boolean
        ' The + means an empty string fails. Only letters, digits, dot, underscore and hyphen
        ' pass, so any path separator is rejected.
        Dim r As New System.Text.RegularExpressions.Regex("^[a-zA-Z0-9\._-]+$")
        Dim m As System.Text.RegularExpressions.Match = r.Match(s)
        Return m.Success
    End Function
    ''' <summary>
    ''' Nothing is treated as empty. Each character outside the same three ASCII ranges that
    ''' isAlphaNum uses becomes replace_char, which may be any length: "a b!" with "_" gives "a_b_".
    ''' </summary>
    Public Shared Function TransformNonASCIIWithReplace(ByVal src As String, ByVal replace_char As String) As String
        Dim dst As String = ""
        Dim ch As String = ""
        If src Is Nothing = True Then
            src = ""
        End If
        For i As Integer = 1 To src.Length
            ch = Mid(src, i, 1)
            If Asc(ch) <= 57 And Asc(ch) >= 48 Or Asc(ch) <= 90 And Asc(ch) >= 65 Or Asc(ch) <= 122 And Asc(ch) >= 97 Then
                dst = dst + ch
            Else
                dst = dst + replace_char
            End If
        Next
        Return dst
    End Function
    Public Shared Function GetEvneriaFileNameForSave(ByVal file_full_name As String, ByVal width As Integer, ByVal height As Integer, ByVal padX As Boolean, ByVal padY As Boolean, ByVal isLocal As Boolean, ByVal isCrop As Boolean, ByVal web_color As String, ByVal ext As String) As String
        Dim save_path As String = ""
        ' Every option is written into the name, so different sizes or flags give distinct names.
        ' web_color adds a segment only when it is non-empty. Example: "C:\img\a.jpg", 100, 50,
        ' False, True, True, False, "", ".png" gives
        ' "C__img_a.jpg_100_50_False_True_True_False.png".
        save_path = file_full_name.Replace("/", "_").Replace("\", "_").Replace(":", "_") + "_" + width.ToString + "_" + height.ToString + "_" + padX.ToString + "_" + padY.ToString + "_" + isLocal.ToString + "_" + isCrop.ToString + IIf(web_color = "", "", "_" & web_color)
        ' ext is appended as given, so it must carry its own dot.
        save_path = save_path & ext
        Return save_path
    End Function
    Public Shared Function GetEvneriaFileNameForSave(ByVal file_full_name As String, ByVal isLocal As Boolean, ByVal ext As String) As String
        Dim save_path As String = ""
        ' The shorter form keeps only the flattened path and the isLocal flag, for example
        ' "C__a.jpg_True" plus ext.
        save_path = file_full_name.Replace("/", "_").Replace("\", "_").Replace(":", "_") + "_" + isLocal.ToString()
        save_path = save_path & ext
        Return save_path
    End Function
    Public Shared Function GetMatchFromFullFileName(ByVal file_full_name As String) As String
        Return file_full_name.Replace("/", "_").Replace("\", "_").Replace(":", "_")
    End Function
End Class
