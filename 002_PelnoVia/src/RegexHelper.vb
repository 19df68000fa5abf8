Imports System.Text.RegularExpressions

Public Module RegExHelper

    Public Function ServerPortSplit(_line As String, ByRef _server As String, ByRef _port As Integer) As Boolean
        ' The line must end with a colon followed by 2 to 5 digits, which form the port.
        ' For example, "db:host:1433" gives "db:host" and 1433. A one-digit port does
        ' not match.
        Dim lineExpr As New Regex("(?<server>.*):(?<port>\d{2,5})$")

        If String.IsNullOrEmpty(_line) Then Return False

        Dim result As Match = lineExpr.Match(_line)
        If Not result.Success Then Return False

        Dim portGroup As Group = result.Groups("port")
        If portGroup Is Nothing Then Return False

        Dim portValue As String = portGroup.Value
        Dim successfulParsing As Boolean = Integer.TryParse(portValue, _port)
        If Not successfulParsing Then Return False

        Dim serverGroup As Group = result.Groups("server")
        If serverGroup Is Nothing Then Return False

        ' _server is only written on success. On failure it keeps the caller's value.
        _server = serverGroup.Value
        Return True
    End Function

End Module
