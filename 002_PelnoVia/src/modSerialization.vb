' Converts objects to and from XML text with an XmlSerializer for the type argument, and
' Deserialize feeds the text through GenerateStreamFromString. Failures are logged rather than
' thrown, so callers get an empty string, Nothing or the default value instead.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Public Module modSerialization

    ''' <summary>
    ''' generates a Xml-String from a Class, that is not inherited from MyBase
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Function Serialize(Of T)(value As T) As String
        Dim sReturn As String = ""

        ' Nothing serializes to an empty string without touching XmlSerializer.
        If value Is Nothing Then Return String.Empty

        Try
            Dim xmlSerializer = New XmlSerializer(GetType(T))

            Dim strWriter = New StringWriter()
            Using writer As XmlWriter = XmlWriter.Create(strWriter)

                xmlSerializer.Serialize(writer, value)
                xmlSerializer = Nothing
                Return strWriter.ToString()

            End Using

        Catch ex As Exception
            LogError(ex)
        End Try

        ' Reached only after an exception, and returns an empty string.
        Return sReturn

    End Function

    Public Function Deserialize(Of T)(value As String) As T
        Dim rValue As T = Nothing

        Try
            Dim xmlSerializer As New XmlSerializer(GetType(T))
            Dim settings As New XmlReaderSettings

            ' StringWriter output declares UTF-16, and GenerateStreamFromString writes UTF-16 with
            ' a byte-order mark, so the reader's encoding matches the text.
            Using reader As XmlReader = XmlReader.Create(modSerialization.GenerateStreamFromString(value))

                rValue = CType(xmlSerializer.Deserialize(reader), T)

            End Using
            xmlSerializer = Nothing

        Catch ex As Exception
            ' Malformed XML or a mismatched type yields the default of T.
            LogError(ex)
        End Try

        Return rValue

    End Function

    Public Function GenerateStreamFromString(s As String) As System.IO.Stream
        Try
            Dim stream As MemoryStream = New MemoryStream()
            Dim writer As StreamWriter = New StreamWriter(stream, System.Text.Encoding.Unicode)
            writer.Write(s)
            writer.Flush()
            ' Rewinds so the reader starts at the first byte.
            stream.Position = 0
            Return stream
        Catch ex As Exception
            LogError(ex)
        End Try
        Return Nothing
    End Function

End Module
