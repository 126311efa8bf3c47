Imports System.Xml
Imports System.Security.Cryptography

Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Security.Encryption

Namespace Utilities
    Public Class ACT3NodeHelper


        ''' <summary>
        ''' Encrypts the node's current value, writes the ciphertext back into the file, and returns
        ''' it, or "" when the file has no such node. Calling this twice encrypts the ciphertext
        ''' again, and a single DecryptNode then yields only the first ciphertext.
        ''' </summary>
        Public Function EncryptNode(ByVal xmlPath As String, xmlNode As String, MasterKey As String) As String

            Dim outPut As String = String.Empty

            Try

                Dim nodeValue As String
                Dim encryptedValue As String

                nodeValue = ACT3XMLManager.GetElementValue(xmlPath, xmlNode)
                encryptedValue = ACT3ChilkatEncryption.Encrypt(nodeValue, MasterKey)

                outPut = encryptedValue

                If ACT3XMLManager.UpdateNodeValue(xmlPath, xmlNode, encryptedValue) Is Nothing Then outPut = String.Empty

            Catch ex As Exception
                Throw ex
            End Try


            Return outPut

        End Function


        ''' <summary>
        ''' Returns the decrypted value and leaves the file unchanged.
        ''' </summary>
        Public Function DecryptNode(ByVal xmlPath As String, xmlNode As String, MasterKey As String) As String

            Dim outPut As String = String.Empty

            Try

                Dim nodeValue As String
                Dim decryptedValue As String

                nodeValue = ACT3XMLManager.GetElementValue(xmlPath, xmlNode)
                decryptedValue = ACT3ChilkatEncryption.Decrypt(nodeValue, MasterKey)

                outPut = decryptedValue

            Catch ex As Exception
                Throw ex
            End Try


            Return outPut

        End Function

    End Class
End Namespace
