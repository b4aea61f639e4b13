''' <summary>
''' TripleDES with its key and IV derived from a passphrase. The encrypted text is Base64.
''' </summary>
Public NotInheritable Class Simple3Des
    Private ReadOnly Des As TripleDES = TripleDES.Create()

    Public Sub New(ByVal key As String)
        Dim hash As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key))
        Des.Key = hash.Take(24).ToArray()
        Des.IV = hash.Skip(24).ToArray()
    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String
        Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(plaintext)
        Return Convert.ToBase64String(Des.CreateEncryptor().TransformFinalBlock(plainBytes, 0, plainBytes.Length))
    End Function

    ''' <summary>
    ''' Text that was not encrypted with this passphrase throws a CryptographicException.
    ''' </summary>
    Public Function DecryptData(ByVal encryptedtext As String) As String
        Try
            Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedtext)
            Return Encoding.UTF8.GetString(Des.CreateDecryptor().TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length))
        Catch ex As Exception When Not TypeOf ex Is CryptographicException
            ' Text that is not Base64, or not whole blocks, was not encrypted here either.
            Throw New CryptographicException(ex.Message, ex)
        End Try
    End Function
End Class
