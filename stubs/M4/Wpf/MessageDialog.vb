' Stand-in for a WPF window of the maker's framework: the message window that MessageView creates.
Imports System.Windows
Imports System.Windows.Controls
Imports M4View.Messaging

Namespace M4LibWpf.Dialogs

  ''' <summary>
  ''' Shows the message modally with one button per answer the buttons allow; closing the window
  ''' without a button answers None.
  ''' </summary>
  Public Class MessageDialog
    Inherits Window
    Implements IMessageWindow

    Private result As MessageResult = MessageResult.None

    Public Function ShowMessage(ByVal title As String, ByVal message As String, ByVal buttons As MessageButtons, ByVal severity As MessageSeverity, ByVal exception As Exception) As MessageResult Implements IMessageWindow.ShowMessage
      Me.Title = If(title = "", severity.ToString, title)
      SizeToContent = SizeToContent.WidthAndHeight
      WindowStartupLocation = WindowStartupLocation.CenterOwner
      Dim panel As New StackPanel With {.Margin = New Thickness(16)}
      panel.Children.Add(New TextBlock With {.Text = message, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 600})
      If exception IsNot Nothing Then panel.Children.Add(New TextBlock With {.Text = exception.Message, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 600})
      Dim answers As MessageResult() = If(buttons = MessageButtons.YesNo, {MessageResult.Yes, MessageResult.No}, {MessageResult.OK})
      Dim row As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
      For Each answer As MessageResult In answers
        Dim button As New Button With {.Content = answer.ToString, .MinWidth = 70, .Margin = New Thickness(8, 12, 0, 0)}
        AddHandler button.Click, Sub()
                                   result = answer
                                   Close()
                                 End Sub
        row.Children.Add(button)
      Next
      panel.Children.Add(row)
      Content = panel
      Dim mainWindow As Window = Application.Current?.MainWindow
      If mainWindow IsNot Nothing AndAlso mainWindow.IsVisible Then Owner = mainWindow
      ShowDialog()
      Return result
    End Function
  End Class

End Namespace
