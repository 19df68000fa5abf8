' Holds one Modbus slave listener: description, port, register formats, a unit ID string and an
' activity flag, plus the DK address blocks it exposes. IDevOpsChangeable identifies it by SName,
' compares it through ShallowCompareHelper and saves it as ModbusSlave.
Imports System.Collections.ObjectModel
Imports OneOf.Types

Public Class clsConfigNModbusSlave
    Implements IDevOpsChangeable(Of clsConfigNModbusSlave)

    ''' <summary>
    ''' Created with the instance, so the list starts empty rather than Nothing, even though the
    ''' property is declared after the methods.
    ''' </summary>
    Public Property DKAddrs As New ObservableCollection(Of clsConfigNModbusDKAddr)
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.SName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Null or empty input leaves SName as it is; only the first value is taken.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub

        Me.SName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsConfigNModbusSlave) As OneOf.OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModbusSlave).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ModbusSlave
    End Function
    Public Property SName As String
    <ShallowEqualProperty(True)> Public Property Bez As String
    <ShallowEqualProperty(True)> Public Property Port As Integer
    <ShallowEqualProperty(True)> Public Property RegDataFormat As ModbusDataFormat
    <ShallowEqualProperty(True)> Public Property CrossRegDataFormat As ModbusDataFormat
    <ShallowEqualProperty(True)> Public Property UnitIDs As String
    <ShallowEqualProperty(True)> Public Property Aktiv As Integer
End Class
