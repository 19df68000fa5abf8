''' <summary>
''' Declares a public class with no fields, methods, events or behaviour.
''' </summary>
Public Class clsWebsocketImplementation

End Class
