' Stand-in for the maker's framework: the view tree (M4View.Client) and commands (M4View.Common).
Imports System.Collections.ObjectModel
Imports M4.Tools
Imports M4View.Common

Namespace M4View.Client

  Public Interface IViewComponent
  End Interface

  ''' <summary>
  ''' A view joins its parent's ChildItems when it is made, and leaves them when it closes.
  ''' </summary>
  Public Class ComponentView
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal parent As ComponentView)
      Me.Parent = parent
      If parent IsNot Nothing Then parent.ChildItems.Add(Me)
    End Sub

    Public Property Parent As ComponentView
    Public ReadOnly Property ChildItems As New ObservableCollection(Of ComponentView)
    Public ReadOnly Property ContextMenuItems As New ObservableCollection(Of CommandView)

    Public ReadOnly Property ComponentTypeID As Type
      Get
        Return [GetType]()
      End Get
    End Property

    Private _Header As String
    Public Property Header As String
      Get
        Return _Header
      End Get
      Set(value As String)
        _Header = value
        RaisePropertyChanged("Header")
      End Set
    End Property

    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
      Get
        Return _IsSelected
      End Get
      Set(value As Boolean)
        _IsSelected = value
        RaisePropertyChanged("IsSelected")
      End Set
    End Property

    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Called before the view closes; False keeps it open.
    ''' </summary>
    Public Overridable Function OnClosing() As Boolean
      Return True
    End Function

    Public Overridable Sub Close()
      If Parent IsNot Nothing Then Parent.ChildItems.Remove(Me)
      Parent = Nothing
    End Sub
  End Class

  Public Class EmployComponentView
    Inherits ComponentView

    Public Sub New(ByVal parent As ComponentView)
      MyBase.New(parent)
    End Sub

    Public Sub New(ByVal parent As ComponentView, ByVal excludeFromTree As Boolean)
      MyBase.New(parent)
      Me.ExcludeFromTree = excludeFromTree
    End Sub

    Public ReadOnly Property ExcludeFromTree As Boolean
    Public Property AccessNodeID As Guid
    Public Property ToolTip As String
    Public Property Icon As String
    Public Property CloseCommand As CommandView

    ''' <summary>
    ''' Makes the close command, which runs OnClose.
    ''' </summary>
    Public Sub AddCloseCommand()
      AddCloseCommand(AddressOf OnClose)
    End Sub

    Public Sub AddCloseCommand(ByVal commandMethod As ICommandFunction)
      CloseCommand = New CommandView(commandMethod) With {.Header = Resources.GetString("VerbCloseObject", "[Object]", Header)}
      ContextMenuItems.Add(CloseCommand)
    End Sub

    Protected Overridable Sub OnClose(ByVal parameter As Object)
      If OnClosing() Then Close()
    End Sub
  End Class

End Namespace

Namespace M4View.Common

  Public Delegate Sub ICommandFunction(ByVal parameter As Object)

  ''' <summary>
  ''' Runs its command function with its Parameter, or with the parameter it is executed with.
  ''' </summary>
  Public Class CommandView
    Implements System.Windows.Input.ICommand

    Private ReadOnly _CommandMethod As ICommandFunction

    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub New(ByVal commandMethod As ICommandFunction)
      _CommandMethod = commandMethod
    End Sub

    Public Property Header As String
    Public Property Icon As String
    Public Property IsVisible As Boolean = True
    Public Property Parameter As Object

    Private _IsEnabled As Boolean = True
    Public Property IsEnabled As Boolean
      Get
        Return _IsEnabled
      End Get
      Set(value As Boolean)
        _IsEnabled = value
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
      End Set
    End Property

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
      Return IsEnabled
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
      _CommandMethod(If(Me.Parameter, parameter))
    End Sub
  End Class

End Namespace
