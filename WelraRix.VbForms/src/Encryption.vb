Public Module Encryption
    ' The AES key and IV that stored "$" passwords are encrypted under.
    Private ReadOnly PasswordKey As Byte() = Encoding.ASCII.GetBytes("WelraRix.VbForms.Passwords.Key32")
    Private ReadOnly PasswordIV As Byte() = Encoding.ASCII.GetBytes("WelraRix.VbForms")

    ''' <summary>A stored password, "$" followed by the Base64 of its AES cipher text, back as plain text.</summary>
    Public Function _Decrypt(ByVal pEncrypted As String) As String
        Dim cipherText As Byte() = Convert.FromBase64String(pEncrypted.Substring(1))
        Using cipher As Aes = Aes.Create()
            Using decryptor As ICryptoTransform = cipher.CreateDecryptor(PasswordKey, PasswordIV)
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipherText, 0, cipherText.Length))
            End Using
        End Using
    End Function
End Module
