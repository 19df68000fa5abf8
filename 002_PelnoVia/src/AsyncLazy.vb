' Starts the factory on the thread pool at the first await and gives every later await the same
' task, so the factory runs only once.
Imports System.Runtime.CompilerServices

Public Class AsyncLazy(Of T)

    Private ReadOnly _Instance As Lazy(Of Task(Of T))

    Public Sub New(factory As Func(Of T))
        _Instance = New Lazy(Of Task(Of T))(Function() Task.Run(Of T)(factory))
    End Sub

    Public Sub New(factory As Func(Of Task(Of T)))
        ' Task.Run unwraps the returned task, so awaiting still yields T.
        _Instance = New Lazy(Of Task(Of T))(Function() Task.Run(Of T)(factory))
    End Sub

    Public Function GetAwaiter() As TaskAwaiter(Of T)
        Return _Instance.Value.GetAwaiter()
    End Function

End Class
