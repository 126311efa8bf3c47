' Returns the public part of a certificate file as Base64 DER text. Failures come back as message
' text in the same return value, so callers must tell results from errors by their content.
Imports System.Security.Cryptography.X509Certificates
Imports System.IO

Namespace Utilities
    Public Class ACT3Base64

        Public Shared Function GetEncodedValue(ByVal certpath As String) As String

            If File.Exists(certpath) Then
                Try
                    Dim cert = New X509Certificate2(certpath)
                    Return Convert.ToBase64String(cert.Export(X509ContentType.Cert))
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If

            Return "The certificate file doesn't exist"

        End Function

    End Class
End Namespace
