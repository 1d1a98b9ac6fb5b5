' Stand-in for the maker's framework: search parameters, the in-memory store, the search reader
' and the CSV export adapter.
Imports System.Collections.ObjectModel
Imports System.IO
Imports M4.EmployModel

Namespace M4.ApplicationModel

  Public Class SearchParameterField
    Public Sub New(ByVal accessModelNode As AccessModelNode)
      Me.AccessModelNode = accessModelNode
    End Sub

    Public ReadOnly Property AccessModelNode As AccessModelNode
    Public Property Header As String
    Public Property ParameterDataField As DataField
    Public Property ComparisonType As ComparisonType = ComparisonType.Equal
    Public Property ParameterValue As Object
    Public Property IsVisible As Boolean = True
    Public Property IsEditable As Boolean = True
    Public Property ResetOnSearch As Boolean
    Public ReadOnly Property SelectionItems As New ObservableCollection(Of SelectionItem)

    Public ReadOnly Property HasValue As Boolean
      Get
        Return ParameterValue IsNot Nothing AndAlso ParameterValue.ToString.Trim <> ""
      End Get
    End Property

    Public ReadOnly Property GetEmployInfo As String
      Get
        Return If(Header, ParameterDataField.ColumnName) & ": " & ParameterValue.ToString
      End Get
    End Property

    Public Sub Reset()
      ParameterValue = Nothing
    End Sub

    Friend Function Copy() As SearchParameterField
      Return CType(MemberwiseClone(), SearchParameterField)
    End Function

    ''' <summary>
    ''' Contains compares text without case; Equal compares the stored value.
    ''' </summary>
    Friend Function Matches(ByVal storedValue As Object) As Boolean
      If storedValue Is Nothing OrElse TypeOf storedValue Is DBNull Then Return False
      If ComparisonType = ComparisonType.Contains Then Return storedValue.ToString.IndexOf(ParameterValue.ToString.Trim, StringComparison.OrdinalIgnoreCase) >= 0
      If TypeOf storedValue Is String Then Return String.Equals(storedValue.ToString, ParameterValue.ToString.Trim, StringComparison.OrdinalIgnoreCase)
      Return Object.Equals(storedValue, Convert.ChangeType(ParameterValue, storedValue.GetType))
    End Function
  End Class

  Public Class SearchParameterFields
    Inherits List(Of SearchParameterField)

    ''' <summary>
    ''' An independent copy with the current values and settings.
    ''' </summary>
    Public ReadOnly Property TemplateCopy As SearchParameterFields
      Get
        Dim copy As New SearchParameterFields
        For Each parameter In Me
          copy.Add(parameter.Copy())
        Next
        Return copy
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Holds the stored tables in one in-memory DataSet.
  ''' </summary>
  Partial Public Class DBAdapter
    Public ReadOnly Property DataSet As New DataSet

    Public Function ConvertToGuid(ByVal value As Object) As Guid
      If TypeOf value Is Guid Then Return CType(value, Guid)
      If value Is Nothing OrElse TypeOf value Is DBNull Then Return Guid.Empty
      Return Guid.Parse(value.ToString)
    End Function
  End Class

  Public Class SearchReader
    ''' <summary>
    ''' Filters the node's table by the parameters that have a value (AND, or OR as the search
    ''' says) into a result table with M4ID and the result fields. A one-by-one search returns the
    ''' first match it has not returned before.
    ''' </summary>
    Public Sub ReadSearchResult(ByVal search As Search)
      Dim node As AccessModelNode = search.AccessModelNode
      If Not search.RefreshOnly Then search.ReturnedIDs.Clear()
      search.RefreshOnly = False
      search.WasOneByOneSearch = node.OneByOneSearch

      Dim result As New DataTable(node.DataNode.Name)
      result.Columns.Add("M4ID", GetType(Guid))
      For Each field In search.ResultFields
        result.Columns.Add(field.DataField.ColumnName, field.DataField.ColumnType)
      Next

      Dim filled = search.SearchParameters.Where(Function(parameter) parameter.HasValue).ToList()
      For Each row As DataRow In node.DataNode.Table.Rows
        Dim matches As Boolean
        If filled.Count = 0 Then
          matches = True
        ElseIf search.UseOrForSearchParameters Then
          matches = filled.Any(Function(parameter) parameter.Matches(row(parameter.ParameterDataField.ColumnName)))
        Else
          matches = filled.All(Function(parameter) parameter.Matches(row(parameter.ParameterDataField.ColumnName)))
        End If
        If Not matches Then Continue For
        Dim id As Guid = CType(row("M4ID"), Guid)
        If node.OneByOneSearch AndAlso Not search.ReturnedIDs.Add(id) Then Continue For
        Dim resultRow As DataRow = result.NewRow()
        For Each column As DataColumn In result.Columns
          resultRow(column.ColumnName) = row(column.ColumnName)
        Next
        result.Rows.Add(resultRow)
        If node.OneByOneSearch Then Exit For
      Next
      search.Result = result
    End Sub
  End Class

  ''' <summary>
  ''' Writes a search result as CSV to FilePath.
  ''' </summary>
  Public Class ExportAdapter
    Public Sub New(ByVal filePath As String)
      Me.FilePath = filePath
    End Sub

    Public ReadOnly Property FilePath As String

    Public Sub Export(ByVal search As Search)
      Dim columns = search.Result.Columns.Cast(Of DataColumn).Where(Function(column) column.ColumnName <> "M4ID").ToList()
      Dim lines As New List(Of String) From {String.Join(",", columns.Select(Function(column) CsvValue(column.ColumnName)))}
      For Each row As DataRow In search.Result.Rows
        lines.Add(String.Join(",", columns.Select(Function(column) CsvValue(row(column)))))
      Next
      File.WriteAllLines(FilePath, lines)
    End Sub

    Private Shared Function CsvValue(ByVal value As Object) As String
      Dim text As String = If(TypeOf value Is IFormattable, CType(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture), value.ToString)
      If text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & text.Replace("""", """""") & """"
      Return text
    End Function
  End Class

End Namespace
