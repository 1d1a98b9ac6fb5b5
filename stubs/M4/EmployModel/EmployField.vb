' Stand-in for the maker's framework: a field of a record row with its value holder and
' validation results.
Imports System.Globalization
Imports M4.ApplicationModel

Namespace M4.EmployModel

  Public Class EmployField
    Private ReadOnly _AddedResults As New List(Of DataValidationResult)

    Friend Sub New(ByVal row As EmployRow, ByVal accessField As AccessField, ByVal startValue As Object)
      Me.Row = row
      Me.AccessField = accessField
      FieldValue = New ValueObject(Me, startValue)
    End Sub

    Public ReadOnly Property Row As EmployRow
    Public ReadOnly Property AccessField As AccessField
    Public ReadOnly Property FieldValue As ValueObject

    Public ReadOnly Property WritePermission As Boolean
      Get
        Return AccessField.WritePermission
      End Get
    End Property

    Public ReadOnly Property HistoryPermission As Boolean
      Get
        Return AccessField.HistoryPermission
      End Get
    End Property

    Public Sub AddResult(ByVal result As DataValidationResult)
      If _AddedResults.Contains(result) Then Return
      _AddedResults.Add(result)
      Row.OnFieldChanged(Me)
    End Sub

    Public Sub RemoveResult(ByVal result As DataValidationResult)
      If _AddedResults.Remove(result) Then Row.OnFieldChanged(Me)
    End Sub

    ''' <summary>
    ''' The invalid results: added ones, a failed conversion and a refused validation rule.
    ''' </summary>
    Public ReadOnly Property ValidationResults As ValidationResults
      Get
        Dim results As New ValidationResults
        results.AddRange(_AddedResults)
        If FieldValue.ConversionResult IsNot Nothing Then results.Add(FieldValue.ConversionResult)
        If AccessField.ValidationRule IsNot Nothing AndAlso Not AccessField.ValidationRule(FieldValue.ValidatedValue) Then
          results.Add(New DataValidationResult With {.IsValid = False, .Message = AccessField.ValidationMessage, .BlocksSaving = AccessField.ValidationBlocksSaving, .BlocksClosing = AccessField.ValidationBlocksClosing, .BlocksDeleting = AccessField.ValidationBlocksDeleting})
        End If
        results.RemoveAll(Function(result) result.IsValid)
        Return results
      End Get
    End Property
  End Class

  Public Class ValueObject
    Private ReadOnly _Field As EmployField
    Private _Value As Object
    Private _StartValue As Object

    Public Event ValueChanged(ByVal field As EmployField, ByVal sender As Object)

    Friend Sub New(ByVal field As EmployField, ByVal startValue As Object)
      _Field = field
      _StartValue = startValue
      _Value = startValue
    End Sub

    Public ReadOnly Property StartValue As Object
      Get
        Return _StartValue
      End Get
    End Property

    Public ReadOnly Property HasStartValue As Boolean
      Get
        Return _StartValue IsNot Nothing
      End Get
    End Property

    Public ReadOnly Property StartValueString As String
      Get
        Return If(_StartValue Is Nothing, "", _StartValue.ToString)
      End Get
    End Property

    Public Property Value As Object
      Get
        Return _Value
      End Get
      Set(value As Object)
        SetValue(value, Nothing)
      End Set
    End Property

    Public ReadOnly Property ValueString As String
      Get
        Return If(_Value Is Nothing, "", _Value.ToString)
      End Get
    End Property

    Public Sub SetValue(ByVal value As Object, ByVal sender As Object)
      _Value = value
      _ConversionResult = Nothing
      RaiseEvent ValueChanged(_Field, sender)
      _Field.Row.OnFieldChanged(_Field)
    End Sub

    Public Sub ResetValue()
      SetValue(_StartValue, Nothing)
    End Sub

    ''' <summary>
    ''' The value converted to the field's data type; Nothing when it is empty or does not convert.
    ''' </summary>
    Public ReadOnly Property ValidatedValue As Object
      Get
        Dim converted As Object = Nothing
        TryConvert(_Value, _Field.AccessField.DataField.DataType, converted)
        Return converted
      End Get
    End Property

    Public ReadOnly Property HasValidatedValue As Boolean
      Get
        Return ValidatedValue IsNot Nothing
      End Get
    End Property

    Private _ConversionResult As DataValidationResult
    ''' <summary>
    ''' The invalid result of a value that does not convert, which blocks saving only.
    ''' </summary>
    Friend ReadOnly Property ConversionResult As DataValidationResult
      Get
        If _ConversionResult Is Nothing AndAlso Not TryConvert(_Value, _Field.AccessField.DataField.DataType, Nothing) Then
          _ConversionResult = New DataValidationResult With {.IsValid = False, .Message = "'" & ValueString & "' is no valid " & _Field.AccessField.DataField.DataType.ToString & "."}
        End If
        Return _ConversionResult
      End Get
    End Property

    Friend ReadOnly Property IsEdited As Boolean
      Get
        Return ConversionResult IsNot Nothing OrElse Not Object.Equals(ValidatedValue, _StartValue)
      End Get
    End Property

    Friend Sub SetStartValue(ByVal startValue As Object)
      _StartValue = startValue
    End Sub

    Friend Sub AcceptValue()
      _StartValue = ValidatedValue
      _Value = _StartValue
    End Sub

    Private Shared Function TryConvert(ByVal value As Object, ByVal dataType As DataType, ByRef converted As Object) As Boolean
      converted = Nothing
      If value Is Nothing OrElse TypeOf value Is DBNull OrElse value.ToString.Trim = "" Then Return True
      Dim culture As CultureInfo = M4App.CurrentCulture
      Try
        Select Case dataType
          Case DataType.Integer : converted = Convert.ToInt32(value, culture)
          Case DataType.Decimal : converted = Convert.ToDecimal(value, culture)
          Case DataType.Boolean : converted = Convert.ToBoolean(value, culture)
          Case DataType.DateTime : converted = If(TypeOf value Is Date, value, Date.Parse(value.ToString, culture))
          Case DataType.TimeSpan : converted = If(TypeOf value Is TimeSpan, value, TimeSpan.Parse(value.ToString, culture))
          Case DataType.M4AutoGuid : converted = If(TypeOf value Is Guid, value, Guid.Parse(value.ToString))
          Case Else : converted = value.ToString
        End Select
        Return True
      Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
        Return False
      End Try
    End Function

    ''' <summary>
    ''' The header of the field's selection item with this value, else the value formatted for
    ''' the current culture.
    ''' </summary>
    Public Shared Function FormatString(ByVal value As Object, ByVal field As AccessField) As String
      If value Is Nothing Then Return ""
      Dim item = field.SelectionItems.FirstOrDefault(Function(selectionItem) Object.Equals(selectionItem.Value, value))
      If item IsNot Nothing Then Return item.Header
      If TypeOf value Is IFormattable Then Return CType(value, IFormattable).ToString(Nothing, M4App.CurrentCulture)
      Return value.ToString
    End Function
  End Class

  Public Class DataValidationResult
    Public Property IsValid As Boolean = True
    Public Property Message As String
    Public Property BlocksSaving As Boolean = True
    Public Property BlocksClosing As Boolean
    Public Property BlocksDeleting As Boolean
  End Class

  Public Class ValidationResults
    Inherits List(Of DataValidationResult)
  End Class

  Public Class HistoryItem
    Public Property Value As Object
    Public Property Time As Date
    Public Property User As String
  End Class

  Public Class ReferenceData
    Public ReadOnly Property References As New List(Of DataRow)

    Public ReadOnly Property HasReferences As Boolean
      Get
        Return References.Count > 0
      End Get
    End Property
  End Class

End Namespace
