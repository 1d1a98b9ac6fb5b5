' Presents the result rows of a completed employ search as a closable list view. The constructor
' needs a search; it also stores the search view and component commons given by the caller. The
' header shows the row count and the node header, and the tooltip shows the search time and every
' non-empty search parameter. Refresh rereads the same search through the node's search reader and
' resets the selection. Closing asks for confirmation, then closes child views through
' ComponentCommons. EmployView walks ResultView to find the row after the employ it shows.
Option Strict Off

Imports M4
Imports M4.Tools

Namespace EmployElements
  Public Class SearchResultView
    Inherits M4View.Client.EmployComponentView

#Region "Fields"
    Private _ComponentCommons As M4ComponentsView.EmployComponents.ComponentCommons
    Private _SearchView As SearchView
    Private _Search As M4.EmployModel.Search
#End Region

#Region "Initialize"
    Public Sub New(ByVal parent As M4View.Client.ComponentView, ByVal searchView As SearchView, ByVal search As M4.EmployModel.Search, ByVal componentCommons As M4ComponentsView.EmployComponents.ComponentCommons)
      MyBase.New(parent, False)

      If search Is Nothing Then
        Throw New ArgumentNullException("search")
      End If
      _Search = search

      _SearchView = searchView
      _ComponentCommons = componentCommons

      'Set row height to avoid asking every time:
      For Each resultField As M4.ApplicationModel.AccessField In search.ResultFields
        ' One field with an auto-guid type or a selection list with result image headers is enough
        ' to raise the height from the default 25 to 64. Later fields cannot lower it again.
        If resultField.DataField.DataType = M4.ApplicationModel.DataType.M4AutoGuid OrElse (resultField.SelectionList IsNot Nothing AndAlso resultField.SelectionList.HasResultImageHeader) Then
          _RowHeight = 64
        End If
      Next

      Dim parameterDetails As New List(Of String)
      parameterDetails.Add(Tools.Resources.GetString("ExprSearchedTime", "[Time]", Microsoft.VisualBasic.Now.ToLongTimeString))

      For Each parameterField As M4.ApplicationModel.SearchParameterField In search.SearchParameters
        ' Parameters whose value is Nothing, or only whitespace, are left out of the tooltip.
        If parameterField.ParameterValue IsNot Nothing AndAlso parameterField.ParameterValue.ToString.Trim <> "" Then
          parameterDetails.Add(parameterField.GetEmployInfo)
        End If
      Next
      ToolTip = String.Join(vbNewLine, parameterDetails)

      SetHeader()
      Icon = "DataListIcon"
      AccessNodeID = search.AccessModelNode.Guid
      AddCloseCommand(AddressOf OnCloseSearchResults)
    End Sub
#End Region

#Region "Component Commons"
    Public ReadOnly Property ComponentCommons As M4ComponentsView.EmployComponents.ComponentCommons
      Get
        Return _ComponentCommons
      End Get
    End Property
#End Region

#Region "Search View"
    Public ReadOnly Property SearchView As SearchView
      Get
        Return _SearchView
      End Get
    End Property
#End Region

#Region "Search"
    Public ReadOnly Property Search As M4.EmployModel.Search
      Get
        Return _Search
      End Get
    End Property

    Public ReadOnly Property ResultView As System.Data.DataView
      Get
        ' Returns Nothing, not an empty view, when there is no search or no result yet.
        If Search Is Nothing OrElse Search.Result Is Nothing Then
          Return Nothing
        Else
          Return Search.Result.DefaultView
        End If
      End Get
    End Property

#End Region

#Region "Selection"
    Public ReadOnly Property RowHeight As Double = 25

    ''' <summary>
    ''' Selection is kept only for binding; nothing in this class reads it back except
    ''' SelectedPosition.
    ''' </summary>
    Public Property SelectedItem As System.Data.DataRowView
      Get
        Return _SelectedItem
      End Get
      Set(ByVal value As System.Data.DataRowView)
        _SelectedItem = value
        RaisePropertyChanged("SelectedItem")
      End Set
    End Property
    Private _SelectedItem As System.Data.DataRowView

    Public Property SelectedIndex As Integer
      Get
        Return _SelectedIndex
      End Get
      Set(ByVal value As Integer)
        ' SelectedPosition depends on this value, so both changes are raised here.
        _SelectedIndex = value
        RaisePropertyChanged("SelectedIndex")
        RaisePropertyChanged("SelectedPosition")
      End Set
    End Property
    Private _SelectedIndex As Integer

    Public ReadOnly Property SelectedPosition As Integer
      Get
        ' One-based position for display: SelectedIndex 0 shows as 1.
        Return SelectedIndex + 1
      End Get
    End Property

#End Region

#Region "Close Search Result View"
    Private Sub OnCloseSearchResults(ByVal parameter As Object)
      Try
        ' A No answer leaves the view and all its children untouched.
        If M4View.Messaging.MessageView.Show(Tools.Resources.GetString("QustCloseObject", "[Object]", Header), M4View.Messaging.MessageButtons.YesNo) = M4View.Messaging.MessageResult.No Then Exit Sub

        ComponentCommons.CloseChildren(Me)
        ' If any child stays open, for example an employ whose closing was refused, this view
        ' stays open as well.
        If ChildItems.Count = 0 Then
          Close()
        End If
      Catch ex As Exception
        M4View.Messaging.MessageView.Show("Exception in SearchResultView.OnCloseSearchResults:" & vbNewLine & ex.Message, ex)
      End Try
    End Sub

    Public Sub CloseCloseSearchResults(parentView As M4View.Client.ComponentView)
      'Copy the child views, as ChildItems is changed when a child is closing
      Dim children As New List(Of M4View.Client.ComponentView)
      For Each component As M4View.Client.ComponentView In parentView.ChildItems
        children.Add(component)
      Next
      For Each childComponentView As M4View.Client.ComponentView In children
        ' Depth first: a child's own children are closed before the child. A child is closed only
        ' when none of its children remain.
        CloseCloseSearchResults(childComponentView)
        If childComponentView.ChildItems.Count = 0 Then
          If TypeOf childComponentView Is EmployView Then
            ' Employ views go through CloseEmploy instead of Close, so their own closing handling
            ' runs.
            ComponentCommons.CloseEmploy(childComponentView)
          Else
            childComponentView.Close()
          End If
        End If
      Next
    End Sub
#End Region

#Region "Refresh"
    Public Sub Refresh()
      ' RefreshOnly is set before reading, in the same way as EmployView.SearchNext.
      Search.RefreshOnly = True
      Search.AccessModelNode.SearchReaderObject.ReadSearchResult(Search)
      SelectedIndex = 0
      SetHeader()
      ' Bindings get the ResultView change so they pick up the reread result's DefaultView.
      RaisePropertyChanged("ResultView")
    End Sub
#End Region

#Region "Set Header"
    Private Sub SetHeader()
      Dim headerTexts As New Dictionary(Of String, String)
      ' The row count is formatted with the invariant culture. With 12 rows, [Count] becomes "12"
      ' and [Object] becomes the node header.
      headerTexts.Add("[Count]", Search.Result.Rows.Count.ToString(M4.M4App.InvariantCulture))
      headerTexts.Add("[Object]", Search.AccessModelNode.Header)
      Header = Tools.Resources.GetString("VerbCountObjectFound", headerTexts)
    End Sub
#End Region

  End Class
End Namespace
