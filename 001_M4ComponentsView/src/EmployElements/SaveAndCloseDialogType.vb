Namespace EmployElements
''' <summary>
''' Question to inform the type of dialog, when closing an object
''' </summary>
Public Enum SaveAndCloseDialogType
    ''' <summary>
    ''' Close confirmation based on the detailed name and value of all field
    ''' that contain changes and which were not yet saved
    ''' </summary>
    EditedFields = 0

    ''' <summary>
    ''' Yes/No/Cancel questions; the default answer is Yes(save before close)
    ''' </summary>
    YesNoCancel = 1

    ''' <summary>
    ''' (None-Save) The object will be saved before close without a confirmation question.
    ''' </summary>
    NoneSave = 2

    ''' <summary>
    ''' (None-Discard) The object will be closed and changes discarded without any confirmation
    ''' </summary>
    NoneDiscard = 3
End Enum
End Namespace
