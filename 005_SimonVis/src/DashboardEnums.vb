''' <summary>
''' Targets a dashboard menu can open, and the content kinds a dashboard item can hold.
''' </summary>
Public Enum DashboardMenuTarget
    Content
    DeveloperMenu
End Enum
Public Enum DashboardItemContentType
    SimonXAML
End Enum
