' Presents one EmployRow as a node in a component tree and builds its whole subtree when
' constructed. Each readable child row gets its own EmployRowView, placed directly under this view
' or under a per-access-node EmployFolderView when more than one kind of child is possible. The
' view handles the row's PropertyChanged and HasBeenDeleted events. Through them it keeps its
' header, status icon and command states in step with the row, and on deletion it detaches itself
' from its parent row view. Commands for viewing edited fields and validation messages are always
' attached. Add-child commands exist only after AddNewChildCommands is called, and the delete
' command only after AddDeleteCommand.
Imports System.Collections.ObjectModel
Imports M4View.Common
Imports M4View.Client
Imports M4View.Messaging
Imports M4.EmployModel
Imports M4.ApplicationModel
Imports M4.DataAdapter
Imports M4.Tools
Imports M4ComponentsView.EmployComponents

Namespace EmployElements
  ''' <summary>
  ''' Row view whose subclasses can override IsEmploy and EmployPropertyChanged. The type EmployView
  ''' is itself reached through this class, because EmployView walks up ParentEmployRowView links.
  ''' </summary>
  Public Class EmployRowView
    Inherits EmployComponentView

#Region " Construction and Destruction "

    ''' <summary>
    ''' The base constructor must be the first statement in Visual Basic, so the argument checks run
    ''' only after MyBase.New has already received parentView. parentEmployRowView may be Nothing
    ''' here.
    ''' </summary>
    Public Sub New(parentView As ComponentView, parentEmployRowView As EmployRowView, employRow As EmployRow, componentCommons As ComponentCommons)

      MyBase.New(parentView)

      If parentView Is Nothing Then Throw New ArgumentNullException("parentView")
      If employRow Is Nothing Then Throw New ArgumentNullException("employRow")
      If componentCommons Is Nothing Then Throw New ArgumentNullException("componentCommons")

      OnNew(parentView, parentEmployRowView, employRow, componentCommons)

    End Sub

    ''' <summary>
    ''' Same as the first constructor, but excludeFromTree is passed to the base view. AddChildRow
    ''' uses this overload to place a row under a folder view.
    ''' </summary>
    Public Sub New(parentView As ComponentView, parentEmployRowView As EmployRowView, employRow As EmployRow, componentCommons As ComponentCommons, excludeFromTree As Boolean)

      MyBase.New(parentView, excludeFromTree)

      If parentView Is Nothing Then Throw New ArgumentNullException("parentView")
      If employRow Is Nothing Then Throw New ArgumentNullException("employRow")
      If componentCommons Is Nothing Then Throw New ArgumentNullException("componentCommons")

      OnNew(parentView, parentEmployRowView, employRow, componentCommons)

    End Sub

    ''' <summary>
    ''' Here the parent row view is also the tree parent. AddChildRow uses this overload when the
    ''' parent access node allows only one kind of child.
    ''' </summary>
    Public Sub New(parentEmployRowView As EmployRowView, employRow As EmployRow, componentCommons As ComponentCommons, excludeFromTree As Boolean)

      MyBase.New(parentEmployRowView, excludeFromTree)

      If parentEmployRowView Is Nothing Then Throw New ArgumentNullException("parentEmployRowView")
      If employRow Is Nothing Then Throw New ArgumentNullException("employRow")
      If componentCommons Is Nothing Then Throw New ArgumentNullException("componentCommons")

      OnNew(parentEmployRowView, parentEmployRowView, employRow, componentCommons)

    End Sub

    ''' <summary>
    ''' The fields are assigned first because every later step reads EmployRow or ComponentCommons.
    ''' AddChildRows runs before OnValidationChanged, so the entire child subtree exists by the time
    ''' the first icon is chosen.
    ''' </summary>
    Private Sub OnNew(parentView As ComponentView, parentEmployRowView As EmployRowView, newEmployRow As EmployRow, newComponentCommons As ComponentCommons)

      _EmployRow = newEmployRow
      _ParentEmployRowView = parentEmployRowView
      _ComponentCommons = newComponentCommons

      ' A header still equal to the node's singular header is treated as a default. It is passed
      ' to StringFunctions.GetIndexedName together with the sibling headers, so the name can be
      ' indexed against them. Any other header is kept unchanged.
      If newEmployRow.Header = newEmployRow.AccessNode.SingularHeader Then
        Header = StringFunctions.GetIndexedName(newEmployRow.AccessNode.SingularHeader & " ", GetExistingHeaders(parentView))
      Else
        Header = newEmployRow.Header
      End If

      ' This sets the plain icon for the Item or Item12 family. OnValidationChanged below may
      ' immediately replace it with an amber or red variant.
      If IsEmploy Then
        Icon = "ItemIcon"
      Else
        Icon = "Item12Icon"
      End If

      ' Both command properties create their command on first access with IsEnabled False.
      ' OnValidationChanged then enables the validation command, and property changes on the row
      ' enable the edited-fields command.
      ContextMenuItems.Add(Me.OpenEditedFieldsCommand)
      ContextMenuItems.Add(Me.OpenValidationResultsCommand)

      ' A parent's AddChildRow compares this ID against the access node of the next child row, to
      ' find an existing folder and reuse it.
      AccessNodeID = newEmployRow.AccessNode.Guid

      AddChildRows()

      OnValidationChanged()

    End Sub

    ''' <summary>
    ''' Collects the headers of the parent's child views that have the same ComponentTypeID as this
    ''' view. It returns an empty list when the parent has no such children.
    ''' </summary>
    Private Function GetExistingHeaders(parentView As ComponentView) As List(Of String)

      Dim ExistingHeaders As New List(Of String)

      If parentView Is Nothing Then Throw New ArgumentNullException("parentView")
      For Each ChildView As ComponentView In parentView.ChildItems
        If ChildView.ComponentTypeID = Me.ComponentTypeID Then
          ExistingHeaders.Add(ChildView.Header)
        End If
      Next

      Return ExistingHeaders

    End Function

#End Region

#Region " Common "

    Private _ComponentCommons As ComponentCommons
    Public ReadOnly Property ComponentCommons() As ComponentCommons
      Get
        Return _ComponentCommons
      End Get
    End Property

    ''' <summary>
    ''' False selects the Item12 icon family. Overriding it with True switches OnNew and
    ''' OnValidationChanged to the Item icon family.
    ''' </summary>
    Public Overridable ReadOnly Property IsEmploy() As Boolean
      Get
        Return False
      End Get
    End Property

    Private _ParentEmployRowView As EmployRowView
    Public ReadOnly Property ParentEmployRowView() As EmployRowView
      Get
        Return _ParentEmployRowView
      End Get
    End Property

    ''' <summary>
    ''' Returns this view when it is an EmployView; otherwise it asks the parent row view,
    ''' recursively. It therefore needs an EmployView somewhere up the ParentEmployRowView chain.
    ''' </summary>
    Public ReadOnly Property EmployView() As EmployView
      Get
        If TypeOf Me Is EmployView Then
          Return CType(Me, EmployView)
        Else
          Return ParentEmployRowView.EmployView
        End If
      End Get
    End Property

    ''' <summary>
    ''' Looks up a field view by its access field's AccessKey with a linear search. The first match
    ''' wins, and the result is Nothing when no key matches. Reading this property builds
    ''' EmployFieldViews if they do not exist yet.
    ''' </summary>
    Default Public ReadOnly Property EmployFieldView(ByVal key As String) As EmployFieldView
      Get
        For Each fieldView As EmployFieldView In EmployFieldViews
          If fieldView.EmployField.AccessField.AccessKey = key Then Return fieldView
        Next
        Return Nothing
      End Get
    End Property

    Private mEmployFieldViews As List(Of EmployFieldView)
    ''' <summary>
    ''' Built once, on first read, with one view per field in EmployRow.Fields at that moment.
    ''' Fields added to the row later get no view.
    ''' </summary>
    Public ReadOnly Property EmployFieldViews() As List(Of EmployFieldView)
      Get
        If mEmployFieldViews Is Nothing Then
          mEmployFieldViews = New List(Of EmployFieldView)
          For Each EmployField As EmployField In Me.EmployRow.Fields
            mEmployFieldViews.Add(New EmployFieldView(EmployField, Me))
          Next
        End If
        Return mEmployFieldViews
      End Get
    End Property

    Private mChildEmployRows As Dictionary(Of String, ObservableCollection(Of EmployRowView))
    ''' <summary>
    ''' Get-or-create keyed by access key: an unknown key stores and returns a new empty collection,
    ''' so the result is never Nothing. AddChildRow adds to these collections, and
    ''' OnEmployRowHasBeenDeleted on a child removes from them.
    ''' </summary>
    Public ReadOnly Property ChildEmployRows(ByVal accessKey As String) As ObservableCollection(Of EmployRowView)
      Get
        If mChildEmployRows Is Nothing Then mChildEmployRows = New Dictionary(Of String, ObservableCollection(Of EmployRowView))
        If mChildEmployRows.ContainsKey(accessKey) Then
          Return mChildEmployRows.Item(accessKey)
        Else
          Dim newChildRows As New ObservableCollection(Of EmployRowView)
          mChildEmployRows.Add(accessKey, newChildRows)
          Return newChildRows
        End If
      End Get
    End Property

    Private WithEvents _EmployRow As EmployRow
    Public ReadOnly Property EmployRow() As EmployRow
      Get
        Return _EmployRow
      End Get
    End Property

    ''' <summary>
    ''' Called for every PropertyChanged raised by the wrapped row. It passes only the property name
    ''' on to the overridable handler.
    ''' </summary>
    Private Sub OnEmployPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _EmployRow.PropertyChanged

      If e Is Nothing Then Throw New ArgumentNullException("e")

      EmployPropertyChanged(e.PropertyName)

    End Sub

    ''' <summary>
    ''' The property names are matched as literal strings, so they must match the names the row
    ''' raises exactly. Unlisted names are ignored.
    ''' </summary>
    Protected Overridable Sub EmployPropertyChanged(ByVal propertyName As String)

      Select Case propertyName
        Case "Header"
          ' The early exit skips rebuilding the command headers when the header text has not
          ' actually changed.
          If Header = EmployRow.Header Then Exit Sub
          Header = EmployRow.Header
          If DeleteCommand IsNot Nothing Then DeleteCommand.Header = Resources.GetString("VerbDeleteObject", "[Object]", Header)
          If CloseCommand IsNot Nothing Then CloseCommand.Header = Resources.GetString("VerbCloseObject", "[Object]", Header)

        ' The edited-fields command is enabled exactly when the row reports edits.
        ' OnValidationChanged then refreshes the icon and the validation command.
        Case "IsEmployEdited", "ContainsValidationResults", "WritePermisssion"
          If EmployRow.IsEmployEdited Then
            OpenEditedFieldsCommand.IsEnabled = True
          Else
            OpenEditedFieldsCommand.IsEnabled = False
          End If
          OnValidationChanged()

        ' CanDelete is derived from DeletePermission and IsNew, so a change to either must raise
        ' CanDelete and refresh the delete command, if one exists.
        Case "DeletePermission", "IsNew"
          RaisePropertyChanged("CanDelete")
          If DeleteCommand IsNot Nothing Then DeleteCommand.IsEnabled = CanDelete

      End Select

    End Sub

    ''' <summary>
    ''' Edit state and validation state pick the icon, with both together taking precedence.
    ''' Example: an edited row with validation results and IsEmploy False gets Item12AmberRedIcon;
    ''' an edited row without results gets Item12AmberIcon.
    ''' </summary>
    Private Sub OnValidationChanged()

      If IsEmploy Then
        If EmployRow.IsEmployEdited AndAlso EmployRow.ContainsValidationResults Then
          Icon = "ItemAmberRedIcon"
        ElseIf EmployRow.IsEmployEdited Then
          Icon = "ItemAmberIcon"
        ElseIf EmployRow.ContainsValidationResults Then
          Icon = "ItemRedIcon"
        Else
          Icon = "ItemIcon"
        End If
      Else
        If EmployRow.IsEmployEdited AndAlso EmployRow.ContainsValidationResults Then
          Icon = "Item12AmberRedIcon"
        ElseIf EmployRow.IsEmployEdited Then
          Icon = "Item12AmberIcon"
        ElseIf EmployRow.ContainsValidationResults Then
          Icon = "Item12RedIcon"
        Else
          Icon = "Item12Icon"
        End If
      End If

      If EmployRow.ContainsValidationResults Then
        OpenValidationResultsCommand.IsEnabled = True
      Else
        OpenValidationResultsCommand.IsEnabled = False
      End If

    End Sub

#End Region

#Region " Add "

    ''' <summary>
    ''' Maps each child access key to the add command created for it. Only nodes that actually
    ''' produced a command appear here.
    ''' </summary>
    Private mNewCommands As Dictionary(Of String, CommandView)
    Public ReadOnly Property NewCommands() As Dictionary(Of String, CommandView)
      Get
        If mNewCommands Is Nothing Then mNewCommands = New Dictionary(Of String, CommandView)
        Return mNewCommands
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for access keys that have no add command, including keys for which
    ''' AddNewCommand returned Nothing.
    ''' </summary>
    ReadOnly Property NewCommand(ByVal accessKey As String) As CommandView
      Get
        If NewCommands.ContainsKey(accessKey) Then
          Return NewCommands.Item(accessKey)
        Else
          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' Uses OnAddChildRow as the handler, so choosing the command creates, registers and selects a
    ''' new child row view.
    ''' </summary>
    Public Sub AddNewChildCommands()
      AddNewChildCommands(AddressOf OnAddChildRow, True)
    End Sub

    Public Sub AddNewChildCommands(addToContextMenu As Boolean)
      AddNewChildCommands(AddressOf OnAddChildRow, addToContextMenu)
    End Sub

    Public Sub AddNewChildCommands(commandMethod As ICommandFunction)
      AddNewChildCommands(commandMethod, True)
    End Sub

    ''' <summary>
    ''' Child root nodes are handled before ordinary child nodes. Because NewCommands.Add throws on
    ''' a duplicate key, an access key appearing twice, or a second call on the same view, raises
    ''' ArgumentException.
    ''' </summary>
    Public Sub AddNewChildCommands(commandMethod As ICommandFunction, addToContextMenu As Boolean)

      If commandMethod Is Nothing Then Throw New ArgumentNullException("commandMethod")

      If TypeOf EmployRow.AccessNode Is AccessRootNode Then
        Dim accessRootNode As AccessRootNode = CType(EmployRow.AccessNode, AccessRootNode)
        For Each ChildRootNode As AccessRootNode In accessRootNode.ChildRootNodes
          Dim Command As CommandView = EmployRowView.AddNewCommand(ChildRootNode, Me, Me.EmployRow, commandMethod)
          If Command IsNot Nothing Then NewCommands.Add(ChildRootNode.AccessKey, Command)
        Next
      End If

      For Each ChildNode As AccessNode In EmployRow.AccessNode.ChildNodes
        Dim Command As CommandView = EmployRowView.AddNewCommand(ChildNode, Me, Me.EmployRow, commandMethod)
        If Command IsNot Nothing Then NewCommands.Add(ChildNode.AccessKey, Command)
      Next

      NewChildCommandsAdded = True

    End Sub

    Public Property NewChildCommandsAdded() As Boolean

    ''' <summary>
    ''' Without an employRow, the parameterless AddPermission is checked. Nothing is returned, and
    ''' no menu item is added, when permission is denied or when the node is a root-node type whose
    ''' root node has HasParentIsChildNodeChildren set. The command's parameter is the access node,
    ''' which OnAddChildRow requires.
    ''' </summary>
    Protected Shared Function AddNewCommand(accessNode As AccessNode, componentView As ComponentView, employRow As EmployRow, commandMethod As ICommandFunction) As CommandView

      Dim NewCommand As CommandView = Nothing

      If If(employRow Is Nothing, accessNode.AddPermission, accessNode.AddPermission(employRow)) Then
        If Not (accessNode.IsAccessRootNodeType AndAlso accessNode.AccessRootNode.HasParentIsChildNodeChildren) Then
          NewCommand = New CommandView(commandMethod)
          NewCommand.Header = Resources.GetString("VerbAddNewObject", "[Object]", accessNode.SingularHeader)
          NewCommand.Icon = "NewItemIcon"
          NewCommand.Parameter = accessNode
          componentView.ContextMenuItems.Add(NewCommand)
        End If
      End If
      Return NewCommand

    End Function

    ''' <summary>
    ''' Builds a new row view for the access node and passes the parent and the new child to the
    ''' ComponentCommons.AddEmploy callback. It then makes the child the selected row for that
    ''' access key. Any exception, including a wrong parameter type, is shown through MessageView
    ''' instead of propagating.
    ''' </summary>
    Private Sub OnAddChildRow(parameter As Object)

      Try
        If parameter Is Nothing Then
          Throw New ArgumentNullException("parameter")
        Else
          If TypeOf parameter Is AccessNode Then
            Dim accessNode As AccessNode = CType(parameter, AccessNode)
            Dim childEmployRow As EmployRowView = AddChildRow(accessNode)
            ComponentCommons.AddEmploy.Invoke(Me, childEmployRow)
            SelectedChildRow(accessNode.AccessKey) = childEmployRow
          Else
            Throw New Exception("Unexpected parameter type: " & parameter.GetType.ToString)
          End If
        End If
      Catch ex As Exception
        MessageView.Show("Exception in EmployView.OnAddChildRow:" & vbCrLf & ex.Message, ex)
      End Try

    End Sub

#End Region

#Region " Childs "

    ''' <summary>
    ''' Holds at most one selected child row view per access key. A key is absent when nothing is
    ''' selected for it.
    ''' </summary>
    Private _SelectedChildRows As New Dictionary(Of String, EmployRowView)

    Public Property SelectedChildRow(ByVal accessKey As String) As EmployRowView
      Get
        If _SelectedChildRows.ContainsKey(accessKey) Then
          Return _SelectedChildRows.Item(accessKey)
        Else
          Return Nothing
        End If
      End Get
      Set(ByVal value As EmployRowView)
        ' Assigning a value replaces the previous selection for that key, and assigning Nothing
        ' clears it. Both notifications are raised even when the selection did not change.
        If _SelectedChildRows.ContainsKey(accessKey) Then _SelectedChildRows.Remove(accessKey)
        If value IsNot Nothing Then _SelectedChildRows.Add(accessKey, value)
        RaisePropertyChanged("SelectedChildRow")
        RaisePropertyChanged("ChildRowSelected")
      End Set
    End Property

    Public ReadOnly Property ChildRowSelected(ByVal accessKey As String) As Boolean
      Get
        If _SelectedChildRows.ContainsKey(accessKey) Then
          Return True
        Else
          Return False
        End If
      End Get
    End Property

    ''' <summary>
    ''' Creates a new EmployRow under this row for the given node, then builds and registers its
    ''' view through the private overload.
    ''' </summary>
    Public Function AddChildRow(ByVal node As AccessNode) As EmployRowView
      Return AddChildRow(New EmployRow(EmployRow, node))
    End Function

    ''' <summary>
    ''' Only rows for which CanReadAnyChildField is True get a view. Each child view repeats this in
    ''' its own constructor, so the whole tree is built recursively.
    ''' </summary>
    Private Sub AddChildRows()
      For Each ChildNode As EmployNode In EmployRow.ChildNodes
        For Each ChildRow As EmployRow In ChildNode.Rows
          If ChildRow.CanReadAnyChildField Then
            AddChildRow(ChildRow)
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' nrOfAccessNodes counts the possible kinds of child: the access node's child nodes, plus its
    ''' child root nodes when it is an AccessModelNode. Example: 1 child node and 0 root nodes gives
    ''' 1, so the child sits directly under this view; 2 child nodes gives folders. A count of 0
    ''' also takes the folder path.
    ''' </summary>
    Private Function AddChildRow(ByVal childRow As EmployRow) As EmployRowView

      Dim childView As EmployRowView
      Dim folderView As EmployComponentView = Nothing
      Dim nrOfAccessNodes As Integer = Me.EmployRow.AccessNode.ChildNodes.Count
      If TypeOf Me.EmployRow.AccessNode Is AccessModelNode Then
        Dim AccessModelNode As AccessModelNode = CType(Me.EmployRow.AccessNode, AccessModelNode)
        nrOfAccessNodes += AccessModelNode.ChildRootNodes.Count
      End If
      If nrOfAccessNodes = 1 Then
        childView = New EmployRowView(Me, childRow, Me.ComponentCommons, childRow.AccessNode.ExcludeFromNavigationTree)
      Else
        ' ok er zijn meerdere tabs mogelijk
        ' kijk of er al een tab bestaat
        For Each ChildItem As ComponentView In ChildItems
          If TypeOf ChildItem Is EmployComponentView Then
            Dim EmployComponentView As EmployComponentView = CType(ChildItem, EmployComponentView)
            If EmployComponentView.AccessNodeID = childRow.AccessNode.Guid Then
              folderView = EmployComponentView
              Exit For
            End If
          End If
        Next
        ' No child view matched the access node's Guid yet, so a folder is created for that node.
        ' Later rows of the same node find this folder in ChildItems and reuse it.
        If folderView Is Nothing Then
          folderView = New EmployFolderView(Me, childRow.AccessNode.ExcludeFromNavigationTree)
          folderView.AccessNodeID = childRow.AccessNode.Guid
          folderView.Header = childRow.AccessNode.Header
        End If
        childView = New EmployRowView(folderView, Me, childRow, Me.ComponentCommons, childRow.AccessNode.ExcludeFromNavigationTree)
      End If

      ' The child is registered under its access key whether it sits in a folder or directly under
      ' this view.
      ChildEmployRows(childRow.AccessNode.AccessKey).Add(childView)
      Return childView

    End Function

#End Region

#Region " Delete "

    Private _DeleteCommand As CommandView
    Public Property DeleteCommand() As CommandView
      Get
        Return _DeleteCommand
      End Get
      Set(ByVal value As CommandView)
        _DeleteCommand = value
        RaisePropertyChanged("DeleteCommand")
      End Set
    End Property

    ''' <summary>
    ''' True only for a row that has delete permission and is not new. Example: a new row with
    ''' permission gives False.
    ''' </summary>
    Public ReadOnly Property CanDelete() As Boolean
      Get
        If EmployRow.DeletePermission AndAlso Not EmployRow.IsNew Then
          Return True
        Else
          Return False
        End If
      End Get
    End Property

    ''' <summary>
    ''' The command's parameter is this view. Without delete permission the command is created but
    ''' hidden and kept out of the context menu. With permission it is shown, and disabled while the
    ''' row is still new.
    ''' </summary>
    Public Sub AddDeleteCommand(commandMethod As ICommandFunction)

      DeleteCommand = New CommandView(commandMethod)
      DeleteCommand.Header = Resources.GetString("VerbDeleteObject", "[Object]", Header)
      DeleteCommand.Icon = "DeleteIcon"
      DeleteCommand.Parameter = Me
      If EmployRow.DeletePermission Then
        DeleteCommand.IsEnabled = CanDelete
        DeleteCommand.IsVisible = True
        ContextMenuItems.Add(DeleteCommand)
      Else
        DeleteCommand.IsVisible = False
      End If

    End Sub

    Public Sub CheckDelete()
      Delete(True)
    End Sub

    Public Sub Delete()
      Delete(False)
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: permission, then references, then no-delete validation. The
    ''' first failure throws its exception. CheckDelete runs the same checks but skips
    ''' EmployRow.Delete, so it reports exactly the errors a real delete would.
    ''' </summary>
    Private Sub Delete(ByVal checkOnly As Boolean)

      If Not EmployRow.DeletePermission Then Throw New PermissionException(Header, ProcessType.Delete)

      Dim ReferenceData As ReferenceData = EmployReader.GetReferences(EmployRow, True)
      If ReferenceData.HasReferences Then Throw New ReferenceException(ReferenceData)

      If EmployRow.ContainsNoDeletingValidation Then Throw New ValidationException(Header, EmployRow.NoDeletingValidationResults)

      If checkOnly = False Then
        EmployRow.Delete()
      End If

    End Sub

    ''' <summary>
    ''' Detaches this view from its parent row view's collection and selection, then removes the row
    ''' from the employ tree. Finally it closes either the enclosing folder or just this view.
    ''' </summary>
    Private Sub OnEmployRowHasBeenDeleted() Handles _EmployRow.HasBeenDeleted

      If ParentEmployRowView IsNot Nothing Then
        ParentEmployRowView.ChildEmployRows(EmployRow.AccessNode.AccessKey).Remove(Me)
        If ParentEmployRowView.SelectedChildRow(EmployRow.AccessNode.AccessKey) Is Me Then ParentEmployRowView.SelectedChildRow(EmployRow.AccessNode.AccessKey) = Nothing
      End If
      EmployRow.RemoveFromEmployTree()
      ' A count of 1 means this view is the folder's last child, so the now-empty folder is closed
      ' together with it.
      If TypeOf Parent Is EmployFolderView AndAlso Parent.ChildItems.Count = 1 Then
        Parent.Close()
      Else
        Me.Close()
      End If

    End Sub

#End Region

#Region " Edited fields "

    ''' <summary>
    ''' Bound by the edited-fields pop-up. OpenEditedFields fills it before opening the pop-up.
    ''' </summary>
    Private _EditedFieldsNodes As List(Of EditedFieldsNode)
    Public Property EditedFieldsNodes() As List(Of EditedFieldsNode)
      Get
        Return _EditedFieldsNodes
      End Get
      Set(ByVal value As List(Of EditedFieldsNode))
        _EditedFieldsNodes = value
        RaisePropertyChanged("EditedFieldsNodes")
      End Set
    End Property

    Private _EditedFieldsPopUpIsOpen As Boolean
    Public Property EditedFieldsPopUpIsOpen() As Boolean
      Get
        Return _EditedFieldsPopUpIsOpen
      End Get
      Set(ByVal value As Boolean)
        _EditedFieldsPopUpIsOpen = value
        RaisePropertyChanged("EditedFieldsPopUpIsOpen")
      End Set
    End Property

    Private mOpenEditedFieldsCommand As CommandView
    Public ReadOnly Property OpenEditedFieldsCommand() As CommandView
      Get
        If mOpenEditedFieldsCommand Is Nothing Then
          mOpenEditedFieldsCommand = New CommandView(AddressOf OpenEditedFields)
          mOpenEditedFieldsCommand.Header = Resources.GetString("VerbViewEditedFields")
          mOpenEditedFieldsCommand.Icon = "ChangesIcon"
          mOpenEditedFieldsCommand.IsEnabled = False
        End If
        Return mOpenEditedFieldsCommand
      End Get
    End Property

    ''' <summary>
    ''' The nodes are loaded before the pop-up flag is set, so the pop-up never opens on stale or
    ''' empty data. Errors are shown through MessageView and leave the pop-up closed.
    ''' </summary>
    Private Sub OpenEditedFields(parameter As Object)
      Try
        EditedFieldsNodes = EmployRow.GetEditedFieldsNodes
        EditedFieldsPopUpIsOpen = True
      Catch ex As Exception
        MessageView.Show("Exception in EmployRowView.OpenEditedFields:" & vbCrLf & ex.Message, ex)
      End Try
    End Sub

#End Region

#Region " Validation result "

    ''' <summary>
    ''' Bound by the validation pop-up. OpenValidationResults fills it with all of the row's
    ''' results.
    ''' </summary>
    Private _ValidationResults As ValidationResults
    Public Property ValidationResults() As ValidationResults
      Get
        Return _ValidationResults
      End Get
      Set(ByVal value As ValidationResults)
        _ValidationResults = value
        RaisePropertyChanged("ValidationResults")
      End Set
    End Property

    Private _ValidationResultsPopUpIsOpen As Boolean
    Public Property ValidationResultsPopUpIsOpen() As Boolean
      Get
        Return _ValidationResultsPopUpIsOpen
      End Get
      Set(ByVal value As Boolean)
        _ValidationResultsPopUpIsOpen = value
        RaisePropertyChanged("ValidationResultsPopUpIsOpen")
      End Set
    End Property

    Private mOpenValidationResultsCommand As CommandView
    Public ReadOnly Property OpenValidationResultsCommand() As CommandView
      Get
        If mOpenValidationResultsCommand Is Nothing Then
          mOpenValidationResultsCommand = New CommandView(AddressOf OpenValidationResults)
          mOpenValidationResultsCommand.Header = Resources.GetString("VerbShowValidationMessages")
          mOpenValidationResultsCommand.Icon = "CheckIcon"
          mOpenValidationResultsCommand.IsEnabled = False
        End If
        Return mOpenValidationResultsCommand
      End Get
    End Property

    ''' <summary>
    ''' As with OpenEditedFields, the data is loaded before the pop-up flag is set, and failures go
    ''' to MessageView.
    ''' </summary>
    Private Sub OpenValidationResults(parameter As Object)
      Try
        ValidationResults = EmployRow.GetAllValidationResults()
        ValidationResultsPopUpIsOpen = True
      Catch ex As Exception
        MessageView.Show("Exception in EmployRowView.OpenValidationResults:" & vbCrLf & ex.Message, ex)
      End Try
    End Sub

#End Region

#Region " Custom View "

    ''' <summary>
    ''' Holds any object as an alternative presentation for this row. Setting it raises a change
    ''' notification for bindings.
    ''' </summary>
    Private _CustomView As Object
    Public Property CustomView() As Object
      Get
        Return _CustomView
      End Get
      Set(ByVal value As Object)
        _CustomView = value
        RaisePropertyChanged("CustomView")
      End Set
    End Property

#End Region

  End Class

End Namespace
