Namespace Encrpytion
    ' Decrypts the Base64 texts that CS_FTP holds: Rijndael (AES) in CBC mode with PKCS7 padding, the key
    ' bytes being the SHA-256 of the key text and the IV bytes the MD5 of the IV text.
    Public Class RijndaelEnhanced
        Private ReadOnly keyBytes, ivBytes As Byte()

        Public Sub New(ByVal key As String, ByVal iv As String)
            keyBytes = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key))
            ivBytes = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(iv))
        End Sub

        Public Function Decrypt(ByVal cipherText As String) As String
            Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
            Using aes As New RijndaelManaged
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                Using decryptor As ICryptoTransform = aes.CreateDecryptor(keyBytes, ivBytes)
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
                End Using
            End Using
        End Function
    End Class
End Namespace
