Imports System.IO
Imports M4
Imports M4.ApplicationModel
Imports M4.EmployModel
Imports M4.Exceptions
Imports M4ComponentsView.EmployElements
Imports M4View.Client
Imports M4View.Messaging

Public Class SearchViewTests
  ''' <summary>
  ''' Each test gets its own Host holding Ann 0301, Bob 0302 and Cid 0303.
  ''' </summary>
  Private ReadOnly Host As Host = New Host().Store3()
  Private Opened As Search

  Private Function NewView() As SearchView
    Dim view As New SearchView(Host.Person, Host.Commons)
    ' Keeps the search passed with EmployListOpened. It stays Nothing when no list opens.
    AddHandler view.EmployListOpened, Sub(search) Opened = search
    Return view
  End Function

  Private Function Names() As String
    ' Joins the Name column of the result rows in their order, for example "Ann,Cid".
    Return String.Join(",", Opened.Result.Rows.Cast(Of DataRow).Select(Function(row) CStr(row("Name"))))
  End Function

  Private Function AddParameter(field As AccessField, value As Object) As SearchParameterField
    ' Added after the default Name parameter, so it sits at index 1.
    Dim parameter As New SearchParameterField(Host.Person) With {.ParameterDataField = field.DataField, .ParameterValue = value}
    Host.Person.SearchParameters.Add(parameter)
    Return parameter
  End Function

  <Fact>
  Public Sub OpenEmployListFindsTheOneMatchingRecord()
    ' A hidden parameter gets no parameter view, but its value is still applied. Only Bob matches
    ' both "bob" (case differs) and 0302.
    AddParameter(Host.Phone, "0302").IsVisible = False
    Dim view = NewView()
    Assert.Single(view.SearchParameterViews)
    view.SearchParameterViews(0).SearchParameterField.ParameterValue = "bob"
    view.OpenEmployList()
    Assert.False(view.NoRecordsFound)
    Assert.Equal(1, Opened.Result.Rows.Count)
    Assert.Equal("0302", CStr(Opened.Result.Rows(0)("Phone")))
    ' The value typed into the view does not reach the node's own parameter, which stays empty.
    Assert.Null(Host.Person.SearchParameters(0).ParameterValue)
  End Sub

  <Fact>
  Public Sub ResetOnSearchValuesAreReadThenClearedAndNoRecordsFoundIsSet()
    ' With OR, name "ann" or phone 0303 finds Ann and Cid. ResetOnSearch then clears the phone
    ' value, while the name value stays.
    AddParameter(Host.Phone, "0303").ResetOnSearch = True
    Host.Person.UseOrForSearchParameters = True
    Dim view = NewView()
    view.SearchParameters(0).ParameterValue = "ann"
    view.OpenEmployList()
    Assert.Equal("Ann,Cid", Names())
    Assert.Null(view.SearchParameters(1).ParameterValue)
    Assert.Equal("ann", CStr(view.SearchParameters(0).ParameterValue))
    ' With the phone cleared, "zed" alone finds nothing and sets NoRecordsFound. The next search
    ' that finds a row clears it again.
    view.SearchParameters(0).ParameterValue = "zed"
    view.OpenEmployList()
    Assert.True(view.NoRecordsFound)
    view.SearchParameters(0).ParameterValue = "bob"
    view.OpenEmployList()
    Assert.False(view.NoRecordsFound)
  End Sub

  <Fact>
  Public Sub WillOpenEmployListCancelsBeforeTheMissingReaderThrows()
    Dim view = NewView()
    Dim cancel = True
    ' The handler takes its flag ByRef. True stops the open before the missing reader is used, so
    ' nothing opens and nothing throws. With False, opening throws StandardException.
    AddHandler view.WillOpenEmployList, Sub(ByRef c As Boolean) c = cancel
    Host.Person.SearchReaderObject = Nothing
    view.OpenEmployList()
    Assert.Null(Opened)
    cancel = False
    Assert.Throws(Of StandardException)(Sub() view.OpenEmployList())
  End Sub

  <Fact>
  Public Sub ResetClearsEditableValuesOnly()
    ' Reset clears the editable name but keeps the non-editable phone value, and also clears
    ' NoRecordsFound.
    AddParameter(Host.Phone, "0302").IsEditable = False
    Dim view = NewView()
    view.SearchParameters(0).ParameterValue = "zed"
    view.OpenEmployList()
    view.Reset()
    Assert.Null(view.SearchParameters(0).ParameterValue)
    Assert.Equal("0302", CStr(view.SearchParameters(1).ParameterValue))
    Assert.False(view.NoRecordsFound)
  End Sub

  <Fact>
  Public Sub OnExportWritesTheMatchingRowsAndShowsAFailure()
    Dim path = IO.Path.GetTempFileName()
    Host.Person.ExportAdapterObject = New ExportAdapter(path)
    Dim view = NewView()
    view.SearchParameters(0).ParameterValue = "zed"
    ' A search with no match writes only the header line and sets NoRecordsFound. Bob's Born
    ' column is empty because Store3 never sets it.
    view.OnExport()
    Assert.True(view.NoRecordsFound)
    Assert.Equal({"Name,Phone,Born"}, File.ReadAllLines(path))
    view.SearchParameters(0).ParameterValue = "bob"
    view.OnExport()
    Assert.False(view.NoRecordsFound)
    Assert.Equal({"Name,Phone,Born", "Bob,0302,"}, File.ReadAllLines(path))
    File.Delete(path)
    ' The path lies under a file, so the folder cannot exist. The export fails, and the failure is
    ' shown as one message instead of being thrown.
    Host.Person.ExportAdapterObject = New ExportAdapter(IO.Path.Combine(path, "missing", "export.csv"))
    view.OnExport()
    Assert.StartsWith("The export failed:", TestMessageWindow.Shown.Single())
  End Sub

  <Fact>
  Public Sub AnIncomingCallSearchesThePhoneFieldsButACallWithDataDoesNot()
    ' Two phone fields, so that OR shows: "b" is in Bob's name only.
    Host.Name.IsPhoneSearchNumber = True
    ' The adapter is enabled before the view is made, so the view reacts to its calls.
    M4App.ClientAppModel.ComponentModel.VoiceAdapter.ClassName = "M4.ConversationAdapter.TelephonyAdapter"
    Dim view = NewView()
    Dim adapter = M4App.ClientAppModel.ComponentModel.SelectedVoiceAdapter
    ' An outgoing call that carries call data opens no search.
    adapter.MakeCall(New ConversationAdapter.EmployCallData With {.Number = "0302"})
    Assert.Null(Opened)
    ' "30" occurs in every phone number, so all three persons are found. "b" occurs in no number,
    ' only in Bob's name.
    adapter.Ring("30")
    Assert.Equal("Ann,Bob,Cid", Names())
    adapter.Ring("b")
    Assert.Equal("Bob", Names())
  End Sub
End Class

Public Class SearchParameterViewTests
  <Fact>
  Public Sub ADateAndATimeGiveTheParameterValue()
    Dim host As New Host
    ' The parameter view splits a DateTime value into a date part and a time part.
    Dim parameter As New SearchParameterField(host.Person) With {.ParameterDataField = host.Born.DataField, .ParameterValue = #2020-05-06 14:30#}
    Dim view As New SearchParameterView(parameter, host.Commons)
    Assert.Equal(#2020-05-06#, view.DateValue.Value)
    Assert.Equal(New TimeSpan(14, 30, 0), view.TimeValue.Value)
    ' A new date replaces only the date part; its own 09:00 is ignored and 14:30 is kept. Clearing
    ' the time leaves midnight. With no date, a time alone gives no value.
    view.DateValue = #2021-01-02 09:00#
    Assert.Equal(#2021-01-02 14:30#, CDate(parameter.ParameterValue))
    view.TimeValue = Nothing
    Assert.Equal(#2021-01-02#, CDate(parameter.ParameterValue))
    view.DateValue = Nothing
    view.TimeValue = New TimeSpan(8, 0, 0)
    Assert.Null(parameter.ParameterValue)
  End Sub
End Class

Public Class SearchResultViewTests
  Private ReadOnly Host As Host = New Host().Store3()
  ''' <summary>
  ''' Each test searches with the default Name parameter over the three stored persons.
  ''' </summary>
  Private ReadOnly Search As New Search(Host.Person, Host.Person.SearchParameters)

  Private Function NewResultView() As SearchResultView
    ' The result is read again on every call, so each view shows the store's current rows.
    Host.Person.SearchReaderObject.ReadSearchResult(Search)
    Return New SearchResultView(Host.Root, Nothing, Search, Host.Commons)
  End Function

  <Fact>
  Public Sub HeaderCountsTheRowsAndToolTipNamesTheFilledParameters()
    ' A value of a single space counts as not filled. So the tooltip lists only "Name: bob" after
    ' the "Searched at" line.
    Host.Person.SearchParameters.Add(New SearchParameterField(Host.Person) With {.Header = "Phone", .ParameterDataField = Host.Phone.DataField, .ParameterValue = " "})
    Host.Person.SearchParameters(0).ParameterValue = "bob"
    Dim view = NewResultView()
    Assert.Equal("1 Persons found", view.Header)
    Dim lines = view.ToolTip.Split({vbNewLine}, StringSplitOptions.None)
    Assert.StartsWith("Searched at ", lines(0))
    Assert.Equal({"Name: bob"}, lines.Skip(1))
    ' Row height is 25 by default, and 64 once the header field's selection list has a result
    ' image header.
    Assert.Equal(25.0, view.RowHeight)
    Host.Name.SelectionList = New SelectionList With {.HasResultImageHeader = True}
    Assert.Equal(64.0, NewResultView().RowHeight)
    Assert.Throws(Of ArgumentNullException)(Function() New SearchResultView(Host.Root, Nothing, Nothing, Host.Commons))
  End Sub

  <Fact>
  Public Sub RefreshReadsAgain()
    Dim view = NewResultView()
    ' After a fourth row is saved, Refresh reads again: the header counts 4 and the selection
    ' returns to index 0.
    view.SelectedIndex = 2
    Dim row As New EmployRow(Nothing, Host.Person)
    row.Save()
    view.Refresh()
    Assert.Equal("4 Persons found", view.Header)
    Assert.Equal(0, view.SelectedIndex)
  End Sub

  <Fact>
  Public Sub ClosingAsksAndClosesOnlyWhenNoChildIsLeft()
    Dim view = NewResultView()
    Dim child As New ComponentView(view)
    Dim grandchild As New ComponentView(child)
    Dim leaveChild = False
    ' The CloseChildren callback decides whether the children are closed. The view closes itself
    ' only when no child is left.
    Host.Commons.CloseChildren = Sub(parent) If Not leaveChild Then view.CloseCloseSearchResults(parent)
    ' Answering No leaves the view, its child and its grandchild in place. The question names the
    ' view's header.
    TestMessageWindow.Answer = MessageResult.No
    view.CloseCommand.Execute(Nothing)
    Assert.Equal({"Close 3 Persons found?"}, TestMessageWindow.Shown)
    Assert.Contains(grandchild, child.ChildItems)
    TestMessageWindow.Answer = MessageResult.Yes
    ' With Yes but a callback that leaves the children, the view stays under the root.
    leaveChild = True
    view.CloseCommand.Execute(Nothing)
    Assert.Contains(view, Host.Root.ChildItems)
    leaveChild = False
    ' Once the callback closes the children, the view leaves the root along with them.
    view.CloseCommand.Execute(Nothing)
    Assert.Empty(view.ChildItems)
    Assert.Empty(Host.Root.ChildItems)
    ' Without a callback the close fails, and the exception is shown as a message that names
    ' OnCloseSearchResults.
    Host.Commons.CloseChildren = Nothing
    NewResultView().CloseCommand.Execute(Nothing)
    Assert.StartsWith("Exception in SearchResultView.OnCloseSearchResults", TestMessageWindow.Shown.Last())
  End Sub
End Class
