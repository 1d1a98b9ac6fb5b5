' VoiceAdapterView tracks the calls reported by a voice adapter, keyed by CallID. OnIncoming and
' OnOutgoing add VoiceCall entries, and OnEstablished and OnCleared find them by ID and update
' their state. OnCleared also removes the call, can write it through VoiceDataAdapter, and drops
' its EmployCallData. The selected call drives PickUpEnabled and HangUpEnabled through change
' notifications. Dialing state for bound UI lives in NumberToCall, CanDial, ShowNoNumberMessage
' and DialedNumbers.
Imports M4.ConversationAdapter
Imports System.Xaml
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports M4
Imports M4.Tools


Namespace VoiceAdapter
''' <summary>
''' Thrown by OnEstablished and OnCleared when no tracked call has the given ID. The message
''' includes that ID.
''' </summary>
Public Class CallNotFoundException
    Inherits Exceptions.StandardException

    Sub New(ByVal callID As String)
        MyBase.New(Resources.GetString("ExprCallNotFound") & " CallID: " & callID)
        Me.CallID = callID
    End Sub
    Public CallID As String
End Class
Public Class VoiceAdapterView
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
    Private _PhoneNumber As String
    Private _NumberToCall As String
    Private _DialedNumbers As ObservableCollection(Of String)
    Private _ShowNoNumberMessage As Boolean

    ''' <summary>
    ''' Only the number is stored; the collections and the dictionary are created lazily on first
    ''' access.
    ''' </summary>
    Public Sub New(ByVal phoneNumber As String)
        _PhoneNumber = phoneNumber
    End Sub

    ReadOnly Property PhoneNumber As String
        Get
            Return _PhoneNumber
        End Get
    End Property
    Property NumberToCall As String
        Get
            Return _NumberToCall
        End Get
        Set(value As String)
            _NumberToCall = value
            RaisePropertyChanged("NumberToCall")
            ' CanDial is derived from NumberToCall, so its notification is raised here too.
            RaisePropertyChanged("CanDial")
            ' VB string comparison treats Nothing as equal to "", so a Nothing value leaves the
            ' message as it is. Clearing the number never turns the message on.
            If _NumberToCall <> "" Then ShowNoNumberMessage = False
        End Set
    End Property
    ReadOnly Property DialedNumbers As ObservableCollection(Of String)
        Get
            If _DialedNumbers Is Nothing Then _DialedNumbers = New ObservableCollection(Of String)
            Return _DialedNumbers
        End Get
    End Property

    ReadOnly Property CanDial As Boolean
        Get
            ' Both Nothing and "" give False.
            If NumberToCall = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Property ShowNoNumberMessage As Boolean
        Get
            Return _ShowNoNumberMessage
        End Get
        Set(value As Boolean)
            _ShowNoNumberMessage = value
            RaisePropertyChanged("ShowNoNumberMessage")
        End Set
    End Property
    ''' <summary>
    ''' WithEvents lets the Handles clause follow the collection once the getter creates it.
    ''' </summary>
    Private WithEvents _VoiceCalls As ObservableCollection(Of VoiceCall)
    ReadOnly Property VoiceCalls As ObservableCollection(Of VoiceCall)
        Get
            If _VoiceCalls Is Nothing Then _VoiceCalls = New ObservableCollection(Of VoiceCall)
            Return _VoiceCalls
        End Get
    End Property
    Private Sub OnVoiceCallsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _VoiceCalls.CollectionChanged
        ' Runs after every change, removals included. For example, with two calls, clearing one
        ' leaves a count of 1, so the remaining call becomes selected.
        If VoiceCalls.Count = 1 Then
            SelectedVoiceCall = VoiceCalls(0)
        End If
    End Sub
    ''' <summary>
    ''' Linear search that returns the first call with a matching ID, or Nothing. If that call has
    ''' no EmployCallData and the dictionary holds an entry for the ID, the entry is attached on the
    ''' way out.
    ''' </summary>
    Function GetVoiceCall(ByVal callID As String) As VoiceCall
        For Each voiceCall As VoiceCall In VoiceCalls
            If voiceCall.CallID = callID Then
                If voiceCall.EmployCallData Is Nothing AndAlso EmployCallData.ContainsKey(callID) Then
                    voiceCall.EmployCallData = EmployCallData(callID)
                End If
                Return voiceCall
            End If
        Next
        Return Nothing
    End Function
    Private WithEvents _SelectedVoiceCall As VoiceCall
    Property SelectedVoiceCall As VoiceCall
        Get
            Return _SelectedVoiceCall
        End Get
        Set(value As VoiceCall)
            _SelectedVoiceCall = value
            RaisePropertyChanged("SelectedVoiceCall")
            ' The button flags depend on the selected call, so they are refreshed on every
            ' selection change, including to Nothing.
            OnCallStateChanged()
        End Set
    End Property
    ''' <summary>
    ''' Through WithEvents, only the currently selected call's CallState changes refresh the flags;
    ''' the handler moves when the field is reassigned.
    ''' </summary>
    Private Sub OnSelectedVoiceCallPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _SelectedVoiceCall.PropertyChanged
        If e.PropertyName = "CallState" Then
            OnCallStateChanged()
        End If
    End Sub

    Private _EmployCallData As Dictionary(Of String, EmployCallData)
    ReadOnly Property EmployCallData As Dictionary(Of String, EmployCallData)
        Get
            If _EmployCallData Is Nothing Then _EmployCallData = New Dictionary(Of String, EmployCallData)
            Return _EmployCallData
        End Get
    End Property

    ''' <summary>
    ''' Does no null or duplicate checks. A repeated ID adds a second entry, and lookups then return
    ''' the first one. The call is not selected here unless it is the only one in the collection.
    ''' </summary>
    Public Function OnIncoming(ByVal callID As String, ByVal callingNumber As String, ByVal calledNumber As String) As VoiceCall
        Dim voiceCall As New VoiceCall
        voiceCall.CallID = callID
        voiceCall.Bound = BoundType.Incoming
        voiceCall.CallingNumber = callingNumber
        voiceCall.CalledNumber = calledNumber
        voiceCall.CallState = CallState.Incoming
        VoiceCalls.Add(voiceCall)
        Return voiceCall
    End Function
    Public Function OnOutgoing(ByVal callID As String, ByVal callingNumber As String, ByVal calledNumber As String) As VoiceCall
        If callID Is Nothing Then Throw New ArgumentNullException("callID")
        If callingNumber Is Nothing Then Throw New ArgumentNullException("callingNumber")
        If calledNumber Is Nothing Then Throw New ArgumentNullException("calledNumber")
        ' An existing entry with this ID keeps its numbers and Bound; only its state and the
        ' selection change.
        Dim voiceCall As VoiceCall = GetVoiceCall(callID)
        If voiceCall Is Nothing Then
            voiceCall = New VoiceCall
            voiceCall.CallID = callID
            voiceCall.Bound = BoundType.Outgoing
            voiceCall.CallingNumber = callingNumber
            voiceCall.CalledNumber = calledNumber
            VoiceCalls.Add(voiceCall)
        End If
        voiceCall.CallState = CallState.Dialing
        SelectedVoiceCall = voiceCall
        ' Appended on every call, even for a reused entry, so repeated numbers appear repeatedly.
        DialedNumbers.Add(calledNumber)
        Return voiceCall
    End Function

    Public Function OnEstablished(ByVal callID As String) As VoiceCall
        If callID Is Nothing Then Throw New ArgumentNullException("callID")
        Dim voiceCall As VoiceCall = GetVoiceCall(callID)
        If voiceCall Is Nothing Then Throw New CallNotFoundException(callID)
        voiceCall.CallState = CallState.Established
        Return voiceCall
    End Function
    Public Function OnCleared(ByVal callID As String, ByVal writeCall As Boolean) As VoiceCall
        If callID Is Nothing Then Throw New ArgumentNullException("callID")
        Dim voiceCall As VoiceCall = GetVoiceCall(callID)
        If voiceCall Is Nothing Then Throw New CallNotFoundException(callID)
        voiceCall.CallState = CallState.Cleared
        ' Deselecting before the removal lets the collection handler select the sole remaining
        ' call, if exactly one is left.
        SelectedVoiceCall = Nothing
        VoiceCalls.Remove(voiceCall)
        ' The removed VoiceCall object is still written after it has left the collection.
        If writeCall Then M4.DataAdapter.VoiceDataAdapter.WriteVoiceCall(voiceCall)
        If EmployCallData.ContainsKey(callID) Then EmployCallData.Remove(callID)
        Return voiceCall
    End Function

    Private Sub OnCallStateChanged()
        RaisePropertyChanged("PickUpEnabled")
        RaisePropertyChanged("HangUpEnabled")
    End Sub
    ReadOnly Property PickUpEnabled As Boolean
        Get
            ' Pick-up is offered only while the selected call is still Incoming.
            If SelectedVoiceCall IsNot Nothing AndAlso SelectedVoiceCall.CallState = CallState.Incoming Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ReadOnly Property HangUpEnabled As Boolean
        Get
            ' Hang-up is offered for any selected call that is not yet Cleared.
            If SelectedVoiceCall IsNot Nothing AndAlso SelectedVoiceCall.CallState <> CallState.Cleared Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class
End Namespace
