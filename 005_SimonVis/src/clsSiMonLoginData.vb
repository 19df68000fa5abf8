' Bundles the inputs for one login check: the login-names rule string, the cache, the dialog
' service, the display flag and the failure callback. The constructor sets each value, but every
' property stays settable afterwards.
Imports SiMon_CommonControls.WPF.Interfaces.Services

Public Class clsSiMonLoginData

    Public Sub New(loginNames As String, cacheInstance As clsCache, dialogService As IDialogService, displayInput As Integer, unsuccessfulLoginCallback As delUnsuccessfulLoginCallback)
        Me.LoginNames = loginNames
        Me.CacheInstance = cacheInstance
        Me.DialogService = dialogService
        Me.DisplayInput = displayInput
        Me.UnsuccessfulLoginCallback = unsuccessfulLoginCallback
    End Sub

    Public Delegate Sub delUnsuccessfulLoginCallback(input As String)

    Public Property LoginNames As String
    Public Property CacheInstance As clsCache

    Public Property DialogService As IDialogService
    Public Property DisplayInput As Integer
    Public Property UnsuccessfulLoginCallback As delUnsuccessfulLoginCallback

    Public Sub RaiseUnsuccessfulLoginCallback(input As String)
        ' The null-conditional Invoke makes the callback optional; with none assigned, failures
        ' are not reported.
        UnsuccessfulLoginCallback?.Invoke(input)
    End Sub

End Class
