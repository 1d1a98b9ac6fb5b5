' SearchView works on a node's search parameters. It builds views for the visible ones, derives
' cached permission flags from the node, and runs searches through the node's SearchReaderObject.
' Each search raises WillOpenEmployList before the read, which handlers can cancel, and
' EmployListOpened after it. OnExport does the same kind of read and passes the result to the
' node's ExportAdapterObject. When the node has phone-search fields and a voice adapter is
' selected, each new call that has no EmployCallData starts a search by its phone number.
' ValidationException carries a record name and validation results under a fixed localized
' message.
Imports M4
Imports M4.ApplicationModel
Imports M4.Tools
Imports M4AdapterView
Imports M4.EmployModel
Imports M4ComponentsView.EmployComponents
Imports M4ComponentsView.EmployElements.DataView
Imports M4.Exceptions
Imports M4View.Messaging

Namespace EmployElements
Public Class SearchView
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Assigned only in the constructor, which rejects Nothing, so it is never Nothing once
    ''' construction succeeds.
    ''' </summary>
    ReadOnly Property AccessModelNode As AccessModelNode
        Get
            Return _AccessModelNode
        End Get
    End Property
    ''' <summary>
    ''' Updated after each search or export read and cleared by Reset. The change notification lets
    ''' bound UI show or hide a no-results hint.
    ''' </summary>
    Public Property NoRecordsFound As Boolean
        Get
            Return _NoRecordsFound
        End Get
        Set(value As Boolean)
            _NoRecordsFound = value
            RaisePropertyChanged("NoRecordsFound")
        End Set
    End Property

    Private _AccessModelNode As AccessModelNode
    Private _NoRecordsFound As Boolean
    Private _SearchParameters As SearchParameterFields
    Private _SearchParameterViews As List(Of SearchParameterView)
    ''' <summary>
    ''' Filled by SetCallHandling with one Contains parameter per phone-search field. The same
    ''' instances are reused for every call, and each call overwrites their values.
    ''' </summary>
    Private callSearchParameters As New SearchParameterFields

    ''' <summary>
    ''' Handlers may set cancel to True to stop OpenEmployList before the reader check and before
    ''' any read.
    ''' </summary>
    Public Event WillOpenEmployList(ByRef cancel As Boolean)
    Public Event EmployListOpened(searchResult As EmployModel.Search)
    Public Event AddEmploy()


    'Tag-InitNotifiyProperty
Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
    'End_Tag-InitNotifiyProperty

    Sub New(
    ByVal accessModelNode As AccessModelNode,
    ByVal componentCommons As ComponentCommons
)
        ' Checked first, because every later member dereferences the node.
        If accessModelNode Is Nothing Then
            Throw New Exception("SearchView.New: AccessModelNode for EmployComponent is not defined.")
        End If
        _AccessModelNode = accessModelNode
        ' Edits, resets and searches in this view all use the instance returned by TemplateCopy,
        ' not the node's SearchParameters property.
        _SearchParameters = accessModelNode.SearchParameters.TemplateCopy
        _SearchParameterViews = New List(Of SearchParameterView)
        ' Only visible parameters get a view. For example, three parameters with one hidden give
        ' two entries in SearchParameterViews.
        For Each searchParameter As SearchParameterField In SearchParameters
            If searchParameter.IsVisible Then
                _SearchParameterViews.Add(New SearchParameterView(searchParameter, componentCommons))
            End If
        Next
        ' Runs last, because it reads AccessModelNode, which must already be assigned.
        SetCallHandling()
    End Sub

    ReadOnly Property SearchParameters As SearchParameterFields
        Get
            Return _SearchParameters
        End Get
    End Property

    ReadOnly Property SearchParameterViews As List(Of SearchParameterView)
        Get
            Return _SearchParameterViews
        End Get
    End Property

    ''' <summary>
    ''' Counts every parameter, including hidden and non-editable ones.
    ''' </summary>
    ReadOnly Property HasSearchParameters As Boolean
        Get
            If SearchParameters.Count = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ReadOnly Property HasEditableSearchParameters As Boolean
        Get
            For Each searchParameter As SearchParameterField In Me.SearchParameters
                If searchParameter.IsEditable Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ReadOnly Property HasVisibleSearchParameters As Boolean
        Get
            For Each searchParameter As SearchParameterField In Me.SearchParameters
                If searchParameter.IsVisible Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each of these nullable fields is computed on the first get and then kept. Later permission
    ''' changes on the node are not seen by this view.
    ''' </summary>
    Private _CanAdd As Boolean?
    ReadOnly Property CanAdd As Boolean
        Get
            If Not _CanAdd.HasValue Then _CanAdd = AccessModelNode.AddPermission
            Return _CanAdd
        End Get
    End Property
    Private _CanRead As Boolean?
    ReadOnly Property CanRead As Boolean
        Get
            If Not _CanRead.HasValue Then _CanRead = AccessModelNode.CanReadAnyChildField()
            Return _CanRead
        End Get
    End Property
    Private _CanExport As Boolean?
    ReadOnly Property CanExport As Boolean
        Get
            ' Export needs both an exportable child field and an export adapter. If either is
            ' missing, the result is False.
            If Not _CanExport.HasValue Then _CanExport = AccessModelNode.CanExportAnyChildField AndAlso AccessModelNode.ExportAdapterObject IsNot Nothing
            Return _CanExport
        End Get
    End Property
    Private _CanSearch As Boolean?
    ReadOnly Property CanSearch As Boolean
        Get
            ' Searching needs SearchPermission plus either read or export access. For example,
            ' SearchPermission True, CanRead False and CanExport True gives True.
            If Not _CanSearch.HasValue Then _CanSearch = AccessModelNode.SearchPermission AndAlso (CanRead OrElse CanExport)
            Return _CanSearch
        End Get
    End Property
    ReadOnly Property CantAddOrSearch As Boolean
        Get
            ' True only when both adding and searching are denied.
            Return Not CanAdd AndAlso Not CanSearch
        End Get
    End Property
    ''' <summary>
    ''' Builds the call parameters from fields flagged as phone-search numbers. The NewCall handler
    ''' is attached only if at least one such field exists and a voice adapter is selected when the
    ''' view is constructed.
    ''' </summary>
    Private Sub SetCallHandling()
        If Me.AccessModelNode IsNot Nothing Then
            For Each field As AccessField In AccessModelNode.Fields
                If field.IsPhoneSearchNumber Then
                    Dim searchParameter As New SearchParameterField(AccessModelNode)
                    searchParameter.ParameterDataField = field.DataField()
                    searchParameter.ComparisonType = ComparisonType.Contains
                    callSearchParameters.Add(searchParameter)
                End If
            Next
            If callSearchParameters.Count > 0 AndAlso M4App.ClientAppModel.ComponentModel.SelectedVoiceAdapter IsNot Nothing Then
                AddHandler M4App.ClientAppModel.ComponentModel.SelectedVoiceAdapter.NewCall, AddressOf OnNewCall
            End If
        End If
    End Sub
    Private Sub OnNewCall(voiceCall As ConversationAdapter.VoiceCall)
        ' Calls that already carry EmployCallData are skipped.
        If voiceCall.EmployCallData Is Nothing Then
            Dim callPhoneNumber As String
            ' Incoming calls search by the calling number. Internal and outgoing calls search by
            ' the called number. Any other BoundType throws.
            If voiceCall.Bound = ConversationAdapter.BoundType.Incoming Then
                callPhoneNumber = voiceCall.CallingNumber
            ElseIf voiceCall.Bound = ConversationAdapter.BoundType.Internal Then
                callPhoneNumber = voiceCall.CalledNumber
            ElseIf voiceCall.Bound = ConversationAdapter.BoundType.Outgoing Then
                callPhoneNumber = voiceCall.CalledNumber
            Else
                Throw New System.Exception("SearchView.OnNewCall - Unexpected BoundType: " & voiceCall.Bound.ToString)
            End If
            For Each searchParameter As SearchParameterField In callSearchParameters
                searchParameter.ParameterValue = callPhoneNumber
            Next
            If callSearchParameters.Count <> 0 Then
                ' Passes True so the phone parameters are OR-combined, and a match in any one
                ' phone field is enough.
                OpenEmployList(callSearchParameters, True)
            End If
        End If
    End Sub
    Public Sub AddRecord()
        RaiseEvent AddEmploy()
    End Sub
    ''' <summary>
    ''' Uses the view's own parameters and the node's setting for combining them with OR.
    ''' </summary>
    Public Sub OpenEmployList()
        OpenEmployList(SearchParameters, AccessModelNode.UseOrForSearchParameters)
    End Sub
    ''' <summary>
    ''' Unlike OpenEmployList, this raises no events, and any exception from reading or exporting is
    ''' shown in a MessageView instead of propagating.
    ''' </summary>
    Public Sub OnExport()

        Try
            Dim searchResult As EmployModel.Search = New EmployModel.Search(AccessModelNode, SearchParameters.TemplateCopy)
            searchResult.ResultType = ApplicationModel.SearchResultType.SearchAndExport
            ' The read fills searchResult.Result; the row count below depends on it.
            searchResult.AccessModelNode.SearchReaderObject.ReadSearchResult(searchResult)
            For Each searchParameter As ApplicationModel.SearchParameterField In SearchParameters
                ' Parameters flagged ResetOnSearch are cleared only after the read, so the read
                ' still sees their values.
                If searchParameter.ResetOnSearch Then searchParameter.Reset()
            Next
            If searchResult.Result.Rows.Count = 0 Then
                Me.NoRecordsFound = True
            Else
                Me.NoRecordsFound = False
            End If
            ' The export runs even when zero rows were found, after NoRecordsFound has been
            ' updated.
            AccessModelNode.ExportAdapterObject.Export(searchResult)
        Catch exception As Exception
            MessageView.Show(Resources.GetString("ExprExportFailedColon") & ControlChars.NewLine & exception.Message, exception)
        End Try
    End Sub

    ''' <summary>
    ''' Only editable parameters are cleared; non-editable values stay as they are.
    ''' </summary>
    Public Sub Reset()
        For Each searchParameter As SearchParameterField In SearchParameters
            If searchParameter.IsEditable Then
                searchParameter.ParameterValue = Nothing
            End If
        Next
        Me.NoRecordsFound = False
    End Sub
    Public Sub OpenEmployList(
    ByVal searchParameters As SearchParameterFields,
    ByVal useOrForSearchParameters As Boolean
)
        Dim cancel As Boolean
        RaiseEvent WillOpenEmployList(cancel)
        If cancel Then Exit Sub

        ' Checked after the cancel event, so a cancelled search never throws here.
        If AccessModelNode.SearchReaderObject Is Nothing Then Throw New StandardException("For this AccessModelNode is no SearchReader defined.")

        ' The search object receives TemplateCopy of the passed collection. For call-driven
        ' searches, that collection is callSearchParameters.
        Dim searchResult As EmployModel.Search = New EmployModel.Search(AccessModelNode, searchParameters.TemplateCopy)
        searchResult.ResultType = ApplicationModel.SearchResultType.Search

        searchResult.UseOrForSearchParameters = useOrForSearchParameters
        searchResult.AccessModelNode.SearchReaderObject.ReadSearchResult(searchResult)
        ' Resets the passed collection, not necessarily the view's SearchParameters.
        For Each searchParameter As ApplicationModel.SearchParameterField In searchParameters
            If searchParameter.ResetOnSearch Then searchParameter.Reset()
        Next
        If searchResult.Result.Rows.Count = 0 Then
            Me.NoRecordsFound = True
        Else
            Me.NoRecordsFound = False
        End If
        ' Raised even when the result has no rows, so handlers see every completed search.
        RaiseEvent EmployListOpened(searchResult)
    End Sub

End Class 'SearchView
''' <summary>
''' The message is always the localized standard text. RecordName and ValidationResults stay Nothing
''' unless the second constructor is used.
''' </summary>
Public Class ValidationException
    Inherits StandardException
    Public RecordName As String
    Public ValidationResults As EmployModel.ValidationResults

    Shared ReadOnly Property StandardMessage As String
        Get
            Return Resources.GetString("ExprNotValid")
        End Get
    End Property

    Sub New()
        MyBase.New(StandardMessage)
    End Sub
    Sub New(ByVal recordName As String, ByVal validationResults As EmployModel.ValidationResults)
        MyBase.New(StandardMessage)
        Me.RecordName = recordName
        Me.ValidationResults = validationResults
    End Sub
End Class
End Namespace
