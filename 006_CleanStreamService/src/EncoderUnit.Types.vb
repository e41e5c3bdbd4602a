Option Compare Text

Partial Public Class EncoderUnit

    Public Delegate Sub UpdateAxiaEventHandler(ByVal msg As String)
    Public Delegate Sub UpdateWSEventHandler(ByVal msg As String, ByVal server As String)
    Public Delegate Sub UpdateEmberEventHandler(ByVal playerid As Integer, ByVal status As AxiaStatus.Status, ByVal state As Boolean)
    Public Delegate Sub ReloadPlayerEventHandler(ByVal guid As String)
    Public Delegate Sub SaveSettingsEventHandler()
    Public Delegate Sub DebugMessageEventHandler(ByVal message As String)
    Public Delegate Sub BroadcastMessageEventHandler(ByVal message As String)
    Public Delegate Sub ClearAsioOutputEventHandler(ByVal index As Integer)

    ''' <summary>
    ''' The unit's audio device kind; Settings.xml keeps it by name (waveMode).
    ''' </summary>
    Public Enum WaveOutputMode
        ASIO
        WaveOut
        WASAPI
        RTP
        DirectSoundOut
    End Enum

    ''' <summary>
    ''' Held while a consistent view of the unit's audio state is read.
    ''' </summary>
    Public ReadOnly AudioLock As New Object

    ''' <summary>
    ''' The processor's settings changed: its status goes out to the web clients.
    ''' </summary>
    Private Sub ProcessorOptionsChanged()
        BroadcastProcessorStatus()
    End Sub

End Class
