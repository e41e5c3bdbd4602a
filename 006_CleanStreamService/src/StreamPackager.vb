Imports CleanStreamPrototypes
Imports log4net
Imports NAudio.Wave
Imports Newtonsoft.Json

Namespace Global.RTMP

    ''' <summary>
    ''' What RTMPPackager and IcecastPackager share: Init takes the source (float or 16-bit PCM);
    ''' each EncodeBytes(n) reads n bytes of 16-bit PCM from it, encodes them and sends the frames to
    ''' every output it holds, or, when InternallyTriggered, a timer reads 100 ms at a time. TITLE
    ''' goes into the history and to the outputs; every key is kept for GetMetadata.
    ''' </summary>
    Public MustInherit Class StreamPackager(Of TSocket As StreamSocket)
        Implements IPackager, IDisposable

        Private Shared ReadOnly log As ILog = LogManager.GetLogger("CleanStreamAppender") ' the logger OnStart gives the log file
        Public Shared ReadOnly MSPerEncode As Integer = 100

        Private ReadOnly _kind As String
        Private ReadOnly _adts As Boolean
        Private ReadOnly _sockets As New List(Of TSocket)
        Private ReadOnly _metadata As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _encodeLock As New Object
        Private _source As IWaveProvider
        Private _pump As AudioEncoderPump
        Private _timer As CCSTimer.QueueTimer

        ''' <summary>kind names the packager in the log; adts: AAC behind ADTS headers (see AudioEncoderPump).</summary>
        Protected Sub New(name As String, kind As String, profile As CodecProfile, bitrate As Integer, adts As Boolean)
            _Name = name
            _kind = kind
            _Profile = profile
            _Bitrate = bitrate
            _adts = adts
        End Sub

        Public Property Id As Integer = -1 Implements IPackager.Id
        Public ReadOnly Property Name As String Implements IPackager.Name
        Public Property Profile As CodecProfile
        Public Property Bitrate As Integer
        Public Property Enabled As Boolean Implements IPackager.Enabled
        <JsonIgnore>
        Public Property InternallyTriggered As Boolean
        Public Property MetadataHistory As New TimeLimitedQueue(Of Tuple(Of DateTime, String, String))(7, Function(t) t.Item1)

        Protected ReadOnly Property Sockets As TSocket()
            Get
                SyncLock _sockets
                    Return _sockets.ToArray()
                End SyncLock
            End Get
        End Property

        ''' <summary>Takes the audio source; float is turned into 16-bit PCM.</summary>
        Public Sub Init(source As IWaveProvider)
            _source = AudioEncoderPump.To16Bit(source)
        End Sub

        ''' <summary>Starts the encoder and connects every output.</summary>
        Public Sub Play() Implements IPackager.Play
            If _source Is Nothing Then Throw New InvalidOperationException(Me.GetType().Name & " " & Name & ": Init before Play")
            SyncLock _encodeLock
                If _pump IsNot Nothing Then _pump.Dispose()
                _pump = New AudioEncoderPump(Profile, Bitrate, _source, _adts)
            End SyncLock
            Enabled = True
            log.Info(_kind & " packager " & Name & " playing " & Profile.ToString() & " " & Bitrate & " bps")
            For Each s In Sockets
                s.Start(_pump.Info, GetMetadata("TITLE"))
            Next
            If InternallyTriggered Then
                _timer = New CCSTimer.QueueTimer()
                AddHandler _timer.TimerTick, Sub() EncodeBytes(MSPerEncode * _source.WaveFormat.AverageBytesPerSecond \ 1000)
                _timer.Start(CUInt(MSPerEncode), CUInt(MSPerEncode))
            End If
        End Sub

        ''' <summary>Stops encoding; every output leaves the server.</summary>
        Public Sub [Stop]() Implements IPackager.Stop
            Enabled = False
            If _timer IsNot Nothing Then
                _timer.Stop()
                _timer = Nothing
            End If
            For Each s In Sockets
                s.Stop()
            Next
        End Sub

        ''' <summary>Reads ByteCount bytes of 16-bit PCM, encodes them and sends the frames to the outputs.</summary>
        Public Sub EncodeBytes(ByteCount As Integer)
            Dim frames As List(Of EncodedFrame)
            SyncLock _encodeLock
                If Not Enabled OrElse _pump Is Nothing Then Return
                Try
                    frames = _pump.Encode(ByteCount)
                Catch ex As Exception
                    log.Error(_kind & " packager " & Name & " encode error: " & ex.Message)
                    Return
                End Try
            End SyncLock
            If frames.Count = 0 Then Return
            For Each s In Sockets
                s.Send(frames)
            Next
        End Sub

        Public Sub AddOutput(socket As TSocket)
            SyncLock _sockets
                _sockets.Add(socket)
            End SyncLock
            ' A new output (the web page replaces an edited one) carries the title already set.
            socket.SetTitle(GetMetadata("TITLE"))
            If Enabled AndAlso _pump IsNot Nothing Then socket.Start(_pump.Info, GetMetadata("TITLE"))
        End Sub

        Public Sub DeleteOutput(id As Integer)
            Dim removed As List(Of TSocket)
            SyncLock _sockets
                removed = _sockets.FindAll(Function(x) x.Id = id)
                _sockets.RemoveAll(Function(x) x.Id = id)
            End SyncLock
            removed.ForEach(Sub(x) x.Stop())
        End Sub

        Public Sub SetMetadata(key As String, value As String) Implements IPackager.SetMetadata
            If String.IsNullOrEmpty(key) Then Return
            SyncLock _metadata
                _metadata(key) = value
            End SyncLock
            If key.ToUpperInvariant() = "TITLE" Then
                MetadataHistory.Enqueue(New Tuple(Of DateTime, String, String)(DateTime.Now, key, value))
                For Each s In Sockets
                    s.SetTitle(value)
                Next
            End If
        End Sub

        Public Sub SetMetadata(metadata As Dictionary(Of String, String)) Implements IPackager.SetMetadata
            For Each kvp In metadata
                SetMetadata(kvp.Key, kvp.Value)
            Next
        End Sub

        Public Function GetMetadata(key As String) As String Implements IPackager.GetMetadata
            SyncLock _metadata
                Dim value As String = Nothing
                If key IsNot Nothing AndAlso _metadata.TryGetValue(key, value) Then Return value
            End SyncLock
            Return ""
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            SyncLock _encodeLock
                If _pump IsNot Nothing Then _pump.Dispose()
                _pump = Nothing
            End SyncLock
        End Sub
    End Class

    ''' <summary>One output of a StreamPackager: the settings both kinds share and what the packager calls.</summary>
    Public MustInherit Class StreamSocket
        Public Property Id As Integer = -1
        Public Property Name As String
        Public Property Host As String
        Public Property Port As Integer
        Public Property PublishPath As String
        Public Property StreamName As String
        Public Property Username As String
        Public Property Password As String

        ''' <summary>Connects (again) in the background; title is the one set on the packager.</summary>
        Friend MustOverride Sub Start(info As EncoderInfo, title As String)
        Friend MustOverride Sub [Stop]()
        Friend MustOverride Sub Send(frames As List(Of EncodedFrame))
        Friend MustOverride Sub SetTitle(title As String)
    End Class

End Namespace
