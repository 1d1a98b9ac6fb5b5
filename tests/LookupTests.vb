Imports System.IO
Imports System.Runtime.Serialization
Imports M4.ApplicationModel
Imports M4ComponentsView.EmployComponents
Imports M4ComponentsView.EmployElements

''' <summary>
''' A custom record component, as a client program defines one.
''' </summary>
Public Class TestRowComponent
  Implements IEmployRowComponent
  ''' <summary>
  ''' Implementing the interface needs only this property. The look-up tests use the type as a class
  ''' that is accepted as a row component.
  ''' </summary>
  Public Property View As EmployRowView Implements IEmployRowComponent.View
End Class

''' <summary>
''' xUnit makes a new instance for each test, so each test starts with its own empty
''' ComponentCommons.
''' </summary>
Public Class LookupTests
  Private ReadOnly Commons As New ComponentCommons

  ''' <summary>
  ''' Which rule a look-up matched: the class that the error for a class that is no template (or
  ''' no component) names, or "Nothing".
  ''' </summary>
  Private Shared Function Matched(lookup As Func(Of Object)) As String
    ' For a class that is neither a template nor a component, the look-up throws a message that
    ' names the class between single quotes. The text after the first quote is returned. A
    ' non-null result gives "a template".
    Try
      Return If(lookup() Is Nothing, "Nothing", "a template")
    Catch ex As Exception
      Return ex.Message.Split("'"c)(1)
    End Try
  End Function

  Private Sub AddControl(key As String, className As String)
    Dim item As New EmployRowComponent(Commons.EmployControls) With {.AccessModelKey = key}
    ' An entry left without a class name still goes into the list. The look-up tests show that
    ' such entries are skipped.
    If className IsNot Nothing Then item.Component.ClassName = className
    Commons.EmployControls.Items.Add(item)
  End Sub

  Private Sub AddFieldTemplate(nodeKey As String, fieldKey As String, type As NullableDataType, className As String)
    ' An empty or Nothing key, and NullableDataType.None, act as wildcards in the matching tests
    ' below.
    Dim item As New EmployFieldTemplate(Commons.EmployFieldTemplates) With {.AccessModelKey = nodeKey, .AccessFieldKey = fieldKey, .AccessFieldDataType = type}
    If className IsNot Nothing Then item.DataTemplate.ClassName = className
    Commons.EmployFieldTemplates.Items.Add(item)
  End Sub

  Private Function SearchTemplate(Optional className As String = Nothing) As SearchFieldTemplate
    ' With no model key, column or type set, the template matches any field, but only counts once
    ' it has a class name.
    Dim item As New SearchFieldTemplate(Commons.SearchFieldTemplates)
    If className IsNot Nothing Then item.DataTemplate.ClassName = className
    Commons.SearchFieldTemplates.Items.Add(item)
    Return item
  End Function

  <Fact>
  Public Sub CommonsMakeListsOnFirstReadShareThemWithClonesAndRoundTrip()
    ' Reading the list twice gives the same object. After it is set to Nothing, the next read
    ' makes a new list.
    Assert.Same(Commons.SearchFieldTemplates, Commons.SearchFieldTemplates)
    Commons.SearchFieldTemplates = Nothing
    Assert.NotNull(Commons.SearchFieldTemplates)
    AddControl("Person", GetType(TestRowComponent).FullName)
    AddFieldTemplate("", "Name", NullableDataType.String, Nothing)
    ' A callback is set so the clone can be shown to share the same delegate.
    Commons.CloseChildren = Sub(view) Return
    ' The clone shares the lists and the callback with its source instead of copying them.
    Dim clone = Commons.Clone()
    Assert.Same(Commons.EmployControls, clone.EmployControls)
    Assert.Same(Commons.EmployFieldTemplates, clone.EmployFieldTemplates)
    Assert.Same(Commons.CloseChildren, clone.CloseChildren)

    ' Non-default dialog types are set so that the round trip can be seen to keep them.
    Commons.SaveDialogType = SaveDialogType.None
    Commons.SaveAndCloseDialogType = SaveAndCloseDialogType.NoneDiscard
    Dim serializer As New DataContractSerializer(GetType(ComponentCommons), New DataContractSerializerSettings With {.PreserveObjectReferences = True})
    Dim stream As New MemoryStream
    serializer.WriteObject(stream, Commons)
    Dim xml = Text.Encoding.UTF8.GetString(stream.ToArray())
    ' No SearchFieldTemplatesData element is written, yet the copy reads back an empty search
    ' template list rather than Nothing.
    Assert.DoesNotContain("SearchFieldTemplatesData", xml)
    stream.Position = 0
    Dim copy = CType(serializer.ReadObject(stream), ComponentCommons)
    Assert.Equal(SaveDialogType.None, copy.SaveDialogType)
    Assert.Equal(SaveAndCloseDialogType.NoneDiscard, copy.SaveAndCloseDialogType)
    ' CloseDialogType and OpenNext were never set, so these assertions show the values a read-back
    ' copy has.
    Assert.Equal(CloseDialogType.None, copy.CloseDialogType)
    Assert.True(copy.OpenNext)
    ' The component class name survives and still creates a TestRowComponent, and the entry's
    ' required type reads back as the interface.
    Assert.IsType(Of TestRowComponent)(copy.EmployControls.GetCustomEmployControl("Person"))
    Assert.Equal(GetType(IEmployRowComponent), CType(copy.EmployControls.Items(0), EmployRowComponent).Component.RequiredTypeData)
    Assert.Equal("Name", CType(copy.EmployFieldTemplates.Items.Single(), EmployFieldTemplate).AccessFieldKey)
    Assert.Empty(copy.SearchFieldTemplates.Items)
    ' The delegate is not part of the serialized data, so the copy has none.
    Assert.Null(copy.CloseChildren)
  End Sub

  <Fact>
  Public Sub CustomEmployControlIsTheFirstDefinedEntryOfTheExactKey()
    ' The classless Person entry is skipped, and "person" and "" do not match the exact key
    ' "Person". So the first match is TestRowComponent, and the later StringBuilder entry is never
    ' reached.
    AddControl("Person", Nothing)
    AddControl("person", "System.Text.StringBuilder")
    AddControl("", "System.Text.StringBuilder")
    AddControl("Person", GetType(TestRowComponent).FullName)
    AddControl("Person", "System.Text.StringBuilder")
    AddControl("Address", "System.Collections.Stack")
    Assert.IsType(Of TestRowComponent)(Commons.EmployControls.GetCustomEmployControl("Person"))
    Assert.Null(Commons.EmployControls.GetCustomEmployControl("Phone"))
    ' Address resolves to Stack, which is not a row component, so the look-up throws naming Stack.
    ' Null keys throw ArgumentNullException.
    Assert.Equal("System.Collections.Stack", Matched(Function() Commons.EmployControls.GetCustomEmployControl("Address")))
    Assert.Throws(Of ArgumentNullException)(Function() Commons.EmployControls.GetCustomEmployControl(Nothing))
  End Sub

  <Fact>
  Public Sub EmployFieldTemplateIsTheFirstDefinedRuleThatMatches()
    ' This classless first rule is skipped, so Person/Name/String falls through to the last rule:
    ' any node, any field, type String.
    AddFieldTemplate("Person", "Name", NullableDataType.String, Nothing)
    AddFieldTemplate("Address", "", NullableDataType.None, "System.Collections.ArrayList")
    AddFieldTemplate("", "Phone", NullableDataType.None, "System.Collections.Hashtable")
    AddFieldTemplate("Person", Nothing, NullableDataType.DateTime, "System.Collections.Stack")
    AddFieldTemplate("", "", NullableDataType.String, "System.Collections.Queue")
    Dim templates = Commons.EmployFieldTemplates
    Assert.Equal("System.Collections.Queue", Matched(Function() templates.GetEmployFieldTemplate("Person", "Name", DataType.String)))
    ' Address/Phone meets the any-field Address rule before the any-node Phone rule.
    Assert.Equal("System.Collections.ArrayList", Matched(Function() templates.GetEmployFieldTemplate("Address", "Phone", DataType.String)))
    Assert.Equal("System.Collections.Hashtable", Matched(Function() templates.GetEmployFieldTemplate("Person", "Phone", DataType.String)))
    ' A Nothing field key acts like an empty one. Born typed as Integer matches neither the Stack
    ' rule (needs DateTime) nor the Queue rule (needs String).
    Assert.Equal("System.Collections.Stack", Matched(Function() templates.GetEmployFieldTemplate("Person", "Born", DataType.DateTime)))
    Assert.Equal("Nothing", Matched(Function() templates.GetEmployFieldTemplate("Person", "Born", DataType.Integer)))
    Assert.Throws(Of ArgumentNullException)(Function() templates.GetEmployFieldTemplate(Nothing, "Name", DataType.String))
    Assert.Throws(Of ArgumentNullException)(Function() templates.GetEmployFieldTemplate("Person", Nothing, DataType.String))
  End Sub

  <Fact>
  Public Sub SearchFieldTemplateIsTheFirstDefinedRuleThatMatches()
    Dim templates = Commons.SearchFieldTemplates
    ' An unconstrained template without a class, added first. The Person/Name look-up below shows
    ' that it never counts as a match.
    SearchTemplate()
    With SearchTemplate("System.Collections.Hashtable")
      .FieldColumnName = "Phone"
      .AccessFieldDataType = NullableDataType.String
    End With
    SearchTemplate("System.Collections.Stack").AccessModelKey = "Address"
    Assert.Equal("System.Collections.Hashtable", Matched(Function() templates.GetSearchFieldTemplate("Person", "Phone", DataType.String)))
    Assert.Equal("System.Collections.Stack", Matched(Function() templates.GetSearchFieldTemplate("Address", "Phone", DataType.Integer)))
    Assert.Equal("Nothing", Matched(Function() templates.GetSearchFieldTemplate("Person", "Name", DataType.String)))
    ' A class-bearing unconstrained template added last now catches Person/Name.
    SearchTemplate("System.Collections.Queue")
    Assert.Equal("System.Collections.Queue", Matched(Function() templates.GetSearchFieldTemplate("Person", "Name", DataType.String)))
    Assert.Throws(Of ArgumentNullException)(Function() templates.GetSearchFieldTemplate(Nothing, "Name", DataType.String))
    Assert.Throws(Of ArgumentNullException)(Function() templates.GetSearchFieldTemplate("Person", Nothing, DataType.String))
  End Sub
End Class
