Imports System.Configuration

Namespace BXValidator
    Public Class Validator
        ''' <summary>
        ''' False, with message naming what is missing, when the configuration lacks the BXCMS
        ''' connection string.
        ''' </summary>
        Public Shared Function ValidateInstallation(ByRef message As String) As Boolean
            If ConfigurationManager.ConnectionStrings("BXCMS") Is Nothing OrElse ConfigurationManager.ConnectionStrings("BXCMS").ConnectionString = "" Then
                message = "The BXCMS connection string is missing in web.config"
                Return False
            End If
            Return True
        End Function
    End Class
End Namespace
