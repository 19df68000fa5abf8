' Builds metadata comment lines for a macro from a parser's view of its code, in two forms. The
' template line describes the template's inputs, and the macro line records which template a macro
' uses and what each placeholder input is replaced with. The constructor decides once, from
' whether metadata exists and whether it parsed, which working copy to start from, at which
' 1-based line the metadata goes, and whether it replaces that line or is inserted. Callers then
' register replacements through AddOrUpdateInputReplacement and UpdateMacroConfigID and read the
' results through the Generate and TryGenerate methods. Both kinds of line start with "'meta: ",
' which the parser base still recognises because it compares its "'Meta:" marker
' case-insensitively.
Imports Newtonsoft.Json
Imports System.Text

Public Class clsMacroMetaDataGenerator
    Implements IMacroMetaDataGenerator
    Const _MetaFormat As String = "'meta: {0}"

    Friend ReadOnly _Parser As IMacroTemplateMetaDataParser
    Friend ReadOnly _AvailableInputs As List(Of clsIODKMetaData) = New List(Of clsIODKMetaData)
    Friend ReadOnly _ReplaceableInputs As List(Of clsIODKMetaData) = New List(Of clsIODKMetaData)
    Friend ReadOnly _MacroReplaces As Dictionary(Of String, clsMacroReplacesMetaData) = New Dictionary(Of String, clsMacroReplacesMetaData)
    Friend ReadOnly _MacroCodeLines As List(Of String) = New List(Of String)
    ''' <summary>
    ''' This is a 1-based line number; TryGenerateFullMacroTemplateCode subtracts one from it to get
    ''' the array index.
    ''' </summary>
    Friend ReadOnly _MetaDataCodeLine As Integer
    Friend ReadOnly _MetaDataCodeLineBehaviour As CodeLineBehaviour
    Friend _MacroConfigID As String = ""
    Friend _WorkingMetaDataCopyForTemplate As clsMacroTemplateMetaData
    ''' <summary>
    ''' This is False only when a meta line exists but did not parse, and in that case
    ''' TryGenerateFullMacroTemplateCode refuses to produce code.
    ''' </summary>
    Friend _AllowSettingMetaData As Boolean

    Public Sub New(parser As IMacroTemplateMetaDataParser, Optional existingMetaData As clsMacroTemplateMetaData = Nothing)
        If parser Is Nothing Then
            Throw New ArgumentNullException()
        End If

        _Parser = parser

        If Not TrySetMacroCodeLines(parser) Then
            Throw New ArgumentException("Could not set macro code lines")
        End If

        Dim triggerDKExists As Boolean = parser.DoesTriggerDKExists
        Dim hasMetaData As Boolean = parser.HasMetaData()
        Dim foundInCodeLine As Integer = -1
        Dim isMetaDataInCorrectFormat As Boolean = parser.IsMetaDataInCorrectFormat(foundInCodeLine)

        ' A passed existingMetaData wins over whatever the parser supplies, in every branch below.
        Dim defaultMetaData As Func(Of clsMacroTemplateMetaData, clsMacroTemplateMetaData) = Function(meta) If(existingMetaData, meta)

        If hasMetaData Then
            If isMetaDataInCorrectFormat Then
                GenerateWorkingCopyFromMetaData(defaultMetaData(parser.GetFullMetaData()))
                _MetaDataCodeLine = foundInCodeLine
                _MetaDataCodeLineBehaviour = CodeLineBehaviour.Replace
                _AllowSettingMetaData = True
            Else
                ' The metadata is present but unreadable, so generation starts from empty metadata
                ' and rewriting is forbidden; the line number and behaviour keep their field
                ' defaults.
                GenerateWorkingCopyFromMetaData(defaultMetaData(parser.GetEmptyMetaData()))
                _AllowSettingMetaData = False
            End If
        Else
            GenerateWorkingCopyFromMetaData(defaultMetaData(parser.GetEmptyMetaData()))
            _AllowSettingMetaData = True
            _MetaDataCodeLine = If(triggerDKExists, 2, 1)
            _MetaDataCodeLineBehaviour = CodeLineBehaviour.Add
            Exit Sub
        End If

        If _WorkingMetaDataCopyForTemplate Is Nothing Then
            Throw New ArgumentException("Could not create working metadata copy")
        End If
    End Sub

    Private Function TrySetMacroCodeLines(parser As IMacroTemplateMetaDataParser) As Boolean
        Dim code() = parser?.GetMacroCodeLines()

        If code Is Nothing Then
            Return False
        End If

        _MacroCodeLines.AddRange(code)

        Return True
    End Function

    Private Shared Function IsIOAReplaceableInput(ioItem As clsIODKMetaData) As Boolean
        If ioItem.IOElementType <> IOElementType.Input Then
            Return False
        End If

        If Not ioItem.IsPlaceholder Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(ioItem.PName) Then
            Return False
        End If

        Return True
    End Function

    Private Sub GenerateWorkingCopyFromMetaData(Metadata As clsMacroTemplateMetaData)
        ' The template copy is a deep clone, but both input lists are filled from the passed
        ' object's own InputDK items.
        _WorkingMetaDataCopyForTemplate = Metadata.DeepClone
        Dim allItems As List(Of clsIODKMetaData) = Metadata.InputDK
        ' Only inputs accepted by IsIOAReplaceableInput (Input type, placeholder, non-blank PName)
        ' can later receive replacements.
        Dim replaceableItems As List(Of clsIODKMetaData) = allItems.Where(Function(x) IsIOAReplaceableInput(x)).ToList
        _AvailableInputs.Clear()
        _AvailableInputs.AddRange(allItems)
        _ReplaceableInputs.Clear()
        _ReplaceableInputs.AddRange(replaceableItems)
    End Sub

    Public Sub UpdateMacroConfigID(id As String) Implements IMacroMetaDataGenerator.UpdateMacroConfigID
        _MacroConfigID = id
    End Sub

    Public Function AddOrUpdateInputReplacement(InputIdentifier As String, ReplacementValue As String, DataType As clsDataKonfig.DataKonfigTyp, Optional replacementType As MetaValueInputType = MetaValueInputType.DataKonfig) As Boolean Implements IMacroMetaDataGenerator.AddOrUpdateInputReplacement
        ' PName is matched with case-sensitive String.Equals, unlike clsIODKMetaData.Equals, so
        ' "amount" does not find an input named "Amount".
        Dim onlyReplacable As clsIODKMetaData = _ReplaceableInputs.FirstOrDefault(Function(x) x.PName.Equals(InputIdentifier))
        If onlyReplacable Is Nothing Then
            Trace.WriteLine($"Cannot replace sname for input {InputIdentifier}, because PName was not set")
            Return False
        End If
        Dim newReplace = New clsMacroReplacesMetaData() With {
                .ValueType = DataType,
                .InputType = replacementType,
                .Value = ReplacementValue
            }
        ' Replacements are keyed by input identifier, so a second call for the same input
        ' overwrites the first and the last value wins.
        If _MacroReplaces.ContainsKey(InputIdentifier) Then
            _MacroReplaces(InputIdentifier) = newReplace
        Else
            _MacroReplaces.Add(InputIdentifier, newReplace)
        End If

        Return True
    End Function

    Public Function GenerateMacroTemplateMetaDataString() As String Implements IMacroMetaDataGenerator.GenerateMacroTemplateMetaDataString
        Dim string2Write As String = JsonConvert.SerializeObject(_WorkingMetaDataCopyForTemplate)
        If String.IsNullOrWhiteSpace(string2Write) Then
            Return Nothing
        Else
            Return String.Format(_MetaFormat, string2Write)
        End If
    End Function

    Public Function GenerateMacroTemplateMetaData() As clsMacroTemplateMetaData Implements IMacroMetaDataGenerator.GenerateMacroTemplateMetaData
        ' Returns the held instance itself, so any changes the caller makes show up in later
        ' template metadata strings.
        Return _WorkingMetaDataCopyForTemplate
    End Function

    Public Function TryGenerateFullMacroTemplateCode(ByRef output As String) As Boolean Implements IMacroMetaDataGenerator.TryGenerateFullMacroTemplateCode
        output = Nothing

        If Not _AllowSettingMetaData Then
            Return False
        End If

        Dim fullCodeSb As StringBuilder = New StringBuilder()
        ' Example: with a trigger line and no metadata, _MetaDataCodeLine is 2, giving index 1,
        ' and Add yields the trigger line, the meta line, then the former second line. With
        ' Replace, the line at this index is dropped and the meta line takes its place.
        Dim metaDataCodeLine As Integer = _MetaDataCodeLine - 1
        ' The lines are re-read from the parser rather than taken from _MacroCodeLines.
        Dim code() As String = _Parser.GetMacroCodeLines()
        Dim metaDataLineText As String = GenerateMacroTemplateMetaDataString()

        For i = 0 To code.Length - 1
            If i = metaDataCodeLine Then
                fullCodeSb.AppendLine(metaDataLineText)
                If _MetaDataCodeLineBehaviour = CodeLineBehaviour.Add Then
                    fullCodeSb.AppendLine(code(i))
                End If
            Else
                fullCodeSb.AppendLine(code(i))
            End If
        Next

        ' The split code ends without a line break, so the last AppendLine's break is taken off again.
        If fullCodeSb.Length > 0 Then fullCodeSb.Length -= Environment.NewLine.Length
        output = fullCodeSb.ToString()

        Return True
    End Function

#Region "Macro Metadata"
    Public Function GenerateMacroMetaDataString() As String Implements IMacroMetaDataGenerator.GenerateMacroMetaDataString
        Dim Metadata As String = JsonConvert.SerializeObject(GenerateMacroMetaData)
        If String.IsNullOrWhiteSpace(Metadata) Then
            Return Nothing
        End If

        Return String.Format(_MetaFormat, Metadata)
    End Function

    Public Function GenerateMacroMetaData() As clsMacroMetaData Implements IMacroMetaDataGenerator.GenerateMacroMetaData
        ' A new object is built on every call. ID stays "" until UpdateMacroConfigID is called,
        ' and MacroTemplate names the template by the parser's SName.
        Dim myMacro As clsMacroMetaData = New clsMacroMetaData() With {
            .ID = _MacroConfigID,
            .MacroTemplate = _Parser.GetSName(),
            .MetaMacroType = MetaMacroType.Templated
            }

        For Each item In _MacroReplaces
            myMacro.Replaces.Add(item.Key, item.Value)
        Next

        Return myMacro
    End Function

    Public Function TryGenerateFullMacroCode(ByRef output As String) As Boolean Implements IMacroMetaDataGenerator.TryGenerateFullMacroCode
        ' The output holds only the metadata line, not any macro code, and success means that line
        ' is non-blank.
        output = GenerateMacroMetaDataString()

        Return Not String.IsNullOrWhiteSpace(output)
    End Function
#End Region
End Class
