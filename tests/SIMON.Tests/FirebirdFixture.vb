''' <summary>
''' One Firebird handler for all DB tests, built through DBGenService.GetDB on the databases
''' `.ci/firebird.sh start` creates (settings from FIREBIRD_HOST, FIREBIRD_PORT, FIREBIRD_PASSWORD,
''' FIREBIRD_DB_DIR with that script's defaults).
''' </summary>
Public Class FirebirdFixture
    Public ReadOnly Property DB As SQLDBHandlingBase

    Public Sub New()
        DB = DBGenService.GetDB(IniFor(enumDBType.firebird))
    End Sub

    Public Shared Function IniFor(dbType As enumDBType) As clsIniOutput
        Dim env = Function(name As String, fallback As String) If(Environment.GetEnvironmentVariable(name), fallback)
        Dim server = env("FIREBIRD_HOST", "127.0.0.1") & ":" & env("FIREBIRD_PORT", "3050")
        Dim dir = env("FIREBIRD_DB_DIR", "/var/lib/firebird/3.0/data/simon-test")
        Dim pw = env("FIREBIRD_PASSWORD", "masterkey")
        Return New clsIniOutput With {.DBType = dbType, .DBServerC = server, .DBServerH = server,
            .DBNameC = dir & "/SIMONCONFIG.FDB", .DBNameH = dir & "/SIMONHISTORY.FDB",
            .DBUserC = "SYSDBA", .DBUserH = "SYSDBA", .DBPassC = pw, .DBPassH = pw}
    End Function
End Class
