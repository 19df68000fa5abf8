' Lets the user pick a date as unset, absolute, or relative to a starting time plus an optional
' offset, and turns that choice into a parameter string, a parsed Date and a display string. Each
' selection setter calls ConstructDateString, which builds the parameter string, has ValueParser
' turn it into ResultingDate using DateIdentifier, formats ResultingDateString and raises
' DateChanged. On the first Loaded the selections are restored from InitialValueString, or set to
' the first option of each list. PropertyChanged and DateChanged are both held back until that
' first load finishes, and a single PropertyChanged with no name then announces all properties at
' once.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports PelnoVia


Public Class simonDateChooser
    Inherits UserControl
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Set at the end of the first Loaded. It gates RaisePropertyChanged and RaiseDateChanged, and
    ''' it stops a repeated Loaded from reparsing InitialValueString or resetting the selections.
    ''' </summary>
    Private _Initialised As Boolean = False

    ''' <summary>
    ''' The round-trip pattern keeps the full date, time and kind of an absolute date inside the
    ''' parameter string.
    ''' </summary>
    Private ReadOnly _ParamDateTimeStringFormat As String = "O"
    ''' <summary>
    ''' Display pattern for ResultingDateString: dotted day, month and year, then 24-hour time with
    ''' seconds.
    ''' </summary>
    Private ReadOnly _DisplayDateTimeStringFormat As String = "dd.MM.yyyy HH:mm:ss"

#Region "viewmodel"
    Private _DateRanges As ObservableCollection(Of DateRange) = New ObservableCollection(Of DateRange)
    Public Property DateRanges As ObservableCollection(Of DateRange)
        Get
            Return _DateRanges
        End Get
        Set(value As ObservableCollection(Of DateRange))
            _DateRanges = value
            RaisePropertyChanged()
        End Set
    End Property

    Private _SelectedDateRange As DateRange
    Public Property SelectedDateRange As DateRange
        Get
            Return _SelectedDateRange
        End Get
        Set(value As DateRange)
            _SelectedDateRange = value
            RaisePropertyChanged()
            ConstructDateString()
        End Set
    End Property

    Private _RelativeStartTimeOptions As ObservableCollection(Of RelativeStartingTime) = New ObservableCollection(Of RelativeStartingTime)
    Public Property RelativeStartTimeOptions As ObservableCollection(Of RelativeStartingTime)
        Get
            Return _RelativeStartTimeOptions
        End Get
        Set(value As ObservableCollection(Of RelativeStartingTime))
            _RelativeStartTimeOptions = value
            RaisePropertyChanged()
        End Set
    End Property

    Private _SelectedRelativeStartingTime As RelativeStartingTime
    Public Property SelectedRelativeStartingTime As RelativeStartingTime
        Get
            Return _SelectedRelativeStartingTime
        End Get
        Set(value As RelativeStartingTime)
            _SelectedRelativeStartingTime = value
            RaisePropertyChanged()
            ConstructDateString()
        End Set
    End Property

    Private _OffsetUnitCollection As ObservableCollection(Of OffsetUnit) = New ObservableCollection(Of OffsetUnit)
    Public Property OffsetUnitCollection As ObservableCollection(Of OffsetUnit)
        Get
            Return _OffsetUnitCollection
        End Get
        Set(value As ObservableCollection(Of OffsetUnit))
            _OffsetUnitCollection = value
            RaisePropertyChanged()
        End Set
    End Property

    Private _SelectedOffsetUnit As OffsetUnit
    Public Property SelectedOffsetUnit As OffsetUnit
        Get
            Return _SelectedOffsetUnit
        End Get
        Set(value As OffsetUnit)
            _SelectedOffsetUnit = value
            RaisePropertyChanged()
            ConstructDateString()
        End Set
    End Property

    ''' <summary>
    ''' Nothing or 0 leaves the offset out of the relative parameter string entirely.
    ''' </summary>
    Private _OffsetValue As Double?
    Public Property OffsetValue As Double?
        Get
            Return _OffsetValue
        End Get
        Set(value As Double?)
            _OffsetValue = value
            RaisePropertyChanged()
            ConstructDateString()
        End Set
    End Property

    ''' <summary>
    ''' Only consulted when SelectedDateRange is Absolute. Nothing, Date.MinValue and Date.MaxValue
    ''' count as cleared, and GetAbsoluteParameterString then refills this value.
    ''' </summary>
    Private _SelectedAbsoluteDateTime As Date?
    Public Property SelectedAbsoluteDateTime As Date?
        Get
            Return _SelectedAbsoluteDateTime
        End Get
        Set(value As Date?)
            _SelectedAbsoluteDateTime = value
            RaisePropertyChanged()
            ConstructDateString()
        End Set
    End Property
    ''' <summary>
    ''' These three results are written by ConstructDateString from the selections, and setting one
    ''' directly does not update the other two.
    ''' </summary>
    Private _ResultingParameterString As String
    Public Property ResultingParameterString As String
        Get
            Return _ResultingParameterString
        End Get
        Set(value As String)
            _ResultingParameterString = value
            RaisePropertyChanged()
        End Set
    End Property

    Private _ResultingDateString As String
    Public Property ResultingDateString As String
        Get
            Return _ResultingDateString
        End Get
        Set(value As String)
            _ResultingDateString = value
            RaisePropertyChanged()
        End Set
    End Property

    Private _ResultingDate As Date
    Public Property ResultingDate As Date
        Get
            Return _ResultingDate
        End Get
        Set(value As Date)
            _ResultingDate = value
            RaisePropertyChanged()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Fills the option lists in a fixed order. Loaded falls back to index 0 of each list, so
    ''' Unset, Now and Minutes become the defaults.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DateRanges.Add(DateRange.Unset)
        DateRanges.Add(DateRange.Relative)
        DateRanges.Add(DateRange.Absolute)

        RelativeStartTimeOptions.Add(RelativeStartingTime.Now)
        RelativeStartTimeOptions.Add(RelativeStartingTime.Today)

        OffsetUnitCollection.Add(OffsetUnit.Minutes)
        OffsetUnitCollection.Add(OffsetUnit.Hours)
        OffsetUnitCollection.Add(OffsetUnit.Days)
        OffsetUnitCollection.Add(OffsetUnit.Months)
        OffsetUnitCollection.Add(OffsetUnit.Years)

    End Sub

#Region "UserControl events"

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        If Not _Initialised Then

            Dim dateParsed As Boolean = False

            ' InitialValueString is read only here, on the first load, so changing it later does
            ' not alter the selections.
            If Not String.IsNullOrWhiteSpace(InitialValueString) Then

                ' als Parameterstring interpretieren
                Dim pDate As clsDiagramDate = ValueParser.ParseDateStringToDiagramDate(InitialValueString)

                ' Nothing means the string was not recognised as a parameter string, so the
                ' defaults below are used instead.
                If pDate IsNot Nothing Then
                    ' Werte wurden als Parameterstring erkannt -> weiterverarbeiten.

                    ' get and set choices in gui
                    Dim dr As DateRange = pDate.DateRange
                    ' Each selection setter already runs ConstructDateString while the other
                    ' selections still hold their old values. For example, Absolute set before
                    ' SelectedAbsoluteDateTime makes GetAbsoluteParameterString fill in a computed
                    ' date, which the later assignment from pDate.AbsoluteDateTime overwrites.
                    SelectedDateRange = dr
                    ' PropertyChanged is held back until _Initialised, so the combo boxes are
                    ' positioned directly. IndexOf returns -1 for a value not in the list, which
                    ' leaves that box without a selection.
                    DateRange_ComboBox.SelectedIndex = DateRanges.IndexOf(dr)

                    Dim rst As RelativeStartingTime = pDate.RelativeStartingTime
                    SelectedRelativeStartingTime = rst
                    SelectedStartingTime_ComboBox.SelectedIndex = RelativeStartTimeOptions.IndexOf(rst)

                    Dim ou As OffsetUnit = pDate.OffsetUnit
                    SelectedOffsetUnit = ou
                    SelectedOffsetUnit_ComboBox.SelectedIndex = OffsetUnitCollection.IndexOf(ou)

                    OffsetValue = pDate.OffsetValue
                    SelectedAbsoluteDateTime = pDate.AbsoluteDateTime

                    dateParsed = True

                End If
            End If

            If Not dateParsed Then
                ' either nothing specified or error in value of InitialValueString -> get default
                SelectedDateRange = DateRanges(0)
                DateRange_ComboBox.SelectedIndex = 0

                SelectedRelativeStartingTime = RelativeStartTimeOptions(0)
                SelectedStartingTime_ComboBox.SelectedIndex = 0

                SelectedOffsetUnit = OffsetUnitCollection(0)
                SelectedOffsetUnit_ComboBox.SelectedIndex = 0
            End If

            ' Runs once more with every selection in place, so the results reflect the complete
            ' state. DateChanged stays silent because _Initialised is not yet set.
            ConstructDateString()

            _Initialised = True

            ' A Nothing property name tells WPF bindings that every property changed, which
            ' catches up on all the notifications suppressed during setup.
            RaisePropertyChanged(Nothing)
        End If
    End Sub

    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
    End Sub


#End Region

    ''' <summary>
    ''' Rebuilds all three results from the current selections, and it is the only place
    ''' ResultingDate is recomputed. A new DateIdentifier therefore takes effect at the next
    ''' selection change. oldParameterString is captured first so DateChanged can report both
    ''' strings. After initialisation the event fires on every call, even when the string is
    ''' unchanged.
    ''' </summary>
    Private Sub ConstructDateString()

        Try
            Dim oldParameterString As String = ResultingParameterString

            Select Case SelectedDateRange
                Case DateRange.Unset
                    ResultingParameterString = ""
                Case DateRange.Absolute
                    ResultingParameterString = GetAbsoluteParameterString()
                Case DateRange.Relative
                    ResultingParameterString = GetRelativeParameterString()
            End Select

            ResultingDate = ValueParser.ParseDateStringToDate(ResultingParameterString, DateIdentifier)
            ResultingDateString = ResultingDate.ToString(_DisplayDateTimeStringFormat)

            RaiseDateChanged(oldParameterString)

        Catch ex As Exception
            ' Any failure while building or parsing is logged and swallowed. Results set before
            ' the exception keep their new values, and DateChanged is not raised for that call.
            Logging.LogError(ex)
        End Try

    End Sub

    Private Function GetAbsoluteParameterString() As String

        If AbsoluteDateTimeIsValid() Then
            ' use SelectedAbsoluteDateTime
            Return SelectedAbsoluteDateTime.Value.ToString(_ParamDateTimeStringFormat)
        Else
            ' dateTime has been deleted by user -> compute from selected start date and offset
            Dim sDate As Date = ValueParser.ParseDateStringToDate(GetRelativeParameterString(), DateIdentifier)
            ' This setter calls ConstructDateString again, and the nested call now finds a valid
            ' date and completes first. DateChanged is therefore raised by the nested call and
            ' again by this outer one.
            SelectedAbsoluteDateTime = sDate
            Return sDate.ToString(_ParamDateTimeStringFormat)
        End If

    End Function

    ''' <summary>
    ''' Nothing, Date.MinValue and Date.MaxValue count as no date.
    ''' </summary>
    Private Function AbsoluteDateTimeIsValid() As Boolean

        If Not SelectedAbsoluteDateTime Is Nothing AndAlso
            Not SelectedAbsoluteDateTime.Value.Equals(Date.MaxValue) AndAlso
            Not SelectedAbsoluteDateTime.Value.Equals(Date.MinValue) Then

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Joins the starting-time description and, when present, the offset value and unit description
    ''' with '|'. For example, an offset of -2 in Hours gives three parts, start|-2|unit, while an
    ''' offset of 0 or Nothing gives only the start part.
    ''' </summary>
    Private Function GetRelativeParameterString() As String

        Dim pDate As New List(Of String)

        Dim valueSeparator As String = "|"

        Dim timeString As String = SelectedRelativeStartingTime.GetEnumDescription

        pDate.Add(timeString)

        If Not OffsetValue Is Nothing Then

            Dim ov As Double = OffsetValue.Value
            Dim ounit As String = SelectedOffsetUnit.GetEnumDescription

            ' A zero offset or a unit with a blank description adds nothing, so value and unit are
            ' always written as a pair.
            If Not (ov = 0) AndAlso Not String.IsNullOrWhiteSpace(ounit) Then
                ' Double.ToString uses the current culture, so a value such as 1.5 carries that
                ' culture's decimal separator.
                pDate.Add(ov.ToString)
                pDate.Add(ounit)
            End If
        End If

        Return String.Join(valueSeparator, pDate)

    End Function

#Region "Event DateChanged"
    Public Event DateChanged As EventHandler(Of DateChangedEventArgs)

    ''' <summary>
    ''' Snapshots the current results into the event args, and stays silent before the first load
    ''' completes so setup does not report intermediate states.
    ''' </summary>
    Private Sub RaiseDateChanged(oldParameterString As String)
        If _Initialised Then
            Dim dr As DateRange = SelectedDateRange
            Dim ps As String = ResultingParameterString
            Dim rDate As Date = ResultingDate
            Dim dss As String = ResultingDateString
            RaiseEvent DateChanged(Me, New DateChangedEventArgs(oldParameterString, dr, ps, rDate, dss))
        End If
    End Sub
#End Region

#Region "IPropertyChanged"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so setters call this without
    ''' arguments.
    ''' </summary>
    Private Sub RaisePropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
        If _Initialised Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
#End Region

#Region "UI Handler"
    Private Sub ComboboxChangedHandler(sender As Object, e As SelectionChangedEventArgs)
    End Sub

    Private Sub NumericUpDown_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
    End Sub

    Private Sub DateTimePicker_SelectedDateTimeChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Date?))
    End Sub
#End Region

#Region "Dependency properties"
    ''' <summary>
    ''' Handed to every ValueParser date parse in this control, and defaults to FromDate.
    ''' </summary>
    Public Shared ReadOnly DateIdentifierProperty As DependencyProperty = DependencyProperty.Register(
                "DateIdentifier",
                GetType(DateIdentifier),
                GetType(simonDateChooser),
                New FrameworkPropertyMetadata(DateIdentifier.FromDate,
                                        FrameworkPropertyMetadataOptions.AffectsRender,
                                        AddressOf DateIdentifierChanged))

    Public Property DateIdentifier As DateIdentifier
        Get
            Return CType(GetValue(DateIdentifierProperty), DateIdentifier)
        End Get
        Set(value As DateIdentifier)
            SetValue(DateIdentifierProperty, value)
        End Set
    End Property

    Private Shared Sub DateIdentifierChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Parameter string read once, on the first Loaded, to restore the selections. An empty or
    ''' unrecognised value selects the defaults.
    ''' </summary>
    Public Shared ReadOnly InitialValueStringProperty As DependencyProperty = DependencyProperty.Register(
                "InitialValueString",
                GetType(String),
                GetType(simonDateChooser),
                New FrameworkPropertyMetadata("",
                                        FrameworkPropertyMetadataOptions.AffectsRender,
                                        AddressOf InitialValueStringChanged))

    Public Property InitialValueString As String
        Get
            Return CType(GetValue(InitialValueStringProperty), String)
        End Get
        Set(value As String)
            SetValue(InitialValueStringProperty, value)
        End Set
    End Property

    Private Shared Sub InitialValueStringChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region

End Class

#Region "EventArgClass"
''' <summary>
''' Immutable snapshot of one recomputation, holding the parameter string from before it together
''' with the new range, parameter string, date and display text.
''' </summary>
Public Class DateChangedEventArgs
    Inherits EventArgs

    Public Sub New(oldParameterString As String, selectedDateRange As DateRange, newParameterString As String, newDate As Date, newDateString As String)
        _OldParameterString = oldParameterString
        _SelectedDateRange = selectedDateRange
        _NewParameterString = newParameterString
        _NewDate = newDate
        _NewDateString = newDateString
    End Sub

    Private _OldParameterString As String
    Public ReadOnly Property OldParameterString As String
        Get
            Return _OldParameterString
        End Get
    End Property

    Private _SelectedDateRange As DateRange
    Public ReadOnly Property SelectedDateRange As DateRange
        Get
            Return _SelectedDateRange
        End Get
    End Property

    Private _NewParameterString As String
    Public ReadOnly Property NewParameterString As String
        Get
            Return _NewParameterString
        End Get
    End Property

    Private _NewDate As Date
    Public ReadOnly Property NewDate As Date
        Get
            Return _NewDate
        End Get
    End Property

    Private _NewDateString As String
    Public ReadOnly Property NewDateString As String
        Get
            Return _NewDateString
        End Get
    End Property
End Class
#End Region
