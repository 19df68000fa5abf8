''' <summary>
''' A LinkedList used as a size-capped stack whose front is the top. Push adds at the front and,
''' once Count exceeds _maxSize, drops the back item; with size 3, pushing a, b, c, d leaves d, c,
''' b. These four members share one lock, but inherited members called directly do not take it.
''' </summary>
Public Class LimitedSizeStack(Of T)
    Inherits LinkedList(Of T)

    Public _maxSize As Integer
    Private ReadOnly _LockObject As New Object

    Public Sub New(maxSize As Integer)
        _maxSize = maxSize
    End Sub

    ''' <summary>
    ''' Existing items are not trimmed, and Push and OverrideLast remove at most one item per call.
    ''' </summary>
    Public Sub Resetmaxsize(maxSize As Integer)
        _maxSize = maxSize
    End Sub

    Public Sub Push(item As T)
        SyncLock _LockObject
            AddFirst(item)

            If Count > _maxSize Then RemoveLast()
        End SyncLock
    End Sub

    Public Sub OverrideLast(item As T)
        SyncLock _LockObject
            ' Replaces the item Pop would return next; on an empty list it only adds.
            If Count > 0 Then RemoveFirst()
            AddFirst(item)

            If Count > _maxSize Then RemoveLast()
        End SyncLock
    End Sub

    Public Function Pop() As T
        SyncLock _LockObject
            If Me IsNot Nothing Then
                If Me.Count > 0 Then

                    Dim directory As T = First.Value
                    RemoveFirst()

                    Return directory
                End If
            End If

            ' On an empty list this is the default value of T.
            Return Nothing
        End SyncLock
    End Function

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Code Quality", "IDE0079:Remove unnecessary suppression")>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Catch block should log or re-throw the exception.", "GlobalLogCatchException")>
    Public Function ReturnCopyedList() As List(Of T)
        Dim ResultList As New List(Of T)

        Try
            SyncLock _LockObject

                For Each item As T In Me
                    ResultList.Add(item)
                Next

            End SyncLock

        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return ResultList
    End Function
End Class
