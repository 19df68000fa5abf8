Imports System.Threading
Imports Newtonsoft.Json
Imports PelnoVia

''' <summary>
''' The rest of clsCacheBase's MustOverride members. What the viewer can do it does from its own
''' cache or through its websocket sender to the host; the host-only jobs (database, macros,
''' mail, UDP, solar and load-profile calculations, HTTP/FTP) throw NotSupportedException.
''' </summary>
Partial Public Class clsCache

    ''' <summary>
    ''' Returns the exception instead of throwing it, so each host-only member below reads "Throw
    ''' NotInViewer(NameOf(...))" and the stack trace starts in that member. For UDPSend the message
    ''' reads "UDPSend runs on the host only; the viewer has no way to do it."
    ''' </summary>
    Private Shared Function NotInViewer(member As String) As NotSupportedException
        Return New NotSupportedException($"{member} runs on the host only; the viewer has no way to do it.")
    End Function

#Region "Values from the viewer's cache"
    ''' <summary>
    ''' LastValue of the cached data point, or Nothing for an unknown name.
    ''' </summary>
    Public Overrides Function Wert(sName As String) As Object
        ' The null-conditional turns a failed cache lookup into Nothing instead of a
        ' NullReferenceException. GetFormelErg, both name-based MacroWert getters and RegelWert
        ' read through here, so they all share this result.
        Return GetDKFromCacheBySname(sName)?.LastValue
    End Function

    ''' <summary>
    ''' As the class's default property, cache("X") gives the value held before the last one. An
    ''' unknown name gives Nothing in the same way as Wert.
    ''' </summary>
    Default Public Overrides ReadOnly Property DKBeforeLastValue(_sName As String) As Object
        Get
            Return GetDKFromCacheBySname(_sName)?.BeforeLastValue
        End Get
    End Property

    ''' <summary>
    ''' A formula writes its result to the data point of the same name (see DKInputChannels), so
    ''' the viewer reads it from there.
    ''' </summary>
    Public Overrides Function GetFormelErg(_sname As String) As Object
        ' Goes through Wert, so an unknown formula name gives Nothing rather than an error.
        Return Wert(_sname)
    End Function

    Public Overrides Function ReturnExportFirstOrDefault(sName As String) As clsExport
        ' Takes the first cached export whose sName equals the given name, in cache order. With no
        ' match the result is Nothing, which the caller must check.
        Return CachedExports.FirstOrDefault(Function(x) x.sName = sName)
    End Function

    ''' <summary>
    ''' Reads from the cache; a write is posted to the host. The creation options only matter on the
    ''' host, which creates data points; the viewer does not.
    ''' </summary>
    Public Overrides Property MacroWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0, Optional ViewerDK As Boolean = False) As Object
        Get
            ' The getter ignores every optional parameter. A name not yet in the cache yields
            ' Nothing; no data point is created here.
            Return Wert(_sName)
        End Get
        Set(value As Object)
            ' The local cache is not touched here. A read right after this write therefore returns
            ' what the cache held before, until the cache is updated elsewhere.
            PostValue(_sName, value)
        End Set
    End Property

    ''' <summary>
    ''' Same read and write path as the name-based overload, but the getter reads the passed object
    ''' itself rather than looking the name up in the cache.
    ''' </summary>
    Public Overrides Property MacroWert(_inputDK As clsDataKonfig) As Object
        Get
            ' A Nothing argument reads as Nothing.
            Return _inputDK?.LastValue
        End Get
        Set(value As Object)
            ' With no data point the write is dropped without a message. Otherwise the host gets
            ' only the name, so it finds the data point by name.
            If _inputDK IsNot Nothing Then PostValue(_inputDK.sName, value)
        End Set
    End Property

    ''' <summary>
    ''' Works like the name-based MacroWert: reads through Wert, writes through PostValue, and all
    ''' optional parameters are unused.
    ''' </summary>
    Public Overrides Property RegelWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0) As Object
        Get
            Return Wert(_sName)
        End Get
        Set(value As Object)
            PostValue(_sName, value)
        End Set
    End Property

    ''' <summary>
    ''' Booleans go as "1"/"0", numbers through the Double overload (invariant text), all else as text.
    ''' </summary>
    Private Sub PostValue(sName As String, value As Object)
        ' Conversion and send errors are logged and swallowed, so the macro or rule that set the
        ' value keeps running and never learns the write failed.
        Try
            ' Boolean is tested first so it goes as text. True is sent as "1", not through the
            ' Double overload.
            If TypeOf value Is Boolean Then
                WebsocketSender.PostDKToWebsocket(sName, If(CBool(value), "1", "0"))
            ElseIf value Is Nothing OrElse TypeOf value Is String OrElse TypeOf value Is Date Then
                WebsocketSender.PostDKToWebsocket(sName, CStr(value))
            Else
                WebsocketSender.PostDKToWebsocket(sName, Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture))
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#End Region

#Region "Done through the host"
    ''' <summary>
    ''' Sends the changed properties as "changedk" (dksname, properties, dk), the message the host's
    ''' ChangeDKFromWS takes; the host pushes the changed data point back. 0 when sent, -1 on error.
    ''' </summary>
    Public Overrides Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
        Try
            ' A fresh object carrying only the name and the changed properties. The serialised
            ' "dk" therefore holds the new values and defaults everywhere else, and the key list
            ' tells the receiver which properties to take from it.
            Dim changed As New clsDataKonfig With {.sName = dkobj.sName}
            For Each entry In ChangeDict
                ' Each enum key is mapped to the property it sets on the copy. A value the
                ' property cannot hold throws here, so nothing is sent and the result is -1.
                clsDataKonfig.GetAttDKPropTypeInfo(entry.Key).SetValue(changed, entry.Value)
            Next
            ' Goes straight through WebsocketHandler.Socket rather than WebsocketSender. Only the
            ' keys go in "properties"; the values travel inside "dk".
            WebsocketHandler.Socket.SendWebSocket("changedk", "", "", "value", New Dictionary(Of String, String) From {
                {"dksname", dkobj.sName},
                {"properties", JsonConvert.SerializeObject(ChangeDict.Keys.ToList())},
                {"dk", JsonConvert.SerializeObject(changed)}})
            ' 0 only means the message was handed to the socket, not that the host applied the
            ' change.
            Return 0
        Catch ex As Exception
            Logging.LogError(ex)
            ' The caller sees -1 for any exception, whether from mapping, serialising or sending.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Asks the host to check the login ("pwchangelogin"); blocks until the answer or the timeout.
    ''' </summary>
    Public Overrides Function DBWVerifyUser(username As String, userpass As String) As Boolean
        ' Only an answer of exactly 1 counts as a valid login; any other number gives False. With
        ' CancellationToken.None the wait cannot be cancelled, only ended by the answer or the
        ' timeout.
        Return WebsocketSender.RequestPWChangeLoginAndWaitForAnswer(username, userpass, CancellationToken.None) = 1
    End Function

    ''' <summary>
    ''' The host builds the export; its answer is written into export.pfad as simonExport does.
    ''' Blocks until the answer or the timeout.
    ''' </summary>
    Public Overrides Sub DoExport(export As clsExport)
        Try
            ' If the request throws, nothing is written and the error is only logged. DoExport
            ' returns normally either way, so the caller cannot tell success from failure.
            Dim exportData = WebsocketSender.RequestExportAndWaitForAnswer(export, export.pfad, CancellationToken.None)
            ' The file goes to export.pfad, the same path that was handed to the request.
            simonExport.WriteExportDataToFile(exportData, export.pfad)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#End Region

#Region "Logging"
    Public Overrides Sub ErrorLogForMacros(myEx As Exception)
        ' Macro errors are logged on the viewer through the Logging module, not sent to the host.
        Logging.LogError(myEx)
    End Sub

    Public Overrides Sub LogMacro(myS As String)
        ' A macro's log text becomes an info entry in the viewer's own log.
        Logging.LogInfo(myS)
    End Sub

    Public Overrides Sub LogErrorForRegeln(myex As Exception)
        ' Rule errors go to the same viewer log as macro errors.
        Logging.LogError(myex)
    End Sub
#End Region

#Region "Host only"
    Public Overrides Function MeldungTextReplace(meldungsText As String) As String
        ' Every member in this region throws whatever its arguments, so macro or rule code that
        ' calls one in the viewer stops with NotSupportedException unless it catches it.
        Throw NotInViewer(NameOf(MeldungTextReplace))
    End Function

    Public Overrides Sub MacroWetter(sName As String, longitude As String, latitude As String)
        Throw NotInViewer(NameOf(MacroWetter))
    End Sub

    Public Overrides Sub UDPSend(stringToSend As String, targetport As Integer, targetIP As String, Optional LocalIP As String = "255.255.255.255", Optional Crypt As Integer = 0, Optional SourcePort As Integer = 0)
        ' Both UDPSend overloads report the same name, so the message does not say which overload
        ' was called.
        Throw NotInViewer(NameOf(UDPSend))
    End Sub

    Public Overrides Sub UDPSend(stringToSend As String, targetip As String, sname As String)
        Throw NotInViewer(NameOf(UDPSend))
    End Sub

    Public Overrides Sub UPDEmfaengerAnlegen(sname As String, ip As String, port As Integer, Optional refnames As String = "", Optional aktiv As Integer = 1, Optional crypt As Integer = 0)
        ' Creating a UDP receiver is refused as well, so UDP configuration cannot be changed from
        ' the viewer.
        Throw NotInViewer(NameOf(UPDEmfaengerAnlegen))
    End Sub

    Public Overrides Function DBWUpdateOrCreateSiMonUser(UserObj As clsUser, Optional UserPass As String = "") As strctDBWResult
        Throw NotInViewer(NameOf(DBWUpdateOrCreateSiMonUser))
    End Function

    Public Overrides Sub DBWCancelMacros()
        ' Cancelling macros, all at once or by name, is refused in the viewer.
        Throw NotInViewer(NameOf(DBWCancelMacros))
    End Sub

    Public Overrides Sub DBWCancelSingleMacro(sName As String)
        Throw NotInViewer(NameOf(DBWCancelSingleMacro))
    End Sub

    Public Overrides Function DBWSendOneSignalNotification(Headers As Dictionary(Of String, String), Contents As Dictionary(Of String, String), Optional Tags As List(Of String) = Nothing, Optional Users As List(Of String) = Nothing, Optional Segments As List(Of String) = Nothing) As Boolean
        Throw NotInViewer(NameOf(DBWSendOneSignalNotification))
    End Function

    Public Overrides Sub DBWReleaseDBObject(ByRef someConnection As System.Data.Common.DbConnection)
        ' All three DBWReleaseDBObject overloads throw, even for an object the caller holds. ByRef
        ' makes no difference because the argument is never touched.
        Throw NotInViewer(NameOf(DBWReleaseDBObject))
    End Sub

    Public Overrides Sub DBWReleaseDBObject(ByRef someCommand As System.Data.Common.DbCommand)
        Throw NotInViewer(NameOf(DBWReleaseDBObject))
    End Sub

    Public Overrides Sub DBWReleaseDBObject(ByRef someReader As System.Data.Common.DbDataReader)
        Throw NotInViewer(NameOf(DBWReleaseDBObject))
    End Sub

    Public Overrides Function DBWGetDBCommand() As System.Data.Common.DbCommand
        ' The viewer has no database connection, so command and parameter creation throw before
        ' any SQL can be built.
        Throw NotInViewer(NameOf(DBWGetDBCommand))
    End Function

    Public Overrides Function DBWGetDBParameter(paramName As String, paramValue As Object) As System.Data.Common.DbParameter
        Throw NotInViewer(NameOf(DBWGetDBParameter))
    End Function

    Public Overrides Sub DBWSQLDeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection)
        Throw NotInViewer(NameOf(DBWSQLDeleteAllFromTable))
    End Sub

    Public Overrides Function DBWSQLExecuteReader(_statement As String, ByRef commandobj As System.Data.Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As System.Data.Common.DbDataReader
        ' Every SQL execution member throws, for statement text and command objects alike,
        ' whatever the connection type.
        Throw NotInViewer(NameOf(DBWSQLExecuteReader))
    End Function

    Public Overrides Function DBWSQLExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of System.Data.Common.DbParameter) = Nothing) As Integer
        Throw NotInViewer(NameOf(DBWSQLExecuteNonQuery))
    End Function

    Public Overrides Function DBWSQLExecuteNonQuery(ByRef commandobj As System.Data.Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Throw NotInViewer(NameOf(DBWSQLExecuteNonQuery))
    End Function

    Public Overrides Function DBWSQLExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of System.Data.Common.DbParameter) = Nothing) As Integer
        Throw NotInViewer(NameOf(DBWSQLExecuteScalar))
    End Function

    Public Overrides Function DBWSQLExecuteScalar(ByRef commandobj As System.Data.Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Throw NotInViewer(NameOf(DBWSQLExecuteScalar))
    End Function

    Public Overrides Sub SendMacroMail(bodyText As String, [to] As String, Optional subject As String = "Kein Betreff")
        ' Sending mail is refused here.
        Throw NotInViewer(NameOf(SendMacroMail))
    End Sub

    Public Overrides Function Sonnenaufgang(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        ' The German- and English-named sun members come in pairs, and every member of each pair
        ' throws, so neither name can be used as a fallback.
        Throw NotInViewer(NameOf(Sonnenaufgang))
    End Function

    Public Overrides Function Sunrise(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw NotInViewer(NameOf(Sunrise))
    End Function

    Public Overrides Function Sonnenuntergang(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw NotInViewer(NameOf(Sonnenuntergang))
    End Function

    Public Overrides Function Sunset(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw NotInViewer(NameOf(Sunset))
    End Function

    Public Overrides Function Mittagszeit(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw NotInViewer(NameOf(Mittagszeit))
    End Function

    Public Overrides Function Noon(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw NotInViewer(NameOf(Noon))
    End Function

    Public Overrides Function Sonnenhoehe(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw NotInViewer(NameOf(Sonnenhoehe))
    End Function

    Public Overrides Function SunHeight(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw NotInViewer(NameOf(SunHeight))
    End Function

    Public Overrides Function Sonnenrichtung(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw NotInViewer(NameOf(Sonnenrichtung))
    End Function

    Public Overrides Function SunDirection(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw NotInViewer(NameOf(SunDirection))
    End Function

    Public Overrides Sub ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = "", Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek, Optional von As Date = Nothing, Optional bis As Date = Nothing, Optional autocalc As Int32 = 0)
        ' Creating, calculating, reading and charting a load profile are all refused in the
        ' viewer.
        Throw NotInViewer(NameOf(ErzeugeLastgang))
    End Sub

    Public Overrides Sub BerechneLastgang(lastgangSName As String)
        Throw NotInViewer(NameOf(BerechneLastgang))
    End Sub

    Public Overrides Function LastgangWert(lastgangSName As String, abfrageDatum As Date) As Double
        Throw NotInViewer(NameOf(LastgangWert))
    End Function

    Public Overrides Sub ErstelleDiagramm(lastgangSName As String, diagrammDKSName As String)
        Throw NotInViewer(NameOf(ErstelleDiagramm))
    End Sub

    Public Overrides Function DBWHTTPRequest(_uri As String, Optional _method As String = "GET", Optional _header As List(Of (String, String)) = Nothing, Optional _stream() As Byte = Nothing, Optional _contentType As String = "application/x-www-form-urlencoded") As String
        ' The HTTP and FTP members throw before any network access, whatever their arguments.
        Throw NotInViewer(NameOf(DBWHTTPRequest))
    End Function

    Public Overrides Function DBWFTPStream(_uri As String, _user As String, _pass As String) As IO.Stream
        Throw NotInViewer(NameOf(DBWFTPStream))
    End Function

    Public Overrides Function DBWgetFullInitInfo() As clsIniOutput
        ' The full ini information is not available in the viewer.
        Throw NotInViewer(NameOf(DBWgetFullInitInfo))
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As String, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        ' The four register overloads throw whatever their argument types, skipIfRegistered
        ' included, so no macro trigger can be registered from the viewer.
        Throw NotInViewer(NameOf(DBWregisterMacroTrigger))
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw NotInViewer(NameOf(DBWregisterMacroTrigger))
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw NotInViewer(NameOf(DBWregisterMacroTrigger))
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As String, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw NotInViewer(NameOf(DBWregisterMacroTrigger))
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro) As Boolean
        ' The four deregister overloads throw as well, so a trigger set on the host stays in place
        ' whatever the viewer calls.
        Throw NotInViewer(NameOf(DBWderegisterMacroTrigger))
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As String, macro As clsMacro) As Boolean
        Throw NotInViewer(NameOf(DBWderegisterMacroTrigger))
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As String) As Boolean
        Throw NotInViewer(NameOf(DBWderegisterMacroTrigger))
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As String, macro As String) As Boolean
        Throw NotInViewer(NameOf(DBWderegisterMacroTrigger))
    End Function
#End Region
End Class
