' Stand-in for the maker's framework: the view side of the main window (screens, menu requests,
' DB definition binding, clipboard) and the embedded message control.
Namespace M4View.Common

  ''' <summary>
  ''' A screen the main window shows.
  ''' </summary>
  Public Interface IComponent
    ''' <summary>
    ''' Called when the user has agreed to close the application; setting cancel keeps it open.
    ''' </summary>
    Sub OnClosing(ByRef cancel As Boolean)
  End Interface

  Public Class ClipboardView
    Public Shared Property ImplementationType As Type
  End Class

  Public Class SharedView
    Public Shared ReadOnly Property MainControlsView As New M4View.Main.MainControlsView
    Public Shared ReadOnly Property BindingView As New M4View.Main.BindingView
  End Class

End Namespace

Namespace M4View.Main

  Public Enum MainControlType
    Start
    UserDBDefinitions
    DBDefinitionSelection
    SystemDBDefinitions
    CommandModelEditor
    Client
    About
    Options
  End Enum

  ''' <summary>
  ''' The main menu: a request for a screen, and the item of the screen shown.
  ''' </summary>
  Public Class MainControlsView
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event MainControlRequest(ByVal mainControlType As MainControlType)

    Public ReadOnly Property CheckedMenuItem As MainControlType?

    Public Sub RequestMainControl(ByVal mainControlType As MainControlType)
      RaiseEvent MainControlRequest(mainControlType)
    End Sub

    Public Sub SetCheckedMenuItem(ByVal item As MainControlType)
      _CheckedMenuItem = item
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CheckedMenuItem"))
    End Sub
  End Class

  Public Class BindingView
    ''' <summary>
    ''' Makes the definition the selected one (M4App.DBDefinition).
    ''' </summary>
    Public Sub SetSelectedDBDefinition(ByVal definition As M4.DataAdapter.DBDefinition)
      M4.M4App.DBDefinition = definition
    End Sub
  End Class

End Namespace

Namespace M4View.Messaging

  ''' <summary>
  ''' A message shown inside the main window instead of a dialog.
  ''' </summary>
  Public Interface IMessageControl
    Inherits M4View.Common.IComponent

    Sub ShowMessage(ByVal message As String, ByVal exception As Exception)
  End Interface

  Partial Public Class MessageView
    ''' <summary>
    ''' The class implementing IMessageControl that GetControl creates.
    ''' </summary>
    Public Shared Property ImplementationTypeControl As Type

    Public Shared Function GetControl(ByVal message As String, ByVal exception As Exception) As IMessageControl
      If ImplementationTypeControl Is Nothing Then Throw New InvalidOperationException("MessageView.ImplementationTypeControl is not set.")
      Dim control As IMessageControl = CType(Activator.CreateInstance(ImplementationTypeControl), IMessageControl)
      control.ShowMessage(message, exception)
      Return control
    End Function
  End Class

  ''' <summary>
  ''' An exception with the message to show for it.
  ''' </summary>
  Public Class MessageData
    Public Sub New(ByVal exception As Exception)
      Me.Exception = exception
    End Sub

    Public ReadOnly Property Exception As Exception
  End Class

End Namespace

Namespace M4.Dialogs

  Public Class FileDialogView
    Public Shared Property ImplementationType As Type
  End Class

End Namespace
