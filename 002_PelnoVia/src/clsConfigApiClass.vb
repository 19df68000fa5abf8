Option Explicit On
Option Strict On
Option Infer On

'''<summary>
''' Repräsentiert eine Klasse, die für die REST-API definiert werden kann.
''' Dies kann z.B. für Error-Objekte oder andere DTOs verwendet werden.
''' </summary>
Public Class clsConfigApiClass
    Implements ISavable
    Implements IDevOpsChangeable(Of clsConfigApiClass)
    ''' <summary>
    ''' Eindeutige ID des Klassen-Eintrags.
    ''' </summary>
    Public Property ID As Long

    ''' <summary>
    ''' Name der generierten Klasse.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property ClassName As String
    ''' <summary>
    ''' Der komplette Klassencode als sourcecode
    ''' </summary>
    <ShallowEqualProperty>
    Public Property ClassBody As String

    ''' <summary>
    ''' Wird gesetzt, wenn es ungespeicherte Änderungen gibt.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>
    ''' The numeric ID is the change-tracking key. HasUnsavedChanges is XmlIgnore'd, so
    ''' XmlSerializer does not write it with the entry.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsConfigApiClass).GetIdentifier
        Return ID.ToString
    End Function

    ''' <summary>
    ''' Ignores its arguments, so the key changes only by assigning ID.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsConfigApiClass).SetIdentifier

    End Sub

    ''' <summary>
    ''' Only ClassName and ClassBody carry ShallowEqualProperty. ID and HasUnsavedChanges are not
    ''' marked.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigApiClass) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigApiClass).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsConfigApiClass).GetDevOpsSaveType
        Return DevOpsSaveType.REST_API_Class
    End Function
End Class
