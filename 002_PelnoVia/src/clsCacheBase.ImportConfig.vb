' Moves cached configuration between the cache's in-memory collections and text files in one
' directory, each file holding one XML-serialized collection that may be encrypted as a whole.
' Each import method builds a path from DirPfad and a fixed file name and does nothing when that
' file is absent. Otherwise it passes the text through ForImportConvertAndDecrypt when an
' encrypter is given and deserializes it with XmlSerializer. For exports, images, data
' configurations and mail clients it then merges the items into the live collections: matched
' entries are updated in place, and new ones are added through TrySync with the caller's
' SynchronizationContext. Each export method works the other way: it serializes a cached
' collection to a string, encrypts it when an encrypter is supplied, and overwrites the target
' file. Every method catches all exceptions and hands them to LogError, so callers never see a
' failure, and a merge stopped partway keeps whatever it changed before the error.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports DralaVio.Cryption
Imports DralaVio.IO.Mail

Partial Public MustInherit Class clsCacheBase
    Implements INotifyPropertyChanged

#Region "Fields"

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Merges Exports.txt into CachedExports, matching entries by sName. With an encrypter the
    ''' whole file is decrypted first; with Nothing the file is read as plain XML. threadContext is
    ''' used only for the TrySync call that adds new entries; updates of existing entries run on the
    ''' calling thread.
    ''' </summary>
    Public Sub ImportExport(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            ' DirPfad names only the folder; the file name is fixed, so a different file can only
            ' be imported by placing it under this name.
            Dim CachedExportsMergePath As String = IO.Path.Combine(DirPfad, "Exports.txt")

            If IO.File.Exists(CachedExportsMergePath) Then

                ' The Using block disposes the file reader even when deserialization throws. Once
                ' ForImportConvertAndDecrypt has read the file to its end, the reader it returns
                ' works from memory, not from the file.
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedExportsMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader

                    ' If Decrypt fails, ForImportConvertAndDecrypt returns a reader over the raw
                    ' text, so an unencrypted file still imports. If reading itself fails it
                    ' returns Nothing, Deserialize then fails, and the Catch logs it.
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)

                    Dim myNewExports As ObservableCollection(Of clsExport)

                    ' The serializer type must match the root element written for an
                    ' ObservableCollection of clsExport; a file with another root makes
                    ' Deserialize throw, and nothing is merged.
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsExport)))
                    myNewExports = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsExport))

                    ' Matching is by sName alone. If a name already in the cache appears twice in
                    ' the file, the same cached entry is updated twice and the later item's values
                    ' win.
                    For Each _Export In myNewExports
                        ' The cached names are scanned once to test membership and again by
                        ' FirstOrDefault to fetch the entry. If several cached exports share a
                        ' name, only the first of them is updated.
                        If CachedExports.Select(Function(c) c.sName).Contains(_Export.sName) Then
                            Dim cachedExport = CachedExports.FirstOrDefault(Function(c) c.sName = _Export.sName)
                            ' Copying member by member keeps the cached object itself, so anything
                            ' holding a reference to it sees the new values. sName and every
                            ' member not listed here keep their cached values.
                            With cachedExport
                                .bis = _Export.bis
                                .filename = _Export.filename
                                .pfad = _Export.pfad
                                .singleFile = _Export.singleFile
                                .von = _Export.von
                                ' TargetDataKonfigs is assigned, not merged: the imported value
                                ' replaces whatever targets the cached export had.
                                .TargetDataKonfigs = _Export.TargetDataKonfigs
                            End With
                        Else
                            ' Adding to an ObservableCollection raises CollectionChanged, so the
                            ' add is handed to TrySync with threadContext, whereas the in-place
                            ' updates above run directly on the calling thread.
                            TrySync(
                                Sub()
                                    CachedExports.Add(_Export)
                                End Sub,
                                threadContext)
                        End If
                    Next
                    ' myFileReader may be the memory-backed reader built by
                    ' ForImportConvertAndDecrypt, which the Using statement does not cover, so it
                    ' is closed here; the file reader itself is disposed at End Using.
                    myFileReader.Close()
                    myNewExports = Nothing
                    myFileReader = Nothing
                End Using
            End If

        Catch ex As Exception
            ' Any exception ends the merge at the current item; items already updated or added
            ' before it stay as they are.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Merges Bilder.txt into CachedImages. Unlike the other merges, an image is matched by the
    ''' content of its Binary, not by a name. A known image arriving under a new Orgname or pfad
    ''' therefore updates the cached one instead of being added a second time.
    ''' </summary>
    Public Sub ImportBilder(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            'Import CachedBilder.
            Dim CachedBilderMergePath As String = IO.Path.Combine(DirPfad, "Bilder.txt")

            ' An absent Bilder.txt leaves CachedImages untouched; no error is logged for it.
            If IO.File.Exists(CachedBilderMergePath) Then
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedBilderMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader

                    ' The same decryption fallback as in ImportExport applies: a file that cannot
                    ' be decrypted is parsed as plain text.
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)

                    Dim myNewBilder As ObservableCollection(Of clsBilder)

                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsBilder)))
                    myNewBilder = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsBilder))
                    Dim exists As Boolean = False
                    Dim itemindex As Integer = -1
                    ' The whole cache is scanned for every imported image, so the work grows with
                    ' the imported count times the cached count. For example, 50 new images
                    ' against 200 cached ones can take up to 10,000 comparisons.
                    For Each _Bild In myNewBilder
                        ' Both flags are reset for each imported image, so a match found for the
                        ' previous one cannot carry over.
                        exists = False
                        itemindex = -1
                        For Each bild2 In CachedImages
                            ' SequenceEqual is true only when both sequences have the same length
                            ' and equal elements in the same order, so a single differing element
                            ' makes two images count as different.
                            If _Bild.Binary.SequenceEqual(bild2.Binary) Then
                                exists = True
                                ' IndexOf searches CachedImages again from the start to get the
                                ' position used by the update below; Exit For stops at the first
                                ' matching image.
                                itemindex = CachedImages.IndexOf(bild2)
                                Exit For
                            End If
                        Next
                        If exists Then
                            ' Only Orgname and pfad are taken from the import; the stored Binary
                            ' and every other member keep their cached values.
                            With CachedImages(itemindex)
                                .Orgname = _Bild.Orgname

                                .pfad = _Bild.pfad
                            End With
                        Else
                            ' New images are added through TrySync with threadContext, like the
                            ' other additions to observable collections in this file.
                            TrySync(
                                Sub()
                                    CachedImages.Add(_Bild)
                                End Sub,
                                threadContext)
                        End If
                    Next
                    ' Closes the possibly memory-backed reader that the Using block does not own;
                    ' the file reader is disposed at End Using.
                    myFileReader.Close()
                    myNewBilder = Nothing
                    myFileReader = Nothing
                End Using
            End If

        Catch ex As Exception
            ' A failure partway, for example in a comparison, stops the loop; images merged before
            ' it stay merged.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigCMICGINET.txt through the same decrypt-and-deserialize path as the other
    ''' imports. An absent file is skipped, and a file whose root is not a collection of
    ''' clsConfigCMICGINET is reported through LogError.
    ''' </summary>
    Public Sub ImportConfigCMICGINET(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigCMICGINET.txt")
            If IO.File.Exists(CachedMergePath) Then
                Dim myObservableCollection As ObservableCollection(Of clsConfigCMICGINET)
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    ' When no encrypter is passed, the file must already hold plain XML.
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigCMICGINET)))
                    myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigCMICGINET))
                    TrySync(
                        Sub()
                        End Sub,
                        threadContext)
                    myFileReader.Close()
                    myObservableCollection = Nothing
                    mySerializer = Nothing
                    myFileReader = Nothing
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Overridable, so a derived cache can replace this merge. Merges DataKonfigs.txt into
    ''' NewDKCacheDictionary, keyed by sName, reading the file as a List of clsDataKonfig.
    ''' </summary>
    Public Overridable Sub ImportDataKonfigs(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)

        Try
            'Import DataKonfigs.
            Dim DataKonfigsMergePath As String = IO.Path.Combine(DirPfad, "DataKonfigs.txt")

            If IO.File.Exists(DataKonfigsMergePath) Then

                Using mySourceReader As IO.TextReader = New IO.StreamReader(DataKonfigsMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader

                    ' Uses the same fallback as the other imports: undecryptable content is parsed
                    ' as it was read.
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)

                    Dim myNewDKs As List(Of clsDataKonfig)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(List(Of clsDataKonfig)))
                    myNewDKs = CType(mySerializer.Deserialize(myFileReader), List(Of clsDataKonfig))

                    For Each DK In myNewDKs
                        ' Floors lastvalueupdate(True, 1) at "01.01.1999" before merging, so an
                        ' imported value at or below that mark is stored as the mark itself. That
                        ' floored value is also what a matched cached entry receives further down.
                        If DK.lastvalueupdate(True, 1) <= "01.01.1999" Then DK.lastvalueupdate(True, 1) = "01.01.1999"

                        Dim mergeDataKonfig As clsDataKonfig = Nothing
                        ' TryGetValue tests for the key and fetches the entry in one lookup. A hit
                        ' updates the cached object in place, so the dictionary entry and its ID
                        ' are kept.
                        If NewDKCacheDictionary.TryGetValue(DK.sName, mergeDataKonfig) Then
                            With mergeDataKonfig
                                .bez = DK.bez
                                .backup = DK.backup
                                .Dezimalen = DK.Dezimalen
                                .Einheit = DK.Einheit
                                .FilterOUT = DK.FilterOUT
                                .history = DK.history
                                ' IgnoreValuesString is copied only when the import has one, so an
                                ' entry without it leaves the cached setting as it was. Every
                                ' other member listed here is overwritten, even when the imported
                                ' value is Nothing.
                                If Not IsNothing(DK.IgnoreValuesString) Then .IgnoreValuesString = DK.IgnoreValuesString
                                .lastvalueupdate(True, 1) = DK.lastvalueupdate(True, 1)
                                .maxValue = DK.maxValue
                                .minValue = DK.minValue
                                .onlyOnChange = DK.onlyOnChange
                                .onlyOnChangeLevel = DK.onlyOnChangeLevel
                                .time2change = DK.time2change
                                .timePeriod = DK.timePeriod
                                .valueChangeRange = DK.valueChangeRange
                                .valueChangeTimeRange = DK.valueChangeTimeRange
                                .valuetyp = DK.valuetyp
                                ' LastValue is overwritten as well, so a matched entry takes the
                                ' last value recorded in the file rather than keeping its cached
                                ' one.
                                .LastValue = DK.LastValue
                            End With
                        Else
                            ' A new entry has its ID reset to 0 before it is added, so an ID
                            ' carried in the file is not kept. Matched entries keep their cached
                            ' ID, because ID is not among the members copied above.
                            DK.ID = 0
                            TrySync(
                            Sub()
                                ' TryAdd never replaces an existing key. If an entry with the same
                                ' sName is already present when the add runs, the imported object
                                ' is dropped without an error.
                                NewDKCacheDictionary.TryAdd(DK.sName, DK)
                            End Sub,
                            threadContext)

                        End If
                    Next
                    ' Closes the possibly memory-backed reader; the file reader is disposed at End
                    ' Using.
                    myFileReader.Close()
                    myNewDKs = Nothing
                    myFileReader = Nothing
                End Using
            End If

        Catch ex As Exception
            ' An exception in one entry stops the loop; entries merged before it keep their new
            ' values.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Merges Mailing.txt into CachedMailClients by sName, in the same way ImportExport merges
    ''' exports: matched clients are updated in place and unknown ones are added.
    ''' </summary>
    Public Sub ImportMailClients(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            'Import AlarmMail.
            Dim CachedMailClientsMergePath As String = IO.Path.Combine(DirPfad, "Mailing.txt")
            If IO.File.Exists(CachedMailClientsMergePath) Then
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMailClientsMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader

                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)

                    Dim myNewMailClients As ObservableCollection(Of clsMail)

                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsMail)))
                    myNewMailClients = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsMail))

                    For Each _Client In myNewMailClients
                        ' Membership and retrieval each scan the cached clients. With duplicate
                        ' cached names, only the first matching client is updated.
                        If CachedMailClients.Select(Function(c) c.sName).Contains(_Client.sName) Then
                            Dim cachedClient = CachedMailClients.FirstOrDefault(Function(c) c.sName = _Client.sName)
                            With cachedClient
                                ' Passwort and PwIsCrypted are copied together from the same
                                ' imported client, so the flag stored with the password always
                                ' comes from the entry that supplied it.
                                .Passwort = _Client.Passwort
                                .Port = _Client.Port
                                .Server = _Client.Server
                                .SSL = _Client.SSL
                                .Username = _Client.Username
                                .PwIsCrypted = _Client.PwIsCrypted
                            End With
                        Else
                            ' New clients are added through TrySync with threadContext, because
                            ' the add raises CollectionChanged on the observable collection.
                            TrySync(
                                Sub()
                                    CachedMailClients.Add(_Client)
                                End Sub,
                                threadContext)
                        End If
                    Next
                    ' Closes the reader that may come from ForImportConvertAndDecrypt; the file
                    ' reader is disposed at End Using.
                    myFileReader.Close()
                    myNewMailClients = Nothing
                    myFileReader = Nothing
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigAPIClasses.txt as a collection of clsConfigApiClass through the shared
    ''' decrypt-and-deserialize path; an absent file is skipped and other errors are logged.
    ''' </summary>
    Public Sub ImportConfigAPIClasses(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigAPIClasses.txt")
            If IO.File.Exists(CachedMergePath) Then
                Dim myObservableCollection As ObservableCollection(Of clsConfigApiClass)
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigApiClass)))
                    myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigApiClass))
                    TrySync(
                        Sub()
                        End Sub,
                        threadContext)
                    myFileReader.Close()
                    myObservableCollection = Nothing
                    mySerializer = Nothing
                    myFileReader = Nothing
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigAPIMethods.txt as a collection of clsConfigApiMethod; an absent file is skipped
    ''' and parse or decryption errors go to LogError.
    ''' </summary>
    Public Sub ImportConfigAPIMethods(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigAPIMethods.txt")
            If IO.File.Exists(CachedMergePath) Then
                Dim myObservableCollection As ObservableCollection(Of clsConfigApiMethod)
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigApiMethod)))
                    myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigApiMethod))
                    TrySync(
                        Sub()
                        End Sub,
                        threadContext)
                    myFileReader.Close()
                    myObservableCollection = Nothing
                    mySerializer = Nothing
                    myFileReader = Nothing
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigKNXNet.txt as a collection of clsConfigKNXNet through the shared
    ''' decrypt-and-deserialize path.
    ''' </summary>
    Public Sub ImportConfigKNXNet(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigKNXNet.txt")
            If IO.File.Exists(CachedMergePath) Then
                Dim myObservableCollection As ObservableCollection(Of clsConfigKNXNet)
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXNet)))
                    myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigKNXNet))
                    TrySync(
                        Sub()
                        End Sub,
                        threadContext)
                    myFileReader.Close()
                    myObservableCollection = Nothing
                    mySerializer = Nothing
                    myFileReader = Nothing
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigKNXr.txt. It uses the same element type, clsConfigKNXData, as ImportConfigKNXw,
    ''' so the two files differ only in name.
    ''' </summary>
    Public Sub ImportConfigKNXr(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigKNXr.txt")
            If IO.File.Exists(CachedMergePath) Then
                Dim myObservableCollection As ObservableCollection(Of clsConfigKNXData)
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXData)))
                    myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigKNXData))
                    TrySync(
                        Sub()
                        End Sub,
                        threadContext)
                    myFileReader.Close()
                    myObservableCollection = Nothing
                    mySerializer = Nothing
                    myFileReader = Nothing
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigKNXw.txt with the same element type as ImportConfigKNXr; only the file name
    ''' differs.
    ''' </summary>
    Public Sub ImportConfigKNXw(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigKNXw.txt")
            If IO.File.Exists(CachedMergePath) Then
                Dim myObservableCollection As ObservableCollection(Of clsConfigKNXData)
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXData)))
                    myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigKNXData))
                    TrySync(
                        Sub()
                        End Sub,
                        threadContext)
                    myFileReader.Close()
                    myObservableCollection = Nothing
                    mySerializer = Nothing
                    myFileReader = Nothing
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigCMICGIDATA.txt as a collection of clsConfigCMICGIDATA; an absent file is skipped
    ''' and errors are logged.
    ''' </summary>
    Public Sub ImportConfigCMICGIDATA(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigCMICGIDATA.txt")
            If IO.File.Exists(CachedMergePath) Then
                Dim myObservableCollection As ObservableCollection(Of clsConfigCMICGIDATA)
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigCMICGIDATA)))
                    myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigCMICGIDATA))
                    TrySync(
                        Sub()
                        End Sub,
                        threadContext)
                    myFileReader.Close()
                    myObservableCollection = Nothing
                    mySerializer = Nothing
                    myFileReader = Nothing
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigUDPCMIRead.txt as a collection of clsConfigUDPCMI, the same type that
    ''' ImportConfigUDPCMIWrite reads from its own file.
    ''' </summary>
    Public Sub ImportConfigUDPCMIRead(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigUDPCMIRead.txt")
            If IO.File.Exists(CachedMergePath) Then
                Dim myObservableCollection As ObservableCollection(Of clsConfigUDPCMI)
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigUDPCMI)))
                    myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigUDPCMI))
                    TrySync(
                        Sub()
                        End Sub,
                        threadContext)
                    myFileReader.Close()
                    myObservableCollection = Nothing
                    mySerializer = Nothing
                    myFileReader = Nothing
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ConfigUDPCMIWrite.txt as a collection of clsConfigUDPCMI, with an extra guard against
    ''' a reader that could not be produced.
    ''' </summary>
    Public Sub ImportConfigUDPCMIWrite(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        Try
            Dim CachedMergePath As String = IO.Path.Combine(DirPfad, "ConfigUDPCMIWrite.txt")
            If IO.File.Exists(CachedMergePath) Then
                Using mySourceReader As IO.TextReader = New IO.StreamReader(CachedMergePath)
                    Dim myFileReader As IO.TextReader = mySourceReader
                    If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                    ' This method alone checks for Nothing. When ForImportConvertAndDecrypt could
                    ' not read the text it returns Nothing, and this method then skips
                    ' deserialization instead of letting Deserialize fail into the Catch.
                    If Not IsNothing(myFileReader) Then
                        Dim myObservableCollection As ObservableCollection(Of clsConfigUDPCMI)
                        Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsConfigUDPCMI)))
                        myObservableCollection = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of clsConfigUDPCMI))
                        TrySync(
                            Sub()
                            End Sub,
                            threadContext)
                        myFileReader.Close()
                        myObservableCollection = Nothing
                        mySerializer = Nothing
                        myFileReader = Nothing
                    End If
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub


    ''' <summary>
    ''' Reads the whole input, decrypts it and wraps the plaintext in a memory-backed reader with
    ''' UTF-8 bytes. A reader over the undecrypted text is built first, so if Decrypt throws, that
    ''' reader is returned and the caller parses the file as it was read. If ReadToEnd throws,
    ''' Nothing is returned. The input reader is consumed but not closed here; the caller's Using
    ''' disposes it.
    ''' </summary>
    Protected Function ForImportConvertAndDecrypt(myFileReader As IO.TextReader, myEncrypterF As CryptWithSalt) As IO.TextReader
        Dim myNeoReader As IO.TextReader = Nothing
        Try
            Dim tmpString As String = myFileReader.ReadToEnd
            ' This fallback reader must exist before Decrypt runs; without it a failed decryption
            ' would return Nothing and no plain file could be imported through an encrypter.
            myNeoReader = New IO.StreamReader(New IO.MemoryStream(New UTF8Encoding().GetBytes(tmpString)))
            tmpString = myEncrypterF.Decrypt(tmpString)
            ' Replaces the fallback only after Decrypt has returned, so a partial decryption
            ' result never reaches the caller.
            myNeoReader = New IO.StreamReader(New IO.MemoryStream(New UTF8Encoding().GetBytes(tmpString)))
        Catch ex As Exception
            ' A failure whose HResult equals the checked value is not logged, so falling back to
            ' the raw text is silent in that case. Any other failure is logged, and the fallback
            ' reader, or Nothing, is still returned.
            If ex.HResult <> &H80131537 Then LogError(ex, True)
        End Try

        Return myNeoReader
    End Function

    ''' <summary>
    ''' Writes CachedUser as XML to Benutzer.txt in DirPfad, replacing any previous content. When
    ''' myEncrypter is given, the whole document is encrypted as a single string.
    ''' </summary>
    Public Sub ExportUsers(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try

            Dim CachedUsersPath As String = IO.Path.Combine(DirPfad, "Benutzer.txt")
            Dim CachedUsersEncrypted As String = ""

            Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsUser)))

            ' Serializing into a StringWriter builds the whole XML in memory first. Encryption
            ' therefore sees the complete document, and a serialization error leaves the existing
            ' file untouched, because the file is written only afterwards.
            Using myTextWriter As IO.StringWriter = New IO.StringWriter
                mySerializer.Serialize(myTextWriter, Me.CachedUser)
                If myEncrypter Is Nothing Then
                    CachedUsersEncrypted = myTextWriter.ToString
                Else
                    CachedUsersEncrypted = myEncrypter.Encrypt(myTextWriter.ToString)
                End If
            End Using


            ' Both branches end with a file holding just the new text and one trailing line break.
            ' A missing file is created and released first; an existing one is truncated because
            ' StreamWriter opens it for overwriting. Write("") adds nothing.
            If Not IO.File.Exists(CachedUsersPath) Then
                IO.File.Create(CachedUsersPath).Dispose()
                Dim tmpWriter As IO.StreamWriter
                tmpWriter = New IO.StreamWriter(CachedUsersPath)
                tmpWriter.WriteLine(CachedUsersEncrypted)
                tmpWriter.Close()
            Else
                Using tmpWriter2 As New IO.StreamWriter(CachedUsersPath)
                    tmpWriter2.Write("")
                    tmpWriter2.WriteLine(CachedUsersEncrypted)
                    tmpWriter2.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub
    ''' <summary>
    ''' Writes an unencrypted info file to DirPfad with two lines: a version line built from
    ''' SimonTyp and ApplicationInfoVersion, and the export time. For SimonTyp "A" and version
    ''' "1.0", the first line ends in "A-Version: 1.0". The file is overwritten on each call.
    ''' </summary>
    Public Sub ExportBaseInformation(DirPfad As String, ApplicationInfoVersion As String, SimonTyp As String)

        Try

            Dim CachedPath As String = IO.Path.Combine(DirPfad, "Simon.info")
            Dim CachedContent As String = ""

            CachedContent += "Simon" & SimonTyp & "-Version: " & ApplicationInfoVersion & vbNewLine
            ' Date.Now.ToString uses the current culture's format, so the same moment is written
            ' differently on machines with different regional settings.
            CachedContent += "Datum des Exports: " & Date.Now.ToString & vbNewLine


            ' CachedContent already ends with vbNewLine, so WriteLine leaves an empty last line in
            ' the file.
            If Not IO.File.Exists(CachedPath) Then
                IO.File.Create(CachedPath).Dispose()
                Dim tmpWriter As IO.StreamWriter
                tmpWriter = New IO.StreamWriter(CachedPath)
                tmpWriter.WriteLine(CachedContent)
                tmpWriter.Close()
            Else
                Using tmpWriter2 As New IO.StreamWriter(CachedPath)
                    tmpWriter2.Write("")
                    tmpWriter2.WriteLine(CachedContent)
                    tmpWriter2.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Writes CachedFilterIN to FilterIN.txt with the same steps as ExportUsers: serialize in
    ''' memory, optionally encrypt, then overwrite the file.
    ''' </summary>
    Public Sub ExportFilterIN(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try

            Dim CachedFilterINPath As String = IO.Path.Combine(DirPfad, "FilterIN.txt")
            Dim CachedFilterINEncrypted As String = ""

            Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsFilterIN)))

            Using myTextWriter As IO.StringWriter = New IO.StringWriter
                ' A serialization error here is caught before the file is opened, so an earlier
                ' FilterIN.txt stays as it was.
                mySerializer.Serialize(myTextWriter, Me.CachedFilterIN)
                If myEncrypter Is Nothing Then
                    CachedFilterINEncrypted = myTextWriter.ToString
                Else
                    CachedFilterINEncrypted = myEncrypter.Encrypt(myTextWriter.ToString)
                End If
            End Using


            ' Creating a missing file first and truncating an existing one both leave only the new
            ' content.
            If Not IO.File.Exists(CachedFilterINPath) Then
                IO.File.Create(CachedFilterINPath).Dispose()
                Dim tmpWriter As IO.StreamWriter
                tmpWriter = New IO.StreamWriter(CachedFilterINPath)
                tmpWriter.WriteLine(CachedFilterINEncrypted)
                tmpWriter.Close()
            Else
                Using tmpWriter2 As New IO.StreamWriter(CachedFilterINPath)
                    tmpWriter2.Write("")
                    tmpWriter2.WriteLine(CachedFilterINEncrypted)
                    tmpWriter2.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes CachedMeldungen to Meldungen.txt, serialized in memory, encrypted when myEncrypter is
    ''' given, then written over any previous content.
    ''' </summary>
    Public Sub ExportMeldungen(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try

            Dim CachedMeldungenPath As String = IO.Path.Combine(DirPfad, "Meldungen.txt")
            Dim CachedMeldungenEncrypted As String = ""

            Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsMeldung)))

            Using myTextWriter As IO.StringWriter = New IO.StringWriter
                mySerializer.Serialize(myTextWriter, Me.CachedMeldungen)

                If myEncrypter Is Nothing Then
                    CachedMeldungenEncrypted = myTextWriter.ToString
                Else
                    CachedMeldungenEncrypted = myEncrypter.Encrypt(myTextWriter.ToString)
                End If

            End Using


            ' Both branches produce the same file: the serialized or encrypted text followed by a
            ' single line break.
            If Not IO.File.Exists(CachedMeldungenPath) Then
                IO.File.Create(CachedMeldungenPath).Dispose()
                Dim tmpWriter As IO.StreamWriter
                tmpWriter = New IO.StreamWriter(CachedMeldungenPath)
                tmpWriter.WriteLine(CachedMeldungenEncrypted)
                tmpWriter.Close()
            Else
                Using tmpWriter2 As New IO.StreamWriter(CachedMeldungenPath)
                    tmpWriter2.Write("")
                    tmpWriter2.WriteLine(CachedMeldungenEncrypted)
                    tmpWriter2.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Writes CachedBasicUDP to BasicUDP.txt in the same way as the other exports, encrypting the
    ''' whole XML when an encrypter is passed.
    ''' </summary>
    Public Sub ExportBasicUDP(DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try

            Dim CachedBasicUDPPath As String = IO.Path.Combine(DirPfad, "BasicUDP.txt")
            Dim CachedBasicUDPEncrypted As String = ""

            Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(ObservableCollection(Of clsBasicUDP)))

            Using myTextWriter As IO.StringWriter = New IO.StringWriter
                mySerializer.Serialize(myTextWriter, Me.CachedBasicUDP)

                If myEncrypter Is Nothing Then
                    CachedBasicUDPEncrypted = myTextWriter.ToString
                Else
                    CachedBasicUDPEncrypted = myEncrypter.Encrypt(myTextWriter.ToString)
                End If

            End Using


            ' A missing file is created and closed before writing; an existing one is truncated by
            ' the StreamWriter, so no old content survives.
            If Not IO.File.Exists(CachedBasicUDPPath) Then
                IO.File.Create(CachedBasicUDPPath).Dispose()
                Dim tmpWriter As IO.StreamWriter
                tmpWriter = New IO.StreamWriter(CachedBasicUDPPath)
                tmpWriter.WriteLine(CachedBasicUDPEncrypted)
                tmpWriter.Close()
            Else
                Using tmpWriter2 As New IO.StreamWriter(CachedBasicUDPPath)
                    tmpWriter2.Write("")
                    tmpWriter2.WriteLine(CachedBasicUDPEncrypted)
                    tmpWriter2.Close()
                End Using
            End If

        Catch ex As Exception
            ' A failure in any step, from serializing to writing the file, is logged and not
            ' passed on to the caller.
            LogError(ex, True)
        End Try

    End Sub

#End Region 'Methods

End Class
