' Keeps an ordered list of EmployFieldTemplate rules and resolves, for one field, the template
' object to use. GetEmployFieldTemplate walks the list in order. The first rule that matches on
' model key, field key and data type and has a defined class decides the result; blank keys and
' None count as matches. Failures while creating the object are rethrown, wrapped with the
' original exception as the inner exception.
Imports System.Runtime.Serialization
Imports M4
Imports M4.ApplicationModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace EmployComponents
  <DataContract()>
  Public Class EmployFieldTemplates
    Inherits AppModelItem
    Implements ITitledList

    ''' <summary>
    ''' The owner is recorded in ItemParameter, the only serialized member of this class;
    ''' data-contract deserialization does not run this constructor.
    ''' </summary>
    Sub New(appModelitem As AppModelItem)
      MyBase.New(appmodelItem)
      ItemParameter = New TitledListItemParameter
      ItemParameter.Add(appModelItem)
    End Sub

#Region "ITitledList interface"

    Private _Items As TitledListItems
    Public Property Items As TitledListItems Implements ITitledList.Items
      Get
        If _Items Is Nothing Then _Items = New TitledListItems
        Return _Items
      End Get
      Set(value As TitledListItems)
        _Items = value
      End Set
    End Property

    <DataMember>
    Private Property ItemParameter As TitledListItemParameter Implements ITitledList.ItemParameter

    Private ReadOnly Property ItemSingularName As String Implements ITitledList.ItemSingularName
      Get
        Return "Employ Field Template"
      End Get
    End Property

    Private ReadOnly Property ItemPluralName As String Implements ITitledList.ItemPluralName
      Get
        Return "Employ Field Templates"
      End Get
    End Property

    Private ReadOnly Property ItemType As Type Implements ITitledList.ItemType
      Get
        Return GetType(EmployFieldTemplate)
      End Get
    End Property

#End Region


    ''' <summary>
    ''' Both keys must be non-Nothing or ArgumentNullException is thrown. Example: with rules A
    ''' (model blank, field Name, type None) and B (model Emp, field blank, type String), a query
    ''' for Emp, Name, String matches A first and returns A's object, because list order decides,
    ''' not how specific a rule is.
    ''' </summary>
    Public Function GetEmployFieldTemplate(ByVal accessNodeKey As String, ByVal accessFieldKey As String, ByVal accessFieldDataType As M4.ApplicationModel.DataType) As IEmployFieldTemplate
      If accessNodeKey Is Nothing Then Throw New ArgumentNullException("accessNodeKey")
      If accessFieldKey Is Nothing Then Throw New ArgumentNullException("accessFieldKey")

      For Each item As EmployFieldTemplate In Items
        ' VB string equality treats Nothing as "", so an unset key also acts as a wildcard.
        If item.AccessModelKey = "" OrElse item.AccessModelKey = accessNodeKey Then
          If item.AccessFieldKey = "" OrElse item.AccessFieldKey = accessFieldKey Then
            ' The DataType argument is converted to NullableDataType so it can be compared with
            ' the rule's value.
            If item.AccessFieldDataType = ApplicationModel.NullableDataType.None OrElse item.AccessFieldDataType = CType(accessFieldDataType, ApplicationModel.NullableDataType) Then
              ' A matching rule without a defined class is skipped, and the search continues with
              ' later rules.
              If item.DataTemplate.IsDefined Then
                Dim templateObject As Object
                Try
                  templateObject = item.DataTemplate.GetObject()
                Catch ex As Exception
                  Throw New Exception("Exception in EmployFieldTemplates.GetEmployFieldTemplate on employFieldTemplate.FieldTemplate.GetObject(): " & ex.Message, ex)
                End Try
                ' Once a defined rule matches, the search ends: an object of Nothing returns
                ' Nothing without trying later rules, and an object of another type throws.
                If TypeOf templateObject Is IEmployFieldTemplate Then
                  Return CType(templateObject, IEmployFieldTemplate)
                ElseIf templateObject Is Nothing Then
                  Return Nothing
                Else
                  Throw New Exception("Exception in EmployFieldTemplates.GetEmployFieldTemplate: employFieldTemplate.FieldTemplate.GetObject() returned object of type '" & templateObject.GetType.FullName & "'.")
                End If
              End If
            End If
          End If
        End If
      Next

      Return Nothing
    End Function

  End Class

End Namespace
