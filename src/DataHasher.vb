' Computes MD5 digests of strings as uppercase hexadecimal text and checks strings against them.
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Public Class DataHasher
#Region "MD5"
    Public Shared Function GetMD5Hash(ByVal inputstring As String) As String
        Dim hasString As String = String.Empty
        Try
            'Using - pour encapsuler l'appel et disposer automatiquement l'objet , si implémente IDisposable.
            Using md5 As New MD5CryptoServiceProvider
                ' Encoding.Default follows the system's default encoding, so non-ASCII input can
                ' hash differently across machines. BitConverter yields pairs like 9E-10, and the
                ' dashes are stripped to leave 32 hex characters.
                hasString = BitConverter.ToString(md5.ComputeHash(Encoding.Default.GetBytes(inputstring)))
            End Using
        Catch ex As Exception
            ' Any failure is replaced by a new exception whose message is the input string itself.
            Throw New Exception(inputstring)
        End Try
        Return hasString.Replace("-", String.Empty)
    End Function

    Public Shared Function VerifyMD5Hashed(ByVal inputstring As String, ByVal hashedstring As String) As Boolean

        Dim isValid As Boolean = False
        Try
            ' The comparison uses =, so under the default binary comparison a lowercase hash does
            ' not match.
            If GetMD5Hash(inputstring) = hashedstring Then
                isValid = True
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return isValid
    End Function

#End Region
End Class
