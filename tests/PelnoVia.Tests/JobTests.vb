Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports PelnoVia

''' <summary>One short test per job that 002_PelnoVia offers a caller, through its own classes.</summary>
Public Class JobTests

    Private Shared Function Crypt(pass As String, salt As String) As CryptWithSalt
        Return New CryptWithSalt(CryptWithSalt.ConvertToSecureString(pass), CryptWithSalt.ConvertToSecureString(salt))
    End Function

    <Fact>
    Public Sub ShallowEquals_ComparesOnlyMarkedProperties()
        ' a and b differ only in sName, and ShallowEquals still reports them equal (IsT0), so
        ' sName is not one of the properties it compares.
        Dim a As New clsFormel With {.sName = "f1", .bez = "B", .formel = "x = 1", .IstAktiv = 1}
        Dim b As New clsFormel With {.sName = "f2", .bez = "B", .formel = "x = 1", .IstAktiv = 1}
        Assert.True(a.ShallowEquals(b).IsT0)
        ' Changing formel and IstAktiv makes AsT1 list exactly those two property names; they are
        ' sorted first so the assertion does not depend on the order ShallowEquals reports them
        ' in.
        b.formel = "x = 2" : b.IstAktiv = 0
        Dim names = a.ShallowEquals(b).AsT1.UnequalProperties.Select(Function(p) p.Name).OrderBy(Function(n) n)
        Assert.Equal({"formel", "IstAktiv"}, names)
    End Sub

    <Fact>
    Public Sub DataKonfig_NumericValuesGiveCourseMeanAndRange()
        ' TimeperiodHistory is 3 and four values arrive a minute apart, so the expectations below
        ' fit a window holding only the last three values 4, 9 and 2, with 8 dropped.
        Dim dk As New clsDataKonfig With {.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .TimeperiodHistory = 3}
        Dim t As New Date(2024, 1, 1)
        For Each v In {8.0, 4.0, 9.0, 2.0}
            dk.lastvaluenumeric = v
            dk.lastvalueupdate = t
            t = t.AddMinutes(1)
        Next
        ' course is -1 because the newest value 2 is below the one before it, 9.
        Assert.Equal(-1, dk.course)
        Assert.Equal(9.0, dk.beforelastvaluenumeric)
        ' The expected 5.0 is (4 + 9 + 2) / 3, the mean of the three values in the window.
        Assert.Equal(5.0, dk.Median)
        ' Values are listed newest first, and each one is followed by "|".
        Assert.Equal("2|9|4|", dk.StringOfLastValues)
        ' Max and min come from the same three values: 9 and 2. The 8 is outside the window.
        Assert.Equal(9.0, dk.TimeperiodMaxValue)
        Assert.Equal(2.0, dk.TimeperiodMinValue)
        Assert.Equal(2.0, dk.LastValue2Double)
    End Sub

    <Fact>
    Public Sub MacroTemplate_RenameRegeneratesMetaLine_AndMacroFromTemplateParsesBack()
        ' a template without meta data gets its meta line after the TriggerDK line
        Dim templ As New clsMacroTemplateMetaData With {.SName = "T1", .Header = "Head", .Description = "Desc"}
        templ.InputDK.Add(New clsIODKMetaData(IOElementType.Input) With {.PName = "in1", .Header = "Input"})
        ' The code has a TriggerDK line and one body line but no meta line, so generation has to
        ' insert the meta line between them.
        Dim code = "'TriggerDK: @Minute" & vbLf & "SI.MacroWert(""a"") = 1"
        Dim code2 As String = Nothing
        ' The generator reads the existing code through the parser and writes templ's metadata
        ' into it. The full text comes back in code2.
        Assert.True(New clsMacroMetaDataGenerator(New clsMacroTemplateMetaDataParser("T1", code), templ).TryGenerateFullMacroTemplateCode(code2))

        ' renaming the template rewrites the meta line in place (the program's own join)
        Dim vorlage As New clsMacroVorlage With {.sName = "T1", .MacroText = code2}
        vorlage.SetIdentifier("T2")
        ' Splitting at Environment.NewLine gives exactly three parts, so the rewritten text joins
        ' its lines with Environment.NewLine even though the input used vbLf.
        Dim lines = vorlage.MacroText.Split(Environment.NewLine)
        Assert.Equal(3, lines.Length)
        Assert.Equal("'TriggerDK: @Minute", lines(0))
        Assert.Equal("SI.MacroWert(""a"") = 1", lines(2))
        Dim parser As New clsMacroTemplateMetaDataParser(vorlage)
        Dim found As Integer
        Assert.True(parser.IsMetaDataInCorrectFormat(found))
        ' The meta line is lines(1) in the zero-based split, yet found is 2, so the out value
        ' counts lines from 1.
        Assert.Equal(2, found)
        ' templ takes the new name so that Equals checks that every other field survived the
        ' rename and the reparse.
        templ.SName = "T2"
        Assert.True(templ.Equals(parser.GetFullMetaData()))

        ' a macro made from the template: replacement of the placeholder input
        Dim gen As New clsMacroMetaDataGenerator(parser)
        Assert.True(gen.AddOrUpdateInputReplacement("in1", "DK_A", clsDataKonfig.DataKonfigTyp._Numeric))
        gen.UpdateMacroConfigID("M1")
        Dim macroCode As String = Nothing
        Assert.True(gen.TryGenerateFullMacroCode(macroCode))
        ' The generated macro is parsed back on its own: the template name comes from the rename,
        ' the ID from UpdateMacroConfigID and the replacement value from
        ' AddOrUpdateInputReplacement.
        Dim mp As New clsMacroMetaDataParser("m1", macroCode)
        Assert.True(mp.HasValidMetaData())
        Assert.Equal("T2", mp.GetMacroTemplate())
        Assert.Equal("M1", mp.GetFullMetaData().ID)
        Assert.Equal("DK_A", mp.GetReplaces()("in1").Value)
    End Sub

    <Fact>
    Public Sub CustomTriggerMacro_GeneratedCodeParsesBack()
        ' Only an ID, a target and a source are given, and the generator builds the whole macro
        ' from them.
        Dim gen As New clsCustomTriggerMacroMetaDataGenerator
        gen.UpdateMacroConfigID("C1")
        gen.SetValueTargetDataKonfig("DK_T")
        gen.SetValueSourceDataKonfig("DK_S")
        Dim code As String = Nothing
        Assert.True(gen.TryGenerateFullMacroCode(code))
        Dim p As New clsMacroMetaDataParser("c1", code)
        Assert.Equal(MetaMacroType.CustomMacro, p.GetMetaMacroType())
        ' The source data point becomes the macro's only trigger, and the code ends with a line
        ' copying the source value to the target.
        Assert.Equal({"DK_S"}, p.GetMacroTriggerDKs())
        Assert.EndsWith("SI.MacroWert(""DK_T"") = SI.MacroWert(""DK_S"")", code)
    End Sub

    <Fact>
    Public Sub Formula_GeneratedMetaLineParsesBack()
        ' The formula has two body lines joined by vbLf and no meta line yet.
        Dim f As New clsFormel With {.sName = "F1", .formel = "Result = 1" & vbLf & "Result += 2"}
        Dim gen As New clsFormulaMetaDataGenerator(New clsFormulaMetaDataParser(f))
        gen.UpdateFormulaConfigID("ID7")
        Dim code As String = Nothing
        Assert.True(gen.TryGenerateFullFormulaCode(code))
        f.formel = code
        Dim p As New clsFormulaMetaDataParser(f)
        Assert.True(p.HasValidMetaData())
        Assert.Equal("ID7", p.GetFullMetaData().ID)
        ' Skip(1) drops the meta line, which the generator puts first. A formula meta line that is
        ' not first counts as wrong format (see RuleTests).
        Assert.Equal({"Result = 1", "Result += 2"}, p.GetMacroCodeLines().Skip(1))
        ' rewriting the code again keeps the ID its meta line holds
        Assert.True(New clsFormulaMetaDataGenerator(p).TryGenerateFullFormulaCode(code))
        f.formel = code
        Assert.Equal("ID7", New clsFormulaMetaDataParser(f).GetFullMetaData().ID)
    End Sub

    <Fact>
    Public Sub IniFile_IsParsedWithoutDecryption()
        ' Passwords are left as written (decryptPasswords False) and there is no Crypt key: both
        ' would go through Windows DPAPI (clsWinEncryption), which does not work on Linux.
        Dim path = IO.Path.GetTempFileName()
        ' DBSERVERC is padded with spaces and comes back as "srvC", so values are trimmed.
        ' DBTYPE=2 maps to sqlserver.
        File.WriteAllText(path, String.Join(vbCrLf, "[DB]", "DBTYPE=2", "DBSERVERC= srvC ", "DBSERVERH=srvH",
                                            "DBC=conf.fdb", "DBH=hist.fdb", "DBUserC=uc", "DBUserH=uh", "DBPassC=pc", "DBPassH=ph"))
        Try
            Dim ini = New IniRegexParser().ParseIni(path, False)
            Assert.Equal(enumDBType.sqlserver, ini.DBType)
            Assert.Equal({"srvC", "srvH", "conf.fdb", "hist.fdb", "uc", "uh", "pc", "ph"},
                         {ini.DBServerC, ini.DBServerH, ini.DBNameC, ini.DBNameH, ini.DBUserC, ini.DBUserH, ini.DBPassC, ini.DBPassH})
            ' With type, servers, names, users and passwords all set, IsValidInit is True; a
            ' missing file gives False (see RuleTests).
            Assert.True(ini.IsValidInit())
            ' With no Crypt key in the file, CryptPW reads back as this fixed text.
            Assert.Equal("<CryptPassword>", CryptWithSalt.ConvertToUnsecureString(ini.CryptPW))
        Finally
            ' GetTempFileName has already created the file, so Finally deletes it even when an
            ' assertion fails.
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub UserPassword_HashWithStoredSaltMatches_WrongPasswordDoesNot()
        Dim u As New clsUser With {.Benutzername = "anna"}
        ' SetPassword fills PasswortHash, HashSalt and HashIterations. Passwort is the hash bytes
        ' as decimal numbers joined by spaces, because String.Join formats each byte with
        ' ToString.
        u.SetPassword("Geheim#1")
        Assert.Equal(clsUser.BasicHashLength, u.PasswortHash.Length)
        Assert.Equal(String.Join(" ", u.PasswortHash), u.Passwort)
        ' the check the server makes (003 SQLDBHandlingFirebird.22): hash the input with the stored salt
        Dim check = Function(pw As String) SiMonUserCrypt.GenerateHash(Text.Encoding.UTF8.GetBytes(pw), u.HashSalt, u.HashIterations, u.PasswortHash.Length)
        ' The same password hashed with the stored salt, iteration count and length gives the
        ' stored hash. Changing only the case of one letter gives a different hash.
        Assert.Equal(u.PasswortHash, check("Geheim#1"))
        Assert.NotEqual(u.PasswortHash, check("geheim#1"))
    End Sub

    <Fact>
    Public Sub LoginFileLines_GiveProfilesAndPasswords()
        ' The lines are a "#" header, a blank line, two six-field lines and a two-field line. Two
        ' profiles result, so the comment, blank and short lines are all skipped.
        Dim lines = {"# group|display|user|pw|router|host", "", "Home|My PC|admin|pw1|1|router1", "Lab|Bench|bob|pw2|0|10.0.0.5", "short|line"}
        Dim profiles = clsUserProfile.LoadProfilesFromFileLines(lines)
        Assert.Equal(2, profiles.Count)
        ' The first profile is expected to match one built from its user, router name and router
        ' flag alone.
        Assert.True(profiles(0).Equals(clsUserProfile.CreateUser("admin", "router1", True)))
        Assert.True(clsUserProfile.CreateUser("admin", "router1", True, forceRouter:=True).ForceRouterConnection)
        ' a container without profiles outside a bag is not equal to one that has them
        Assert.False(New clsUserProfileContainer(profiles:=profiles).Equals(New clsUserProfileContainer(profiles:=profiles, profilesWithoutBag:=profiles)))
        ' Router flag 0 with an IP address as host gives a Lokal profile.
        Assert.Equal(UserProfileType.Lokal, profiles(1).ProfileType)
        ' The passwords come from the second loader, in file order.
        Assert.Equal({"pw1", "pw2"}, clsUserProfile.LoadProfilesAndPasswordsFromFileLines(lines).Select(Function(x) x.Pwd))
        ' "BENCH" matches the profile whose display field is "Bench", so case is ignored. The
        ' first profile does not match "bench", and after that failed filter it is no longer
        ' visible.
        Assert.True(profiles(1).ApplyFilterString("BENCH"))
        Assert.False(profiles(0).ApplyFilterString("bench"))
        Assert.False(profiles(0).IsProfileVisible)
    End Sub

    <Fact>
    Public Sub VersionCompare_OperatorStringAndSignificantParts()
        Assert.Equal(VersionCompareOperator.GreaterOrEqual, GetVersionCompareOperator(">="))
        ' With 2 significant parts, only 1.2 is compared, so 9 and 5 in the build do not matter.
        ' With 3 parts, 9 > 5 makes the left version greater.
        Assert.True(New Version(1, 2, 9).IsEqualTo(New Version(1, 2, 5), 2))
        Assert.True(New Version(1, 2, 9).IsGreaterThan(New Version(1, 2, 5), 3))
    End Sub

    <Fact>
    Public Sub SerialiseAndCompress_RoundTrips()
        ' bez and formel hold non-ASCII and XML-special characters that the round trip must keep.
        ' ID is asserted separately below.
        Dim f As New clsFormel With {.ID = 4, .sName = "F", .bez = "Zähler ü", .formel = "a < b & c", .IstAktiv = 1}
        Dim back = DecompressAndDeserialize(Of clsFormel)(SerialiseAndCompress(f))
        Assert.True(f.ShallowEquals(back).IsT0)
        Assert.Equal(4L, back.ID)
        Assert.Equal("äöü €", DecompressString(CompressString("äöü €")))
    End Sub

    <Fact>
    Public Sub SendUDP_ReachesListenerOnLoopback()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndPoint.
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port = CType(listener.Client.LocalEndPoint, IPEndPoint).Port
            Dim key = Crypt("udp-pass", "udp-salt")
            ' The decrypted packet is the name, the instance type as a number (1 for _Host) and
            ' the items, all joined by "|". The datagram carries the encrypted string as ASCII.
            modNetwork.SendUDP("sensor1", clsSiMonInstanz.InstanzTyp._Host, IPAddress.Loopback, port, New List(Of String) From {"a", "b"}, key)
            ' ReceiveAsync can start after the send because the datagram waits in the socket's
            ' buffer.
            Dim receive = listener.ReceiveAsync()
            Assert.True(receive.Wait(5000), "no datagram arrived on 127.0.0.1")
            Assert.Equal("sensor1|1|a|b", key.Decrypt(Text.Encoding.ASCII.GetString(receive.Result.Buffer)))
        End Using
    End Sub

    <Fact>
    Public Sub LoadProfile_SeriesBecomeHourlyValues()
        ' Each row of the 2×3 array becomes one series: row 1 gives 4, 5 and 6.
        Dim lg As New clsLastgang With {.CalculatedValues = New Double(,) {{1, 2, 3}, {4, 5, 6}}}
        Dim queues = lg.LastgangToValueTimeQueueComplete()
        Assert.Equal(2, queues.Count)
        Assert.Equal({4.0, 5.0, 6.0}, queues(1).Select(Function(v) v.WertNumeric))
        Dim coll = lg.LastgangToValueTimeCollection(1)
        ' Items are an hour apart, so item 2 of row 1 is stamped two hours after the first slot
        ' and holds 6.
        Assert.Equal(New Date(2000, 1, 1, 2, 0, 0), coll(2).Datum)
        Assert.Equal(6.0, coll(2).WertNumeric)
    End Sub

    <Fact>
    Public Sub CryptWithSalt_DecryptGivesInputBack_WrongPassDoesNot()
        ' With a wrong pass, Decrypt may throw CryptographicException or return other text. The
        ' test passes in either case, as long as the original text does not come back.
        Dim enc = Crypt("pass", "salt").Encrypt("Wert|42|ä")
        Assert.Equal("Wert|42|ä", Crypt("pass", "salt").Decrypt(enc))
        Dim wrong As String
        Try
            wrong = Crypt("pass2", "salt").Decrypt(enc)
        Catch ex As System.Security.Cryptography.CryptographicException
            wrong = Nothing
        End Try
        Assert.NotEqual("Wert|42|ä", wrong)
    End Sub

    <Fact>
    Public Sub LanguageResource_KeyGivesText()
        ' A lowercase key finds the resource text "Date:". Any key present in the resources gives
        ' non-blank text.
        Assert.Equal("Date:", SiMon_Languages.Resources.ResourceManager.GetString("date:"))
        Assert.False(String.IsNullOrWhiteSpace(SiMon_Languages.Resources.add))
    End Sub

End Class
