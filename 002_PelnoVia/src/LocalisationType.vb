' Supported languages, each with a lowercase description text readable via DescriptionAttribute.
Imports System.ComponentModel

Public Enum LocalisationType
    <Description("english")> English
    <Description("german")> German
End Enum
