' Stand-in for the maker's framework: a record row read from the in-memory store or new, with its
' fields, child rows, edit state, validation, saving, history and deleting.
Imports System.Collections.ObjectModel
Imports M4.ApplicationModel
Imports M4.DataAdapter

Namespace M4.EmployModel

  Public Class EmployRow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event HasBeenDeleted()

    ''' <summary>
    ''' A new row with a new M4ID, added under the parent row.
    ''' </summary>
    Public Sub New(ByVal parentRow As EmployRow, ByVal node As AccessNode)
      Me.New(node, parentRow, Nothing)
      _IsNew = True
      If parentRow IsNot Nothing Then
        parentRow.GetChildNode(node).Rows.Add(Me)
        parentRow.OnChildChanged()
      End If
    End Sub

    ''' <summary>
    ''' A row read from the store, with its stored child rows.
    ''' </summary>
    Friend Sub New(ByVal node As AccessNode, ByVal parentRow As EmployRow, ByVal storedRow As DataRow)
      AccessNode = node
      Me.ParentRow = parentRow
      M4ID = If(storedRow Is Nothing, Guid.NewGuid(), CType(storedRow("M4ID"), Guid))
      For Each accessField In node.Fields
        Fields.Add(New EmployField(Me, accessField, If(storedRow Is Nothing, Nothing, StoredValue(storedRow, accessField))))
      Next
      For Each childNode In node.ChildNodes
        Dim employNode = GetChildNode(childNode)
        If storedRow Is Nothing Then Continue For
        For Each childRow As DataRow In childNode.DataNode.Table.Rows
          If Object.Equals(childRow("ParentM4ID"), M4ID) Then employNode.Rows.Add(New EmployRow(childNode, Me, childRow))
        Next
      Next
      If storedRow IsNot Nothing AndAlso parentRow Is Nothing Then M4App.OpenLockAdapter.AddLock(M4ID)
    End Sub

    Public ReadOnly Property AccessNode As AccessNode
    Public ReadOnly Property ParentRow As EmployRow
    Public ReadOnly Property M4ID As Guid
    Public ReadOnly Property Fields As New List(Of EmployField)
    Public ReadOnly Property ChildNodes As New List(Of EmployNode)

    Private _IsNew As Boolean
    Public ReadOnly Property IsNew As Boolean
      Get
        Return _IsNew
      End Get
    End Property

    ''' <summary>
    ''' The value of the node's header field, else the node's singular header.
    ''' </summary>
    Public ReadOnly Property Header As String
      Get
        Dim headerField = Fields.FirstOrDefault(Function(field) field.AccessField Is AccessNode.HeaderField)
        If headerField IsNot Nothing AndAlso headerField.FieldValue.HasValidatedValue Then Return ValueObject.FormatString(headerField.FieldValue.ValidatedValue, headerField.AccessField)
        Return AccessNode.SingularHeader
      End Get
    End Property

    Public ReadOnly Property EmployWritePermission As Boolean
      Get
        Return AccessNode.WritePermission
      End Get
    End Property

    Public ReadOnly Property DeletePermission As Boolean
      Get
        Return AccessNode.DeletePermission
      End Get
    End Property

    Public ReadOnly Property CanReadAnyChildField As Boolean
      Get
        Return AccessNode.CanReadAnyChildField()
      End Get
    End Property

    Private ReadOnly Property ChildRows As IEnumerable(Of EmployRow)
      Get
        Return ChildNodes.SelectMany(Function(node) node.Rows)
      End Get
    End Property

    Public ReadOnly Property EditedFields As List(Of EmployField)
      Get
        Return Fields.Where(Function(field) field.FieldValue.IsEdited).ToList()
      End Get
    End Property

    ''' <summary>
    ''' A field differs from its start value, or a child row is new or edited.
    ''' </summary>
    Public ReadOnly Property IsEmployEdited As Boolean
      Get
        Return EditedFields.Count > 0 OrElse ChildRows.Any(Function(row) row.IsNew OrElse row.IsEmployEdited)
      End Get
    End Property

#Region "Validation"
    Private Function CollectResults(ByVal selector As Func(Of DataValidationResult, Boolean)) As ValidationResults
      Dim results As New ValidationResults
      For Each field In Fields
        results.AddRange(field.ValidationResults.Where(selector))
      Next
      For Each row In ChildRows
        results.AddRange(row.CollectResults(selector))
      Next
      Return results
    End Function

    Public Function GetAllValidationResults() As ValidationResults
      Return CollectResults(Function(result) True)
    End Function

    Public ReadOnly Property ContainsValidationResults As Boolean
      Get
        Return GetAllValidationResults().Count > 0
      End Get
    End Property

    Public ReadOnly Property NoSavingValidationResults As ValidationResults
      Get
        Return CollectResults(Function(result) result.BlocksSaving)
      End Get
    End Property

    Public ReadOnly Property ContainsNoSavingValidation As Boolean
      Get
        Return NoSavingValidationResults.Count > 0
      End Get
    End Property

    Public ReadOnly Property NoClosingValidationResults As ValidationResults
      Get
        Return CollectResults(Function(result) result.BlocksClosing)
      End Get
    End Property

    Public ReadOnly Property ContainsNoClosingValidation As Boolean
      Get
        Return NoClosingValidationResults.Count > 0
      End Get
    End Property

    Public ReadOnly Property NoDeletingValidationResults As ValidationResults
      Get
        Return CollectResults(Function(result) result.BlocksDeleting)
      End Get
    End Property

    Public ReadOnly Property ContainsNoDeletingValidation As Boolean
      Get
        Return NoDeletingValidationResults.Count > 0
      End Get
    End Property
#End Region

    Public Function GetEditedFieldsNodes() As List(Of EditedFieldsNode)
      Dim nodes As New List(Of EditedFieldsNode)
      If IsNew OrElse EditedFields.Count > 0 Then nodes.Add(New EditedFieldsNode With {.Header = Header, .Fields = EditedFields})
      For Each row In ChildRows
        nodes.AddRange(row.GetEditedFieldsNodes())
      Next
      Return nodes
    End Function

#Region "Store"
    Private Shared Function StoredValue(ByVal storedRow As DataRow, ByVal accessField As AccessField) As Object
      Dim value As Object = storedRow(accessField.DataField.ColumnName)
      Return If(TypeOf value Is DBNull, Nothing, value)
    End Function

    Private Shared Function FindStoredRow(ByVal node As AccessNode, ByVal id As Guid) As DataRow
      Return node.DataNode.Table.Rows.Cast(Of DataRow).FirstOrDefault(Function(row) CType(row("M4ID"), Guid) = id)
    End Function

    ''' <summary>
    ''' Writes the row and its new or edited child rows; the values become the new start values.
    ''' </summary>
    Public Sub Save()
      Dim storedRow As DataRow = FindStoredRow(AccessNode, M4ID)
      If storedRow Is Nothing Then
        storedRow = AccessNode.DataNode.Table.NewRow()
        storedRow("M4ID") = M4ID
        If ParentRow IsNot Nothing Then storedRow("ParentM4ID") = ParentRow.M4ID
        AccessNode.DataNode.Table.Rows.Add(storedRow)
      End If
      For Each field In Fields
        If field.FieldValue.IsEdited Then
          storedRow(field.AccessField.DataField.ColumnName) = If(field.FieldValue.ValidatedValue, DBNull.Value)
          If AccessNode.DataNode.WriteHistory Then EmployReader.WriteHistory(field)
        End If
        field.FieldValue.AcceptValue()
      Next
      For Each row In ChildRows.ToList()
        If row.IsNew OrElse row.IsEmployEdited Then row.Save()
      Next
      _IsNew = False
      RaiseChanged("IsNew", "IsEmployEdited", "ContainsValidationResults", "Header")
    End Sub

    ''' <summary>
    ''' Re-reads the stored values as start values, so edits equal to them are no longer edits.
    ''' </summary>
    Public Sub RefreshForeignLock()
      Dim storedRow As DataRow = FindStoredRow(AccessNode, M4ID)
      If storedRow IsNot Nothing Then
        For Each field In Fields
          field.FieldValue.SetStartValue(StoredValue(storedRow, field.AccessField))
        Next
      End If
      For Each row In ChildRows
        row.RefreshForeignLock()
      Next
      RaiseChanged("IsEmployEdited", "ContainsValidationResults", "Header")
    End Sub

    ''' <summary>
    ''' Removes the stored row and its stored child rows, then raises HasBeenDeleted.
    ''' </summary>
    Public Sub Delete()
      RemoveStored(AccessNode, M4ID)
      RaiseEvent HasBeenDeleted()
    End Sub

    Private Shared Sub RemoveStored(ByVal node As AccessNode, ByVal id As Guid)
      Dim storedRow As DataRow = FindStoredRow(node, id)
      If storedRow IsNot Nothing Then node.DataNode.Table.Rows.Remove(storedRow)
      For Each childNode In node.ChildNodes
        For Each childRow In childNode.DataNode.Table.Rows.Cast(Of DataRow).Where(Function(row) Object.Equals(row("ParentM4ID"), id)).ToList()
          RemoveStored(childNode, CType(childRow("M4ID"), Guid))
        Next
      Next
    End Sub

    ''' <summary>
    ''' Releases the row's open lock.
    ''' </summary>
    Public Sub Close()
      M4App.OpenLockAdapter.ReleaseLock(M4ID)
    End Sub

    Public Sub RemoveFromEmployTree()
      If ParentRow Is Nothing Then Return
      ParentRow.GetChildNode(AccessNode).Rows.Remove(Me)
      ParentRow.OnChildChanged()
    End Sub
#End Region

#Region "Change notification"
    Private Function GetChildNode(ByVal node As AccessNode) As EmployNode
      Dim employNode = ChildNodes.FirstOrDefault(Function(childNode) childNode.AccessNode Is node)
      If employNode Is Nothing Then
        employNode = New EmployNode(node)
        ChildNodes.Add(employNode)
      End If
      Return employNode
    End Function

    Private Sub RaiseChanged(ByVal ParamArray propertyNames As String())
      For Each propertyName In propertyNames
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
      Next
    End Sub

    Friend Sub OnFieldChanged(ByVal field As EmployField)
      If field.AccessField Is AccessNode.HeaderField Then RaiseChanged("Header")
      OnChildChanged()
    End Sub

    ''' <summary>
    ''' The parent row hears the changes of its children.
    ''' </summary>
    Private Sub OnChildChanged()
      RaiseChanged("IsEmployEdited", "ContainsValidationResults")
      If ParentRow IsNot Nothing Then ParentRow.OnChildChanged()
    End Sub
#End Region

  End Class

  Public Class EmployNode
    Public Sub New(ByVal accessNode As AccessNode)
      Me.AccessNode = accessNode
    End Sub

    Public ReadOnly Property AccessNode As AccessNode
    Public ReadOnly Property Rows As New ObservableCollection(Of EmployRow)
  End Class

  Public Class EditedFieldsNode
    Public Property Header As String
    Public Property Fields As List(Of EmployField)
  End Class

  Public Class Search
    Public Sub New(ByVal accessModelNode As AccessModelNode, ByVal searchParameters As SearchParameterFields)
      Me.AccessModelNode = accessModelNode
      Me.SearchParameters = searchParameters
    End Sub

    Public ReadOnly Property AccessModelNode As AccessModelNode
    Public ReadOnly Property SearchParameters As SearchParameterFields
    Public Property ResultType As SearchResultType
    Public Property UseOrForSearchParameters As Boolean
    Public Property RefreshOnly As Boolean
    Public Property Result As DataTable
    Public Property WasOneByOneSearch As Boolean
    Friend ReadOnly Property ReturnedIDs As New HashSet(Of Guid)

    Public ReadOnly Property ResultFields As List(Of AccessField)
      Get
        Return AccessModelNode.Fields.Where(Function(field) If(ResultType = SearchResultType.SearchAndExport, field.ExportPermission, field.ReadPermission)).ToList()
      End Get
    End Property
  End Class

End Namespace
