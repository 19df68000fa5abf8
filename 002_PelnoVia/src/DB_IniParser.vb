' Reads a key=value settings text into a clsIniOutput. The settings are a database type, two
' parallel sets of server, database name, user and password told apart by the suffixes C and H,
' and an optional encrypted Crypt value. ParseIni reads the file and passes the whole text to
' ParseIniContent. ParseIniContent calls one Get function per key; each applies its own shared
' regex to the full text and returns the trimmed capture, or an empty string when the key is
' absent. Passwords are decrypted only when the caller asks for it, while Crypt is always
' decrypted. IsValidInit then tells whether every field was filled.
Imports System.IO
Imports System.Security
Imports System.Text.RegularExpressions

''' <summary>
''' String properties stay Nothing until assigned, so a freshly created instance fails IsValidInit.
''' </summary>
Public Class clsIniOutput
    Public Property DBServerC As String
    Public Property DBServerH As String
    Public Property DBNameC As String
    Public Property DBNameH As String
    Public Property DBUserH As String
    Public Property DBUserC As String
    Public Property DBPassH As String
    Public Property DBPassC As String
    ''' <summary>
    ''' The default is built from a fixed string and is replaced only when ParseIniContent finds a
    ''' Crypt entry.
    ''' </summary>
    Public Property CryptPW As SecureString = CryptWithSalt.ConvertToSecureString("<CryptPassword>")
    Public Property DBType As enumDBType

    ''' <summary>
    ''' Returns True only when all eight strings hold non-blank text and DBType's numeric value is
    ''' nonzero. A missing key therefore fails the check, because its getter returned an empty
    ''' string. Any exception is logged and reported as False.
    ''' </summary>
    Public Function IsValidInit() As Boolean
        Dim output As Boolean = False

        Try
            If Not String.IsNullOrWhiteSpace(DBServerC) AndAlso
               Not String.IsNullOrWhiteSpace(DBServerH) AndAlso
               Not String.IsNullOrWhiteSpace(DBNameC) AndAlso
               Not String.IsNullOrWhiteSpace(DBNameH) AndAlso
               Not String.IsNullOrWhiteSpace(DBUserC) AndAlso
               Not String.IsNullOrWhiteSpace(DBUserH) AndAlso
               Not String.IsNullOrWhiteSpace(DBPassC) AndAlso
               Not String.IsNullOrWhiteSpace(DBPassH) AndAlso
               CInt(DBType) <> 0 Then output = True
        Catch ex As Exception
            LogError(ex, True)
            output = False
        End Try

        Return output
    End Function

End Class

Public Class IniRegexParser

    ''' <summary>
    ''' Returned by the string getters when a key is not found.
    ''' </summary>
    Private Const _StringDefaultValue As String = ""
    ''' <summary>
    ''' The lookbehind rejects a key preceded by '#' and optional blanks on the same line, so
    ''' commented-out entries are skipped while a "#" line above a key does not hide it. Keys are
    ''' case-sensitive and not anchored to a line start, so the first match anywhere in the text
    ''' wins. DBTYPE accepts only a single 1 or 2.
    ''' </summary>
    Private Shared ReadOnly _DBTypeRegex As New Regex("(?<!#[ \t]*)DBTYPE=([12]{1})")
    ''' <summary>
    ''' The group (.*) stops at the end of the line because '.' does not match a newline. On files
    ''' with CRLF line endings it also takes the trailing carriage return, which the getters remove
    ''' with Trim.
    ''' </summary>
    Private Shared ReadOnly _DBServerCRegex As New Regex("(?<!#[ \t]*)DBSERVERC=(.*)")
    Private Shared ReadOnly _DBServerHRegex As New Regex("(?<!#[ \t]*)DBSERVERH=(.*)")
    Private Shared ReadOnly _DBCRegex As New Regex("(?<!#[ \t]*)DBC=(.*)")
    Private Shared ReadOnly _DBHRegex As New Regex("(?<!#[ \t]*)DBH=(.*)")
    Private Shared ReadOnly _DBUserCRegex As New Regex("(?<!#[ \t]*)DBUserC=(.*)")
    Private Shared ReadOnly _DBUserHRegex As New Regex("(?<!#[ \t]*)DBUserH=(.*)")
    Private Shared ReadOnly _DBPassCRegex As New Regex("(?<!#[ \t]*)DBPassC=(.*)")
    Private Shared ReadOnly _DBPassHRegex As New Regex("(?<!#[ \t]*)DBPassH=(.*)")
    Private Shared ReadOnly _DBCryptRegex As New Regex("(?<!#[ \t]*)Crypt=(.*)")

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Code Quality", "IDE0079:Remove unnecessary suppression")>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Catch block should log or re-throw the exception.", "GlobalLogCatchException")>
    Public Function ParseIni(iniPath As String, decryptPasswords As Boolean) As clsIniOutput

        ' A missing file gives an empty clsIniOutput. An existing but blank file gives Nothing
        ' from ParseIniContent, so callers see two different results for "no settings".
        If Not File.Exists(iniPath) Then Return New clsIniOutput
        Dim iniText As String = File.ReadAllText(iniPath)
        Dim iniLines As String() = File.ReadAllLines(iniPath)

        Return ParseIniContent(iniText, decryptPasswords)

    End Function

    Friend Function ParseIniContent(iniContent As String, decryptPasswords As Boolean) As clsIniOutput
        ' Nothing rather than an empty instance, so blank content cannot be mistaken for a parsed
        ' result.
        If String.IsNullOrWhiteSpace(iniContent) Then Return Nothing

        Dim dbType As enumDBType = GetDBType(iniContent)
        Dim connectionStringC As String = GetDBServerC(iniContent)
        Dim connectionStringH As String = GetDBServerH(iniContent)
        Dim DBNameC As String = GetDBNameC(iniContent)
        Dim DBNameH As String = GetDBNameH(iniContent)
        Dim userC As String = GetDBUserC(iniContent)
        Dim userH As String = GetDBUserH(iniContent)
        Dim passWordC As String = GetDBPassC(iniContent, decryptPasswords)
        Dim passWordH As String = GetDBPassH(iniContent, decryptPasswords)

        ' Nothing when there is no Crypt entry, in which case the default CryptPW is kept below.
        Dim crypt As SecureString = GetCrypt(iniContent)

        Dim DBIninput As New clsIniOutput With {
            .DBType = dbType,
            .DBServerC = connectionStringC,
            .DBServerH = connectionStringH,
            .DBUserC = userC,
            .DBUserH = userH,
            .DBPassC = passWordC,
            .DBPassH = passWordH,
            .DBNameC = DBNameC,
            .DBNameH = DBNameH
        }

        If crypt IsNot Nothing Then DBIninput.CryptPW = crypt
        Return DBIninput

    End Function

    Friend Function GetDBType(iniContent As String) As enumDBType
        Dim output As enumDBType = enumDBType.unknown
        Dim regexMatch As Match = _DBTypeRegex.Match(iniContent)

        If Not regexMatch.Success Then Return output
        ' Each pattern defines one group, so a successful match has a Count of 2. This guard keeps
        ' the Groups(1) access from failing if a pattern loses its group.
        If regexMatch.Groups.Count <= 1 Then Return output

        Dim typeString As String = regexMatch.Groups(1).Value
        ' "DBTYPE=1" gives firebird and "DBTYPE=2" gives sqlserver. "DBTYPE=3" does not match the
        ' regex at all, so the result stays unknown.
        Select Case typeString
            Case "1" : output = enumDBType.firebird
            Case "2" : output = enumDBType.sqlserver
        End Select

        Return output
    End Function

    Friend Function GetDBServerC(iniContent As String) As String
        Dim output As String = _StringDefaultValue

        Dim regexMatch As Match = _DBServerCRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        ' For example, the line "DBSERVERC=  srv01 " followed by CRLF captures "  srv01 " plus a
        ' carriage return, and Trim turns it into "srv01".
        Return regexMatch.Groups(1).Value.Trim
    End Function

    Friend Function GetDBServerH(iniContent As String) As String
        Dim output As String = _StringDefaultValue

        Dim regexMatch As Match = _DBServerHRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        Return regexMatch.Groups(1).Value.Trim
    End Function

    Friend Function GetDBNameC(iniContent As String) As String
        Dim output As String = _StringDefaultValue

        Dim regexMatch As Match = _DBCRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        Return regexMatch.Groups(1).Value.Trim
    End Function

    Friend Function GetDBNameH(iniContent As String) As String
        Dim output As String = _StringDefaultValue

        Dim regexMatch As Match = _DBHRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        Return regexMatch.Groups(1).Value.Trim
    End Function

    Friend Function GetDBUserC(iniContent As String) As String
        Dim output As String = _StringDefaultValue

        Dim regexMatch As Match = _DBUserCRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        Return regexMatch.Groups(1).Value.Trim
    End Function

    Friend Function GetDBUserH(iniContent As String) As String
        Dim output As String = _StringDefaultValue

        Dim regexMatch As Match = _DBUserHRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        Return regexMatch.Groups(1).Value.Trim
    End Function

    Friend Function GetDBPassC(iniContent As String, decryptPassword As Boolean) As String
        Dim output As String = _StringDefaultValue

        Dim regexMatch As Match = _DBPassCRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        Dim matchValue As String = regexMatch.Groups(1).Value.Trim
        ' When decryptPassword is False, the stored text is returned as it stands.
        Return If(decryptPassword, DecryptPasswordString(matchValue), matchValue)
    End Function

    Friend Function GetDBPassH(iniContent As String, decryptPassword As Boolean) As String
        Dim output As String = _StringDefaultValue

        Dim regexMatch As Match = _DBPassHRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        Dim matchValue As String = regexMatch.Groups(1).Value.Trim
        Return If(decryptPassword, DecryptPasswordString(matchValue), matchValue)
    End Function

    Private Function DecryptPasswordString(passwordString As String) As String
        Return clsWinEncryption.Decrypt(passwordString)
    End Function

    Friend Function GetCrypt(iniContent As String) As SecureString
        Dim output As SecureString = Nothing

        Dim regexMatch As Match = _DBCryptRegex.Match(iniContent)
        If Not regexMatch.Success Then Return output
        If regexMatch.Groups.Count <= 1 Then Return output

        ' Unlike the passwords, this value is decrypted regardless of the caller's flag and then
        ' wrapped in a SecureString.
        Return CryptWithSalt.ConvertToSecureString(clsWinEncryption.Decrypt(regexMatch.Groups(1).Value.Trim))
    End Function

End Class
