''' <summary>
''' Target XAML dialect, WPF or Xamarin; WPFXaml is the 0 default.
''' </summary>
Public Enum XamlType
    WPFXaml
    Xamarin
End Enum
