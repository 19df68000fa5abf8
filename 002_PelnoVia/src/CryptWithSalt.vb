Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' AES encryption keyed from a pass and a salt (PBKDF2, SHA-256). Encrypt returns Base64 of a random IV followed by
''' the AES-CBC cipher text; Decrypt takes that back. Text that is no Base64 makes Decrypt throw a FormatException.
''' </summary>
Public Class CryptWithSalt
    Implements CryptoLib.ICrypt

    Private Const KeyIterations As Integer = 10000
    Private ReadOnly _key As Byte()

    Public Sub New(pass As SecureString, salt As SecureString)
        Dim passBytes As Byte() = Encoding.UTF8.GetBytes(ConvertToUnsecureString(pass))
        Dim saltBytes As Byte() = Encoding.UTF8.GetBytes(ConvertToUnsecureString(salt))
        If saltBytes.Length = 0 Then saltBytes = passBytes
        _key = Rfc2898DeriveBytes.Pbkdf2(passBytes, saltBytes, KeyIterations, HashAlgorithmName.SHA256, 32)
        Array.Clear(passBytes, 0, passBytes.Length)
    End Sub

    Public Function Encrypt(text As String) As String Implements CryptoLib.ICrypt.Encrypt
        Using myAes As Aes = Aes.Create()
            myAes.Key = _key
            myAes.GenerateIV()
            Dim cipher As Byte() = myAes.EncryptCbc(Encoding.UTF8.GetBytes(If(text, "")), myAes.IV)
            Dim result(myAes.IV.Length + cipher.Length - 1) As Byte
            Buffer.BlockCopy(myAes.IV, 0, result, 0, myAes.IV.Length)
            Buffer.BlockCopy(cipher, 0, result, myAes.IV.Length, cipher.Length)
            Return Convert.ToBase64String(result)
        End Using
    End Function

    ''' <summary>Throws FormatException for text that is no Base64, CryptographicException for a wrong key.</summary>
    Public Function Decrypt(text As String) As String
        Dim data As Byte() = Convert.FromBase64String(text)
        If data.Length < 32 Then Throw New FormatException("encrypted text too short")
        Using myAes As Aes = Aes.Create()
            myAes.Key = _key
            Dim iv As Byte() = data.Take(16).ToArray()
            Dim plain As Byte() = myAes.DecryptCbc(data.Skip(16).ToArray(), iv)
            Return Encoding.UTF8.GetString(plain)
        End Using
    End Function

    Public Shared Function ConvertToSecureString(text As String) As SecureString
        Dim result As New SecureString
        For Each c As Char In If(text, "")
            result.AppendChar(c)
        Next
        result.MakeReadOnly()
        Return result
    End Function

    Public Shared Function ConvertToUnsecureString(secure As SecureString) As String
        If secure Is Nothing Then Return ""
        Dim ptr As IntPtr = IntPtr.Zero
        Try
            ptr = Marshal.SecureStringToGlobalAllocUnicode(secure)
            Return Marshal.PtrToStringUni(ptr)
        Finally
            If ptr <> IntPtr.Zero Then Marshal.ZeroFreeGlobalAllocUnicode(ptr)
        End Try
    End Function
End Class
