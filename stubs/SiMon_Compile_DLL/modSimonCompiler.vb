' Stand-in for the macro compiler SiMon_Compile_DLL, an outside component not in this code; only the
' member 005_SimonVis calls.
Imports PelnoVia

''' <summary>
''' The macro compiler (SiMon_Compile_DLL) is not part of this repository; the viewer only asks it
''' for a template's code to find the data points (&lt;&lt;name&gt;&gt;) it refers to.
''' </summary>
Public Module modSimonCompiler
    ''' <summary>
    ''' The template's macro code as stored.
    ''' </summary>
    Public Function ReplaceInMacro(vorlage As clsMacroVorlage) As String
        Return vorlage.MacroText
    End Function
End Module
