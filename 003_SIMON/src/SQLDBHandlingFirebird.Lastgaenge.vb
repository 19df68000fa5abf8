' Loads Lastgang records and macro templates from the configuration database into in-memory
' objects. Each loader opens a fresh connection, runs one SELECT, maps each row onto a new object
' and releases the connection, command and reader in its Finally block. NULL columns are skipped,
' so the matching properties keep the defaults set by the object's constructor. Errors are logged
' rather than thrown, so callers receive whatever rows were read before the failure. The two
' Lastgang loaders share the same column mapping and both read date columns through ReadFbDate.
Imports PelnoVia
Imports FirebirdSql.Data.FirebirdClient
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase
#Region "Lastgänge"
    ''' <summary>
    ''' Returns every TLastgang row sorted by sName. If the query or a conversion fails, the rows
    ''' added before the failure are returned, so an empty collection can mean either no data or an
    ''' early error.
    ''' </summary>
    Public Overrides Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang)
        Dim lstDocs As New BlockingCollection(Of clsLastgang)

        Dim FbC As New FbCommand
        Dim FbR As FbDataReader = Nothing

        Try
            FbC.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            FbC.CommandText = "SELECT * FROM TLastgang ORDER BY sName"
            FbC.Parameters.Clear()

            FbR = FbC.ExecuteReader()

            While FbR.Read()
                Dim TmpDoc As New clsLastgang

                ' ID is converted without a NULL check. A NULL or non-numeric ID throws, which
                ' stops the loop and leaves only the earlier rows.
                TmpDoc.ID = Convert.ToInt64(FbR("ID"))

                If Not IsDBNull(FbR("sName")) Then TmpDoc.SName = FbR("sName").ToString
                If Not IsDBNull(FbR("refSName")) Then TmpDoc.RefSName = FbR("refSName").ToString
                If Not IsDBNull(FbR("bez")) Then TmpDoc.Bez = FbR("bez").ToString
                If Not IsDBNull(FbR("calculations")) Then TmpDoc.Calculations = FbR("calculations").ToString

                ' A value that is not stored as a date is parsed from text, and an unparsable
                ' one resets the property to Date.MinValue. Stored dates are taken as they
                ' are, so fractions of a second are kept.
                If Not IsDBNull(FbR("lastValueUpdate")) Then TmpDoc.LastValueUpdate = ReadFbDate(FbR("lastValueUpdate"))
                If Not IsDBNull(FbR("calcIntervalBegin")) Then TmpDoc.CalcIntervalBegin = ReadFbDate(FbR("calcIntervalBegin"))
                If Not IsDBNull(FbR("calcIntervalEnd")) Then TmpDoc.CalcIntervalEnd = ReadFbDate(FbR("calcIntervalEnd"))

                ' The stored number is cast straight to the enum, and nothing here checks that it
                ' matches a named member.
                If Not IsDBNull(FbR("calcMode")) Then TmpDoc.CalcMode = CType(FbR("calcMode"), clsLastgang.CalculationMode)
                If Not IsDBNull(FbR("autoCalc")) Then TmpDoc.AutoCalc = CType(FbR("autoCalc"), clsLastgang.AutoCalcType)

                lstDocs.Add(TmpDoc)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' When the connection or query failed, FbR is still Nothing at this point, and it is
            ' passed to the release helper in that state.
            Call ReleaseFBObjects(FbC.Connection, FbC, FbR)
        End Try
        Return lstDocs
    End Function
    ''' <summary>
    ''' Uses the same column mapping as LoadAllLastgaenge, filtered by name. It returns the first
    ''' row the reader yields. If there is no match or an error is logged, it returns Nothing.
    ''' </summary>
    Public Overrides Function LoadSingleLastgang(ByVal sname As String) As clsLastgang
        Dim lstDocs As New ObservableCollection(Of clsLastgang)

        Dim FbC As New FbCommand
        Dim FbR As FbDataReader = Nothing

        Try
            FbC.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            FbC.CommandText = "SELECT * FROM TLastgang WHERE sName=@sName ORDER BY sName"
            FbC.Parameters.Clear()
            ' The name is bound as a parameter rather than concatenated into the SQL text.
            FbC.Parameters.AddWithValue("@sName", sname)

            FbR = FbC.ExecuteReader()

            While FbR.Read()
                Dim TmpDoc As New clsLastgang

                TmpDoc.ID = Convert.ToInt64(FbR("ID"))

                If Not IsDBNull(FbR("sName")) Then TmpDoc.SName = FbR("sName").ToString
                If Not IsDBNull(FbR("refSName")) Then TmpDoc.RefSName = FbR("refSName").ToString
                If Not IsDBNull(FbR("bez")) Then TmpDoc.Bez = FbR("bez").ToString
                If Not IsDBNull(FbR("calculations")) Then TmpDoc.Calculations = FbR("calculations").ToString

                If Not IsDBNull(FbR("lastValueUpdate")) Then TmpDoc.LastValueUpdate = ReadFbDate(FbR("lastValueUpdate"))
                If Not IsDBNull(FbR("calcIntervalBegin")) Then TmpDoc.CalcIntervalBegin = ReadFbDate(FbR("calcIntervalBegin"))
                If Not IsDBNull(FbR("calcIntervalEnd")) Then TmpDoc.CalcIntervalEnd = ReadFbDate(FbR("calcIntervalEnd"))

                If Not IsDBNull(FbR("calcMode")) Then TmpDoc.CalcMode = CType(FbR("calcMode"), clsLastgang.CalculationMode)
                If Not IsDBNull(FbR("autoCalc")) Then TmpDoc.AutoCalc = CType(FbR("autoCalc"), clsLastgang.AutoCalcType)

                lstDocs.Add(TmpDoc)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Call ReleaseFBObjects(FbC.Connection, FbC, FbR)
        End Try
        ' FirstOrDefault returns Nothing for an empty collection. If several rows share the name,
        ' all of them are built but only the first is kept.
        Return lstDocs.FirstOrDefault()
    End Function

    ''' <summary>
    ''' The caller must filter out DBNull first, because the value is converted to text. TryParse
    ''' uses the current culture, so how text values are read depends on the machine's culture
    ''' settings.
    ''' </summary>
    Private Shared Function ReadFbDate(ByVal value As Object) As Date
        If TypeOf value Is Date Then Return CDate(value)
        Dim d As Date
        Date.TryParse(value.ToString, d)
        ' When TryParse fails, d is left at its default, Date.MinValue.
        Return d
    End Function
#End Region
#Region "MacroVorlagen"
    ''' <summary>
    ''' Follows the same load pattern for TMacroVorlagen, sorted by sName. Each of the ten
    ''' paramNameNN columns is copied separately, and any of them that is NULL keeps its default.
    ''' </summary>
    Public Overrides Function LoadMacroVorlagen() As ObservableCollection(Of clsMacroVorlage)
        Dim lstDocs As New ObservableCollection(Of clsMacroVorlage)

        Dim FbC As New FbCommand
        Dim FbR As FbDataReader = Nothing

        Try
            FbC.CommandText = "Select * FROM TMacroVorlagen ORDER BY sName"
            FbC.Parameters.Clear()

            ' The connection only has to be set before ExecuteReader, so assigning it after the
            ' command text makes no difference.
            FbC.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            FbR = FbC.ExecuteReader()

            While FbR.Read()
                Dim TmpDoc As New clsMacroVorlage

                TmpDoc.ID = Convert.ToInt64(FbR("ID"))

                If Not IsDBNull(FbR("MacroText")) Then TmpDoc.MacroText = FbR("MacroText").ToString
                If Not IsDBNull(FbR("MacroXAML")) Then TmpDoc.MacroXAML = FbR("MacroXAML").ToString
                If Not IsDBNull(FbR("sName")) Then TmpDoc.sName = FbR("sName").ToString
                If Not IsDBNull(FbR("paramName01")) Then TmpDoc.paramName01 = FbR("paramName01").ToString
                If Not IsDBNull(FbR("paramName02")) Then TmpDoc.paramName02 = FbR("paramName02").ToString
                If Not IsDBNull(FbR("paramName03")) Then TmpDoc.paramName03 = FbR("paramName03").ToString
                If Not IsDBNull(FbR("paramName04")) Then TmpDoc.paramName04 = FbR("paramName04").ToString
                If Not IsDBNull(FbR("paramName05")) Then TmpDoc.paramName05 = FbR("paramName05").ToString
                If Not IsDBNull(FbR("paramName06")) Then TmpDoc.paramName06 = FbR("paramName06").ToString
                If Not IsDBNull(FbR("paramName07")) Then TmpDoc.paramName07 = FbR("paramName07").ToString
                If Not IsDBNull(FbR("paramName08")) Then TmpDoc.paramName08 = FbR("paramName08").ToString
                If Not IsDBNull(FbR("paramName09")) Then TmpDoc.paramName09 = FbR("paramName09").ToString
                If Not IsDBNull(FbR("paramName10")) Then TmpDoc.paramName10 = FbR("paramName10").ToString

                lstDocs.Add(TmpDoc)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Call ReleaseFBObjects(FbC.Connection, FbC, FbR)
        End Try

        ' On error, this returns the templates read so far, with no further signal to the caller.
        Return lstDocs
    End Function

#End Region


End Class
