' Describes one custom row component: the access model key it belongs to and a class definition
' naming a type that must implement IEmployRowComponent. The definition is created lazily and
' serialized only when it is not empty. Its change notifications are re-raised from this object
' with a Component. prefix.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports M4.ApplicationModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace EmployComponents
  <DataContract()>
  Public Class EmployRowComponent
    Inherits AppModelItem

    Sub New(appModelitem As AppModelItem)
      MyBase.New(appmodelItem)
    End Sub

    <Browsable(False)>
    <IgnoreDataMember>
    Public Overrides ReadOnly Property Header As String
      Get
        ' An untitled entry, including one whose Title is Nothing, shows its type name,
        ' EmployRowComponent.
        If Title <> "" Then Return Title
        Return Me.GetType.Name
      End Get
    End Property

    ''' <summary>
    ''' EmployRowComponents.GetCustomEmployControl compares this key exactly, with no wildcard: a
    ''' blank key matches only an empty query key.
    ''' </summary>
    Private _AccessModelKey As String
    <DataMember()>
    <Browsable(True)>
    <Category("EmployControl")>
    <Description("AccessModelKey of access model this EmployControl is used for.")>
    Public Property AccessModelKey As String
      Get
        Return _AccessModelKey
      End Get
      Set(value As String)
        _AccessModelKey = value
        RaisePropertyChanged("AccessModelKey")
      End Set
    End Property

#Region "Component"

    ''' <summary>
    ''' WithEvents moves the PropertyChanged handler to each newly assigned definition.
    ''' </summary>
    Private WithEvents _Component As ClassDefinition

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property ComponentData As ClassDefinition
      Get
        If _Component Is Nothing OrElse _Component.IsEmpty Then Return Nothing
        Return _Component
      End Get
      Set(value As ClassDefinition)
        _Component = value
        ' The required interface is reapplied to a definition set during deserialization, so it is
        ' checked against IEmployRowComponent like a lazily created one.
        If value IsNot Nothing Then _Component.RequiredTypeData = GetType(IEmployRowComponent)
        RaisePropertyChanged("Component")
      End Set
    End Property

    <IgnoreDataMember>
    <Browsable(True)>
    <Category("EmployRowComponent")>
    <Description("ClassDefinition of custom EmployRowComponent. Must implement M4ComponentsView.EmployComponents.IEmployRowComponent.")>
    <ExpandableObject>
    Public ReadOnly Property Component() As ClassDefinition
      Get
        If _Component Is Nothing Then
          _Component = New ClassDefinition("EmployRowComponent", Me)
          _Component.RequiredTypeData = GetType(IEmployRowComponent)
        End If
        Return _Component
      End Get
    End Property

    ''' <summary>
    ''' A change named P on the definition is raised as Component.P.
    ''' </summary>
    Private Sub OnControlPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _Component.PropertyChanged
      RaisePropertyChanged(sender, "Component." & e.PropertyName)
    End Sub

#End Region

  End Class

End Namespace
