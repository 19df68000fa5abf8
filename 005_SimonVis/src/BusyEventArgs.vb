''' <summary>
''' Event data telling whether work is in progress, with an optional message that defaults to empty.
''' </summary>
Public Class BusyEventArgs
  Inherits EventArgs
  Public ReadOnly Property IsBusy As Boolean
  Public ReadOnly Property BusyMessage As String
  Sub New(isBusy As Boolean, Optional busyMessage As String = "")
    Me.IsBusy = isBusy
    Me.BusyMessage = busyMessage
  End Sub
End Class
