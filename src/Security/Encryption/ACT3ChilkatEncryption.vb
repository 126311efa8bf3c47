Namespace Security.Encryption
''' <summary>
''' AES with a 256-bit key in ECB mode, with base64 text output, through Chilkat Crypt2. Encrypt and
''' Decrypt set the same options, so text from one goes back through the other under the same master
''' key.
''' </summary>
Public Class ACT3ChilkatEncryption

    Public Shared Function Encrypt(ByVal _stringToEncrypt As String,
                                   ByVal _masterkey As String) As String

        Dim crypt As New Chilkat.Crypt2
        Dim encryptedResult As String = String.Empty

        Dim success As Boolean

        ' If unlocking fails, nothing is encrypted and String.Empty is returned instead of an
        ' error.
        success = crypt.UnlockComponent("<CHILKAT_UNLOCK_CODE>")

        If (success) Then
            crypt.CryptAlgorithm = "aes"
            crypt.CipherMode = "ecb"
            crypt.KeyLength = 256
            ' The key bytes come from the master key read as ASCII text.
            crypt.SetEncodedKey(_masterkey, "ascii")
            crypt.EncodingMode = "base64"

            encryptedResult = crypt.EncryptStringENC(_stringToEncrypt)
        End If

        Return encryptedResult

    End Function

    Public Shared Function Decrypt(ByVal _encryptedString As String,
                                   ByVal _masterkey As String) As String

        Dim crypt As New Chilkat.Crypt2
        Dim decryptedResult As String = String.Empty

        Dim success As Boolean

        ' As in Encrypt, a failed unlock returns String.Empty.
        success = crypt.UnlockComponent("<CHILKAT_UNLOCK_CODE>")

        If (success) Then
            crypt.CryptAlgorithm = "aes"
            crypt.CipherMode = "ecb"
            crypt.KeyLength = 256
            crypt.SetEncodedKey(_masterkey, "ascii")
            crypt.EncodingMode = "base64"

            decryptedResult = crypt.DecryptStringENC(_encryptedString)
        End If

        Return decryptedResult

    End Function

End Class
End Namespace
