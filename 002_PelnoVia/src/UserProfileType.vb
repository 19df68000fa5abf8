' Profile location, local or online, with description texts readable via DescriptionAttribute.
Imports System.ComponentModel

Public Enum UserProfileType
    <Description("Lokal")> Lokal
    <Description("Online")> Online
End Enum
