' Encrypts and decrypts text with the framework's TripleDES; the encrypted text is kept as Base64.
Public Class cTripleDES
    Private ReadOnly des As New System.Security.Cryptography.TripleDESCryptoServiceProvider

    ''' <summary>
    ''' The provider validates sizes when Key and IV are set, so a wrong-sized key or IV throws
    ''' here, at construction, rather than on the first Encrypt or Decrypt.
    ''' </summary>
    Public Sub New(ByVal key As Byte(), ByVal iv As Byte())
        des.Key = key
        des.IV = iv
    End Sub

    Public Function Encrypt(ByVal plainText As String) As String
        Dim input As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
        ' Each call makes a fresh encryptor, so no chaining state carries between calls and equal
        ' text with the same key and IV gives equal output.
        Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(input, 0, input.Length))
    End Function

    Public Function Decrypt(ByVal encryptedText As String) As String
        ' Input that is not valid Base64 throws a FormatException here, before any decryption.
        Dim input As Byte() = Convert.FromBase64String(encryptedText)
        Return System.Text.Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(input, 0, input.Length))
    End Function
End Class
