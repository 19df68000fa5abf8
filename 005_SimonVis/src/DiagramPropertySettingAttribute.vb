' Marks diagram-settings properties with how a change affects data updating, whether it only
' touches the UI and whether it is copied on clone. The helper reads that mark by property name
' through reflection.
Option Strict On

<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
Public Class DiagramPropertySettingAttribute
  Inherits Attribute
  Public Property DataUpdateBehaviour As DiagramDataUpdateBehaviour
  Public Property OnlyUIChange As Boolean
  Public Property CloneProperty As Boolean

End Class

Public Module DiagramSettingAttributeHelper
  ''' <summary>
  ''' Returns Nothing for a blank name, a name with no public property, or a property lacking the
  ''' attribute; inherited attributes are not searched.
  ''' </summary>
  Public Function GetDiagramPropertySetting(type As Type, propertyName As String) As DiagramPropertySettingAttribute
    If String.IsNullOrWhiteSpace(propertyName) Then Return Nothing
    Dim propInfo = type.GetProperty(propertyName)
    If propInfo IsNot Nothing Then
      Dim attr As IEnumerable(Of DiagramPropertySettingAttribute) = propInfo.GetCustomAttributes(GetType(DiagramPropertySettingAttribute), False).OfType(Of DiagramPropertySettingAttribute)()
      If attr IsNot Nothing AndAlso attr.Count > 0 Then
        Return attr.First
      End If
    End If
    Return Nothing
  End Function
End Module
