' Stand-in for the maker's framework: the access model (nodes, fields, data definitions and
' permissions), built by the host as plain settable objects.
Imports System.Collections.ObjectModel
Imports M4.ConversationAdapter
Imports M4.EmployModel
Imports M4.Types

Namespace M4.ApplicationModel

  ''' <summary>
  ''' The numbers equal those of NullableDataType.
  ''' </summary>
  Public Enum DataType
    [String] = 1
    [Integer] = 2
    [Decimal] = 3
    [Boolean] = 4
    DateTime = 5
    TimeSpan = 6
    Image = 7
    M4AutoGuid = 8
  End Enum

  ''' <summary>
  ''' None matches any data type; every other member has the number of its DataType member.
  ''' </summary>
  Public Enum NullableDataType
    None = 0
    [String] = 1
    [Integer] = 2
    [Decimal] = 3
    [Boolean] = 4
    DateTime = 5
    TimeSpan = 6
    Image = 7
    M4AutoGuid = 8
  End Enum

  Public Enum ProcessType
    Write
    Delete
  End Enum

  Public Enum SearchResultType
    Search
    SearchAndExport
  End Enum

  Public Enum ComparisonType
    Equal
    Contains
  End Enum

  Public Class DataProperties
    Public Property IsNullable As Boolean = True
  End Class

  ''' <summary>
  ''' An image value is stored as "importPath|guid".
  ''' </summary>
  Public Class ImagePathProperties
    Inherits DataProperties

    Public Property ImageRepository As String = ""
    Public Property Height As Double?
    Public Property Width As Double?

    Public Function GetImportPath(ByVal value As String) As String
      Return value.Split("|"c)(0)
    End Function

    ''' <summary>
    ''' With a repository, the file "guid." &amp; extension in it (the name DeleteImage rebuilds);
    ''' else the import path.
    ''' </summary>
    Public Function GetRepositoryOrImportPath(ByVal value As String) As String
      Dim parts As String() = value.Split("|"c)
      If ImageRepository = "" OrElse parts.Length < 2 Then Return parts(0)
      Return IO.Path.Combine(ImageRepository, parts(1) & "." & IO.Path.GetExtension(parts(0)))
    End Function
  End Class

  Public Class AccessDataProperties
  End Class

  Public Class AccessDateTimeProperties
    Inherits AccessDataProperties
    Public Property Use12HourClock As ThreeStateType
    Public Property CanEditSeconds As Boolean
  End Class

  Public Class AccessTimeSpanProperties
    Inherits AccessDataProperties
    Public Property Use12HourClock As ThreeStateType
    Public Property CanEditSeconds As Boolean
  End Class

  Public Class SelectionItem
    Public Property Header As String
    Public Property Value As Object
  End Class

  Public Class SelectionList
    Public Property HasResultImageHeader As Boolean
  End Class

  ''' <summary>
  ''' A stored table: its rows live in the DataTable of the DBAdapter's DataSet.
  ''' </summary>
  Public Class DataNode
    Public Sub New(ByVal name As String, ByVal dbAdapter As DBAdapter)
      Me.Name = name
      Me.DBAdapter = dbAdapter
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property DBAdapter As DBAdapter
    Public Property WriteHistory As Boolean
    Public ReadOnly Property Fields As New List(Of DataField)

    ''' <summary>
    ''' Created on first read with M4ID, ParentM4ID and one column per data field.
    ''' </summary>
    Public ReadOnly Property Table As DataTable
      Get
        Dim dataTable As DataTable = DBAdapter.DataSet.Tables(Name)
        If dataTable Is Nothing Then
          dataTable = DBAdapter.DataSet.Tables.Add(Name)
          dataTable.Columns.Add("M4ID", GetType(Guid))
          dataTable.Columns.Add("ParentM4ID", GetType(Guid))
          For Each field In Fields
            dataTable.Columns.Add(field.ColumnName, field.ColumnType)
          Next
        End If
        Return dataTable
      End Get
    End Property

    Public Function AddField(ByVal columnName As String, ByVal dataType As DataType) As DataField
      Dim field As New DataField With {.ColumnName = columnName, .DataType = dataType, .DataNode = Me}
      Fields.Add(field)
      Return field
    End Function
  End Class

  Public Class DataField
    Public Property ColumnName As String
    Public Property DataType As DataType
    Public Property DataNode As DataNode
    Public Property DataProperties As DataProperties = New DataProperties

    Public ReadOnly Property ColumnType As Type
      Get
        Select Case DataType
          Case DataType.Integer : Return GetType(Integer)
          Case DataType.Decimal : Return GetType(Decimal)
          Case DataType.Boolean : Return GetType(Boolean)
          Case DataType.DateTime : Return GetType(Date)
          Case DataType.TimeSpan : Return GetType(TimeSpan)
          Case DataType.M4AutoGuid : Return GetType(Guid)
          Case Else : Return GetType(String)
        End Select
      End Get
    End Property
  End Class

  Public Class AccessField
    Public Property AccessKey As String
    Public Property Header As String
    Public Property DataField As DataField
    Public Property ParentNode As AccessNode
    Public Property SelectionList As SelectionList
    Public ReadOnly Property SelectionItems As New ObservableCollection(Of SelectionItem)
    Public Property IsPhoneSearchNumber As Boolean
    Public Property AccessDataProperties As AccessDataProperties = New AccessDataProperties

    Public Property ReadPermission As Boolean = True
    Public Property WritePermission As Boolean = True
    Public Property ExportPermission As Boolean = True
    Public Property HistoryPermission As Boolean = True

    ''' <summary>
    ''' A value the rule refuses gives an invalid result with the message; the flags say what it
    ''' blocks.
    ''' </summary>
    Public Property ValidationRule As Func(Of Object, Boolean)
    Public Property ValidationMessage As String
    Public Property ValidationBlocksSaving As Boolean
    Public Property ValidationBlocksClosing As Boolean
    Public Property ValidationBlocksDeleting As Boolean
  End Class

  Public Class AccessNode
    Public Property Guid As Guid = Guid.NewGuid()
    Public Property AccessKey As String
    Public Property Header As String
    Public Property SingularHeader As String
    Public Property DataNode As DataNode
    Public Property HeaderField As AccessField
    Public ReadOnly Property Fields As New List(Of AccessField)
    Public ReadOnly Property ChildNodes As New List(Of AccessNode)
    Public Property WriteEmptyRecords As Boolean
    Public Property ExcludeFromNavigationTree As Boolean
    Public Property IsAccessRootNodeType As Boolean
    Public Property AccessRootNode As AccessRootNode

    Public Property WritePermission As Boolean = True
    Public Property DeletePermission As Boolean = True

    Private _AddPermission As Boolean = True
    ''' <summary>
    ''' Without a row the node's add permission; with a row, also that the row may be written.
    ''' </summary>
    Public Property AddPermission(Optional ByVal employRow As EmployRow = Nothing) As Boolean
      Get
        Return _AddPermission AndAlso (employRow Is Nothing OrElse employRow.EmployWritePermission)
      End Get
      Set(value As Boolean)
        _AddPermission = value
      End Set
    End Property

    Public Function AddField(ByVal accessKey As String, ByVal header As String, ByVal dataType As DataType) As AccessField
      Dim field As New AccessField With {.AccessKey = accessKey, .Header = header, .ParentNode = Me, .DataField = DataNode.AddField(accessKey, dataType)}
      Fields.Add(field)
      Return field
    End Function

    Public Function CanReadAnyChildField() As Boolean
      Return Fields.Any(Function(field) field.ReadPermission)
    End Function
  End Class

  Public Class AccessRootNode
    Inherits AccessNode
    Public ReadOnly Property ChildRootNodes As New List(Of AccessRootNode)
    Public Property HasParentIsChildNodeChildren As Boolean
  End Class

  Public Class AccessModelNode
    Inherits AccessRootNode

    Public ReadOnly Property SearchParameters As New SearchParameterFields
    Public Property SearchPermission As Boolean = True
    Public Property UseOrForSearchParameters As Boolean
    ''' <summary>
    ''' Each read returns the first match not returned before.
    ''' </summary>
    Public Property OneByOneSearch As Boolean
    Public Property SearchReaderObject As SearchReader
    Public Property ExportAdapterObject As ExportAdapter

    Public ReadOnly Property CanExportAnyChildField As Boolean
      Get
        Return Fields.Any(Function(field) field.ExportPermission)
      End Get
    End Property
  End Class

  Partial Public Class ClientAppModel
    Public Property ComponentModel As ComponentModel = New ComponentModel
  End Class

  Partial Public Class ComponentModel
    Private _SelectedVoiceAdapter As TelephonyAdapter

    Public Property VoiceAdapter As New ClassDefinition("VoiceAdapter", Nothing) With {.RequiredTypeData = GetType(TelephonyAdapter)}

    ''' <summary>
    ''' The adapter made from VoiceAdapter on first read; Nothing while VoiceAdapter is empty.
    ''' </summary>
    Public ReadOnly Property SelectedVoiceAdapter As TelephonyAdapter
      Get
        If _SelectedVoiceAdapter Is Nothing AndAlso VoiceAdapter.IsDefined Then _SelectedVoiceAdapter = CType(VoiceAdapter.GetObject(), TelephonyAdapter)
        Return _SelectedVoiceAdapter
      End Get
    End Property
  End Class

End Namespace
