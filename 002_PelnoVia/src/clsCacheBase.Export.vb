' Exports the class's cached configuration collections as one text file per collection inside a
' caller-given folder. Each export method builds an XmlSerializer for the collection's type and
' serializes the collection into an in-memory string. If a CryptWithSalt instance is passed, that
' string goes through its Encrypt method. The result is then written as a single line into a
' fixed-name .txt file, replacing whatever the file held before. The methods only read the caches
' and share no state with each other, so they can be called in any order. Errors are passed to
' LogError rather than thrown back to the caller.
Imports System.Collections.ObjectModel
Imports System.Xml
Imports System.Xml.Serialization
Imports SiSammelLib
Imports SQLite

Partial Public MustInherit Class clsCacheBase
    Implements ComponentModel.INotifyPropertyChanged

#Region "Config"

    ''' <summary>
    ''' Writes CachedFormeln to Formeln.txt. DirPfad must name an existing folder, because
    ''' Path.Combine only joins strings and creates nothing. With a missing folder, File.Create
    ''' throws DirectoryNotFoundException, and that exception is only logged.
    ''' </summary>
    Public Sub ExportFormeln(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim Filename As String = IO.Path.Combine(DirPfad, "Formeln.txt")
            Dim sRet As String = ""
            ' The serializer is bound to exactly ObservableCollection(Of clsFormel). Serialize
            ' throws InvalidOperationException if the cached object has another runtime type.
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsFormel)))

            Using swriter As New IO.StringWriter()
                ' The XML goes to a StringWriter, whose encoding is UTF-16, so the declaration
                ' says encoding="utf-16" even though the file is later written with StreamWriter's
                ' default UTF-8. Serialization and encryption both finish before the file is
                ' opened, so a failure here leaves a previous Formeln.txt untouched.
                SerializerObj.Serialize(swriter, Me.CachedFormeln)
                ' With no encrypter the plain XML text is kept. Otherwise only Encrypt's return
                ' value is written. The ByRef parameter is only read here and never reassigned.
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            ' Both branches produce the same file content. StreamWriter(path) opens with append
            ' set to False, which creates a missing file or truncates an existing one. WriteLine
            ' adds a line terminator after the payload.
            If Not IO.File.Exists(Filename) Then
                ' File.Create returns an open FileStream that does not share the file. Disposing
                ' it at once releases the handle so the StreamWriter on the next line can open the
                ' same path.
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    ' Writing an empty string adds nothing. Old content is already gone because
                    ' the StreamWriter constructor truncated the file.
                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If
        Catch ex As Exception
            ' The exception goes to LogError with True. The caller gets no return value or
            ' exception, so it cannot tell whether Formeln.txt was written.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ExportFormeln, but for CachedRegeln and Regeln.txt. The serializer is bound to
    ''' ObservableCollection(Of clsRegel).
    ''' </summary>
    Public Sub ExportRegeln(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim Filename As String = IO.Path.Combine(DirPfad, "Regeln.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsRegel)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.CachedRegeln)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes schemas to Schemas.txt. With onlyselected False, the whole CachedSchemaXAML is
    ''' exported and SelectedItems is ignored. With True, only the elements of SelectedItems are
    ''' exported, in their enumeration order. Either way, the previous file content is replaced.
    ''' </summary>
    Public Sub ExportSchemas(ByVal DirPfad As String, Optional onlyselected As Boolean = False, Optional ByRef myEncrypter As CryptWithSalt = Nothing, Optional SelectedItems As System.Collections.IEnumerable = Nothing)
        Try
            Dim Filename As String = IO.Path.Combine(DirPfad, "Schemas.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsSchemaXAML)))

            ' The full-cache branch serializes CachedSchemaXAML directly, so that cache must be an
            ' ObservableCollection(Of clsSchemaXAML) to match the serializer type.
            If onlyselected = False Then
                Using swriter As New IO.StringWriter()
                    SerializerObj.Serialize(swriter, Me.CachedSchemaXAML)
                    If myEncrypter Is Nothing Then
                        sRet = swriter.ToString()
                    Else
                        sRet = myEncrypter.Encrypt(swriter.ToString())
                    End If
                End Using
            Else
                ' SelectedItems is a non-generic IEnumerable, so its elements are gathered into
                ' the exact collection type the serializer was built for before serializing.
                Dim mySCOC As New ObservableCollection(Of clsSchemaXAML)
                ' Each element is converted to clsSchemaXAML. An element of another type throws
                ' InvalidCastException, and a Nothing SelectedItems throws NullReferenceException.
                ' Both are logged and the file is not written. An empty selection, say zero
                ' selected rows, still overwrites Schemas.txt with the XML of an empty collection.
                For Each myschema As clsSchemaXAML In SelectedItems
                    mySCOC.Add(myschema)
                Next

                Using swriter As New IO.StringWriter()
                    SerializerObj.Serialize(swriter, mySCOC)
                    If myEncrypter Is Nothing Then
                        sRet = swriter.ToString()
                    Else
                        sRet = myEncrypter.Encrypt(swriter.ToString())
                    End If
                End Using

                ' Clearing the local only drops this method's reference to the temporary
                ' collection. The cached schemas are not changed.
                mySCOC = Nothing

            End If


            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports CachedXNSystem to System.txt with a serializer bound to ObservableCollection(Of
    ''' clsXNSystem). Otherwise it follows the same serialize, optionally encrypt, then overwrite
    ''' flow as the other exports.
    ''' </summary>
    Public Sub ExportXNSYSTEM(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim Filename As String = IO.Path.Combine(DirPfad, "System.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsXNSystem)))

            Using swriter As New IO.StringWriter()
                ' The local variable only aliases the cached collection. Serialization reads the
                ' live cache, so items added or removed elsewhere while this runs would affect the
                ' output.
                Dim myxn As ObservableCollection(Of clsXNSystem) = Me.CachedXNSystem
                SerializerObj.Serialize(swriter, myxn)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
                ' Setting the alias to Nothing leaves CachedXNSystem itself intact.
                myxn = Nothing
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes CachedMacros to Macros.txt. The cache must be an ObservableCollection(Of clsMacro)
    ''' for Serialize to accept it.
    ''' </summary>
    Public Sub ExportMacros(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim Filename As String = IO.Path.Combine(DirPfad, "Macros.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsMacro)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.CachedMacros)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)
                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors ExportSchemas for macro templates and Macrovorlagen.txt. onlySelected False exports
    ''' all of CachedMacroVorlagen. True exports only SelectedItems, which must then be non-null and
    ''' hold only clsMacroVorlage elements.
    ''' </summary>
    Public Sub ExportMacroVorlagen(ByVal DirPfad As String, Optional ByVal onlySelected As Boolean = False, Optional ByRef myEncrypter As CryptWithSalt = Nothing, Optional SelectedItems As System.Collections.IEnumerable = Nothing)
        Try
            Dim Filename As String = IO.Path.Combine(DirPfad, "Macrovorlagen.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsMacroVorlage)))

            If onlySelected = False Then
                Using swriter As New IO.StringWriter()
                    SerializerObj.Serialize(swriter, Me.CachedMacroVorlagen)
                    If myEncrypter Is Nothing Then
                        sRet = swriter.ToString()
                    Else
                        sRet = myEncrypter.Encrypt(swriter.ToString())
                    End If
                End Using
            Else
                ' Selected elements are gathered into an ObservableCollection(Of clsMacroVorlage),
                ' the only root type this serializer accepts.
                Dim mySCOC As New ObservableCollection(Of clsMacroVorlage)
                ' A foreign element type or a Nothing SelectedItems fails here, before
                ' Macrovorlagen.txt is opened, so the old file survives. Three selected templates
                ' produce a file with three entries, in selection order.
                For Each myschema As clsMacroVorlage In SelectedItems
                    mySCOC.Add(myschema)
                Next

                Using swriter As New IO.StringWriter()
                    SerializerObj.Serialize(swriter, mySCOC)
                    If myEncrypter Is Nothing Then
                        sRet = swriter.ToString()
                    Else
                        sRet = myEncrypter.Encrypt(swriter.ToString())
                    End If
                End Using

                ' Only the local reference is released. The cache is not touched.
                mySCOC = Nothing
            End If


            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes CachedExports to Exports.txt, serialized as ObservableCollection(Of clsExport).
    ''' </summary>
    Public Sub ExportExport(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim Filename As String = IO.Path.Combine(DirPfad, "Exports.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsExport)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.CachedExports)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    Public Sub ExportModBus(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigNModBusMaster_Collect rather than a Cached* field, writing to
    ''' ModBusMaster.txt. The element type is clsConfigNModBusMaster.
    ''' </summary>
    Public Sub ExportModBusMaster(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim Filename As String = IO.Path.Combine(DirPfad, "ModBusMaster.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigNModBusMaster)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.ConfigNModBusMaster_Collect)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of ExportModBusMaster for ConfigNModBusSlave_Collect. It writes to
    ''' ModBusSlave.txt with element type clsConfigNModbusSlave.
    ''' </summary>
    Public Sub ExportModBusSlave(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim Filename As String = IO.Path.Combine(DirPfad, "ModBusSlave.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigNModbusSlave)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.ConfigNModBusSlave_Collect)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports CachedImages to Bilder.txt as ObservableCollection(Of clsBilder). Whatever the
    ''' clsBilder items hold is serialized into that single text line.
    ''' </summary>
    Public Sub ExportBilder(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim Filename As String = IO.Path.Combine(DirPfad, "Bilder.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsBilder)))
            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.CachedImages)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes DataKonfigs.txt from the values of NewDKCacheDictionary, after dropping entries by
    ''' the rule described at the serialize call.
    ''' </summary>
    Public Sub ExportDataKonfigs(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim Filename As String = IO.Path.Combine(DirPfad, "DataKonfigs.txt")
            Dim sRet As String = ""
            ' This serializer is bound to List(Of clsDataKonfig), not an ObservableCollection,
            ' because the data comes from a filtered dictionary query.
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(List(Of clsDataKonfig)))

            Using swriter As New IO.StringWriter()
                ' sName(0) is only read for entries with a non-negative ID and a non-empty sName.
                ' An entry with an empty or missing sName is exported if its ID is not negative.
                ' Entries with an ID below zero, or a name
                ' starting with "@", are left out. For example, IDs 3, -1 and 7 named "A", "B" and
                ' "@x" export only ID 3.
                SerializerObj.Serialize(swriter, Me.NewDKCacheDictionary.Values.Where(Function(x) x.ID >= 0 AndAlso (String.IsNullOrEmpty(x.sName) OrElse x.sName(0) <> "@")).ToList)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub


    ''' <summary>
    ''' Writes CachedMailClients to Mailing.txt.
    ''' </summary>
    Public Sub ExportMailClients(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim Filename As String = IO.Path.Combine(DirPfad, "Mailing.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsMail)))

            Using swriter As New IO.StringWriter()
                ' The cache contents are copied into a new ObservableCollection(Of clsMail), so
                ' Serialize receives exactly its bound type whatever enumerable type
                ' CachedMailClients has. The copy keeps the cache's order, and an empty cache
                ' yields an empty collection element.
                SerializerObj.Serialize(swriter, New ObservableCollection(Of clsMail)(Me.CachedMailClients))
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub


    ''' <summary>
    ''' Writes ConfigCGIRead_Collect_Data to ConfigCMICGIDATA.txt. ExportConfigCMICGINET writes a
    ''' separate collection of a different element type to its own file.
    ''' </summary>
    Public Sub ExportConfigCMICGIDATA(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim Filename As String = IO.Path.Combine(DirPfad, "ConfigCMICGIDATA.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigCMICGIDATA)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.ConfigCGIRead_Collect_Data)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If
        Catch ex As Exception

            LogError(ex, True)

        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigUDPCMIRead_Collect to ConfigUDPCMIRead.txt. The write-side collection has the
    ''' same element type, clsConfigUDPCMI, but goes to ConfigUDPCMIWrite.txt, so the two never
    ''' overwrite each other.
    ''' </summary>
    Public Sub ExportConfigUDPCMIRead(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim Filename As String = IO.Path.Combine(DirPfad, "ConfigUDPCMIRead.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigUDPCMI)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.ConfigUDPCMIRead_Collect)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If
        Catch ex As Exception

            LogError(ex, True)

        End Try
    End Sub

    ''' <summary>
    ''' Write-side twin of ExportConfigUDPCMIRead: same serializer type, but it reads
    ''' ConfigUDPCMIWrite_Collect and targets ConfigUDPCMIWrite.txt.
    ''' </summary>
    Public Sub ExportConfigUDPCMIWrite(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try



            Dim Filename As String = IO.Path.Combine(DirPfad, "ConfigUDPCMIWrite.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigUDPCMI)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.ConfigUDPCMIWrite_Collect)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If
        Catch ex As Exception

            LogError(ex, True)

        End Try
    End Sub


    ''' <summary>
    ''' Writes ConfigCGIRead_Collect_Net to ConfigCMICGINET.txt, serialized as
    ''' ObservableCollection(Of clsConfigCMICGINET).
    ''' </summary>
    Public Sub ExportConfigCMICGINET(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try



            Dim Filename As String = IO.Path.Combine(DirPfad, "ConfigCMICGINET.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigCMICGINET)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.ConfigCGIRead_Collect_Net)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If
        Catch ex As Exception

            LogError(ex, True)

        End Try
    End Sub

    ''' <summary>
    ''' Writes ConfigKNXNet_Collect to ConfigKNXNet.txt. As in the other exports, an error is only
    ''' logged and leaves the caller unaware.
    ''' </summary>
    Public Sub ExportConfigKNXNet(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try



            Dim Filename As String = IO.Path.Combine(DirPfad, "ConfigKNXNet.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXNet)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.ConfigKNXNet_Collect)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If
        Catch ex As Exception

            LogError(ex, True)

        End Try
    End Sub

    ''' <summary>
    ''' Writes ConfigBACnetTransport_Collect to ConfigBACnetT.txt, serialized as
    ''' ObservableCollection(Of clsBACnetTransport).
    ''' </summary>
    Public Sub ExportConfigBACnetT(ByVal DirPfad As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim Filename As String = IO.Path.Combine(DirPfad, "ConfigBACnetT.txt")
            Dim sRet As String = ""
            Dim SerializerObj As New Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsBACnetTransport)))

            Using swriter As New IO.StringWriter()
                SerializerObj.Serialize(swriter, Me.ConfigBACnetTransport_Collect)
                If myEncrypter Is Nothing Then
                    sRet = swriter.ToString()
                Else
                    sRet = myEncrypter.Encrypt(swriter.ToString())
                End If
            End Using

            ' As in every export here, the StreamWriter constructor truncates an existing
            ' ConfigBACnetT.txt, so after a successful run the file holds only this one serialized
            ' line.
            If Not IO.File.Exists(Filename) Then
                IO.File.Create(Filename).Dispose()
                Dim XMLB As New IO.StreamWriter(Filename)
                XMLB.WriteLine(sRet)
                XMLB.Close()
            Else
                Using XMLB As New IO.StreamWriter(Filename)

                    XMLB.Write("")
                    XMLB.WriteLine(sRet)
                    XMLB.Close()
                End Using
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub


#End Region

End Class
