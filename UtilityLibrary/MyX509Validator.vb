Imports System.IdentityModel.Selectors
Imports System.Security.Cryptography.X509Certificates

Public Class MyX509Validator
    Inherits X509CertificateValidator

    Public Overrides Sub Validate(ByVal certificate As X509Certificate2)
        ' Defers fully to the built-in chain-trust check, which throws if the certificate's chain
        ' does not validate.
        X509CertificateValidator.ChainTrust.Validate(certificate)
    End Sub
End Class
