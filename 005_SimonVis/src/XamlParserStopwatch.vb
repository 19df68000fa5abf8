''' <summary>
''' Class holds stopwatches for XAML-Parser
''' </summary>
Public Class XamlParserStopwatch
    ''' <summary>
    ''' Every member has an empty body. Calls record no timing, and PrintResults writes nothing.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Starting to track sections
    ''' </summary>
    Public Sub BeginTracking()
    End Sub

    ''' <summary>
    ''' Marking Track Section Stop 
    ''' </summary>
    ''' <param name="trackSectionKey"></param>
    Public Sub AdvanceTracking(trackSectionKey As String)
    End Sub

    ''' <summary>
    ''' Ending tracking 
    ''' </summary>
    ''' <param name="trackSectionKey"></param>
    Public Sub EndTracking(trackSectionKey As String)

    End Sub

    Public Sub PrintResults()

    End Sub
End Class
