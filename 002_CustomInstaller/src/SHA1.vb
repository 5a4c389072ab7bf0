Imports System.Security.Cryptography
Imports System.Text
Class SHA1
    Public Sub New()
    End Sub

    Friend Function Encryp(ByVal plainText As String) As String
        Dim sha1num As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
        ' The text's UTF-16 bytes are hashed, and the 20-byte digest is read back as UTF-16,
        ' giving a 10-character string.
        Encryp = System.Text.Encoding.Unicode.GetString(sha1num.ComputeHash(System.Text.Encoding.Unicode.GetBytes(plainText)))
    End Function

End Class
