Imports System.Security.Cryptography

''' <summary>
''' Salted password hashes for users (PBKDF2 with SHA-1, the iterations and lengths clsUser stores with each user).
''' </summary>
Public NotInheritable Class SiMonUserCrypt

    Private Sub New()
    End Sub

    Public Shared Function GenerateSalt(length As Integer) As Byte()
        Return RandomNumberGenerator.GetBytes(length)
    End Function

    Public Shared Function GenerateHash(password As Byte(), salt As Byte(), iterations As Integer, length As Integer) As Byte()
        Return Rfc2898DeriveBytes.Pbkdf2(password, salt, iterations, HashAlgorithmName.SHA1, length)
    End Function
End Class
