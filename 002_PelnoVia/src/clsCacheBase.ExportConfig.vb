' Part of clsCacheBase: an enum of websocket message kinds whose wire text sits in Description
' attributes, five methods that write one configuration collection each to a fixed-named text
' file, and empty background-log hooks for derived classes. Each export serializes its collection
' to XML in memory, optionally encrypts the whole text with a CryptWithSalt, then replaces the
' file's content, logging any exception instead of throwing it. clsCallBackHandler carries a
' callback id, filled with a fresh GUID string on construction, plus a return value, and raises
' PropertyChanged when either of those two changes.
Option Strict On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.IO
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports System.Threading
Imports SiMon_Logging
Imports CommunityToolkit.Mvvm.Messaging
Imports SQLite
Imports EasyCrypto

Partial Public MustInherit Class clsCacheBase
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' The Description text is not the member name (viewerpostdk carries "postdk",
    ''' configsave_createdkscomp carries "createdk"), so mapping between message text and member
    ''' must go through the attribute; ToString on a member yields only the name. Renaming a member
    ''' leaves its wire text unchanged.
    ''' </summary>
    Enum WebsocketMessageType
        <Description("requestdiagrammcomp")> viewerrequestdiagrammcomp
        <Description("requestexportbyname")> viewerrequestexportbyname
        <Description("requestexportcomp")> viewerrequestexportcomp
        <Description("exportrequestcomp")> viewerexportrequestcomp
        <Description("schreibemacrocomp")> viewerschreibemacrocomp
        <Description("requestvaluelistcomp")> viewerrequestvaluelistcomp
        <Description("requestviewerinicomp")> viewerrequestviewerinicomp
        <Description("requestdkscomp")> viewerrequestdkscomp
        <Description("postdk")> viewerpostdk
        <Description("pwchangelogin")> viewerpwchangelogin
        <Description("pwchange")> viewerpwchange
        <Description("requesthostversion")> viewerrequesthostversion
        <Description("requestxamlscomp")> viewerrequestxamlscomp
        <Description("requestimagebinaries")> viewerrequestimagebinaries

        <Description("requestinitconfigcomp")> configrequestinitconfigcomp
        <Description("save_xamlscomp")> configsave_xamlscomp
        <Description("save_htmlcomp")> configsave_htmlcomp
        <Description("save_bildercomp")> configsave_bildercomp
        <Description("save_cmiudpreadcomp")> configsave_cmiudpreadcomp
        <Description("save_cmiudpwritecomp")> configsave_cmiudpwritecomp
        <Description("save_cmicgidatacomp")> configsave_cmicgidatacomp
        <Description("save_cmicginetcomp")> configsave_cmicginetcomp
        <Description("save_usercomp")> configsave_usercomp
        <Description("save_xnsystemcomp")> configsave_xnsystemcomp
        <Description("save_regelncomp")> configsave_regelncomp
        <Description("save_meldungcomp")> configsave_meldungcomp
        <Description("save_formelncomp")> configsave_formelncomp
        <Description("save_filterin")> configsave_filterin
        <Description("save_datakonfigscomp")> configsave_datakonfigscomp
        <Description("save_mailcomp")> configsave_mailcomp
        <Description("save_macrovorlagencomp")> configsave_macrovorlagencomp
        <Description("save_macroscomp")> configsave_macroscomp
        <Description("save_exportscomp")> configsave_exportscomp
        <Description("deletealldata")> configdeletealldata
        <Description("reloadhost")> configreloadhost
        <Description("dorestart")> configdorestart
        <Description("save_basicupdcomp")> configsave_basicupdcomp
        <Description("changedkname")> configchangedkname
        <Description("deleteimage")> configdeleteimage
        <Description("save_apiclassescomp")> configsave_apiclassescomp
        <Description("save_apimethodscomp")> configsave_apimethodscomp
        <Description("createdk")> configsave_createdkscomp

        <Description("requestapiinitcomp")> apirequest_initconfig_comp
        ''' <summary>
        ''' This text is mixed case, unlike the others, so any comparison against incoming text
        ''' depends on whether it ignores case.
        ''' </summary>
        <Description("RequestHistoryValues_Comp_Async")> apirequest_history_compasync

        <Description("requestdebugtest")> requestdebugtest
        <Description("getnetworkinformation")> getnetworkinformation

        <Description("s7serviceinitalrequest")> s7service_initalrequest

    End Enum

#Region "Config Export Methods"

    ''' <summary>
    ''' Serializes ConfigApiClass_Collect as ObservableCollection(Of clsConfigApiClass) to
    ''' DirPfad\ConfigAPIClasses.txt. With no encrypter the file holds plain XML; with one it holds
    ''' the encrypted form of the complete XML text. Failures such as a missing directory or a
    ''' serialization error are logged with LogError and swallowed, so the caller gets no signal
    ''' that the file was not written.
    ''' </summary>
    Public Sub ExportConfigAPIClasses(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try
            Dim MyFilePath = Path.Combine(DirPfad, "ConfigAPIClasses.txt")

            Dim MyConfigFileString As String = ""
            Dim myXMLSerializer As XmlSerializer
            myXMLSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigApiClass)))

            ' The XML is built fully in a string first so encryption can be applied to the whole
            ' document in one call, not piece by piece.
            Using objStringWriter As New StringWriter()
                myXMLSerializer.Serialize(objStringWriter, ConfigApiClass_Collect)

                If myEncrypter Is Nothing Then
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = tempresult
                Else
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = myEncrypter.Encrypt(tempresult)
                End If

            End Using

            ' Both branches end with the same file content: the serialized or encrypted text
            ' followed by one line terminator, replacing whatever the file held.
            If Not File.Exists(MyFilePath) Then
                ' The handle returned by File.Create is disposed at once so it does not keep the
                ' file locked against the StreamWriter opened next.
                File.Create(MyFilePath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(MyFilePath)

                objWriter.WriteLine(MyConfigFileString)
                objWriter.Close()
            Else
                ' This StreamWriter constructor opens the file with append off, so existing
                ' content is truncated; the empty Write adds nothing.
                Using objWriter As New System.IO.StreamWriter(MyFilePath)
                    objWriter.Write("")

                    objWriter.WriteLine(MyConfigFileString)

                    objWriter.Close()
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same sequence as ExportConfigAPIClasses, applied to ConfigApiMethod_Collect as
    ''' ObservableCollection(Of clsConfigApiMethod) and written to ConfigAPIMethods.txt; errors are
    ''' logged, not thrown.
    ''' </summary>
    Public Sub ExportConfigAPIMethods(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try
            Dim MyFilePath = Path.Combine(DirPfad, "ConfigAPIMethods.txt")

            Dim MyConfigFileString As String = ""
            Dim myXMLSerializer As XmlSerializer
            myXMLSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigApiMethod)))

            Using objStringWriter As New StringWriter()
                myXMLSerializer.Serialize(objStringWriter, ConfigApiMethod_Collect)

                If myEncrypter Is Nothing Then
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = tempresult
                Else
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = myEncrypter.Encrypt(tempresult)
                End If

            End Using

            If Not File.Exists(MyFilePath) Then
                File.Create(MyFilePath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(MyFilePath)

                objWriter.WriteLine(MyConfigFileString)
                objWriter.Close()
            Else
                Using objWriter As New System.IO.StreamWriter(MyFilePath)
                    objWriter.Write("")

                    objWriter.WriteLine(MyConfigFileString)

                    objWriter.Close()
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same sequence for ConfigBACnetProperty_Collect, serialized as a collection of
    ''' clsBACnetProperty into ConfigBACnetP.txt.
    ''' </summary>
    Public Sub ExportConfigBACnetP(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try
            Dim MyFilePath = Path.Combine(DirPfad, "ConfigBACnetP.txt")

            Dim MyConfigFileString As String = ""
            Dim myXMLSerializer As XmlSerializer
            myXMLSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsBACnetProperty)))

            Using objStringWriter As New StringWriter()
                myXMLSerializer.Serialize(objStringWriter, ConfigBACnetProperty_Collect)

                If myEncrypter Is Nothing Then
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = tempresult
                Else
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = myEncrypter.Encrypt(tempresult)
                End If

            End Using

            If Not File.Exists(MyFilePath) Then
                File.Create(MyFilePath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(MyFilePath)

                objWriter.WriteLine(MyConfigFileString)
                objWriter.Close()
            Else
                Using objWriter As New System.IO.StreamWriter(MyFilePath)
                    objWriter.Write("")

                    objWriter.WriteLine(MyConfigFileString)

                    objWriter.Close()
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' ConfigKNXDataR_Collect and ConfigKNXDataW_Collect share the element type clsConfigKNXData,
    ''' so only the collection and the file name (ConfigKNXr.txt here, ConfigKNXw.txt below) keep
    ''' the two exports apart; swapping either breaks the pairing.
    ''' </summary>
    Public Sub ExportConfigKNXr(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try
            Dim MyFilePath = Path.Combine(DirPfad, "ConfigKNXr.txt")

            Dim MyConfigFileString As String = ""
            Dim myXMLSerializer As XmlSerializer
            myXMLSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXData)))

            Using objStringWriter As New StringWriter()
                myXMLSerializer.Serialize(objStringWriter, ConfigKNXDataR_Collect)

                If myEncrypter Is Nothing Then
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = tempresult
                Else
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = myEncrypter.Encrypt(tempresult)
                End If

            End Using

            If Not File.Exists(MyFilePath) Then
                File.Create(MyFilePath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(MyFilePath)

                objWriter.WriteLine(MyConfigFileString)
                objWriter.Close()
            Else
                Using objWriter As New System.IO.StreamWriter(MyFilePath)
                    objWriter.Write("")

                    objWriter.WriteLine(MyConfigFileString)

                    objWriter.Close()
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Writes ConfigKNXDataW_Collect to ConfigKNXw.txt, the counterpart of ExportConfigKNXr with
    ''' the same serializer type.
    ''' </summary>
    Public Sub ExportConfigKNXw(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try
            Dim MyFilePath = Path.Combine(DirPfad, "ConfigKNXw.txt")

            Dim MyConfigFileString As String = ""
            Dim myXMLSerializer As XmlSerializer
            myXMLSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXData)))

            Using objStringWriter As New StringWriter()
                myXMLSerializer.Serialize(objStringWriter, ConfigKNXDataW_Collect)

                If myEncrypter Is Nothing Then
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = tempresult
                Else
                    Dim tempresult = objStringWriter.ToString()
                    MyConfigFileString = myEncrypter.Encrypt(tempresult)
                End If

            End Using

            If Not File.Exists(MyFilePath) Then
                File.Create(MyFilePath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(MyFilePath)

                objWriter.WriteLine(MyConfigFileString)
                objWriter.Close()
            Else
                Using objWriter As New System.IO.StreamWriter(MyFilePath)
                    objWriter.Write("")

                    objWriter.WriteLine(MyConfigFileString)

                    objWriter.Close()
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Wraps the text and optional timestamp into a clsDateString and forwards it, so a derived
    ''' class only needs to override the clsDateString overload to receive messages from both entry
    ''' points.
    ''' </summary>
    Public Sub AddBackgroundLogMessage(message As String, Optional timestamp? As DateTime = Nothing)
        AddBackgroundLogMessage(New clsDateString(message, timestamp))
    End Sub

    ''' <summary>
    ''' Does nothing in the base class; messages are dropped unless a derived class overrides this.
    ''' </summary>
    Public Overridable Sub AddBackgroundLogMessage(message As clsDateString)

    End Sub

    ''' <summary>
    ''' Also a no-op here; clearing only has an effect in a derived class that overrides it.
    ''' </summary>
    Public Overridable Sub ClearBackgroundLogMessage()

    End Sub

#End Region

End Class

' Ein Objekt, das die CallBack-Nummer und den Rückgabewert enthält
Public Class clsCallBackHandler
    Implements INotifyPropertyChanged

    ' Any class can register an event handler for the PropertyChanged event
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Called with no name, the event args carry a null property name, which by the
    ''' INotifyPropertyChanged convention means all properties may have changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Every new instance gets its own GUID string as CallBackID, so callers need not assign one;
    ''' the setter still lets it be replaced.
    ''' </summary>
    Public Sub New()
        CallBackID = GuidGenFunction()
    End Sub


    Dim m_CallBackID As String
    Dim m_ReturnValue As Object
    Dim m_Info As String
    Dim m_Tag As Object

    Public Property CallBackID As String
        Get
            Return m_CallBackID
        End Get
        Set(value As String)
            m_CallBackID = value
            NotifyPropertyChanged("CallBackID")
        End Set
    End Property

    Public Property ReturnValue As Object
        Get
            Return m_ReturnValue
        End Get
        Set(value As Object)
            m_ReturnValue = value
            NotifyPropertyChanged("ReturnValue")
        End Set
    End Property

    ''' <summary>
    ''' Unlike CallBackID and ReturnValue, this setter raises no PropertyChanged, so listeners are
    ''' not told when Info changes.
    ''' </summary>
    Public Property Info As String
        Get
            Return m_Info
        End Get
        Set(value As String)
            m_Info = value
        End Set
    End Property

    ''' <summary>
    ''' Tag likewise changes silently, without notification.
    ''' </summary>
    Public Property Tag As Object
        Get
            Return m_Tag
        End Get
        Set(value As Object)
            m_Tag = value
        End Set
    End Property

    ''' <summary>
    ''' These auto-properties raise no notification and keep the default Date value until assigned.
    ''' </summary>
    Public Property UsedVonDate As Date
    Public Property UsedBisDate As Date


    Public Shared GuidGenLock As New Object
    ''' <summary>
    ''' Returns a new GUID in its default 36-character hyphenated text form, generated while holding
    ''' GuidGenLock. If an exception is caught it is logged and the empty string from the
    ''' initialization is returned.
    ''' </summary>
    Public Shared Function GuidGenFunction() As String
        Dim result As String = ""
        Dim gotLock As Boolean = False

        Try
            ' A timeout of -1 waits without limit, so gotLock becomes True once the lock is free.
            Monitor.TryEnter(GuidGenLock, -1, gotLock)
            result = Guid.NewGuid().ToString
            ' The lock is released straight after generation, so on the normal path the Finally
            ' check finds it no longer held by this thread.
            If gotLock Then Monitor.Exit(GuidGenLock)

        Catch ex As Exception
            LogError(ex, True)
        Finally
            ' Releases the lock only when an exception left it held by this thread; on the normal
            ' path this does nothing.
            If Monitor.IsEntered(GuidGenLock) Then Monitor.Exit(GuidGenLock)
        End Try

        Return result
    End Function

End Class
