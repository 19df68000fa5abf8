' Holds one Modbus master connection: target IP and port, activity flag, polling interval, default
' register formats and slave ID. It also holds the lists of read and write addresses the master
' serves. Through IDevOpsChangeable it is identified by SName, compared via ShallowCompareHelper
' and saved as ModbusMaster.
Imports System.Collections.ObjectModel
Imports OneOf.Types

Public Class clsConfigNModBusMaster
    Implements IDevOpsChangeable(Of clsConfigNModBusMaster)

    <ShallowEqualProperty(True)> Public Property IPadresse As String
    <ShallowEqualProperty(True)> Public Property Port As Integer
    <ShallowEqualProperty(True)> Public Property Aktiv As Integer
    Public Property SName As String
    <ShallowEqualProperty(True)> Public Property Bez As String
    <ShallowEqualProperty(True)> Public Property Interval As Integer
    <ShallowEqualProperty(True)> Public Property RegDataFormat As ModbusDataFormat
    <ShallowEqualProperty(True)> Public Property CrossRegDataFormat As ModbusDataFormat
    <ShallowEqualProperty(True)> Public Property SlaveId As Integer

    ''' <summary>
    ''' Both address lists are created with the instance, so they start empty rather than Nothing.
    ''' ObservableCollection raises change events as entries are added or removed.
    ''' </summary>
    Public Property ReadAddrs As New ObservableCollection(Of clsConfigNModBusReadAddr)
    Public Property WriteAddrs As New ObservableCollection(Of clsConfigNModBusWriteAddr)

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.SName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' A null or empty argument list leaves SName unchanged; only the first value is used and
        ' any further ones are ignored.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub

        Me.SName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsConfigNModBusMaster) As OneOf.OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModBusMaster).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function


    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ModbusMaster
    End Function
End Class
