' A WPF click control that changes one or more DataKonfig values and sends each new value through
' the websocket sender held by CacheInstance. Its settings live in dependency properties: a
' pipe-separated list of target keys, a step, min and max limits, a fixed value, and two integer
' flags. Releasing the left button with Ctrl held builds an info text from those settings and each
' key's input channels, then shows it at the cursor. Without Ctrl, each cached target gets a new
' value (its LastValue plus the step, clamped, or else the fixed value), which is logged and then
' posted in a form chosen by its valuetyp. The change callbacks are empty, so settings are read
' only at click time, and any exception ends the click in Logging.LogError.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports PelnoVia
Imports SiMon_CommonControls

''' <summary>
''' Every setting is a dependency property so XAML can set or bind it; the click handler reads all
''' of them fresh on each mouse release.
''' </summary>
Public Class simonControl
    Inherits SimonControlBase
    Private m_DoActivityLog As Integer
    Private WCFB As Boolean = False

    ''' <summary>
    ''' 1 selects the master path and 0 the slave path; any other value makes a plain click do
    ''' nothing. Both paths compute and post values the same way, and the master path also requires
    ''' the first target key to be cached.
    ''' </summary>
    Public Shared ReadOnly IsMasterProperty As DependencyProperty =
DependencyProperty.Register(Name:="IsMaster", PropertyType:=GetType(Integer),
OwnerType:=GetType(simonControl), typeMetadata:=New FrameworkPropertyMetadata(
DefaultValue:=0, Flags:=FrameworkPropertyMetadataOptions.AffectsRender, propertyChangedCallback:=AddressOf IsMasterChanged))

    Public Property IsMaster As Integer
        Get
            Return DirectCast(GetValue(IsMasterProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(IsMasterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This callback is empty, so a change takes effect only on the next click; the other five
    ''' callbacks are empty in the same way.
    ''' </summary>
    Private Shared Sub IsMasterChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub
    ''' <summary>
    ''' Pipe-separated DataKonfig keys, e.g. "A|B" targets A and then B. The default "" splits into
    ''' one empty key, which both click branches look up like any other key.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
DependencyProperty.Register(Name:="TargetDataKonfig", PropertyType:=GetType(String),
OwnerType:=GetType(simonControl), typeMetadata:=New FrameworkPropertyMetadata(
DefaultValue:="", Flags:=FrameworkPropertyMetadataOptions.AffectsRender, propertyChangedCallback:=AddressOf TargetDataKonfigChanged))

    Public Property TargetDataKonfig As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Parsed with Decimal.TryParse at click time, and the sign gives the direction, e.g. "-0.5".
    ''' Empty or unparsable text gives a step of 0, so the current LastValue is sent back unchanged.
    ''' </summary>
    Public Shared ReadOnly ValueStepProperty As DependencyProperty =
    DependencyProperty.Register(Name:="ValueStep", PropertyType:=GetType(String),
    OwnerType:=GetType(simonControl), typeMetadata:=New FrameworkPropertyMetadata(
    DefaultValue:="", Flags:=FrameworkPropertyMetadataOptions.AffectsRender, propertyChangedCallback:=AddressOf ValueStepChanged))

    Public Property ValueStep As String
        Get
            Return DirectCast(GetValue(ValueStepProperty), String)
        End Get
        Set(value As String)
            SetValue(ValueStepProperty, value)
        End Set
    End Property

    Private Shared Sub ValueStepChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub
    ''' <summary>
    ''' Upper limit as text. The default "0" counts as no limit whenever MinValue is positive, and
    ''' when both limits are "0" no clamping happens at all.
    ''' </summary>
    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
           DependencyProperty.Register(Name:="MaxValue", PropertyType:=GetType(String),
           OwnerType:=GetType(simonControl), typeMetadata:=New FrameworkPropertyMetadata(
           DefaultValue:="0", Flags:=FrameworkPropertyMetadataOptions.AffectsRender, propertyChangedCallback:=AddressOf MaxValueChanged))

    Public Property MaxValue As String
        Get
            Return DirectCast(GetValue(MaxValueProperty), String)
        End Get
        Set(value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Private Shared Sub MaxValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Lower limit as text. It is compared with 0 through VB's implicit string-to-number
    ''' conversion, so text that is neither empty nor numeric makes that comparison throw, and the
    ''' click ends in the Catch block.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty =
     DependencyProperty.Register(Name:="MinValue", PropertyType:=GetType(String),
     OwnerType:=GetType(simonControl), typeMetadata:=New FrameworkPropertyMetadata(
     DefaultValue:="0", Flags:=FrameworkPropertyMetadataOptions.AffectsRender, propertyChangedCallback:=AddressOf MinValueChanged))

    Public Property MinValue As String
        Get
            Return DirectCast(GetValue(MinValueProperty), String)
        End Get
        Set(value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    Private Shared Sub MinValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' When not empty, this replaces the step computation entirely: the text is converted by type
    ''' and sent, and MinValue and MaxValue are not applied to it.
    ''' </summary>
    Public Shared ReadOnly FixedValueProperty As DependencyProperty =
           DependencyProperty.Register(Name:="FixedValue", PropertyType:=GetType(String),
           OwnerType:=GetType(simonControl), typeMetadata:=New FrameworkPropertyMetadata(
           DefaultValue:="", Flags:=FrameworkPropertyMetadataOptions.AffectsRender, propertyChangedCallback:=AddressOf FixedValueChanged))

    Public Property FixedValue As String
        Get
            Return DirectCast(GetValue(FixedValueProperty), String)
        End Get
        Set(value As String)
            SetValue(FixedValueProperty, value)
        End Set
    End Property

    Private Shared Sub FixedValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub


    ''' <summary>
    ''' Only the value 1 adds a DoActivityLogDKChange call for each target; TryDKLog is written in
    ''' every case.
    ''' </summary>
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty =
DependencyProperty.Register(Name:="DoActivityLog", PropertyType:=GetType(Integer),
OwnerType:=GetType(simonControl), typeMetadata:=New FrameworkPropertyMetadata(
DefaultValue:=0, Flags:=FrameworkPropertyMetadataOptions.AffectsRender, propertyChangedCallback:=AddressOf DoActivityLogChanged))

    Public Property DoActivityLog As Integer
        Get
            Return DirectCast(GetValue(DoActivityLogProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property

    Private Shared Sub DoActivityLogChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Runs on left button release. Ctrl chooses the info display; otherwise IsMaster chooses how
    ''' the targets are updated. Everything sits inside one Try, so a failure on one target stops
    ''' the targets after it.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            ' Fetched once per click and reused for every post in both update loops.
            Dim theConnection As IViewerWebsocketSender = CacheInstance.WebsocketSender
            ' Or evaluates both key checks. Either Ctrl key selects the info path, and then no
            ' value is sent.
            If Input.Keyboard.IsKeyDown(Key.LeftCtrl) Or Input.Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim infotext As String = ""

                'here I try to create a string with mor info for a mouse over message
                ' LastValue and isMaster / assign
                For Each dK In userControl.GetValue(TargetDataKonfigProperty).ToString.Split("|")
                    ' The first key starts the text with no leading newline, and each later key is
                    ' separated from the previous one by a newline.
                    If infotext = "" Then
                        infotext = "DataKonfig: " & dK
                    Else
                        infotext += Environment.NewLine & "DataKonfig: " & dK
                    End If
                    infotext += Environment.NewLine & vbTab & "Eingangskanäle: "
                    ' The input channels come from CacheInstance.DKInputChannels for each key,
                    ' without first checking the key against NewDKCacheDictionary.
                    infotext &= Environment.NewLine & CacheInstance.DKInputChannels(dK)
                Next

                infotext += Environment.NewLine & "IsMaster: " & IsMaster
                infotext += Environment.NewLine & "ValueStep: " & ValueStep
                infotext += Environment.NewLine & "MaxValue: " & MaxValue
                infotext += Environment.NewLine & "MinValue: " & MinValue
                infotext += Environment.NewLine & "FixedValue: " & FixedValue

                'Also need the screen position for window placement
                Dim I As IInputElement = Me
                ' The mouse position relative to this control is converted to screen coordinates
                ' so the info window can be placed at the cursor.
                Dim screenPos As System.Windows.Point = PointToScreen(Mouse.GetPosition(I))

                ' The text ends with the five click settings, so it shows exactly the values the
                ' non-Ctrl path would use.
                ShowSimonInfoWithText(infotext, screenPos)


            Else

                If IsMaster = 1 Then
                    ' Controling object is Master.
                    ' It calculates the value for the following controls.
                    Dim TargetDKs As String() = userControl.GetValue(TargetDataKonfigProperty).ToString.Split("|")
                    ' The first listed key is the master. If it is missing from
                    ' NewDKCacheDictionary, Exit Try abandons the whole click and no target
                    ' receives a value; otherwise the master is processed again as the first loop
                    ' item.
                    Dim MasterDK As String = TargetDKs(0)
                    Dim myMasterDK As clsDataKonfig = Nothing
                    If CacheInstance.NewDKCacheDictionary.TryGetValue(MasterDK, myMasterDK) = False Then
                        Exit Try
                    End If
                    ' Keys missing from the cache are skipped silently, and the rest are processed
                    ' in list order.
                    For Each dK In TargetDKs
                        Dim myDK As clsDataKonfig = Nothing
                        If CacheInstance.NewDKCacheDictionary.TryGetValue(dK, myDK) = False Then
                            Continue For
                        End If
                        Dim changeAmount As Decimal = 0
                        Dim NewValue As String = ""
                        ' Example: LastValue "0.5", ValueStep "-1", MinValue "0", MaxValue "10".
                        ' The sum -0.5 enters the limit block because MaxValue is nonzero, and
                        ' since -0.5 <= 0 it is replaced by "0". With both limits at "0", -0.5
                        ' would be sent unclamped.
                        If FixedValue = "" Then
                            Decimal.TryParse(userControl.GetValue(ValueStepProperty), changeAmount)  'I.e. + / - 1, 0.5, etc. 
                            ' If LastValue is not numeric, NewValue stays "". That later parses to
                            ' 0 for integer, bool and numeric types and is sent as "" for string
                            ' types.
                            If PortingFromFramework.IsNumeric(myDK.LastValue) Then
                                ' Decimal addition keeps steps like 0.1 exact. ToString here and
                                ' the later TryParse calls use the current culture.
                                NewValue = Decimal.Add(CDec(myDK.LastValue), changeAmount).ToString
                                ' Clamping runs only when at least one limit is nonempty and
                                ' nonzero; these mixed string and number comparisons convert the
                                ' limit text to a number.
                                If (MinValue <> "" AndAlso MinValue <> 0) Or (MaxValue <> "" AndAlso MaxValue <> 0) Then
                                    ' Example: MinValue "2", MaxValue "0", LastValue "3",
                                    ' ValueStep "-2". The result 1 is raised to "2", and the upper
                                    ' check is skipped because MaxValue is 0 under a positive
                                    ' minimum, so "2" is sent.
                                    If MinValue <> "" Then
                                        If PortingFromFramework.IsNumeric(MinValue) Then
                                            ' The test uses <=, so a value equal to the minimum is
                                            ' also replaced by the MinValue text itself, e.g. a
                                            ' computed "2.0" becomes "2".
                                            If CDec(NewValue) <= CDec(MinValue) Then NewValue = MinValue
                                        End If
                                    End If
                                    ' A MaxValue left at its default "0" under a positive MinValue is no
                                    ' upper limit.
                                    If MaxValue <> "" AndAlso Not (MaxValue = 0 AndAlso MinValue > 0) Then
                                        If PortingFromFramework.IsNumeric(MaxValue) Then
                                            ' As with the minimum, a value equal to the maximum is
                                            ' replaced by the MaxValue text.
                                            If CDec(NewValue) >= CDec(MaxValue) Then NewValue = MaxValue
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            NewValue = FixedValue
                        End If

                        Dim aint As Integer = 0
                        Dim valuetyp As Integer = 0
                        Dim aboolean As Integer = 0
                        Dim astring As String = ""
                        Dim adouble As Double = 0
                        ' valuetyp and ID are parsed with TryParse, so unparsable text yields 0. A
                        ' valuetyp that matches no case means nothing is posted for this target,
                        ' although the change is still logged.
                        Integer.TryParse(myDK.valuetyp, valuetyp)
                        Integer.TryParse(myDK.ID, aint)

                        Select Case valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Integer 'Integer 4byte / Int32
                                ' Integer and bool types both parse into aboolean as a whole
                                ' number. A fractional NewValue such as "4.5" fails to parse and
                                ' leaves 0.
                                Integer.TryParse(NewValue, aboolean)
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                Integer.TryParse(NewValue, aboolean)
                            Case clsDataKonfig.DataKonfigTyp._Numeric 'Double oder float
                                Double.TryParse(NewValue, adouble)
                            Case clsDataKonfig.DataKonfigTyp._String
                                astring = NewValue
                            Case clsDataKonfig.DataKonfigTyp._String
                                astring = NewValue
                        End Select

                        ' The localized user_dk_changes format is filled with the user name, the
                        ' DK name, the old LastValue and the new value. It is logged before
                        ' posting, so the entry exists even if the post throws.
                        Dim tryDKout As String = String.Format(SiMon_Languages.Resources.user_dk_changes, CacheInstance.UserName, myDK.sName, myDK.LastValue, NewValue)

                        CacheInstance.TryDKLog(tryDKout)
                        ' The activity log receives the same old and new values as the text log,
                        ' with an empty last argument.
                        If DoActivityLog = 1 Then
                            CacheInstance.DoActivityLogDKChange(myDK.sName, myDK.LastValue, NewValue, "")
                        End If
                        ' Debug.Print is compiled only into debug builds, so release builds skip
                        ' this trace.
                        Debug.Print(myDK.LastValue & " " & NewValue)

                        ' The argument type picks the PostDKToWebsocket overload: Integer for
                        ' integer and bool types, Double for numeric, and String for string.
                        Select Case valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Integer 'Integer 4byte / Int32
                                theConnection.PostDKToWebsocket(myDK, aboolean, "")
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                theConnection.PostDKToWebsocket(myDK, aboolean, "")
                            Case clsDataKonfig.DataKonfigTyp._Numeric 'Double oder float
                                theConnection.PostDKToWebsocket(myDK, adouble, "")
                            Case clsDataKonfig.DataKonfigTyp._String
                                theConnection.PostDKToWebsocket(myDK, astring, "")
                            Case clsDataKonfig.DataKonfigTyp._String
                                theConnection.PostDKToWebsocket(myDK, astring, "")
                        End Select
                    Next
                ElseIf IsMaster = 0 Then
                    ' If the slave control is clicked, it needs to start a OVersign prozess
                    ' This might be added in a next version
                    For Each dK In userControl.GetValue(TargetDataKonfigProperty).ToString.Split("|")
                        ' The slave branch computes, logs and posts exactly like the master branch
                        ' but does not require the first key to be cached. A change to the value
                        ' rules must be made in both branches to keep them consistent.
                        Dim myDK As clsDataKonfig = Nothing
                        If CacheInstance.NewDKCacheDictionary.TryGetValue(dK, myDK) = False Then
                            Continue For
                        End If
                        Dim changeAmount As Decimal = 0
                        Dim NewValue As String = ""

                        If FixedValue = "" Then
                            Decimal.TryParse(userControl.GetValue(ValueStepProperty), changeAmount)  'I.e. + / - 1, 0.5, etc. 
                            If PortingFromFramework.IsNumeric(myDK.LastValue) Then
                                NewValue = Decimal.Add(CDec(myDK.LastValue), changeAmount).ToString
                                ' The same limit rules as the master branch apply here, including
                                ' the default "0" MaxValue not acting as a bound under a positive
                                ' MinValue.
                                If (MinValue <> "" AndAlso MinValue <> 0) Or (MaxValue <> "" AndAlso MaxValue <> 0) Then
                                    If MinValue <> "" Then
                                        If PortingFromFramework.IsNumeric(MinValue) Then
                                            If CDec(NewValue) <= CDec(MinValue) Then NewValue = MinValue
                                        End If
                                    End If
                                    If MaxValue <> "" AndAlso Not (MaxValue = 0 AndAlso MinValue > 0) Then
                                        If PortingFromFramework.IsNumeric(MaxValue) Then
                                            If CDec(NewValue) >= CDec(MaxValue) Then NewValue = MaxValue
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            NewValue = FixedValue
                        End If

                        Dim aint As Integer = 0
                        Dim valuetyp As Integer = 0
                        Dim aboolean As Integer = 0
                        Dim astring As String = ""
                        Dim adouble As Double = 0
                        ' As in the master branch, an unparsable valuetyp becomes 0 and only a
                        ' matching type case leads to a post.
                        Integer.TryParse(myDK.valuetyp, valuetyp)
                        Integer.TryParse(myDK.ID, aint)

                        Select Case valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Integer 'Integer 4byte / Int32
                                Integer.TryParse(NewValue, aboolean)
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                Integer.TryParse(NewValue, aboolean)
                            Case clsDataKonfig.DataKonfigTyp._Numeric 'Double oder float
                                Double.TryParse(NewValue, adouble)
                            Case clsDataKonfig.DataKonfigTyp._String
                                astring = NewValue
                            Case clsDataKonfig.DataKonfigTyp._String
                                astring = NewValue
                        End Select

                        ' Logged before posting, so the log entry exists even when the post fails.
                        Dim tryDKout As String = String.Format(SiMon_Languages.Resources.user_dk_changes, CacheInstance.UserName, myDK.sName, myDK.LastValue, NewValue)

                        CacheInstance.TryDKLog(tryDKout)
                        If DoActivityLog = 1 Then
                            CacheInstance.DoActivityLogDKChange(myDK.sName, myDK.LastValue, NewValue, "")
                        End If
                        Debug.Print(myDK.LastValue & " " & NewValue)

                        Select Case valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Integer 'Integer 4byte / Int32
                                theConnection.PostDKToWebsocket(myDK, aboolean, "")
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                theConnection.PostDKToWebsocket(myDK, aboolean, "")
                            Case clsDataKonfig.DataKonfigTyp._Numeric 'Double oder float
                                theConnection.PostDKToWebsocket(myDK, adouble, "")
                            Case clsDataKonfig.DataKonfigTyp._String
                                theConnection.PostDKToWebsocket(myDK, astring, "")
                            Case clsDataKonfig.DataKonfigTyp._String
                                theConnection.PostDKToWebsocket(myDK, astring, "")
                        End Select
                    Next
                End If
            End If
        Catch ex As Exception
            ' Catches conversion failures such as a non-numeric limit, as well as lookup and
            ' posting errors. The click ends after logging, and targets already posted stay as
            ' they were sent.
            Logging.LogError(ex)
        End Try

    End Sub


End Class
