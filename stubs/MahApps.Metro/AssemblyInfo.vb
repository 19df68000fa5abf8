' Stand-in for MahApps.Metro's assembly attributes: the XAML namespace 005_SimonVis declares and the
' theme dictionary (Themes/Generic.xaml) holding the control templates.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
<Assembly: Markup.XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>
