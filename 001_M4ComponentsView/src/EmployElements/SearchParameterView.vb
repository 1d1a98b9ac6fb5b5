' Wraps a SearchParameterField for WPF data binding. A DateTime parameter value is split into
' separate nullable date and time properties, and every change to either property writes the
' recombined value straight back into the field. The selection list is built once, with a blank
' entry first when the field allows nulls. DateValue, TimeValue and CustomView raise
' PropertyChanged after they change.
Imports System.ComponentModel
Imports System.Windows.Data
Imports M4.ApplicationModel
Imports M4.EmployModel
Imports M4ComponentsView.EmployComponents

Namespace EmployElements
    Public Class SearchParameterView
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Only DateTime parameters get DateValue and TimeValue seeded; for every other type both
        ''' stay Nothing. Seeding goes through the property setters, so it also writes
        ''' ParameterValue back and raises PropertyChanged.
        ''' </summary>
        Public Sub New(ByVal searchParameterField As SearchParameterField, ByVal componentCommons As ComponentCommons)
            Me._SearchParameterField = searchParameterField
            Me._ComponentCommons = componentCommons

            Select Case searchParameterField.ParameterDataField.DataType
                Case DataType.DateTime
                    SetDateTimeValue()
            End Select
        End Sub

        Private _SearchParameterField As SearchParameterField
        Public ReadOnly Property SearchParameterField As SearchParameterField
            Get
                Return _SearchParameterField
            End Get
        End Property

        Private _ComponentCommons As ComponentCommons
        Public ReadOnly Property ComponentCommons As ComponentCommons
            Get
                Return _ComponentCommons
            End Get
        End Property

        Private _ExceptionMessage As String
        ''' <summary>
        ''' Setting this raises no PropertyChanged, so a bound view won't pick up a new message
        ''' after its first read.
        ''' </summary>
        Public Property ExceptionMessage As String
            Get
                Return _ExceptionMessage
            End Get
            Set(value As String)
                _ExceptionMessage = value
            End Set
        End Property

#Region "SelectionItems"
        Private _SelectionItemsView As CompositeCollection
        ''' <summary>
        ''' Built on first read and then cached, so a later change to IsNullable has no effect. For
        ''' nullable fields, the empty SelectionItem sits ahead of the wrapped SelectionItems
        ''' collection so that "no value" can be picked.
        ''' </summary>
        Public ReadOnly Property SelectionItemsView As CompositeCollection
            Get
                If _SelectionItemsView Is Nothing Then
                    _SelectionItemsView = New CompositeCollection
                    If SearchParameterField.ParameterDataField.DataProperties.IsNullable Then
                        _SelectionItemsView.Add(New SelectionItem)
                    End If
                    _SelectionItemsView.Add(New CollectionContainer With {.Collection = SearchParameterField.SelectionItems})
                End If
                Return _SelectionItemsView
            End Get
        End Property
#End Region

#Region "Date/Time"
        ''' <summary>
        ''' DateValue is set first while TimeValue is still Nothing, so ParameterValue is briefly
        ''' the date at midnight. Setting TimeValue then restores it: a value at 14:30 becomes date
        ''' plus 14:30:00 again. CDate throws if the stored value can't be converted.
        ''' </summary>
        Private Sub SetDateTimeValue()
            If SearchParameterField.ParameterValue IsNot Nothing Then
                Dim dateTime As Date = CDate(SearchParameterField.ParameterValue)
                DateValue = dateTime.Date
                TimeValue = dateTime.TimeOfDay
            End If
        End Sub

        Private _DateValue As Date?
        Public Property DateValue As Date?
            Get
                Return _DateValue
            End Get
            Set(value As Date?)
                ' The field is updated before the event fires, so listeners already see the new
                ' ParameterValue.
                _DateValue = value
                ApplyDateTimeChange()
                RaisePropertyChanged(NameOf(DateValue))
            End Set
        End Property

        Private _TimeValue As TimeSpan?
        Public Property TimeValue As TimeSpan?
            Get
                Return _TimeValue
            End Get
            Set(value As TimeSpan?)
                _TimeValue = value
                ApplyDateTimeChange()
                RaisePropertyChanged(NameOf(TimeValue))
            End Set
        End Property

        ''' <summary>
        ''' A date with no time gives midnight of that day. A time with no date clears
        ''' ParameterValue to Nothing, even though TimeValue keeps its own value.
        ''' </summary>
        Private Sub ApplyDateTimeChange()
            If DateValue.HasValue Then
                If TimeValue.HasValue Then
                    SearchParameterField.ParameterValue = DateValue.Value.Date.Add(TimeValue.Value)
                Else
                    SearchParameterField.ParameterValue = DateValue.Value.Date
                End If
            Else
                SearchParameterField.ParameterValue = Nothing
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Stored and announced only; nothing in this class reads it.
        ''' </summary>
        Private _CustomView As Object
        Public Property CustomView As Object
            Get
                Return _CustomView
            End Get
            Set(value As Object)
                _CustomView = value
                RaisePropertyChanged(NameOf(CustomView))
            End Set
        End Property

    End Class

End Namespace
