Imports System.Security.Cryptography
Imports System.Text

Public Class clsOther
    ''' <summary>
    ''' Decrypts what MariaDB's TO_BASE64(AES_ENCRYPT(text, key)) wrote: AES-128-ECB with PKCS7
    ''' padding, the key's UTF-8 bytes folded into 16 bytes by XOR as MariaDB folds them. Text that
    ''' is not Base64, or a wrong key that breaks the padding, throws.
    ''' </summary>
    Public Function AES_Decrypt(ByVal sCipher As String, ByVal sKey As String) As String
        Dim bKey(15) As Byte
        Dim bKeyText() As Byte = Encoding.UTF8.GetBytes(sKey)
        For i = 0 To bKeyText.Length - 1
            bKey(i Mod 16) = bKey(i Mod 16) Xor bKeyText(i)
        Next
        Dim bCipher() As Byte = Convert.FromBase64String(sCipher)
        Using aes As New AesManaged With {.Mode = CipherMode.ECB, .Padding = PaddingMode.PKCS7, .Key = bKey}
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(bCipher, 0, bCipher.Length))
        End Using
    End Function
End Class
