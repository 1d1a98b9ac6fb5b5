' Describes one field template rule: an optional access model key, access field key and data type
' that pick the fields it applies to, plus a class definition naming the type to instantiate. That
' type must implement IEmployFieldTemplate. A blank key and the None data type act as wildcards
' when EmployFieldTemplates searches its list. The class definition is created on first read, and
' its property changes are re-raised from this object with a DataTemplate. prefix so listeners see
' nested edits.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports M4.ApplicationModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace EmployComponents

  <DataContract()>
  Public Class EmployFieldTemplate
    Inherits AppModelItem

    Sub New(appModelitem As AppModelItem)
      MyBase.New(appmodelItem)
    End Sub

    <Browsable(False)>
    <IgnoreDataMember>
    Public Overrides ReadOnly Property Header As String
      Get
        ' Title <> "" is also False when Title is Nothing, so an untitled template shows its type
        ' name, EmployFieldTemplate.
        If Title <> "" Then Return Title
        Return Me.GetType.Name
      End Get
    End Property

    Private _AccessModelKey As String
    <DataMember()>
    <Browsable(True)>
    <Category("EmployFieldTemplate")>
    <Description("Key of access model this EmployFieldTemplate is to be used for. Leave blank to use EmployFieldTemplate regardless of the access model key.")>
    Public Property AccessModelKey As String
      Get
        Return _AccessModelKey
      End Get
      Set(value As String)
        _AccessModelKey = value
        RaisePropertyChanged("AccessModelKey")
      End Set
    End Property

    Private _AccessFieldKey As String
    <DataMember()>
    <Browsable(True)>
    <Category("EmployFieldTemplate")>
    <Description("Key of access field this EmployFieldTemplate is to be used for. Leave blank to use EmployFieldTemplate regardless of the access field key.")>
    Public Property AccessFieldKey As String
      Get
        Return _AccessFieldKey
      End Get
      Set(value As String)
        _AccessFieldKey = value
        RaisePropertyChanged("AccessFieldKey")
      End Set
    End Property

    ''' <summary>
    ''' The default None matches a field of any data type in the lookup.
    ''' </summary>
    Private _AccessFieldDataType As M4.ApplicationModel.NullableDataType = M4.ApplicationModel.NullableDataType.None
    <DataMember()>
    <Browsable(True)>
    <Category("EmployFieldTemplate")>
    <Description("DataType of access field this EmployFieldTemplate is to be used for. Set None to use EmployFieldTemplate regardless of the access field DataType.")>
    Public Property AccessFieldDataType As M4.ApplicationModel.NullableDataType
      Get
        Return _AccessFieldDataType
      End Get
      Set(value As M4.ApplicationModel.NullableDataType)
        _AccessFieldDataType = value
        RaisePropertyChanged("AccessFieldDataType")
      End Set
    End Property

#Region "DataTemplate"

    ''' <summary>
    ''' Because the field is WithEvents, each assignment detaches the handler from the previous
    ''' definition and attaches it to the new one, so OnTemplatePropertyChanged follows the current
    ''' instance.
    ''' </summary>
    Private WithEvents _DataTemplate As ClassDefinition

    ''' <summary>
    ''' This returns Nothing for an absent or empty definition so it is not serialized. On load the
    ''' setter reapplies the required interface, so a deserialized definition is checked against
    ''' IEmployFieldTemplate just like one created lazily.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property DataTemplateData As ClassDefinition
      Get
        If _DataTemplate Is Nothing OrElse _DataTemplate.IsEmpty Then Return Nothing
        Return _DataTemplate
      End Get
      Set(value As ClassDefinition)
        _DataTemplate = value
        If value IsNot Nothing Then _DataTemplate.RequiredTypeData = GetType(IEmployFieldTemplate)
        RaisePropertyChanged("DataTemplate")
      End Set
    End Property

    <IgnoreDataMember>
    <Browsable(True)>
    <Category("EmployFieldTemplate")>
    <Description("ClassDefinition of EmployFieldTemplate class. Must implement M4ComponentsView.EmployComponents.IEmployFieldTemplate.")>
    <ExpandableObject>
    Public ReadOnly Property DataTemplate() As ClassDefinition
      Get
        ' The definition is created on first read with this template as owner, so the property
        ' never returns Nothing.
        If _DataTemplate Is Nothing Then
          _DataTemplate = New ClassDefinition("EmployFieldTemplate", Me)
          _DataTemplate.RequiredTypeData = GetType(IEmployFieldTemplate)
        End If
        Return _DataTemplate
      End Get
    End Property

    ''' <summary>
    ''' A change named P on the definition is raised here as DataTemplate.P, with the definition
    ''' passed as sender.
    ''' </summary>
    Private Sub OnTemplatePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _DataTemplate.PropertyChanged
      RaisePropertyChanged(sender, "DataTemplate." & e.PropertyName)
    End Sub

#End Region

  End Class

End Namespace
