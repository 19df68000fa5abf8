' Reports the folder and the version of the assembly that contains this module, both read through
' reflection on the executing assembly.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Reflection

Public Module modAssembly
    Public Function GetAssemblyPath() As String
        Return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    End Function

    Public Function GetAssemblyVersion() As Version
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
    End Function
End Module
