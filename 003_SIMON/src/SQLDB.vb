' Reads the 'version' row of a system table over SQL Server and declares structures and an enum
' for queued value writes. getDBVersion opens a fresh connection for the given connection type and
' copies ID plus each non-null column into a new clsXNSystem. It logs any exception and always
' releases the connection, command and reader in Finally. With no matching row or an error, it
' returns that object with only the fields set so far.
Imports System.Data.SqlClient
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    Public Overrides Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As clsXNSystem
        Dim reader As SqlDataReader = Nothing
        Dim cmd As New SqlCommand
        Dim xnSys As New clsXNSystem

        Try
            cmd.Connection = GetNewSqlConnection(ConnType)
            ' The table name comes from the connection type, so each connection type reads its own
            ' system table.
            cmd.CommandText = $"SELECT * from {getXNSystemNameByConnType(ConnType)} WHERE bez='version'"
            reader = cmd.ExecuteReader()
            If reader.Read() Then
                ' ID has no DBNull check, so a null ID throws and is only logged.
                xnSys.ID = Convert.ToInt32(reader("ID"))

                If Not PortingFromFramework.IsDBNull(reader("BEZ")) Then
                    xnSys.BEZ = reader("BEZ").ToString()
                End If
                If Not PortingFromFramework.IsDBNull(reader("WERTTEXT")) Then
                    xnSys.WERTTEXT = reader("WERTTEXT").ToString()
                End If
                If Not PortingFromFramework.IsDBNull(reader("WERTNR")) Then
                    xnSys.WERTNR = Convert.ToInt64(reader("WERTNR"))
                End If

            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' If the query never ran, reader is still Nothing here.
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try

        Return xnSys
    End Function


End Class

Public Structure DBStackStruct
    Public funcName As String
    Public sName As String
    Public ID As Long
    Public Wert As Object
    Public Datum As System.DateTime
End Structure

'############################ DBStack deluxe ##############################################################

''' <summary>
''' allows all required params of pwrite*() without checking context-specifc clsDataKonfig members of each function
''' </summary>
Public Structure DBStackStructNew
    ''' <summary>
    ''' Selects which DBStackStructType action applies to this entry.
    ''' </summary>
    Public myType As DBStackStructType
    Public DKType As clsDataKonfig.DataKonfigTyp
    Public sName As String
    Public ID As Long
    Public Wert As Object
    Public Datum As System.DateTime
End Structure

''' <summary>
''' a value with the date it was recorded
''' </summary>
Public Structure HistoryValueStruct
    Public datum As Date
    Public wert As Double
End Structure

''' <summary>
''' types of necessary db actions if value change occured
''' </summary>
Public Enum DBStackStructType
    unknown = 0
    doLastValue = 1
    pwritewerte = 2
    pwritewerteWOL = 3
    revisionsave = 4
End Enum
