' Reports which operating system the process runs on by asking RuntimeInformation whether it is
' Windows, Linux or macOS.
Imports System.Runtime.InteropServices

Public Module modOSPlatform

    Public Function IsWindows() As Boolean
        Return RuntimeInformation.IsOSPlatform(OSPlatform.Windows)
    End Function
    Public Function IsLinux() As Boolean
        Return RuntimeInformation.IsOSPlatform(OSPlatform.Linux)
    End Function
    Public Function IsMacOS() As Boolean
        Return RuntimeInformation.IsOSPlatform(OSPlatform.OSX)
    End Function

End Module
