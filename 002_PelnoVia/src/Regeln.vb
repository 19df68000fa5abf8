' Defines the rule data model (clsRegel with its condition rows clsRegelDetail and result rows
' clsRegelErg) and a separate display schema model (clsSchema). Nearly every property setter
' raises PropertyChanged with no property name, and the istOnline, backup and clsSchema.ID setters
' raise nothing. The three rule classes implement IDevOpsChangeable, each giving an identifier, a
' save type and a shallow comparison built on ShallowCompareHelper. clsRegel.ShallowEquals adds
' its own comparison of the two child collections on top of the helper's result, so a rule is
' reported as changed when any of its child rows differ.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO.Ports
Imports SiMon_Unsafe.LibCall
Imports System.Reflection
Imports OneOf
Imports OneOf.Types
Imports System.Xml.Serialization
''' <summary>
''' A rule is identified by sName. It owns two child collections that ShallowEquals compares item by
''' item, and it has two parallel groups of target config, type and value properties, prefixed T and
''' F.
''' </summary>
Public Class clsRegel
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsRegel)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Called with no argument, so the event's property name is Nothing. By the
    ''' INotifyPropertyChanged convention, listeners treat that as all properties having changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' The identifier is the plain sName, while the child classes build theirs from refsName and
    ''' ID.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsRegel).GetIdentifier
        Return sName
    End Function

    ''' <summary>
    ''' Only the first value is used and any extra values are ignored. A Nothing or empty array
    ''' leaves sName unchanged.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsRegel).SetIdentifier
        If Not identifierValues Is Nothing AndAlso identifierValues.Any Then
            sName = identifierValues(0)
        End If
    End Sub

    ''' <summary>
    ''' The same enum types clsRegel.TTyp/FTyp, clsRegelDetail.CTyp and clsRegelErg.RegTyp. _nix has
    ''' value 0, so it is what every unset property of this type holds. The Description attributes
    ''' carry the name without the leading underscore.
    ''' </summary>
    Public Enum RegelCTyp
        <Description("nix")> _nix
        <Description("Wert")> _Wert
        <Description("DataKonfig")> _DataKonfig
        <Description("Meldung")> _Meldung
        <Description("Formel")> _Formel
        <Description("Export")> _Export
        <Description("Macro")> _Macro
    End Enum
    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsRegel).GetDevOpsSaveType
        Return DevOpsSaveType.Rule
    End Function

    ''' <summary>
    ''' The result is either True or an UnequalPropertyValueInfo for clsRegel. A difference inside a
    ''' child collection is reported only as the whole RegelDetails or RegelErg property, without
    ''' saying which item differs.
    ''' </summary>
    Public Function ShallowEquals(other As clsRegel) As OneOf.OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsRegel).ShallowEquals
        ' The helper's verdict on the two rule objects is the starting point, and any unequal
        ' properties it finds seed allProperties.
        Dim baseresult = ShallowCompareHelper.AreShallowEqual(Of clsRegel)(Me, other)

        Dim uneqState As UnequalPropertyValueInfo = Nothing
        Dim allProperties As List(Of PropertyInfo) = New List(Of PropertyInfo)

        ' TryPickT1 succeeds only when the result holds the UnequalPropertyValueInfo case, which
        ' it writes into uneqState. The New [True] argument merely receives the unused remainder.
        If baseresult.TryPickT1(uneqState, New [True]) Then
            allProperties.AddRange(uneqState.UnequalProperties)
        End If
        Dim defNecessary As Boolean = False
        Dim ResultsNecessary As Boolean = False

        ' Both lists are sorted by identifier so that items are paired by identifier and not by
        ' collection order. A pure reordering is not a change: {"R_2","R_1"} against {"R_1","R_2"}
        ' sorts to identical pairs.
        Dim propsDefOrig = Me.RegelDetails.OrderBy(Function(x) x.GetIdentifier()).ToList()
        Dim propsDefOther = other.RegelDetails.OrderBy(Function(x) x.GetIdentifier()).ToList()

        ' A count mismatch must be flagged here because the loop below stops at the shorter list.
        ' With 3 against 2 items, only indices 0 and 1 are compared, and the third item is caught
        ' by this check alone.
        If propsDefOrig.Count <> propsDefOther.Count Then
            defNecessary = True
        End If

        ' Pairing is by position after sorting, so one inserted item shifts every later pair and
        ' trips the identifier check. The loop never exits early; every mismatch just sets the
        ' same flag.
        For i As Integer = 0 To Math.Min(propsDefOrig.Count, propsDefOther.Count) - 1
            Dim defnew = propsDefOrig(i)
            Dim defold = propsDefOther(i)

            ' String.Equals with no comparison argument is ordinal and case-sensitive, so "r_1"
            ' and "R_1" count as different items.
            If Not String.Equals(defnew.GetIdentifier, defold.GetIdentifier) Then
                defNecessary = True
            End If

            ' baseresult and uneqState are reused here. Which detail properties differed is
            ' discarded, and only the flag survives.
            baseresult = ShallowCompareHelper.AreShallowEqual(Of clsRegelDetail)(defnew, defold)
            If baseresult.TryPickT1(uneqState, New [True]) Then
                defNecessary = True
            End If
        Next

        ' The result rows go through the same sort, count and pairwise comparison as the detail
        ' rows above, setting their own flag.
        Dim propsRelOrig = Me.RegelErg.OrderBy(Function(x) x.GetIdentifier()).ToList()
        Dim propsRelOther = other.RegelErg.OrderBy(Function(x) x.GetIdentifier()).ToList()

        If propsRelOrig.Count <> propsRelOther.Count Then
            ResultsNecessary = True
        End If

        For i As Integer = 0 To Math.Min(propsRelOrig.Count, propsRelOther.Count) - 1
            Dim relnew = propsRelOrig(i)
            Dim relold = propsRelOther(i)

            If Not String.Equals(relnew.GetIdentifier, relold.GetIdentifier) Then
                ResultsNecessary = True
            End If

            baseresult = ShallowCompareHelper.AreShallowEqual(Of clsRegelErg)(relnew, relold)
            If baseresult.TryPickT1(uneqState, New [True]) Then
                ResultsNecessary = True
            End If
        Next

        ' The property is looked up by its name string. If RegelDetails or RegelErg is renamed,
        ' GetProperty returns Nothing and that Nothing is what gets added to the list.
        If defNecessary Then
            allProperties.Add(GetType(clsRegel).GetProperty("RegelDetails"))
        End If
        If ResultsNecessary Then
            allProperties.Add(GetType(clsRegel).GetProperty("RegelErg"))
        End If

        ' An empty list means the helper, both counts and every pair agreed, and only then is True
        ' returned.
        If allProperties.Count > 0 Then
            Return New UnequalPropertyValueInfo(GetType(clsRegel), allProperties)
        End If
        Return New [True]
    End Function

    ''' <summary>
    ''' Builds an UnequalPropertyValueInfo naming a single clsRegel property, looked up by its name
    ''' string.
    ''' </summary>
    Private Shared Function GetUnequalPropertyValueForPropertyName(propertyName As String) As UnequalPropertyValueInfo
        Return New UnequalPropertyValueInfo(GetType(clsRegel), New List(Of PropertyInfo) From {
            GetType(clsRegel).GetProperty(propertyName)
        })
    End Function

    ''' <summary>
    ''' Both collections start non-null. ShallowEquals calls OrderBy on them for both objects, so
    ''' setting either to Nothing on this rule or on the compared one makes the comparison throw.
    ''' </summary>
    Public Property RegelDetails As New ObservableCollection(Of clsRegelDetail)
    Public Property RegelErg As New ObservableCollection(Of clsRegelErg)
    ''' <summary>
    ''' A public field excluded from XML serialization, so it comes back empty after deserializing.
    ''' ShallowEquals never looks at it.
    ''' </summary>
    <XmlIgnore()>
    Public UsedDKColl As New ObservableCollection(Of String)

    Private m_ID As Int64
    ''' <summary>
    ''' ID, sName, Stufe, FehlerKreis and istOnline carry no ShallowEqualProperty attribute, unlike
    ''' most of the other scalar properties.
    ''' </summary>
    Public Property ID As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal value As Int64)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_sName As String = ""
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(ByVal value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_BOperator As String = ""
    ''' <summary>
    ''' Each T and F property below carries the same ShallowEqualProperty(True, False) marking, as
    ''' do IstAktiv and TriggerAlways.
    ''' </summary>
    <ShallowEqualProperty(True, False)>
    Public Property BOperator As String
        Get
            Return m_BOperator
        End Get
        Set(ByVal value As String)
            m_BOperator = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_TTargetDataKonfig As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property TTargetDataKonfig As String
        Get
            Return m_TTargetDataKonfig
        End Get
        Set(ByVal value As String)
            m_TTargetDataKonfig = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_TTyp As RegelCTyp
    <ShallowEqualProperty(True, False)>
    Public Property TTyp As RegelCTyp
        Get
            Return m_TTyp
        End Get
        Set(ByVal value As RegelCTyp)
            m_TTyp = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_TValue As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property TValue As String
        Get
            Return m_TValue
        End Get
        Set(ByVal value As String)
            m_TValue = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_FTargetDataKonfig As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property FTargetDataKonfig As String
        Get
            Return m_FTargetDataKonfig
        End Get
        Set(ByVal value As String)
            m_FTargetDataKonfig = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_FTyp As RegelCTyp
    <ShallowEqualProperty(True, False)>
    Public Property FTyp As RegelCTyp
        Get
            Return m_FTyp
        End Get
        Set(ByVal value As RegelCTyp)
            m_FTyp = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_FValue As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property FValue As String
        Get
            Return m_FValue
        End Get
        Set(ByVal value As String)
            m_FValue = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Kept as an Int64 number rather than a Boolean.
    ''' </summary>
    Private m_IstAktiv As Int64
    <ShallowEqualProperty(True, False)>
    Public Property IstAktiv As Int64
        Get
            Return m_IstAktiv
        End Get
        Set(ByVal value As Int64)
            m_IstAktiv = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' Stufe and FehlerKreis are skipped by XmlSerializer, so a deserialized rule has both at their
    ''' default of 0 until they are set again.
    ''' </summary>
    Private m_Stufe As Int64
    <XmlIgnore()>
    Public Property Stufe As Int64
        Get
            Return m_Stufe
        End Get
        Set(ByVal value As Int64)
            m_Stufe = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private m_FehlerKreis As Int64
    <XmlIgnore()>
    Public Property FehlerKreis As Int64
        Get
            Return m_FehlerKreis
        End Get
        Set(ByVal value As Int64)
            m_FehlerKreis = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the value without raising PropertyChanged, so listeners are not told about
    ''' this change.
    ''' </summary>
    Private m_istOnline As Int64
    Public Property istOnline As Int64
        Get
            Return m_istOnline
        End Get
        Set(ByVal value As Int64)
            m_istOnline = value
        End Set
    End Property
    Private m_TriggerAlways As Boolean
    <ShallowEqualProperty(True, False)>
    Public Property TriggerAlways As Boolean
        Get
            Return m_TriggerAlways
        End Get
        Set(ByVal value As Boolean)
            m_TriggerAlways = value
            NotifyPropertyChanged()
        End Set
    End Property

End Class

''' <summary>
''' One condition row of a rule. Its identifier combines refsName and ID, and clsRegel.ShallowEquals
''' sorts and pairs rows by that identifier.
''' </summary>
Public Class clsRegelDetail
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsRegelDetail)


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub


    Private m_ID As Int64
    Public Property ID As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal value As Int64)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_refsName As String = ""
    Public Property refsName As String
        Get
            Return m_refsName
        End Get
        Set(ByVal value As String)
            m_refsName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_COperator As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property COperator As String
        Get
            Return m_COperator
        End Get
        Set(ByVal value As String)
            m_COperator = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_refDataKonfig As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property refDataKonfig As String
        Get
            Return m_refDataKonfig
        End Get
        Set(ByVal value As String)
            m_refDataKonfig = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_CTyp As clsRegel.RegelCTyp
    <ShallowEqualProperty(True, False)>
    Public Property CTyp As clsRegel.RegelCTyp
        Get
            Return m_CTyp
        End Get
        Set(ByVal value As clsRegel.RegelCTyp)
            m_CTyp = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_CValue As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property CValue As String
        Get
            Return m_CValue
        End Get
        Set(ByVal value As String)
            m_CValue = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private m_istOnline As Int64
    Public Property istOnline As Int64
        Get
            Return m_istOnline
        End Get
        Set(ByVal value As Int64)
            m_istOnline = value
        End Set
    End Property
    ''' <summary>
    ''' With refsName "R1" and ID 5 the identifier is "R1_5". Sorting is textual, so "R1_10" comes
    ''' before "R1_9".
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsRegelDetail).GetIdentifier
        Return $"{refsName}_{ID}"
    End Function

    ''' <summary>
    ''' The arguments are ignored. The identifier changes only through refsName and ID.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsRegelDetail).SetIdentifier
    End Sub

    ''' <summary>
    ''' Unlike clsRegel, nothing is added to the helper's result here, because this class has no
    ''' child collections.
    ''' </summary>
    Public Function ShallowEquals(other As clsRegelDetail) As OneOf.OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsRegelDetail).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsRegelDetail)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsRegelDetail).GetDevOpsSaveType
        Return DevOpsSaveType.RuleDetail
    End Function
End Class

''' <summary>
''' One result row of a rule, identified, compared and sorted the same way as clsRegelDetail rows,
''' with Pos taking part in the comparison.
''' </summary>
Public Class clsRegelErg
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsRegelErg)


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub


    Private m_ID As Int64
    Public Property ID As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal value As Int64)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Pos is marked for comparison, whereas ID is not.
    ''' </summary>
    Private m_Pos As Int64
    <ShallowEqualProperty(True, False)>
    Public Property Pos As Int64
        Get
            Return m_Pos
        End Get
        Set(ByVal value As Int64)
            m_Pos = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_refsName As String = ""
    Public Property refsName As String
        Get
            Return m_refsName
        End Get
        Set(ByVal value As String)
            m_refsName = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_ErgTyp As Boolean '0: CDT Daten, 1 Zustands Store 
    <ShallowEqualProperty(True, False)>
    Public Property ErgTyp As Boolean
        Get
            Return m_ErgTyp
        End Get
        Set(ByVal value As Boolean)
            m_ErgTyp = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_RegTyp As clsRegel.RegelCTyp
    <ShallowEqualProperty(True, False)>
    Public Property RegTyp As clsRegel.RegelCTyp
        Get
            Return m_RegTyp
        End Get
        Set(ByVal value As clsRegel.RegelCTyp)
            m_RegTyp = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_ErgValue As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property ErgValue As String
        Get
            Return m_ErgValue
        End Get
        Set(ByVal value As String)
            m_ErgValue = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_TargetDataKonfig As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property TargetDataKonfig As String
        Get
            Return m_TargetDataKonfig
        End Get
        Set(ByVal value As String)
            m_TargetDataKonfig = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Same refsName_ID format as clsRegelDetail, so refsName "R1" with ID 3 gives "R1_3".
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsRegelErg).GetIdentifier
        Return $"{refsName}_{ID}"
    End Function

    ''' <summary>
    ''' The arguments are ignored, exactly as in clsRegelDetail.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsRegelErg).SetIdentifier
    End Sub

    Public Function ShallowEquals(other As clsRegelErg) As OneOf.OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsRegelErg).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsRegelErg)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsRegelErg).GetDevOpsSaveType
        Return DevOpsSaveType.RuleResult
    End Function
End Class


''' <summary>
''' A schema record with notification but no IDevOpsChangeable implementation, so the comparison
''' logic above does not apply to it.
''' </summary>
Public Class clsSchema
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Members start at 1, so a Typ left at its default of 0 matches no member. Typ is stored as
    ''' Int64 and is not converted to this enum anywhere in this class.
    ''' </summary>
    Public Enum SchemaTyp
        DiagrammLinie = 1
        Uebersicht = 2
        Werteliste = 3
        ValChanger = 4
        BoolChanger = 5
    End Enum
    ''' <summary>
    ''' The setters of ID, istOnline and backup raise no PropertyChanged, unlike Bez, Typ and the
    ''' other properties here.
    ''' </summary>
    Private m_ID As Int64
    Public Property ID As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal value As Int64)
            m_ID = value
        End Set
    End Property
    ''' <summary>
    ''' The string fields here start as Nothing rather than "" as in the rule classes, so reading
    ''' them before they are assigned yields Nothing.
    ''' </summary>
    Private m_Bez As String
    Public Property Bez As String
        Get
            Return m_Bez
        End Get
        Set(ByVal value As String)
            m_Bez = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Typ As Int64
    Public Property Typ As Int64
        Get
            Return m_Typ
        End Get
        Set(ByVal value As Int64)
            m_Typ = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_sName As String
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(ByVal value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_bXAML As String
    Public Property bXAML As String
        Get
            Return m_bXAML
        End Get
        Set(ByVal value As String)
            m_bXAML = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_vergangenheit As Int64
    Public Property vergangenheit As Int64
        Get
            Return m_vergangenheit
        End Get
        Set(ByVal value As Int64)
            m_vergangenheit = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_zukunft As Int64
    Public Property zukunft As Int64
        Get
            Return m_zukunft
        End Get
        Set(ByVal value As Int64)
            m_zukunft = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_refBild As Int64
    Public Property refBild As Int64
        Get
            Return m_refBild
        End Get
        Set(ByVal value As Int64)
            m_refBild = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_timerInterval As Integer
    Public Property timerInterval As Integer
        Get
            Return m_timerInterval
        End Get
        Set(ByVal value As Integer)
            m_timerInterval = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Werte is a public field rather than a property, created empty at construction. Replacing the
    ''' collection raises no PropertyChanged, although changes to its contents notify through
    ''' ObservableCollection.
    ''' </summary>
    Public Werte As New ObservableCollection(Of clsSchemaDetail)

    Private m_istOnline As Int64
    Public Property istOnline As Int64
        Get
            Return m_istOnline
        End Get
        Set(ByVal value As Int64)
            m_istOnline = value
        End Set
    End Property

    Private m_backup As Int64
    Public Property backup As Int64
        Get
            Return m_backup
        End Get
        Set(ByVal value As Int64)
            m_backup = value
        End Set
    End Property
End Class
