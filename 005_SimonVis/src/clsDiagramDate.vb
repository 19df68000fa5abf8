' Holds one diagram date as read from input: the raw text and a DateRange, plus either an absolute
' point in time or a relative starting time shifted by an offset value in a given unit. Each
' constructor fills the fields for one of these forms. The properties are read-only, so an
' instance does not change after construction.
Imports PelnoVia

Public Class clsDiagramDate

    Private _InputString As String
    Private _DateRange As DateRange
    Private _AbsoluteDateTime As Date
    Private _RelativeStartingTime As RelativeStartingTime
    Private _OffsetUnit As OffsetUnit
    Private _OffsetValue As Double

    ''' <summary>
    ''' Keeps only the text and range, so the time fields keep their type defaults; for example,
    ''' AbsoluteDateTime reads as Date.MinValue.
    ''' </summary>
    Public Sub New(inputString As String, dateRange As DateRange)
        _InputString = inputString
        _DateRange = dateRange
    End Sub

    ''' <summary>
    ''' This constructor is for a fixed point in time, and it takes no relative start, offset unit
    ''' or offset value as arguments.
    ''' </summary>
    Public Sub New(inputString As String, dateRange As DateRange, absoluteDateTime As Date)
        _InputString = inputString
        _DateRange = dateRange
        _AbsoluteDateTime = absoluteDateTime
        _RelativeStartingTime = RelativeStartingTime
        _OffsetUnit = OffsetUnit
        _OffsetValue = OffsetValue

    End Sub

    ''' <summary>
    ''' This constructor is for a relative time: OffsetValue units of OffsetUnit counted from
    ''' RelativeStartingTime, with no absolute date given.
    ''' </summary>
    Public Sub New(inputString As String, dateRange As DateRange, relativeStartingTime As RelativeStartingTime, offsetUnit As OffsetUnit, offsetValue As Double)
        _InputString = inputString
        _DateRange = dateRange
        _AbsoluteDateTime = AbsoluteDateTime
        _RelativeStartingTime = relativeStartingTime
        _OffsetUnit = offsetUnit
        _OffsetValue = offsetValue
    End Sub

    Public ReadOnly Property InputString As String
        Get
            Return _InputString
        End Get
    End Property

    Public ReadOnly Property DateRange As DateRange
        Get
            Return _DateRange
        End Get
    End Property

    Public ReadOnly Property AbsoluteDateTime As Date
        Get
            Return _AbsoluteDateTime
        End Get
    End Property

    Public ReadOnly Property RelativeStartingTime As RelativeStartingTime
        Get
            Return _RelativeStartingTime
        End Get
    End Property

    Public ReadOnly Property OffsetUnit As OffsetUnit
        Get
            Return _OffsetUnit
        End Get
    End Property

    Public ReadOnly Property OffsetValue As Double
        Get
            Return _OffsetValue
        End Get
    End Property


End Class
