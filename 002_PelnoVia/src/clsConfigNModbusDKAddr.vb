''' <summary>
''' Plain data record for one Modbus address block tied to a DK name: function, data type, start
''' address, point count, register formats and unit ID.
''' </summary>
Public Class clsConfigNModbusDKAddr
    Public Property DKName As String
    Public Property RefSName As String
    Public Property FuncType As ModbusFunctionType
    Public Property DataType As ModbusDataType
    Public Property StartAddress As Integer
    Public Property NumberOfPoints As Integer
    Public Property RegDataFormat As ModbusDataFormat
    Public Property CrossRegDataFormat As ModbusDataFormat
    Public Property UnitID As Integer
End Class
