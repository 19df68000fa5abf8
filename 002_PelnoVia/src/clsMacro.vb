' Holds one runtime macro: persisted settings (name, template reference, active flag, macro text,
' 10 parameter names, 25 string, 10 numeric and 10 integer parameters) plus runtime-only state
' marked XmlIgnore, which XmlSerializer skips. Each notifying setter goes through
' NotifyPropertyChanged, so bound views refresh on edits, while HasUnsavedChanges is a separate
' dirty flag that no setter here touches. For IDevOpsChangeable, sName is the identifier,
' comparison is handed to ShallowCompareHelper, and the save category is fixed to Macros.
' RaiseMacroEvent has the shape of a PropertyChangedEventHandler and turns a clsDataKonfig
' property change into a MacroEvent that carries this macro and the config's name. The parameter
' names can also be read and written by index 1 to 10 through GetParamValue and SetParamValue.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports CommunityToolkit.Mvvm.Input ' Für RelayCommand (vom MVVM-Toolkit)
Imports Newtonsoft.Json
Imports OneOf

Imports PelnoVia.Utils
Imports Microsoft.VisualBasic.CompilerServices
Imports CryptoLib.CryptoBase.clsCryptHelper

''' <summary>
''' Beschreibt einen Laufzeit Macro
''' </summary>
<DebuggerDisplay("{sName}, template: {refMacroVorlage}")>
Public Class clsMacro
	Implements INotifyPropertyChanged
	Implements IDevOpsChangeable(Of clsMacro)
	Implements ISavable
	Implements IParamName
	''' <summary>
	''' Raised by NotifyPropertyChanged; most setters pass no name, which under the
	''' INotifyPropertyChanged convention tells listeners that all properties may have changed, so
	''' any single edit refreshes every binding.
	''' </summary>
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


	''' <summary>
	''' The identifier is simply the macro name, so a rename through sName or SetIdentifier changes
	''' what this returns.
	''' </summary>
	Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsMacro).GetIdentifier
		Return sName
	End Function

	Public Sub SetIdentifier(ParamArray identifierValues As String()) Implements IDevOpsChangeable(Of clsMacro).SetIdentifier
		' A Nothing or empty array leaves the name untouched; only the first value is used, and
		' any further values are ignored. The assignment goes through the sName setter, so
		' PropertyChanged fires.
		If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub
		sName = identifierValues(0)
	End Sub

	Public Function ShallowEquals(other As clsMacro) As OneOf(Of Global.OneOf.Types.True, UnequalPropertyValueInfo) _
		Implements IDevOpsChangeable(Of clsMacro).ShallowEquals

		' Delegates with this instance and other; the result is either the True marker or an
		' UnequalPropertyValueInfo. The persisted settings carry ShallowEqualPropertyAttribute,
		' while ID, sName, HasUnsavedChanges and the XmlIgnore members carry none.
		Return ShallowCompareHelper.AreShallowEqual(Of clsMacro)(Me, other)
	End Function

	Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsMacro).GetDevOpsSaveType
		' Constant: every macro reports the Macros save category whatever its state.
		Return DevOpsSaveType.Macros
	End Function

	''' <summary>
	''' Dirty flag for ISavable; no other setter in this class sets it, so code that edits a macro
	''' must set it explicitly and clear it after saving.
	''' </summary>
	Private m_HasUnsavedChanges As Boolean

	Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
		Set(value As Boolean)
			m_HasUnsavedChanges = value
			' Unlike the other setters, this passes its own name, so listeners can tell the dirty
			' flag apart from data changes; it notifies even when the value is unchanged.
			NotifyPropertyChanged(NameOf(HasUnsavedChanges))
		End Set
		Get
			Return m_HasUnsavedChanges
		End Get
	End Property


	''' <summary>
	''' With no argument the event carries a null property name. No old and new values are compared,
	''' so assigning the same value still raises the event.
	''' </summary>
	Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
	End Sub


	''' <summary>
	''' Payload of MacroEvent: RaiseMacroEvent fills MySelf with the macro that fired and Trigger
	''' with the sName of the clsDataKonfig that caused it.
	''' </summary>
	Public Class MyMacroEventArgs
		Inherits EventArgs
		Public Property MySelf As clsMacro
		Public Property Trigger As String
	End Class

	Public Event MacroEvent As EventHandler(Of MyMacroEventArgs)
	Public Sub TriggerMacroEvent(ByVal ev As MyMacroEventArgs)
		' The sender is Nothing, so handlers must take the macro from e.MySelf; with no
		' subscribers RaiseEvent does nothing.
		RaiseEvent MacroEvent(Nothing, ev)
	End Sub

	''' <summary>
	''' Its signature matches PropertyChangedEventHandler, so it can be attached to a
	''' clsDataKonfig's PropertyChanged. Because e is ignored, a change to any property of the
	''' sender fires the macro event.
	''' </summary>
	Public Sub RaiseMacroEvent(sender As Object, e As PropertyChangedEventArgs)

		' The Try covers the cast and the handlers alike: a sender that is not a clsDataKonfig
		' throws InvalidCastException, a Nothing sender fails on .sName, and exceptions from
		' MacroEvent handlers land here too. All are logged instead of reaching the code that
		' raised PropertyChanged.
		Try

			TriggerMacroEvent(New MyMacroEventArgs() With {
				.MySelf = Me,
				.Trigger = CType(sender, clsDataKonfig).sName
			})
		Catch ex As Exception
			LogError(ex, True)
		End Try
	End Sub

	''' <summary>
	''' Runtime-only; after deserialization it is Nothing until assigned.
	''' </summary>
	<XmlIgnore()>
	Public MacroAssembly As Type

	''' <summary>
	''' A fresh collection per instance, empty after loading; adds and removes are reported through
	''' its own CollectionChanged, not through this class's PropertyChanged.
	''' </summary>
	<XmlIgnore()>
	Public UsedInputAndTriggerDKs As New ObservableCollection(Of clsIODKMetaData)

	<XmlIgnore()>
	Public UsedOutputDKs As New ObservableCollection(Of clsIODKMetaData)

	''' <summary>
	''' The setter replaces the whole collection and notifies, so bindings reattach to the new
	''' instance; messages added to the existing collection are reported only through its
	''' CollectionChanged.
	''' </summary>
	Private m_Fehler As ObservableCollection(Of String) = New ObservableCollection(Of String)
	''' <summary>
	''' Beinhaltet alle Fehlermeldungen, die dieser Macro werfen kann
	''' </summary>
	''' <remarks>Wird nicht in der Datenbank gespeichert, wird zur Laufzeit gefüllt</remarks>
	<XmlIgnore()>
	Public Property Fehler As ObservableCollection(Of String)
		Get
			Return m_Fehler
		End Get
		Set(value As ObservableCollection(Of String))
			m_Fehler = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' "0" is the value until the GUI assigns one; this class stores it as text and never parses
	''' it.
	''' </summary>
	Private m_FehlerFarbe As String = "0"
	''' <summary>
	''' Farbe für Log Datei. Siehe Tabelle LogCodes
	''' </summary>
	''' <remarks>Von der GUI Gesetzt</remarks>
	<XmlIgnore()>
	Public Property FehlerFarbe As String
		Get
			Return m_FehlerFarbe
		End Get
		Set(value As String)
			m_FehlerFarbe = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' Default Konstruktor
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' The ID setter raises no PropertyChanged, and ID carries no comparison attribute, so a view
	''' bound to ID does not refresh when it changes.
	''' </summary>
	Private m_ID As Long
	Public Property ID As Long
		Get
			Return m_ID
		End Get
		Set(ByVal value As Long)
			m_ID = value
		End Set
	End Property

	''' <summary>
	''' Starts as "" rather than Nothing, so GetIdentifier returns "" for a new macro; the setter
	''' does no validation.
	''' </summary>
	Private m_sName As String = ""
	''' <summary>
	''' Name des Macros
	''' </summary>
	Public Property sName As String
		Get
			Return m_sName
		End Get
		Set(value As String)
			m_sName = value
			NotifyPropertyChanged()
		End Set
	End Property


	''' <summary>
	''' Together with istAktiv and MacroText, this is one of the three properties that pass
	''' checkForEqual True to the comparison attribute.
	''' </summary>
	Private m_refMacroVorlage As String = ""
	''' <summary>
	''' interner Name des zu ladendes Macros incl Pfad relativ zum Hauptverzeichnis der Macro DLL
	''' </summary>
	<ShallowEqualPropertyAttribute(True)>
	Public Property refMacroVorlage As String
		Get
			Return m_refMacroVorlage
		End Get
		Set(value As String)
			m_refMacroVorlage = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' An Integer, not a Boolean; it starts at 0, and this class puts no limit on its range.
	''' </summary>
	Private m_istAktiv As Integer
	<ShallowEqualPropertyAttribute(True)>
	Public Property istAktiv As Integer
		Get
			Return m_istAktiv
		End Get
		Set(value As Integer)
			m_istAktiv = value
			NotifyPropertyChanged()
		End Set
	End Property


	Private m_MacroText As String = ""
	''' <summary>
	''' Only MacroText also sets reactsOnChangedValueFromThisProperty.
	''' </summary>
	<ShallowEqualPropertyAttribute(checkForEqual:=True, reactsOnChangedValueFromThisProperty:=True)>
	Public Property MacroText As String
		Get
			Return m_MacroText
		End Get
		Set(value As String)
			m_MacroText = value
			NotifyPropertyChanged()
		End Set
	End Property


	<XmlIgnore()>
	Public Overloads ReadOnly Property GetParamNames As String
		Get
			' "{0:00}" pads a number to two digits, so formatting 1 gives "paramName01", which
			' matches the property names below; the count 10 equals the number of paramName
			' properties.
			Return modStringBuilder.GetFormattedParamValues(Me, "paramName{0:00}", 10)
		End Get
	End Property

	<XmlIgnore()>
	Public ReadOnly Property GetStringParams As String
		Get
			' 25 matches StringParam01 to StringParam25; adding or removing one of those
			' properties means changing this count as well.
			Return modStringBuilder.GetFormattedParamValues(Me, "StringParam{0:00}", 25)
		End Get
	End Property

	<XmlIgnore()>
	Public ReadOnly Property GetIntParams As String
		Get
			' 10 matches IntParam01 to IntParam10.
			Return modStringBuilder.GetFormattedParamValues(Me, "IntParam{0:00}", 10)
		End Get
	End Property
	<XmlIgnore()>
	Public ReadOnly Property GetNumericParams As String
		Get
			' 10 matches NumericParam01 to NumericParam10.
			Return modStringBuilder.GetFormattedParamValues(Me, "NumericParam{0:00}", 10)
		End Get
	End Property

	''' <summary>
	''' Not serialized, so it is Nothing after loading until runtime code assigns it.
	''' </summary>
	Private m_MetaData As clsMacroMetaData
	<XmlIgnore()>
	Public Property MetaData As clsMacroMetaData
		Get
			Return m_MetaData
		End Get
		Set(value As clsMacroMetaData)
			m_MetaData = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' Defaults to CustomMacro; nothing in this class derives it from MetaData, so it changes only
	''' when assigned.
	''' </summary>
	Private m_MacroTypeBasedOnMetaData As MetaMacroType = MetaMacroType.CustomMacro
	<XmlIgnore()>
	Public Property MacroTypeBasedOnMetaData As MetaMacroType
		Get
			Return m_MacroTypeBasedOnMetaData
		End Get
		Set(value As MetaMacroType)
			m_MacroTypeBasedOnMetaData = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' Per-instance dictionaries of clsDataKonfig keyed by string; they are not serialized and are
	''' empty after loading.
	''' </summary>
	<XmlIgnore()>
	Public InputDKDictionary As New clsMacroDictionary(Of String, clsDataKonfig)

	<XmlIgnore()>
	Public OutputDKDictionary As New clsMacroDictionary(Of String, clsDataKonfig)

	''' <summary>
	''' Held beside the refMacroVorlage string; this class does not keep the two in step, so the
	''' object can stay Nothing while the string is set.
	''' </summary>
	Private m_refMacroVorlageObj As clsMacroVorlage = Nothing
	<XmlIgnore()>
	Public Property refMacroVorlageObj As clsMacroVorlage
		Get
			Return m_refMacroVorlageObj
		End Get
		Set(value As clsMacroVorlage)
			m_refMacroVorlageObj = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' Starts False, and no member of this class changes it.
	''' </summary>
	Private m_registeredForTrigger As Boolean = False
	<XmlIgnore()>
	Public Property registeredForTrigger As Boolean
		Get
			Return m_registeredForTrigger
		End Get
		Set(value As Boolean)
			m_registeredForTrigger = value
			NotifyPropertyChanged()
		End Set
	End Property


	''' <summary>
	''' paramName01 to paramName10 default to "" and can also be reached by index through
	''' GetParamValue and SetParamValue.
	''' </summary>
	Private m_paramName01 As String = ""
	<ShallowEqualPropertyAttribute>
	Public Property paramName01 As String
		Get
			Return m_paramName01
		End Get
		Set(value As String)
			m_paramName01 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName02 As String = ""
	<ShallowEqualPropertyAttribute>
	Public Property paramName02 As String
		Get
			Return m_paramName02
		End Get
		Set(value As String)
			m_paramName02 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName03 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property paramName03 As String
		Get
			Return m_paramName03
		End Get
		Set(value As String)
			m_paramName03 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName04 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property paramName04 As String
		Get
			Return m_paramName04
		End Get
		Set(value As String)
			m_paramName04 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName05 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property paramName05 As String
		Get
			Return m_paramName05
		End Get
		Set(value As String)
			m_paramName05 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName06 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property paramName06 As String
		Get
			Return m_paramName06
		End Get
		Set(value As String)
			m_paramName06 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName07 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property paramName07 As String
		Get
			Return m_paramName07
		End Get
		Set(value As String)
			m_paramName07 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName08 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property paramName08 As String
		Get
			Return m_paramName08
		End Get
		Set(value As String)
			m_paramName08 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName09 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property paramName09 As String
		Get
			Return m_paramName09
		End Get
		Set(value As String)
			m_paramName09 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_paramName10 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property paramName10 As String
		Get
			Return m_paramName10
		End Get
		Set(value As String)
			m_paramName10 = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' Liefert den Parameter Wert zur ID aus [1,10]
	''' </summary>
	Public Overloads Function GetParamValue(paramID As Integer) As String Implements IParamName.GetParamValue

		' Rejects 0, negative IDs and IDs above 10 before the Select; for example 7 returns
		' paramName07, and 11 throws.
		If paramID < 1 OrElse 10 < paramID Then
			Throw New ArgumentOutOfRangeException($"{NameOf(paramID)} has to be in the range [1,10]")
		End If

		Select Case paramID
			Case 1
				Return Me.paramName01
			Case 2
				Return Me.paramName02
			Case 3
				Return Me.paramName03
			Case 4
				Return Me.paramName04
			Case 5
				Return Me.paramName05
			Case 6
				Return Me.paramName06
			Case 7
				Return Me.paramName07
			Case 8
				Return Me.paramName08
			Case 9
				Return Me.paramName09
			Case 10
				Return Me.paramName10
			' Cannot be reached, because the guard above has already rejected every ID outside 1
			' to 10.
			Case Else
				Return Nothing
		End Select
	End Function

	''' <summary>
	''' Setzt den Parameter zur ID aus [1,10]
	''' </summary>
	''' <param name="paramID">ID im [1,10]</param>
	''' <param name="paramValue">Name des Paramers</param>
	Public Overloads Sub SetParamValue(paramID As Integer, paramValue As String) Implements IParamName.SetParamValue
		' Same guard as GetParamValue; for example, SetParamValue(3, "x") assigns paramName03
		' through its setter, which raises PropertyChanged but leaves HasUnsavedChanges unchanged.
		If paramID < 1 OrElse 10 < paramID Then
			Throw New ArgumentOutOfRangeException($"{NameOf(paramID)} has to be in the range [1,10]")
		End If

		Select Case paramID
			Case 1
				paramName01 = paramValue
			Case 2
				paramName02 = paramValue
			Case 3
				paramName03 = paramValue
			Case 4
				paramName04 = paramValue
			Case 5
				paramName05 = paramValue
			Case 6
				paramName06 = paramValue
			Case 7
				paramName07 = paramValue
			Case 8
				paramName08 = paramValue
			Case 9
				paramName09 = paramValue
			Case 10
				paramName10 = paramValue
			' Cannot be reached, because the guard has already thrown for every ID outside 1 to
			' 10.
			Case Else
				' Tue nichts
		End Select
	End Sub


	''' <summary>
	''' StringParam01 to StringParam25 default to "" and, unlike paramName, have no index-based
	''' accessor in this class; they are reached by property name or through the "StringParam{0:00}"
	''' pattern.
	''' </summary>
	Private m_StringParam01 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam01 As String
		Get
			Return m_StringParam01
		End Get
		Set(value As String)
			m_StringParam01 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam02 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam02 As String
		Get
			Return m_StringParam02
		End Get
		Set(value As String)
			m_StringParam02 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam03 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam03 As String
		Get
			Return m_StringParam03
		End Get
		Set(value As String)
			m_StringParam03 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam04 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam04 As String
		Get
			Return m_StringParam04
		End Get
		Set(value As String)
			m_StringParam04 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam05 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam05 As String
		Get
			Return m_StringParam05
		End Get
		Set(value As String)
			m_StringParam05 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam06 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam06 As String
		Get
			Return m_StringParam06
		End Get
		Set(value As String)
			m_StringParam06 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam07 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam07 As String
		Get
			Return m_StringParam07
		End Get
		Set(value As String)
			m_StringParam07 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam08 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam08 As String
		Get
			Return m_StringParam08
		End Get
		Set(value As String)
			m_StringParam08 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam09 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam09 As String
		Get
			Return m_StringParam09
		End Get
		Set(value As String)
			m_StringParam09 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam10 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam10 As String
		Get
			Return m_StringParam10
		End Get
		Set(value As String)
			m_StringParam10 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam11 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam11 As String
		Get
			Return m_StringParam11
		End Get
		Set(value As String)
			m_StringParam11 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam12 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam12 As String
		Get
			Return m_StringParam12
		End Get
		Set(value As String)
			m_StringParam12 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam13 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam13 As String
		Get
			Return m_StringParam13
		End Get
		Set(value As String)
			m_StringParam13 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam14 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam14 As String
		Get
			Return m_StringParam14
		End Get
		Set(value As String)
			m_StringParam14 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam15 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam15 As String
		Get
			Return m_StringParam15
		End Get
		Set(value As String)
			m_StringParam15 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam16 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam16 As String
		Get
			Return m_StringParam16
		End Get
		Set(value As String)
			m_StringParam16 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam17 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam17 As String
		Get
			Return m_StringParam17
		End Get
		Set(value As String)
			m_StringParam17 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam18 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam18 As String
		Get
			Return m_StringParam18
		End Get
		Set(value As String)
			m_StringParam18 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam19 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam19 As String
		Get
			Return m_StringParam19
		End Get
		Set(value As String)
			m_StringParam19 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam20 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam20 As String
		Get
			Return m_StringParam20
		End Get
		Set(value As String)
			m_StringParam20 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam21 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam21 As String
		Get
			Return m_StringParam21
		End Get
		Set(value As String)
			m_StringParam21 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam22 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam22 As String
		Get
			Return m_StringParam22
		End Get
		Set(value As String)
			m_StringParam22 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam23 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam23 As String
		Get
			Return m_StringParam23
		End Get
		Set(value As String)
			m_StringParam23 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam24 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam24 As String
		Get
			Return m_StringParam24
		End Get
		Set(value As String)
			m_StringParam24 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_StringParam25 As String = ""
	<ShallowEqualPropertyAttribute()>
	Public Property StringParam25 As String
		Get
			Return m_StringParam25
		End Get
		Set(value As String)
			m_StringParam25 = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' NumericParam01 to NumericParam10 are Doubles that start at 0 and are reached only by
	''' property name or through the "NumericParam{0:00}" pattern.
	''' </summary>
	Private m_NumericParam01 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam01 As Double
		Get
			Return m_NumericParam01
		End Get
		Set(value As Double)
			m_NumericParam01 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam02 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam02 As Double
		Get
			Return m_NumericParam02
		End Get
		Set(value As Double)
			m_NumericParam02 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam03 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam03 As Double
		Get
			Return m_NumericParam03
		End Get
		Set(value As Double)
			m_NumericParam03 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam04 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam04 As Double
		Get
			Return m_NumericParam04
		End Get
		Set(value As Double)
			m_NumericParam04 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam05 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam05 As Double
		Get
			Return m_NumericParam05
		End Get
		Set(value As Double)
			m_NumericParam05 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam06 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam06 As Double
		Get
			Return m_NumericParam06
		End Get
		Set(value As Double)
			m_NumericParam06 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam07 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam07 As Double
		Get
			Return m_NumericParam07
		End Get
		Set(value As Double)
			m_NumericParam07 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam08 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam08 As Double
		Get
			Return m_NumericParam08
		End Get
		Set(value As Double)
			m_NumericParam08 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam09 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam09 As Double
		Get
			Return m_NumericParam09
		End Get
		Set(value As Double)
			m_NumericParam09 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_NumericParam10 As Double
	<ShallowEqualPropertyAttribute()>
	Public Property NumericParam10 As Double
		Get
			Return m_NumericParam10
		End Get
		Set(value As Double)
			m_NumericParam10 = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' IntParam01 to IntParam10 are Int64 values that start at 0 and have no index-based accessor;
	''' the "IntParam{0:00}" pattern in GetIntParams relies on these exact names.
	''' </summary>
	Private m_IntParam01 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam01 As Int64
		Get
			Return m_IntParam01
		End Get
		Set(value As Int64)
			m_IntParam01 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_IntParam02 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam02 As Int64
		Get
			Return m_IntParam02
		End Get
		Set(value As Int64)
			m_IntParam02 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_IntParam03 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam03 As Int64
		Get
			Return m_IntParam03
		End Get
		Set(value As Int64)
			m_IntParam03 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_IntParam04 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam04 As Int64
		Get
			Return m_IntParam04
		End Get
		Set(value As Int64)
			m_IntParam04 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_IntParam05 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam05 As Int64
		Get
			Return m_IntParam05
		End Get
		Set(value As Int64)
			m_IntParam05 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_IntParam06 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam06 As Int64
		Get
			Return m_IntParam06
		End Get
		Set(value As Int64)
			m_IntParam06 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_IntParam07 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam07 As Int64
		Get
			Return m_IntParam07
		End Get
		Set(value As Int64)
			m_IntParam07 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_IntParam08 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam08 As Int64
		Get
			Return m_IntParam08
		End Get
		Set(value As Int64)
			m_IntParam08 = value
			NotifyPropertyChanged()
		End Set
	End Property

	Private m_IntParam09 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam09 As Int64
		Get
			Return m_IntParam09
		End Get
		Set(value As Int64)
			m_IntParam09 = value
			NotifyPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' Last of the ten integer parameters; GetIntParams' count of 10 stops here, so an IntParam11
	''' would also need that count raised.
	''' </summary>
	Private m_IntParam10 As Int64
	<ShallowEqualPropertyAttribute()>
	Public Property IntParam10 As Int64
		Get
			Return m_IntParam10
		End Get
		Set(value As Int64)
			m_IntParam10 = value
			NotifyPropertyChanged()
		End Set
	End Property
End Class
