''' <summary>
''' Contract for XAML text replacement. Implementers keep error messages, read with GetErrorMessages
''' and reset with ClearErrorMessages, and ReplaceForXaml returns an extra value through the ByRef
''' maybeStatic.
''' </summary>
Public Interface IXamlReplacer
    Function ReplaceForXaml(inputS As String, ByRef maybeStatic As Integer, Optional replaceTagArray() As String = Nothing) As String
    Function GetErrorMessages() As List(Of String)
    Sub ClearErrorMessages()
    Function ReplaceSimonDKInXamlWithRegex(inputS As String) As String
    Function ReplaceSDKInXamlWithRegex(inputS As String) As String
    Function ReplaceVersionTagsInXamlWithRegex(inputS As String, currentVersion As Version) As String
End Interface
