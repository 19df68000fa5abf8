' PIN-style numeric keypad. Digit buttons append their Tag text to currentInput, and remove drops
' the last character. Confirm compares the input with expectedInput: a match raises
' InputDone(True), and a mismatch turns displayColor red, with a two-second DispatcherTimer
' turning it black again. Cancel raises InputDone(False). The text shown is masked with stars when
' displayInput is 0.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

''' <summary>
''' Logik für ucPasswordNumpad.xaml
''' </summary>
Public Class ucPasswordNumpad
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the name when none is passed, but the setters here pass names
    ''' explicitly.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional name As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Event InputDone(ByVal wasSuccessful As Boolean)
    ''' <summary>
    ''' Success is reported as the inverse of wasCanceled, so each caller sets wasCanceled before
    ''' raising.
    ''' </summary>
    Private Sub RaiseInputDone()
        RaiseEvent InputDone(Not wasCanceled)
    End Sub
#End Region

#Region "MyDispatcherTimer"
    ''' <summary>
    ''' Created on the first wrong confirm and reused after that. It stays Nothing until then.
    ''' </summary>
    Dim MyDispatcherTimer As DispatcherTimer = Nothing
#End Region

#Region "Properties"
    Public ReadOnly Property displayedInput As String
        Get
            ' Blank input shows as empty. Otherwise, "123" in mode 0 shows as "***".
            If String.IsNullOrWhiteSpace(_currentInput) Then
                Return ""
            End If
            ' Any mode other than 0 shows the input in clear text.
            Select Case displayInput
                Case 0 'As Stars
                    Return StrDup(_currentInput.Length, "*")
                Case 1 'As input
                    Return _currentInput
                Case Else 'As input
                    Return _currentInput
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Starts as Nothing. VB treats Nothing as an empty string in the += concatenation, so the
    ''' first digit becomes the whole input.
    ''' </summary>
    Private _currentInput As String
    Public Property currentInput As String
        Get
            Return _currentInput
        End Get
        Set(value As String)
            _currentInput = value
            NotifyPropertyChanged("currentInput")
            ' displayedInput is derived from this value, so its bindings are notified as well.
            NotifyPropertyChanged("displayedInput")
        End Set
    End Property
    ''' <summary>
    ''' The default is empty. Because VB compares Nothing equal to "", confirming with no digits
    ''' entered counts as a match while expectedInput is still "".
    ''' </summary>
    Private _expectedInput As String = ""
    Public Property expectedInput As String
        Get
            Return _expectedInput
        End Get
        Set(value As String)
            _expectedInput = value
            NotifyPropertyChanged("expectedInput")
        End Set
    End Property
    Private _displayInput As Integer
    ''' <summary>
    ''' 0 = Masked as Stars
    ''' 1 = Well.. as input
    ''' </summary>
    Public Property displayInput As Integer
        Get
            Return _displayInput
        End Get
        Set(value As Integer)
            _displayInput = value
            NotifyPropertyChanged("displayInput")
        End Set
    End Property
    Private _wasCanceled As Boolean
    Public Property wasCanceled As Boolean
        Get
            Return _wasCanceled
        End Get
        Set(value As Boolean)
            _wasCanceled = value
            NotifyPropertyChanged("wasCanceled")
        End Set
    End Property
    Private _displayColor As Brush = Brushes.Black
    Public Property displayColor As Brush
        Get
            Return _displayColor
        End Get
        Set(value As Brush)
            _displayColor = value
            NotifyPropertyChanged("displayColor")
        End Set
    End Property
#End Region

#Region "Methods"
    Private Sub NumberButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The button's Tag supplies the text, so Tags "1" then "2" build "12". A button
            ' without a Tag throws here, and the exception is logged.
            Dim myValue As String = DirectCast(sender, Button).Tag.ToString
            If Not String.IsNullOrWhiteSpace(myValue) Then
                currentInput += myValue
            End If
        Catch myException As Exception
            LogError(myException)
        End Try
    End Sub

    ''' <summary>
    ''' A mismatch keeps the entered text and only flashes red. A match stops any pending colour
    ''' reset before reporting success.
    ''' </summary>
    Private Sub btConfirm_Click(sender As Object, e As RoutedEventArgs)
        Try
            'Check if correct
            If _currentInput = _expectedInput Then
                'It is correct
                wasCanceled = False

                'End
                StopDispatcherTimer()
                RaiseInputDone()
            Else
                'Make a note
                displayColor = Brushes.Red

                'Not correct
                StartRestartDispatcherTimer()
            End If
        Catch myException As Exception
            LogError(myException)
        End Try
    End Sub

    ''' <summary>
    ''' wasCanceled is set first, so RaiseInputDone reports False.
    ''' </summary>
    Private Sub btCancel_Click(sender As Object, e As RoutedEventArgs)
        Try
            'Cancel
            wasCanceled = True

            'End
            RaiseInputDone()
        Catch myException As Exception
            LogError(myException)
        End Try
    End Sub

    Private Sub btRemove_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not String.IsNullOrWhiteSpace(currentInput) Then
                ' Drops the last character, so "123" becomes "12". Count here is the LINQ count
                ' over the string's characters.
                currentInput = currentInput.Remove(currentInput.Count - 1)
            End If
        Catch myException As Exception
            LogError(myException)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses one timer and attaches the Tick handler only once. A repeated wrong confirm restarts
    ''' the timer, so the red lasts two seconds from the latest attempt.
    ''' </summary>
    Private Sub StartRestartDispatcherTimer()
        Try
            If IsNothing(MyDispatcherTimer) Then
                MyDispatcherTimer = New DispatcherTimer
                MyDispatcherTimer.Interval = New TimeSpan(0, 0, 2) '=2 seconds
                AddHandler MyDispatcherTimer.Tick, AddressOf MyDispatcherTimer_Tick
            Else
                StopDispatcherTimer()
            End If

            'Start it
            MyDispatcherTimer.Start()
        Catch myException As Exception
            LogError(myException)
        End Try
    End Sub

    Private Sub MyDispatcherTimer_Tick(sender As Object, e As EventArgs)
        Try
            'The timer has ended, reset display color
            displayColor = Brushes.Black
            ' Stopping on the first tick makes the timer fire only once per start.
            StopDispatcherTimer()
        Catch myException As Exception
            LogError(myException)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the timer was never created or is already stopped.
    ''' </summary>
    Public Sub StopDispatcherTimer()
        Try
            If Not IsNothing(MyDispatcherTimer) AndAlso MyDispatcherTimer.IsEnabled Then MyDispatcherTimer.Stop()
        Catch myException As Exception
            LogError(myException)
        End Try
    End Sub
#End Region
End Class
