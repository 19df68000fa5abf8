Namespace Models

    ''' <summary>
    ''' The running version and the version an update brings, as shown by 005's
    ''' winNewVersionNotification.
    ''' </summary>
    Public Class VersionUpdate
        Public Property CurrentVersion As Version
        Public Property UpdatedVersion As Version
    End Class

End Namespace
