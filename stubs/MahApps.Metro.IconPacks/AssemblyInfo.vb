' Stand-in for MahApps.Metro.IconPacks' XAML namespace, as 005_SimonVis declares it.
<Assembly: Markup.XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")>
