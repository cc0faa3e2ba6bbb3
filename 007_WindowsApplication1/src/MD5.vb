''' <summary>
''' The MD5 helper the alert client calls (identity digest, SAM sign-in password): the hex MD5
''' digest of a string, lower case, over its UTF-8 bytes.
''' </summary>
Public Class MD5
    Public Function DigestStrToHexStr(ByVal s As String) As String
        Using h = System.Security.Cryptography.MD5.Create()
            Dim sb As New System.Text.StringBuilder
            For Each b As Byte In h.ComputeHash(System.Text.Encoding.UTF8.GetBytes(s & ""))
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function
End Class
