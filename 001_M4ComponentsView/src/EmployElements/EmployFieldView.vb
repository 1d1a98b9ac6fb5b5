' Exposes one EmployField of an EmployRowView to WPF bindings, adding commands and derived
' properties for change history, phone calls, image files, selection lists and split date/time
' editing. The constructor captures the field's ValueObject in a WithEvents field. External value
' changes then refresh either the DateValue/TimeValue pair or the image paths, depending on the
' data field's type. Date and time edits made here flow back through FieldValue.SetValue with Me
' as sender. Each command is created on first access, and each command handler reports exceptions
' through MessageView instead of rethrowing.
Imports M4
Imports M4.ApplicationModel
Imports M4.EmployModel
Imports M4.M4App
Imports M4.Tools
Imports M4.Types
Imports M4View.Common
Imports M4View.Messaging
Imports System.Text
Imports System.Windows.Data

Namespace EmployElements
	Public Class EmployFieldView
		Implements System.ComponentModel.INotifyPropertyChanged

		Public Sub New(ByVal employField As EmployField, ByVal employRowView As EmployRowView)
			_EmployField = employField
			_EmployRowView = employRowView
			' The ValueObject is captured once here, so ValueChanged notifications come only from
			' this instance.
			Me.fieldValue = _EmployField.FieldValue
			' This is the initial sync. Only DateTime and Image fields keep derived state in this
			' view; other data types need none.
			Select Case Me.EmployField.AccessField.DataField.DataType
				Case DataType.DateTime
					Me.SetDateTimeValue()
				Case DataType.Image
					Me.SetImagePath()
			End Select
		End Sub

		Public ReadOnly Property EmployRowView As EmployRowView
			Get
				Return _EmployRowView
			End Get
		End Property
		Private _EmployRowView As EmployRowView

		Public ReadOnly Property EmployField As EmployField
			Get
				Return _EmployField
			End Get
		End Property
		Private _EmployField As EmployField
		Public ReadOnly Property IsReadOnly As Boolean
			Get
				Return Not Me.EmployField.WritePermission
			End Get
		End Property
		Public Property ExceptionMessage As String
		Private WithEvents fieldValue As ValueObject

		''' <summary>
		''' This refresh is skipped when this view is the sender, which is the case for its own
		''' SetValue calls in ApplyDateTimeChange. Skipping keeps a partial entry intact. For
		''' example, a date entered without a time stores midnight, and re-splitting would turn
		''' TimeValue into 00:00. A time entered without a date stores Nothing, and re-splitting
		''' would clear the typed time.
		''' </summary>
		Private Sub OnFieldValueChanged(ByVal field As EmployField, ByVal sender As Object) Handles fieldValue.ValueChanged
			If sender IsNot Me Then
				Select Case Me.EmployField.AccessField.DataField.DataType
					Case DataType.DateTime
						Me.SetDateTimeValue()
					Case DataType.Image
						Me.SetImagePath()
				End Select
			End If
		End Sub

#Region "Reset"
		Public ReadOnly Property ResetCommand As CommandView
			Get
				If _resetCommand Is Nothing Then
					' The command is built on first access so the resource lookup for its header
					' happens only once.
					_resetCommand = New CommandView(AddressOf OnReset)
					_resetCommand.Header = Tools.Resources.GetString("VerbResetValue")
				End If
				Return _resetCommand
			End Get
		End Property
		Private _resetCommand As CommandView

		Private Sub OnReset(ByVal parameter As Object)
			Try
				Me.EmployField.FieldValue.ResetValue()

			Catch ex As Exception
				MessageView.Show("Exception in EmployFieldView.OnReset:" + vbNewLine + ex.Message, ex)
			End Try
		End Sub
#End Region

#Region "History"
		Public Property ChangeHistory As List(Of HistoryItem)
			Set(ByVal value As List(Of HistoryItem))
				_ChangeHistory = value
				RaisePropertyChanged("ChangeHistory")
			End Set
			Get
				Return _ChangeHistory
			End Get
		End Property
		Private _ChangeHistory As List(Of HistoryItem)

		Public ReadOnly Property CanViewHistory As Boolean
			Get
				' History is viewable only when the field grants HistoryPermission and the parent
				' data node has WriteHistory set.
				If Me.EmployField.HistoryPermission AndAlso Me.EmployField.AccessField.ParentNode.DataNode.WriteHistory Then Return True Else Return False
			End Get
		End Property
		Public Property HistoryPopUpIsOpen As Boolean
			Set(ByVal value As Boolean)
				_HistoryPopUpIsOpen = value
				RaisePropertyChanged("HistoryPopUpIsOpen")
			End Set
			Get
				Return _HistoryPopUpIsOpen
			End Get
		End Property
		Private _HistoryPopUpIsOpen As Boolean
		Public Property SelecedHistoryItem As HistoryItem
			Set(ByVal value As HistoryItem)
				_SelecedHistoryItem = value
				RaisePropertyChanged("SelecedHistoryItem")
			End Set
			Get
				Return _SelecedHistoryItem
			End Get
		End Property
		Private _SelecedHistoryItem As HistoryItem

#Region "Open History"
		Public ReadOnly Property OpenHistoryCommand As CommandView
			Get
				If _OpenHistoryCommand Is Nothing Then
					_OpenHistoryCommand = New CommandView(AddressOf OnOpenHistory)
					_OpenHistoryCommand.Header = Tools.Resources.GetString("VerbOpenHistory")
					' Visibility is set once, when the command is first built; later reads of
					' HistoryPermission do not update it.
					_OpenHistoryCommand.IsVisible = Me.EmployField.HistoryPermission
				End If
				Return _OpenHistoryCommand
			End Get
		End Property
		Private _OpenHistoryCommand As CommandView

		Private Sub OnOpenHistory(ByVal parameter As Object)
			Try
				' History is read again from the data adapter on every open. ChangeHistory is
				' assigned before the popup opens, so the popup shows the fresh items.
				Me.ChangeHistory = DataAdapter.EmployReader.ReadChangeHistory(Me.EmployField)
				Me.HistoryPopUpIsOpen = True

			Catch ex As Exception
				MessageView.Show("Exception in EmployFieldView.OnOpenHistory:" + vbNewLine + ex.Message, ex)
			End Try
		End Sub
#End Region

#Region "Take Over History Item"
		Public ReadOnly Property TakeOverHistoryItemCommand As CommandView
			Get
				If _TakeOverHistoryItemCommand Is Nothing Then
					_TakeOverHistoryItemCommand = New CommandView(AddressOf OnTakeOverHistoryValue)
					_TakeOverHistoryItemCommand.Header = Tools.Resources.GetString("VerbTakeOverHistoryValue")
				End If
				Return _TakeOverHistoryItemCommand
			End Get
		End Property
		Private _TakeOverHistoryItemCommand As CommandView

		Private Sub OnTakeOverHistoryValue(ByVal parameter As Object)
			Try
				' If no history item is selected, this line throws, the catch below reports it,
				' and the popup stays open because the next line is not reached. The value is
				' assigned through the Value property, so this view is not passed as the sender.
				Me.EmployField.FieldValue.Value = Me.SelecedHistoryItem.Value
				Me.HistoryPopUpIsOpen = False

			Catch ex As Exception
				MessageView.Show("Exception in EmployFieldView.OnTakeOverHistoryValue:" + vbNewLine + ex.Message, ex)
			End Try
		End Sub
#End Region
#End Region

#Region "Call"
		Public ReadOnly Property CallCommand As CommandView
			Get
				If _CallCommand Is Nothing Then
					_CallCommand = New CommandView(AddressOf OnCall)
					_CallCommand.Header = Tools.Resources.GetString("VerbCallNumber")
				End If
				Return _CallCommand
			End Get
		End Property
		Private _CallCommand As CommandView

		Private Sub OnCall(ByVal parameter As Object)
			Try
				' A call is placed only when a voice adapter is present; otherwise the user gets
				' an informational message rather than an error.
				If M4App.ClientAppModel.ComponentModel.VoiceAdapter.IsEmpty Then
					MessageView.Show(Tools.Resources.GetString("ExprNoVoiceAdapterAvailable"), MessageSeverity.Information)
				Else
					Me.MakeCall()
				End If

			Catch ex As Exception
				MessageView.Show("Exception in EmployFieldView.OnCall:" + vbNewLine + ex.Message, ex)
			End Try
		End Sub

		Private Sub MakeCall()
			Dim callData As New ConversationAdapter.EmployCallData
			' The field's string form is used as the number, and the owning row is passed along
			' with it to the selected voice adapter.
			callData.Number = Me.EmployField.FieldValue.ValueString
			callData.EmployRow = Me.EmployField.Row
			M4App.ClientAppModel.ComponentModel.SelectedVoiceAdapter.MakeCall(callData)
		End Sub
#End Region

#Region "Image"
#Region "Load Image"
		Public ReadOnly Property LoadImageCommand As CommandView
			Get
				If _LoadImageCommand Is Nothing Then
					_LoadImageCommand = New CommandView(AddressOf OnLoadImage)
					_LoadImageCommand.Header = Tools.Resources.GetString("VerbLoadImage")
				End If
				Return _LoadImageCommand
			End Get
		End Property
		Private _LoadImageCommand As CommandView

		Private Sub OnLoadImage(ByVal parameter As Object)
			Try
				Me.LoadImage()
			Catch ex As Exception
				MessageView.Show("Exception in EmployFieldView.OnLoadImage:" + vbNewLine + ex.Message, ex)
			End Try
		End Sub

		Private Sub LoadImage()
			Dim openFileDialog As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog()
			openFileDialog.Title = Tools.Resources.GetString("VerbSelectImage")
			' The filter is a series of label|pattern pairs. The first pair combines the JPEG and
			' PNG patterns, so both kinds of file show by default.
			openFileDialog.Filter = Tools.Resources.GetString("NounAllSupportedGraphics") + "|*.jpg;*.jpeg;*.png|JPEG (*.jpg;*.jpeg)|*.jpg;*.jpeg|Portable Network Graphic (*.png)|*.png"
			' ShowDialog returns a nullable Boolean; cancelling returns False and nothing is
			' loaded.
			If openFileDialog.ShowDialog() Then
				Me.LoadImage(openFileDialog.FileName)
			End If
		End Sub
		Private Sub LoadImage(ByVal fileName As String)
			Dim imagePathProperties As ImagePathProperties = CType(Me.EmployField.AccessField.DataField.DataProperties, ApplicationModel.ImagePathProperties)

			' A new GUID makes each import distinct. The stored field value has the form
			' sourcePath|guid, for example C:\pics\a.png|<guid>.
			Dim guid As String = System.Guid.NewGuid().ToString()
			Dim importPathString = fileName + "|" + guid
			' When a repository is configured, the file is copied to the path derived from that
			' value before the field is updated. If the copy throws, the field keeps its old
			' value. Without a repository, the value only refers to the source file.
			If imagePathProperties.ImageRepository <> "" Then
				Dim repositoryPath = imagePathProperties.GetRepositoryOrImportPath(importPathString)
				System.IO.File.Copy(fileName, repositoryPath)
			End If
			Me.EmployField.FieldValue.Value = importPathString
		End Sub

		''' <summary>
		''' Runs on construction and on external value changes for image fields. An empty value
		''' clears both paths, and the ImagePath setter then switches the command header back to
		''' loading.
		''' </summary>
		Private Sub SetImagePath()
			If Me.EmployField.FieldValue.ValidatedValue Is Nothing Then
				Me.ImportPath = Nothing
				Me.ImagePath = Nothing
			Else
				Dim imagePathProperties As ImagePathProperties = CType(Me.EmployField.AccessField.DataField.DataProperties, ApplicationModel.ImagePathProperties)
				' Both paths are derived from the same stored value. ImportPath is the original
				' location shown in the tooltip. ImagePath, the repository copy or the import
				' path, is the file that gets opened.
				Me.ImportPath = ImagePathProperties.GetImportPath(Me.EmployField.FieldValue.ValidatedValue.ToString())
				Me.ImagePath = imagePathProperties.GetRepositoryOrImportPath(Me.EmployField.FieldValue.ValidatedValue.ToString())
			End If
		End Sub

#End Region

#Region "OpenImage"
		Public ReadOnly Property LoadOrOpenImageCommand As CommandView
			Get
				If _OpenImageCommand Is Nothing Then
					_OpenImageCommand = New CommandView(AddressOf OnLoadOrOpenImage)
				End If
				Return _OpenImageCommand
			End Get
		End Property
		Private _OpenImageCommand As CommandView

		Private Sub OnLoadOrOpenImage(ByVal parameter As Object)
			Try
				' An empty ImagePath means there is no image yet, so the same command loads one
				' instead. Otherwise a command parameter, when given, takes precedence over
				' ImagePath as the file to open.
				If Me.ImagePath = "" Then
					Me.LoadImage()
				Else
					If parameter IsNot Nothing Then
						' Shell execution opens the file with whatever application the system
						' associates with its type.
						System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(parameter.ToString()) With {.UseShellExecute = True})
					Else
						System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(Me.ImagePath) With {.UseShellExecute = True})
					End If
				End If
			Catch ex As Exception
				MessageView.Show("Exception in EmployFieldView.OnLoadOrOpenImage:" + vbNewLine + ex.Message, ex)
			End Try
		End Sub
#End Region

#Region "Remove Image"
		Public ReadOnly Property RemoveImageCommand As CommandView
			Get
				If _RemoveImageCommand Is Nothing Then
					_RemoveImageCommand = New CommandView(AddressOf OnDeleteImage)
					_RemoveImageCommand.Header = Tools.Resources.GetString("VerbDeleteImage")
				End If
				Return _RemoveImageCommand
			End Get
		End Property
		Private _RemoveImageCommand As CommandView

		Private Sub OnDeleteImage(ByVal parameter As Object)
			Try
				' The image is removed only after the user answers Yes.
				If MessageView.Show(Tools.Resources.GetString("QustRemoveImage"), MessageButtons.YesNo) = MessageResult.Yes Then
					Me.DeleteImage()
				End If
			Catch ex As Exception
				MessageView.Show("Exception in EmployFieldView.OnDeleteImage:" + vbNewLine + ex.Message, ex)
			End Try
		End Sub

		Private Sub DeleteImage()
			Dim imagePathProperties As ImagePathProperties = CType(Me.EmployField.AccessField.DataField.DataProperties, ApplicationModel.ImagePathProperties)
			' When the field holds no validated value, nothing happens.
			If EmployField.FieldValue.HasValidatedValue Then
				' The stored value is split on the bar into source path and GUID. The field and
				' ImportPath are cleared first, and the repository copy is deleted afterwards.
				Dim pathAndGuid = EmployField.FieldValue.ValidatedValue.ToString.Split("|")
				EmployField.FieldValue.Value = Nothing
				ImportPath = Nothing
				If imagePathProperties.ImageRepository <> "" Then
					' The repository file name is rebuilt from the GUID and the extension of the
					' original source file, inside ImageRepository.
					System.IO.File.Delete(System.IO.Path.Combine(imagePathProperties.ImageRepository, pathAndGuid(1) + "." + System.IO.Path.GetExtension(pathAndGuid(0))))
				End If
			End If
		End Sub
#End Region

		''' <summary>
		''' ImagePath drives the load/open command header. ImageToolTip, CanRemove and CanOpen are
		''' all derived from it, which is why each of them is notified here.
		''' </summary>
		Public Property ImagePath As String
			Set(ByVal value As String)
				_ImagePath = value
				If _ImagePath = "" Then
					Me.LoadOrOpenImageCommand.Header = Tools.Resources.GetString("VerbLoadImage")
				Else
					Me.LoadOrOpenImageCommand.Header = Tools.Resources.GetString("VerbOpenImage")
				End If
				RaisePropertyChanged("ImagePath")
				RaisePropertyChanged("ImageToolTip")
				RaisePropertyChanged("CanRemove")
				RaisePropertyChanged("CanOpen")
			End Set
			Get
				Return _ImagePath
			End Get
		End Property
		Private _ImagePath As String, _ImportPath As String
		Public Property ImportPath As String
			Set(ByVal value As String)
				_ImportPath = value
				RaisePropertyChanged("ImportPath")
			End Set
			Get
				Return _ImportPath
			End Get
		End Property

		''' <summary>
		''' Returns the configured height only for fields whose data properties are
		''' ImagePathProperties; for any other field, or when no height is set, it returns Nothing.
		''' </summary>
		Public ReadOnly Property ImageHeight() As Double?
			Get
				If TypeOf Me.EmployField.AccessField.DataField.DataProperties Is ImagePathProperties Then
					Dim imagePathProperties As ImagePathProperties = CType(Me.EmployField.AccessField.DataField.DataProperties, ApplicationModel.ImagePathProperties)
					If imagePathProperties.Height.HasValue Then Return imagePathProperties.Height.Value
				End If
				Return Nothing
			End Get
		End Property
		Public ReadOnly Property ImageWidth() As Double?
			Get
				If TypeOf Me.EmployField.AccessField.DataField.DataProperties Is ImagePathProperties Then
					Dim imagePathProperties As ImagePathProperties = CType(Me.EmployField.AccessField.DataField.DataProperties, ApplicationModel.ImagePathProperties)
					If imagePathProperties.Width.HasValue Then Return imagePathProperties.Width.Value
				End If
				Return Nothing
			End Get
		End Property

		Public ReadOnly Property ImageToolTip As String
			Get
				Dim returnValue As String = ""
				If Me.ImagePath <> "" Then
					' The tooltip names the original import location, not the repository copy that
					' is actually opened.
					returnValue = Tools.Resources.GetString("ExprImportedFromPath", "[Path]", Me.ImportPath) + vbNewLine
					returnValue = returnValue + Tools.Resources.GetString("ExprDoubleClickToOpenInDefaultApp")
				Else
					returnValue = Tools.Resources.GetString("ExprDoubleClickToLoadImageFromFile")
				End If
				Return returnValue
			End Get
		End Property

		Public ReadOnly Property CanLoad As Boolean
			Get
				Return Me.EmployField.WritePermission
			End Get
		End Property
		Public ReadOnly Property CanRemove As Boolean
			Get
				If Me.EmployField.WritePermission AndAlso Me.ImagePath <> "" Then Return True Else Return False
			End Get
		End Property
		Public ReadOnly Property CanOpen As Boolean
			Get
				If Me.ImagePath <> "" Then Return True Else Return False
			End Get
		End Property

#End Region ' Image

#Region "SelectionItemsView"
		''' <summary>
		''' Built once, on first access, in this order: an empty entry when the field is nullable,
		''' then the start value if it is not among the choices, then the live SelectionItems
		''' collection. The collection is wrapped in a CollectionContainer, so the list itself is
		''' shown rather than a copy.
		''' </summary>
		Public ReadOnly Property SelectionItemsView As CompositeCollection
			Get
				If _selectionItemsView Is Nothing Then
					_selectionItemsView = New CompositeCollection()
					If Me.EmployField.AccessField.DataField.DataProperties.IsNullable Then
						_selectionItemsView.Add(New SelectionItem)
					End If
					Dim startValueIsSelectionItem As Boolean
					If Me.EmployField.FieldValue.HasStartValue Then
						Dim startValue = Me.EmployField.FieldValue.StartValueString
						For Each selectionItem In Me.EmployField.AccessField.SelectionItems
							' The comparison uses string forms; for example, a start value string
							' of 3 matches a selection item whose Value is the integer 3.
							If selectionItem.Value.ToString = startValue Then
								startValueIsSelectionItem = True
								Exit For
							End If
						Next
						' This keeps the current start value selectable even when it is absent
						' from the configured choices, with a header formatted for this field.
						If startValueIsSelectionItem = False Then
							Dim startValueItem As New SelectionItem
							startValueItem.Header = ValueObject.FormatString(Me.EmployField.FieldValue.StartValue, Me.EmployField.AccessField)
							startValueItem.Value = Me.EmployField.FieldValue.StartValue
							_selectionItemsView.Add(startValueItem)
						End If
					End If
					_selectionItemsView.Add(New CollectionContainer With {.Collection = Me.EmployField.AccessField.SelectionItems})
				End If
				Return _selectionItemsView
			End Get
		End Property
		Private _selectionItemsView As CompositeCollection

#End Region

#Region "DateTime Properties"
		Public ReadOnly Property Use12HourClock As Boolean
			Get
				' The field-level setting takes precedence: Yes or No decides directly. Null,
				' which also applies to other property types, falls back to Is12HourClockCulture.
				Dim result As ThreeStateType = ThreeStateType.Null
				If TypeOf Me.EmployField.AccessField.AccessDataProperties Is AccessDateTimeProperties Then
					result = CType(Me.EmployField.AccessField.AccessDataProperties, AccessDateTimeProperties).Use12HourClock
				ElseIf TypeOf Me.EmployField.AccessField.AccessDataProperties Is AccessTimeSpanProperties Then
					result = CType(Me.EmployField.AccessField.AccessDataProperties, AccessTimeSpanProperties).Use12HourClock
				End If
				If result = ThreeStateType.Yes Then Return True
				If result = ThreeStateType.No Then Return False
				Return Is12HourClockCulture
			End Get
		End Property
		Public ReadOnly Property CanEditSeconds As Boolean
			Get
				' Seconds are editable only when the date/time or time-span settings allow it; all
				' other fields get False.
				If TypeOf Me.EmployField.AccessField.AccessDataProperties Is AccessDateTimeProperties Then
					Return CType(Me.EmployField.AccessField.AccessDataProperties, AccessDateTimeProperties).CanEditSeconds
				ElseIf TypeOf Me.EmployField.AccessField.AccessDataProperties Is AccessTimeSpanProperties Then
					Return CType(Me.EmployField.AccessField.AccessDataProperties, AccessTimeSpanProperties).CanEditSeconds
				End If
				Return False
			End Get
		End Property
#End Region

#Region "DateTime Value"

		''' <summary>
		''' Splits the validated value into a date at midnight and a time of day, notifying only the
		''' parts that actually changed. For example, a value at 14:30 gives a DateValue of that day
		''' at 00:00 and a TimeValue of 14:30. A null value clears both parts.
		''' </summary>
		Private Sub SetDateTimeValue()
			Dim dateTimeValue = Tools.DateTimeFunctions.ToNullableDate(Me.EmployField.FieldValue.ValidatedValue)
			If dateTimeValue IsNot Nothing Then
				If Tools.DateTimeFunctions.ValuesAreDifferent(dateTimeValue.Value.Date, _DateValue) Then
					_DateValue = dateTimeValue.Value.Date
					RaisePropertyChanged("DateValue")
				End If
				If Tools.DateTimeFunctions.ValuesAreDifferent(dateTimeValue.Value.TimeOfDay, _TimeValue) Then
					_TimeValue = dateTimeValue.Value.TimeOfDay
					RaisePropertyChanged("TimeValue")
				End If
			Else
				If _DateValue IsNot Nothing Then
					_DateValue = Nothing
					RaisePropertyChanged("DateValue")
				End If
				If _TimeValue IsNot Nothing Then
					_TimeValue = Nothing
					RaisePropertyChanged("TimeValue")
				End If
			End If
		End Sub
		Public Property DateValue As Date?
			Set(ByVal value As Date?)
				' The value is written back only on a real change in null-ness or value, so
				' re-setting the same value triggers no SetValue.
				If _DateValue.HasValue <> value.HasValue OrElse (_DateValue.HasValue AndAlso _DateValue.Value <> value.Value) Then
					_DateValue = value
					Me.ApplyDateTimeChange()
					RaisePropertyChanged("DateValue")
				End If
			End Set
			Get
				Return _DateValue
			End Get
		End Property
		Private _DateValue As Date?
		Public Property TimeValue As TimeSpan?
			Set(ByVal value As TimeSpan?)
				If _TimeValue.HasValue <> value.HasValue OrElse (_TimeValue.HasValue AndAlso _TimeValue.Value <> value.Value) Then
					_TimeValue = value
					Me.ApplyDateTimeChange()
					RaisePropertyChanged("TimeValue")
				End If
			End Set
			Get
				Return _TimeValue
			End Get
		End Property
		Private _TimeValue As TimeSpan?

		''' <summary>
		''' Combines the two parts into the field value with Me as sender. A date alone stores
		''' midnight of that date. A time without a date stores Nothing and adds a validation error,
		''' which is removed once a date is given or the time is cleared.
		''' </summary>
		Private Sub ApplyDateTimeChange()
			If Me.DateValue IsNot Nothing Then
				Me.EmployField.RemoveResult(Me.TimeWithoutDateResult)
				If Me.TimeValue IsNot Nothing Then
					Me.EmployField.FieldValue.SetValue(Me.DateValue.Value.Date.Add(Me.TimeValue.Value), Me)
				Else
					Me.EmployField.FieldValue.SetValue(Me.DateValue.Value.Date, Me)
				End If
			Else
				If Me.TimeValue IsNot Nothing Then
					Me.EmployField.AddResult(TimeWithoutDateResult)
				Else
					Me.EmployField.RemoveResult(TimeWithoutDateResult)
				End If
				Me.EmployField.FieldValue.SetValue(Nothing, Me)
			End If
		End Sub

		Private ReadOnly Property TimeWithoutDateResult As DataValidationResult
			Get
				' The result is cached so that AddResult and RemoveResult always receive the same
				' instance.
				If _timeWithoutDateResult Is Nothing Then
					_timeWithoutDateResult = New DataValidationResult()
					_timeWithoutDateResult.IsValid = False
					_timeWithoutDateResult.Message = Tools.Resources.GetString("ExprTimeWithoutDate")
				End If
				Return _timeWithoutDateResult
			End Get
		End Property
		Private _timeWithoutDateResult As DataValidationResult

#End Region 'DateTime Value

#Region "CustomView"
		''' <summary>
		''' This holds any view object the UI wants to show for this field; it is only stored here
		''' and announced to bindings.
		''' </summary>
		Public Property CustomView As Object
			Set(ByVal value As Object)
				_CustomView = value
				RaisePropertyChanged("CustomView")
			End Set
			Get
				Return _CustomView
			End Get
		End Property
		Private _CustomView As Object
#End Region

#Region "Property Changed Event"
		Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

		''' <summary>
		''' The name is raised exactly as given, so each string passed in this class must match its
		''' property name for bindings to refresh.
		''' </summary>
		Protected Sub RaisePropertyChanged(ByVal propertyName As String)
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
		End Sub
#End Region

	End Class
End Namespace
