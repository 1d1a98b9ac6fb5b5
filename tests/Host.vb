Imports M4
Imports M4.ApplicationModel
Imports M4.DataAdapter
Imports M4.EmployModel
Imports M4ComponentsView.EmployComponents
Imports M4ComponentsView.EmployElements
Imports M4View.Client
Imports M4View.Messaging

' The tests share the stand-in's static state (message window, client app model).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's part, as a client program does it: a small access model in the stand-in's store and
''' ComponentCommons with its callbacks.
''' </summary>
Public Class Host
  ''' <summary>
  ''' Both data nodes made in the constructor use this one store, so Person and Address rows live
  ''' together.
  ''' </summary>
  Public ReadOnly Store As New DBAdapter
  Public ReadOnly Person As New AccessModelNode With {.AccessKey = "Person", .Header = "Persons", .SingularHeader = "Person"}
  Public ReadOnly Address As New AccessNode With {.AccessKey = "Address", .Header = "Addresses", .SingularHeader = "Address"}
  ''' <summary>
  ''' Set in the constructor. Store3 writes row fields 0 and 1 as name and phone, which matches the
  ''' order in which Name and then Phone are added.
  ''' </summary>
  Public ReadOnly Name, Phone, Born, Street As AccessField
  Public ReadOnly Commons As New ComponentCommons
  Public ReadOnly Root As New ComponentView(Nothing)
  ''' <summary>
  ''' Collects the M4ID of each result row that ReadEmploy is called for.
  ''' </summary>
  Public ReadOnly Read As New List(Of Guid)

  Public Sub New()
    Person.DataNode = New DataNode("Person", Store)
    Address.DataNode = New DataNode("Address", Store)
    Name = Person.AddField("Name", "Name", DataType.String)
    Phone = Person.AddField("Phone", "Phone", DataType.String)
    Born = Person.AddField("Born", "Born", DataType.DateTime)
    Street = Address.AddField("Street", "Street", DataType.String)
    Person.HeaderField = Name
    ' Phone is the field searched for an incoming call's number. SearchTests also marks Name.
    Phone.IsPhoneSearchNumber = True
    Person.ChildNodes.Add(Address)
    Person.SearchReaderObject = New SearchReader
    ' The one default search parameter, on Name. The search tests reach it as parameter 0.
    Person.SearchParameters.Add(New SearchParameterField(Person) With {.Header = "Name", .ParameterDataField = Name.DataField})
    Commons.ReadEmploy = AddressOf ReadEmploy
    ' Each new Host replaces the client app model and reinstalls the message window, which resets
    ' the static state that tests share.
    M4App.ClientAppModel = New ClientAppModel
    TestMessageWindow.Install()
  End Sub

  ''' <summary>
  ''' Saves three persons (Ann 0301, Bob 0302, Cid 0303) and returns the host, so the call can be
  ''' chained after New.
  ''' </summary>
  Public Function Store3() As Host
    For Each values In {({"Ann", "0301"}), ({"Bob", "0302"}), ({"Cid", "0303"})}
      Dim row As New EmployRow(Nothing, Person)
      row.Fields(0).FieldValue.Value = values(0)
      row.Fields(1).FieldValue.Value = values(1)
      row.Save()
    Next
    Return Me
  End Function

  ''' <summary>
  ''' Callback given to Commons.ReadEmploy. It only records the result row's id.
  ''' </summary>
  Private Sub ReadEmploy(resultRow As DataRow, search As Search, parentView As ComponentView)
    Read.Add(CType(resultRow("M4ID"), Guid))
  End Sub
End Class

''' <summary>
''' A message window that records what it is shown and gives the answer set beforehand.
''' </summary>
Public Class TestMessageWindow
  Implements IMessageWindow
  Public Shared ReadOnly Shown As New List(Of String)
  Public Shared Answer As MessageResult

  ''' <summary>
  ''' Clears the recorded messages, makes Yes the default answer, and registers this type as the
  ''' window that MessageView creates.
  ''' </summary>
  Public Shared Sub Install()
    Shown.Clear()
    Answer = MessageResult.Yes
    MessageView.ImplementationTypeWindow = GetType(TestMessageWindow)
  End Sub

  Public Function ShowMessage(title As String, message As String, buttons As MessageButtons, severity As MessageSeverity, exception As Exception) As MessageResult Implements IMessageWindow.ShowMessage
    Shown.Add(message)
    ' An OK-only message always answers OK; any other buttons get the preset Answer.
    Return If(buttons = MessageButtons.OK, MessageResult.OK, Answer)
  End Function
End Class
