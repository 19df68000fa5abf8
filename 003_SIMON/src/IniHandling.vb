Imports System.Runtime.InteropServices

''' <summary>
''' enables the reading and writing from and to the ini file
''' </summary>
''' <remarks></remarks>
Public Class IniHandling

    ''' <summary>
    ''' path to the ini file
    ''' </summary>
    ''' <remarks></remarks>
    Public Pfad As String

    ''' <summary>
    '''   reads from the configurationfile
    ''' </summary>
    '''
    ''' <remarks></remarks>
    <DllImport("kernel32", EntryPoint:="GetPrivateProfileStringA", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi)>
    Private Shared Function GetPrivateProfileString(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String,
                                                    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSchlüsselName As String,
                                                    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDefault As String,
                                                    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReturnedString As String,
                                                    ByVal nSize As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' writes into the configurationfile
    ''' </summary>
    ''' <remarks></remarks>
    <DllImport("kernel32", EntryPoint:="WritePrivateProfileStringA", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi)>
    Private Shared Function WritePrivateProfileString(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String,
                                                      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String,
                                                      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String,
                                                      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' deletes a section of the configuration file
    ''' </summary>
    ''' <remarks></remarks>
    <DllImport("kernel32", EntryPoint:="WritePrivateProfileStringA", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi)>
    Private Shared Function DeletePrivateProfileSection(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef FileName As String) As Integer
    End Function

    ''' <summary>
    '''   creates a standard ini handler
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    '''   read a value in an ini file
    ''' </summary>
    ''' <param name = "Sektion">Sektion, in der der Wert abgelegt ist.</param>
    ''' <param name = "Schlüssel">Schlüssel, des abzuholenden Wertes</param>
    ''' <param name = "Standardwert">Standardwert falls Schlüssel oder Datei nicht existieren</param>
    ''' <param name = "BufferSize">Optionale Puffergröße</param>
    ''' <returns>Wert des Schlüssels oder Standardwert falls nicht vorhanden, bei Pfadfehlern: "Lesefehler"</returns>
    ''' <remarks>1024 ist eine ausreichend hohe Größe für internen Puffer(10fache Pfadlänge). Bei kleinerer Größe erfolgt Abschneiden des Pfades</remarks>
    Public Function WertLesen(Sektion As String, Schlüssel As String, Optional Standardwert As String = "", Optional BufferSize As Integer = 1024) As String
        Try
            ' Without a path or an existing file, the literal "Lesefehler" is returned instead of
            ' Standardwert. Standardwert only applies once the file exists.
            If Pfad = "" Then ' Wenn noch kein Pfad gesetzt: Raus hier
                Return "Lesefehler"
            End If
            If Not IO.File.Exists(Pfad) Then ' Wenn die ini nicht existiert, auch raus hier
                Return "Lesefehler"
            End If
            ' The buffer must already hold BufferSize characters because the API writes into the
            ' string in place. Values longer than BufferSize - 1 characters come back truncated.
            Dim Puffer As String = New String(" "c, BufferSize)
            Dim Länge As Integer
            ' The ANSI entry point is used, so characters outside the system code page do not
            ' survive the round trip.
            Länge = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, Puffer, BufferSize, Pfad)
            ' Länge is the count of characters copied without the terminating null. The Substring
            ' drops the unused padding, for example 5 of 1024 spaces kept.
            Return Puffer.Substring(0, Länge)
        Catch ex As Exception
            LogError(ex)
        End Try
        ' Reached only after an exception, so the caller then gets Nothing.
        Return Nothing
    End Function

    ''' <summary>
    '''   writes a key with an value into an ini file
    ''' </summary>
    ''' <param name = "Sektion">Sektion, in der der Wert abgelegt ist.</param>
    ''' <param name = "Schlüssel">name of the Key</param>
    ''' <param name = "Wert">Wert</param>
    ''' <remarks>if the file is missing than nothing happens</remarks>
    Public Sub WertSchreiben(Sektion As String, Schlüssel As String, Wert As String)
        Try
            If Pfad = "" Then ' Wenn noch kein Pfad gesetzt: Raus hier
                Exit Sub
            End If
            ' The directory is taken from the full path, so a bare file name resolves to the
            ' current directory instead of an empty string.
            Dim Verzeichnispfad As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Pfad))
#Disable Warning BC42016 ' Implizite Konvertierung von "Boolean" in "String".
            If Not IO.Directory.Exists(Verzeichnispfad) Then
                IO.Directory.CreateDirectory(Verzeichnispfad)
            End If
#Enable Warning BC42016 ' Implizite Konvertierung von "Boolean" in "String".
            ' Checked again because the write must not go ahead without the target directory.
            If Not IO.Directory.Exists(Verzeichnispfad) Then ' raus hier
                Exit Sub
            End If

            ' The file itself does not need to exist: the API creates it when writing the first
            ' key.
            WritePrivateProfileString(Sektion, Schlüssel, Wert, Pfad)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''   deletes a key in a specific section in a ini file
    ''' </summary>
    ''' <param name = "Sektion">Sektion, in der der Wert abgelegt ist.</param>
    ''' <param name = "Schlüssel">name of the Key to delete</param>
    ''' <remarks>Alle Werte sind als String zu übergeben</remarks>
    Public Sub SchlüsselLöschen(Sektion As String, Schlüssel As String)
        Try
            If Pfad = "" Then ' Wenn noch kein Pfad gesetzt: Raus hier
                Exit Sub
            End If
#Disable Warning BC42016 ' Implizite Konvertierung von "Boolean" in "String".
            ' Only the directory is checked here, not the file.
            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Pfad))) Then
                Exit Sub
            End If
#Enable Warning BC42016 ' Implizite Konvertierung von "Boolean" in "String".
            Dim Wert As String = Nothing
            ' Passing Nothing as the value makes the API remove the key instead of writing one.
            WritePrivateProfileString(Sektion, Schlüssel, Wert, Pfad)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' deletes a section in the ini file
    ''' </summary>
    ''' <param name="Sektion"></param>
    ''' <remarks></remarks>
    Public Sub SektionLöschen(Sektion As String)
        Try
            If Pfad = "" Then ' Wenn noch kein Pfad gesetzt: Raus hier
                Exit Sub
            End If
            ' Unlike key deletion, section deletion requires the file to exist.
            If Not IO.File.Exists(Pfad) Then ' Wenn die ini nicht existiert, auch raus hier
                Exit Sub
            End If
            ' This maps to WritePrivateProfileStringA with the key and value passed as 0. A null
            ' key removes the whole section with all its keys.
            DeletePrivateProfileSection(Sektion, 0, 0, Pfad)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    '''   making a backup of the ini file
    ''' </summary>
    ''' <param name = "Zielpfad">Zielpfad, in den die Backupdatei kopiert werden soll</param>
    ''' <remarks></remarks>
    Public Sub BackupAnlegen(Zielpfad As String, Optional ByVal FehlermeldungAnzeigen As Boolean = False)
        Try
            If Pfad = "" Then ' raus hier
                Exit Sub
            End If
#Disable Warning BC42016 ' Implizite Konvertierung von "Boolean" in "String".
            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Pfad))) Then
                Exit Sub
            End If
#Enable Warning BC42016 ' Implizite Konvertierung von "Boolean" in "String".
            ' File.Copy does not overwrite, so an existing Zielpfad causes an exception that is
            ' logged, and no backup is made.
            System.IO.File.Copy(Pfad, Zielpfad)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''   deletes an existing file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DateiLöschen(Optional ByVal FehlermeldungAnzeigen As Boolean = False)
        Try
            If Pfad = "" Then ' raus hier
                Exit Sub
            End If
            ' A missing file is simply skipped.
            If Not IO.File.Exists(Pfad) Then
                Exit Sub
            End If
            System.IO.File.Delete(Pfad)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
End Class
