' Stand-in for the maker's framework: the members of M4App that the WPF program's start uses.
Imports M4.ApplicationModel
Imports M4.DataAdapter

Namespace M4

  Partial Public Class M4App

    Public Shared ReadOnly Property AppProperties As New App.AppProperties
    Public Shared ReadOnly Property UserSettings As New App.UserSettings
    Public Shared ReadOnly Property Session As New App.Session

    ''' <summary>
    ''' The roles granted to the current user.
    ''' </summary>
    Public Shared ReadOnly Property UserRoles As New List(Of Role)

    ''' <summary>
    ''' The store that the DB test checks the selected definition against.
    ''' </summary>
    Public Shared Property DBAdapter As New DBAdapter

    ''' <summary>
    ''' Every DB definition of the user, complete or not.
    ''' </summary>
    Public Shared ReadOnly Property DBDefinitions As New List(Of DBDefinition)

    ''' <summary>
    ''' The definitions that name a database, in the order of DBDefinitions.
    ''' </summary>
    Public Shared ReadOnly Property CompleteDBDefinitions As List(Of DBDefinition)
      Get
        Return DBDefinitions.Where(Function(definition) definition.IsComplete).ToList()
      End Get
    End Property

    Public Shared Event DBDefinitionChanged As EventHandler

    Private Shared _DBDefinition As DBDefinition

    ''' <summary>
    ''' The selected definition. Setting another one raises DBDefinitionChanged.
    ''' </summary>
    Public Shared Property DBDefinition As DBDefinition
      Get
        Return _DBDefinition
      End Get
      Set(value As DBDefinition)
        If value Is _DBDefinition Then Exit Property
        _DBDefinition = value
        RaiseEvent DBDefinitionChanged(Nothing, EventArgs.Empty)
      End Set
    End Property

  End Class

End Namespace
