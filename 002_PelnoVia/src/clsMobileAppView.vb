''' <summary>
''' Plain holder for a view entry: two names, the control's Type, an arbitrary saved view object and
''' a semicolon-separated configuration string. Setting DataKonfigString replaces DataKonfigs with
''' its non-empty parts, so "a;;b;" gives a and b, and assigning Nothing throws because Split is
''' called on it. Changing DataKonfigs directly does not update the string, and no property raises
''' change notifications.
''' </summary>
Public Class clsMobileAppView
    Public Property Name As String
        Set(ByVal value As String)
            _name = value
        End Set
        Get
            Return _name
        End Get
    End Property
    Public Property ControlName As String
        Set(ByVal value As String)
            _controlName = value
        End Set
        Get
            Return _controlName
        End Get
    End Property
    Public Property ControlType As Type
        Set(ByVal value As Type)
            _controlType = value
        End Set
        Get
            Return _controlType
        End Get
    End Property
    Public Property DataKonfigString As String
        Set(ByVal value As String)
            _dataKonfigString = value
            DataKonfigs = _dataKonfigString.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries).ToList()
        End Set
        Get
            Return _dataKonfigString
        End Get
    End Property
    Public Property SavedView As Object
        Set(value As Object)
            _savedView = value
        End Set
        Get
            Return _savedView
        End Get
    End Property

    Public DataKonfigs As New List(Of String)


    Private _name As String
    Private _controlName As String
    Private _controlType As Type
    Private _dataKonfigString As String
    Private _savedView As Object
End Class
