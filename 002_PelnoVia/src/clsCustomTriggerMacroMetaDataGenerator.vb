' Collects macro settings through setter calls and renders them as macro text. The first line is
' the 'meta: prefix plus the JSON of a clsMacroMetaData holding the config ID, the CustomMacro
' type and the trigger names. That line is optionally followed by a line that assigns one macro
' value from another. All state lives in private fields, so the setters must run before the
' Generate and TryGenerate methods, and later setter calls change what the next generation
' returns.
Imports Newtonsoft.Json

Public Class clsCustomTriggerMacroMetaDataGenerator
    Implements ICustomTriggerMacroMetaDataGenerator

    ''' <summary>
    ''' Holds at most one name, because SetTrigger clears the list before adding.
    ''' </summary>
    Private ReadOnly _TriggerDKCollection As New List(Of String)
    Private _MacroConfigID As String = ""
    ''' <summary>
    ''' Kept separate from the name so that an empty name still counts as set for
    ''' TryGenerateFullMacroCode.
    ''' </summary>
    Private _ValueTargetDKHasBeenSet As Boolean = False
    Private _ValueSourceDKHasBeenSet As Boolean = False
    Private _ValueTargetDK As String = ""
    Private _ValueSourceDK As String = ""

    Private Const _MetaFormat As String = "'meta: {0}"
    ''' <summary>
    ''' The target goes on the left and the source on the right: target "B" with source "A" gives
    ''' SI.MacroWert("B") = SI.MacroWert("A").
    ''' </summary>
    Private Const _TriggerFormat As String = "SI.MacroWert(""{0}"") = SI.MacroWert(""{1}"")"

    Public Sub UpdateMacroConfigID(id As String) Implements ICustomTriggerMacroMetaDataGenerator.UpdateMacroConfigID
        _MacroConfigID = id
    End Sub

    Public Sub SetTrigger(dksname As String) Implements ICustomTriggerMacroMetaDataGenerator.SetTrigger
        _TriggerDKCollection.Clear()
        _TriggerDKCollection.Add(dksname)
    End Sub

    Public Sub SetTrigger(dk As clsDataKonfig) Implements ICustomTriggerMacroMetaDataGenerator.SetTrigger
        ' dk must not be Nothing, and only its sName is used.
        SetTrigger(dk.sName)
    End Sub

    Public Sub SetValueTargetDataKonfig(dksname As String) Implements ICustomTriggerMacroMetaDataGenerator.SetValueTargetDataKonfig
        _ValueTargetDK = dksname
        _ValueTargetDKHasBeenSet = True
    End Sub

    Public Sub SetValueTargetDataKonfig(dk As clsDataKonfig) Implements ICustomTriggerMacroMetaDataGenerator.SetValueTargetDataKonfig
        SetValueTargetDataKonfig(dk.sName)
    End Sub

    Public Sub SetValueSourceDataKonfig(dksname As String,
                                        Optional isTrigger As Boolean = True) Implements ICustomTriggerMacroMetaDataGenerator.SetValueSourceDataKonfig
        _ValueSourceDK = dksname
        _ValueSourceDKHasBeenSet = True

        ' By default the source also becomes the single trigger and replaces any earlier one. Pass
        ' isTrigger False to keep the existing trigger.
        If isTrigger Then SetTrigger(dksname)

    End Sub

    Public Sub SetValueSourceDataKonfig(dk As clsDataKonfig,
                                        Optional isTrigger As Boolean = True) Implements ICustomTriggerMacroMetaDataGenerator.SetValueSourceDataKonfig
        SetValueSourceDataKonfig(dk.sName, isTrigger)
    End Sub

    Public Function GenerateMacroMetaDataString() As String Implements ICustomTriggerMacroMetaDataGenerator.GenerateMacroMetaDataString
        Dim JsonText As String = JsonConvert.SerializeObject(GenerateMacroMetaData)
        If String.IsNullOrWhiteSpace(JsonText) Then Return Nothing
        Return String.Format(_MetaFormat, JsonText)
    End Function

    Public Function GenerateMacroMetaData() As clsMacroMetaData Implements ICustomTriggerMacroMetaDataGenerator.GenerateMacroMetaData
        Dim output As New clsMacroMetaData With {
            .ID = _MacroConfigID,
            .MetaMacroType = MetaMacroType.CustomMacro
        }

        For Each trigger As String In _TriggerDKCollection
            output.MacroTriggerDKs.Add(trigger)
        Next

        Return output
    End Function

    Public Function TryGenerateFullMacroCode(ByRef output As String) As Boolean Implements ICustomTriggerMacroMetaDataGenerator.TryGenerateFullMacroCode
        Dim mmdString As String = GenerateMacroMetaDataString()

        ' Both the target and the source setters must have been called; otherwise the output is
        ' the meta line alone.
        If _ValueTargetDKHasBeenSet AndAlso
           _ValueSourceDKHasBeenSet Then

            Dim macroString As String = String.Format(_TriggerFormat, _ValueTargetDK, _ValueSourceDK)

            output = mmdString & System.Environment.NewLine & macroString

        Else
            output = mmdString
        End If

        ' Success depends only on the meta line, because the assignment line is never blank.
        Return Not String.IsNullOrWhiteSpace(output)
    End Function

End Class
