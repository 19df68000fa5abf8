' A row type for an SQLite table holding raw image bytes together with a host name and Orgname. ID
' is the table's auto-incrementing primary key. The other properties are plain columns.
Imports SQLite

Public Class clsBilderBinary

    Private _ID As Integer
    ''' <summary>
    ''' Left at 0 on insert, the database assigns the next ID. The library then writes it back into
    ''' this property.
    ''' </summary>
    <PrimaryKey, AutoIncrement>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property


    Private _BinaryValue() As Byte
    Public Property BinaryValue() As Byte()
        Get
            Return _BinaryValue
        End Get
        Set(ByVal Value As Byte())
            _BinaryValue = Value
        End Set
    End Property

    Private _HostName As String
    Public Property HostName() As String
        Get
            Return _HostName
        End Get
        Set(ByVal Value As String)
            _HostName = Value
        End Set
    End Property

    Private _Orgname As String
    Public Property Orgname() As String
        Get
            Return _Orgname
        End Get
        Set(ByVal Value As String)
            _Orgname = Value
        End Set
    End Property


End Class
