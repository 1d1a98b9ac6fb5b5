' Holds the list of EmployRowComponent entries and returns the custom row component for an access
' model key. The lookup takes the first entry in list order whose key matches exactly and whose
' class is defined. Changes to the collection raise a property change named Items.
Imports System.Runtime.Serialization
Imports M4
Imports M4.ApplicationModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports System.Collections.Specialized

Namespace EmployComponents
  <DataContract()>
  Public Class EmployRowComponents
    Inherits AppModelItem
    Implements ITitledList

    ''' <summary>
    ''' The owner is stored in ItemParameter, the only serialized member here; data-contract
    ''' deserialization does not run this constructor, so ItemParameter then comes from the saved
    ''' data.
    ''' </summary>
    Sub New(appModelitem As AppModelItem)
      MyBase.New(appmodelItem)
      ItemParameter = New TitledListItemParameter
      ItemParameter.Add(appModelItem)
    End Sub

#Region "ITitledList interface"

    ''' <summary>
    ''' Because the field is WithEvents, assigning a new collection moves the CollectionChanged
    ''' handler to it; adds and removes on the current collection then notify as Items.
    ''' </summary>
    Private WithEvents _Items As TitledListItems
    Public Property Items As TitledListItems Implements ITitledList.Items
      Get
        If _Items Is Nothing Then _Items = New TitledListItems
        Return _Items
      End Get
      Set(value As TitledListItems)
        _Items = value
      End Set
    End Property

    Private Sub OnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
      RaisePropertyChanged("Items")
    End Sub

    <DataMember>
    Private Property ItemParameter As TitledListItemParameter Implements ITitledList.ItemParameter

    Private ReadOnly Property ItemSingularName As String Implements ITitledList.ItemSingularName
      Get
        Return "Employ Control"
      End Get
    End Property

    Private ReadOnly Property ItemPluralName As String Implements ITitledList.ItemPluralName
      Get
        Return "Employ Controls"
      End Get
    End Property

    Private ReadOnly Property ItemType As Type Implements ITitledList.ItemType
      Get
        Return GetType(EmployRowComponent)
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Throws ArgumentNullException for Nothing. Example: with two Emp entries, the first with an
    ''' undefined class and the second defined, the first is skipped and the second's object is
    ''' returned; a key with no entry returns Nothing.
    ''' </summary>
    Public Function GetCustomEmployControl(ByVal accessNodeKey As String) As IEmployRowComponent
      If accessNodeKey Is Nothing Then Throw New ArgumentNullException("accessNodeKey")

      For Each item As EmployRowComponent In Items
        If item.AccessModelKey = accessNodeKey AndAlso item.Component.IsDefined Then
          Dim controlObject As Object
          Try
            controlObject = item.Component.GetObject()
          Catch ex As Exception
            Throw New Exception("Exception in CustomEmployControls.GetCustomEmployControl on customEmployControl.EmployControl.GetObject(): " & ex.Message, ex)
          End Try
          ' A defined match ends the search: Nothing returns Nothing, a wrong type throws, and a
          ' failure inside GetObject was already rethrown with the original as the inner
          ' exception.
          If TypeOf controlObject Is IEmployRowComponent Then
            Return CType(controlObject, IEmployRowComponent)
          ElseIf controlObject Is Nothing Then
            Return Nothing
          Else
            Throw New Exception("Exception in CustomEmployControls.GetCustomEmployControl: EmployControl.GetObject() returned object of type '" & controlObject.GetType.FullName & "'.")
          End If
        End If
      Next

      Return Nothing
    End Function

  End Class

End Namespace
