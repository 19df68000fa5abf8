Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Xml.Serialization

Partial Public MustInherit Class clsCacheBase

    ''' <summary>
    ''' Merges a file written by one of the Export* methods into a cache collection: an entry with the same identifier
    ''' (GetIdentifier) is replaced, a new one is added. Both run through TrySync on the given context.
    ''' </summary>
    Private Sub ImportMerge(Of T As IDevOpsChangeable)(DirPfad As String, fileName As String, _mEncrypter As CryptWithSalt, target As ObservableCollection(Of T), threadContext As SynchronizationContext)
        ' Any failure here, from reading, decrypting, deserializing or merging, is logged and not
        ' rethrown, so the caller cannot tell whether the merge ran or how far it got.
        Try
            Dim mergePath As String = IO.Path.Combine(DirPfad, fileName)
            ' A missing file is not an error; the target collection is left exactly as it was.
            If Not IO.File.Exists(mergePath) Then Return
            Dim myNewItems As ObservableCollection(Of T)
            Using mySourceReader As IO.TextReader = New IO.StreamReader(mergePath)
                Dim myFileReader As IO.TextReader = mySourceReader
                ' With an encrypter, the whole file is read into an in-memory reader over the
                ' decrypted text; if decryption rejects the text, the raw text is used, so a plain
                ' XML file still imports.
                If Not IsNothing(_mEncrypter) Then myFileReader = ForImportConvertAndDecrypt(myFileReader, _mEncrypter)
                ' The root type must match what the matching Export method wrote, an
                ' ObservableCollection of the same element type, or Deserialize throws.
                Dim mySerializer As New XmlSerializer(GetType(ObservableCollection(Of T)))
                ' The whole file is deserialized before the target is touched, so malformed XML
                ' leaves the cache unchanged.
                myNewItems = CType(mySerializer.Deserialize(myFileReader), ObservableCollection(Of T))
            End Using
            ' Items are merged one by one in file order, each in its own TrySync call on the given
            ' context.
            For Each newItem In myNewItems
                TrySync(
                    Sub()
                        ' Only the first cached entry with a matching identifier is found.
                        ' Example: the file holds A and then B, both with identifier 7, and the
                        ' target is empty; A is added, then B finds A and replaces it, leaving
                        ' only B.
                        Dim existing = target.FirstOrDefault(Function(x) x.GetIdentifier() = newItem.GetIdentifier())
                        If existing Is Nothing Then
                            ' Items that are new to the cache are appended at the end, after all
                            ' existing entries.
                            target.Add(newItem)
                        Else
                            ' The cached object is swapped for the imported one at the same index,
                            ' not updated field by field, so code still holding the old object
                            ' keeps seeing its old values.
                            target(target.IndexOf(existing)) = newItem
                        End If
                    End Sub,
                    threadContext)
            Next
        Catch ex As Exception
            ' Items merged before an exception stay in the target.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>Merges Schemas.txt (ExportSchemas) into CachedSchemaXAML.</summary>
    Public Sub ImportSchemas(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ' T is inferred from the target collection, which fixes the element type that the file
        ' must contain.
        ImportMerge(DirPfad, "Schemas.txt", _mEncrypter, CachedSchemaXAML, threadContext)
    End Sub

    ''' <summary>Merges System.txt (ExportXNSYSTEM) into CachedXNSystem.</summary>
    Public Sub ImportXNSystem(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ImportMerge(DirPfad, "System.txt", _mEncrypter, CachedXNSystem, threadContext)
    End Sub

    ''' <summary>Merges Benutzer.txt (ExportUsers) into CachedUser.</summary>
    Public Sub ImportUsers(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ' The same encrypter that ExportUsers used must be passed, or the text will not come back
        ' as valid XML.
        ImportMerge(DirPfad, "Benutzer.txt", _mEncrypter, CachedUser, threadContext)
    End Sub

    ''' <summary>Merges Regeln.txt (ExportRegeln) into CachedRegeln.</summary>
    Public Sub ImportRegeln(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ImportMerge(DirPfad, "Regeln.txt", _mEncrypter, CachedRegeln, threadContext)
    End Sub

    ''' <summary>Merges Formeln.txt (ExportFormeln) into CachedFormeln.</summary>
    Public Sub ImportFormeln(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ImportMerge(DirPfad, "Formeln.txt", _mEncrypter, CachedFormeln, threadContext)
    End Sub

    ''' <summary>Merges Meldungen.txt (ExportMeldungen) into CachedMeldungen.</summary>
    Public Sub ImportMeldungen(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ImportMerge(DirPfad, "Meldungen.txt", _mEncrypter, CachedMeldungen, threadContext)
    End Sub

    ''' <summary>Merges FilterIN.txt (ExportFilterIN) into CachedFilterIN.</summary>
    Public Sub ImportFilterIN(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ImportMerge(DirPfad, "FilterIN.txt", _mEncrypter, CachedFilterIN, threadContext)
    End Sub

    ''' <summary>Merges Macros.txt (ExportMacros) into CachedMacros.</summary>
    Public Sub ImportMacros(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ImportMerge(DirPfad, "Macros.txt", _mEncrypter, CachedMacros, threadContext)
    End Sub

    ''' <summary>Merges Macrovorlagen.txt (ExportMacroVorlagen) into CachedMacroVorlagen.</summary>
    Public Sub ImportMacrovorlagen(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ImportMerge(DirPfad, "Macrovorlagen.txt", _mEncrypter, CachedMacroVorlagen, threadContext)
    End Sub

    ''' <summary>Merges BasicUDP.txt (ExportBasicUDP) into CachedBasicUDP.</summary>
    Public Sub ImportBasicUDP(DirPfad As String, ByRef _mEncrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        ImportMerge(DirPfad, "BasicUDP.txt", _mEncrypter, CachedBasicUDP, threadContext)
    End Sub
End Class
