' Options in the stored-logins action sheet, each with a description text.
Imports System.ComponentModel

Public Enum StoredLoginsActionSheetOptions
    <Description("None")> None
    <Description("Cancel")> Cancel
    <Description("ProfileAddFromFile")> ProfileAddFromFile
    ''' <summary>
    ''' Its description reads "ProfileCreateManually", not the member's own name.
    ''' </summary>
    <Description("ProfileCreateManually")> ProfileAddManually
    <Description("GroupAddManually")> GroupAddManually
    <Description("ChangeStartupProfile")> ChangeStartupProfile
End Enum
