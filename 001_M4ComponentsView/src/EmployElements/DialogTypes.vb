' Enumerations of dialog kinds for closing, saving edited fields and deleting.
Namespace EmployElements
Public Enum CloseDialogType
    OkCancel
    None
End Enum
Public Enum EditedFieldsDialogType
    SaveDialog
    SaveAndCloseDialog
End Enum
Public Enum DeleteDialogType
    OkCancel
    None
End Enum
End Namespace
