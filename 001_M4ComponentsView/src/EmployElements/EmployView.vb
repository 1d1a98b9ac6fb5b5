Option Strict On

Imports M4
Imports M4.Tools

Namespace EmployElements
  ''' <summary>
  ''' View of one employ record. It adds open-next, search-next, save and close handling on top of
  ''' the row view.
  ''' </summary>
  Public Class EmployView
    Inherits EmployRowView

#Region "Fields"
    Public Search As M4.EmployModel.Search
    Public SearchResultView As SearchResultView
    Public NextRow As System.Data.DataRowView
#End Region

#Region "Constructor"
    Public Sub New(ByVal parent As M4View.Client.ComponentView, ByVal employRow As M4.EmployModel.EmployRow, ByVal search As M4.EmployModel.Search, ByVal componentCommons As M4ComponentsView.EmployComponents.ComponentCommons)
      MyBase.New(parent, Nothing, employRow, componentCommons)
      Me.Search = search

      'Find next row to open:
      If componentCommons.OpenNext AndAlso TypeOf parent Is SearchResultView Then
        'As parent is the search results view components commons contains open next:
        Me.SearchResultView = CType(parent, SearchResultView)

        ' Scans the result view in its current order. The row after the current record becomes
        ' NextRow. If the current record is the last row or is not in the list, NextRow stays
        ' Nothing and CanOpenNext stays False.
        Dim employRowFound As Boolean
        For Each resultRow As DataRowView In Me.SearchResultView.ResultView
          If employRowFound Then
            'It is the next employ
            NextRow = resultRow
            ' NextRow is fixed here only. A later refresh or re-sort of the result list does not
            ' move it for views that are already open.
            _CanOpenNext = True
            Exit For
          ElseIf employRow.AccessNode.DataNode.DBAdapter.ConvertToGuid(resultRow.Row.Item("M4ID")) = employRow.M4ID Then
            'Employ was found. The next employ is to be returned:
            employRowFound = True
          End If
        Next
      End If
    End Sub

#End Region

#Region "IsEmploy"
    Public Overrides ReadOnly Property IsEmploy As Boolean
      Get
        Return True
      End Get
    End Property
#End Region

#Region "Add New Record"
    Public Shared Sub AddNewRecordCommand(ByVal accessNode As M4.ApplicationModel.AccessNode, ByVal componentView As M4View.Client.ComponentView, ByVal commandMethod As M4View.Common.ICommandFunction)
      ' All three arguments are required. Checking them before AddNewCommand names the missing one
      ' in the exception.
      If accessNode Is Nothing Then
        Throw New ArgumentNullException("accessNode")
      End If
      If componentView Is Nothing Then
        Throw New ArgumentNullException("componentView")
      End If
      If commandMethod Is Nothing Then
        Throw New ArgumentNullException("commandMethod")
      End If

      AddNewCommand(accessNode, componentView, Nothing, commandMethod)
    End Sub
#End Region

#Region "Open Next Record"
    Public Property OpenNextCommand As M4View.Common.CommandView
      Get
        Return _OpenNextCommand
      End Get
      Set(ByVal value As M4View.Common.CommandView)
        _OpenNextCommand = value
        RaisePropertyChanged("OpenNextCommand")
      End Set
    End Property
    Private _OpenNextCommand As M4View.Common.CommandView
    Private Sub OnOpenNext(ByVal parameter As Object)
      Try
        OpenNext()
      Catch ex As Exception
        M4View.Messaging.MessageView.Show("Exception in EmployView.OnOpenNext:" & vbNewLine & ex.Message, ex)
      End Try
    End Sub

    Private Sub OpenNext()
      ' NextRow is Nothing when the view was not opened from a result list or this was the last
      ' row. The user then gets a warning, not an exception.
      If NextRow Is Nothing Then
        M4View.Messaging.MessageView.Show(Tools.Resources.GetString("ExprNextRecordNotFound"), M4View.Messaging.MessageSeverity.Warning)
        Return
      End If

      ' Looks among the records already opened under the same result list, matching by M4ID, so
      ' that the next record is not opened a second time.
      For Each childView As M4View.Client.ComponentView In SearchResultView.ChildItems
        If TypeOf childView Is EmployView Then
          Dim openView = CType(childView, EmployView)
          If openView.EmployRow.M4ID = openView.EmployRow.AccessNode.DataNode.DBAdapter.ConvertToGuid(NextRow.Row.Item("M4ID")) Then
            'The record is already open. Set the focus to the record already opened:
            openView.IsSelected = True
            Return
          End If
        End If
      Next
      ' This view stays open. Opening the next record does not close the current one.
      ComponentCommons.ReadEmploy(NextRow.Row, SearchResultView.Search, SearchResultView)
    End Sub


    ''' <summary>
    ''' Adds the Open Next Record command. The command will be added to the context menu.
    ''' </summary>
    Public Sub AddOpenNextCommand()
      AddOpenNextCommand(AddressOf OnOpenNext, True)
    End Sub
    ''' <summary>
    ''' Adds the Open Next Record command
    ''' </summary>
    ''' <param name="addToContextMenu">Add command to the context menu</param>
    Public Sub AddOpenNextCommand(ByVal addToContextMenu As Boolean)
      AddOpenNextCommand(AddressOf OnOpenNext, addToContextMenu)
    End Sub
    ''' <summary>
    ''' Adds the Open Next Record command
    ''' </summary>
    ''' <param name="commandMethod">The method to be called on execute of the command</param>
    Public Sub AddOpenNextCommand(ByVal commandMethod As M4View.Common.ICommandFunction)
      AddOpenNextCommand(commandMethod, True)
    End Sub
    ''' <summary>
    ''' Adds the Open Next Record command
    ''' </summary>
    ''' <param name="commandMethod">The method to be called on execute of the command</param>
    ''' <param name="addToContextMenu">Add command to the context menu</param>
    Public Sub AddOpenNextCommand(ByVal commandMethod As M4View.Common.ICommandFunction, ByVal addToContextMenu As Boolean)
      OpenNextCommand = New M4View.Common.CommandView(commandMethod)
      OpenNextCommand.Header = Tools.Resources.GetString("VerbOpenNextRecord")
      OpenNextCommand.Icon = "NextItemIcon"

      ' Without a result list there is nothing to step through. The command is still created, so
      ' OpenNextCommand is never Nothing after this call.
      If SearchResultView Is Nothing Then
        'The employ record was not selected throug the search result list
        OpenNextCommand.IsVisible = False
        Return
      Else
        OpenNextCommand.IsVisible = True
      End If

      ' With no next row the command stays visible but disabled and is not added to the context
      ' menu.
      If CanOpenNext Then
        OpenNextCommand.IsEnabled = True
        If addToContextMenu Then
          ContextMenuItems.Add(OpenNextCommand)
        End If
      Else
        OpenNextCommand.IsEnabled = False
      End If
    End Sub

    Public ReadOnly Property CanOpenNext() As Boolean
      Get
        Return _CanOpenNext
      End Get
    End Property
    Private _CanOpenNext As Boolean

#End Region

#Region "Search Next Record"
    Public Property SearchNextCommand As M4View.Common.CommandView
      Get
        Return _SearchNextCommand
      End Get
      Set(ByVal value As M4View.Common.CommandView)
        _SearchNextCommand = value
        RaisePropertyChanged("SearchNextCommand")
      End Set
    End Property
    Private _SearchNextCommand As M4View.Common.CommandView

    ''' <summary>
    ''' Adds the Search Next Record command
    ''' </summary>
    Public Sub AddSearchNextCommand()
      AddSearchNextCommand(AddressOf OnSearchNext, True)
    End Sub
    ''' <summary>
    ''' Adds the Search Next Record command
    ''' </summary>
    ''' <param name="addToContextMenu">Add command to the context menu</param>
    Public Sub AddSearchNextCommand(ByVal addToContextMenu As Boolean)
      AddSearchNextCommand(AddressOf OnSearchNext, addToContextMenu)
    End Sub
    ''' <summary>
    ''' Adds the Search Next Record command
    ''' </summary>
    ''' <param name="commandMethod">The method to be called on execute of the command</param>
    Public Sub AddSearchNextCommand(ByVal commandMethod As M4View.Common.ICommandFunction)
      AddSearchNextCommand(commandMethod, True)
    End Sub
    ''' <summary>
    ''' Adds the Search Next Record command
    ''' </summary>
    ''' <param name="commandMethod">The method to be called on execute of the command</param>
    ''' <param name="addToContextMenu">Add command to the context menu</param>
    Public Sub AddSearchNextCommand(ByVal commandMethod As M4View.Common.ICommandFunction, ByVal addToContextMenu As Boolean)
      SearchNextCommand = New M4View.Common.CommandView(commandMethod)
      SearchNextCommand.Header = Tools.Resources.GetString("VerbOpenNextRecord")
      SearchNextCommand.Icon = "NextItemIcon"

      ' Search-next applies only to one-by-one searches. For any other search, or with no search,
      ' the command is hidden and not added to the context menu.
      If Search Is Nothing OrElse Not Search.WasOneByOneSearch Then
        SearchNextCommand.IsVisible = False
        Return
      Else
        SearchNextCommand.IsVisible = True
      End If

      SearchNextCommand.IsEnabled = True
      If addToContextMenu Then
        ContextMenuItems.Add(SearchNextCommand)
      End If
    End Sub

    Private Sub OnSearchNext(ByVal parameter As Object)
      Try
        SearchNext()
      Catch ex As Exception
        M4View.Messaging.MessageView.Show("Exception in EmployView.OnSearchNext:" & vbNewLine & ex.Message, ex)
      End Try
    End Sub

    Private Sub SearchNext()
      'Cache objects to search and parent not to be closed:
      Dim cachedSearch As M4.EmployModel.Search = Me.Search
      Dim parentView As M4View.Client.ComponentView = Me.Parent

      If Not ComponentCommons.CloseEmploy(Me) Then Return

      cachedSearch.RefreshOnly = True
      cachedSearch.AccessModelNode.SearchReaderObject.ReadSearchResult(cachedSearch)
      ' A one-by-one search is expected to return at most one row. With zero rows there is no
      ' further record, and this view is already closed. More than one row throws, and
      ' OnSearchNext shows the error.
      Select Case cachedSearch.Result.Rows.Count
        Case 0
          'No record should be returned
        Case 1
          ComponentCommons.ReadEmploy(cachedSearch.Result.Rows(0), cachedSearch, parentView)
        Case Else
          Throw New Exception("Unexpected number of result rows on SearchNext: " & cachedSearch.Result.Rows.Count & " rows.")
      End Select
    End Sub
#End Region

#Region "Save"
    Public Property SaveCommand As M4View.Common.CommandView
      Get
        Return _SaveCommand
      End Get
      Set(ByVal value As M4View.Common.CommandView)
        _SaveCommand = value
        RaisePropertyChanged("SaveCommand")
      End Set
    End Property
    Private _SaveCommand As M4View.Common.CommandView

    ''' <summary>
    ''' Adds the Save command. The command will be added to the context menu.
    ''' </summary>
    Public Sub AddSaveCommand()
      AddSaveCommand(AddressOf OnSave, True)
    End Sub
    ''' <summary>
    ''' Adds the Save command
    ''' </summary>
    ''' <param name="addToContextMenu">Add command to the context menu</param>
    Public Sub AddSaveCommand(ByVal addToContextMenu As Boolean)
      AddSaveCommand(AddressOf OnSave, addToContextMenu)
    End Sub
    ''' <summary>
    ''' Adds the Save command
    ''' </summary>
    ''' <param name="commandMethod">The method to be called on execute of the command</param>
    Public Sub AddSaveCommand(ByVal commandMethod As M4View.Common.ICommandFunction)
      AddSaveCommand(commandMethod, True)
    End Sub
    ''' <summary>
    ''' Adds the Save command
    ''' </summary>
    ''' <param name="commandMethod">The method to be called on execute of the command</param>
    ''' <param name="addToContextMenu">Add command to the context menu</param>
    Public Sub AddSaveCommand(ByVal commandMethod As M4View.Common.ICommandFunction, ByVal addToContextMenu As Boolean)
      SaveCommand = New M4View.Common.CommandView(commandMethod)
      SaveCommand.Header = Tools.Resources.GetString("VerbSaveObject", "[Object]", Header)
      SaveCommand.Icon = "SaveIcon"
      ' Without write permission on the record, the command is hidden. With it, the command is
      ' enabled only while CanWrite holds. EmployPropertyChanged keeps Header and IsEnabled
      ' current afterwards.
      If EmployRow.EmployWritePermission Then
        SaveCommand.IsVisible = True
        SaveCommand.IsEnabled = CanWrite
        If addToContextMenu AndAlso Not ContextMenuItems.Contains(SaveCommand) Then
          ContextMenuItems.Add(SaveCommand)
        End If
      Else
        SaveCommand.IsVisible = False
      End If
    End Sub
    Public ReadOnly Property CanWrite As Boolean
      Get
        ' A record can be saved when it has edits, or when it is new and the access node allows
        ' writing records with no entered values.
        Return EmployRow.IsEmployEdited OrElse (EmployRow.IsNew AndAlso EmployRow.AccessNode.WriteEmptyRecords)
      End Get
    End Property
    Private Sub OnSave(ByVal parameter As Object)
      Try
        ComponentCommons.SaveEmploy(EmployView)
      Catch ex As Exception
        M4View.Messaging.MessageView.Show("Exception in EmployView.OnSave:" & vbNewLine & ex.Message, ex)
      End Try

    End Sub

    ''' <summary>
    ''' Runs every check of Save and throws the same exceptions, but does not call EmployRow.Save.
    ''' </summary>
    Public Sub CheckSave()
      Save(True)
    End Sub
    Public Sub Save()
      Save(False)
    End Sub
    ''' <summary>
    ''' Checks run in this order: required fields, record write permission, permission on each
    ''' edited field, edits still present after the foreign lock refresh, and no-saving validations.
    ''' The first failing check throws, so later checks do not run and nothing is written.
    ''' </summary>
    Private Sub Save(ByVal checkOnly As Boolean)
      Dim notNullables As New List(Of String)
      AddNotNullables(EmployRow, notNullables)
      If notNullables.Count > 0 Then
        Throw New NotNullableFieldsException(Header, notNullables)
      End If

      If Not EmployRow.EmployWritePermission Then
        Throw New PermissionException(Header, M4.ApplicationModel.ProcessType.write)
      End If

      For Each field As M4.EmployModel.EmployField In EmployRow.EditedFields
        If Not field.WritePermission Then
          Throw New PermissionException(Header, M4.ApplicationModel.ProcessType.write)
        End If
      Next

      ' RefreshForeignLock also runs in check-only mode. The edit state is read again after it,
      ' and if no edits remain, saving stops with its own exception instead of writing nothing.
      If EmployView.EmployRow.IsEmployEdited Then
        EmployRow.RefreshForeignLock()
        If Not EmployRow.IsEmployEdited Then
          Throw New NoEditedFieldsAfterReloadingException(Header)
        End If
      ElseIf Not (EmployView.EmployRow.IsNew AndAlso EmployView.EmployRow.AccessNode.WriteEmptyRecords) Then
        Throw New NoEditedFieldsException(Header)
      End If

      If EmployRow.ContainsNoSavingValidation Then
        Throw New ValidationException(Header, EmployRow.NoSavingValidationResults)
      End If

      If Not checkOnly Then
        EmployRow.Save()
      End If
    End Sub

    ''' <summary>
    ''' Walks the row and all its child rows, depth first. An empty list afterwards means every
    ''' non-nullable field has a validated value.
    ''' </summary>
    Private Sub AddNotNullables(ByVal employRow As M4.EmployModel.EmployRow, ByRef notNullables As List(Of String))
      If employRow Is Nothing Then
        Throw New ArgumentNullException("employRow")
      End If
      If notNullables Is Nothing Then
        Throw New ArgumentNullException("notNullables")
      End If

      For Each employField As M4.EmployModel.EmployField In employRow.Fields
        If Not employField.AccessField.DataField.DataProperties.IsNullable Then
          If Not employField.FieldValue.HasValidatedValue Then
            ' The entry has the form "<row header> - <field header>", so a missing field in a
            ' child row names that row.
            notNullables.Add(employField.Row.Header & " - " & employField.AccessField.Header)
          End If
        End If
      Next

      For Each employNode As M4.EmployModel.EmployNode In employRow.ChildNodes
        For Each childEmployRow As M4.EmployModel.EmployRow In employNode.Rows
          AddNotNullables(childEmployRow, notNullables)
        Next
      Next
    End Sub

    ''' <summary>
    ''' Header changes rename the save command. The listed state properties cause IsEnabled to be
    ''' worked out again from CanWrite.
    ''' </summary>
    Protected Overrides Sub EmployPropertyChanged(ByVal propertyName As String)
      MyBase.EmployPropertyChanged(propertyName)

      Select Case propertyName
        Case "Header"
          If SaveCommand IsNot Nothing Then
            SaveCommand.Header = Tools.Resources.GetString("VerbSaveObject", "[Object]", Header)
          End If
        Case "IsNew", "IsEmployEdited", "ContainsValidationResults", "WritePermisssion"
          If SaveCommand IsNot Nothing Then
            SaveCommand.IsEnabled = CanWrite
          End If
        Case Else
      End Select
    End Sub
#End Region

#Region "Close"
    Protected Overrides Sub OnClose(ByVal parameter As Object)
      Try
        ComponentCommons.CloseEmploy(EmployView)
      Catch ex As Exception
        M4View.Messaging.MessageView.Show("Exception in EmployView.OnClose:" & vbNewLine & ex.Message, ex)
      End Try
    End Sub

    Public Overrides Function OnClosing() As Boolean
      Return ComponentCommons.CloseEmploy(Me)
    End Function

    ''' <summary>
    ''' Throws when the row has validations that block closing. It does not close anything itself.
    ''' </summary>
    Public Sub CheckClose()
      If EmployRow.ContainsNoClosingValidation Then
        Throw New ValidationException(Header, EmployRow.NoClosingValidationResults)
      End If
    End Sub
    ''' <summary>
    ''' The row is closed first, then the view is removed from the parent's children. Parent is
    ''' cleared last, because the removal goes through Parent.
    ''' </summary>
    Public Overrides Sub Close()
      EmployRow.Close()
      Parent.ChildItems.Remove(Me)
      Parent = Nothing
    End Sub
#End Region

  End Class
End Namespace
