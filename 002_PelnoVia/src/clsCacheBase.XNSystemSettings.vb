Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports PelnoVia.clsDataKonfig
Imports PelnoVia.CryptWithSalt
Imports System.Security

Partial Public MustInherit Class clsCacheBase

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Puts DK into the primary dictionary under its sName. It can also put it into the second
    ''' dictionary under the same name with every "." replaced by "%". If the name is already
    ''' present, only an entry whose ID is -1337 is refreshed in place. Every writable, non-indexed
    ''' property of DK is copied onto that existing object, so references to it stay valid. Any
    ''' other existing entry is kept and DK is discarded. A Nothing DK is ignored.
    ''' </summary>
    Public Sub DKCacheAdd(ByVal DK As clsDataKonfig, Optional addToSecondDictionary As Boolean = False)
        Try
            If IsNothing(DK) Then
                Exit Sub
            End If

            Dim oldObj As clsDataKonfig = Nothing

            ' Lookup and update use the sName exactly as given. Names that differ only in case are
            ' separate keys unless the dictionary was built with a comparer that says otherwise.
            If NewDKCacheDictionary.TryGetValue(DK.sName, oldObj) Then

                If oldObj.ID = -1337 Then
                    Dim propertyInfolist = oldObj.GetType().GetProperties()
                    For Each propertyInfo As Reflection.PropertyInfo In propertyInfolist
                        ' Each property is copied in its own Try. One property that fails to copy
                        ' is logged, and the rest are still copied.
                        Try
                            If propertyInfo.GetIndexParameters().Count() > 0 Then
                                Continue For
                            End If
                            If propertyInfo.CanWrite = False Then Continue For
                            propertyInfo.SetValue(oldObj, propertyInfo.GetValue(DK))
                        Catch ex As Exception
                            LogError(ex, True)
                        End Try
                    Next
                Else
                    ' An existing entry with any other ID wins, and the second dictionary is not
                    ' touched either.
                    Exit Sub
                End If
            Else
                Dim key = DK.sName
                ' TryAdd returns False instead of throwing when another thread added the same key
                ' in the meantime.
                NewDKCacheDictionary.TryAdd(key, DK)
                If addToSecondDictionary = True Then
                    ' Example: "System.Uptime" is stored here as "System%Uptime", matching the key
                    ' function that GetDKCacheDictionaries returns for this dictionary.
                    NewDKCacheDictionaryX.TryAdd(key.Replace("."c, "%"c), DK)
                End If
            End If

        Catch ex As Exception
            LogError(ex, True)

        End Try
    End Sub

    ''' <summary>
    ''' Builds a temporary data config with ID -1 and registers it in the primary dictionary only.
    ''' It returns the newly built object, not whatever the cache holds. If the sName is already
    ''' cached with an ID other than -1337, the returned object is not the one in the cache. It
    ''' returns Nothing when a conversion or setter throws.
    ''' </summary>
    Public Function AddTempDataKonfig(Bez As String, sName As String, Value As String, maxValue As Double, minValue As Double, valueChangeRange As Long, valueChangeTimeRange As Long,
                                      Optional valtyp As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._nix, Optional einheit As String = "", Optional dezimalen As Integer = 0, Optional viewerDK As Boolean = False) As clsDataKonfig
        AddTempDataKonfig = Nothing
        Dim tDK = New clsDataKonfig
        Try
            tDK.bez = Bez
            tDK.ID = -1
            tDK.sName = sName
            tDK.ToRefresh = 0
            tDK.history = 0
            tDK.FilterOUT = 1
            tDK.maxValue = maxValue
            tDK.minValue = minValue
            tDK.valueChangeRange = valueChangeRange
            tDK.valueChangeTimeRange = valueChangeTimeRange
            tDK.Einheit = einheit
            tDK.Dezimalen = dezimalen

            tDK.ViewerVariable = viewerDK


            ' An empty Value becomes "0" for Bool, Integer, _nix and Numeric before conversion. A
            ' non-numeric Value makes CInt, CLng or CDbl throw, which ends in the Catch below. A
            ' type not listed here leaves both the last value and valuetyp unset.
            Select Case valtyp

                Case DataKonfigTyp._Bool
                    If Value = "" Then Value = CStr(0)
                    tDK.lastvaluebool(True, 1) = CInt(Value)
                    tDK.valuetyp = DataKonfigTyp._Bool

                Case DataKonfigTyp._Integer
                    If Value = "" Then Value = CStr(0)
                    tDK.lastvalueint(True, 1) = CLng(Value)
                    tDK.valuetyp = DataKonfigTyp._Integer

                ' _nix is the default when no type is passed. Such an entry is stored as a string
                ' with "0" in place of an empty value. Unlike _String, which keeps an empty value
                ' as it is.
                Case DataKonfigTyp._nix
                    If Value = "" Then Value = CStr(0)
                    tDK.lastvaluetext(True, 1) = Value
                    tDK.valuetyp = DataKonfigTyp._String

                Case DataKonfigTyp._Numeric
                    If Value = "" Then Value = CStr(0)
                    tDK.lastvaluenumeric(True, 1) = CDbl(Value)
                    tDK.valuetyp = DataKonfigTyp._Numeric
                Case DataKonfigTyp._String

                    tDK.lastvaluetext(True, 1) = Value
                    tDK.valuetyp = DataKonfigTyp._String

                Case DataKonfigTyp._XAML


                    tDK.lastvaluetext(True, 1) = Value
                    tDK.valuetyp = DataKonfigTyp._XAML

            End Select

            DKCacheAdd(tDK, False)

        Catch ex As Exception
            LogError(ex, True)
            ' Setting tDK to Nothing is what turns a failed build into a Nothing result. The
            ' DKCacheAdd call is skipped if the failure came earlier.
            tDK = Nothing

        End Try

        Return tDK
    End Function

    ''' <summary>
    ''' Overwrites inputDK with newDKInfo by reflection. Every public property that is readable,
    ''' writable and not indexed is copied, keeping the inputDK instance itself. Reference-typed
    ''' values are shared between the two objects afterwards, not duplicated. Either argument being
    ''' Nothing makes this do nothing.
    ''' </summary>
    Public Sub OverrideDKProperties(ByVal inputDK As clsDataKonfig, ByVal newDKInfo As clsDataKonfig)
        Try
            If IsNothing(inputDK) OrElse IsNothing(newDKInfo) Then
                Exit Sub
            End If
            Dim propertyInfolist = inputDK.GetType().GetProperties()
            For Each propertyInfo As Reflection.PropertyInfo In propertyInfolist
                Try
                    If propertyInfo.GetIndexParameters().Count() > 0 Then
                        Continue For
                    End If
                    If propertyInfo.CanWrite = False Then Continue For
                    If propertyInfo.CanRead = False Then Continue For
                    propertyInfo.SetValue(inputDK, propertyInfo.GetValue(newDKInfo))
                Catch ex As Exception
                    LogError(ex, True)
                End Try
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns each dictionary paired with the function that turns an sName into its key there.
    ''' Callers can then search both without knowing the key rules. The primary key is the sName
    ''' itself. The second key replaces "." with "%", mirroring DKCacheAdd.
    ''' </summary>
    Public Function GetDKCacheDictionaries() As List(Of (ConcurrentDictionary(Of String, clsDataKonfig), Func(Of String, String)))
        Dim listOfDictAndKeyGenerator = New List(Of (ConcurrentDictionary(Of String, clsDataKonfig), Func(Of String, String)))
        listOfDictAndKeyGenerator.Add((NewDKCacheDictionary, Function(sname As String) sname))
        listOfDictAndKeyGenerator.Add((NewDKCacheDictionaryX, Function(sname As String) sname.Replace("."c, "%"c)))
        Return listOfDictAndKeyGenerator
    End Function


    ''' <summary>
    ''' Each non-Nothing argument is handed to DBWReleaseDBObject, first the connection, then the
    ''' command, then the reader. Any exception is logged instead of rethrown.
    ''' </summary>
    Public Sub DBWReleaseDBObjects(ByRef someConnection As Common.DbConnection,
                                   ByRef someCommand As Common.DbCommand,
                                   ByRef someReader As Common.DbDataReader)
        Try
            If someConnection IsNot Nothing Then DBWReleaseDBObject(someConnection)
            If someCommand IsNot Nothing Then DBWReleaseDBObject(someCommand)
            If someReader IsNot Nothing Then DBWReleaseDBObject(someReader)

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub


    ''' <summary>
    ''' Hier gehts lang um die eigenschaften auf datenbank ebene zu ändern
    ''' je nach derzeitigem concurrent strategy
    ''' </summary>
    ''' <param name="sName">System.Uptime</param>
    ''' <param name="ChangeDict">LastValueText, neues value</param>
    ''' <returns>Anzahl betroffener Zeilen</returns>
    Public Function DBWDKSetProperty(ByRef sName As String, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
        Try

            Dim DK As clsDataKonfig = Nothing
            If NewDKCacheDictionary.TryGetValue(sName, DK) Then
                Return DBWDKSetProperty(DK, ChangeDict)
            End If

        Catch ex As Exception
            LogError(ex, True)
            Return -1
        End Try
        Return -1
    End Function


    ''' <summary>
    ''' Hier gehts lang um die eigenschaften auf datenbank ebene zu ändern
    ''' je nach derzeitigem concurrent strategie
    ''' </summary>
    ''' <param name="sName">System.Uptime</param>
    ''' <param name="ChangeObjName">Lastvaluetext, name</param>
    ''' <param name="ChangeObjValue">Neues setting oder value</param>
    ''' <returns>Anzahl betroffene Zeilen: 0=Ok, alles andere = NOK</returns>
    Public Function DBWDKSetProperty(ByRef sName As String, ByRef ChangeObjName As clsDataKonfig.enumDKProperties, ByRef ChangeObjValue As Object) As Integer
        Try
            Return DBWDKSetProperty(sName, New Dictionary(Of clsDataKonfig.enumDKProperties, Object) From {{ChangeObjName, ChangeObjValue}})
        Catch ex As Exception
            LogError(ex, True)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Hier gehts lang um die eigenschaften auf datenbank ebene zu ändern
    ''' je nach derzeitigem concurrent strategie
    ''' </summary>
    ''' <param name="dkobj">entweder nach dem namen oder nach dem objekt entscheiden ob geändert wird</param>
    ''' <param name="ChangeObjName">Lastvaluetext, name</param>
    ''' <param name="ChangeObjValue">Neues setting oder value</param>
    ''' <returns>Anzahl betroffene Zeilen: 0=Ok, alles andere = NOK</returns>
    Public Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeObjName As clsDataKonfig.enumDKProperties, ByRef ChangeObjValue As Object) As Integer
        Try
            Return DBWDKSetProperty(dkobj, New Dictionary(Of clsDataKonfig.enumDKProperties, Object) From {{ChangeObjName, ChangeObjValue}})
        Catch ex As Exception
            LogError(ex, True)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Hier gehts lang um die eigenschaften auf datenbank ebene zu ändern
    ''' je nach derzeitigem concurrent strategie
    ''' </summary>
    ''' <param name="dkobj">entweder nach dem namen oder nach dem objekt entscheiden ob geändert wird</param>
    ''' <param name="ChangeDict">Lastvaluetext, neues value</param>
    ''' <returns>Anzahl betroffener Zeilen</returns>
    Public MustOverride Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer


    ''' <summary>
    ''' A name that does not equal AdminUser always gives False. With a matching name, an exact
    ''' AdminPass match gives True. Any other password is passed on to DynamicAdminCheck. Both
    ''' stored values are converted to plain strings for a case-sensitive compare.
    ''' </summary>
    Public Function CheckForxNetLogin(ByVal InputName As String, ByVal InputPW As String) As Boolean
        CheckForxNetLogin = False

        Try

            If InputName = ConvertToUnsecureString(AdminUser) Then
                If InputPW = ConvertToUnsecureString(AdminPass) Then
                    CheckForxNetLogin = True
                Else : CheckForxNetLogin = DynamicAdminCheck(InputPW)
                End If
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function


    ''' <summary>
    ''' Accepts AdminPassWON followed by the current local minute as two digits. At 14:07, for
    ''' example, the suffix must be "07", so the accepted input changes every minute.
    ''' </summary>
    Public Function DynamicAdminCheck(ByVal Input As String) As Boolean
        DynamicAdminCheck = False
        Try
            If Input = ConvertToUnsecureString(AdminPassWON) & Now.Minute.ToString("D2") Then
                DynamicAdminCheck = True
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Returns the text of the DescriptionAttribute on the enum member. When the member has none,
    ''' it returns the member name from ToString.
    ''' </summary>
    Public Shared Function GetEnumDescription(EnumConstant As System.Enum) As String
        Dim fi As System.Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())

        Dim aattr() As System.ComponentModel.DescriptionAttribute =
           DirectCast(fi.GetCustomAttributes(
           GetType(System.ComponentModel.DescriptionAttribute), False),
           System.ComponentModel.DescriptionAttribute())

        If aattr.Length > 0 Then
            Return aattr(0).Description
        Else
            Return EnumConstant.ToString()
        End If
    End Function


    ''' <summary>
    ''' Only the Nothing check runs. No entry is removed from either data config dictionary.
    ''' </summary>
    Public Sub DKCacheRemove(ByVal DK As clsDataKonfig)
        ' ich lösch mal nichts
        Try
            If IsNothing(DK) Then Exit Sub

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

#Region "NotifyPropertyChanged"



    ''' <summary>
    ''' Copies known system entries into the matching properties, each setter raising its change
    ''' notification. Names are matched case-insensitively. Unknown names are ignored. If a name
    ''' appears twice, the later one in the collection wins.
    ''' </summary>
    Public Sub FillXNSystemVariables()

        Try
            For Each oneSystem In CachedXNSystem

                ' An entry whose BEZ is Nothing, or whose value cannot be converted, is logged
                ' here. The remaining entries are still applied.
                Try

                    Select Case oneSystem.BEZ.ToLower
                        Case "iname"
                            _InstName = oneSystem.WERTTEXT
                        Case "mig_istaktiv"
                            MigAktiv = oneSystem.WERTTEXT
                        Case "mig_interval"
                            MigInterval = oneSystem.WERTTEXT
                        Case "tdb"
                            TDB = oneSystem.WERTTEXT
                        Case "tudp"
                            CachedIPs = oneSystem.WERTTEXT
                        ' The "appfont" entry feeds LabelColor and "tudp" feeds CachedIPs, so the
                        ' names differ from the property names.
                        Case "appfont"
                            LabelColor = oneSystem.WERTTEXT
                        Case "appbackground"
                            AppBackground = oneSystem.WERTTEXT
                        Case "wetter_istaktiv"
                            WetterSammeln = oneSystem.WERTTEXT
                        Case "wetter_interval"
                            WetterInterval = oneSystem.WERTTEXT
                        Case "sms_user"
                            SMSUser = oneSystem.WERTTEXT
                        Case "sms_custid"
                            SMSCustID = oneSystem.WERTTEXT
                        Case "sms_pwd"
                            SMSPwd = oneSystem.WERTTEXT
                        Case "fehlerprotokoll"
                            ' CType accepts "True"/"False" or a numeric string, where 0 is False
                            ' and anything else True. Other text throws and is logged.
                            fehlerprot = CType(oneSystem.WERTTEXT, Boolean)
                        Case "vpl_visualisation"
                            vpl_visualisation = oneSystem.WERTTEXT
                        Case "macrocode"
                            AllgMacro = oneSystem.WERTTEXT
                    End Select


                Catch ex As Exception
                    LogError(ex, True)
                End Try
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

#End Region

#Region "Converter-Funktionen"


    ''' <summary>
    ''' Unlike the other properties here, udplisten raises no change notification.
    ''' </summary>
    Public Property udplisten() As String
        Get
            Return _udplisten
        End Get
        Set(ByVal value As String)
            _udplisten = value
        End Set
    End Property

    ''' <summary>
    ''' Like the setters below, this raises the notification even when the new value equals the old
    ''' one.
    ''' </summary>
    Public Property LabelColor() As String
        Get
            Return Me.m_LabelColor
        End Get
        Set(ByVal value As String)
            Me.m_LabelColor = value
            Me.OnPropertyChanged("LabelColor")
        End Set
    End Property

    Public Property AppBackground() As String
        Get
            Return Me.m_AppBackground
        End Get
        Set(ByVal value As String)
            Me.m_AppBackground = value
            Me.OnPropertyChanged("AppBackground")
        End Set
    End Property

    Public Property WetterInterval() As String
        Get
            Return Me.m_WetterInterval
        End Get
        Set(ByVal value As String)
            Me.m_WetterInterval = value
            Me.OnPropertyChanged("WetterInterval")
        End Set
    End Property

    Public Property fehlerprot() As Boolean
        Get
            Return Me.m_fehlerprot
        End Get
        Set(ByVal value As Boolean)
            Me.m_fehlerprot = value
            Me.OnPropertyChanged("fehlerprot")
        End Set
    End Property

    Public Property vpl_visualisation() As String
        Get
            Return Me.m_vpl_visualisation
        End Get
        Set(ByVal value As String)
            Me.m_vpl_visualisation = value
            Me.OnPropertyChanged("vpl_visualisation")
        End Set
    End Property


    Public Property WetterSammeln() As String
        Get
            Return Me.m_WetterSammeln
        End Get
        Set(ByVal value As String)
            Me.m_WetterSammeln = value
            Me.OnPropertyChanged("WetterSammeln")
        End Set
    End Property

    Public Property SystemUsageCPUUsageInterval() As Long
        Get
            Return m_SystemUsageCPUUsageInterval
        End Get
        Set
            m_SystemUsageCPUUsageInterval = Value
            OnPropertyChanged("SystemUsageCPUUsageInterval")
        End Set
    End Property

    Public Property SMSUser() As String
        Get
            Return Me.m_SMSUser
        End Get
        Set(ByVal value As String)
            Me.m_SMSUser = value
            Me.OnPropertyChanged("SMSUser")
        End Set
    End Property

    Public Property SMSPwd() As String
        Get
            Return Me.m_SMSPwd
        End Get
        Set(ByVal value As String)
            Me.m_SMSPwd = value
            Me.OnPropertyChanged("SMSPwd")
        End Set
    End Property

    Public Property SMSCustID() As String
        Get
            Return Me.m_SMSCustID
        End Get
        Set(ByVal value As String)
            Me.m_SMSCustID = value
            Me.OnPropertyChanged("SMSCustID")
        End Set
    End Property

    Public Property email_host() As String
        Get
            Return Me.m_email_host
        End Get
        Set(ByVal value As String)
            Me.m_email_host = value
            Me.OnPropertyChanged("email_host")
        End Set
    End Property

    Public Property email_user() As String
        Get
            Return Me.m_email_user
        End Get
        Set(ByVal value As String)
            Me.m_email_user = value
            Me.OnPropertyChanged("email_user")
        End Set
    End Property

    Public Property email_pass() As String
        Get
            Return Me.m_email_pass
        End Get
        Set(ByVal value As String)
            Me.m_email_pass = value
            Me.OnPropertyChanged("email_pass")
        End Set
    End Property

    Public Property email_box() As String
        Get
            Return Me.m_email_box
        End Get
        Set(ByVal value As String)
            Me.m_email_box = value
            Me.OnPropertyChanged("email_box")
        End Set
    End Property

    Public Property email_port() As String
        Get
            Return Me.m_email_port
        End Get
        Set(ByVal value As String)
            Me.m_email_port = value
            Me.OnPropertyChanged("email_port")
        End Set
    End Property
    Public Property email_ssl() As String
        Get
            Return Me.m_email_ssl
        End Get
        Set(ByVal value As String)
            Me.m_email_ssl = value
            Me.OnPropertyChanged("email_ssl")
        End Set
    End Property


    'eigentlich nicht mehr notwendig, aber kann immer was über TWAIN passieren...:||
    Public Property TDB() As String
        Get
            Return Me.m_TDB
        End Get
        Set(ByVal value As String)
            Me.m_TDB = value
            Me.OnPropertyChanged("TDB")
        End Set
    End Property

    Public Property MigInterval() As String
        Get
            Return Me.m_MigInterval
        End Get
        Set(ByVal value As String)
            Me.m_MigInterval = value
            Me.OnPropertyChanged("MigInterval")
        End Set
    End Property


    Public Property CachedIPs() As String
        Get
            Return Me.m_CachedIPs
        End Get
        Set(ByVal value As String)
            Me.m_CachedIPs = value
            Me.OnPropertyChanged("CachedIPs")
        End Set
    End Property

    ''' <summary>
    ''' The notification uses the name "_InstName" with its leading underscore, so bindings must use
    ''' that exact name.
    ''' </summary>
    Public Property _InstName() As String
        Get
            Return Me.m_InstName
        End Get
        Set(ByVal value As String)
            Me.m_InstName = value
            Me.OnPropertyChanged("_InstName")
        End Set
    End Property

    Public Property MigAktiv() As String
        Get
            Return Me.m_MigAktiv
        End Get
        Set(ByVal value As String)
            Me.m_MigAktiv = value
            Me.OnPropertyChanged("MigAktiv")
        End Set
    End Property


    Public Property AllgMacro() As String
        Get
            Return Me.m_AllgMacro
        End Get
        Set(ByVal value As String)
            Me.m_AllgMacro = value
            Me.OnPropertyChanged("AllgMacro")
        End Set
    End Property

    ''' <summary>
    ''' TargetDB raises no change notification, so bound views will not see updates to it.
    ''' </summary>
    Public Property TargetDB() As String
        Get
            Return Me.m_TargetDB
        End Get
        Set(ByVal value As String)
            Me.m_TargetDB = value
        End Set
    End Property


    ''' <summary>
    ''' Produces an XML string for T with the default XmlWriter settings. It returns an empty string
    ''' for a Nothing value or when serialization throws. Writing to a StringWriter makes the XML
    ''' declaration name UTF-16. Deserialize relies on this, because it reads through a UTF-16
    ''' stream.
    ''' </summary>
    Public Function Serialize(Of T)(value As T) As String
        ' Don't serialise a null object:
        Serialize = ""
        If value Is Nothing Then Return String.Empty
        Try
            Dim xmlserializer = New Serialization.XmlSerializer(GetType(T))
            Dim stringWriter = New StringWriter()
            Using writer = XmlWriter.Create(stringWriter)
                xmlserializer.Serialize(writer, value)
                xmlserializer = Nothing
                Return stringWriter.ToString()
            End Using
        Catch ex As Exception
            LogError(ex, True)

        End Try
        Return Serialize
    End Function

    ''' <summary>
    ''' Reads XML text back into a T and returns Nothing, the default for value types, if parsing or
    ''' conversion fails. The text goes through GenerateStreamFromString, so its bytes are UTF-16,
    ''' matching what Serialize declares.
    ''' </summary>
    Public Function Deserialize(Of T)(value As String) As T
        Deserialize = Nothing
        Try
            Dim xmlserializer = New Serialization.XmlSerializer(GetType(T))
            Using reader = XmlReader.Create(GenerateStreamFromString(value))
                Deserialize = CType(xmlserializer.Deserialize(reader), T)
            End Using
            xmlserializer = Nothing
        Catch ex As Exception
            LogError(ex, True)

        End Try
        Return Deserialize

    End Function


    ''' <summary>
    ''' Writes s into a new memory stream as UTF-16 with its byte order mark and returns Nothing on
    ''' failure. The writer is flushed but not disposed, because disposing it would close the stream
    ''' being returned.
    ''' </summary>
    Public Function GenerateStreamFromString(ByVal s As String) As Stream
        Try
            Dim Stream = New MemoryStream()
            Dim Writer = New StreamWriter(Stream, System.Text.Encoding.Unicode)

            Writer.Write(s)
            Writer.Flush()
            ' Rewinding is required. Otherwise a reader would start at the end and see no data.
            Stream.Position = 0

            Return Stream
        Catch ex As Exception
            LogError(ex, True)

        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Tries to extract the ipaddress appropriate for that adapter and returns true if sucessful 
    ''' </summary>
    ''' <param name="bindingIP"></param>
    ''' <returns></returns>
    Public Function TryGetBindingIP(ByRef bindingIP As String) As Boolean

        Try

            If Not String.IsNullOrWhiteSpace(BindingIPs) Then
                bindingIP = BindingIPs
                Return True
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try

        bindingIP = Nothing
        Return False

    End Function

#End Region

End Class
