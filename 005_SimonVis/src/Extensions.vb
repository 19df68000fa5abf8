Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows

Module Extensions

  ''' <summary>
  ''' Liefert das <see cref="FrameworkElement.Tag"/> als Typ <see cref="Tout"/>
  ''' </summary>
  ''' <param name="item"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.Runtime.CompilerServices.Extension()>
  Public Function GetTag(Of Tin As FrameworkElement, Tout)(item As Tin) As Tout

    ' Returns the default of Tout when the item is Nothing, the Tag is Nothing or the Tag has
    ' another type, so a type mismatch never throws.
    If item IsNot Nothing AndAlso TypeOf item Is FrameworkElement Then

      Dim value As Object = DirectCast(item, FrameworkElement).Tag

      If value IsNot Nothing AndAlso TypeOf value Is Tout Then
        Return CType(value, Tout)
      End If

    End If

    ' For a value type such as Integer this default is zero, which looks the same as a real Tag of
    ' that value.
    Return Nothing
  End Function

End Module
