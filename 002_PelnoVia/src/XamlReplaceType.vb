''' <summary>
''' Kinds of replacement applied to XAML, numbered implicitly from 0.
''' </summary>
Public Enum XamlReplaceType
    ViewerVersion
    ViewerVersionElse
    SiMonDK
    SiMonDKBinding
    UserTag
End Enum
