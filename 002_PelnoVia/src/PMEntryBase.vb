''' <summary>
''' Shared base for the entry classes. It holds a name that starts empty and an overwriteable flag
''' that stays True until something sets it to False.
''' </summary>
Public Class PMEntryBase

    Protected _sname As String = ""
    Public Property sname() As String
        Get
            Return _sname
        End Get
        Set(ByVal value As String)
            _sname = value
        End Set
    End Property

    Private _overwriteable As Boolean = True
    Public Property overwriteable() As Boolean
        Get
            Return _overwriteable
        End Get
        Set(ByVal value As Boolean)
            _overwriteable = value
        End Set
    End Property

End Class
