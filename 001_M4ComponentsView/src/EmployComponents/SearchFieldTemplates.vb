' Keeps an ordered list of search field templates and, given a node key, column name and data
' type, builds the template object of the first entry that fits. The constructor stores the
' wrapped item in ItemParameter, which is the only member marked as a DataMember. Items is not
' serialized by this class, and its getter creates an empty list on demand.
Imports M4.ApplicationModel

Namespace EmployComponents
	''' <summary>
	''' A collection of SearchFieldTemplate items
	''' Holds information about how serch fields should be displayed in the search popup dialog.
	''' </summary>
	<System.Runtime.Serialization.DataContract>
	Public Class SearchFieldTemplates
		Inherits AppModelItem
		Implements ITitledList

		''' <summary>
		''' Passes the given item to the base class and also stores it as the single entry of the
		''' new ItemParameter.
		''' </summary>
		Public Sub New(ByVal appModelitem As AppModelItem)
			MyBase.New(appModelitem)
			Me.ItemParameter = New TitledListItemParameter()
			Me.ItemParameter.Add(appModelitem)
		End Sub

#Region "Properties"
#Region "ITitledList"
		Private _Items As TitledListItems
		Public Property Items As TitledListItems Implements ITitledList.Items
			Get
				' Because of this lazy creation, Items never returns Nothing, so
				' GetSearchFieldTemplate can loop over it without a null check. Assigning Nothing
				' only makes the next read create a fresh empty list.
				If _Items Is Nothing Then _Items = New TitledListItems
				Return _Items
			End Get
			Set(value As TitledListItems)
				_Items = value
			End Set
		End Property
		<System.Runtime.Serialization.DataMember()>
		Private Property ItemParameter As TitledListItemParameter Implements ITitledList.ItemParameter

		''' <summary>
		''' These are the display names and element type that ITitledList reports for this list.
		''' ItemType tells consumers that each entry is a SearchFieldTemplate.
		''' </summary>
		Private ReadOnly Property ItemSingularName As String Implements ITitledList.ItemSingularName
			Get
				Return "Search Field Template"
			End Get
		End Property
		Private ReadOnly Property ItemPluralName As String Implements ITitledList.ItemPluralName
			Get
				Return "Search Field Templates"
			End Get
		End Property
		Private ReadOnly Property ItemType As Type Implements ITitledList.ItemType
			Get
				Return GetType(SearchFieldTemplate)
			End Get
		End Property

#End Region '####################
#End Region '############################

#Region "Methods"

		''' <summary>
		''' Returns the first template, in list order, whose key, column name and data type each
		''' match or are left blank. An empty string or NullableDataType.None acts as a wildcard.
		''' Returns Nothing when no template matches.
		''' </summary>
		Public Function GetSearchFieldTemplate(ByVal accessNodeKey As String, ByVal fieldColumnName As String, ByVal accessFieldDataType As DataType) As ISearchFieldTemplate
			If accessNodeKey Is Nothing Then Throw New ArgumentNullException("accessNodeKey")
			If fieldColumnName Is Nothing Then Throw New ArgumentNullException("fieldColumnName")
			' Templates are tested in list order. A specific template placed after a wildcard
			' template that also fits is never reached.
			For Each searchFieldTemplate As SearchFieldTemplate In Me.Items
				If searchFieldTemplate.AccessModelKey = "" OrElse searchFieldTemplate.AccessModelKey = accessNodeKey Then
					If searchFieldTemplate.FieldColumnName = "" OrElse searchFieldTemplate.FieldColumnName = fieldColumnName Then
						' The caller's DataType is cast to NullableDataType, so the two enums are
						' compared by their numeric values. None on the template matches any type.
						If searchFieldTemplate.AccessFieldDataType = NullableDataType.None OrElse searchFieldTemplate.AccessFieldDataType = CType(accessFieldDataType, NullableDataType) Then
							' A template that fits but has no defined DataTemplate is skipped, and
							' the search goes on to the next entry.
							If searchFieldTemplate.DataTemplate.IsDefined Then
								Dim templateObject As Object
								Try
									' Any failure while building the object is rethrown with this
									' method's context, and the original exception is kept as the
									' inner exception.
									templateObject = searchFieldTemplate.DataTemplate.GetObject()
								Catch ex As Exception
									Throw New Exception("Exception in SearchFieldTemplates.GetSearchFieldTemplate on customTemplate.FieldTemplate.GetObject(): " + ex.Message, ex)
								End Try
								If TypeOf templateObject Is ISearchFieldTemplate Then
									Return DirectCast(templateObject, ISearchFieldTemplate)
								ElseIf templateObject Is Nothing Then
									Return Nothing
								Else
									' An object of any other type is treated as an error rather
									' than a miss, so the search stops with an exception naming
									' that type.
									Throw New Exception("Exception in SearchFieldTemplates.GetSearchFieldTemplate: searchFieldTemplate.FieldTemplate.GetObject() returned object of type '" + templateObject.GetType().FullName + "'.")
								End If
							End If
						End If
					End If
				End If
			Next
			Return Nothing
		End Function

#End Region 'Methods
	End Class
End Namespace
