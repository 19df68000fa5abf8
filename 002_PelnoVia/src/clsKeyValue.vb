' Three SQLite table rows, each pairing a string Key with a Boolean, String or Integer Value. ID
' is the primary key and auto-increments, so SQLite assigns it on insert. The classes hold data
' only.
Option Explicit On
Option Strict On

Imports SQLite

Public Class clsStringBoolKeyVal
    <PrimaryKey(), AutoIncrement()>
    Public Property ID() As Integer

#Disable Warning IDE1006
    Public Property Key() As String
    Public Property Value() As Boolean
#Enable Warning IDE1006

End Class

Public Class clsStringStringKeyVal
    <PrimaryKey(), AutoIncrement()>
    Public Property ID() As Integer

#Disable Warning IDE1006
    Public Property Key() As String
    Public Property Value() As String
#Enable Warning IDE1006

End Class

Public Class clsStringIntegerKeyVal
    <PrimaryKey(), AutoIncrement()>
    Public Property ID() As Integer

#Disable Warning IDE1006
    Public Property Key() As String
    Public Property Value() As Integer
#Enable Warning IDE1006

End Class
