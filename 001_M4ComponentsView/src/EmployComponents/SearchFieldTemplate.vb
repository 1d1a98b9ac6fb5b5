' Describes one search field template rule: an optional access model key, database column name and
' data type that pick the search fields it applies to, plus a class definition naming a type that
' must implement ISearchFieldTemplate. The property descriptions state that a blank key or None
' means any. The definition is created on first read and omitted from saved data when empty. Its
' property changes are re-raised with a DataTemplate. prefix.
Imports System.Runtime.Serialization
Imports M4
Imports M4.ApplicationModel
Imports M4View.Client
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports System.ComponentModel

Namespace EmployComponents
  <DataContract()>
  Public Class SearchFieldTemplate
    Inherits AppModelItem

    Sub New(appModelitem As AppModelItem)
      MyBase.New(appmodelItem)
    End Sub

    <Browsable(False)>
    <IgnoreDataMember>
    Public Overrides ReadOnly Property Header As String
      Get
        ' An untitled entry, including one whose Title is Nothing, shows its type name,
        ' SearchFieldTemplate.
        If Title <> "" Then Return Title
        Return Me.GetType.Name
      End Get
    End Property

    Private _AccessModelKey As String
    <DataMember()>
    <Browsable(True)>
    <Category("SearchFieldTemplate")>
    <Description("Key of access model this SearchFieldTemplate is to be used for. Leave blank to use SearchFieldTemplate regardless of the access model key.")>
    Public Property AccessModelKey As String
      Get
        Return _AccessModelKey
      End Get
      Set(value As String)
        _AccessModelKey = value
        RaisePropertyChanged("AccessModelKey")
      End Set
    End Property

    ''' <summary>
    ''' This rule is keyed by database column name, where EmployFieldTemplate uses an access field
    ''' key.
    ''' </summary>
    Private _FieldColumnName As String
    <DataMember()>
    <Browsable(True)>
    <Category("SearchFieldTemplate")>
    <Description("Name of database column this SearchFieldTemplate is to be used for. Leave blank to use SearchFieldTemplate regardless of the access field key.")>
    Public Property FieldColumnName As String
      Get
        Return _FieldColumnName
      End Get
      Set(value As String)
        _FieldColumnName = value
        RaisePropertyChanged("FieldColumnName")
      End Set
    End Property

    ''' <summary>
    ''' The default is None, which the description defines as any data type.
    ''' </summary>
    Private _AccessFieldDataType As M4.ApplicationModel.NullableDataType = M4.ApplicationModel.NullableDataType.None
    <DataMember()>
    <Browsable(True)>
    <Category("SearchFieldTemplate")>
    <Description("DataType of access field this SearchFieldTemplate is to be used for. Set None to use SearchFieldTemplate regardless of the access field DataType.")>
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
    ''' WithEvents moves the PropertyChanged handler to each newly assigned definition, so
    ''' OnTemplatePropertyChanged follows the current one.
    ''' </summary>
    Private WithEvents _DataTemplate As ClassDefinition

    ''' <summary>
    ''' An absent or empty definition yields Nothing, so it is left out of the saved data. On load
    ''' the setter reapplies ISearchFieldTemplate as the required type.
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
        If value IsNot Nothing Then _DataTemplate.RequiredTypeData = GetType(ISearchFieldTemplate)
        RaisePropertyChanged("DataTemplate")
      End Set
    End Property

    <IgnoreDataMember>
    <Browsable(True)>
    <Category("SearchFieldTemplate")>
    <Description("ClassDefinition of SearchFieldTemplate class. Must implement M4ComponentsView.EmployComponents.ISearchFieldTemplate.")>
    <ExpandableObject>
    Public ReadOnly Property DataTemplate() As ClassDefinition
      Get
        ' The definition is created on first read with this rule as owner, so the property never
        ' returns Nothing.
        If _DataTemplate Is Nothing Then
          _DataTemplate = New ClassDefinition("SearchFieldTemplate", Me)
          _DataTemplate.RequiredTypeData = GetType(ISearchFieldTemplate)
        End If
        Return _DataTemplate
      End Get
    End Property

    ''' <summary>
    ''' A change named P on the definition is raised as DataTemplate.P, with the definition as
    ''' sender.
    ''' </summary>
    Private Sub OnTemplatePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _DataTemplate.PropertyChanged
      RaisePropertyChanged(sender, "DataTemplate." & e.PropertyName)
    End Sub

#End Region

  End Class

End Namespace
