' Configuration of one scheduled calculation. It names a target data-configuration entry, the
' calculation method and aggregation level, parameters v1–v4, s1–s4 and f1, and a repeat schedule.
' The runtime state nextRun, lastRun, is_running and CalcAssembly is marked XmlIgnore and is not
' persisted. berechneNextRun turns the schedule into the next due time. The setters for aktiv,
' lastRun, is_running and nextRun raise PropertyChanged, so bound views refresh when they change.
Option Explicit On
Option Strict On
Option Infer On

Imports System.ComponentModel

Public Class clsConfigEvistCalc
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    <Xml.Serialization.XmlIgnore>
    Public CalcAssembly As Type

    ''' <summary>
    ''' Every caller in this class passes no name, so the event carries Nothing, which by convention
    ''' means all properties may have changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _nextRun As Date = CDate("01.01.2014 00:00")
    <Xml.Serialization.XmlIgnore>
    Public Property nextRun() As Date
        Get
            Return _nextRun
        End Get
        Set(value As Date)
            _nextRun = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    Private _is_running As Integer = 0
    ''' <summary>
    ''' Zeigt an, ob gerade ein Plot dieses Eintrags generiert wird
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property is_running As Integer
        Get
            Return _is_running
        End Get
        Set(value As Integer)
            _is_running = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Computes the next due time from wdhStart, wdhTyp and wdhPar1 and stores it in nextRun. For
    ''' example, with a start of 08:00, type Minute, wdhPar1 15 and a current time of 08:40, the
    ''' loop steps through 08:15 and 08:30 and stores 08:45. Any exception is caught and discarded;
    ''' if it happens before the final assignment, nextRun keeps its old value.
    ''' </summary>
    Public Sub berechneNextRun()

        Try
            Dim baseDate As Date
            Dim intervall As PortingFromFramework.DateInterval
            Dim intervallWert As Integer
            Dim startDate As Date


            ' The calculation continues from the later of the stored nextRun and the schedule
            ' start, so a start moved into the future takes effect.
            If nextRun < wdhStart Then
                startDate = wdhStart
            Else
                startDate = nextRun
            End If

            Select Case Me.wdhTyp
                ' A one-time run always resets to wdhStart and is not advanced, even when that
                ' time is already past.
                Case CalcWdhTyp.einmalig
                    intervallWert = 0
                    startDate = Me.wdhStart
                Case CalcWdhTyp.Minute
                    intervall = PortingFromFramework.DateInterval.Minute
                    intervallWert = Me.wdhPar1
                Case CalcWdhTyp.Tag
                    intervall = PortingFromFramework.DateInterval.Day
                    intervallWert = Me.wdhPar1
                Case CalcWdhTyp.Monat
                    intervall = PortingFromFramework.DateInterval.Month
                    intervallWert = Me.wdhPar1
            End Select

            ' A wdhPar1 of 0 or less skips stepping, so nextRun becomes the starting point
            ' unchanged. The interval variable is read only inside this loop, which runs only for
            ' the three periodic types.
            If intervallWert >= 1 Then
                ' Stops at the first step not earlier than the current time, so the result lies on
                ' the start's grid and never before now.
                Do While startDate < Date.Now
                    startDate = PortingFromFramework.DateAdd(intervall, intervallWert, startDate)
                Loop
            End If

            nextRun = startDate
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unnumbered members count up from 0, so einmalig is the default for a new entry.
    ''' </summary>
    Public Enum CalcWdhTyp
        einmalig
        Minute
        Tag
        Monat
    End Enum

    ''' <summary>
    ''' Members without an explicit value follow the one before them. Minimum is 2 and Durchschnitt
    ''' is 4, and Minimum_mehrere is 12 through Durchschnitt_mehrere at 14. Inserting a member into
    ''' a run shifts the numbers after it.
    ''' </summary>
    Public Enum CalcMethode
        Summe = 1
        Minimum
        Maximum
        Durchschnitt

        Summe_mehrere = 11
        Minimum_mehrere
        Maximum_mehrere
        Durchschnitt_mehrere

        setDataKonfig = 50

        letzterTagesverlauf = 100
        letzterTagesverlaufProzentual = 101
        TagesverlaufZukunft = 102
        TagesverlaufZukunftProzentual = 103

        Quellcode = 998
        Funktion = 999
    End Enum

    ''' <summary>
    ''' Numbered 1 to 6 in order, so Minute is 6 even though it is the finest level.
    ''' </summary>
    Public Enum CalcAggregationsstufe
        Minuten15 = 1
        Stunde
        Tag
        Monat
        Jahr
        Minute
    End Enum

    Public Property id() As Integer
    Private _aktiv As Integer
    Public Property aktiv() As Integer
        Get
            Return Me._aktiv
        End Get
        Set(ByVal Value As Integer)
            Me._aktiv = Value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private _lastRun As Date
    <Xml.Serialization.XmlIgnore>
    Public Property lastRun() As Date
        Get
            Return _lastRun
        End Get
        Set(ByVal Value As Date)
            Me._lastRun = Value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    Public Property TargetDataConfigID As Integer
    Public Property TargetDataKonfigBez As String
    Public Property TargetDataValuetyp As Integer

    Public Property Interval As Integer
    Public Property v1 As CalcMethode
    Public Property v2 As CalcAggregationsstufe
    Public Property v3 As Integer
    Public Property v3Valuetyp As Integer
    Public Property v4 As Integer

    Public Property s1 As String = ""
    Public Property s2 As String = ""
    Public Property s3 As String = ""
    Public Property s4 As String = ""

    Public Property f1 As String
    Public Property gruppe As String
    Public Property preCalc As String = ""

    Public Property wdhStart As Date
    Public Property wdhTyp As CalcWdhTyp
    Public Property wdhPar1 As Integer
    Public Property wdhPar2 As Integer
    Public Property wdhEnde As Date

    Public Property refSName As String

    ''' <summary>
    ''' Uses the numeric id and ignores SetIdentifier, which leaves the id unchanged.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return id.ToString
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier

    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.EvistCalc
    End Function
End Class
