''' <summary>
''' Stand-in for MahApps.Metro.IconPacks.PackIconForkAwesomeKind: the icons 005_SimonVis names in XAML
''' (Database, Refresh) and those its code casts from numbers, named after the menu entry that shows them.
''' </summary>
Public Enum PackIconForkAwesomeKind
    ''' <summary>Dashboard options, "content" (simonDashboard.Options.xaml.vb:20).</summary>
    Content = 178
    ''' <summary>"Datakonfig wählen" button and the diagram options' "datakonfigs" entry (simonDiagramOptions.xaml.vb:131).</summary>
    Database = 209
    ''' <summary>The "develop" entry of both option menus (simonDiagramOptions.xaml.vb:165, simonDashboard.Options.xaml.vb:27).</summary>
    Develop = 215
    ''' <summary>Diagram options, "export" (simonDiagramOptions.xaml.vb:147).</summary>
    Export = 247
    ''' <summary>Diagram options, "appearance" (simonDiagramOptions.xaml.vb:114).</summary>
    Appearance = 256
    ''' <summary>Diagram options, "axis limits" (simonDiagramOptions.xaml.vb:139).</summary>
    AxisLimits = 425
    ''' <summary>Diagram options, "chart type" (simonDiagramOptions.xaml.vb:123).</summary>
    ChartType = 430
    ''' <summary>Diagram options, "reset" (simonDiagramOptions.xaml.vb:155).</summary>
    Reset = 564
    ''' <summary>"Neue Daten laden" button (simonDiagramDatakonfigOptions.xaml:66).</summary>
    Refresh
End Enum
