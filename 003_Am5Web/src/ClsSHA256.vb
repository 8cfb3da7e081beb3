''' <summary>
''' Password hashing: the SHA-256 of the password's UTF-8 bytes as upper-case hexadecimal text, the form
''' the user table stores in PwdHash.
''' </summary>
Public Class ClsSHA256
    Public Function SHA256(ByVal text As String) As String
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim hash() As Byte = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))
            Return BitConverter.ToString(hash).Replace("-", "")
        End Using
    End Function
End Class
