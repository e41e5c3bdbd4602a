Option Compare Text

''' <summary>
''' What every input kind keeps: its names, the device or channel index, and the names of the
''' inputs it can choose from.
''' </summary>
Public MustInherit Class AudioInputBase
    Implements AudioInputInterface

    Public Event AudioReceived(buffer() As Byte, count As Integer) Implements AudioInputInterface.AudioReceived

    Public Property ID As String = Guid.NewGuid.ToString Implements AudioInputInterface.ID
    Public Property FriendlyName As String = "" Implements AudioInputInterface.FriendlyName
    Public Property AudioInputType As AudioInputInterface.WaveInputMode Implements AudioInputInterface.AudioInputType
    Public Property Inputs As New List(Of String) Implements AudioInputInterface.Inputs
    Public Property Index As Integer = -1 Implements AudioInputInterface.Index
    Public Property InputName As String = "" Implements AudioInputInterface.InputName

    Protected Sub New(type As AudioInputInterface.WaveInputMode)
        AudioInputType = type
    End Sub
End Class

''' <summary>
''' An ASIO input channel of the unit's driver. Inputs lists the driver's channel names.
''' </summary>
Public Class AudioInputASIO
    Inherits AudioInputBase

    Private _asioChannels As List(Of WaveOutOptions)

    Public Sub New()
        MyBase.New(AudioInputInterface.WaveInputMode.ASIO)
    End Sub

    Public Property AsioChannels As List(Of WaveOutOptions)
        Get
            Return _asioChannels
        End Get
        Set(value As List(Of WaveOutOptions))
            _asioChannels = value
            Inputs = If(value Is Nothing, New List(Of String), value.ConvertAll(Function(c) c.FriendlyName))
        End Set
    End Property

    ''' <summary>
    ''' A channel index of 0 or more selects that channel; otherwise the channel named inputName
    ''' (or, failing that, friendlyName) is selected, and Index stays as it was when none is.
    ''' </summary>
    Public Sub Configure(channels As List(Of WaveOutOptions), inputName As String, friendlyName As String, channelIndex As Integer)
        AsioChannels = channels
        Me.InputName = inputName
        Me.FriendlyName = friendlyName
        If channelIndex >= 0 Then
            Index = channelIndex
        ElseIf channels IsNot Nothing Then
            Dim found = channels.Find(Function(c) c.FriendlyName = inputName)
            If found Is Nothing Then found = channels.Find(Function(c) c.FriendlyName = friendlyName)
            If found IsNot Nothing Then Index = found.ID
        End If
    End Sub
End Class

Public Class AudioInputWAVEIN
    Inherits AudioInputBase
    Public Sub New()
        MyBase.New(AudioInputInterface.WaveInputMode.WAVEIN)
    End Sub
End Class

Public Class AudioInputWASAPI
    Inherits AudioInputBase
    Public Sub New()
        MyBase.New(AudioInputInterface.WaveInputMode.WASAPI)
    End Sub
End Class

Public Class AudioInputRTP
    Inherits AudioInputBase
    Public Sub New()
        MyBase.New(AudioInputInterface.WaveInputMode.RTP)
    End Sub
End Class

''' <summary>
''' A device or channel to choose: ID is its number (device number or channel index), FriendlyName
''' its name, which name and outputName also give.
''' </summary>
Public Class WaveOutOptions
    Public Property ID As Integer
    Public Property FriendlyName As String = ""

    Public ReadOnly Property name As String
        Get
            Return FriendlyName
        End Get
    End Property

    Public ReadOnly Property outputName As String
        Get
            Return FriendlyName
        End Get
    End Property
End Class

''' <summary>
''' A request, queued for the ASIO output, to silence the output channel of index.
''' </summary>
Public Class AsioClearObject
    Public index As Integer
    Public Sub New(index As Integer)
        Me.index = index
    End Sub
End Class

''' <summary>
''' Collects stereo samples and, every NotificationCount samples, raises MaximumCalculated with the
''' lowest and highest value of each channel in that block.
''' </summary>
Public Class SampleAggregator
    Public Event MaximumCalculated As EventHandler(Of ccsAsio.MaxSampleEventArgs)
    Public Property NotificationCount As Integer
    Private count As Integer
    Private maxLeft, minLeft, maxRight, minRight As Single

    Public Sub Add(left As Single, right As Single)
        maxLeft = Math.Max(maxLeft, left)
        minLeft = Math.Min(minLeft, left)
        maxRight = Math.Max(maxRight, right)
        minRight = Math.Min(minRight, right)
        count += 1
        If count >= NotificationCount AndAlso NotificationCount > 0 Then
            RaiseEvent MaximumCalculated(Me, New ccsAsio.MaxSampleEventArgs(minLeft, maxLeft, minRight, maxRight))
            Reset()
        End If
    End Sub

    Public Sub Reset()
        count = 0
        maxLeft = 0
        minLeft = 0
        maxRight = 0
        minRight = 0
    End Sub
End Class

''' <summary>
''' Length and sample rate of a WAV file, as the web UI shows them.
''' </summary>
Public Class JsonWaveFormat
    Public length As TimeSpan
    Public samplerate As String
End Class
