' Lists the kinds of item that DevOps saving tells apart, each with a fixed explicit number and a
' display text that can be read through DescriptionAttribute. IDevOpsChangeable.GetDevOpsSaveType
' returns one of these to name an item's kind.
Imports System.ComponentModel

Public Enum DevOpsSaveType
    ''' <summary>
    ''' Unknown is 0, the default of any unset variable of this type, so an item that never assigns
    ''' a kind reads as Unknown.
    ''' </summary>
    <Description("Unknown type")> Unknown = 0
    ''' <summary>
    ''' The numbers are explicit and run without gaps from 0 to 36, so reordering the lines leaves
    ''' every stored number's meaning unchanged.
    ''' </summary>
    <Description("XNSystem")> XNSystem = 1
    <Description("Images")> Images = 2
    <Description("Datakonfigs")> Datakonfigs = 3
    <Description("Formulas")> Formulas = 4
    <Description("Macros")> Macros = 5
    <Description("Macro templates")> MacroTemplates = 6
    <Description("Common macro code")> CommonMacroCode = 7
    <Description("Rule")> Rule = 8
    <Description("Rule detail")> RuleDetail = 9
    <Description("Rule result")> RuleResult = 10
    <Description("Users")> Users = 11
    ''' <summary>
    ''' The description text here differs from the member name, reading "XAML schema".
    ''' </summary>
    <Description("XAML schema")> XAML = 12
    <Description("HTML schema")> HTML = 13
    <Description("Mail")> Mail = 14
    <Description("SMS")> SMS = 15
    <Description("Exports")> Exports = 16
    <Description("Filter in")> FilterIN = 17
    <Description("Location")> Location = 18
    <Description("Notification")> Notification = 19
    <Description("Evist calc")> EvistCalc = 20
    <Description("CMI UDP")> CMIUDP = 21
    <Description("CMI UDP Read")> CMIUDPRead = 22
    <Description("CMI UDP Write")> CMIUDPWrite = 23
    <Description("CMI CGI Data")> CMICGIData = 24
    <Description("CMI CGI Net")> CMICGINet = 25
    <Description("Basic UDP")> BasicUDP = 26
    <Description("REST API class")> REST_API_Class = 27
    <Description("REST API method")> REST_API_Method = 28
    <Description("BACNet transport")> BACNetTransport = 29
    <Description("BACNet property")> BACNetProperty = 30
    <Description("Beckhoff Net")> BeckhoffNet = 31
    <Description("KNX Data")> KNXData = 32
    <Description("KNX Net")> KNXNet = 33
    <Description("Modbus master")> ModbusMaster = 34
    <Description("Modbus slave")> ModbusSlave = 35
    <Description("Modbus item")> ModbusItem = 36
End Enum
