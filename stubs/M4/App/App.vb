' Stand-in for the maker's framework: M4.App, the application's properties, the user's settings,
' the session and the licence.
Namespace M4.App

  ''' <summary>
  ''' The stand-in has no licence: IsLicensed is always False, and nothing (no key, setting, date
  ''' or start) changes that.
  ''' </summary>
  Public NotInheritable Class LicensingInfo
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Info As New LicensingInfo

    Public ReadOnly Property IsLicensed As Boolean
      Get
        Return False
      End Get
    End Property
  End Class

  ''' <summary>
  ''' The application's name and the start-up step in progress, which the splash window shows.
  ''' </summary>
  Public Class AppProperties
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property AppName As String = If(Reflection.Assembly.GetEntryAssembly()?.GetName().Name, "M4")

    Private _CurrentProcess As String = ""
    Public Property CurrentProcess As String
      Get
        Return _CurrentProcess
      End Get
      Set(value As String)
        _CurrentProcess = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProcess"))
      End Set
    End Property
  End Class

  Public Class UserSettings
    ''' <summary>
    ''' True once the user has accepted the terms of use (AcceptUsageControl sets it).
    ''' </summary>
    Public Property UsageAccepted As Boolean
  End Class

  ''' <summary>
  ''' The user's session on the selected database.
  ''' </summary>
  Public Class Session
    Public ReadOnly Property IsOpen As Boolean
    Public ReadOnly Property UserFullName As String
    Public ReadOnly Property DBDefinition As DataAdapter.DBDefinition
    Public ReadOnly Property OpenedAt As Date

    Public Sub OpenSession()
      _UserFullName = M4App.UserFullName
      _DBDefinition = M4App.DBDefinition
      _OpenedAt = Date.Now
      _IsOpen = True
    End Sub
  End Class

End Namespace
