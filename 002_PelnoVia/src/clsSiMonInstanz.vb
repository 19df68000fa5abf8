' Tracks one remote instance (address, identifiers, type) and an online flag that expires when not
' refreshed for about two minutes. A one-second timer, started in the constructor, counts ticks.
' Setting online or myHost to True resets the count and restarts the timer, so callers must keep
' reporting the instance to keep it online. When the count runs out, the timer stops and online
' becomes False. That raises PropertyChanged and OnlineStChanged, but only on an actual
' transition.
Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic
Imports System.ComponentModel

Public Class clsSiMonInstanz
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raised together with PropertyChanged, and only when online actually flips, so listeners get
    ''' a narrower event than general property changes.
    ''' </summary>
    Public Event OnlineStChanged As PropertyChangedEventHandler


    Private Sub NotifyOnlineStChanged(Optional ByVal info As String = Nothing)
        RaiseEvent OnlineStChanged(Me, New PropertyChangedEventArgs(info))
    End Sub


    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Enum InstanzTyp
        <ComponentModel.Description("Unknown")> _Unknown = 0
        <ComponentModel.Description("Host")> _Host = 1
        <ComponentModel.Description("Viewer")> _Viewer = 2
        <ComponentModel.Description("Simulator")> _Simulator = 3
    End Enum

    Public Property IPAdresse() As String

        Get
            Return _IPAdresse
        End Get
        Set(ByVal value As String)
            _IPAdresse = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private _IPAdresse As String

    Public Property IdentifierID() As String

        Get
            Return _IdentifierID
        End Get
        Set(ByVal value As String)
            _IdentifierID = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private _IdentifierID As String

    Public Property IdentifierName() As String

        Get
            Return _IdentifierName
        End Get
        Set(ByVal value As String)
            _IdentifierName = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private _IdentifierName As String

    Public Property InstType() As InstanzTyp

        Get
            Return _InstType
        End Get
        Set(ByVal value As InstanzTyp)
            _InstType = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private _InstType As InstanzTyp

    Public Property online() As Boolean

        Get
            Return Me._online
        End Get
        Set(ByVal value As Boolean)
            ' Any True assignment, even a repeated one, restarts the two-minute window. False
            ' leaves the timer running.
            If value = True Then
                myTimerCounter = 0
                myTimerInstanz.Start()
            End If

            Dim NotifyThatChanged As Boolean = False
            ' The comparison comes before the assignment because afterwards old and new would
            ' match and no event could fire.
            If Me._online <> value Then
                NotifyThatChanged = True
            End If
            _online = value

            If NotifyThatChanged Then
                Me.NotifyPropertyChanged()
                Me.NotifyOnlineStChanged()
            End If
        End Set
    End Property

    Public Property myHost() As Boolean

        Get
            Return Me._myHost
        End Get
        Set(ByVal value As Boolean)
            ' True also refreshes the online window, but setting False does not take the instance
            ' offline.
            If value = True Then
                myTimerCounter = 0
                myTimerInstanz.Start()
            End If
            _myHost = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    Public Sub New()
        Try
            myTimerInstanz.Interval = 1000
            ' Timers.Timer raises Elapsed on a thread-pool thread, so the offline transition and
            ' its events happen off the UI thread.
            AddHandler myTimerInstanz.Elapsed, AddressOf mytimer_tick
            myTimerInstanz.Start()
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so the timer already exists when New
    ''' configures it, even though it is declared below.
    ''' </summary>
    Dim myTimerInstanz As New Timers.Timer
    Dim myTimerCounter As Integer = 0

    Private Sub mytimer_tick(sender As Object, e As EventArgs)

        Try
            ' Ticks 1 to 120 count 0 up to 120, and tick 121 stops the timer and sets offline.
            ' Setting online or myHost to True starts the timer again.
            If Me.myTimerCounter < 120 Then '120s = 2min
                Me.myTimerCounter += 1
            Else
                myTimerInstanz.Stop()
                Me.online = False
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    Private _online As Boolean = False
    Private _myHost As Boolean = False



End Class
