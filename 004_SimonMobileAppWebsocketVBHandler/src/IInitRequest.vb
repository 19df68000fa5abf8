''' <summary>
''' Pairs a blocking and a task-based way to send an init request and get its result.
''' </summary>
Public Interface IInitRequest
    Function SendAndWaitForInitRequest() As clsInitRequestResultArgs
    Function SendAndWaitForInitRequestAsync() As Task(Of clsInitRequestResultArgs)
End Interface
