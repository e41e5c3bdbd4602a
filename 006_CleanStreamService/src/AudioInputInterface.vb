''' <summary>
''' Contract for an audio source of a chosen input kind, which raises AudioReceived with a byte
''' buffer and a count of valid bytes.
''' </summary>
Public Interface AudioInputInterface
  Enum WaveInputMode
    WAVEIN
    WASAPI
    ASIO
    RTP
    ICECAST
  End Enum
  Event AudioReceived(buffer As Byte(), count As Integer)

  Property ID As String
  Property FriendlyName As String
  Property AudioInputType As WaveInputMode
  Property Inputs As List(Of String)
  Property Index As Integer
  Property InputName As String
End Interface
