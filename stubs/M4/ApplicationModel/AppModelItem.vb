' Stand-in for the maker's framework: the serializable app-model items and their titled lists.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace M4.ApplicationModel

  ''' <summary>
  ''' Base of every app-model item. The items of an ITitledList are written with it, so a list
  ''' round-trips through DataContractSerializer. Every loaded data contract deriving from it is a
  ''' known type.
  ''' </summary>
  <DataContract()>
  <KnownType("GetKnownTypes")>
  Public Class AppModelItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
    End Sub

    Public Sub New(ByVal appModelItem As AppModelItem)
      Owner = appModelItem
    End Sub

    Public Property Owner As AppModelItem

    Private _Title As String
    <DataMember(EmitDefaultValue:=False)>
    Public Property Title As String
      Get
        Return _Title
      End Get
      Set(value As String)
        _Title = value
        RaisePropertyChanged("Title")
      End Set
    End Property

    Public Overridable ReadOnly Property Header As String
      Get
        Return Title
      End Get
    End Property

    <DataMember(EmitDefaultValue:=False)>
    Private Property TitledListItemsData As List(Of AppModelItem)
      Get
        Dim list As ITitledList = TryCast(Me, ITitledList)
        If list Is Nothing OrElse list.Items.Count = 0 Then Return Nothing
        Return New List(Of AppModelItem)(list.Items)
      End Get
      Set(value As List(Of AppModelItem))
        If value IsNot Nothing AndAlso TypeOf Me Is ITitledList Then CType(Me, ITitledList).Items = New TitledListItems(value)
      End Set
    End Property

    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
      RaisePropertyChanged(Me, propertyName)
    End Sub

    Protected Sub RaisePropertyChanged(ByVal sender As Object, ByVal propertyName As String)
      RaiseEvent PropertyChanged(sender, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Shared Function GetKnownTypes() As IEnumerable(Of Type)
      Dim types As New List(Of Type)
      For Each assembly In AppDomain.CurrentDomain.GetAssemblies()
        If assembly.IsDynamic Then Continue For
        Dim assemblyTypes As Type()
        Try
          assemblyTypes = assembly.GetTypes()
        Catch ex As Reflection.ReflectionTypeLoadException
          assemblyTypes = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        For Each candidate In assemblyTypes
          If candidate.IsSubclassOf(GetType(AppModelItem)) AndAlso Not candidate.IsGenericTypeDefinition AndAlso candidate.IsDefined(GetType(DataContractAttribute), False) Then types.Add(candidate)
        Next
      Next
      Return types
    End Function
  End Class

  Public Interface ITitledList
    Property Items As TitledListItems
    Property ItemParameter As TitledListItemParameter
    ReadOnly Property ItemSingularName As String
    ReadOnly Property ItemPluralName As String
    ReadOnly Property ItemType As Type
  End Interface

  Public Class TitledListItems
    Inherits ObservableCollection(Of AppModelItem)

    Public Sub New()
    End Sub

    Public Sub New(ByVal items As IEnumerable(Of AppModelItem))
      MyBase.New(items)
    End Sub
  End Class

  ''' <summary>
  ''' The constructor arguments of a new list item: the owner of the list.
  ''' </summary>
  <CollectionDataContract()>
  Public Class TitledListItemParameter
    Inherits List(Of AppModelItem)
  End Class

  ''' <summary>
  ''' Names a class by its full name. GetObject finds it among the loaded assemblies, checks it
  ''' against RequiredTypeData and creates it.
  ''' </summary>
  <DataContract()>
  Public Class ClassDefinition
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal name As String, ByVal owner As AppModelItem)
      Me.Name = name
      Me.Owner = owner
    End Sub

    <DataMember()>
    Public Property Name As String

    Public Property Owner As AppModelItem

    Private _ClassName As String
    <DataMember(EmitDefaultValue:=False)>
    Public Property ClassName As String
      Get
        Return _ClassName
      End Get
      Set(value As String)
        _ClassName = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ClassName"))
      End Set
    End Property

    <IgnoreDataMember>
    Public Property RequiredTypeData As Type

    Public ReadOnly Property IsEmpty As Boolean
      Get
        Return String.IsNullOrWhiteSpace(ClassName)
      End Get
    End Property

    Public ReadOnly Property IsDefined As Boolean
      Get
        Return Not IsEmpty
      End Get
    End Property

    Public Function GetObject() As Object
      If IsEmpty Then Return Nothing
      Dim definedType As Type = Type.GetType(ClassName)
      If definedType Is Nothing Then
        For Each assembly In AppDomain.CurrentDomain.GetAssemblies()
          definedType = assembly.GetType(ClassName)
          If definedType IsNot Nothing Then Exit For
        Next
      End If
      If definedType Is Nothing Then Throw New TypeLoadException("Class '" & ClassName & "' was not found.")
      If RequiredTypeData IsNot Nothing AndAlso Not RequiredTypeData.IsAssignableFrom(definedType) Then
        Throw New InvalidCastException("Class '" & definedType.FullName & "' does not implement '" & RequiredTypeData.FullName & "'.")
      End If
      Return Activator.CreateInstance(definedType)
    End Function
  End Class

End Namespace
