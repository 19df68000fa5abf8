' Holds a named macro template (its text, its XAML, ten free parameter strings and UI error state)
' and exposes it for property-change binding, XML serialization and the DevOps change-tracking
' interface. Nearly every setter raises PropertyChanged with no property name, so listeners learn
' that the object changed but not which member. Renaming through SetIdentifier is the one path
' that reaches other types: it parses the template's metadata from this instance, stamps the new
' name into it and regenerates MacroText. GetParamValue and SetParamValue reach the ten
' paramNameNN properties by number, mapping 1 to paramName01 through 10 to paramName10.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports OneOf
Imports OneOf.Types

Public Class clsMacroVorlage
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsMacroVorlage)
    Implements IParamName
    Implements ISavable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Passing Nothing as the name is the default, and every setter here does it. It yields
    ''' PropertyChangedEventArgs with a Nothing PropertyName, which WPF bindings treat as a change
    ''' to all properties of the object.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' These are public fields rather than properties. XmlIgnore keeps both lists and the Type out
    ''' of the serialized XML, and assigning or filling them raises no PropertyChanged from this
    ''' class.
    ''' </summary>
    <XmlIgnore()>
    Public UsedInputAndTriggerDKs As New ObservableCollection(Of clsIODKMetaData)

    <XmlIgnore()>
    Public UsedOutputDKs As New ObservableCollection(Of clsIODKMetaData)

    <XmlIgnore()>
    Public MacroAssembly As Type

    ''' <summary>
    ''' Returns sName as it is, so an unnamed template yields the empty string from the field
    ''' default.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsMacroVorlage).GetIdentifier
        Return Me.sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsMacroVorlage).SetIdentifier
        'Hinweis:
        'identifierValues sollte den Wert entsprechend der Implementierung von GetIdentifier() haben --> identifierValues(0) = m_sName
        If (identifierValues Is Nothing OrElse identifierValues.Length = 0) Then
            ' A Nothing or empty array leaves both name and text untouched, and values beyond
            ' index 0 are ignored.
            Exit Sub
        End If
        Dim newSName As String = identifierValues(0)
        ' The name is stored before the metadata round trip. If parsing or code generation then
        ' fails, the rename still sticks while MacroText keeps its old content.
        Me.sName = newSName

        'Bei Änderungen an der angelegten DKs die Metadaten neu generieren
        Dim actMetaData As clsMacroTemplateMetaData = Nothing
        Dim actMacroText As String = ""
        ' The parser is built over this instance. On success its metadata gets the new SName and
        ' is handed, together with the parser, to the generator. The generator's full template
        ' code then replaces MacroText, raising PropertyChanged through the setter.
        Dim metaDataParser As New clsMacroTemplateMetaDataParser(Me, True)
        If metaDataParser.TryGetFullMetaData(actMetaData) Then
            actMetaData.SName = newSName
            Dim metaDataGenerator As New clsMacroMetaDataGenerator(metaDataParser, actMetaData)
            If metaDataGenerator.TryGenerateFullMacroTemplateCode(actMacroText) Then
                Me.MacroText = actMacroText
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delegates entirely to ShallowCompareHelper: a [True] result means equal, otherwise an
    ''' UnequalPropertyValueInfo describes the difference. MacroText, MacroXAML and paramName01 to
    ''' paramName10 carry ShallowEqualProperty attributes, while sName, ID and the XmlIgnore members
    ''' carry none.
    ''' </summary>
    Public Function ShallowEquals(other As clsMacroVorlage) As OneOf(Of [True], UnequalPropertyValueInfo) _
        Implements IDevOpsChangeable(Of clsMacroVorlage).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsMacroVorlage)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsMacroVorlage).GetDevOpsSaveType
        Return DevOpsSaveType.MacroTemplates
    End Function

    ''' <summary>
    ''' UI-only error state, excluded from XML. Replacing the whole collection raises
    ''' PropertyChanged, but adding to or removing from it only raises the collection's own
    ''' CollectionChanged.
    ''' </summary>
    <XmlIgnore()>
    Public Property Fehler As ObservableCollection(Of String)
        Set(ByVal value As ObservableCollection(Of String))
            m_Fehler = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_Fehler
        End Get
    End Property

    ''' <summary>
    ''' Kept as a string and defaulted to "0" by its field; nothing in this class interprets the
    ''' value.
    ''' </summary>
    <XmlIgnore()>
    Public Property FehlerFarbe As String
        Set(ByVal value As String)
            m_FehlerFarbe = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_FehlerFarbe
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other setters, ID raises no PropertyChanged, so bindings on it do not refresh
    ''' when it is reassigned.
    ''' </summary>
    Public Property ID As Long
        Set(ByVal value As Long)
            m_ID = value
        End Set
        Get
            Return m_ID
        End Get
    End Property

    Public Property sName As String
        Set(ByVal value As String)
            m_sName = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_sName
        End Get
    End Property

    ''' <summary>
    ''' The existing note ties the second True to line breaks being part of the comparison, whereas
    ''' the ten parameter properties pass False in that position.
    ''' </summary>
    <ShallowEqualProperty(True, True)> 'Text der Vorlage -> Deshalb auch LineBreaks prüfen!
    Public Property MacroText As String
        Set(value As String)
            m_MacroText = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_MacroText
        End Get
    End Property


    <ShallowEqualProperty(True)>
    Public Property MacroXAML As String
        Set(value As String)
            m_MacroXAML = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_MacroXAML
        End Get
    End Property

    ''' <summary>
    ''' Read-only and computed on each read. The format "paramName{0:00}" pads the number to two
    ''' digits, so 3 becomes paramName03, matching the property names below, and the 10 matches the
    ''' ten parameter properties.
    ''' </summary>
    <XmlIgnore()>
    Public ReadOnly Property GetParamNames As String
        Get
            Return modStringBuilder.GetFormattedParamValues(Me, "paramName{0:00}", 10)
        End Get
    End Property

    ''' <summary>
    ''' Excluded from XML and Nothing until assigned, because its field has no initializer.
    ''' </summary>
    <XmlIgnore()>
    Public Property MetaData As clsMacroTemplateMetaData
        Set(ByVal value As clsMacroTemplateMetaData)
            m_MetaData = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_MetaData
        End Get
    End Property

    ''' <summary>
    ''' Paramater 01 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName01 As String
        Set(ByVal value As String)
            m_paramName01 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName01
        End Get
    End Property

    ''' <summary>
    ''' Paramater 02 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName02 As String
        Set(ByVal value As String)
            m_paramName02 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName02
        End Get
    End Property

    ''' <summary>
    ''' Paramater 03 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName03 As String
        Set(ByVal value As String)
            m_paramName03 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName03
        End Get
    End Property

    ''' <summary>
    ''' Paramater 04 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName04 As String
        Set(ByVal value As String)
            m_paramName04 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName04
        End Get
    End Property

    ''' <summary>
    ''' Paramater 05 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName05 As String
        Set(ByVal value As String)
            m_paramName05 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName05
        End Get
    End Property

    ''' <summary>
    ''' Paramater 06 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName06 As String
        Set(ByVal value As String)
            m_paramName06 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName06
        End Get
    End Property

    ''' <summary>
    ''' Paramater 07 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName07 As String
        Set(ByVal value As String)
            m_paramName07 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName07
        End Get
    End Property

    ''' <summary>
    ''' Paramater 08 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName08 As String
        Set(ByVal value As String)
            m_paramName08 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName08
        End Get
    End Property

    ''' <summary>
    ''' Paramater 09 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName09 As String
        Set(ByVal value As String)
            m_paramName09 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName09
        End Get
    End Property

    ''' <summary>
    ''' Paramater 10 für spezifische Werte
    ''' </summary>
    ''' <remarks></remarks>
    <ShallowEqualProperty(True, False)>
    Public Property paramName10 As String
        Set(ByVal value As String)
            m_paramName10 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_paramName10
        End Get
    End Property

    ''' <summary>
    ''' The string fields start as empty strings, so getters return "" rather than Nothing until a
    ''' caller explicitly assigns Nothing.
    ''' </summary>
    Private m_Fehler As New ObservableCollection(Of String)
    Private m_FehlerFarbe As String = "0"
    Private m_ID As Long
    Private m_sName As String = ""
    Private m_MacroText As String = ""
    Private m_MacroXAML As String = ""
    Private m_MetaData As clsMacroTemplateMetaData
    Private m_paramName01 As String = ""
    Private m_paramName02 As String = ""
    Private m_paramName03 As String = ""
    Private m_paramName04 As String = ""
    Private m_paramName05 As String = ""
    Private m_paramName06 As String = ""
    Private m_paramName07 As String = ""
    Private m_paramName08 As String = ""
    Private m_paramName09 As String = ""
    Private m_paramName10 As String = ""

    ''' <summary>
    ''' Part of ISavable and not serialized, so a template read back from XML starts with False from
    ''' the field default.
    ''' </summary>
    <XmlIgnore()>
    Public Property HasUnsavedChanges As Boolean _
        Implements ISavable.HasUnsavedChanges
        Get
            Return _HasUnsavedChanges
        End Get
        Set(value As Boolean)
            _HasUnsavedChanges = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private _HasUnsavedChanges As Boolean

    Public Function GetParamValue(paramID As Integer) As String Implements IParamName.GetParamValue
        ' Valid IDs are 1 to 10, and 0 or 11 throws before any lookup. Example: 4 returns
        ' paramName04, which is "" on a fresh instance.
        If (paramID < 1 OrElse 10 < paramID) Then
            Throw New ArgumentOutOfRangeException($"{NameOf(paramID)} has to be in the range [1,10]")
        End If

        Dim value As String
        Select Case paramID
            Case 1
                value = Me.paramName01
            Case 2
                value = Me.paramName02
            Case 3
                value = Me.paramName03
            Case 4
                value = Me.paramName04
            Case 5
                value = Me.paramName05
            Case 6
                value = Me.paramName06
            Case 7
                value = Me.paramName07
            Case 8
                value = Me.paramName08
            Case 9
                value = Me.paramName09
            Case 10
                value = Me.paramName10
            Case Else
                value = Nothing
        End Select

        Return value
    End Function

    Public Sub SetParamValue(paramID As Integer, paramValue As String) Implements IParamName.SetParamValue
        If (paramID < 1 OrElse 10 < paramID) Then
            Throw New ArgumentOutOfRangeException($"{NameOf(paramID)} has to be in the range [1,10]")
        End If

        ' Each assignment goes through the property setter, so writing parameter 7 raises
        ' PropertyChanged just as setting paramName07 directly would. Out-of-range IDs have
        ' already been rejected above.
        Select Case paramID
            Case 1
                Me.paramName01 = paramValue

            Case 2
                Me.paramName02 = paramValue

            Case 3
                Me.paramName03 = paramValue

            Case 4
                Me.paramName04 = paramValue

            Case 5
                Me.paramName05 = paramValue

            Case 6
                Me.paramName06 = paramValue

            Case 7
                Me.paramName07 = paramValue

            Case 8
                Me.paramName08 = paramValue

            Case 9
                Me.paramName09 = paramValue

            Case 10
                Me.paramName10 = paramValue
        End Select
    End Sub
End Class
