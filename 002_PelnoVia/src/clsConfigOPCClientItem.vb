''' <summary>
''' Describes one OPC node mapped to a DK, with Teiler starting at 1.
''' </summary>
Public Class clsConfigOPCClientItem
    Public Property DKName As String
    Public Property RefSName As String
    Public Property NodeID As String
    Public Property Teiler As Integer = 1
    Public Property CycleCountDown As Integer
    Public Property DK As clsDataKonfig

End Class
