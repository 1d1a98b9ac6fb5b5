' Stand-in for the maker's framework: the parts of the client application model that the WPF
' program's start reads (client control, group reader, roles).
Namespace M4.ApplicationModel

  Partial Public Class ClientAppModel
    ''' <summary>
    ''' The class that reads the role keys of a user's groups; empty when the model has none.
    ''' </summary>
    Public Property GroupReader As New ClassDefinition("GroupReader", Nothing) With {.RequiredTypeData = GetType(IGroupReader)}

    ''' <summary>
    ''' A group reader made from GroupReader; Nothing when GroupReader is empty.
    ''' </summary>
    Public ReadOnly Property GroupReaderObject As IGroupReader
      Get
        Return CType(GroupReader.GetObject(), IGroupReader)
      End Get
    End Property

    Public ReadOnly Property Roles As New Roles
  End Class

  Partial Public Class ComponentModel
    ''' <summary>
    ''' The class of the client's main control.
    ''' </summary>
    Public Property ClientControl As New ClassDefinition("ClientControl", Nothing) With {.RequiredTypeData = GetType(M4View.Common.IComponent)}

    ''' <summary>
    ''' A new client control made from ClientControl; Nothing when ClientControl is empty.
    ''' </summary>
    Public ReadOnly Property ClientComponentObject As M4View.Common.IComponent
      Get
        Return CType(ClientControl.GetObject(), M4View.Common.IComponent)
      End Get
    End Property
  End Class

  Public Interface IGroupReader
    ''' <summary>
    ''' The role keys of the groups the user belongs to.
    ''' </summary>
    Function GetRoles(ByVal userFullName As String) As IEnumerable(Of String)
  End Interface

  Public Class Role
    Public Property Key As String
    Public Property Title As String
  End Class

  ''' <summary>
  ''' The roles the client model defines, by key.
  ''' </summary>
  Public Class Roles
    Private ReadOnly items As New Dictionary(Of String, Role)

    Public ReadOnly Property RoleKeys As ICollection(Of String)
      Get
        Return items.Keys
      End Get
    End Property

    Public Sub Add(ByVal role As Role)
      items.Add(role.Key, role)
    End Sub

    Public Function GetRole(ByVal roleKey As String) As Role
      Return items(roleKey)
    End Function
  End Class

End Namespace
