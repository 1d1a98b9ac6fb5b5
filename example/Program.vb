Imports M4
Imports M4.ApplicationModel
Imports M4.DataAdapter
Imports M4.EmployModel
Imports M4ComponentsView.EmployComponents
Imports M4ComponentsView.EmployElements
Imports M4View.Client
Imports M4View.Messaging

''' <summary>
''' The host's part of the record screens, on the console: an access model in the stand-in's store,
''' ComponentCommons with its callbacks, and the views opened as a user would open them. The
''' library's questions are asked by the stand-in's MessageView on the console.
''' </summary>
Module Program
  Private ReadOnly Store As New DBAdapter
  Private ReadOnly Person As New AccessModelNode With {.AccessKey = "Person", .Header = "Persons", .SingularHeader = "Person"}
  Private ReadOnly Address As New AccessNode With {.AccessKey = "Address", .Header = "Addresses", .SingularHeader = "Address"}
  Private ReadOnly Commons As New ComponentCommons
  Private ReadOnly Root As New ComponentView(Nothing)
  Private ResultList As SearchResultView

  Sub Main()
    BuildModel()
    StorePerson("Ann Miller", "030 1111", #1980-04-12#, Nothing)
    StorePerson("Bob Miller", "030 2222", #1975-09-30#, "Main Street 1")
    StorePerson("Cid Stone", "030 3333", #1990-01-05#, Nothing)

    M4App.ClientAppModel = New ClientAppModel
    Commons.ReadEmploy = AddressOf ReadEmploy
    Commons.SaveEmploy = AddressOf SaveEmploy
    Commons.CloseEmploy = AddressOf CloseEmploy
    Commons.CloseChildren = AddressOf CloseChildren
    ' The library calls AddEmploy after it has added a child row view: a console shows nothing.
    Commons.AddEmploy = Sub(parentView, addedView)
                        End Sub

    Dim searchView As New SearchView(Person, Commons)
    AddHandler searchView.EmployListOpened, Sub(search) ResultList = New SearchResultView(Root, searchView, search, Commons)
    searchView.SearchParameterViews(0).SearchParameterField.ParameterValue = "miller"
    searchView.OpenEmployList()
    Console.WriteLine("Search Name contains ""miller"": " & ResultList.Search.Result.Rows.Count & " results")

    ' The user picks the first row of the list.
    ResultList.SelectedIndex = 0
    ResultList.SelectedItem = ResultList.ResultView(0)
    Commons.ReadEmploy(ResultList.SelectedItem.Row, ResultList.Search, ResultList)
    Dim first = CType(ResultList.ChildItems(0), EmployView)
    Console.WriteLine("Opened: " & first.Header)

    first("Phone").EmployField.FieldValue.Value = "030 9999"
    first.SaveCommand.Execute(Nothing)
    Dim stored = EmployReader.ReadEmployRow(Person, first.EmployRow.M4ID)
    Console.WriteLine("Saved phone of " & stored.Header & ", read back from the store: " & CStr(stored.Fields(1).FieldValue.Value))

    first.OpenNextCommand.Execute(Nothing)
    Dim nextView = CType(ResultList.ChildItems(1), EmployView)
    Console.WriteLine("Opened next: " & nextView.Header & ", born " & nextView("Born").DateValue.Value.ToString("yyyy-MM-dd"))

    Console.WriteLine("Views:")
    PrintHeaders(Root, 1)

    ResultList.CloseCommand.Execute(Nothing)
    ' An answer read from a pipe is not echoed: end the question's line.
    If Console.IsInputRedirected Then Console.WriteLine()
    Console.WriteLine("Views left open: " & Root.ChildItems.Count)
  End Sub

  Private Sub BuildModel()
    Person.DataNode = New DataNode("Person", Store)
    Address.DataNode = New DataNode("Address", Store)
    Dim name = Person.AddField("Name", "Name", DataType.String)
    Person.AddField("Phone", "Phone", DataType.String).IsPhoneSearchNumber = True
    Person.AddField("Born", "Born", DataType.DateTime)
    Person.HeaderField = name
    Address.HeaderField = Address.AddField("Street", "Street", DataType.String)
    Person.ChildNodes.Add(Address)
    Person.SearchReaderObject = New SearchReader
    Person.SearchParameters.Add(New SearchParameterField(Person) With {.Header = "Name", .ParameterDataField = name.DataField, .ComparisonType = ComparisonType.Contains})
  End Sub

  Private Sub StorePerson(name As String, phone As String, born As Date, street As String)
    Dim row As New EmployRow(Nothing, Person)
    row.Fields(0).FieldValue.Value = name
    row.Fields(1).FieldValue.Value = phone
    row.Fields(2).FieldValue.Value = born
    If street IsNot Nothing Then
      Dim home As New EmployRow(row, Address)
      home.Fields(0).FieldValue.Value = street
    End If
    row.Save()
  End Sub

  ''' <summary>
  ''' Opens the stored record of a result row as an EmployView under the result list.
  ''' </summary>
  Private Sub ReadEmploy(resultRow As DataRow, search As Search, parentView As ComponentView)
    Dim employRow = EmployReader.ReadEmployRow(search.AccessModelNode, Store.ConvertToGuid(resultRow("M4ID")))
    Dim view As New EmployView(parentView, employRow, search, Commons)
    view.AddOpenNextCommand()
    view.AddSaveCommand()
    view.AddCloseCommand()
    view.IsSelected = True
  End Sub

  Private Sub SaveEmploy(employView As EmployView)
    employView.Save()
  End Sub

  ''' <summary>
  ''' Asks before unsaved changes are dropped; True when the view was closed.
  ''' </summary>
  Private Function CloseEmploy(employView As EmployView) As Boolean
    employView.CheckClose()
    If employView.EmployRow.IsEmployEdited AndAlso MessageView.Show(Tools.Resources.GetString("QustCloseObject", "[Object]", employView.Header), MessageButtons.YesNo) = MessageResult.No Then Return False
    employView.Close()
    Return True
  End Function

  Private Sub CloseChildren(parentView As ComponentView)
    ResultList.CloseCloseSearchResults(parentView)
  End Sub

  Private Sub PrintHeaders(view As ComponentView, depth As Integer)
    For Each child In view.ChildItems
      Console.WriteLine(New String(" "c, 2 * depth) & child.Header)
      PrintHeaders(child, depth + 1)
    Next
  End Sub
End Module
