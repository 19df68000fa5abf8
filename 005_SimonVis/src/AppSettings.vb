''' <summary>
''' Holds a shared flag fixed at compile time: True only in DEBUG builds.
''' </summary>
Module AppSettings
#If DEBUG Then
    Public _DebuggerVersion As Boolean = True
#Else
    Public _DebuggerVersion As Boolean = False
#End If
End Module
