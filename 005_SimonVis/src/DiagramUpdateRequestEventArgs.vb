''' <summary>
''' Carries one diagram update request: the settings object, the kind of update wanted, and the date
''' window it should cover. Dates passed to the constructor take priority. When a date is omitted,
''' the window falls back to the settings' FromDate or ToDate, which give Date.MinValue or
''' Date.MaxValue while the matching bound is unset. The two-argument If only reads that fallback
''' when needed, and every value is fixed once the object is built.
''' </summary>
Public Class DiagramUpdateRequestEventArgs
    Inherits EventArgs

    Public Sub New(diagramSettings As clsDiagramSettings, updateBehaviour As DiagramDataUpdateBehaviour, Optional fromDate As Date? = Nothing, Optional toDate As Date? = Nothing)
        Me._DiagramSettings = diagramSettings
        Me._UpdateBehaviour = updateBehaviour
        Me._UpdateFromDate = If(fromDate, diagramSettings.FromDate)
        Me._UpdateToDate = If(toDate, diagramSettings.ToDate)
    End Sub

    Private _UpdateToDate As Date

    Public ReadOnly Property UpdateToDate As DateTime
        Get
            Return _UpdateToDate
        End Get

    End Property
    Private _UpdateFromDate As Date

    Public ReadOnly Property UpdateFromDate As DateTime
        Get
            Return _UpdateFromDate
        End Get
    End Property

    Private _DiagramSettings As clsDiagramSettings

    Public ReadOnly Property DiagramSettings As clsDiagramSettings
        Get
            Return _DiagramSettings
        End Get
    End Property

    Private _UpdateBehaviour As DiagramDataUpdateBehaviour
    Public ReadOnly Property UpdateBehaviour As DiagramDataUpdateBehaviour
        Get
            Return _UpdateBehaviour
        End Get
    End Property

End Class
