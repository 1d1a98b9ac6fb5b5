' Stand-in for WPF windows of the maker's framework: the splash window, the main window with its
' menu, and the start-up resources, clipboard and file dialog.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports M4View.Main

Namespace M4LibWpf.Common

  Public Class SplashWindow
    Inherits Window

    Public Sub New()
      WindowStyle = WindowStyle.None
      WindowStartupLocation = WindowStartupLocation.CenterScreen
      SizeToContent = SizeToContent.WidthAndHeight
      Dim panel As New StackPanel With {.Margin = New Thickness(24)}
      panel.Children.Add(New TextBlock With {.Text = M4.M4App.AppProperties.AppName, .FontSize = 24})
      Dim status As New TextBlock
      status.SetBinding(TextBlock.TextProperty, New Binding("CurrentProcess") With {.Source = M4.M4App.AppProperties})
      panel.Children.Add(status)
      Content = panel
    End Sub
  End Class

  Public Class ResourceAdapter
    ''' <summary>
    ''' Makes M4App.CurrentCulture the culture of the application's threads.
    ''' </summary>
    Public Shared Sub SetResources()
      Dim culture As CultureInfo = M4.M4App.CurrentCulture
      CultureInfo.DefaultThreadCurrentCulture = culture
      CultureInfo.DefaultThreadCurrentUICulture = culture
      CultureInfo.CurrentCulture = culture
      CultureInfo.CurrentUICulture = culture
    End Sub
  End Class

  ''' <summary>
  ''' The texts of M4.Tools.Resources by key, for XAML bindings such as [VerbSaveObject].
  ''' </summary>
  Public Class ResourceWpf
    Default Public ReadOnly Property Item(ByVal key As String) As String
      Get
        Return M4.Tools.Resources.GetString(key)
      End Get
    End Property
  End Class

  Public Class ClipboardWpf
  End Class

End Namespace

Namespace M4LibWpf.Dialogs

  Public Class FileDialog
  End Class

End Namespace

Namespace M4LibWpf.MainControls

  ''' <summary>
  ''' The main window: a menu with one item per MainControlType above the component shown.
  ''' </summary>
  Public Class MainWindow
    Inherits Window

    Private ReadOnly menu As New Menu
    Private ReadOnly host As New ContentControl

    Public Sub New()
      Title = M4.M4App.AppProperties.AppName
      Width = 900
      Height = 600
      For Each controlType As MainControlType In [Enum].GetValues(GetType(MainControlType))
        Dim item As New MenuItem With {.Header = controlType.ToString, .Tag = controlType}
        AddHandler item.Click, Sub() M4View.Common.SharedView.MainControlsView.RequestMainControl(controlType)
        menu.Items.Add(item)
      Next
      AddHandler M4View.Common.SharedView.MainControlsView.PropertyChanged, AddressOf OnMenuItemChecked
      Dim panel As New DockPanel
      DockPanel.SetDock(menu, Dock.Top)
      panel.Children.Add(menu)
      panel.Children.Add(host)
      Content = panel
    End Sub

    Private Sub OnMenuItemChecked(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
      For Each item As MenuItem In menu.Items
        item.IsChecked = item.Tag.Equals(M4View.Common.SharedView.MainControlsView.CheckedMenuItem)
      Next
    End Sub

    Public Sub ShowComponent(ByVal component As M4View.Common.IComponent)
      host.Content = component
    End Sub

    Public Sub ClearCurrentControl()
      host.Content = Nothing
    End Sub
  End Class

End Namespace
