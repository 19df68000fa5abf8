Imports PelnoVia

''' <summary>
''' This class generates the right database object for the logging datbase.
''' Since there are several databank types there is a need for a generator.
''' </summary>
''' <remarks></remarks>
Public Class DBGenService
    ''' <summary>
    ''' generates the right object which wraps the db handling.
    ''' The baseclass implements already some methods.
    ''' the stuff is not simple and therefore done with a generator
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDB(ByVal input As clsIniOutput, Optional ByVal CallBaseInit As Boolean = True) As SQLDBHandlingBase
        ' Stays Nothing when DBType matches no case, so callers must check the result for Nothing
        ' before use.
        Dim db As SQLDBHandlingBase = Nothing
        Select Case input.DBType
            Case enumDBType.Firebird
                ' CallBaseInit is passed through unchanged to whichever handler is built.
                db = New SQLDBHandlingFirebird(input, CallBaseInit)
            Case enumDBType.SQLServer
                db = New SQLDBHandlingSQLServer(input, CallBaseInit)
            Case enumDBType.memory
                db = New SQLDBHandlingMemory(input, CallBaseInit)
            ' An unknown DBType is only logged and nothing is thrown.
            Case Else
                LogInfo($"Missing DBType:{input.DBType} in DBGenService")
        End Select
        Return db
    End Function
End Class
