' Holds the settings shared by the employ components: which dialog to use for save, close,
' save-and-close and delete, whether to open the next item, and three lists of row components,
' field templates and search field templates. Each list is exposed twice. The public property
' always yields a list, creating an empty one owned by this object on first read. A private
' serialized twin yields Nothing for an absent or empty list, so nothing is written for it.
' Delegate fields let the hosting views supply close, save, read and child-handling behaviour at
' run time; they are not data members and are not persisted.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports M4.ApplicationModel
Imports M4View
Imports M4View.Client
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace EmployComponents

  <DataContract()>
  Public Class ComponentCommons
    Inherits AppModelItem

    Public Delegate Function ICloseEmploy(ByVal employView As EmployElements.EmployView) As Boolean
    Public Delegate Sub IOnEmployViewAdded(ByVal parentView As ComponentView, ByVal addedView As ComponentView)
    Public Delegate Sub ICloseChildren(ByVal parentView As ComponentView)
    Public Delegate Sub ISaveEmploy(ByVal employView As EmployElements.EmployView)
    Public Delegate Sub IReadEmploy(ByVal resultRow As DataRow, ByVal search As M4.EmployModel.Search, ByVal parentView As ComponentView)
    ''' <summary>
    ''' MemberwiseClone makes a shallow copy: the clone shares the same list objects and delegate
    ''' targets as the original, so editing a list through either copy changes both.
    ''' </summary>
    Public Function Clone() As ComponentCommons
      Return CType(MemberwiseClone(), ComponentCommons)
    End Function

    ''' <summary>
    ''' Each setter in this class raises its change notification under the public property name, so
    ''' bound property-grid editors refresh.
    ''' </summary>
    Private _SaveDialogType As EmployElements.SaveDialogType = EmployElements.SaveDialogType.EditedFields
    <DataMember()>
    <Browsable(True)>
    <Category("ComponentCommons")>
    Public Property SaveDialogType As EmployElements.SaveDialogType
      Get
        Return _SaveDialogType
      End Get
      Set(value As EmployElements.SaveDialogType)
        _SaveDialogType = value
        RaisePropertyChanged("SaveDialogType")
      End Set
    End Property


    Private _CloseDialogType As EmployElements.CloseDialogType = EmployElements.CloseDialogType.None
    <DataMember()>
    <Browsable(True)>
    <Category("ComponentCommons")>
    Public Property CloseDialogType As EmployElements.CloseDialogType
      Get
        Return _CloseDialogType
      End Get
      Set(value As EmployElements.CloseDialogType)
        _CloseDialogType = value
        RaisePropertyChanged("CloseDialogType")
      End Set
    End Property
    Private _SaveAndCloseDialogType As EmployElements.SaveAndCloseDialogType = EmployElements.SaveAndCloseDialogType.EditedFields
    <DataMember()>
    <Browsable(True)>
    <Category("ComponentCommons")>
    Public Property SaveAndCloseDialogType As EmployElements.SaveAndCloseDialogType
      Get
        Return _SaveAndCloseDialogType
      End Get
      Set(value As EmployElements.SaveAndCloseDialogType)
        _SaveAndCloseDialogType = value
        RaisePropertyChanged("SaveAndCloseDialogType")
      End Set
    End Property

    Private _DeleteDialogType As EmployElements.DeleteDialogType = EmployElements.DeleteDialogType.OkCancel
    <DataMember()>
    <Browsable(True)>
    <Category("ComponentCommons")>
    Public Property DeleteDialogType As EmployElements.DeleteDialogType
      Get
        Return _DeleteDialogType
      End Get
      Set(value As EmployElements.DeleteDialogType)
        _DeleteDialogType = value
        RaisePropertyChanged("DeleteDialogType")
      End Set
    End Property

    Private _OpenNext As Boolean = True
    <DataMember()>
    <Browsable(True)>
    <Category("ComponentCommons")>
    Public Property OpenNext As Boolean
      Get
        Return _OpenNext
      End Get
      Set(value As Boolean)
        _OpenNext = value
        RaisePropertyChanged("OpenNext")
      End Set
    End Property

    ''' <summary>
    ''' None of these fields is marked DataMember, so each is Nothing after deserialization until
    ''' the host assigns it; invoking one that is still Nothing throws NullReferenceException.
    ''' </summary>
    Public AddEmploy As IOnEmployViewAdded
    Public CloseEmploy As ICloseEmploy
    Public CloseChildren As ICloseChildren
        Public SaveEmploy as ISaveEmploy
    Public ReadEmploy as IReadEmploy

    ' ############################################################

    Private _EmployControls As EmployRowComponents
    ''' <summary>
    ''' This is the serialization twin of EmployControls. Returning Nothing for a missing or empty
    ''' list, together with EmitDefaultValue:=False, leaves the member out of the saved data. On
    ''' load the setter stores the list and notifies under the public name.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property EmployControlsData As EmployRowComponents
      Get
        If _EmployControls Is Nothing OrElse _EmployControls.Items.Count = 0 Then Return Nothing
        Return _EmployControls
      End Get
      Set(value As EmployRowComponents)
        _EmployControls = value
        RaisePropertyChanged("EmployControls")
      End Set
    End Property
    ''' <summary>
    ''' This never returns Nothing, because the first read creates an empty list owned by this
    ''' object, so callers can add items without a null check.
    ''' </summary>
    <IgnoreDataMember>
    <Browsable(True)>
    <Category("ComponentCommons")>
    <Description("ClassDefinition of custom employ controls. Must implement IEmployControls.")>
    Public Property EmployControls As EmployRowComponents
      Get
        If _EmployControls Is Nothing Then _EmployControls = New EmployRowComponents(Me)
        Return _EmployControls
      End Get
      Set(value As EmployRowComponents)
        _EmployControls = value
        RaisePropertyChanged("EmployControls")
      End Set
    End Property

    ' ############################################################

    Private _EmployFieldTemplates As EmployFieldTemplates
    ''' <summary>
    ''' This follows the same pattern as EmployControlsData: an empty or absent template list is not
    ''' written, and loading notifies as EmployFieldTemplates.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property EmployFieldTemplatesData As EmployFieldTemplates
      Get
        If _EmployFieldTemplates Is Nothing OrElse _EmployFieldTemplates.Items.Count = 0 Then Return Nothing
        Return _EmployFieldTemplates
      End Get
      Set(value As EmployFieldTemplates)
        _EmployFieldTemplates = value
        RaisePropertyChanged("EmployFieldTemplates")
      End Set
    End Property
    <IgnoreDataMember>
    <Browsable(True)>
    <Category("ComponentCommons")>
    <Description("List of custom EmployFieldTemplates.")>
    Public Property EmployFieldTemplates As EmployFieldTemplates
      Get
        If _EmployFieldTemplates Is Nothing Then _EmployFieldTemplates = New EmployFieldTemplates(Me)
        Return _EmployFieldTemplates
      End Get
      Set(value As EmployFieldTemplates)
        _EmployFieldTemplates = value
        RaisePropertyChanged("EmployFieldTemplates")
      End Set
    End Property

    ' ############################################################

    Private _SearchFieldTemplates As SearchFieldTemplates
    ''' <summary>
    ''' This follows the same pattern again for search field templates; an empty list is omitted
    ''' from the saved data.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property SearchFieldTemplatesData As SearchFieldTemplates
      Get
        If _SearchFieldTemplates Is Nothing OrElse _SearchFieldTemplates.Items.Count = 0 Then Return Nothing
        Return _SearchFieldTemplates
      End Get
      Set(value As SearchFieldTemplates)
        _SearchFieldTemplates = value
        RaisePropertyChanged("SearchFieldTemplates")
      End Set
    End Property
    <IgnoreDataMember>
    <Browsable(True)>
    <Category("ComponentCommons")>
    <Description("List of custom SearchFieldTemplates.")>
    Public Property SearchFieldTemplates As SearchFieldTemplates
      Get
        ' The search field template list is lazily created with this object as owner, so it is
        ' never Nothing when read.
        If _SearchFieldTemplates Is Nothing Then _SearchFieldTemplates = New SearchFieldTemplates(Me)
        Return _SearchFieldTemplates
      End Get
      Set(value As SearchFieldTemplates)
        _SearchFieldTemplates = value
        RaisePropertyChanged("SearchFieldTemplates")
      End Set
    End Property


  End Class

End Namespace
