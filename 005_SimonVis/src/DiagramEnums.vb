''' <summary>
''' Diagram menu targets, the scope of a diagram update (data, behaviour or both), and refresh
''' scopes with Description labels.
''' </summary>
Public Enum DiagramMenuTarget
    Appearance
    ChartType
    Datakonfigs
    Limits
    Export
    Reset
    DeveloperMode
End Enum
Public Enum DiagramDataUpdateBehaviour
    Unset
    Data
    Behaviour
    DataAndBehaviour
End Enum
Public Enum RefreshBehaviour
    <ComponentModel.Description("Refresh all values")> All
    <ComponentModel.Description("Try refreshing only missing values")> Missing
End Enum
