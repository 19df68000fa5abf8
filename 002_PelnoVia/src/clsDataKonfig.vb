' Holds one recorded data point: its configuration (type, unit, decimals, filter, history and
' fallback settings) and its current and previous value, kept in one typed field per valuetyp. The
' string properties SerialisationLastValue, LastValue, LastValueNoCulture and BeforeLastValue
' dispatch on valuetyp to those typed fields, so valuetyp must be set before a value string is
' assigned, or the string goes to the wrong field or is dropped. Writing a typed lastvalue setter
' moves the old value into its beforelast field, recomputes course, restarts or stops the fallback
' timer and raises PropertyChanged and ValueChanged. Setting lastvalueupdate pushes the current
' LastValue onto a bounded stack, which feeds the min, max and average properties. When the
' fallback timer elapses before a new value arrives, FallBackHit is raised.
Imports OneOf
Imports OneOf.Types
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports SiMon_Logging

''' <summary>
''' Klasse zur Definition der Datenaufzeichnung (Konfiguration)
''' </summary>
''' <remarks></remarks>
<DebuggerDisplay("{sName}, {valuetyp}")>
<DataContract>
Public Class clsDataKonfig
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsDataKonfig)

    ''' <summary>
    ''' Stays Nothing until FallBackZeit is set above 0. The Stop, Start and Restart helpers
    ''' dereference it directly, so they may only run after that setter has created it, which
    ''' _fallbackallowed guards.
    ''' </summary>
    Private FallBackTimer As Timers.Timer

    <XmlIgnore()>
    Public MyLockObject As Object = New Object

#Region "Notify"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so setters call this without an
    ''' argument. Properties that have no storage of their own are notified by passing their name
    ''' explicitly.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' With no argument it notifies the shared list of wrapper names. These properties compute
    ''' their value from the typed fields on every read, so bindings must be told to re-read them
    ''' whenever a typed field or valuetyp changes.
    ''' </summary>
    Private Sub NotifyWrapperProperties(Optional propertiesToNotify As List(Of String) = Nothing)
        If propertiesToNotify Is Nothing Then propertiesToNotify = LastValueWrapperProperies
        ' An explicitly passed list may be empty. In that case nothing is raised.
        If propertiesToNotify IsNot Nothing AndAlso propertiesToNotify.Count > 0 Then
            For Each itm In propertiesToNotify
                NotifyPropertyChanged(itm)
            Next
        End If
    End Sub

#Region "IDevOpsChangeable"
    ''' <summary>
    ''' sName serves as the identity for the IDevOpsChangeable contract. SetIdentifier writes the
    ''' same field, so the two always round-trip.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues As String()) Implements IDevOpsChangeable.SetIdentifier
        ' A null or empty array leaves the name unchanged. Only the first element is used, and any
        ' further elements are ignored.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        Me.sName = identifierValues(0)
    End Sub

    ''' <summary>
    ''' Comparison is delegated to ShallowCompareHelper. The result is either True or a description
    ''' of the first unequal property, as the OneOf return type allows.
    ''' </summary>
    Public Function ShallowEquals(other As clsDataKonfig) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsDataKonfig).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    ''' <summary>
    ''' Every instance reports the same save type, whatever its contents.
    ''' </summary>
    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Datakonfigs
    End Function

#End Region

#Region "BeforeValueChanged"
    ' Needed for node editor
    Public Event BeforeValueChanged As EventHandler(Of PropertyChangingWithValueEventArgs)

    ''' <summary>
    ''' Carries both the property name, filled in by CallerMemberName, and the value that is about
    ''' to be applied, so handlers can see the value before it is stored.
    ''' </summary>
    Private Sub NotifyBeforeValueChanged(<CallerMemberName> Optional ByVal info As String = Nothing, Optional value As Object = Nothing)
        RaiseEvent BeforeValueChanged(Me, New PropertyChangingWithValueEventArgs(info, value))
    End Sub
#End Region


#Region "Notify Value"

    Public Event ValueChanged As PropertyChangedEventHandler

    ''' <summary>
    ''' ValueChanged is raised first, and then all wrapper names are refreshed. A single typed write
    ''' therefore produces PropertyChanged for the typed property, ValueChanged, and four wrapper
    ''' notifications.
    ''' </summary>
    Private Sub NotifyValueChanged(<CallerMemberName> Optional ByVal info As String = Nothing)
        RaiseEvent ValueChanged(Me, New PropertyChangedEventArgs(info))
        NotifyWrapperProperties()
    End Sub

#End Region


    ''' <summary>
    ''' Raised from FallBackTimer_Elapsed. A System.Timers.Timer raises Elapsed on a thread-pool
    ''' thread, so handlers that touch UI must marshal to the UI thread themselves.
    ''' </summary>
    Public Event FallBackHit(DK As clsDataKonfig)

    Private Sub NotifyFallBackHit()
        RaiseEvent FallBackHit(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Names of the properties that are computed from the typed fields according to valuetyp. The
    ''' list is Shared, so a change to it affects the notifications of every instance.
    ''' </summary>
    Private Shared LastValueWrapperProperies As New List(Of String) From {
        "SerialisationLastValue", "LastValue", "LastValueNoCulture", "LastValue2Double"
        }

#Region "Readonlyproperties"

    <XmlElement(Order:=3)>
    <ShallowEqualProperty(True)>
    <DataMember>
    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_ID As Long

    ''' <summary>
    ''' Unlike the other configuration setters, this setter raises no PropertyChanged.
    ''' </summary>
    <XmlElement(Order:=4)>
    <DataMember>
    Public Property ToRefresh As Long
        Get
            Return m_ToRefresh
        End Get
        Set(value As Long)
            m_ToRefresh = value
        End Set
    End Property
    Private m_ToRefresh As Long

    ''' <summary>
    ''' The clsAttDKPropType attribute links this property to an enumDKProperties key, which
    ''' GetAttDKPropTypeInfo uses to find it by reflection. Each key may appear on only one
    ''' property.
    ''' </summary>
    <XmlElement(Order:=5)>
    <ShallowEqualProperty(True)>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._bez, "bez")>
    <DataMember>
    Public Property bez As String
        Get
            Return m_bez
        End Get
        Set(value As String)
            m_bez = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_bez As String = ""

    <XmlElement(Order:=6)>
    <DataMember>
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_sName As String = ""

    <XmlElement(Order:=7)>
    <ShallowEqualProperty(True)>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._dezimalen, "Dezimalen")>
    <DataMember>
    Public Property Dezimalen As Long
        Get
            Return m_Dezimalen
        End Get
        Set(value As Long)
            m_Dezimalen = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Dezimalen As Long

    <XmlElement(Order:=8)>
    <ShallowEqualProperty(True)>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._einheit, "Einheit")>
    <DataMember>
    Public Property Einheit As String
        Get
            Return m_Einheit
        End Get
        Set(value As String)
            m_Einheit = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Einheit As String = ""

    ''' <summary>
    ''' Only _Bool, _Integer, _Numeric, _String and _XAML have value storage in the wrapper
    ''' properties. For _Dictionary, _DateTime, _SimonChart and _Enumeration the getters return ""
    ''' and the setters ignore input, and UpdateCourse leaves course unchanged.
    ''' </summary>
    Public Enum DataKonfigTyp
        <Description("nix")>
        _nix
        <Description("Integer")>
        _Integer
        <Description("Bool")>
        _Bool
        <Description("Numeric")>
        _Numeric
        <Description("String")>
        _String
        <Description("XAML")>
        _XAML
        <Description("Dictionary")>
        _Dictionary
        <Description("DateTime")>
        _DateTime
        <Description("SimonChart")>
        _SimonChart
        <Description("Enumeration")>
        _Enumeration
    End Enum

    ''' <summary>
    ''' Order 1 writes valuetyp ahead of the LastValue element (Order 2) in XML. As a result, the
    ''' type is already known when SerialisationLastValue's setter dispatches on it during reading.
    ''' </summary>
    <XmlElement(Order:=1)>
    <ShallowEqualProperty(True)>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._valuetyp, "valuetyp")>
    <DataMember>
    <JsonConverter(GetType(StringEnumConverter))>
    Public Property valuetyp As DataKonfigTyp
        Get
            Return m_valuetyp
        End Get
        Set(value As DataKonfigTyp)
            ' Stored values are not converted. For example, switching from _Integer to _Numeric
            ' makes LastValue read m_lastvaluenumeric, which keeps whatever it held before, 0 for
            ' a fresh object.
            m_valuetyp = value
            NotifyPropertyChanged()
            ' Notify all wrapper properties (LastValue, LastValueNoCulture...). Not the ones with own storage like lastvaluenumeric. 
            NotifyWrapperProperties()
        End Set
    End Property
    Private m_valuetyp As DataKonfigTyp

    '' Wrapper for all Last Value... Properties that are stored in fields. see Readme for schematics
    <XmlElement(Order:=2, ElementName:="LastValue")>
    <DataMember()>
    Public Property SerialisationLastValue As String
        Get
            ' The Numeric branch formats with ToWebsocketString, and the setter parses with
            ' _WebsocketCulture and NumberStyles.Float. Both directions must be changed together,
            ' or saved values no longer read back.
            Select Case valuetyp
                Case DataKonfigTyp._Bool
                    Return Me.lastvaluebool.ToString
                Case DataKonfigTyp._Integer
                    Return Me.lastvalueint.ToString()
                Case DataKonfigTyp._Numeric
                    Return Me.lastvaluenumeric.ToWebsocketString()
                Case DataKonfigTyp._String
                    Return Me.lastvaluetext
                Case DataKonfigTyp._XAML
                    Return Me.lastvaluetext
                Case Else
                    Return ""
            End Select
        End Get
        Set(value As String)
            ' Writes go through the typed property setters with notify left at True. Loading a
            ' value therefore also shifts the old value into beforelast, updates course, resets
            ' the fallback timer and raises events.
            Select Case valuetyp
                Case DataKonfigTyp._Bool
                    ' Passing a property ByRef makes VB copy it out and write the result back
                    ' through its setter after TryParse returns. A successful parse runs the
                    ' setter once. A failed parse writes 0 back, and the assignment below then
                    ' runs the setter a second time, leaving both the current and the before-last
                    ' field at 0.
                    If Not Integer.TryParse(value, Me.lastvaluebool) Then
                        Me.lastvaluebool = 0
                    End If
                Case DataKonfigTyp._Integer
                    ' Long.TryParse, as lastvalueint is a Long: "3000000000" is kept.
                    If Not Long.TryParse(value, Me.lastvalueint) Then
                        Me.lastvalueint = 0
                    End If
                Case DataKonfigTyp._Numeric
                    If Not Double.TryParse(value,
                                           Globalization.NumberStyles.Float,
                                           _WebsocketCulture,
                                           Me.lastvaluenumeric) Then
                        Me.lastvaluenumeric = 0
                    End If
                ' String and XAML share the single text field, so changing between these two types
                ' keeps the text.
                Case DataKonfigTyp._String
                    Me.lastvaluetext = value
                Case DataKonfigTyp._XAML
                    Me.lastvaluetext = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Last stored Value for the valuetyp
    ''' </summary>
    ''' <remarks>Always use with CultureInfo.InvariantCulture. For examples see: SerialisationLastValue</remarks>
    <XmlIgnore()>
    Public Property LastValue As String
        Get
            ' This has the same dispatch as SerialisationLastValue, except in the Numeric branch.
            Select Case valuetyp
                Case DataKonfigTyp._Bool
                    Return Me.lastvaluebool.ToString
                Case DataKonfigTyp._Integer
                    Return Me.lastvalueint.ToString()
                Case DataKonfigTyp._Numeric
                    ' This formats with Double.ToString() in the thread's current culture, not
                    ' with ToWebsocketString.
                    Return Me.lastvaluenumeric.ToString()
                Case DataKonfigTyp._String
                    Return Me.lastvaluetext
                Case DataKonfigTyp._XAML
                    Return Me.lastvaluetext
                Case Else
                    Return ""
            End Select
        End Get
        Set(value As String)
            Select Case valuetyp
                Case DataKonfigTyp._Bool
                    If Not Integer.TryParse(value, Me.lastvaluebool) Then
                        Me.lastvaluebool = 0
                    End If
                Case DataKonfigTyp._Integer
                    If Not Long.TryParse(value, Me.lastvalueint) Then
                        Me.lastvalueint = 0
                    End If
                Case DataKonfigTyp._Numeric
                    ' This parses with the same culture and style as SerialisationLastValue. Text
                    ' that fails to parse stores 0.
                    If Not Double.TryParse(value,
                                           Globalization.NumberStyles.Float,
                                           _WebsocketCulture,
                                           Me.lastvaluenumeric) Then
                        Me.lastvaluenumeric = 0
                    End If
                Case DataKonfigTyp._String
                    Me.lastvaluetext = value
                Case DataKonfigTyp._XAML
                    Me.lastvaluetext = value
            End Select

            ' The typed setter has just moved the old value into its beforelast field. These
            ' explicit notifications make bindings on the Before properties and on LastValue
            ' itself re-read.
            NotifyPropertyChanged("BeforeLastValue")
            NotifyPropertyChanged("BeforeDatum")
            NotifyPropertyChanged("LastValue")
        End Set
    End Property

    ''' <summary>
    ''' Last stored Value for the valuetyp
    ''' </summary>
    ''' <remarks>Parses immediatly with ToString /parse on numeric types. DO NOT USE This property in a getter in Loops --> EXTREMLY HIGH CPU USAGE (ToString!)</remarks>
    <XmlIgnore()>
    Public Property LastValueNoCulture As String
        Get
            ' The getter matches LastValue. Only the Numeric parse in the setter differs.
            Select Case valuetyp
                Case DataKonfigTyp._Bool
                    Return Me.lastvaluebool.ToString
                Case DataKonfigTyp._Integer
                    Return Me.lastvalueint.ToString()
                Case DataKonfigTyp._Numeric
                    Return Me.lastvaluenumeric.ToString()
                Case DataKonfigTyp._String
                    Return Me.lastvaluetext
                Case DataKonfigTyp._XAML
                    Return Me.lastvaluetext
                Case Else
                    Return ""
            End Select
        End Get
        Set(value As String)
            Select Case valuetyp
                Case DataKonfigTyp._Bool
                    If Not Integer.TryParse(value, Me.lastvaluebool) Then
                        Me.lastvaluebool = 0
                    End If
                Case DataKonfigTyp._Integer
                    If Not Long.TryParse(value, Me.lastvalueint) Then
                        Me.lastvalueint = 0
                    End If
                Case DataKonfigTyp._Numeric
                    ' Uses the Double.TryParse overload without a culture, so the text is read in
                    ' the current culture. This pairs with the current-culture ToString in the
                    ' getter.
                    If Not Double.TryParse(value, Me.lastvaluenumeric) Then
                        Me.lastvaluenumeric = 0
                    End If
                Case DataKonfigTyp._String
                    Me.lastvaluetext = value
                Case DataKonfigTyp._XAML
                    Me.lastvaluetext = value
            End Select

            ' Raised for the same reason as in LastValue, with this property's own name last.
            NotifyPropertyChanged("BeforeLastValue")
            NotifyPropertyChanged("BeforeDatum")
            NotifyPropertyChanged("LastValueNoCulture")
        End Set
    End Property

    ''' <summary>
    ''' Previous stored Value for the valuetyp. For changetracking and writing
    ''' </summary>
    <XmlIgnore()>
    Public Property BeforeLastValue As String
        Get
            ' Reads only the beforelast fields. A type without storage returns "".
            Select Case Me.valuetyp
                Case DataKonfigTyp._Bool
                    Return Me.beforelastvaluebool.ToString
                Case DataKonfigTyp._Integer
                    Return Me.beforelastvalueint.ToString()
                Case DataKonfigTyp._Numeric
                    Return Me.beforelastvaluenumeric.ToString()
                Case DataKonfigTyp._String
                    Return Me.beforelastvaluetext
                Case DataKonfigTyp._XAML
                    Return Me.beforelastvaluetext
                Case Else
                    Return ""
            End Select
        End Get
        Set(value As String)
            ' Each branch writes only the matching beforelast field through its property, with
            ' notify left True. The current value and course are untouched. The final notification
            ' raises BeforeLastValue.
            Select Case Me.valuetyp
                Case DataKonfigTyp._Integer
                    ' The TryParse target is written back through the property setter. On success
                    ' the string is assigned once more through implicit conversion. On failure the
                    ' field becomes 0.
                    If Long.TryParse(value, Me.beforelastvalueint) Then
                        Me.beforelastvalueint = value
                    Else
                        Me.beforelastvalueint = 0
                    End If
                Case DataKonfigTyp._Bool
                    If Integer.TryParse(value, Me.beforelastvaluebool) Then
                        Me.beforelastvaluebool = value
                    Else
                        Me.beforelastvaluebool = 0
                    End If
                Case DataKonfigTyp._Numeric
                    If Double.TryParse(value, Me.beforelastvaluenumeric) Then
                        Me.beforelastvaluenumeric = value
                    Else
                        Me.beforelastvaluenumeric = 0
                    End If
                Case DataKonfigTyp._String
                    Me.beforelastvaluetext = value
                Case DataKonfigTyp._XAML
                    Me.beforelastvaluetext = value
            End Select

            NotifyPropertyChanged()
        End Set
    End Property

#Region "lastvaluenumeric"
    ''' <summary>
    ''' notify and Nullval are indexer-style arguments. With Nullval Nothing the value is discarded
    ''' and only the notifications run. With notify False the value is stored, the before shift
    ''' happens and course is recomputed, but the timer is not reset and no value events are raised.
    ''' For example, dk.lastvaluenumeric(False) = 5 stores 5 silently, except that the course setter
    ''' still raises PropertyChanged for course.
    ''' </summary>
    Public Property lastvaluenumeric(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Double
        Get
            Return m_lastvaluenumeric
        End Get
        Set(ByVal value As Double)
            ' The steps run in order: store, then UpdateCourse, then timer, then events. Handlers
            ' of ValueChanged therefore already see the new value, the before value and course
            ' consistent with each other.
            If Not IsNothing(Nullval) Then
                m_beforelastvaluenumeric = m_lastvaluenumeric
                m_lastvaluenumeric = value
                UpdateCourse()
            End If
            If notify Then
                ' Runs before the events, so the fallback countdown starts from the moment this
                ' value was written.
                ResetTimerOnLastValueChanged()
                NotifyPropertyChanged()
                NotifyValueChanged()
            End If
        End Set
    End Property
    Private m_lastvaluenumeric As Double


#End Region

#Region "lastvaluebool"
    ''' <summary>
    ''' This follows the same store, course, timer and notify sequence as lastvaluenumeric, for the
    ''' Bool field, which holds an Integer.
    ''' </summary>
    Public Property lastvaluebool(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Integer
        Get
            Return m_lastvaluebool
        End Get
        Set(ByVal value As Integer)
            If Not IsNothing(Nullval) Then
                m_beforelastvaluebool = m_lastvaluebool
                m_lastvaluebool = value
                UpdateCourse()
            End If
            If notify Then
                ResetTimerOnLastValueChanged()
                NotifyPropertyChanged()
                NotifyValueChanged()
            End If
        End Set
    End Property
    Private m_lastvaluebool As Integer

#End Region

#Region "lastvalueint"
    ''' <summary>
    ''' This follows the same sequence as lastvaluenumeric, for the Long field.
    ''' </summary>
    Public Property lastvalueint(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Long
        Get
            Return m_lastvalueint
        End Get
        Set(ByVal value As Long)
            If Not IsNothing(Nullval) Then
                m_beforelastvalueint = m_lastvalueint
                m_lastvalueint = value
                UpdateCourse()
            End If
            If notify Then
                ResetTimerOnLastValueChanged()
                NotifyPropertyChanged()
                NotifyValueChanged()
            End If
        End Set
    End Property
    Private m_lastvalueint As Long

#End Region

#Region "lastvaluetext"
    ''' <summary>
    ''' This follows the same sequence as lastvaluenumeric. The text field is shared by the String
    ''' and XAML types.
    ''' </summary>
    Public Property lastvaluetext(Optional notify As Boolean = True, Optional Nullval As Object = 1) As String
        Get
            Return m_lastvaluetext
        End Get
        Set(ByVal value As String)
            If Not IsNothing(Nullval) Then
                m_beforelastvaluetext = m_lastvaluetext
                m_lastvaluetext = value
                UpdateCourse()
            End If
            If notify Then
                ResetTimerOnLastValueChanged()
                NotifyPropertyChanged()
                NotifyValueChanged()
            End If
        End Set

    End Property
    Private m_lastvaluetext As String = ""

#End Region

#Region "lastvalueupdate"
    ''' <summary>
    ''' The timestamp setter does not reset the fallback timer. It records history: the value pushed
    ''' is whatever LastValue returns at this moment, so callers must write the value first and the
    ''' timestamp second.
    ''' </summary>
    Public Property lastvalueupdate(Optional notify As Boolean = True, Optional Nullval As Object = 1) As DateTime
        Get
            Return m_lastvalueupdate
        End Get
        Set(ByVal value As DateTime)
            If Not IsNothing(Nullval) Then
                ' The stack's capacity is 0 until TimeperiodHistory sets it, and with 0 no history
                ' is recorded at all.
                If StackedLastValues._maxSize > 0 Then
                    ' A new timestamp adds a stack entry. The same timestamp again replaces the
                    ' top entry instead, so repeated writes within one timestamp keep a single
                    ' entry.
                    If m_lastvalueupdate <> value Then
                        PushToStackLastValues(Me.LastValue)
                    Else
                        StackedLastValues.OverrideLast(Me.LastValue)
                    End If
                End If
                ' The old timestamp becomes the before timestamp that BeforeDatum reads.
                m_beforelastvalueupdate = m_lastvalueupdate
                m_lastvalueupdate = value
            End If
            If notify Then
                NotifyPropertyChanged()
                NotifyValueChanged()
                ' Datum and BeforeDatum read the same two fields, so their bindings are refreshed
                ' explicitly.
                NotifyPropertyChanged("Datum")
                NotifyPropertyChanged("BeforeDatum")
            End If
        End Set
    End Property
    Private m_lastvalueupdate As DateTime

#End Region

#Region "beforelastvaluenumeric"
    <XmlIgnore()>
    Public Property beforelastvaluenumeric(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Double
        Get
            Return m_beforelastvaluenumeric
        End Get
        Set(ByVal value As Double)
            ' The before setters write only their own field. They do not touch the current value,
            ' course, the timer or the stack.
            If Not IsNothing(Nullval) Then
                m_beforelastvaluenumeric = value
            End If
            If notify Then NotifyPropertyChanged()
        End Set
    End Property
    <XmlIgnore()>
    Private m_beforelastvaluenumeric As Double

#End Region

#Region "beforelastvaluebool"
    <XmlIgnore()>
    Public Property beforelastvaluebool(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Integer
        Get
            Return m_beforelastvaluebool
        End Get
        Set(ByVal value As Integer)
            If Not IsNothing(Nullval) Then
                m_beforelastvaluebool = value
            End If
            If notify Then NotifyPropertyChanged()
        End Set
    End Property
    <XmlIgnore()>
    Private m_beforelastvaluebool As Integer

#End Region

#Region "beforelastvalueint"
    <XmlIgnore()>
    Public Property beforelastvalueint(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Long
        Get
            Return m_beforelastvalueint
        End Get
        Set(ByVal value As Long)
            If Not IsNothing(Nullval) Then
                m_beforelastvalueint = value
            End If
            If notify Then NotifyPropertyChanged()
        End Set
    End Property
    <XmlIgnore()>
    Private m_beforelastvalueint As Long

#End Region

#Region "beforelastvaluetext"
    <XmlIgnore()>
    Public Property beforelastvaluetext(Optional notify As Boolean = True, Optional Nullval As Object = 1) As String
        Get
            Return m_beforelastvaluetext
        End Get
        Set(ByVal value As String)
            If Not IsNothing(Nullval) Then
                m_beforelastvaluetext = value
            End If
            If notify Then NotifyPropertyChanged()
        End Set
    End Property
    <XmlIgnore()>
    Private m_beforelastvaluetext As String

#End Region

#Region "beforelastvalueupdate"
    <XmlIgnore()>
    Public Property beforelastvalueupdate(Optional notify As Boolean = True, Optional Nullval As Object = 1) As DateTime
        Get
            Return m_beforelastvalueupdate
        End Get
        Set(ByVal value As DateTime)
            If Not IsNothing(Nullval) Then
                m_beforelastvalueupdate = value
            End If
            If notify Then NotifyPropertyChanged()
        End Set
    End Property
    <XmlIgnore()>
    Private m_beforelastvalueupdate As DateTime

#End Region

    ''' <summary>
    ''' Callen
    ''' </summary>
    ''' <remarks>Called from all Setters. Reset running timer or stop it if value changed does not differ from Fallbackwert.</remarks>
    Private SyncObjResetTimerOnLastValue As New Object
    ''' <summary>
    ''' Reads LastValue after the new value has been stored. A value that parses as a number equal
    ''' to FallBackWert stops the countdown. Anything else, including text that does not parse,
    ''' restarts it. For example, with FallBackWert 0, writing 0 stops the timer and writing 5
    ''' restarts it. Nothing happens until _fallbackallowed has been set by FallBackZeit.
    ''' </summary>
    Private Sub ResetTimerOnLastValueChanged()
        If _fallbackallowed Then
            ' The lock keeps the compare and the stop or restart together when values are written
            ' from several threads.
            SyncLock SyncObjResetTimerOnLastValue
                Dim lastValueNumber As Double
                If Not Double.TryParse(Me.LastValue, lastValueNumber) OrElse lastValueNumber <> Me.FallBackWert Then
                    FallBackTimerRestart()
                Else
                    FallBackTimerStop()
                End If
            End SyncLock
        End If
    End Sub


#Region "Median"
    <XmlElement(Order:=27)>
    <ShallowEqualProperty(True)>
    <DataMember>
    Public Property Median As Double
        Get
            ' Every read recomputes the value from the stack for numeric types. It also rebuilds
            ' StringOfLastValues, which is why Order 27 is read before Order 28 when serializing.
            ' For String, XAML and _nix the stored value is returned unchanged.
            CalcMedian()
            Return m_Median
        End Get
        Set(ByVal value As Double)
            m_Median = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Median As Double = 0

    <XmlElement(Order:=28)>
    <ShallowEqualProperty(True)>
    <DataMember>
    Public Property StringOfLastValues As String
        Get
            Return m_StringOfLastValues
        End Get
        Set(value As String)
            ' CalcMedian overwrites the backing field directly without notification, so a value
            ' set here lasts only until the next Median read.
            m_StringOfLastValues = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim m_StringOfLastValues As String = ""

#End Region

#Region "course"
    ''' <summary>
    ''' Sets course to 1 when the value rose, to -1 when it fell and to 0 when it is unchanged,
    ''' comparing the current and before fields. For example, before 3 and last 5 gives 1. Text
    ''' types only report 0 for equal and 1 for different, never -1. Exceptions are swallowed,
    ''' leaving course as it was.
    ''' </summary>
    Private Sub UpdateCourse()
        Try
            Select Case Me.m_valuetyp
                Case DataKonfigTyp._Bool
                    If Me.m_lastvaluebool = Me.m_beforelastvaluebool Then
                        Me.course = 0
                    ElseIf Me.m_lastvaluebool > Me.m_beforelastvaluebool Then
                        Me.course = 1
                    Else
                        Me.course = -1
                    End If
                Case DataKonfigTyp._Integer
                    If Me.m_lastvalueint = Me.m_beforelastvalueint Then
                        Me.course = 0
                    ElseIf Me.m_lastvalueint > Me.m_beforelastvalueint Then
                        Me.course = 1
                    Else
                        Me.course = -1
                    End If
                Case DataKonfigTyp._Numeric
                    If Me.m_lastvaluenumeric = Me.m_beforelastvaluenumeric Then
                        Me.course = 0
                    ElseIf Me.m_lastvaluenumeric > Me.m_beforelastvaluenumeric Then
                        Me.course = 1
                    Else
                        Me.course = -1
                    End If
                ' Text cannot be ordered here, so any difference counts as 1.
                Case DataKonfigTyp._String
                    If Me.m_lastvaluetext = Me.m_beforelastvaluetext Then
                        Me.course = 0
                    ElseIf Me.m_lastvaluetext <> Me.m_beforelastvaluetext Then
                        Me.course = 1
                    End If
                Case DataKonfigTyp._XAML
                    If Me.m_lastvaluetext = Me.m_beforelastvaluetext Then
                        Me.course = 0
                    ElseIf Me.m_lastvaluetext <> Me.m_beforelastvaluetext Then
                        Me.course = 1
                    End If
                ' The types without storage are not listed, so their course keeps its previous
                ' value.
                Case DataKonfigTyp._nix
                    Me.course = 0
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' course is neither XmlElement nor DataMember, so it is rebuilt only by UpdateCourse and never
    ''' loaded.
    ''' </summary>
    <XmlIgnore()>
    Public Property course As Integer
        Get
            Return m_course
        End Get
        Set(value As Integer)
            m_course = value
            NotifyPropertyChanged()
        End Set
    End Property
    <XmlIgnore()>
    Dim m_course As Integer
#End Region

#Region "Timestuff"
    ' Id est the Timestamp of the last valueupdate 
    <XmlElement(Order:=9)>
    <DataMember>
    Public Property Datum As Date
        Get
            Return m_lastvalueupdate
        End Get
        Set(value As Date)
            ' This shares m_lastvalueupdate with lastvalueupdate but skips the stack push and the
            ' before shift. Loading a saved timestamp therefore adds no history entry and raises
            ' only Datum.
            m_lastvalueupdate = value
            NotifyPropertyChanged()
        End Set
    End Property

    ' Id est the time of the before last valueupdate
    <XmlIgnore()>
    Public Property BeforeDatum As Date
        Get
            Return m_beforelastvalueupdate
        End Get
        Set(value As Date)
            ' This shares m_beforelastvalueupdate with beforelastvalueupdate and raises only
            ' BeforeDatum.
            m_beforelastvalueupdate = value
            NotifyPropertyChanged()
        End Set
    End Property
#End Region

    <XmlElement(Order:=10)>
    <ShallowEqualProperty(True)>
    <DataMember>
    Public Property istOnline As Long
        Get
            Return m_istOnline
        End Get
        Set(value As Long)
            m_istOnline = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_istOnline As Long

    <XmlElement(Order:=11)>
    <ShallowEqualProperty(True)>
    <DataMember>
    Public Property backup As Long
        Get
            Return m_backup
        End Get
        Set(value As Long)
            m_backup = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_backup As Long

    <XmlElement(Order:=12)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._timeperiod, "timePeriod")>
    Public Property timePeriod As Integer
        Get
            Return m_timePeriod
        End Get
        Set(value As Integer)
            m_timePeriod = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_timePeriod As Integer

    <XmlElement(Order:=13)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._history, "history")>
    Public Property history As Integer
        Get
            Return m_history
        End Get
        Set(value As Integer)
            m_history = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_history As Integer

    <XmlElement(Order:=25)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._maxhistorycount, "MaxHistoryCount")>
    Public Property MaxHistoryCount As Long
        Get
            Return m_maxHistoryCount
        End Get
        Set(value As Long)
            m_maxHistoryCount = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_maxHistoryCount As Long

    <XmlElement(Order:=14)>
    <ShallowEqualProperty(True)>
    <DataMember>
    Public Property Uebertragung As Integer
        Get
            Return m_Uebertragung
        End Get
        Set(value As Integer)
            m_Uebertragung = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Uebertragung As Integer = 1

    <XmlElement(Order:=15)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._filterout, "FilterOUT")>
    Public Property FilterOUT As Integer
        Get
            Return m_FilterOUT
        End Get
        Set(value As Integer)
            m_FilterOUT = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_FilterOUT As Integer

    <XmlElement(Order:=16)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._onlyonchange, "onlyOnChange")>
    Public Property onlyOnChange As Integer
        Get
            Return m_onlyOnChange
        End Get
        Set(value As Integer)
            m_onlyOnChange = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_onlyOnChange As Integer

    <XmlElement(Order:=17)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._time2change, "time2change")>
    Public Property time2change As Integer
        Get
            Return m_time2change
        End Get
        Set(value As Integer)
            m_time2change = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_time2change As Integer

    <XmlElement(Order:=18)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._onlyonchangelevel, "onlyOnChangeLevel")>
    Public Property onlyOnChangeLevel As Double
        Get
            Return m_onlyOnChangeLevel
        End Get
        Set(value As Double)
            m_onlyOnChangeLevel = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_onlyOnChangeLevel As Double

    <XmlElement(Order:=19)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._minvalue, "minValue")>
    Public Property minValue As Double
        Get
            Return m_minValue
        End Get
        Set(value As Double)
            m_minValue = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_minValue As Double

    <XmlElement(Order:=20)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._maxvalue, "maxValue")>
    Public Property maxValue As Double
        Get
            Return m_maxValue
        End Get
        Set(value As Double)
            m_maxValue = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_maxValue As Double

    <XmlElement(Order:=21)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._valuechangetimerange, "valueChangeTimeRange")>
    Public Property valueChangeTimeRange As Double
        Get
            Return m_valueChangeTimeRange
        End Get
        Set(value As Double)
            m_valueChangeTimeRange = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_valueChangeTimeRange As Double

    <XmlElement(Order:=22)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._valuechangerange, "valueChangeRange")>
    Public Property valueChangeRange As Double
        Get
            Return m_valueChangeRange
        End Get
        Set(value As Double)
            m_valueChangeRange = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_valueChangeRange As Double

    <XmlElement(Order:=23)>
    <ShallowEqualProperty(True)>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._ignorevalues, "ignorevalues")>
    <DataMember>
    Public Property IgnoreValuesString As String
        Get
            Return Me.m_IgnoreValuesString
        End Get
        Set(value As String)
            ' Null is ignored and the previous string and list are kept.
            If value Is Nothing Then Exit Property
            If value IsNot Nothing Then
                Me.m_IgnoreValuesString = value
                ' The split drops empty entries, so "a||b|" becomes the two entries a and b. A new
                ' collection instance replaces the old one, so code holding the old reference sees
                ' no further updates.
                Me.m_IgnoreValuesList = New ObservableCollection(Of String)(
                    Me.m_IgnoreValuesString.Split({"|"}, StringSplitOptions.RemoveEmptyEntries))

                NotifyPropertyChanged()
            End If
        End Set
    End Property
    Private m_IgnoreValuesString As String = ""
    <XmlIgnore()>
    Public m_IgnoreValuesList As ObservableCollection(Of String) = New ObservableCollection(Of String)

    <XmlElement(Order:=24)>
    <ShallowEqualProperty(True)>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._routertargetnetwork, "routertargetnetwork")>
    <DataMember>
    Public Property TargetNetworksString As String
        Get
            Return Me.m_TargetNetworksString
        End Get
        Set(value As String)
            ' Null is ignored. Otherwise the list is rebuilt the same way as the ignore list,
            ' splitting on "|" and dropping empty entries.
            If value Is Nothing Then Exit Property
            m_TargetNetworksString = value
            Me.ListOfTargetNetworks = Me.m_TargetNetworksString.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries).ToList
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_TargetNetworksString As String = ""
    <XmlIgnore()>
    Public ListOfTargetNetworks As New List(Of String)

    <XmlElement(Order:=26)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._revisionssicher, "Revisionssicher")>
    Public Property Revisionssicher As Integer
        Get
            Return m_Revisionssicher
        End Get
        Set(value As Integer)
            m_Revisionssicher = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Revisionssicher As Integer = 0

    <XmlElement(Order:=29)>
    <DataMember>
    Public ReadOnly Property TimeperiodMaxValue As Double
        Get
            ' Starts at Double.MinValue so that any parsed entry replaces it. Entries are parsed
            ' in the current culture, which matches LastValue's current-culture formatting of
            ' Numeric values. For example, entries 3, 7 and 5 give 7.
            Dim myResult As Double = Double.MinValue

            ' An entry that does not parse ends the loop, and the maximum found so far is kept.
            Try
                ' Alle Einträge im Stack durchlaufen
                For Each itm In Me.StackedLastValues
                    ' Des höchste einsetzen, wenn Stack-Eintrag > Result
                    If myResult < Double.Parse(itm) Then myResult = Double.Parse(itm)
                Next
            Catch ex As Exception

            End Try

            ' An empty stack leaves the sentinel in place, which is reported as 0.
            If myResult = Double.MinValue Then myResult = 0
            Return myResult
        End Get
    End Property

    <XmlElement(Order:=30)>
    <DataMember>
    Public ReadOnly Property TimeperiodMinValue As Double
        Get
            ' This mirrors TimeperiodMaxValue with Double.MaxValue as the starting point. Entries
            ' 3, 7 and 5 give 3, and an empty stack gives 0.
            Dim myResult As Double = Double.MaxValue

            Try
                ' Alle Einträge im Stack durchlaufen
                For Each itm In Me.StackedLastValues
                    ' Des niedrigste einsetzen, wenn Stack-Eintrag < Result
                    If myResult > Double.Parse(itm) Then myResult = Double.Parse(itm)

                Next
            Catch ex As Exception

            End Try

            If myResult = Double.MaxValue Then myResult = 0
            Return myResult
        End Get
    End Property

    ' Value after which historydata is difference to value + onlyonchange for history true
    ' Else lastvalue is deleted (last values are kept in stack for minmax calculation)
    <XmlElement(Order:=31)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._timeperiodhistory, "TimeperiodHistory")>
    Public Property TimeperiodHistory() As Integer
        Get
            Return m_TimeperiodHistory
        End Get
        Set(ByVal value As Integer)
            m_TimeperiodHistory = value
            ' The value is handed to the stack as its size. With 0, lastvalueupdate records
            ' nothing, and the min, max and average properties fall back to 0.
            StackedLastValues.Resetmaxsize(value)
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_TimeperiodHistory As Integer = 0


#Region "Fallback"

    ''' <summary>
    ''' Builds a fresh list from the stored string on every call, independent of
    ''' ListOfTargetNetworks, so changing the returned list affects neither.
    ''' </summary>
    Public Function GetTargetNetworksAsList() As List(Of String)
        Dim mylist As New List(Of String)
        Try
            mylist = Me.m_TargetNetworksString.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries).ToList
        Catch ex As Exception

        End Try
        Return mylist
    End Function

    <XmlElement(Order:=32)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._fallbackwert, "FallBackWert")>
    Public Property FallBackWert As Double
        Get
            Return _FallBackWert
        End Get
        Set(value As Double)
            ' Setting this alone does not touch the timer. The new value is only compared on the
            ' next value write or the next FallBackZeit set.
            _FallBackWert = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _FallBackWert As Double

    <XmlElement(Order:=33)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._fallbackzeit, "FallBackZeit")>
    Public Property FallBackZeit As Long
        Get
            Return _FallBackZeit
        End Get
        Set(value As Long)
            _FallBackZeit = value
            ' _FallBackWert is a Double, so the IsNothing test always passes and only FallBackZeit
            ' > 0 decides. A value of 0 or less leaves the timer and _fallbackallowed as they
            ' were.
            If Not IsNothing(_FallBackWert) AndAlso _FallBackZeit > 0 Then
                If IsNothing(FallBackTimer) Then
                    Me.FallBackTimer = New Timers.Timer
                Else
                    FallBackTimerStop()
                End If
                ' The time is held in seconds, so 30 gives an interval of 30000 ms.
                Me.FallBackTimer.Interval = _FallBackZeit * 1000         ' in Sekunden
                _fallbackallowed = True
                ' Removing the handler before adding it means repeated sets of FallBackZeit leave
                ' exactly one Elapsed handler attached.
                RemoveHandler Me.FallBackTimer.Elapsed, AddressOf Me.FallBackTimer_Elapsed
                AddHandler Me.FallBackTimer.Elapsed, AddressOf Me.FallBackTimer_Elapsed

                ' Starts the countdown right away, unless the current value already equals
                ' FallBackWert.
                ResetTimerOnLastValueChanged()
            End If
            NotifyPropertyChanged()
        End Set
    End Property
    Private _FallBackZeit As Long
    ''' <summary>
    ''' Becomes True once FallBackZeit has been set above 0, and no shown code resets it. It gates
    ''' ResetTimerOnLastValueChanged.
    ''' </summary>
    <XmlIgnore()>
    Public _fallbackallowed As Boolean = False

    <XmlElement(Order:=34)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._initwertverwenden, "InitWertVerwenden")>
    Public Property InitWertVerwenden As Boolean
        Get
            Return _InitWertVerwenden
        End Get
        Set(value As Boolean)
            _InitWertVerwenden = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _InitWertVerwenden As Boolean

    <XmlElement(Order:=35)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._initwert, "InitWert")>
    Public Property InitWert As Double
        Get
            Return _InitWert
        End Get
        Set(value As Double)
            _InitWert = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _InitWert As Double

    ' Wenn Checked, wird die Variable in Neustart der Anwendung auf null gesetzt
    <XmlElement(Order:=36)>
    <ShallowEqualProperty(True)>
    <DataMember>
    <clsAttDKPropType(clsDataKonfig.enumDKProperties._viewervariable, "ViewerVariable")>
    Public Property ViewerVariable As Boolean
        Get
            Return _ViewerVariable
        End Get
        Set(value As Boolean)
            _ViewerVariable = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _ViewerVariable As Boolean

    ''' <summary>
    ''' A System.Timers.Timer defaults to AutoReset, so stopping it first makes the event fire once
    ''' per countdown. The next value write restarts the countdown.
    ''' </summary>
    Private Sub FallBackTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        Me.FallBackTimerStop()
        RaiseEvent FallBackHit(Me)
    End Sub

    ''' <summary>
    ''' Serializes stop and start calls across threads, because the timer thread and value writers
    ''' can call them at the same time.
    ''' </summary>
    Private FallBackTimerLockObject = New Object
    Private Sub FallBackTimerStop()
        SyncLock FallBackTimerLockObject
            Me.FallBackTimer.Stop()
        End SyncLock
    End Sub

    Private Sub FallBackTimerStart()
        SyncLock FallBackTimerLockObject
            Me.FallBackTimer.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stopping before starting resets the countdown to the full interval instead of continuing the
    ''' running one.
    ''' </summary>
    Private Sub FallBackTimerRestart()
        SyncLock FallBackTimerLockObject
            Me.FallBackTimer.Stop()
            Me.FallBackTimer.Start()
        End SyncLock
    End Sub

#End Region

    ''' <summary>
    ''' Needed to store multiple values. Otherwise WayTooMany lastvalue... Properties. If connected, read and written by server
    ''' </summary>
    <XmlIgnore()>
    Public WriteCheckList_Bool As List(Of DelegateCheckNoType) = Nothing
    <XmlIgnore()>
    Public WriteCheckList_Numeric As List(Of DelegateCheckNoType) = Nothing
    <XmlIgnore()>
    Public WriteCheckList_Integer As List(Of DelegateCheckNoType) = Nothing
    <XmlIgnore()>
    Public WriteCheckList_String As List(Of DelegateCheckNoType) = Nothing
    <XmlIgnore()>
    Public WriteCheckList_Blob As List(Of DelegateCheckNoType) = Nothing

    ''' <summary>
    ''' Both parameters are ByRef, so a check may replace the instance or the input it was given.
    ''' The Boolean result reports the outcome of the check.
    ''' </summary>
    Public Delegate Function DelegateCheckNoType(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean

#Region "LastValue by Type"
    <XmlIgnore()>
    Public Property LastValue2Double As Double
        Get
            ' Bool and Integer are widened to Double. Text counts only if IsNumeric accepts it,
            ' and otherwise gives 0. Any exception also gives 0.
            Try
                Select Case Me.m_valuetyp
                    Case DataKonfigTyp._Bool
                        Return Me.m_lastvaluebool
                    Case DataKonfigTyp._Integer
                        Return Me.m_lastvalueint
                    Case DataKonfigTyp._Numeric
                        Return Me.m_lastvaluenumeric
                    Case DataKonfigTyp._String, DataKonfigTyp._XAML
                        If IsNumeric(Me.m_lastvaluetext) Then Return CDbl(Me.m_lastvaluetext)
                        Return 0
                    Case Else
                        Return 0
                End Select
            Catch ex As Exception
                Return 0
            End Try
        End Get
        Set(value As Double)
            ' This writes the backing fields directly. There is no before shift, no course update,
            ' no timer reset and no ValueChanged, only PropertyChanged for this property.
            Select Case Me.m_valuetyp
                Case DataKonfigTyp._Bool
                    Dim myBool As Integer = Nothing
                    ' The Double is turned into a string for TryParse. A value of 1.0 becomes "1"
                    ' and is stored, while 2.5 fails for Bool and Integer and leaves the field
                    ' unchanged.
                    If Integer.TryParse(value, myBool) Then Me.m_lastvaluebool = myBool
                Case DataKonfigTyp._Integer
                    Dim myInt As Long = Nothing
                    If Long.TryParse(value, myInt) Then Me.m_lastvalueint = myInt
                Case DataKonfigTyp._Numeric
                    Me.m_lastvaluenumeric = value
                Case DataKonfigTyp._String
                    Me.m_lastvaluetext = value.ToString
                Case DataKonfigTyp._XAML
                    Me.m_lastvaluetext = value.ToString
            End Select

            NotifyPropertyChanged()
        End Set
    End Property
#End Region

#Region "static"

    ''' <summary>
    ''' Truncates the date in place to the start of the period chosen by timePeriod. For example,
    ''' 10:37:52 becomes 10:30:00 with 1 and 10:35:00 with 8. Every branch builds a new Date, which
    ''' drops milliseconds and sets Kind to Unspecified. Codes outside 1 to 8 leave the date as it
    ''' is.
    ''' </summary>
    Public Shared Sub CutDate(timePeriod As Integer, ByRef _Datum As Date)
        Select Case timePeriod
            Case 1 ' 15 Minuten
                Select Case _Datum.Minute
                    Case 0 To 14
                        _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 0, 0)
                    Case 15 To 29
                        _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 15, 0)
                    Case 30 To 44
                        _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 30, 0)
                    Case 45 To 59
                        _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 45, 0)
                End Select
            Case 2 ' Stunde
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 0, 0)
            Case 3 ' Tag
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day)
            Case 4 ' Monat
                _Datum = New Date(_Datum.Year, _Datum.Month, 1)
            Case 5 ' Jahr
                _Datum = New Date(_Datum.Year, 1, 1)
            Case 6 ' Minute
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, _Datum.Minute, 0)
            Case 7 ' Sekunde
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, _Datum.Minute, _Datum.Second)
            Case 8 ' 5 Minuten
                ' Integer division rounds down to a multiple of five: 37 \ 5 = 7, and 7 * 5 = 35.
                Dim myMinute5 = (_Datum.Minute \ 5) * 5
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, myMinute5, 0)
            Case Else
                _Datum = _Datum
        End Select
    End Sub

    ''' <summary>
    ''' Truncates the stored timestamp according to this instance's timePeriod, without raising any
    ''' notification.
    ''' </summary>
    Public Sub CutDate()
        CutDate(timePeriod, m_lastvalueupdate)
    End Sub

    ''' <summary>
    ''' A lazily built cache, shared by all instances, that maps each key to the property carrying
    ''' its attribute. It stays Nothing until the first lookup.
    ''' </summary>
    Private Shared InfoClsAttDKPropType As Dictionary(Of enumDKProperties, PropertyInfo) = Nothing

#End Region

#Region "Methods"

    ''' <summary>
    ''' Berechnet den Median der Werte im Stack 
    ''' </summary>
    ''' <remarks>Bei Char-Werten oder Exceptions wird der Wert aktualisiert.</remarks>
    Public Sub CalcMedian()
        ' Computes the arithmetic mean of the stack and a "|" list of its entries. For example, 2,
        ' 4 and 9 give 15 / 3 = 5 and the string "2|4|9|", with a trailing separator.
        Try
            ' Text types and _nix are skipped, so their stored Median and string remain as they
            ' were.
            If Me.valuetyp = DataKonfigTyp._String OrElse
                    Me.valuetyp = DataKonfigTyp._XAML OrElse
                    Me.valuetyp = DataKonfigTyp._nix Then Exit Sub
            Dim zähler As Integer = Me.StackedLastValues.Count
            ' Works on a copy, so pushes made meanwhile do not disturb the enumeration.
            Dim myList As List(Of Object) = Me.StackedLastValues.ReturnCopyedList
            Dim currentsum As Double = 0
            m_StringOfLastValues = ""

            For Each itm In myList
                m_StringOfLastValues &= itm.ToString & "|"
                currentsum += Double.Parse(itm)
            Next

            ' An empty stack leaves the sum at 0, and that becomes the result.
            If zähler > 0 Then
                m_Median = currentsum / zähler
            Else
                m_Median = currentsum
            End If
        Catch ex As Exception
            ' A parse failure is logged. m_Median then keeps its previous value, and the string
            ' holds only the entries read before the failure.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the last stored value to a stack and updates it (when the value changes).
    ''' </summary>
    ''' <remarks>Needed for revisionssicher values and calculating median</remarks>
    <XmlIgnore()>
    Private StackedLastValues As New LimitedSizeStack(Of Object)(0)
    ''' <summary>
    ''' Push errors are logged and not rethrown, so a failed push does not stop the timestamp
    ''' setter.
    ''' </summary>
    Private Sub PushToStackLastValues(myValue As Object)
        Try
            ' Nur Wert speichern, wenn er sich vom letzten unterscheidet 
            ' Wird in Setter durchgeführt
            Me.StackedLastValues.Push(myValue)

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Returns the PropertyInfo of the public property marked with the given key, or Nothing for
    ''' _unknown or any key that no property carries.
    ''' </summary>
    Public Shared Function GetAttDKPropTypeInfo(infoToFind As enumDKProperties) As PropertyInfo

        Dim info As PropertyInfo = Nothing
        Try
            If InfoClsAttDKPropType Is Nothing Then
                Dim myInfo = GetType(clsDataKonfig).GetProperties
                ' ToDictionary throws if two properties carry the same key. The error is then
                ' logged, Nothing is returned, and the cache stays Nothing, so every later call
                ' tries again.
                InfoClsAttDKPropType = myInfo.
                    Where(Function(x) Attribute.IsDefined(x, GetType(clsAttDKPropType))).
                    ToDictionary(Function(x) DirectCast(x.GetCustomAttributes(GetType(clsAttDKPropType), True)?(0), clsAttDKPropType)._MyType, Function(y) y)


            End If
            If InfoClsAttDKPropType IsNot Nothing AndAlso InfoClsAttDKPropType.ContainsKey(infoToFind) Then
                info = InfoClsAttDKPropType(infoToFind)
            End If
        Catch ex As Exception
            LogError(ex, True)
            info = Nothing
        End Try

        Return info

    End Function

    ''' <summary>
    ''' Keys for the clsAttDKPropType attributes above. _unknown is on no property, so looking it up
    ''' returns Nothing.
    ''' </summary>
    Public Enum enumDKProperties
        _unknown = 0
        _bez = 1
        _dezimalen = 2
        _einheit = 3
        _valuetyp = 4
        _timeperiod = 5
        _history = 6
        _filterout = 7
        _onlyonchange = 8
        _time2change = 9
        _onlyonchangelevel = 10
        _minvalue = 11
        _maxvalue = 12
        _valuechangerange = 13
        _valuechangetimerange = 14
        _ignorevalues = 15
        _routertargetnetwork = 16
        _maxhistorycount = 17
        _revisionssicher = 18
        _timeperiodhistory = 19
        _fallbackwert = 20
        _fallbackzeit = 21
        _initwertverwenden = 22
        _initwert = 23
        _viewervariable = 24
    End Enum

End Class
