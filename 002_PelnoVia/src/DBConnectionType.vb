''' <summary>
''' The database connection a DB call works on.
''' </summary>
Public Enum DBConnectionType
    ConfigConnection
    HistoryConnection
End Enum
