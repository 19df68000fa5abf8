' Holds a two-dimensional table of calculated values together with its interval, calculation
' settings and names. It turns rows of CalculatedValues into hourly timed series of clsValueDate.
' LastgangToValueTimeQueueComplete walks every row through LastgangToValueTimeQueue, and
' LastgangToValueTimeCollection builds the same series as an ObservableCollection. Each conversion
' logs any exception through LogError and returns what it has built so far.
Imports System.ComponentModel

Public Class clsLastgang
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' This is called without a name, so listeners receive a Nothing property name. Only
    ''' Calculations, LastValueUpdate, CalcIntervalBegin, CalcIntervalEnd and AutoCalc call it; the
    ''' auto-properties never do.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' The members are numbered 0, 1 and 2, so Manual is also the value of an unset AutoCalc.
    ''' </summary>
    Public Enum AutoCalcType
        Manual = 0
        Weekly
        Monthly
    End Enum

    Public Enum CalculationMode
        SevenDays24HoursPerWeek = 0
        ThreeDays24HoursPerWeek
        OneDay24HoursPerWeek
    End Enum

    Public Property ID As Long
    Public Property SName As String
    Public Property RefSName As String
    Public Property Bez As String

    Public Property Calculations As String     ' im GUI erfasste Berechnungsvorschrift
        Get
            Return _calculations
        End Get
        Set
            _calculations = Value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property ParsedValues As Double(,)   ' die geparsten Rohdaten
    ''' <summary>
    ''' All three conversion methods read this table: the first index chooses a series and the
    ''' second an hour offset. Replacing it raises no PropertyChanged.
    ''' </summary>
    Public Property CalculatedValues As Double(,)   ' evt. FAKE-Werte sowie die Verrechnung mehrerer Werte 

    Public Property LastValueUpdate As Date    ' Datum/Zeit der letzten aktuellen Daten 
        Get
            Return _lastValueUpdate
        End Get
        Set
            _lastValueUpdate = Value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property CalcIntervalBegin As Date  ' Begin des abgesteckten Zeitraumes, auf den sich die 2 o.g. Arrays beziehen
        Get
            Return _calcIntervalBegin
        End Get
        Set
            _calcIntervalBegin = Value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property CalcIntervalEnd As Date  ' Ende des abgesteckten Zeitraumes, auf den sich die 2 o.g. Arrays beziehen
        Get
            Return _calcIntervalEnd
        End Get
        Set
            _calcIntervalEnd = Value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property AutoCalc As AutoCalcType
        Get
            Return _autoCalc
        End Get
        Set
            _autoCalc = Value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property CalcMode As CalculationMode

    Private _calculations As String
    Private _lastValueUpdate As Date
    Private _calcIntervalBegin As Date
    Private _calcIntervalEnd As Date
    Private _autoCalc As AutoCalcType

    Public Function LastgangToValueTimeQueueComplete() As List(Of Concurrent.ConcurrentQueue(Of clsValueDate))
        'Converts every calculated series into a ValueDate Queue
        Dim resultList As New List(Of Concurrent.ConcurrentQueue(Of clsValueDate))
        Try
            ' An unset table gives an empty list. A table with no rows gives GetUpperBound(0) =
            ' -1, so the loop does not run either.
            If Me.CalculatedValues Is Nothing Then
                Return resultList
            End If

            Dim maxIndex As Integer = Me.CalculatedValues.GetUpperBound(0)

            For i As Integer = 0 To maxIndex
                Dim actQueue = LastgangToValueTimeQueue(i)
                resultList.Add(actQueue)
            Next

        Catch ex As Exception
            ' Any exception is logged, and the list built up to that point is returned instead of
            ' the exception being thrown.
            LogError(ex, True)
        End Try

        Return resultList
    End Function

    Public Function LastgangToValueTimeQueue(ByVal index As Integer) As Concurrent.ConcurrentQueue(Of clsValueDate)
        'Converts a single calculated series into a ValueDate Queue
        Dim resultList As New Concurrent.ConcurrentQueue(Of clsValueDate)
        ' Column j is stamped begDate plus j hours, so column 25 falls one day and one hour after
        ' begDate. The base is fixed and does not follow CalcIntervalBegin.
        Dim begDate As New Date(2000, 1, 1)
        Try
            Dim lgarray = Me.CalculatedValues
            If lgarray Is Nothing Then
                Return resultList
            End If

            ' An index above the last row returns an empty queue. A negative index passes this
            ' check, but if the table has any columns the first read throws, and the method logs
            ' it and returns an empty queue.
            If lgarray.Rank <= 1 OrElse lgarray.GetUpperBound(0) < index Then
                Return resultList
            End If

            Dim maxDimIndex As Integer = lgarray.GetUpperBound(1)
            For dimIndex As Integer = 0 To maxDimIndex
                Dim actValTime As New clsValueDate With {.Datum = begDate.AddHours(dimIndex), .WertNumeric = lgarray(index, dimIndex)}
                resultList.Enqueue(actValTime)
            Next

        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return resultList
    End Function

    ''' <summary>
    ''' Mirrors LastgangToValueTimeQueue step for step but fills an ObservableCollection, so any
    ''' change to the timing or the bounds checks must be made in both methods.
    ''' </summary>
    Public Function LastgangToValueTimeCollection(ByVal index As Integer) As ObjectModel.ObservableCollection(Of clsValueDate)
        'Converts a single calculated series into a ValueDate Collection

        Dim resultList As New Collections.ObjectModel.ObservableCollection(Of clsValueDate)
        Dim begDate As New Date(2000, 1, 1)
        Try
            Dim lgarray = Me.CalculatedValues
            If lgarray Is Nothing Then
                Return resultList
            End If

            If lgarray.Rank <= 1 OrElse lgarray.GetUpperBound(0) < index Then
                Return resultList
            End If

            Dim maxDimIndex As Integer = lgarray.GetUpperBound(1)
            For dimIndex As Integer = 0 To maxDimIndex
                Dim actValTime As New clsValueDate With {.Datum = begDate.AddHours(dimIndex), .WertNumeric = lgarray(index, dimIndex)}
                resultList.Add(actValTime)
            Next

        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return resultList
    End Function
End Class

''' <summary>
''' Plain record of a weekday, an hour and a value, with no range checks and no change notification.
''' </summary>
Public Class LastgangHistoryValue

    Public Property Weekday As Integer
    Public Property Hour As Integer
    Public Property Value As Double
End Class
