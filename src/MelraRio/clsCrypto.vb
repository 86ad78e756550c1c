''' <summary>
''' AES_Encrypt gives the same Base64 text for the same input and pass: the installer's password
''' check compares it with the value FnCompile stored.
''' </summary>
Public Class clsCrypto
    Public Class AES
        ''' <summary>
        ''' The key is the SHA-256 of pass and the IV the MD5 of pass, both over its UTF-8 bytes.
        ''' </summary>
        Public Shared Function AES_Encrypt(input As String, pass As String) As String
            Dim aPass As Byte() = Text.Encoding.UTF8.GetBytes(pass)
            Dim aInput As Byte() = Text.Encoding.UTF8.GetBytes(input)
            Using oAes = Security.Cryptography.Aes.Create(), oSha = Security.Cryptography.SHA256.Create(), oMd5 = Security.Cryptography.MD5.Create()
                Using oEncryptor = oAes.CreateEncryptor(oSha.ComputeHash(aPass), oMd5.ComputeHash(aPass))
                    Return Convert.ToBase64String(oEncryptor.TransformFinalBlock(aInput, 0, aInput.Length))
                End Using
            End Using
        End Function
    End Class
End Class
