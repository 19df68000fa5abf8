' Gives the folder of the executing assembly from its CodeBase URI, unescaping the path so that
' characters encoded such as %20 come back as plain characters.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Reflection

Public Module modFilePathHelper
    Public ReadOnly Property AssemblyDirectory As String
        Get
            Dim uriPath As String = Assembly.GetExecutingAssembly().CodeBase
            Dim builder As New UriBuilder(uriPath)
            Return Path.GetDirectoryName(Uri.UnescapeDataString(builder.Path))
        End Get
    End Property

End Module
