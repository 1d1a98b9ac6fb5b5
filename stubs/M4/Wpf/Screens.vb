' Stand-in for WPF controls of the maker's framework: the screens the main window shows and the
' message window and control.
Imports System.Windows
Imports System.Windows.Controls
Imports M4.DataAdapter
Imports M4View.Main
Imports M4View.Messaging

Namespace M4LibWpf.Common

  ''' <summary>
  ''' A screen of the main window: a column of texts and buttons, filled anew each time it is shown.
  ''' </summary>
  Public MustInherit Class ScreenControl
    Inherits UserControl
    Implements M4View.Common.IComponent

    Private ReadOnly panel As New StackPanel With {.Margin = New Thickness(16)}

    Protected Sub New()
      Content = panel
      AddHandler Loaded, Sub()
                           panel.Children.Clear()
                           Fill()
                         End Sub
    End Sub

    Protected MustOverride Sub Fill()

    Protected Sub AddLine(ByVal text As String, Optional ByVal fontSize As Double = 14)
      panel.Children.Add(New TextBlock With {.Text = text, .FontSize = fontSize, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)})
    End Sub

    Protected Sub AddButton(ByVal caption As String, ByVal action As Action)
      Dim button As New Button With {.Content = caption, .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 0, 0, 8)}
      AddHandler button.Click, Sub() action()
      panel.Children.Add(button)
    End Sub

    Protected Shared Sub Request(ByVal controlType As MainControlType)
      M4View.Common.SharedView.MainControlsView.RequestMainControl(controlType)
    End Sub

    ''' <summary>
    ''' A screen holds no unsaved work, so it leaves cancel as it is.
    ''' </summary>
    Public Sub OnClosing(ByRef cancel As Boolean) Implements M4View.Common.IComponent.OnClosing
    End Sub
  End Class

  ''' <summary>
  ''' A screen of fixed lines, the first as its title; a line that is Nothing is left out.
  ''' </summary>
  Public Class TextScreen
    Inherits ScreenControl

    Protected Lines As String()

    Public Sub New(ParamArray ByVal lines As String())
      Me.Lines = lines
    End Sub

    Protected Overrides Sub Fill()
      For index As Integer = 0 To Lines.Length - 1
        If Lines(index) IsNot Nothing Then AddLine(Lines(index), If(index = 0, 20, 14))
      Next
    End Sub
  End Class

End Namespace

Namespace M4LibWpf.MainControls

  Public Class StartControl
    Inherits Common.ScreenControl

    Protected Overrides Sub Fill()
      AddLine("Welcome", 20)
      AddLine("There is no complete DB definition yet.")
      AddButton("DB definitions", Sub() Request(MainControlType.UserDBDefinitions))
    End Sub
  End Class

  Public Class AcceptUsageControl
    Inherits Common.ScreenControl

    Protected Overrides Sub Fill()
      AddLine("Terms of use", 20)
      AddLine("Accept the terms of use of " & M4.M4App.AppProperties.AppName & " to go on.")
      AddButton("Accept", Sub()
                            M4.M4App.UserSettings.UsageAccepted = True
                            Request(MainControlType.Start)
                          End Sub)
    End Sub
  End Class

  Public Class AboutControl
    Inherits Common.ScreenControl

    Protected Overrides Sub Fill()
      AddLine(M4.M4App.AppProperties.AppName, 20)
      AddLine(If(M4.App.LicensingInfo.Info.IsLicensed, "Licensed.", "Not licensed: the client cannot be opened."))
    End Sub
  End Class

  Public Class OptionsControl
    Inherits Common.ScreenControl

    Protected Overrides Sub Fill()
      AddLine("Options", 20)
      AddLine("Language: " & M4.M4App.CurrentCulture.DisplayName)
    End Sub
  End Class

End Namespace

Namespace M4LibWpf.DB

  Public Class UserDBDefinitionsControl
    Inherits Common.ScreenControl

    Protected Overrides Sub Fill()
      AddLine("DB definitions", 20)
      For Each definition As DBDefinition In M4.M4App.DBDefinitions
        AddLine(definition.Name & ": " & If(definition.IsComplete, definition.DatabaseName, "(incomplete)"))
      Next
    End Sub
  End Class

  ''' <summary>
  ''' One button per complete definition; pressing it selects that definition.
  ''' </summary>
  Public Class DBDefinitionSelectorControl
    Inherits Common.ScreenControl

    Protected Overrides Sub Fill()
      AddLine("Select a DB definition", 20)
      For Each definition As DBDefinition In M4.M4App.CompleteDBDefinitions
        AddButton(definition.Name, Sub() M4View.Common.SharedView.BindingView.SetSelectedDBDefinition(definition))
      Next
    End Sub
  End Class

End Namespace

Namespace M4LibWpf.ExceptionControls

  Public Class ClientExceptionControl
    Inherits Common.TextScreen

    Public Sub New(ByVal messageData As MessageData)
      MyBase.New("The client could not be shown.", messageData.Exception.Message, messageData.Exception.ToString)
    End Sub
  End Class

  Public Class DBTestExceptionControl
    Inherits Common.TextScreen

    Public Sub New(ByVal testResult As TestResult)
      MyBase.New("DB test failed: " & testResult.Result.ToString, testResult.Message)
    End Sub
  End Class

End Namespace

Namespace M4LibWpf.Controls

  Public Class MessageControl
    Inherits Common.TextScreen
    Implements IMessageControl

    Public Sub ShowMessage(ByVal message As String, ByVal exception As Exception) Implements IMessageControl.ShowMessage
      Lines = {message, exception?.ToString}
    End Sub
  End Class

End Namespace
