Imports System.Security.Cryptography
Imports System.Text

Namespace Libreria_32

    ''' <summary>
    ''' AES-CBC with PKCS7 padding over UTF-8 text, as Base64. Key and IV are the AesKey and AesIV
    ''' settings (Base64), shared with the program that fills reportsData.
    ''' </summary>
    Public Module AesEncryption

        Private Function NewAes() As Aes
            Dim a As Aes = Aes.Create()
            a.Mode = CipherMode.CBC
            a.Padding = PaddingMode.PKCS7
            a.Key = Convert.FromBase64String(mStrAesKey)
            a.IV = Convert.FromBase64String(mStrAesIV)
            Return a
        End Function

        Public Function Encrypt_CBC(ByVal str As String) As String
            Using a As Aes = NewAes()
                Dim b As Byte() = Encoding.UTF8.GetBytes(str)
                Return Convert.ToBase64String(a.CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
            End Using
        End Function

        Public Function Decrypt_CBC(ByVal str As String) As String
            Using a As Aes = NewAes()
                Dim b As Byte() = Convert.FromBase64String(str)
                Return Encoding.UTF8.GetString(a.CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
            End Using
        End Function

    End Module

End Namespace
