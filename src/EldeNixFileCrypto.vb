Public Class EldeNixFileCrypto
    ''' <summary>
    ''' A licence file is 16 bytes of salt followed by AES-256-CBC (PKCS7) cipher text. The key is
    ''' the first 32 bytes and the IV the next 16 bytes derived from strKey and the salt with 1000
    ''' rounds of PBKDF2. Returns Nothing, without a message, when the file cannot be read or
    ''' decrypted.
    ''' </summary>
    Public Function DecryptFile(ByVal strFileName As String, ByVal strKey As String) As Byte()
        Try
            Dim fileBytes As Byte() = File.ReadAllBytes(strFileName)
            Dim salt(15) As Byte
            Array.Copy(fileBytes, salt, 16)
            Using derive As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(strKey, salt, 1000)
                Using cipher As Aes = Aes.Create()
                    cipher.Key = derive.GetBytes(32)
                    cipher.IV = derive.GetBytes(16)
                    Using decryptor As ICryptoTransform = cipher.CreateDecryptor()
                        Return decryptor.TransformFinalBlock(fileBytes, 16, fileBytes.Length - 16)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
