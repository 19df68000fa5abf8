' Reads and writes configuration rows in SQL Server: KNX entries, Lastgang records and macro
' templates. Each method gets a fresh connection from
' GetNewSqlConnection(DBConnectionType.ConfigConnection) and runs one command. Readers map each
' row onto a new object and skip DBNull columns, so those properties keep the value a new object
' starts with. Exceptions are passed to LogError and not rethrown, so callers get whatever was
' built before the failure. ReleaseSQLObjects in each Finally hands back the connection, command
' and reader. schreibeLastgang writes the same TLastgang columns that LoadAllLastgaenge and
' LoadSingleLastgang read back.
Imports System.Data.SqlClient
Imports SiMon.Simulation
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

#Region "ConfigKNXw"
    ''' <summary>
    ''' Builds one clsConfigKNXData per row of TConfigKNXw, in whatever order the server returns
    ''' them, since the query has no ORDER BY. Because errors are only logged, an empty list can
    ''' mean either an empty table or a failed read.
    ''' </summary>
    Public Overrides Function readConfigKNXwfromDB() As ObservableCollection(Of clsConfigKNXData)
        Dim attribList1 = New ObservableCollection(Of clsConfigKNXData)
        Dim sqlcmd = New SqlCommand
        Dim reader As SqlDataReader = Nothing

        Try
            sqlcmd.CommandText = "SELECT * FROM TConfigKNXw"
            sqlcmd.Parameters.Clear()
            ' ExecuteReader below needs an open connection, so GetNewSqlConnection must hand one
            ' back already open.
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            reader = sqlcmd.ExecuteReader()

            While reader.Read()
                Dim newAttrib As clsConfigKNXData = New clsConfigKNXData
                If Not IsDBNull(reader("refNet")) Then
                    newAttrib.refNet = reader("refNet").ToString
                End If
                If Not IsDBNull(reader("refDK")) Then
                    newAttrib.refDK = reader("refDK").ToString
                End If
                If Not IsDBNull(reader("address")) Then
                    newAttrib.address = reader("address").ToString
                End If

                If Not IsDBNull(reader("KNXTyp")) Then
                    newAttrib.KNXTyp = reader("KNXTyp").ToString
                End If

                attribList1.Add(newAttrib)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' If ExecuteReader threw, reader is still Nothing here, so ReleaseSQLObjects receives
            ' Nothing for it.
            ReleaseSQLObjects(sqlcmd.Connection, sqlcmd, reader)
        End Try

        Return attribList1
    End Function


#End Region

#Region "Lastgaenge"
    ''' <summary>
    ''' Chooses insert or update from Lastgang.ID: an ID of zero or below (for example 0 or -1)
    ''' inserts, and a positive ID updates. Returns 0 for Nothing and the new ID after an insert. It
    ''' returns -1 after an update, or when the insert throws before the ID is read. Because the
    ''' parameter is ByRef and the ID is assigned to it, the caller's object carries the new ID
    ''' afterwards.
    ''' </summary>
    Public Overrides Function schreibeLastgang(ByRef Lastgang As clsLastgang) As Long
        If IsNothing(Lastgang) Then Return 0
        Dim id As Long = -1
        Dim cmd = New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()

            ' The same test is repeated before execution, and ID is not changed in between, so the
            ' statement chosen here and the execute call below always match.
            If Not Lastgang.ID > 0 Then

                'Insert
                cmd.CommandText = "INSERT INTO TLastgang (sName,refSName,bez,calculations,lastValueUpdate,calcIntervalBegin,calcIntervalEnd,calcMode,autoCalc) OUTPUT Inserted.ID VALUES (@sName,@refSName,@bez,@calculations,@lastValueUpdate,@calcIntervalBegin,@calcIntervalEnd,@calcMode,@autoCalc)"

                'Parameters
                cmd.Parameters.AddWithValue("@sName", Lastgang.SName)

            Else
                'Update
                cmd.CommandText = "UPDATE TLastgang SET refSName=@refSName,bez=@bez,calculations=@calculations,lastValueUpdate=@lastValueUpdate,calcIntervalBegin=@calcIntervalBegin,calcIntervalEnd=@calcIntervalEnd,calcMode=@calcMode,autoCalc=@autoCalc where sName=@sName"
                ' The update finds its row by sName, not by ID, so an update never changes sName.
                ' It touches the rows whose sName equals the object's current SName.
                cmd.Parameters.AddWithValue("@sName", Lastgang.SName)

            End If

            ' These parameters are shared by both statements, so their names must appear as
            ' placeholders in both the INSERT and the UPDATE text.
            cmd.Parameters.AddWithValue("@refSName", Lastgang.RefSName)
            cmd.Parameters.AddWithValue("@bez", Lastgang.Bez)
            cmd.Parameters.AddWithValue("@calculations", Lastgang.Calculations)
            cmd.Parameters.AddWithValue("@lastValueUpdate", Lastgang.LastValueUpdate)
            cmd.Parameters.AddWithValue("@calcIntervalBegin", Lastgang.CalcIntervalBegin)
            cmd.Parameters.AddWithValue("@calcIntervalEnd", Lastgang.CalcIntervalEnd)
            cmd.Parameters.AddWithValue("@calcMode", Lastgang.CalcMode)
            cmd.Parameters.AddWithValue("@autoCalc", Lastgang.AutoCalc)


            'Ausführen
            If Not Lastgang.ID > 0 Then
                ' OUTPUT Inserted.ID makes the INSERT return the new identity as a single value,
                ' which ExecuteScalar reads. The value goes into the object first and then into
                ' id, so the object and the return value agree.
                Lastgang.ID = Convert.ToInt64(cmd.ExecuteScalar)
                id = Lastgang.ID
            Else
                ' The affected-row count is ignored. If no row has this sName, nothing is written
                ' and the method still returns -1.
                Call cmd.ExecuteNonQuery()

            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return id
    End Function

    ''' <summary>
    ''' Loads every TLastgang row, sorted by sName, and adds each one to the BlockingCollection in
    ''' read order. The column mapping matches LoadSingleLastgang, so a column change has to be made
    ''' in both loaders and in schreibeLastgang.
    ''' </summary>
    Public Overrides Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang)
        Dim retval As BlockingCollection(Of clsLastgang) = New BlockingCollection(Of clsLastgang)
        Dim cmd = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "SELECT * FROM TLastgang ORDER BY sName"
            cmd.Parameters.Clear()

            reader = cmd.ExecuteReader()

            While reader.Read()
                Dim lg = New clsLastgang
                ' ID is converted without a DBNull test. If Convert.ToInt64 throws, control goes
                ' to the Catch, and only the rows added before it are returned.
                lg.ID = Convert.ToInt64(reader("ID"))
                If Not IsDBNull(reader("sName")) Then
                    lg.SName = reader("sName").ToString
                End If
                If Not IsDBNull(reader("refSName")) Then
                    lg.RefSName = reader("refSName").ToString
                End If
                If Not IsDBNull(reader("bez")) Then
                    lg.Bez = reader("bez").ToString
                End If
                If Not IsDBNull(reader("calculations")) Then
                    lg.Calculations = reader("calculations").ToString
                End If
                If Not IsDBNull(reader("lastValueUpdate")) Then
                    ' The columns are datetime, so the value is taken as it is and fractions of a
                    ' second are kept.
                    lg.LastValueUpdate = CDate(reader("lastValueUpdate"))
                End If
                If Not IsDBNull(reader("calcIntervalBegin")) Then
                    lg.CalcIntervalBegin = CDate(reader("calcIntervalBegin"))
                End If
                If Not IsDBNull(reader("calcIntervalEnd")) Then
                    lg.CalcIntervalEnd = CDate(reader("calcIntervalEnd"))
                End If
                If Not IsDBNull(reader("calcMode")) Then
                    ' calcMode and autoCalc come back as Object and are converted implicitly to
                    ' whatever types the clsLastgang properties have.
                    lg.CalcMode = reader("calcMode")
                End If
                If Not IsDBNull(reader("autoCalc")) Then
                    lg.AutoCalc = reader("autoCalc")
                End If
                ' lg is added only after every column is mapped, so a row that fails partway is
                ' never added.
                retval.Add(lg)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Uses the same mapping as LoadAllLastgaenge, but the query is filtered by a parameterized
    ''' sName. All matching rows are collected and the first one read is returned.
    ''' </summary>
    Public Overrides Function LoadSingleLastgang(sname As String) As clsLastgang
        Dim retvalList = New ObservableCollection(Of clsLastgang)
        Dim cmd = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "SELECT * FROM TLastgang WHERE sName=@sName ORDER BY sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sname)

            reader = cmd.ExecuteReader()

            While reader.Read()
                Dim lg = New clsLastgang
                lg.ID = Convert.ToInt64(reader("ID"))
                If Not IsDBNull(reader("sName")) Then
                    lg.SName = reader("sName").ToString
                End If
                If Not IsDBNull(reader("refSName")) Then
                    lg.RefSName = reader("refSName").ToString
                End If
                If Not IsDBNull(reader("bez")) Then
                    lg.Bez = reader("bez").ToString
                End If
                If Not IsDBNull(reader("calculations")) Then
                    lg.Calculations = reader("calculations").ToString
                End If
                If Not IsDBNull(reader("lastValueUpdate")) Then
                    lg.LastValueUpdate = CDate(reader("lastValueUpdate"))
                End If
                If Not IsDBNull(reader("calcIntervalBegin")) Then
                    lg.CalcIntervalBegin = CDate(reader("calcIntervalBegin"))
                End If
                If Not IsDBNull(reader("calcIntervalEnd")) Then
                    lg.CalcIntervalEnd = CDate(reader("calcIntervalEnd"))
                End If
                If Not IsDBNull(reader("calcMode")) Then
                    lg.CalcMode = reader("calcMode")
                End If
                If Not IsDBNull(reader("autoCalc")) Then
                    lg.AutoCalc = reader("autoCalc")
                End If
                retvalList.Add(lg)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try

        ' FirstOrDefault returns Nothing when no row matched or when reading failed before the
        ' first row was added.
        Return retvalList.FirstOrDefault
    End Function

#End Region

#Region "MacroVorlagen"
    ''' <summary>
    ''' Loads every TMacroVorlagen row, ordered by sName, with a fixed set of ten parameter-name
    ''' columns, paramName01 through paramName10. A NULL in any of them leaves that property at its
    ''' initial value.
    ''' </summary>
    Public Overrides Function LoadMacroVorlagen() As ObservableCollection(Of clsMacroVorlage)
        Dim retval = New ObservableCollection(Of clsMacroVorlage)
        Dim cmd = New SqlCommand
        Dim reader As SqlDataReader = Nothing

        Try
            cmd.CommandText = "Select * FROM TMacroVorlagen ORDER BY sName"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            reader = cmd.ExecuteReader()

            While reader.Read()
                Dim lg As clsMacroVorlage = New clsMacroVorlage
                ' As in the Lastgang loaders, ID has no DBNull test. A failure here ends the loop
                ' through the Catch and returns the templates read so far.
                lg.ID = Convert.ToInt64(reader("ID"))
                If Not IsDBNull(reader("MacroText")) Then
                    lg.MacroText = reader("MacroText").ToString
                End If
                If Not IsDBNull(reader("MacroXAML")) Then
                    lg.MacroXAML = reader("MacroXAML").ToString
                End If
                If Not IsDBNull(reader("sName")) Then
                    lg.sName = reader("sName").ToString
                End If
                If Not IsDBNull(reader("paramName01")) Then
                    lg.paramName01 = reader("paramName01").ToString
                End If
                If Not IsDBNull(reader("paramName02")) Then
                    lg.paramName02 = reader("paramName02").ToString
                End If
                If Not IsDBNull(reader("paramName03")) Then
                    lg.paramName03 = reader("paramName03").ToString
                End If
                If Not IsDBNull(reader("paramName04")) Then
                    lg.paramName04 = reader("paramName04").ToString
                End If
                If Not IsDBNull(reader("paramName05")) Then
                    lg.paramName05 = reader("paramName05").ToString
                End If
                If Not IsDBNull(reader("paramName06")) Then
                    lg.paramName06 = reader("paramName06").ToString
                End If
                If Not IsDBNull(reader("paramName07")) Then
                    lg.paramName07 = reader("paramName07").ToString
                End If
                If Not IsDBNull(reader("paramName08")) Then
                    lg.paramName08 = reader("paramName08").ToString
                End If
                If Not IsDBNull(reader("paramName09")) Then
                    lg.paramName09 = reader("paramName09").ToString
                End If
                If Not IsDBNull(reader("paramName10")) Then
                    lg.paramName10 = reader("paramName10").ToString
                End If
                retval.Add(lg)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' This runs on both success and failure, so the connection from GetNewSqlConnection is
            ' handed back even when a conversion inside the loop throws.
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try

        Return retval
    End Function

#End Region

End Class
