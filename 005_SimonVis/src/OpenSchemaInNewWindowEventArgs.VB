Public Class OpenSchemaInNewWindowEventArgs
  Inherits EventArgs
  Public ReadOnly Property EditReplaces As Boolean
  Public ReadOnly Property SchemaName As String
  Public ReadOnly Property Replaces As String()
  Public ReadOnly Property LoginInformation As clsSiMonLoginData

  Public Sub New(schemaName As String,
                 Optional replaces As String() = Nothing,
                 Optional editReplaces As Boolean = False,
                 Optional loginInformation As clsSiMonLoginData = Nothing)
    _SchemaName = schemaName
    _Replaces = replaces
    _EditReplaces = editReplaces
    _LoginInformation = loginInformation
  End Sub

End Class
