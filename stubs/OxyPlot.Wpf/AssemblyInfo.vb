' Stand-in for OxyPlot.Wpf's XAML namespace, as 005_SimonVis declares it.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://oxyplot.org/wpf", "OxyPlot.Wpf")>
