''' <summary>
''' Event data naming a target schema and grid plus a flat array of replacements read in pairs.
''' GetReadableReplaces formats them as "a -&gt; b, c -&gt; d"; an odd last element prints as "e
''' -&gt; ", and fewer than two elements give the localized no-replaces text. Example: {"a","b","c"}
''' yields "a -&gt; b, c -&gt; ". Any formatting exception falls back to joining the raw array with
''' commas.
''' </summary>
Public Class ChangeXamlEventArgs
  Inherits EventArgs
  Public ReadOnly Property TargetSchema As String
  Public ReadOnly Property TargetGrid As String
  Public ReadOnly Property Replaces As String()

  Public Function GetReadableReplaces() As String
    Dim result As String
    If Replaces Is Nothing OrElse Replaces.Length <= 1 Then
      result = SiMon_Languages.Resources.no_replaces
    Else
      Dim len As Integer = Replaces.Length
      Dim sb As New Text.StringBuilder
      Try
        For i As Integer = 0 To len - 1 Step 2
          If i < len Then
            sb.Append(Replaces(i)).Append(" -> ")
          End If
          If i + 1 < len Then
            sb.Append(Replaces(i + 1))
          Else
            sb.Append("")
          End If
          If i + 2 < len Then
            sb.Append(", ")
          End If
        Next
      Catch ex As Exception
        Return String.Join(", ", Replaces)
      End Try
      result = sb.ToString
    End If
    Return result
  End Function

  Public Sub New(targetschema As String, targetgrid As String, replaces As String())
    Me.TargetSchema = targetschema
    Me.TargetGrid = targetgrid
    Me.Replaces = replaces
  End Sub
End Class
