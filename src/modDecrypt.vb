Imports System.Security.Cryptography
Imports System.Text

Module modDecrypt
    ''' <summary>
    ''' Decrypts a value that the POS product stores encrypted: Base64 text of AES-128 in ECB mode
    ''' with PKCS7 padding, keyed by the MD5 digest of the key text's UTF-8 bytes.
    ''' </summary>
    Public Function fndecript(ByVal strValue As String, ByVal strKey As String) As String
        Using objAes = Aes.Create()
            objAes.Key = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(strKey))
            objAes.Mode = CipherMode.ECB
            objAes.Padding = PaddingMode.PKCS7
            Dim bytes() As Byte = Convert.FromBase64String(strValue)
            Return Encoding.UTF8.GetString(objAes.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length))
        End Using
    End Function
End Module
