Option Explicit On
Option Strict On
Option Infer On

'''<summary>
''' Repräsentiert eine Methode, die für die REST-API definiert werden kann.
''' </summary>
Public Class clsConfigApiMethod
    Implements ISavable
    Implements IDevOpsChangeable(Of clsConfigApiMethod)
    ''' <summary>
    ''' Eindeutige ID der Methode.
    ''' </summary>
    Public Property ID As Long

    ''' <summary>
    ''' Name der API-Methode. Wird auch als Endpoint verwendet.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property MethodName As String

    ''' <summary>
    ''' Objektreferenz und Funktion, die der MethodName enthält 
    ''' </summary>
    <ShallowEqualProperty>
    Public Property ReturnValueType As String

    ''' <summary>
    ''' Der komplette Funktionscode als sourcecode
    ''' </summary>
    <ShallowEqualProperty>
    Public Property MethodBody As String

    ''' <summary>
    ''' Hat diese Methode überhaupt eine Submission?
    ''' </summary>
    <ShallowEqualProperty>
    Public Property IsActive As Integer

    ''' <summary>
    ''' Gibt an, ab welcher version der executor diese methode kompilieren kann.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property MinVersion As Integer

    ''' <summary>
    ''' Gibt an, ab welcher version der executor diese methode NICHT mehr kompilieren kann.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property MaxVersion As Integer


    ''' <summary>
    ''' Wird gesetzt, wenn es ungespeicherte Änderungen gibt.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>
    ''' The numeric ID is the key, so renaming MethodName keeps the same identity.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsConfigApiMethod).GetIdentifier
        Return ID.ToString
    End Function

    ''' <summary>
    ''' Ignores identifierValues, so the key changes only by assigning ID.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsConfigApiMethod).SetIdentifier

    End Sub

    ''' <summary>
    ''' Every data property carries ShallowEqualProperty, including IsActive, MinVersion and
    ''' MaxVersion, so they are compared alongside the code. ID and the XmlIgnore'd
    ''' HasUnsavedChanges are not marked.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigApiMethod) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigApiMethod).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsConfigApiMethod).GetDevOpsSaveType
        Return DevOpsSaveType.REST_API_Method
    End Function

End Class
