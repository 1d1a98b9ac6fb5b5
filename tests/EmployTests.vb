Imports M4
Imports M4.ApplicationModel
Imports M4.DataAdapter
Imports M4.EmployModel
Imports M4ComponentsView.EmployElements

Public Class EmployViewTests
  ''' <summary>
  ''' Record 0 is Ann and the stored order is Ann, Bob, Cid, so her next row is Bob. The first
  ''' execution opens Bob through the client's ReadEmploy callback, under the result view like
  ''' directly opened records. The second execution finds Bob's view already open and selects it
  ''' instead of opening another, which the unchanged count of two shows.
  ''' </summary>
  <Fact>
  Public Sub OpenNextOpensTheFollowingRecordOrSelectsItWhenOpen()
    Dim c As New Client
    Dim ann = c.Open(0)
    Assert.Equal("Bob", CStr(ann.NextRow("Name")))
    Assert.Contains(ann.OpenNextCommand, ann.ContextMenuItems)
    ann.OpenNextCommand.Execute(Nothing)
    Dim bob = c.Opened(1)
    Assert.Equal("Bob", bob.Header)
    Assert.Same(c.Results, bob.Parent)
    ann.OpenNextCommand.Execute(Nothing)
    Assert.Equal(2, c.Opened.Count)
    Assert.True(bob.IsSelected)
  End Sub

  <Fact>
  Public Sub NextRowFollowsTheListOrderAndIsMissingAtItsEndOrWithoutOpenNext()
    Dim c As New Client
    c.Results.ResultView.Sort = "Name DESC"
    Assert.Equal("Ann", CStr(c.Open(1).NextRow("Name")))
    Dim last = c.Open(0)
    Assert.Null(last.NextRow)
    ' A view without a next row has its command disabled and left out of the context menu.
    ' Executing it anyway shows "There is no next record." and opens nothing.
    Assert.False(last.OpenNextCommand.IsEnabled)
    Assert.DoesNotContain(last.OpenNextCommand, last.ContextMenuItems)
    last.OpenNextCommand.Execute(Nothing)
    Assert.Equal("There is no next record.", TestMessageWindow.Shown.Single())
    Assert.Equal(2, c.Opened.Count)
    ' Once OpenNext is off in the shared commons, a view opened afterwards gets no next row even
    ' where the list has one, and its command is hidden.
    c.Host.Commons.OpenNext = False
    Dim unlisted = c.Open(1)
    Assert.Null(unlisted.NextRow)
    Assert.False(unlisted.OpenNextCommand.IsVisible)
  End Sub

  ''' <summary>
  ''' With one-by-one search, each search-next closes the current view (its Parent becomes Nothing)
  ''' and opens the next match, first Bob and then Cid. After the last match it opens nothing, and
  ''' none of the earlier views is left under the result view. Without one-by-one search the command
  ''' is hidden.
  ''' </summary>
  <Fact>
  Public Sub SearchNextOpensTheNextOneByOneMatchAndNothingAfterTheLast()
    Dim c As New Client(oneByOne:=True)
    Dim view = c.Open(0)
    Assert.Contains(view.SearchNextCommand, view.ContextMenuItems)
    For Each name In {"Bob", "Cid"}
      view.SearchNextCommand.Execute(Nothing)
      Assert.Null(view.Parent)
      view = c.Opened.Last()
      Assert.Equal(name, view.Header)
    Next
    view.SearchNextCommand.Execute(Nothing)
    Assert.Equal(3, c.Opened.Count)
    Assert.Empty(c.Results.ChildItems)
    Assert.False(New Client().Open(0).SearchNextCommand.IsVisible)
  End Sub

  ''' <summary>
  ''' AddNewRecordCommand puts one "Add new" command for the node on the given view's context menu,
  ''' and executing it hands that node to the callback. Without AddPermission it adds no command. A
  ''' missing view is refused with ArgumentNullException naming componentView.
  ''' </summary>
  <Fact>
  Public Sub AddNewRecordCommandIsMadeOnlyWithAddPermission()
    Dim h As New Host
    Dim added As New List(Of Object)
    EmployView.AddNewRecordCommand(h.Person, h.Root, Sub(node) added.Add(node))
    Dim command = h.Root.ContextMenuItems.Single()
    Assert.Equal("Add new Person", command.Header)
    command.Execute(Nothing)
    Assert.Same(h.Person, added.Single())
    h.Person.AddPermission = False
    EmployView.AddNewRecordCommand(h.Person, h.Root, Sub(node) added.Add(node))
    Assert.Single(h.Root.ContextMenuItems)
    Assert.Equal("componentView", Assert.Throws(Of ArgumentNullException)(Sub() EmployView.AddNewRecordCommand(h.Person, Nothing, Sub(node) added.Add(node))).ParamName)
  End Sub
End Class

Public Class SaveAndCloseTests
  ''' <summary>
  ''' The save command is enabled only while the record has edits, and its header follows the Name
  ''' field. After saving, the edit is in table row 0 and the command is disabled again, so
  ''' executing it shows a no-changes message. A view opened without write permission hides the
  ''' command and leaves it out of the menu.
  ''' </summary>
  <Fact>
  Public Sub SaveCommandWritesTheEditedRecordAndFollowsCanWrite()
    Dim c As New Client
    Dim view = c.Open(0)
    Assert.False(view.SaveCommand.IsEnabled)
    view("Name").EmployField.FieldValue.Value = "Anna"
    Assert.True(view.SaveCommand.IsEnabled)
    Assert.Equal("Save Anna", view.SaveCommand.Header)
    view.SaveCommand.Execute(Nothing)
    Assert.Equal("Anna", CStr(c.Host.Person.DataNode.Table.Rows(0)("Name")))
    Assert.False(view.SaveCommand.IsEnabled)
    view.SaveCommand.Execute(Nothing)
    Assert.Contains("The record has no changes to save.", TestMessageWindow.Shown.Single())
    c.Host.Person.WritePermission = False
    Dim readOnlyView = c.Open(1)
    Assert.False(readOnlyView.SaveCommand.IsVisible)
    Assert.DoesNotContain(readOnlyView.SaveCommand, readOnlyView.ContextMenuItems)
  End Sub

  ''' <summary>
  ''' Save checks not-nullable fields before permissions: the empty Name is reported as "Person -
  ''' Name" even though the node cannot be written. Then come node write permission and field write
  ''' permission. Another reader then stores the same value, so after reloading the view's edit
  ''' changes nothing, and the next save finds no edits at all.
  ''' </summary>
  <Fact>
  Public Sub SaveChecksRunInTheirOrderAndCheckSaveWritesNothing()
    Dim c As New Client
    Dim h = c.Host, view = c.Open(0)
    Dim name = view("Name").EmployField.FieldValue
    h.Name.DataField.DataProperties.IsNullable = False
    h.Person.WritePermission = False
    name.Value = ""
    Assert.Equal("Person - Name", Assert.Throws(Of NotNullableFieldsException)(Sub() view.Save()).NotNullableFields.Single())
    name.Value = "Anna"
    Assert.Throws(Of PermissionException)(Sub() view.Save())
    h.Person.WritePermission = True
    h.Name.WritePermission = False
    Assert.Throws(Of PermissionException)(Sub() view.Save())
    h.Name.WritePermission = True
    Dim other = EmployReader.ReadEmployRow(h.Person, view.EmployRow.M4ID)
    other.Fields(0).FieldValue.Value = "Anna"
    other.Save()
    Assert.Throws(Of NoEditedFieldsAfterReloadingException)(Sub() view.Save())
    Assert.Throws(Of NoEditedFieldsException)(Sub() view.Save())
    ' A validation that blocks saving makes CheckSave throw. Once the value passes, CheckSave
    ' still leaves the stored phone at 0301 and the row edited, because it only checks.
    h.Phone.ValidationRule = Function(value) CStr(value) <> "bad"
    h.Phone.ValidationBlocksSaving = True
    Dim phone = view("Phone").EmployField.FieldValue
    phone.Value = "bad"
    Assert.Throws(Of ValidationException)(Sub() view.CheckSave())
    phone.Value = "0309"
    view.CheckSave()
    Assert.Equal("0301", CStr(h.Person.DataNode.Table.Rows(0)("Phone")))
    Assert.True(view.EmployRow.IsEmployEdited)
  End Sub

  ''' <summary>
  ''' A new record without edits is refused unless WriteEmptyRecords allows it; saving it then takes
  ''' the Person table from three rows to four. A new Address child must meet its own not-null rule,
  ''' and its stored row carries the parent's M4ID in ParentM4ID.
  ''' </summary>
  <Fact>
  Public Sub SaveWritesANewRecordEmptyOnlyWhereAllowedAndItsChildRows()
    Dim h = New Client().Host
    Dim view As New EmployView(h.Root, New EmployRow(Nothing, h.Person), Nothing, h.Commons)
    Assert.Throws(Of NoEditedFieldsException)(Sub() view.Save())
    h.Person.WriteEmptyRecords = True
    Assert.True(view.CanWrite)
    view.Save()
    Assert.Equal(4, h.Person.DataNode.Table.Rows.Count)
    h.Street.DataField.DataProperties.IsNullable = False
    Dim address = view.AddChildRow(h.Address)
    Assert.Equal("Address - Street", Assert.Throws(Of NotNullableFieldsException)(Sub() view.Save()).NotNullableFields.Single())
    address("Street").EmployField.FieldValue.Value = "Main"
    view.Save()
    Dim stored = h.Address.DataNode.Table.Rows(0)
    Assert.Equal("Main", CStr(stored("Street")))
    Assert.Equal(view.EmployRow.M4ID, CType(stored("ParentM4ID"), Guid))
  End Sub

  ''' <summary>
  ''' Opening a record takes a lock under its M4ID. A validation that blocks closing makes
  ''' CheckClose throw, and the close command instead shows "The record is not valid." and leaves
  ''' the view under the result view. A validation that blocks only saving does not stop closing,
  ''' which removes the view and releases the lock.
  ''' </summary>
  <Fact>
  Public Sub CloseCommandClosesTheRowAndLeavesItsParentUnlessAValidationBlocksClosing()
    Dim c As New Client
    Dim h = c.Host, view = c.Open(0)
    Dim locks = M4App.OpenLockAdapter.Locks
    Assert.True(locks.ContainsKey(view.EmployRow.M4ID))
    h.Phone.ValidationRule = Function(value) CStr(value) <> "bad"
    h.Phone.ValidationBlocksClosing = True
    view("Phone").EmployField.FieldValue.Value = "bad"
    Assert.Throws(Of ValidationException)(Sub() view.CheckClose())
    view.CloseCommand.Execute(Nothing)
    Assert.Contains("The record is not valid.", TestMessageWindow.Shown.Single())
    Assert.Same(c.Results, view.Parent)
    h.Phone.ValidationBlocksClosing = False
    h.Phone.ValidationBlocksSaving = True
    view.CloseCommand.Execute(Nothing)
    Assert.Null(view.Parent)
    Assert.Empty(c.Results.ChildItems)
    Assert.False(locks.ContainsKey(view.EmployRow.M4ID))
  End Sub
End Class

Public Class EmployRowViewTests
  ''' <summary>
  ''' Rows without a name of their own are numbered per node in the order they are made, giving
  ''' Person 1 and Person 2. Once Name is set, the header and the close and delete command headers
  ''' all follow it.
  ''' </summary>
  <Fact>
  Public Sub RowWithoutItsOwnNameGetsAnIndexedHeaderThatFollowsTheRow()
    Dim h As New Host
    Dim first As New EmployView(h.Root, New EmployRow(Nothing, h.Person), Nothing, h.Commons)
    Dim second As New EmployView(h.Root, New EmployRow(Nothing, h.Person), Nothing, h.Commons)
    Assert.Equal("Person 1|Person 2", first.Header & "|" & second.Header)
    first.AddCloseCommand()
    first.AddDeleteCommand(Sub(view) Return)
    first("Name").EmployField.FieldValue.Value = "Zed"
    Assert.Equal("Zed|Close Zed|Delete Zed", String.Join("|", first.Header, first.CloseCommand.Header, first.DeleteCommand.Header))
  End Sub

  ''' <summary>
  ''' The rule fails only for 0302, so record 1 gets the red icon while Ann's stays plain. Amber
  ''' marks edits and Red a failed validation: 0309 gives ItemAmberIcon and 0302 gives
  ''' ItemAmberRedIcon. The two popup commands are enabled by the same two states. A new Address
  ''' child uses Item12Icon, and Item12AmberIcon once edited.
  ''' </summary>
  <Fact>
  Public Sub IconFollowsTheEditedAndValidationState()
    Dim c As New Client
    c.Host.Phone.ValidationRule = Function(value) CStr(value) <> "0302"
    Dim ann = c.Open(0)
    Assert.Equal("ItemIcon", ann.Icon)
    Assert.Equal("ItemRedIcon", c.Open(1).Icon)
    Dim phone = ann("Phone").EmployField.FieldValue
    phone.Value = "0309"
    Assert.Equal("ItemAmberIcon", ann.Icon)
    Assert.True(ann.OpenEditedFieldsCommand.IsEnabled)
    Assert.False(ann.OpenValidationResultsCommand.IsEnabled)
    phone.Value = "0302"
    Assert.Equal("ItemAmberRedIcon", ann.Icon)
    Assert.True(ann.OpenValidationResultsCommand.IsEnabled)
    Dim address = ann.AddChildRow(c.Host.Address)
    Assert.Equal("Item12Icon", address.Icon)
    address("Street").EmployField.FieldValue.Value = "Main"
    Assert.Equal("Item12AmberIcon", address.Icon)
  End Sub

  ''' <summary>
  ''' With one child node, the Address rows hang straight under the record view. After the Note node
  ''' is added, each node gets a folder view headed by its plural header, and the rows hang under
  ''' their folder. Denying read on Street leaves only the Notes folder.
  ''' </summary>
  <Fact>
  Public Sub OneChildKindHangsDirectlyAndSeveralGetAFolderPerNode()
    Dim c As New Client
    c.StoreChildren(0, c.Host.Address, "Main", "Side")
    Dim direct = c.Open(0)
    Assert.Equal(2, direct.ChildEmployRows("Address").Count)
    Assert.Same(direct, direct.ChildEmployRows("Address")(1).Parent)
    c.StoreChildren(0, c.AddNoteNode(), "Call back")
    Dim folders = c.Open(0)
    Assert.Equal("Addresses|Notes", String.Join("|", folders.ChildItems.Select(Function(view) view.Header)))
    Assert.IsType(Of EmployFolderView)(folders.ChildItems(0))
    Assert.Same(folders.ChildItems(0), folders.ChildEmployRows("Address")(1).Parent)
    c.Host.Street.ReadPermission = False
    Assert.Equal("Notes", c.Open(0).ChildItems.Single().Header)
  End Sub

  ''' <summary>
  ''' NewCommand is keyed by the child node's AccessKey. Executing it makes a child row of Ann's
  ''' row, selects it, passes it to the AddEmploy callback, and marks Ann's row as edited.
  ''' </summary>
  <Fact>
  Public Sub AddCommandsMakeAndSelectAChildRowWhereTheRowMayAddIt()
    Dim c As New Client
    Dim h = c.Host, ann = c.Open(0)
    ann.AddNewChildCommands()
    Dim command = ann.NewCommand("Address")
    Assert.Equal("Add new Address", command.Header)
    Assert.Contains(command, ann.ContextMenuItems)
    command.Execute(Nothing)
    Dim child = ann.SelectedChildRow("Address")
    Assert.Same(child, c.Added.Single())
    Assert.Same(child, ann.ChildEmployRows("Address").Single())
    Assert.Same(ann.EmployRow, child.EmployRow.ParentRow)
    Assert.True(ann.EmployRow.IsEmployEdited)

    ' The new row of a child root node hangs under a folder headed by that node's plural header.
    h.Person.ChildRootNodes.Add(New AccessRootNode With {.AccessKey = "Org", .Header = "Organisations", .SingularHeader = "Organisation"})
    Dim bob = c.Open(1)
    bob.AddNewChildCommands()
    bob.NewCommand("Org").Execute(Nothing)
    Assert.Equal("Organisations", bob.SelectedChildRow("Org").Parent.Header)

    ' Each call opens a fresh view of record 2, so its add commands follow the permissions set
    ' just before. No Address command appears in three cases: without add permission on Address,
    ' without write permission on Person, or when Address is a root node type whose root node has
    ' HasParentIsChildNodeChildren.
    Dim offersAddress = Function()
                          Dim view = c.Open(2)
                          view.AddNewChildCommands()
                          Return view.NewCommands.ContainsKey("Address")
                        End Function
    h.Address.AddPermission = False
    Assert.False(offersAddress())
    h.Address.AddPermission = True
    h.Person.WritePermission = False
    Assert.False(offersAddress())
    h.Person.WritePermission = True
    h.Address.IsAccessRootNodeType = True
    h.Address.AccessRootNode = New AccessRootNode With {.HasParentIsChildNodeChildren = True}
    Assert.False(offersAddress())
  End Sub

  ''' <summary>
  ''' The edited-fields popup lists one entry per edited row: the record under its header Anna, and
  ''' the new child under Address, each with its edited fields. The validation popup shows the
  ''' failed rule's message.
  ''' </summary>
  <Fact>
  Public Sub PopupsListTheEditedFieldsAndTheValidationResults()
    Dim c As New Client
    c.Host.Street.ValidationRule = Function(value) CStr(value) <> "bad"
    c.Host.Street.ValidationMessage = "No bad streets."
    Dim ann = c.Open(0)
    ann("Name").EmployField.FieldValue.Value = "Anna"
    ann.AddChildRow(c.Host.Address)("Street").EmployField.FieldValue.Value = "bad"
    ann.OpenEditedFieldsCommand.Execute(Nothing)
    Assert.True(ann.EditedFieldsPopUpIsOpen)
    Assert.Equal("Anna: Name|Address: Street", String.Join("|", ann.EditedFieldsNodes.Select(Function(node) node.Header & ": " & String.Join(",", node.Fields.Select(Function(field) field.AccessField.Header)))))
    ann.OpenValidationResultsCommand.Execute(Nothing)
    Assert.True(ann.ValidationResultsPopUpIsOpen)
    Assert.Equal("No bad streets.", ann.ValidationResults.Single().Message)
  End Sub
End Class

Public Class DeleteTests
  ''' <summary>
  ''' Deleting Ann removes her row and her stored Address row from the store, and her view from the
  ''' result view, leaving Bob and Cid.
  ''' </summary>
  <Fact>
  Public Sub DeleteCommandRemovesTheRecordFromTheStoreAndItsView()
    Dim c As New Client
    c.StoreChildren(0, c.Host.Address, "Main")
    Dim ann = c.Open(0)
    Assert.True(ann.DeleteCommand.IsEnabled)
    ann.DeleteCommand.Execute(Nothing)
    Assert.Equal("Bob|Cid", String.Join("|", c.Host.Person.DataNode.Table.Rows.Cast(Of DataRow).Select(Function(row) CStr(row("Name")))))
    Assert.Empty(c.Host.Address.DataNode.Table.Rows)
    Assert.Empty(c.Results.ChildItems)
  End Sub

  ''' <summary>
  ''' A Contact table in the same store whose Person field holds Ann's M4ID counts as a reference to
  ''' her. Delete checks permission first, then references (reporting the referencing row), then
  ''' validations that block deleting. CheckDelete only runs these checks, so three rows remain and
  ''' the view stays. A new record's delete command is enabled only after the record is saved.
  ''' </summary>
  <Fact>
  Public Sub DeleteChecksPermissionThenReferencesThenValidationAndCheckDeleteDeletesNothing()
    Dim c As New Client
    Dim h = c.Host, ann = c.Open(0)
    Dim contact As New AccessNode With {.DataNode = New DataNode("Contact", h.Store)}
    contact.AddField("Person", "Person", DataType.M4AutoGuid)
    Dim reference = contact.DataNode.Table.Rows.Add(Guid.NewGuid(), DBNull.Value, ann.EmployRow.M4ID)
    h.Person.DeletePermission = False
    Assert.Throws(Of PermissionException)(Sub() ann.Delete())
    ' A view opened without delete permission hides its delete command.
    Assert.False(c.Open(1).DeleteCommand.IsVisible)
    h.Person.DeletePermission = True
    Assert.Same(reference, Assert.Throws(Of ReferenceException)(Sub() ann.Delete()).ReferenceData.References.Single())
    contact.DataNode.Table.Rows.Remove(reference)
    h.Phone.ValidationRule = Function(value) False
    h.Phone.ValidationBlocksDeleting = True
    Assert.Throws(Of ValidationException)(Sub() ann.CheckDelete())
    h.Phone.ValidationBlocksDeleting = False
    ann.CheckDelete()
    Assert.Equal(3, h.Person.DataNode.Table.Rows.Count)
    Assert.Same(c.Results, ann.Parent)

    Dim fresh As New EmployView(h.Root, New EmployRow(Nothing, h.Person), Nothing, h.Commons)
    fresh.AddDeleteCommand(Sub(view) Return)
    Assert.False(fresh.DeleteCommand.IsEnabled)
    fresh("Name").EmployField.FieldValue.Value = "Dan"
    fresh.Save()
    Assert.True(fresh.DeleteCommand.IsEnabled)
  End Sub

  ''' <summary>
  ''' Deleting one of two Address rows leaves the other in the folder, in the parent row's first
  ''' child node and in the store. Deleting the only Note closes the Notes folder, leaving Addresses
  ''' as the only child.
  ''' </summary>
  <Fact>
  Public Sub DeletingAChildRowRemovesItsViewAndClosesAFolderLeftEmpty()
    Dim c As New Client
    Dim note = c.AddNoteNode()
    c.StoreChildren(0, c.Host.Address, "Main", "Side")
    c.StoreChildren(0, note, "Call back")
    Dim ann = c.Open(0)
    Dim addresses = ann.ChildItems(0)
    ann.ChildEmployRows("Address")(0).Delete()
    Assert.Equal("Side", ann.ChildEmployRows("Address").Single()("Street").EmployField.FieldValue.ValueString)
    Assert.Single(addresses.ChildItems)
    Assert.Single(ann.EmployRow.ChildNodes(0).Rows)
    Assert.Single(c.Host.Address.DataNode.Table.Rows)
    ann.ChildEmployRows("Note")(0).Delete()
    Assert.Same(addresses, ann.ChildItems.Single())
  End Sub
End Class
