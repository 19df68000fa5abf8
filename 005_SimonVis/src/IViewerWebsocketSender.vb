' Extends the websocket sender contract with blocking request methods and plain send methods. Each
' "AndWait" function takes a CancellationToken and an optional waitingInterval that defaults to
' 60, and returns the answer as its result. The Sub members only send and return nothing.
Imports Simon_MobileAppWebsocketVBHandler

Public Interface IViewerWebsocketSender
    Inherits IWebsocketSender

    ''' <summary>
    ''' Asks for the values of one series between usedVonDate and usedBisDate and returns them as
    ''' value-date pairs.
    ''' </summary>
    Function RequestDiagramDataAndWaitForResult(seriesDK As String, usedVonDate As Date, usedBisDate As Date, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As List(Of PelnoVia.clsValueDate)

    ''' <summary>
    ''' Both export requests return a String answer. One identifies the export by name, the other by
    ''' a clsExport object.
    ''' </summary>
    Function RequestExportByNameAndWaitForAnswer(exportName As String, exportFilePath As String, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As String

    Function RequestExportAndWaitForAnswer(export As PelnoVia.clsExport, exportFilePath As String, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As String

    Function RequestValueListAndWaitForAnswer(datakonfigSName As String, numberOfRequestValues As Integer, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As List(Of PelnoVia.clsWertMig)

    ''' <summary>
    ''' Returns an Integer result for the login. SendPasswordChange below sends without waiting.
    ''' </summary>
    Function RequestPWChangeLoginAndWaitForAnswer(username As String, password As String, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As Integer
    Sub SendPasswordChange(username As String, password As String)

    Sub SendViewerMacro(macro As PelnoVia.clsMacro)

    Sub RequestXamls()

    Sub RequestHostVersion()

End Interface
