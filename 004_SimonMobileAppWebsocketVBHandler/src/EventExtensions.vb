' Calls each handler of a delegate in turn with sender and e and returns the value from the last
' handler called. A handler whose target implements ISynchronizeInvoke and reports InvokeRequired
' runs on that target's thread; any other handler runs on the calling thread.
Imports System.Runtime.CompilerServices
Module EventExtensions
    ''' <summary>
    ''' Raises the specifed MulticastDelegate in UI thread
    ''' </summary>
    ''' <param name="multicastDelegate">Listof invoked event handlers</param>
    ''' <param name="sender">The event sender</param>
    ''' <param name="e">The event arguments</param>
    <Extension()> _
    Public Function Raise(ByVal multicastDelegate As MulticastDelegate, sender As Object, e As EventArgs)
        Dim result As Object = Nothing
        Dim threadSafeMulticastDelegate = multicastDelegate
        If threadSafeMulticastDelegate IsNot Nothing Then
            For Each eventHandler In threadSafeMulticastDelegate.GetInvocationList
                Dim synchronizeInvoke As ComponentModel.ISynchronizeInvoke = TryCast(eventHandler.Target, ComponentModel.ISynchronizeInvoke)
                If (synchronizeInvoke IsNot Nothing) AndAlso synchronizeInvoke.InvokeRequired Then
                    ' EndInvoke blocks until the target thread has run the handler, so the call
                    ' stays synchronous.
                    result = synchronizeInvoke.EndInvoke(synchronizeInvoke.BeginInvoke(eventHandler, {sender, e}))
                Else
                    result = eventHandler.DynamicInvoke({sender, e})
                End If
            Next eventHandler
        End If
        ' Returns Nothing when the delegate is Nothing.
        Return result
    End Function
End Module
