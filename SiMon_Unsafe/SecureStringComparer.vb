Imports System.Runtime.InteropServices
Imports System.Security

''' <summary>
''' Compares two SecureStrings without turning them into managed strings; the unmanaged copies are zeroed and freed.
''' </summary>
Public NotInheritable Class SecureStringComparer

    Private Sub New()
    End Sub

    ''' <summary>True when both hold the same characters (two Nothing are equal, one Nothing is not).</summary>
    Public Shared Function SecureStringEqual(first As SecureString, second As SecureString) As Boolean
        If first Is Nothing OrElse second Is Nothing Then Return first Is second
        If first.Length <> second.Length Then Return False
        Dim p1 As IntPtr = IntPtr.Zero
        Dim p2 As IntPtr = IntPtr.Zero
        Try
            p1 = Marshal.SecureStringToBSTR(first)
            p2 = Marshal.SecureStringToBSTR(second)
            For i As Integer = 0 To first.Length - 1
                If Marshal.ReadInt16(p1, i * 2) <> Marshal.ReadInt16(p2, i * 2) Then Return False
            Next
            Return True
        Finally
            If p1 <> IntPtr.Zero Then Marshal.ZeroFreeBSTR(p1)
            If p2 <> IntPtr.Zero Then Marshal.ZeroFreeBSTR(p2)
        End Try
    End Function
End Class
