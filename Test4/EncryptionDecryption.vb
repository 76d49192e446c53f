''' <summary>
''' Encrypts text sent to clients: AES-256 in CBC mode with PKCS7 padding, the key being the SHA-256
''' of the EncryptionKey appSetting; the answer is Base64 of the random 16-byte IV followed by the
''' cipher text.
''' </summary>
Public Class EncryptionDecryption
    Public Shared Function encrypt(ByVal text As String) As String
        Dim secret = System.Configuration.ConfigurationManager.AppSettings("EncryptionKey")
        Using aes = System.Security.Cryptography.Aes.Create(), sha = System.Security.Cryptography.SHA256.Create()
            aes.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(secret))
            aes.GenerateIV()
            Dim data = System.Text.Encoding.UTF8.GetBytes(text)
            Dim cipher = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
            Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
        End Using
    End Function
End Class
