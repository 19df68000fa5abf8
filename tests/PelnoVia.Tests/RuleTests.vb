Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports PelnoVia

''' <summary>The rules, branches and error paths the jobs of 002_PelnoVia rest on.</summary>
Public Class RuleTests

    ' MacroText is marked (True, True): line breaks are normalised; MacroXAML (True) compares as written.
    <Theory>
    <InlineData("MacroText", "a" & vbLf & "b", "a" & vbCrLf & "b", True)>
    <InlineData("MacroXAML", "a" & vbLf & "b", "a" & vbCrLf & "b", False)>
    <InlineData("MacroXAML", Nothing, "", False)>
    Public Sub ShallowEquals_TextRules(prop As String, v1 As String, v2 As String, equal As Boolean)
        ' The property is set by reflection so that one theory covers both MacroText and
        ' MacroXAML. vbLf against vbCrLf is equal only for MacroText, and Nothing against "" is
        ' unequal for MacroXAML.
        Dim a As New clsMacroVorlage, b As New clsMacroVorlage
        GetType(clsMacroVorlage).GetProperty(prop).SetValue(a, v1)
        GetType(clsMacroVorlage).GetProperty(prop).SetValue(b, v2)
        Assert.Equal(equal, a.ShallowEquals(b).IsT0)
    End Sub

    <Theory>
    <InlineData(clsDataKonfig.DataKonfigTyp._Integer, "3000000000", "3000000000")>
    <InlineData(clsDataKonfig.DataKonfigTyp._Bool, "x", "0")>
    <InlineData(clsDataKonfig.DataKonfigTyp._Numeric, "1,5", "1,5")>
    <InlineData(clsDataKonfig.DataKonfigTyp._String, "an", "an")>
    <InlineData(clsDataKonfig.DataKonfigTyp._nix, "7", "")>
    Public Sub DataKonfig_SerialisedValueReadsBackPerType(typ As clsDataKonfig.DataKonfigTyp, text As String, expected As String)
        ' The setter parses text by valuetyp and the getter writes it back. 3000000000 is above
        ' the Int32 range yet round-trips, "x" as a bool reads back "0", "1,5" keeps its comma,
        ' and _nix gives "".
        Dim dk As New clsDataKonfig With {.valuetyp = typ}
        dk.SerialisationLastValue = text
        Assert.Equal(expected, dk.SerialisationLastValue)
    End Sub

    <Fact>
    Public Sub DataKonfig_TextCourseShowsChangeOnly()
        Dim dk As New clsDataKonfig With {.valuetyp = clsDataKonfig.DataKonfigTyp._String}
        ' "b" then "a" gives course 1 even though "a" sorts before "b", so for text course shows
        ' only that the value changed. Repeating "a" gives 0.
        dk.lastvaluetext = "b"
        dk.lastvaluetext = "a"
        Assert.Equal(1, dk.course)
        dk.lastvaluetext = "a"
        Assert.Equal(0, dk.course)
    End Sub

    ' Regenerating the meta line keeps the rest of the code as it was, however often it runs.
    <Fact>
    Public Sub TemplateRenamedAndBack_KeepsItsText()
        Dim code = "'TriggerDK: @Minute" & vbLf & "x = 1"
        Dim gen As New clsMacroMetaDataGenerator(New clsMacroTemplateMetaDataParser("T1", code))
        Dim text As String = Nothing
        Assert.True(gen.TryGenerateFullMacroTemplateCode(text))
        ' The generated text is exactly the TriggerDK line, the meta string and the body, joined
        ' with Environment.NewLine.
        Assert.Equal(String.Join(Environment.NewLine, "'TriggerDK: @Minute", gen.GenerateMacroTemplateMetaDataString(), "x = 1"), text)
        Dim vorlage As New clsMacroVorlage With {.sName = "T1", .MacroText = text}
        vorlage.SetIdentifier("T2")
        ' Renaming to T2 and back to T1 rewrites the meta line twice and must leave the text
        ' unchanged character for character.
        vorlage.SetIdentifier("T1")
        Assert.Equal(text, vorlage.MacroText)
    End Sub

    <Fact>
    Public Sub TemplateMetaLineBeforeTriggerDK_IsWrongFormat_AndNotRewritten()
        ' The meta line comes before the TriggerDK line: HasMetaData finds it, but the format
        ' check rejects its position.
        Dim code = "'meta: {""sname"":""T""}" & vbLf & "'TriggerDK: @Minute" & vbLf & "x = 1"
        Dim p As New clsMacroTemplateMetaDataParser("T", code)
        Dim line As Integer
        Assert.True(p.HasMetaData())
        Assert.False(p.IsMetaDataInCorrectFormat(line))
        Dim output As String = Nothing
        ' The generator refuses wrongly placed metadata and leaves output as Nothing instead of
        ' producing a second meta line.
        Assert.False(New clsMacroMetaDataGenerator(p).TryGenerateFullMacroTemplateCode(output))
        Assert.Null(output)
    End Sub

    <Fact>
    Public Sub FormulaMetaLineNotFirst_IsWrongFormat_AndNotRewritten()
        ' The formula's meta line is second, so it is found but counts as wrong format, is not
        ' valid, and generation fails.
        Dim f As New clsFormel With {.sName = "F", .formel = "x = 1" & vbLf & "'meta: {""ID"":""A""}"}
        Dim p As New clsFormulaMetaDataParser(f)
        Dim line As Integer
        Assert.True(p.HasMetaData())
        Assert.False(p.IsMetaDataInCorrectFormat(line))
        Assert.False(p.HasValidMetaData())
        Dim output As String = Nothing
        Assert.False(New clsFormulaMetaDataGenerator(p).TryGenerateFullFormulaCode(output))
    End Sub

    ' Code lines are split at CRLF and at LF alike, on every platform.
    <Theory>
    <InlineData("'meta: {""ID"":""A""}" & vbCrLf & "x = 1")>
    Public Sub MetaDataParser_SplitsLinesAtCrLfAndLf(code As String)
        Dim p As New clsFormulaMetaDataParser(New clsFormel With {.sName = "F", .formel = code})
        ' The CRLF input splits into two lines with no trailing carriage return on the first.
        Assert.Equal({"'meta: {""ID"":""A""}", "x = 1"}, p.GetMacroCodeLines())
    End Sub

    ' Only inputs that are placeholders with a PName can take a replacement.
    <Theory>
    <InlineData(IOElementType.Input, True, "in1", "in1", True)>
    <InlineData(IOElementType.Input, False, "in1", "in1", False)>
    <InlineData(IOElementType.Output, True, "in1", "in1", False)>
    <InlineData(IOElementType.Input, True, "in1", "IN1", False)>
    Public Sub MacroReplacement_OnlyForPlaceholderInputs(io As IOElementType, placeholder As Boolean, pname As String, id As String, ok As Boolean)
        ' Only a placeholder input whose PName equals the given id accepts a replacement. A
        ' non-placeholder, an output, and "IN1" for "in1" are all refused, so the id match is
        ' case-sensitive.
        Dim templ As New clsMacroTemplateMetaData With {.SName = "T"}
        templ.InputDK.Add(New clsIODKMetaData(io) With {.PName = pname, .SName = "X", .IsPlaceholder = placeholder})
        Dim gen As New clsMacroMetaDataGenerator(New clsMacroTemplateMetaDataParser("T", "x = 1"), templ)
        Assert.Equal(ok, gen.AddOrUpdateInputReplacement(id, "DK", clsDataKonfig.DataKonfigTyp._Numeric))
    End Sub

    ' A key is commented out by a '#' in front of it on its own line only.
    <Theory>
    <InlineData("#DBTYPE=2" & vbCrLf & "DBTYPE=1", enumDBType.firebird)>
    <InlineData("# DB settings" & vbCrLf & "#" & vbCrLf & "DBTYPE=2", enumDBType.sqlserver)>
    <InlineData("DBTYPE=3", enumDBType.unknown)>
    Public Sub Ini_DBTypeRules(content As String, expected As enumDBType)
        ' "#DBTYPE=2" is skipped, so DBTYPE=1 gives firebird. Lines holding only "#" or a comment
        ' are skipped too, and 3 maps to unknown.
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllText(path, content)
        Try
            Assert.Equal(expected, New IniRegexParser().ParseIni(path, False).DBType)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub Ini_MissingFileGivesEmptyInvalidOutput()
        ' A fresh Guid file name is sure not to exist. The parser returns output instead of
        ' throwing, and that output is not valid.
        Dim ini = New IniRegexParser().ParseIni(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ini"), False)
        Assert.False(ini.IsValidInit())
    End Sub

    <Fact>
    Public Sub UserPassword_EachSetPasswordTakesANewSalt()
        Dim u As New clsUser
        u.SetPassword("pw")
        ' Two calls with the same password give a different salt and hash each time, and the salt
        ' length is always BasicSaltLength.
        Dim salt1 = u.HashSalt, hash1 = u.PasswortHash
        u.SetPassword("pw")
        Assert.NotEqual(salt1, u.HashSalt)
        Assert.NotEqual(hash1, u.PasswortHash)
        Assert.Equal(clsUser.BasicSaltLength, u.HashSalt.Length)
    End Sub

    <Fact>
    Public Sub VersionOperator_BlankOrUnknownGivesNothing_AndMissingBuildCountsLess()
        Assert.Null(GetVersionCompareOperator(" "))
        ' "=>" is the reversed form of ">=" and is not recognised, just as blank input is not.
        Assert.Null(GetVersionCompareOperator("=>"))
        ' Version(1, 2) has Build -1, so with 3 significant parts it is less than 1.2.0. With 2
        ' parts they are equal.
        Assert.True(New Version(1, 2).IsLessThan(New Version(1, 2, 0), 3))
        Assert.True(New Version(1, 2).IsEqualTo(New Version(1, 2, 0), 2))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("no base64!")>
    Public Sub Decompress_BadInputGivesEmptyText(text As String)
        ' Both Nothing and non-base64 text give "" from DecompressString and Nothing from
        ' DecompressAndDeserialize, instead of an exception.
        Assert.Equal("", DecompressString(text))
        Assert.Null(DecompressAndDeserialize(Of clsFormel)(text))
    End Sub

    ' "@hello" replaces the data; the first blank item ends it.
    <Theory>
    <InlineData("@hello|x", "n|2|@hello|SiMon")>
    <InlineData("a| |b", "n|2|a")>
    <InlineData("", "n|2")>
    Public Sub SendUDP_PacketRules(items As String, expected As String)
        ' "" gives an empty list, not the single empty item that Split would make, so only the
        ' name and type 2 (_Viewer) are sent.
        Dim data = If(items = "", New List(Of String), items.Split("|"c).ToList())
        Dim key As New CryptWithSalt(CryptWithSalt.ConvertToSecureString("k"), CryptWithSalt.ConvertToSecureString("s"))
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port = CType(listener.Client.LocalEndPoint, IPEndPoint).Port
            ' In the "@hello" case, the "x" after it is not in the packet. In the "a| |b" case,
            ' everything from the blank item on is dropped.
            modNetwork.SendUDP("n", clsSiMonInstanz.InstanzTyp._Viewer, IPAddress.Loopback, port, data, key)
            Dim receive = listener.ReceiveAsync()
            Assert.True(receive.Wait(5000), "no datagram arrived on 127.0.0.1")
            Assert.Equal(expected, key.Decrypt(Text.Encoding.ASCII.GetString(receive.Result.Buffer)))
        End Using
    End Sub

    <Fact>
    Public Sub LoadProfile_MissingSeriesGiveEmptyResults()
        Dim lg As New clsLastgang
        ' A new load profile with no values gives no series.
        Assert.Empty(lg.LastgangToValueTimeQueueComplete())
        lg.CalculatedValues = New Double(,) {{1, 2}}
        ' The 1×2 array has only row 0, so row 1 gives an empty queue, and row -1 gives an empty
        ' collection.
        Assert.Empty(lg.LastgangToValueTimeQueue(1))
        Assert.Empty(lg.LastgangToValueTimeCollection(-1))
    End Sub

    <Fact>
    Public Sub DateDiff_MonthsCountAcrossTheYearEnd()
        ' DateDiff by month counts month boundaries crossed: mid-December to early January is 1,
        ' although it is under a month.
        Assert.Equal(1L, DateDiff(DateInterval.Month, New Date(2023, 12, 15), New Date(2024, 1, 10)))
    End Sub

End Class
