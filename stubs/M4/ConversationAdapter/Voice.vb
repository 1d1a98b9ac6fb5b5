' Stand-in for the maker's framework: calls and a plain telephony adapter (no device is driven).
Imports M4.EmployModel

Namespace M4.ConversationAdapter

  Public Enum BoundType
    Incoming
    Outgoing
    Internal
  End Enum

  Public Enum CallState
    Incoming
    Dialing
    Established
    Cleared
  End Enum

  Public Class EmployCallData
    Public Property Number As String
    Public Property EmployRow As EmployRow
  End Class

  Public Class VoiceCall
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property CallID As String
    Public Property Bound As BoundType
    Public Property CallingNumber As String
    Public Property CalledNumber As String
    Public Property EmployCallData As EmployCallData

    Private _CallState As CallState
    Public Property CallState As CallState
      Get
        Return _CallState
      End Get
      Set(value As CallState)
        _CallState = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CallState"))
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Stand-in for a telephony device: MakeCall raises an outgoing call carrying its data, Ring an
  ''' incoming one.
  ''' </summary>
  Public Class TelephonyAdapter
    Public Event NewCall(ByVal voiceCall As VoiceCall)

    Public Property OwnNumber As String = ""

    Public Sub MakeCall(ByVal callData As EmployCallData)
      RaiseNewCall(New VoiceCall With {.Bound = BoundType.Outgoing, .CallingNumber = OwnNumber, .CalledNumber = callData.Number, .EmployCallData = callData, .CallState = CallState.Dialing})
    End Sub

    Public Function Ring(ByVal callingNumber As String) As VoiceCall
      Return RaiseNewCall(New VoiceCall With {.Bound = BoundType.Incoming, .CallingNumber = callingNumber, .CalledNumber = OwnNumber, .CallState = CallState.Incoming})
    End Function

    Private Function RaiseNewCall(ByVal voiceCall As VoiceCall) As VoiceCall
      voiceCall.CallID = Guid.NewGuid().ToString
      RaiseEvent NewCall(voiceCall)
      Return voiceCall
    End Function
  End Class

End Namespace
