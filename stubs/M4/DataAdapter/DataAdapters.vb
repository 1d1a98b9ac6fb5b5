' Stand-in for the maker's framework: readers and writers over the in-memory store, and the
' lock adapter.
Imports M4.ApplicationModel
Imports M4.ConversationAdapter
Imports M4.EmployModel

Namespace M4.DataAdapter

  Public Class EmployReader
    Private Const HistoryTableName As String = "M4History"

    ''' <summary>
    ''' The stored record with this M4ID and its child rows; Nothing when it is not stored.
    ''' </summary>
    Public Shared Function ReadEmployRow(ByVal node As AccessNode, ByVal m4ID As Guid) As EmployRow
      For Each storedRow As DataRow In node.DataNode.Table.Rows
        If CType(storedRow("M4ID"), Guid) = m4ID Then Return New EmployRow(node, Nothing, storedRow)
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Rows of the store whose reference columns hold the row's M4ID. The ParentM4ID of child
    ''' rows is no reference. With firstOnly the search stops at the first one.
    ''' </summary>
    Public Shared Function GetReferences(ByVal employRow As EmployRow, ByVal firstOnly As Boolean) As ReferenceData
      Dim referenceData As New ReferenceData
      For Each table As DataTable In employRow.AccessNode.DataNode.DBAdapter.DataSet.Tables
        For Each column As DataColumn In table.Columns
          If column.DataType IsNot GetType(Guid) OrElse column.ColumnName = "M4ID" OrElse column.ColumnName = "ParentM4ID" Then Continue For
          For Each row As DataRow In table.Rows
            If Object.Equals(row(column), employRow.M4ID) Then
              referenceData.References.Add(row)
              If firstOnly Then Return referenceData
            End If
          Next
        Next
      Next
      Return referenceData
    End Function

    Private Shared Function HistoryTable(ByVal field As EmployField) As DataTable
      Dim dataSet As DataSet = field.AccessField.DataField.DataNode.DBAdapter.DataSet
      Dim table As DataTable = dataSet.Tables(HistoryTableName)
      If table Is Nothing Then
        table = dataSet.Tables.Add(HistoryTableName)
        table.Columns.Add("RowM4ID", GetType(Guid))
        table.Columns.Add("ColumnName", GetType(String))
        table.Columns.Add("Value", GetType(Object))
        table.Columns.Add("Time", GetType(Date))
        table.Columns.Add("User", GetType(String))
      End If
      Return table
    End Function

    Friend Shared Sub WriteHistory(ByVal field As EmployField)
      HistoryTable(field).Rows.Add(field.Row.M4ID, field.AccessField.DataField.ColumnName, If(field.FieldValue.ValidatedValue, DBNull.Value), Date.Now, M4App.UserFullName)
    End Sub

    ''' <summary>
    ''' The field's saved values, newest first.
    ''' </summary>
    Public Shared Function ReadChangeHistory(ByVal field As EmployField) As List(Of HistoryItem)
      Dim items As New List(Of HistoryItem)
      Dim rows = HistoryTable(field).Rows.Cast(Of DataRow).Where(Function(row) CType(row("RowM4ID"), Guid) = field.Row.M4ID AndAlso CStr(row("ColumnName")) = field.AccessField.DataField.ColumnName)
      For Each row In rows.Reverse()
        items.Add(New HistoryItem With {.Value = If(TypeOf row("Value") Is DBNull, Nothing, row("Value")), .Time = CDate(row("Time")), .User = CStr(row("User"))})
      Next
      Return items
    End Function
  End Class

  Public Class VoiceDataAdapter
    Private Shared _CallLog As DataTable

    ''' <summary>
    ''' The log of finished calls.
    ''' </summary>
    Public Shared ReadOnly Property CallLog As DataTable
      Get
        If _CallLog Is Nothing Then
          _CallLog = New DataTable("CallLog")
          For Each columnName In {"CallID", "Bound", "CallingNumber", "CalledNumber", "CallState"}
            _CallLog.Columns.Add(columnName, GetType(String))
          Next
          _CallLog.Columns.Add("Time", GetType(Date))
        End If
        Return _CallLog
      End Get
    End Property

    Public Shared Sub WriteVoiceCall(ByVal voiceCall As VoiceCall)
      CallLog.Rows.Add(voiceCall.CallID, voiceCall.Bound.ToString, voiceCall.CallingNumber, voiceCall.CalledNumber, voiceCall.CallState.ToString, Date.Now)
    End Sub
  End Class

  ''' <summary>
  ''' Locks by record M4ID with the time they were taken.
  ''' </summary>
  Public Class LockAdapter
    Public Property Expiry As TimeSpan = TimeSpan.FromHours(8)
    Public ReadOnly Property Locks As New Dictionary(Of Guid, Date)

    Public Sub AddLock(ByVal m4ID As Guid)
      Locks(m4ID) = Date.Now
    End Sub

    Public Sub ReleaseLock(ByVal m4ID As Guid)
      Locks.Remove(m4ID)
    End Sub

    Public Sub TryClearExpiredLocks()
      For Each expired In Locks.Where(Function(entry) Date.Now - entry.Value > Expiry).ToList()
        Locks.Remove(expired.Key)
      Next
    End Sub
  End Class

End Namespace
