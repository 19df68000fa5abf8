''' <summary>
''' A read-write flag telling whether the object has unsaved changes.
''' </summary>
Public Interface ISavable

    Property HasUnsavedChanges As Boolean
End Interface
