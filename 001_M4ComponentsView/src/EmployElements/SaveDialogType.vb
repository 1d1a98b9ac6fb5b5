Namespace EmployElements
''' <summary>
''' Enumeration of types of dialog to ask the user about to save a object
''' </summary>
Public Enum SaveDialogType
    ''' <summary>
    ''' Dialog with user confirmation after scan for edited fields
    ''' </summary>
    EditedFields = 0

    ''' <summary>
    ''' Question: Save or cancel. Default answer: Save.
    ''' </summary>
    OkCancel = 1

    ''' <summary>
    ''' Saving without any user confirmation
    ''' </summary>
    None = 2
End Enum
End Namespace
