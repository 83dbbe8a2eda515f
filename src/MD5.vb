Imports System.Text

Public Class MD5
    ''' <summary>
    ''' The MD5 digest of the text's UTF-8 bytes as lower-case hex.
    ''' </summary>
    Public Function DigestStrToHexStr(ByVal strText As String) As String
        Dim sb As New StringBuilder
        Using objMD5 = System.Security.Cryptography.MD5.Create()
            For Each b As Byte In objMD5.ComputeHash(Encoding.UTF8.GetBytes(strText))
                sb.Append(b.ToString("x2"))
            Next
        End Using
        Return sb.ToString
    End Function
End Class
