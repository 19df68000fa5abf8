' Describes one entry in a Beckhoff net's read or write list. It names the net and the
' data-configuration entry it refers to, and can also hold the resolved clsDataKonfig object. It
' records the terminal type and the position in the process image. Setting the Offset text parses
' it into the public OffsetByte and OffsetBit fields.
Option Explicit On
Option Strict On
Option Infer On

Public Class clsConfigBeckhoffBlock

    Private _RefBeckHoffNet As String = ""
    Private _RefDK As String = ""
    Private _realDKRef As clsDataKonfig
    Private _Offset As String = ""

    Private _BType As String = ""

    Private _BeckhoffDevice As eBeckhoffDevices

    ''' <summary>
    ''' Derived from Offset by its setter. Assigning this field directly does not change the Offset
    ''' text.
    ''' </summary>
    Public OffsetByte As Integer

    Public OffsetBit As Integer

    Property RefBeckhoffNet() As String
        Get
            RefBeckhoffNet = _RefBeckHoffNet
        End Get
        Set(ByVal Value As String)
            _RefBeckHoffNet = Value
        End Set
    End Property

    Property RefDK() As String
        Get
            RefDK = _RefDK
        End Get
        Set(ByVal Value As String)
            _RefDK = Value

        End Set
    End Property

    Property realDKRef() As clsDataKonfig
        Get
            realDKRef = _realDKRef
        End Get
        Set(ByVal Value As clsDataKonfig)
            _realDKRef = Value
        End Set
    End Property

    Property Offset() As String
        Get
            Offset = _Offset
        End Get
        Set(ByVal Value As String)
            _Offset = Value

            ' "12.3" gives byte 12 and bit 3, and "12" gives byte 12 and bit 0. A part that fails
            ' to parse becomes 0, because TryParse writes 0 on failure. Parts after a second dot
            ' are ignored. The value must not be Nothing, since Contains is called on it.
            If _Offset.Contains(".") Then
                Dim I1 As String() = _Offset.Split(CChar("."))
                Integer.TryParse(I1(0), OffsetByte)
                Integer.TryParse(I1(1), OffsetBit)
            Else
                OffsetBit = 0
                Integer.TryParse(_Offset, OffsetByte)
            End If

        End Set
    End Property

    Property BType() As String
        Get
            BType = _BType
        End Get
        Set(ByVal Value As String)
            _BType = Value

        End Set
    End Property

    Public Property BeckhoffDevice() As eBeckhoffDevices
        Get
            Return _BeckhoffDevice
        End Get
        Set(ByVal value As eBeckhoffDevices)
            _BeckhoffDevice = value

        End Set
    End Property

    ''' <summary>
    ''' Values are set explicitly, with undefined = 0 as the default for a new block. The other
    ''' members fall into two ranges, 1 to 5 and 1001 to 1007.
    ''' </summary>
    Public Enum eBeckhoffDevices
        undefined = 0
        KL2012 = 1
        KL4001 = 2
        KL2408 = 3
        KL4408 = 4
        KL2114 = 5
        KL1104 = 1001
        KL3208 = 1002
        KL1408 = 1003
        KL3468 = 1004
        KL3022 = 1005
        KL1002 = 1006
        KL1501 = 1007

    End Enum
End Class
