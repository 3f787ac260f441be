Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Turns a text into the machine serial used by the licence checks. The same text and key always
''' give the same Base64 string, and another key gives another string.
''' </summary>
Public Class Crypto

    Public Shared Function Encrypt(ByVal text As String, ByVal key As String) As String
        Using md5 As New MD5CryptoServiceProvider(), des As New TripleDESCryptoServiceProvider()
            des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes(key))
            des.Mode = CipherMode.ECB
            des.Padding = PaddingMode.PKCS7
            Dim data As Byte() = Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function
End Class
