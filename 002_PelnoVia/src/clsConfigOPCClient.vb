' Holds one OPC client connection: endpoint, activity flag, names, polling interval, and read and
' write item lists that are created empty with each instance.
Imports System.Collections.ObjectModel

Public Class clsConfigOPCClient
    Public Property EndPoint As String
    Public Property Aktiv As Integer
    Public Property SName As String
    Public Property Bez As String
    Public Property Interval As Integer
    Public Property ReadAddrs As New ObservableCollection(Of clsConfigOPCClientItem)
    Public Property WriteAddrs As New ObservableCollection(Of clsConfigOPCClientItem)
End Class
