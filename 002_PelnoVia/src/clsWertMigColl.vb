''' <summary>
''' An observable list of clsWertMig values sharing one refID.
''' </summary>
Public Class clsWertMigColl
    Public WerteColl As New System.Collections.ObjectModel.ObservableCollection(Of clsWertMig)
    Property refID As Long
End Class
