Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO


Public Class CryptoCore
    Private Shared _key16 As String = "PLACEHOLDER_KEY_REPLACE_ME"

    ''' <summary>
    ''' The plaintext is encoded as UTF-16, encrypted with TripleDES and returned as Base64. Any
    ''' exception sets err_msg and returns Nothing. On success err_msg is left untouched.
    ''' </summary>
    Public Shared Function Encrypt(ByVal strPlainText As String, ByRef err_msg As String, Optional ByVal key16 As String = Nothing) As String
        Try
            ' A missing key falls back to the shared default, so callers that omit it must decrypt
            ' without one too.
            If key16 Is Nothing Then
                key16 = _key16
            End If
            Dim des As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
            Dim s_unicode As UnicodeEncoding = New UnicodeEncoding()
            Dim s_ASCII As ASCIIEncoding = New ASCIIEncoding()
            Dim byt_Value As Byte() = s_unicode.GetBytes(strPlainText)
            ' Write the encrypted value to the stream.
            Dim m_stream_encrypted_value As MemoryStream = New MemoryStream()
            ' Set the private key and the vector.
            des.Key = s_ASCII.GetBytes(Left(key16, 16))
            ' Key and IV both come from the one string: its first 16 ASCII characters form the
            ' key, and its last 8 form the IV. A key16 shorter than 16 characters gives an invalid
            ' key length, which throws and is caught.
            des.IV = s_ASCII.GetBytes(Right(key16, 8))
            Dim encStream As CryptoStream = New CryptoStream(m_stream_encrypted_value, des.CreateEncryptor(),
                                                             CryptoStreamMode.Write)
            encStream.Write(byt_Value, 0, byt_Value.Length)
            ' This writes the final padded block. Without it the last block would be missing from
            ' the stream and the Base64 result would be truncated.
            encStream.FlushFinalBlock()
            Return Convert.ToBase64String(m_stream_encrypted_value.ToArray())
        Catch ex As Exception
            err_msg = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reverses Encrypt: Base64-decode, TripleDES-decrypt with the same key and IV derivation, then
    ''' read the result as UTF-16. Malformed Base64 or a padding error throws and returns Nothing
    ''' with err_msg set.
    ''' </summary>
    Public Shared Function Decrypt(ByVal strCipherText As String, ByRef err_msg As String, Optional ByVal key16 As String = Nothing) As String
        Try
            If key16 Is Nothing Then
                key16 = _key16
            End If
            Dim des As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
            Dim s_unicode As UnicodeEncoding = New UnicodeEncoding()
            Dim s_ASCII As ASCIIEncoding = New ASCIIEncoding()
            ' Retrieve the original value.
            Dim byt_Decrypted_Value As Byte() = Convert.FromBase64String(strCipherText)
            ' Write the decrypted value in the stream.
            Dim m_stream_decrypted_value As MemoryStream = New MemoryStream()
            ' Read the value from the stream.
            Dim m_stream_original_value As MemoryStream = New MemoryStream(byt_Decrypted_Value)
            des.Key = s_ASCII.GetBytes(Left(key16, 16))
            des.IV = s_ASCII.GetBytes(Right(key16, 8))
            Dim encStream As CryptoStream = New CryptoStream(m_stream_original_value, des.CreateDecryptor(),
                                                             CryptoStreamMode.Read)
            ' The writer uses UTF-16 with no byte-order mark, so the bytes turned back into a
            ' string below hold only the decrypted text.
            Dim decWriter As StreamWriter = New StreamWriter(m_stream_decrypted_value, New UnicodeEncoding(False, False))
            Dim decReader As StreamReader = New StreamReader(encStream, s_unicode)
            decWriter.Write(decReader.ReadToEnd())
            decWriter.Flush()
            ' Clear releases the stream and wipes the algorithm's key material.
            encStream.Clear()
            des.Clear()
            Return s_unicode.GetString(m_stream_decrypted_value.ToArray())
        Catch ex As Exception
            err_msg = ex.Message
            Return Nothing
        End Try
    End Function

End Class
