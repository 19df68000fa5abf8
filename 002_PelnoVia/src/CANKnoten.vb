''' <summary>
''' Holds the live state of one CAN node: its number and IP address text, 32 digital byte channels
''' and 32 integer analog channels, and the times of its last sends. Each channel has a parallel
''' Boolean flag recording whether it has been given a value, and valueString reports only the
''' flagged channels. Writing a channel value does not set its flag, so callers set both. Most
''' setters ignore indexes outside 0..31. The digital, digitalSet and analog getters throw
''' IndexOutOfRangeException for such indexes, while analogSet returns False.
''' </summary>
Public Class CANKnoten
    Private _Knoten As Byte
    Public Property Knoten() As Byte
        Get
            Return _Knoten
        End Get
        Set(ByVal Value As Byte)
            _Knoten = Value
        End Set
    End Property
    Private _ipadresse As String
    Public Property ipadresse() As String
        Get
            Return _ipadresse
        End Get
        Set(ByVal Value As String)
            _ipadresse = Value
        End Set
    End Property

    ''' <summary>
    ''' _digital(32) : false = EIN, True = AUS
    ''' </summary>
    Private _digital() As Byte = New Byte(31) {}
    ''' <summary>
    ''' This is the default property, so node(i) reads and writes digital(i). The getter has no
    ''' range check, so an index outside 0..31 throws. The setter silently drops such an index.
    ''' </summary>
    Default Public Property digital(ByVal _orderNR As Integer) As Byte
        Get
            Return _digital(_orderNR)
        End Get
        Set(ByVal Value As Byte)
            If _orderNR >= 0 And _orderNR <= 31 Then
                _digital(_orderNR) = Value
            End If
        End Set
    End Property
    Private _digitalSet() As Boolean = New Boolean(31) {}
    Public Property digitalSet(ByVal _orderNR As Integer) As Boolean
        Get
            Return _digitalSet(_orderNR)
        End Get
        Set(ByVal Value As Boolean)
            If (_orderNR >= 0 AndAlso _orderNR <= 31) Then _digitalSet(_orderNR) = Value
        End Set
    End Property
    Private _analog() As Integer = New Integer(31) {}
    Public Property analog(ByVal _orderNR As Integer) As Integer
        Get
            Return _analog(_orderNR)
        End Get
        Set(ByVal Value As Integer)
            If (_orderNR >= 0 AndAlso _orderNR <= 31) Then _analog(_orderNR) = Value
        End Set
    End Property
    Private _analogSet() As Boolean = New Boolean(31) {}
    Public Property analogSet(ByVal _orderNR As Integer) As Boolean
        Get
            ' This is the only channel getter that checks its range: an index outside 0..31 reads
            ' as False instead of throwing.
            If (_orderNR >= 0 AndAlso _orderNR <= 31) Then Return _analogSet(_orderNR)
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If (_orderNR >= 0 AndAlso _orderNR <= 31) Then _analogSet(_orderNR) = Value
        End Set
    End Property

    Private _lastDigitalSent As Date
    Public Property lastDigitalSent() As DateTime
        Get
            Return _lastDigitalSent
        End Get
        Set(ByVal Value As DateTime)
            _lastDigitalSent = Value
        End Set
    End Property


    Private _lastDigitalSent2 As Date
    Public Property lastDigitalSent2() As DateTime
        Get
            Return _lastDigitalSent2
        End Get
        Set(ByVal Value As DateTime)
            _lastDigitalSent2 = Value
        End Set
    End Property


    ''' <summary>
    ''' The array has slots 0..8. The setter only writes blocks 1 to 8, so slot 0 keeps its default.
    ''' The getter accepts 0..8 and throws beyond that.
    ''' </summary>
    Private _lastBlockSent() As Date = New Date(8) {}
    Public Property lastBlockSent(ByVal _BlockNR As Integer) As DateTime
        Get
            Return _lastBlockSent(_BlockNR)
        End Get
        Set(ByVal Value As DateTime)
            If _BlockNR >= 1 AndAlso _BlockNR <= 8 Then
                _lastBlockSent(_BlockNR) = Value
            End If
        End Set
    End Property

    Public ReadOnly Property valueString() As String
        Get
            ' Analog lines come before digital lines, and channels are numbered from 1. Example:
            ' node 3 with flagged analog index 0 = 250 and flagged digital index 4 = 1 gives
            ' "Knoten:3", "analog 1:250", "digital 5:1", each ending in CRLF.
            Dim tmpString As String = "Knoten:" & _Knoten.ToString & vbCrLf

            For i As Integer = 0 To 31
                If _analogSet(i) Then
                    tmpString = tmpString & "analog " & (i + 1).ToString & ":" & _analog(i).ToString & vbCrLf
                End If
            Next

            For i As Integer = 0 To 31
                If _digitalSet(i) Then
                    tmpString = tmpString & "digital " & (i + 1).ToString & ":" & _digital(i).ToString & vbCrLf
                End If
            Next

            Return tmpString
        End Get
    End Property

    Public Sub New()
        Try
            ' A new node starts with no channel flagged, so valueString returns only the header
            ' line until flags are set.
            For i As Integer = 0 To 31
                _analogSet(i) = False
                _digitalSet(i) = False
            Next

            _lastDigitalSent = #01/01/2016#
            _lastDigitalSent2 = #01/01/2016#
            ' Only blocks 1 to 4 get the fixed start time. Blocks 5 to 8 keep the default Date
            ' value until assigned.
            For i As Integer = 1 To 4
                _lastBlockSent(i) = #01/01/2016#
            Next
        Catch ex As Exception

        End Try
    End Sub
End Class
