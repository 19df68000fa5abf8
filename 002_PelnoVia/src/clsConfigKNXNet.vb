' Holds the connection settings for one KNX IP link: local and remote address, port, check
' interval and whether it tunnels or routes. It also holds a live connection object that is kept
' out of XML. The IDevOpsChangeable members let the surrounding change-tracking code name the
' entry by sname, compare two instances through ShallowCompareHelper and file it under the KNXNet
' save type.
Imports System.Xml.Serialization
Imports OneOf.Types

Public Class clsConfigKNXNet        'Klasse zum Einlesen und Bereitstellen der relevanten Konfigurationen für den KNX-BUS
    Implements IDevOpsChangeable(Of clsConfigKNXNet)

    Public Enum KNXipTyp
        tunneling
        router
    End Enum

    ''' <summary>
    ''' Marked XmlIgnore, so XmlSerializer neither writes nor reads it; after deserialising it stays
    ''' Nothing until code assigns a connection.
    ''' </summary>
    <XmlIgnore()> Public myKNXconnection As Object   'KNX-BUS Referenz

    <ShallowEqualProperty(True)> Public Property localIP As String
    <ShallowEqualProperty(True)> Public Property interval As Integer  'Prüfzykluszeit der Verbindung
    Public Property counter As Integer
    Public Property sname As String
    <ShallowEqualProperty(True)> Public Property ip As String
    <ShallowEqualProperty(True)> Public Property port As Integer
    <ShallowEqualProperty(True)> Public Property ipTyp As KNXipTyp

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sname
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' A null or empty argument list leaves sname unchanged; only the first value is used and
        ' any further ones are ignored.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub

        sname = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsConfigKNXNet) As OneOf.OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigKNXNet).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.KNXNet
    End Function

End Class
