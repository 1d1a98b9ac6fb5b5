' Stand-in for the maker's framework: messages to the user (M4View.Messaging). The window type set
' in ImplementationTypeWindow answers; with none set, the console does.
Namespace M4View.Messaging

  Public Enum MessageButtons
    OK
    YesNo
  End Enum

  Public Enum MessageResult
    None
    OK
    Yes
    No
  End Enum

  Public Enum MessageSeverity
    Information
    Warning
    [Error]
  End Enum

  ''' <summary>
  ''' The message window that MessageView creates from ImplementationTypeWindow.
  ''' </summary>
  Public Interface IMessageWindow
    Function ShowMessage(ByVal title As String, ByVal message As String, ByVal buttons As MessageButtons, ByVal severity As MessageSeverity, ByVal exception As Exception) As MessageResult
  End Interface

  Partial Public Class MessageView
    Public Shared Property ImplementationTypeWindow As Type

    Public Shared Function Show(ByVal message As String, ByVal exception As Exception) As MessageResult
      Try
        Return ShowMessage("", message, MessageButtons.OK, MessageSeverity.Error, exception)
      Catch ex As Exception
        Return MessageResult.None
      End Try
    End Function

    Public Shared Function Show(ByVal exception As Exception) As MessageResult
      Return Show(exception.Message, exception)
    End Function

    Public Shared Function Show(ByVal message As String, ByVal severity As MessageSeverity) As MessageResult
      Return ShowMessage("", message, MessageButtons.OK, severity, Nothing)
    End Function

    Public Shared Function Show(ByVal message As String, ByVal buttons As MessageButtons) As MessageResult
      Return ShowMessage("", message, buttons, MessageSeverity.Information, Nothing)
    End Function

    Public Shared Function Show(ByVal title As String, ByVal message As String, ByVal buttons As MessageButtons) As MessageResult
      Return ShowMessage(title, message, buttons, MessageSeverity.Information, Nothing)
    End Function

    Private Shared Function ShowMessage(ByVal title As String, ByVal message As String, ByVal buttons As MessageButtons, ByVal severity As MessageSeverity, ByVal exception As Exception) As MessageResult
      If ImplementationTypeWindow IsNot Nothing Then
        Dim window = CType(Activator.CreateInstance(ImplementationTypeWindow), IMessageWindow)
        Return window.ShowMessage(title, message, buttons, severity, exception)
      End If
      Console.WriteLine(severity.ToString & ": " & If(title = "", "", title & ": ") & message)
      If buttons = MessageButtons.OK Then Return MessageResult.OK
      Console.Write("[yes/no] ")
      Dim answer As String = Console.ReadLine()
      Return If(answer IsNot Nothing AndAlso answer.Trim.StartsWith("y", StringComparison.OrdinalIgnoreCase), MessageResult.Yes, MessageResult.No)
    End Function
  End Class

End Namespace
