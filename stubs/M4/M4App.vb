' Stand-in for the maker's framework: the application's shared state.
Imports System.Globalization
Imports M4.ApplicationModel
Imports M4.DataAdapter

Namespace M4

  Partial Public Class M4App
    Public Shared Property CurrentCulture As CultureInfo = CultureInfo.CurrentCulture

    Public Shared ReadOnly Property InvariantCulture As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' The current culture writes its short time with a 12-hour clock.
    ''' </summary>
    Public Shared ReadOnly Property Is12HourClockCulture As Boolean
      Get
        Return CurrentCulture.DateTimeFormat.ShortTimePattern.Contains("h")
      End Get
    End Property

    Public Shared Property ClientAppModel As ClientAppModel

    Public Shared Property UserFullName As String = Environment.UserName

    Public Shared ReadOnly Property OpenLockAdapter As New LockAdapter

    Public Shared ReadOnly Property EditLockAdapter As New LockAdapter
  End Class

End Namespace
