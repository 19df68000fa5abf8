Imports System.Security

''' <summary>
''' Encrypts single values (passwords, xnsystem texts) with a pass. Without a salt a random one is made and stored
''' in front of the result ("salt:cipher"), so the pass alone decrypts it again.
''' </summary>
Public NotInheritable Class BasicSiMonCrypt

    Private Sub New()
    End Sub

    Public Shared Function EncryptWithParameters(text As String, pass As SecureString, salt As SecureString) As String
        If salt IsNot Nothing Then Return New CryptWithSalt(pass, salt).Encrypt(text)
        Dim newSalt As String = Convert.ToBase64String(SiMonUserCrypt.GenerateSalt(16))
        Return newSalt & ":" & New CryptWithSalt(pass, CryptWithSalt.ConvertToSecureString(newSalt)).Encrypt(text)
    End Function

    Public Shared Function DecryptWithParameters(text As String, pass As SecureString, salt As SecureString) As String
        If salt IsNot Nothing Then Return New CryptWithSalt(pass, salt).Decrypt(text)
        Dim parts As String() = text.Split(":"c)
        If parts.Length <> 2 Then Throw New FormatException("no salt in front of the encrypted text")
        Return New CryptWithSalt(pass, CryptWithSalt.ConvertToSecureString(parts(0))).Decrypt(parts(1))
    End Function
End Class
