' Defines the exceptions raised when a record can't be saved or changed: it has no edits, its
' edits were wiped out by reloaded values, required fields are empty, the process type isn't
' permitted, or other data still refers to it. Each class inherits StandardException and reads its
' message text from the localized resources through Resources.GetString. The parameterless
' constructors use only the class's StandardMessage, while the other constructors also keep the
' record name, field list or reference data in public fields so callers can act on them after
' catching the exception.
Imports M4.Exceptions
Imports M4.ApplicationModel
Imports M4ComponentsView.EmployComponents
Imports M4.Tools
Imports M4.EmployModel

Namespace EmployElements

    Public Class NoEditedFieldsException
        Inherits StandardException

        Public RecordName As String

        Public Shared ReadOnly Property StandardMessage As String
            Get
                Return Resources.GetString("ExprRecordHasNoChangesToSave")
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(StandardMessage)
        End Sub 'New

        ''' <summary>
        ''' The record name is kept in the field but is not added to the message text, so the
        ''' message is the same as the parameterless one.
        ''' </summary>
        Public Sub New(ByVal recordName As String)
            MyBase.New(StandardMessage)
            Me.RecordName = recordName
        End Sub 'New

#End Region

    End Class

    Public Class NoEditedFieldsAfterReloadingException
        Inherits StandardException

        Public RecordName As String

        Public Shared ReadOnly Property StandardMessage As String
            Get
                Return Resources.GetString("ExprAllChangesDiscardedByReloadedValues")
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(StandardMessage)
        End Sub 'New

        Public Sub New(ByVal recordName As String)
            MyBase.New(StandardMessage)
            Me.RecordName = recordName
        End Sub 'New

#End Region

    End Class

    Public Class NotNullableFieldsException
        Inherits StandardException

        Public RecordName As String

        ''' <summary>
        ''' Holds the very list the caller passed, not a copy, so later changes to that list show up
        ''' here.
        ''' </summary>
        Public NotNullableFields As List(Of String)

        Public Shared ReadOnly Property StandardMessage As String
            Get
                Return Resources.GetString("ExprNotNullableFieldsFound")
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(StandardMessage)
        End Sub 'New

        Public Sub New(ByVal recordName As String, ByVal notNullableFields As List(Of String))
            ' The message is prefixed with the record name, for example "Invoice: " followed by
            ' the resource text; it uses the same resource key that StandardMessage reads.
            MyBase.New(recordName & ": " & Resources.GetString("ExprNotNullableFieldsFound"))
            Me.RecordName = recordName
            Me.NotNullableFields = notNullableFields
        End Sub 'New

#End Region

    End Class

    Public Class PermissionException
        Inherits StandardException

        Public RecordName As String

        Public Shared ReadOnly Property StandardMessage As String
            Get
                Return Resources.GetString("ExprNoPermission")
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(StandardMessage)
        End Sub 'New

        Public Sub New(ByVal recordName As String, ByVal processType As ProcessType)
            ' The process type's ToString text is passed to the resource lookup along with the
            ' "[ProcessType]" token; the process type itself isn't stored in the exception.
            MyBase.New(recordName & ": " & Resources.GetString("ExprNoProcessTypePermission", "[ProcessType]", processType.ToString))
            Me.RecordName = recordName
        End Sub 'New
#End Region

    End Class

    Public Class ReferenceException
        Inherits StandardException

        Public ReferenceData As ReferenceData

        Public Shared ReadOnly Property StandardMessage As String
            Get
                Return Resources.GetString("ExprReferencesFound")
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(StandardMessage)
        End Sub 'New

        ''' <summary>
        ''' Only the reference data is kept; the message is the same as the one the parameterless
        ''' constructor uses.
        ''' </summary>
        Public Sub New(ByVal referenceData As ReferenceData)
            MyBase.New(Resources.GetString("ExprReferencesFound"))
            Me.ReferenceData = referenceData
        End Sub 'New
#End Region

    End Class

End Namespace
