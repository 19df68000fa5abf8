' Describes one Modbus register range with its function, data type, start, count, register
' formats, slave ID and a Teiler value. The base class implements IDevOpsChangeable, comparing
' instances through ShallowCompareHelper and saving them under the ModbusItem save type. The read
' and write subclasses only add a Cyclesinterval field.
Imports OneOf.Types

Public Class clsConfigNModbusItem
    Implements IDevOpsChangeable(Of clsConfigNModbusItem)

    <ShallowEqualProperty(True)> Public Property DKNames As String
    Public Property RefSName As String
    <ShallowEqualProperty(True)> Public Property FuncType As ModbusFunctionType
    <ShallowEqualProperty(True)> Public Property DataType As ModbusDataType
    <ShallowEqualProperty(True)> Public Property StartAddress As Integer
    <ShallowEqualProperty(True)> Public Property NumberOfPoints As Integer
    <ShallowEqualProperty(True)> Public Property RegDataFormat As ModbusDataFormat
    <ShallowEqualProperty(True)> Public Property CrossRegDataFormat As ModbusDataFormat
    <ShallowEqualProperty(True)> Public Property SlaveId As Integer
    ''' <summary>
    ''' Starts at 1 for every new instance unless it is assigned.
    ''' </summary>
    <ShallowEqualProperty(True)> Public Property Teiler As Integer = 1

    ''' <summary>
    ''' Items carry no identifier of their own: GetIdentifier returns Nothing and SetIdentifier
    ''' discards whatever it is given.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Nothing
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function ShallowEquals(other As clsConfigNModbusItem) As OneOf.OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModbusItem).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ModbusItem
    End Function
End Class

Public Class clsConfigNModBusReadAddr
    Inherits clsConfigNModbusItem


    ''' <summary>
    ''' Unlike the inherited fields, Cyclesinterval carries no ShallowEqualProperty attribute.
    ''' </summary>
    Public Property Cyclesinterval As Integer
End Class

Public Class clsConfigNModBusWriteAddr
    Inherits clsConfigNModbusItem

    Public Property Cyclesinterval As Integer
End Class
