Imports System.Globalization
Imports System.IO
Imports M4
Imports M4.ApplicationModel
Imports M4.ConversationAdapter
Imports M4.DataAdapter
Imports M4.EmployModel
Imports M4.Types
Imports M4ComponentsView.EmployElements
Imports M4ComponentsView.VoiceAdapter
Imports M4View.Messaging

''' <summary>
''' Tests for the field views of one opened record. Each test builds a new Client, changes the field
''' view or the stored value, and checks the other side.
''' </summary>
Public Class EmployFieldViewTests
  <Fact>
  Public Sub ResetCommandRestoresTheStoredValueAndWritePermissionDecidesReadOnly()
    Dim c As New Client
    ' Only Phone loses write permission, so the test can compare a writable field (Name) with a
    ' read-only one (Phone) in the same record.
    c.Host.Phone.WritePermission = False
    Dim ann = c.Open(0)
    Dim name = ann("Name")
    ' Open(0) gives the record stored as "Ann". Editing it to "Anna" and then resetting must bring
    ' back the stored value and leave the row not marked as edited.
    name.EmployField.FieldValue.Value = "Anna"
    name.ResetCommand.Execute(Nothing)
    Assert.Equal("Ann", CStr(name.EmployField.FieldValue.Value))
    Assert.False(ann.EmployRow.IsEmployEdited)
    Assert.False(name.IsReadOnly)
    Assert.True(ann("Phone").IsReadOnly)
  End Sub

  <Fact>
  Public Sub DateAndTimeValuesSetTheFieldAndATimeAloneIsAValidationResult()
    ' Born is the DateTime field. Its view splits the one stored value into a date part and a time
    ' part.
    Dim born = New Client().Open(0)("Born")
    Dim value = born.EmployField.FieldValue
    ' A date set with no time stores midnight of that day. The time set next is added to it,
    ' giving 1 May 2020 14:30.
    born.DateValue = #5/1/2020#
    Assert.Equal(#5/1/2020#, CDate(value.Value))
    born.TimeValue = New TimeSpan(14, 30, 0)
    Assert.Equal(#5/1/2020 2:30:00 PM#, CDate(value.Value))
    ' Clearing the date clears the stored value but keeps the entered time. The lone time is
    ' reported as exactly one validation message. Entering a date again clears the message and
    ' joins the date with 14:30.
    born.DateValue = Nothing
    Assert.Null(value.Value)
    Assert.Equal(New TimeSpan(14, 30, 0), born.TimeValue.Value)
    Assert.Equal("A time was entered without a date.", born.EmployField.ValidationResults.Single().Message)
    born.DateValue = #1/2/2021#
    Assert.Empty(born.EmployField.ValidationResults)
    Assert.Equal(#1/2/2021 2:30:00 PM#, CDate(value.Value))
    ' Writing the field value directly works the other way: 31 Dec 1999 08:15 splits into the date
    ' 31 Dec 1999 and the time 8:15.
    value.Value = #12/31/1999 8:15:00 AM#
    Assert.Equal(#12/31/1999#, born.DateValue.Value)
    Assert.Equal(New TimeSpan(8, 15, 0), born.TimeValue.Value)
  End Sub

  <Fact>
  Public Sub Use12HourClockComesFromYesOrNoElseFromTheCurrentCulture()
    Dim c As New Client
    Dim born = c.Open(0)("Born")
    ' The properties object is kept and changed after it is assigned. The assertion that follows
    ' shows that the view reads the setting again on each access.
    Dim properties As New AccessDateTimeProperties With {.Use12HourClock = ThreeStateType.Yes}
    c.Host.Born.AccessDataProperties = properties
    Assert.True(born.Use12HourClock)
    properties.Use12HourClock = ThreeStateType.No
    Assert.False(born.Use12HourClock)
    ' With Null the choice falls back to the current culture. This object is of the time-span
    ' kind, so both property kinds are seen to carry the setting.
    c.Host.Born.AccessDataProperties = New AccessTimeSpanProperties With {.Use12HourClock = ThreeStateType.Null}
    ' The culture belongs to the whole application, so the old value is restored in Finally
    ' whatever the assertions do.
    Dim saved = M4App.CurrentCulture
    Try
      ' The clone is needed because the invariant culture itself is read-only. The "tt" in the
      ' short time pattern marks a 12-hour clock, while the invariant culture's own pattern is
      ' 24-hour.
      Dim twelveHours = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
      twelveHours.DateTimeFormat.ShortTimePattern = "h:mm tt"
      M4App.CurrentCulture = twelveHours
      Assert.True(born.Use12HourClock)
      M4App.CurrentCulture = CultureInfo.InvariantCulture
      Assert.False(born.Use12HourClock)
    Finally
      M4App.CurrentCulture = saved
    End Try
  End Sub

  <Fact>
  Public Sub HistoryListsTheSavedValuesAndTakeOverSetsTheField()
    Dim c As New Client
    ' History is written at the Person node, while Phone's history permission is turned off. So
    ' Name can show history and Phone cannot.
    c.Host.Person.DataNode.WriteHistory = True
    c.Host.Phone.HistoryPermission = False
    Dim ann = c.Open(0)
    Dim name = ann("Name")
    ' Each save adds one history entry. After saving A1 and then A2, the history lists them newest
    ' first: "A2|A1".
    For Each value In {"A1", "A2"}
      name.EmployField.FieldValue.Value = value
      ann.Save()
    Next
    Assert.True(name.CanViewHistory)
    name.OpenHistoryCommand.Execute(Nothing)
    Assert.True(name.HistoryPopUpIsOpen)
    Assert.Equal("A2|A1", String.Join("|", name.ChangeHistory.Select(Function(item) CStr(item.Value))))
    ' Index 1 is the older entry, A1. Taking it over writes it back into the field and closes the
    ' pop-up.
    name.SelecedHistoryItem = name.ChangeHistory(1)
    name.TakeOverHistoryItemCommand.Execute(Nothing)
    Assert.Equal("A1", CStr(name.EmployField.FieldValue.Value))
    Assert.False(name.HistoryPopUpIsOpen)
    Assert.False(ann("Phone").CanViewHistory)
    Assert.False(ann("Phone").OpenHistoryCommand.IsVisible)
  End Sub

  <Fact>
  Public Sub CallCommandNeedsAVoiceAdapterAndCallsTheFieldsNumberForItsRow()
    Dim ann = New Client().Open(0)
    ' No voice adapter is configured yet, so the call command only shows a message.
    ann("Phone").CallCommand.Execute(Nothing)
    Assert.Equal("No voice adapter is available.", TestMessageWindow.Shown.Single())
    Dim model = M4App.ClientAppModel.ComponentModel
    ' Once the adapter class name is set, SelectedVoiceAdapter exists, and its NewCall event
    ' collects the calls the command makes.
    model.VoiceAdapter.ClassName = "M4.ConversationAdapter.TelephonyAdapter"
    Dim calls As New List(Of VoiceCall)
    AddHandler model.SelectedVoiceAdapter.NewCall, Sub(voiceCall) calls.Add(voiceCall)
    ann("Phone").CallCommand.Execute(Nothing)
    Dim made = calls.Single()
    ' The number is Ann's stored phone, and the call data carries the same row object that the
    ' view shows.
    Assert.Equal("0301", made.EmployCallData.Number)
    Assert.Same(ann.EmployRow, made.EmployCallData.EmployRow)
  End Sub

  <Fact>
  Public Sub ImageValueGivesItsPathsAndRemovingItAsksClearsItAndDeletesTheRepositoryFile()
    ' The view is built by hand, so that an Image field with its own path properties can be added
    ' to Person first.
    Dim h As New Host
    Dim properties As New ImagePathProperties
    h.Person.AddField("Photo", "Photo", DataType.Image).DataField.DataProperties = properties
    Dim view As New EmployView(h.Root, New EmployRow(Nothing, h.Person), Nothing, h.Commons)
    Dim photo = view("Photo")
    Dim value = photo.EmployField.FieldValue
    Dim id = Guid.NewGuid().ToString()
    ' An image value has the form "import path|id". With no repository set, ImportPath and
    ' ImagePath both give the import path.
    value.Value = "/pictures/ann.png|" & id
    Assert.Equal("/pictures/ann.png|/pictures/ann.png", photo.ImportPath & "|" & photo.ImagePath)
    ' Once a repository is set, ImagePath points into it with a file name that starts with the id,
    ' while ImportPath still gives the part before the bar.
    properties.ImageRepository = Directory.CreateTempSubdirectory().FullName
    Try
      value.Value = "/pictures/bob.png|" & id
      Dim file = photo.ImagePath
      Assert.Equal("/pictures/bob.png", photo.ImportPath)
      Assert.Equal(properties.ImageRepository, Path.GetDirectoryName(file))
      Assert.StartsWith(id, Path.GetFileName(file))
      ' A real file is written so that its deletion can be observed.
      IO.File.WriteAllText(file, "png")
      ' The question is asked both times. Answering No leaves the file in place. Answering Yes
      ' clears the value and the import path and deletes the repository file.
      TestMessageWindow.Answer = MessageResult.No
      photo.RemoveImageCommand.Execute(Nothing)
      Assert.True(IO.File.Exists(file))
      TestMessageWindow.Answer = MessageResult.Yes
      photo.RemoveImageCommand.Execute(Nothing)
      Assert.Equal("Remove the image?|Remove the image?", String.Join("|", TestMessageWindow.Shown))
      Assert.Null(value.Value)
      Assert.Null(photo.ImportPath)
      Assert.False(IO.File.Exists(file))
    Finally
      ' The temporary repository is deleted recursively even when an assertion fails.
      Directory.Delete(properties.ImageRepository, True)
    End Try
  End Sub
End Class

''' <summary>
''' Drives the voice adapter view directly through its event methods, with no adapter behind it.
''' </summary>
Public Class VoiceAdapterViewTests
  <Fact>
  Public Sub CallsAreListedSelectedAndLoggedFromRingingToCleared()
    Dim voice As New VoiceAdapterView("0300")
    ' Each new call becomes the selected call. An incoming call can be picked up and hung up; an
    ' outgoing one can only be hung up.
    Dim incoming = voice.OnIncoming("in", "0301", "0300")
    Assert.Same(incoming, voice.SelectedVoiceCall)
    Assert.True(voice.PickUpEnabled)
    Assert.True(voice.HangUpEnabled)
    Dim outgoing = voice.OnOutgoing("out", "0300", "0302")
    Assert.Same(outgoing, voice.SelectedVoiceCall)
    Assert.False(voice.PickUpEnabled)
    ' The outgoing number is recorded once. Reporting the same call ID again returns the existing
    ' call instead of adding a second one.
    Assert.Equal("0302", voice.DialedNumbers.Single())
    Assert.Same(outgoing, voice.OnOutgoing("out", "0300", "0302"))
    Assert.Equal(2, voice.VoiceCalls.Count)

    voice.SelectedVoiceCall = incoming
    ' Call data stored under the call ID before the call is established is attached to the call
    ' when it is established.
    Dim data As New EmployCallData With {.Number = "0301"}
    voice.EmployCallData("in") = data
    Dim changed As New List(Of String)
    ' Events are collected from here on, to show that establishing the call raises a change of
    ' PickUpEnabled.
    AddHandler voice.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
    Assert.Same(incoming, voice.OnEstablished("in"))
    Assert.Equal(CallState.Established, incoming.CallState)
    Assert.Same(data, incoming.EmployCallData)
    Assert.Contains("PickUpEnabled", changed)
    Assert.False(voice.PickUpEnabled)
    Assert.True(voice.HangUpEnabled)

    ' The log is reached through the type, not the view, so it may already hold rows. The count
    ' taken here marks where this test's rows begin.
    Dim log = VoiceDataAdapter.CallLog.Rows
    Dim logged = log.Count
    ' Clearing the selected call selects the remaining call, drops its call data and logs a row
    ' with the call ID and the state Cleared.
    voice.OnCleared("in", True)
    Assert.Same(outgoing, voice.SelectedVoiceCall)
    Assert.False(voice.EmployCallData.ContainsKey("in"))
    Assert.Equal("in Cleared", CStr(log(logged)("CallID")) & " " & CStr(log(logged)("CallState")))
    ' The outgoing call is cleared with False and still adds one log row. With no calls left,
    ' nothing is selected and hang-up is disabled.
    voice.OnCleared("out", False)
    Assert.Equal(logged + 1, log.Count)
    Assert.Empty(voice.VoiceCalls)
    Assert.Null(voice.SelectedVoiceCall)
    Assert.False(voice.HangUpEnabled)
    ' Clearing an unknown ID throws, and the exception carries that ID.
    Assert.Equal("nobody", Assert.Throws(Of CallNotFoundException)(Sub() voice.OnCleared("nobody", True)).CallID)
  End Sub
End Class
