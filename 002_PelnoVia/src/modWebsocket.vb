' Packs data for JObject messages and unpacks it into collections. CompressString gzips UTF-8 text
' behind a 4-byte length prefix and Base64-encodes it, and DecompressString reverses this. The
' Update methods read a key from a JObject and pass it through
' TryReadDataDecompressAndDeserialize, which reads, decompresses and XML-deserializes it into an
' ObservableCollection. They then copy the result into a target ObservableCollection,
' BlockingCollection or ConcurrentDictionary. Read failures end in an empty string or Nothing
' instead of exceptions.
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Public Module modWebsocket

    ''' <summary>
    ''' Any failure returns an empty string without logging.
    ''' </summary>
    Public Function CompressString(text As String) As String
        Try
            'transform string into byte[]  
            Dim textByte = Encoding.UTF8.GetBytes(text)

            Dim ms As New MemoryStream()
            ' leaveOpen True keeps ms usable after the GZipStream is disposed, and disposing it
            ' writes the final gzip block first.
            Using ds As New GZipStream(ms, CompressionMode.Compress, True)
                ds.Write(textByte, 0, textByte.Length)
            End Using
            ms.Position = 0
            ' VB array bounds are upper indices, so ms.Length - 1 gives exactly ms.Length
            ' elements: 25 compressed bytes give indices 0 to 24.
            Dim bytesCompressed(CInt((ms.Length - 1L))) As Byte
            ms.Read(bytesCompressed, 0, bytesCompressed.Length)

            ' Length + 3 as the upper bound makes room for the 4 prefix bytes plus the compressed
            ' data.
            Dim bytesGzip() = New Byte(bytesCompressed.Length + 3) {}
            Buffer.BlockCopy(bytesCompressed, 0, bytesGzip, 4, bytesCompressed.Length) 'copy  gzip complress bytes ti bytesGizp 
            ' The prefix is the UTF-8 byte count, not the character count: "ä" stores 2.
            ' BitConverter uses the machine's byte order, which DecompressString reads back the
            ' same way.
            Buffer.BlockCopy(BitConverter.GetBytes(textByte.Length), 0, bytesGzip, 0, 4) 'copy original string bytes count to bytesGzip(total 4 bytes) 

            Return Convert.ToBase64String(bytesGzip)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Nothing, empty, non-Base64 or corrupt input all give an empty string.
    ''' </summary>
    Public Function DecompressString(compressedText As String) As String
        Try

            If Not String.IsNullOrEmpty(compressedText) Then

                Dim gzBuffer As Byte() = Convert.FromBase64String(compressedText)
                Using ms As New MemoryStream

                    ' Input shorter than 4 bytes makes ToInt32 throw, which ends in the
                    ' empty-string return.
                    Dim msgLength As Integer = BitConverter.ToInt32(gzBuffer, 0)
                    ' Copies only the gzip bytes after the prefix.
                    ms.Write(gzBuffer, 4, gzBuffer.Length - 4)

                    Dim buffer(msgLength - 1) As Byte

                    ' Rewinds so GZipStream reads from the first gzip byte.
                    ms.Position = 0
                    Using ms2 As New MemoryStream
                        Using ds = New GZipStream(ms, CompressionMode.Decompress)
                            ds.CopyTo(ms2)
                            buffer = ms2.ToArray
                        End Using
                        Return Encoding.UTF8.GetString(buffer)
                    End Using
                End Using
            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A missing key gives an empty string, and so does a Nothing myData after logging; for a
    ''' string token, ToString returns the raw text without quotes.
    ''' </summary>
    Public Function TryReadData(myData As JObject, valueToRead As String) As String
        Dim value As String = ""
        Try
            Dim token As JToken = Nothing
            If myData.TryGetValue(valueToRead, token) Then
                value = token.ToString
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
        Return value
    End Function

    ''' <summary>
    ''' will serialise the given value to XML and compress the string
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Function SerialiseAndCompress(Of T)(value As T) As String
        ' Pairs with DecompressAndDeserialize. A failed serialization compresses an empty string,
        ' which later deserializes to the default of T.
        Return CompressString(modSerialization.Serialize(Of T)(value))
    End Function

    ''' <summary>
    ''' A blank identifier or a missing key returns silently. Only a present key whose data cannot
    ''' be read is logged, and then the target is left untouched.
    ''' </summary>
    Public Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As Collections.ObjectModel.ObservableCollection(Of T), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)
        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        ' dataObject is used outside any Try, so it must not be Nothing.
        If Not dataObject.ContainsKey(dataIdentifier) Then Return

        Dim sourceCollection = TryReadDataDecompressAndDeserialize(Of ObjectModel.ObservableCollection(Of T))(dataObject, dataIdentifier)
        If sourceCollection Is Nothing Then
            logger?.LogInfo($"No data for identifier {dataIdentifier}")
            Return
        End If
        UpdateMyCollection(targetCollection, sourceCollection)
    End Sub

    ''' <summary>
    ''' Works like the ILogger overload but reports through a callback instead.
    ''' </summary>
    Public Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As Collections.ObjectModel.ObservableCollection(Of T), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String))
        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If Not dataObject.ContainsKey(dataIdentifier) Then Return

        Dim sourceCollection = TryReadDataDecompressAndDeserialize(Of ObjectModel.ObservableCollection(Of T))(dataObject, dataIdentifier)
        If sourceCollection Is Nothing Then
            loggingAction?.Invoke($"No data for identifier {dataIdentifier}")
            Return
        End If
        UpdateMyCollection(targetCollection, sourceCollection)
    End Sub

    ''' <summary>
    ''' With isSecondDictionary, entries are keyed by sName with each "." replaced by "%".
    ''' </summary>
    Public Sub UpdateCollectionIfKeyExists(targetCollection As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing, Optional isSecondDictionary As Boolean = False)
        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If Not dataObject.ContainsKey(dataIdentifier) Then Return

        Dim sourceCollection = TryReadDataDecompressAndDeserialize(Of ObjectModel.ObservableCollection(Of clsDataKonfig))(dataObject, dataIdentifier)
        If sourceCollection Is Nothing Then
            logger?.LogInfo($"No data for identifier {dataIdentifier}")
            Return
        End If
        UpdateMyCollection(targetCollection, sourceCollection, isSecondDictionary)
    End Sub

    ''' <summary>
    ''' Reads and deserializes the data once, then fills every dictionary in the list, each keyed by
    ''' its own selector applied to sName.
    ''' </summary>
    Public Sub UpdateCollectionsIfKeyExists(targetCollectionFuncTuples As List(Of (Concurrent.ConcurrentDictionary(Of String, clsDataKonfig), Func(Of String, String))), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)
        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If Not dataObject.ContainsKey(dataIdentifier) Then Return

        Dim sourceCollection = TryReadDataDecompressAndDeserialize(Of ObjectModel.ObservableCollection(Of clsDataKonfig))(dataObject, dataIdentifier)
        If sourceCollection Is Nothing Then
            logger?.LogInfo($"No data for identifier {dataIdentifier}")
            Return
        End If
        For Each item In targetCollectionFuncTuples
            Dim targetCollection = item.Item1
            Dim snameKeySelector = item.Item2
            UpdateMyCollection(targetCollection, sourceCollection, snameKeySelector)
        Next
    End Sub

    Public Sub UpdateCollectionIfKeyExists(targetCollection As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String))
        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If Not dataObject.ContainsKey(dataIdentifier) Then Return

        Dim sourceCollection = TryReadDataDecompressAndDeserialize(Of ObjectModel.ObservableCollection(Of clsDataKonfig))(dataObject, dataIdentifier)
        If sourceCollection Is Nothing Then
            loggingAction?.Invoke($"No data for identifier {dataIdentifier}")
            Return
        End If
        ' Always uses plain sName keys.
        UpdateMyCollection(targetCollection, sourceCollection, False)
    End Sub

    ''' <summary>
    ''' update single collection with source collection
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="myTargetCollection"></param>
    ''' <param name="mySourceCollection"></param>
    Public Sub UpdateMyCollection(Of T)(myTargetCollection As Collections.ObjectModel.ObservableCollection(Of T), mySourceCollection As Collections.ObjectModel.ObservableCollection(Of T))

        Try
            ' Clearing first makes the target an exact copy of the source; an exception midway
            ' leaves it partly filled.
            myTargetCollection.Clear()
            For Each item In mySourceCollection
                myTargetCollection.Add(item)
            Next
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Appends without clearing. Add blocks on a bounded, full collection and throws once adding is
    ''' completed, which is logged.
    ''' </summary>
    Public Sub UpdateMyCollection(Of T)(myTargetCollection As Collections.Concurrent.BlockingCollection(Of T), mySourceCollection As Collections.ObjectModel.ObservableCollection(Of T))

        Try
            For Each item In mySourceCollection
                myTargetCollection.Add(item)
            Next
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' TryAdd keeps existing entries, so a key already present, or a duplicate sName in the source,
    ''' leaves the first item in place. With isSecondDictionary, "a.b" becomes the key "a%b".
    ''' </summary>
    Public Sub UpdateMyCollection(myTargetCollection As Collections.Concurrent.ConcurrentDictionary(Of String, clsDataKonfig), mySourceCollection As Collections.ObjectModel.ObservableCollection(Of clsDataKonfig), Optional isSecondDictionary As Boolean = False)

        Try
            If isSecondDictionary Then
                For Each item In mySourceCollection
                    Dim query = item.sName
                    query = query.Replace(".", "%")
                    myTargetCollection.TryAdd(query, item)
                Next item
            Else
                For Each item In mySourceCollection
                    myTargetCollection.TryAdd(item.sName, item)
                Next item
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub
    Public Sub UpdateMyCollection(myTargetCollection As Collections.Concurrent.ConcurrentDictionary(Of String, clsDataKonfig), mySourceCollection As Collections.ObjectModel.ObservableCollection(Of clsDataKonfig), snameKeySelector As Func(Of String, String))

        Try
            For Each item In mySourceCollection
                ' An exception from the selector ends the loop, so later items are not added.
                Dim key = snameKeySelector(item.sName)
                myTargetCollection.TryAdd(key, item)
            Next item
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub


    Public Function TryReadDataDecompressAndDeserialize(Of TOut)(dataItem As JObject, dataIdentifier As String) As TOut
        Dim dataString = TryReadData(dataItem, dataIdentifier)
        ' Missing or blank data returns Nothing, or the default for value types.
        If String.IsNullOrWhiteSpace(dataString) Then Return Nothing
        Return modWebsocket.DecompressAndDeserialize(Of TOut)(dataString)
    End Function

    Public Function DecompressAndDeserialize(Of TOut)(dataString As String) As TOut
        ' A decompression failure yields an empty string, which Deserialize fails on and logs
        ' before returning the default of TOut.
        Return modSerialization.Deserialize(Of TOut)(DecompressString(dataString))
    End Function

End Module
