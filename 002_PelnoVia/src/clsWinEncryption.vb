' Encrypts and decrypts strings with Windows DPAPI at machine scope. Encrypt turns UTF-8 text into
' protected bytes, then Base64; Decrypt reverses those steps. Any failure is logged and yields an
' empty string, so callers cannot tell a failure from empty input.
Imports System.Security.Cryptography

Imports SiMon_Logging

Public Class clsWinEncryption

    ' Generate additional entropy (optional).
    Private Shared s_additionalEntropy As Byte() = {0, 0, 0, 0, 0}

    Public Shared Function Encrypt(input As String) As String
        Dim Value As String = ""
        Try
            Value = Convert.ToBase64String(ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(input), s_additionalEntropy, DataProtectionScope.LocalMachine))
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return Value
    End Function

    Public Shared Function Decrypt(input As String) As String
        Dim Value As String = ""
        Try
            ' Input that is not Base64, or was protected on another machine, throws here and
            ' yields an empty string.
            Value = System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(input), s_additionalEntropy, DataProtectionScope.LocalMachine))
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return Value
    End Function

End Class
