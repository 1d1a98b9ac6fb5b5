' Stand-in for the maker's framework: DB definitions, the DB test and the reading of the live
' application model.
Imports M4.ApplicationModel
Imports M4.DataAdapter
Imports M4.Exceptions

Namespace M4.DataAdapter

  ''' <summary>
  ''' Names a database of the in-memory store and holds the live application model kept in it.
  ''' </summary>
  Public Class DBDefinition
    Public Property Name As String
    Public Property DatabaseName As String
    Public Property LiveAppModel As ClientAppModel

    Public ReadOnly Property IsComplete As Boolean
      Get
        Return Not String.IsNullOrWhiteSpace(Name) AndAlso Not String.IsNullOrWhiteSpace(DatabaseName)
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return Name
    End Function
  End Class

  Public Enum TestResultType
    Success
    NoDefinition
    DatabaseNotFound
  End Enum

  Public Class TestResult
    Public Property Result As TestResultType
    Public Property Message As String
  End Class

  Public Class AppModelDataAdapter
    ''' <summary>
    ''' The live application model kept in the database that the definition names.
    ''' </summary>
    Public Shared Function ReadLiveAppModel(ByVal dbDefinition As DBDefinition) As ClientAppModel
      If dbDefinition.LiveAppModel Is Nothing Then Throw New StandardException("No live application model found in '" & dbDefinition.Name & "'.")
      Return dbDefinition.LiveAppModel
    End Function
  End Class

End Namespace

Namespace M4.ApplicationModel

  Partial Public Class DBAdapter
    ''' <summary>
    ''' Tests the selected definition against this store: the database it names must be the
    ''' store's DataSet.
    ''' </summary>
    Public Function Test() As TestResult
      Dim definition As DBDefinition = M4App.DBDefinition
      If definition Is Nothing Then Return New TestResult With {.Result = TestResultType.NoDefinition, .Message = "No DB definition is selected."}
      If Not String.Equals(definition.DatabaseName, DataSet.DataSetName, StringComparison.OrdinalIgnoreCase) Then
        Return New TestResult With {.Result = TestResultType.DatabaseNotFound, .Message = "Database '" & definition.DatabaseName & "' of '" & definition.Name & "' was not found."}
      End If
      Return New TestResult With {.Result = TestResultType.Success, .Message = "Database '" & definition.DatabaseName & "' was found."}
    End Function
  End Class

End Namespace
