' Stand-in for Chilkat's Crypt2 (the Chilkat library is not served here): only the members that
' ACT3ChilkatEncryption calls, doing AES with System.Security.Cryptography. UnlockComponent is
' Chilkat's licence check and stays in force: it refuses every code, so nothing is encrypted or
' decrypted until a test opens the stand-in through OpenedByTest.

Namespace Chilkat
    Public Class Crypt2

        ''' <summary>
        ''' Set by tests only: no product code, start or setting sets it.
        ''' </summary>
        Public Shared Property OpenedByTest As Boolean

        Public Property CryptAlgorithm As String
        Public Property CipherMode As String
        Public Property KeyLength As Integer
        Public Property EncodingMode As String
        Private Key As Byte()

        Public Function UnlockComponent(unlockCode As String) As Boolean
            Return OpenedByTest
        End Function

        ''' <summary>
        ''' The key is the text's bytes in the given charset, padded with zeros or cut to KeyLength bits.
        ''' </summary>
        Public Sub SetEncodedKey(keyText As String, charset As String)
            Key = New Byte(KeyLength \ 8 - 1) {}
            Dim bytes = Encoding.GetEncoding(charset).GetBytes(If(keyText, ""))
            Array.Copy(bytes, Key, Math.Min(bytes.Length, Key.Length))
        End Sub

        Public Function EncryptStringENC(text As String) As String
            Using aes = CreateAes(), encryptor = aes.CreateEncryptor()
                Dim plain = Encoding.UTF8.GetBytes(text)
                Return Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length))
            End Using
        End Function

        ''' <summary>
        ''' As Chilkat does, a failure (no text, text that is not Base64, a wrong key) gives Nothing
        ''' rather than an exception.
        ''' </summary>
        Public Function DecryptStringENC(encoded As String) As String
            Try
                Using aes = CreateAes(), decryptor = aes.CreateDecryptor()
                    Dim cipher = Convert.FromBase64String(encoded)
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipher, 0, cipher.Length))
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Function CreateAes() As Aes
            Dim aes = System.Security.Cryptography.Aes.Create()
            aes.Mode = If(String.Equals(CipherMode, "ecb", StringComparison.OrdinalIgnoreCase), System.Security.Cryptography.CipherMode.ECB, System.Security.Cryptography.CipherMode.CBC)
            aes.Padding = PaddingMode.PKCS7
            aes.Key = Key
            aes.IV = New Byte(15) {}
            Return aes
        End Function

    End Class
End Namespace
