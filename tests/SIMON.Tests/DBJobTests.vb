''' <summary>One short test per job the DB layer offers its caller, against the local Firebird.</summary>
Public Class DBJobTests
    Implements IClassFixture(Of FirebirdFixture)

    ''' <summary>
    ''' The handler is shared through FirebirdFixture, which xUnit creates once and passes to each
    ''' test instance of this class.
    ''' </summary>
    Private ReadOnly db As SQLDBHandlingBase
    ' names unique per run, so the tests also pass on databases an earlier run filled
    Private ReadOnly tag As String = DateTime.Now.ToString("HHmmssfff")

    Public Sub New(fixture As FirebirdFixture)
        db = fixture.DB
    End Sub

    Private Function NewDK(typ As clsDataKonfig.DataKonfigTyp) As clsDataKonfig
        ' The name Test.<type>.<tag> is unique per type and run. Saving returns 1, and the entry
        ' is then taken from _newDataConfigCache by name, so later calls can use its ID.
        Dim name = $"Test.{typ}.{tag}"
        Assert.Equal(1, db.schreibeDataKonfig(New clsDataKonfig With {.sName = name, .bez = name, .valuetyp = typ, .history = 1}, True))
        Return db._newDataConfigCache(name)
    End Function

    <Fact>
    Public Sub GetDB_Firebird_CreatesTheTablesInBothDatabases()
        Assert.IsType(Of SQLDBHandlingFirebird)(db)
        ' GibtsTabelleNew returns 0 for a table that exists and -1 for one that does not:
        ' TDATAKONFIG is in the config database but not in the history database.
        Assert.Equal(0, db.GibtsTabelleNew("TDATAKONFIG", DBConnectionType.ConfigConnection))
        Assert.Equal(0, db.GibtsTabelleNew("XNSYSTEMCONFIG", DBConnectionType.ConfigConnection))
        Assert.Equal(0, db.GibtsTabelleNew("TDATAWERTENUMERIC", DBConnectionType.HistoryConnection))
        Assert.Equal(0, db.GibtsTabelleNew("XNSYSTEMHISTORY", DBConnectionType.HistoryConnection))
        Assert.Equal(-1, db.GibtsTabelleNew("TDATAKONFIG", DBConnectionType.HistoryConnection))
    End Sub

    <Fact>
    Public Sub DBVersion_IsTheLastUpdateInBothDatabases()
        ' The property and both databases' version rows must all agree on the same version text.
        Assert.Equal("10.10", db.DBVersion)
        Assert.Equal("10.10", db.getDBVersion(DBConnectionType.ConfigConnection).WERTTEXT)
        Assert.Equal("10.10", db.getDBVersion(DBConnectionType.HistoryConnection).WERTTEXT)
    End Sub

    <Fact>
    Public Sub User_SavedAndLoggedIn_WrongPasswordRefused()
        Dim user As New clsUser With {.Benutzername = "tester" & tag, .startupSchema = "start"}
        user.SetPassword("geheim")
        Assert.Equal(1, db.schreibeUser(user))
        ' The right password returns the saved user with its startup schema, UserLogin on that
        ' user gives a positive result, and a wrong password returns Nothing.
        Dim back = db.UserLoginWithUserReturning("tester" & tag, "geheim")
        Assert.NotNull(back)
        Assert.Equal("start", back.startupSchema)
        Assert.True(db.UserLogin(back) > 0)
        Assert.Null(db.UserLoginWithUserReturning("tester" & tag, "falsch"))
    End Sub

    <Fact>
    Public Sub DataKonfig_SavedAndReadBack()
        Dim dk = NewDK(clsDataKonfig.DataKonfigTyp._Integer)
        Dim back = db.LoadDataKonfigBySName(dk.sName)
        Assert.True(back.ID > 0)
        Assert.Equal(clsDataKonfig.DataKonfigTyp._Integer, back.valuetyp)
        Assert.Equal(1, back.history)
        ' saving it again keeps changed ignore values; a new one gives its new ID back
        back.IgnoreValuesString = "5"
        db.schreibeDataKonfigBySNameWithoutReloadWithLastValue(back)
        Assert.Equal("5", db.LoadDataKonfigBySName(dk.sName).IgnoreValuesString)
        Dim fresh As New clsDataKonfig With {.sName = dk.sName & ".new", .bez = "new", .valuetyp = clsDataKonfig.DataKonfigTyp._Integer}
        ' Saving a new data point returns the same ID that loading it by name gives.
        Assert.Equal(CLng(db.schreibeDataKonfigBySNameWithoutReload(fresh)), CLng(db.LoadDataKonfigBySName(fresh.sName).ID))
    End Sub

    <Fact>
    Public Sub Value_WrittenThroughDBStack_ReadBackAsHistory()
        Dim dk = NewDK(clsDataKonfig.DataKonfigTyp._Numeric)
        Dim t As New Date(2024, 5, 1, 12, 0, 0)
        ' Both writes go through the DB stack, so WaitForDBStack must empty it before reading.
        db.schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, t, _WertNumeric:=21.5)
        db.schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, t.AddMinutes(1), _WertNumeric:=22.5)
        WaitForDBStack()
        ' The read window is -1 s to +30 s, so only 21.5 falls inside; 22.5 at +60 s only shows up
        ' as the data point's last value.
        Dim values = db.LoadAllWerteByDataKonfigAndREALTime(dk.ID, t.AddSeconds(-1), t.AddSeconds(30))
        Assert.Equal({21.5}, values.Select(Function(v) v.WertNumeric))
        Assert.Equal(22.5, db.LoadDataKonfigBySName(dk.sName).lastvaluenumeric)
        ' the same range as one "date$value" text
        Dim text = db.GetHistoryValuesSingleString(dk.ID, t.AddSeconds(-1), t.AddSeconds(30))
        ' No "#" in the text means one entry for the one value in range, written as date$value.
        Assert.Single(text.Split("#"c))
        Assert.Contains("$21.5", text)
    End Sub

    <Fact>
    Public Sub PictureAndMacro_StoredAndLoaded()
        Assert.Equal(1, db.schreibeBild(New clsBilder With {.pfad = "img/" & tag, .Orgname = "bild" & tag, .Binary = {1, 2, 3}}))
        ' Pictures are loaded with their binary data so the three bytes can be compared.
        Dim bild = db.LoadBilder(withBinary:=True).Single(Function(b) b.Orgname = "bild" & tag)
        Assert.Equal(New Byte() {1, 2, 3}, bild.Binary)

        Assert.Equal(1, db.SchreibeMacro(New clsMacro With {.sName = "macro" & tag, .MacroText = "x = 1", .istAktiv = 1}))
        Dim macro = db.LoadMacros(True).Single(Function(m) m.sName = "macro" & tag)
        Assert.Equal("x = 1", macro.MacroText)
        ' renamed and saved again: the same row takes the new name
        macro.sName = "renamed" & tag
        ' Saving the renamed macro updates its row: the loaded macro with the new name keeps the
        ' same ID.
        Assert.Equal(1, db.SchreibeMacro(macro))
        Assert.Equal(macro.ID, db.LoadMacros(True).Single(Function(m) m.sName = "renamed" & tag).ID)
    End Sub

    <Fact>
    Public Sub SchemaXAML_IncludeFilledIn_ACycleLeftEmpty()
        ' main and part include each other. Loading main puts part's content in place of its
        ' include, while part's include of main is left empty, which ends the cycle.
        Assert.Equal(1, db.schreibeSchemaXAML(New clsSchemaXAML With {.sName = "part" & tag, .bez = "Part", .bXAML = $"<P/><SimonVis:simonInclude IncludeSchema=""main{tag}""/>"}))
        Assert.Equal(1, db.schreibeSchemaXAML(New clsSchemaXAML With {.sName = "main" & tag, .bez = "Main", .bXAML = $"<M/><SimonVis:simonInclude IncludeSchema=""part{tag}""/>"}))
        Dim titel = ""
        Assert.Equal("<M/><P/>", db.LoadSchemaXAMLBySName("main" & tag, titel))
        Assert.Equal("Main", titel)
    End Sub

    <Fact>
    Public Sub DeviceConfig_SavedAndLoaded()
        ' tag is HHmmssfff, only digits and at most 235959999, so CLng always succeeds.
        Dim id = CLng(tag)
        Assert.Equal(1, db.schreibeConfigApiClass(New clsConfigApiClass With {.ID = id, .ClassName = "Api" & tag, .ClassBody = "body"}))
        Assert.Equal("body", db.readConfigApiClassFromDB().Single(Function(c) c.ID = id).ClassBody)
    End Sub

    <Fact>
    Public Sub RawSql_DoExecuteScalar()
        Dim params As New List(Of Common.DbParameter) From {db.GetDBParameter("@bez", "version")}
        ' A parameterised count finds the single "version" row in the config database.
        ' RDB$DATABASE is Firebird's one-row system table, so selecting 42 from it gives 42.
        Assert.Equal(1, db.DoExecuteScalar("SELECT COUNT(*) FROM xnsystemconfig WHERE bez=@bez", DBConnectionType.ConfigConnection, params))
        Assert.Equal(42, db.DoExecuteScalar("SELECT 42 FROM RDB$DATABASE", DBConnectionType.HistoryConnection))
    End Sub

    <Fact>
    Public Sub DBCleaner_RemovesOldHistory()
        Dim dk = NewDK(clsDataKonfig.DataKonfigTyp._Integer)
        Dim t As New Date(2024, 1, 1)
        For i = 0 To 4
            ' Five integer values go straight into the history table, an hour apart, with values 0
            ' to 4.
            Assert.Equal(1, db.DoExecuteNonQuery("INSERT INTO TDataWerteInt (refID, Wert, Datum) VALUES (@id, @w, @d)", DBConnectionType.HistoryConnection,
                New List(Of Common.DbParameter) From {db.GetDBParameter("@id", dk.ID), db.GetDBParameter("@w", i), db.GetDBParameter("@d", t.AddHours(i))}))
        Next
        ' Keeping 2 deletes the three oldest rows and leaves values 3 and 4.
        Assert.Equal(3, db.DeleteHistoryValuesForDBCleaner(dk.ID, "TDataWerteInt", 2))
        Assert.Equal({3.0, 4.0}, db.LoadAllWerteByDataKonfigAndREALTime(dk.ID, t, t.AddDays(1)).Select(Function(v) v.WertNumeric))
    End Sub

    Private Sub WaitForDBStack()
        Dim until = DateTime.Now.AddSeconds(20)
        ' Polls every 50 ms for up to 20 s. The assertion afterwards makes a stack that never
        ' empties fail the test.
        While db.CountOfDBStack > 0 AndAlso DateTime.Now < until
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal(0L, db.CountOfDBStack)
    End Sub
End Class

''' <summary>The memory database keeps nothing: its loads come back empty.</summary>
Public Class MemoryDBTests
    <Fact>
    Public Sub GetDB_Memory_GivesTheMemoryHandler_WithEmptyLoads()
        ' With a memory-type ini, GetDB returns the memory handler: loads are empty, saving
        ' returns 0 and nothing reaches the cache.
        Dim db = DBGenService.GetDB(FirebirdFixture.IniFor(enumDBType.memory))
        Assert.IsType(Of SQLDBHandlingMemory)(db)
        Assert.Empty(db.LoadDataKonfig())
        Assert.Empty(db.LoadXNSystem())
        Assert.Equal(0, db.schreibeDataKonfig(New clsDataKonfig With {.sName = "x"}, True))
        Assert.Empty(db._newDataConfigCache)
    End Sub
End Class
