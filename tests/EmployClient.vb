Imports M4.ApplicationModel
Imports M4.DataAdapter
Imports M4.EmployModel
Imports M4ComponentsView.EmployElements
Imports M4View.Client

''' <summary>
''' The client program's part for the record tests: the host's three persons listed by a search,
''' and callbacks that open, save, close and add record views as the program does.
''' </summary>
Public Class Client
  Public ReadOnly Host As Host = New Host().Store3()
  Public ReadOnly Opened As New List(Of EmployView)
  Public ReadOnly Added As New List(Of ComponentView)
  Public Search As Search
  Public ReadOnly Results As SearchResultView

  Public Sub New(Optional oneByOne As Boolean = False)
    Dim commons = Host.Commons
    Host.Person.OneByOneSearch = oneByOne
    commons.ReadEmploy = AddressOf ReadEmploy
    commons.SaveEmploy = Sub(view) view.Save()
    commons.AddEmploy = Sub(parent, added) Me.Added.Add(added)
    commons.CloseEmploy = Function(view)
                            view.CheckClose()
                            view.Close()
                            Return True
                          End Function
    Dim searchView As New SearchView(Host.Person, commons)
    AddHandler searchView.EmployListOpened, Sub(opened) Search = opened
    searchView.OpenEmployList()
    Results = New SearchResultView(Host.Root, searchView, Search, commons)
  End Sub

  Private Sub ReadEmploy(resultRow As DataRow, search As Search, parentView As ComponentView)
    Dim view As New EmployView(parentView, EmployReader.ReadEmployRow(Host.Person, CType(resultRow("M4ID"), Guid)), search, Host.Commons)
    view.AddOpenNextCommand()
    view.AddSearchNextCommand()
    view.AddSaveCommand()
    view.AddCloseCommand()
    view.AddDeleteCommand(Sub(rowView) CType(rowView, EmployRowView).Delete())
    Opened.Add(view)
  End Sub

  ''' <summary>
  ''' Opens the listed record at this index, as a double click in the result list does.
  ''' </summary>
  Public Function Open(index As Integer) As EmployView
    ReadEmploy(Search.Result.Rows(index), Search, Results)
    Return Opened.Last()
  End Function

  ''' <summary>
  ''' Stores child rows of this node under the listed record at this index, one per value of its
  ''' first field.
  ''' </summary>
  Public Sub StoreChildren(index As Integer, node As AccessNode, ParamArray values As String())
    Dim row = EmployReader.ReadEmployRow(Host.Person, CType(Search.Result.Rows(index)("M4ID"), Guid))
    For Each value In values
      Dim child As New EmployRow(row, node)
      child.Fields(0).FieldValue.Value = value
    Next
    row.Save()
  End Sub

  ''' <summary>
  ''' A second child node of Person, with one text field.
  ''' </summary>
  Public Function AddNoteNode() As AccessNode
    Dim note As New AccessNode With {.AccessKey = "Note", .Header = "Notes", .SingularHeader = "Note"}
    note.DataNode = New DataNode("Note", Host.Store)
    note.AddField("Text", "Text", DataType.String)
    Host.Person.ChildNodes.Add(note)
    Return note
  End Function
End Class
