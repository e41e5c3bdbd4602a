' Packages buffered, delayed audio for HLS while metering its level, and passes configuration to
' the HLS packager. The constructor chains three parts: a packager, a ten-second memory buffer
' that takes the delay, and a SampleChannel over that buffer whose meter event sets the left and
' right dB fields. StartPackager must run after construction: it hands the channel, converted to
' 16-bit, to the packager and starts playback. From then on, each read by the packager pulls audio
' through the meter and the buffer. The remaining methods pass outputs, encodings, retention and
' time-shifted manifests on to the packager.
Imports NAudio.Wave.SampleProviders


Public Class HLSBufferPackager
    Implements IDisposable

    ''' <summary>
    ''' Sets up the chain in pull order, packager to channel to buffer. The handler is attached
    ''' here, so meter values change only while something is reading the channel.
    ''' </summary>
    Public Sub New(name As String, daystokeep As Integer, audiodelay As Integer, Format As NAudio.Wave.WaveFormat)
        HLSPackageManager = New HLS.HLSPackager(name)
        HLSPackageManager.MetadataHistory.DaysToKeep = daystokeep
        HLSPackageManager.InternallyTriggered = True
        ' The buffer holds ten seconds of audio in the given format and takes audiodelay as its
        ' starting delay.
        HLSBuffer = New CleanStreamService.memoryBufferProvider(Format, New TimeSpan(0, 0, 10), audiodelay)
        HLSBuffer.ReadFully = False
        HLSBuffer.DiscardOnBufferOverflow = True
        HLSMeter = New SampleChannel(HLSBuffer)
        AddHandler HLSMeter.PreVolumeMeter, AddressOf PostDelayMeter
    End Sub
    ''' <summary>
    ''' The bounds passed to Helpers.GetMeterValue for each reading; they pass through CInt first,
    ''' so fractional bounds are rounded.
    ''' </summary>
    Public MinDb As Double = -50
    Public MaxDb As Double = 0
    Public outLeftDB As Integer = 0
    Public outRightDB As Integer = 0
    ''' <summary>
    ''' Left comes from the first channel and right from the last, so mono input gives both the same
    ''' value. A null array or a NaN first value keeps the previous readings.
    ''' </summary>
    Private Sub PostDelayMeter(sender As Object, e As NAudio.Wave.SampleProviders.StreamVolumeEventArgs)
        If e.MaxSampleValues IsNot Nothing AndAlso Not Double.IsNaN(e.MaxSampleValues(0)) Then
            outLeftDB = Helpers.GetMeterValue(e.MaxSampleValues(0), CInt(MinDb), CInt(MaxDb))
            outRightDB = Helpers.GetMeterValue(e.MaxSampleValues(e.MaxSampleValues.Length - 1), CInt(MinDb), CInt(MaxDb))
        End If
    End Sub
    Public HLSPackageManager As HLS.HLSPackager
    Public HLSBuffer As CleanStreamService.memoryBufferProvider
    Public HLSMeter As SampleChannel
    Public Sub StartPackager()
        ' ToWaveProvider16 turns the channel's float samples into 16-bit PCM before the packager
        ' reads them.
        Me.HLSPackageManager.Init(HLSMeter.ToWaveProvider16)
        Me.HLSPackageManager.Play()
    End Sub
    Public Sub StopPackager()
        HLSPackageManager.Stop()
        ' Zeroes the meters, because the meter event stops once reads stop and would otherwise
        ' leave the last level showing.
        outRightDB = 0
        outLeftDB = 0
    End Sub
    Public Property Delay As Integer
        Get
            ' If there is no buffer, the getter falls through and returns the Integer default of
            ' 0.
            If Me.HLSBuffer IsNot Nothing Then
                Return HLSBuffer.DelayOffset
            End If
        End Get
        Set(value As Integer)
            If Me.HLSBuffer IsNot Nothing Then
                Me.HLSBuffer.DelayBy(value)
            End If
        End Set
    End Property
    Public Event SocketStateChanged(packagerid As Integer, socket As RTMP.RTMPSocket, e As EventArgs)
    Public Sub AddSamples(buffer() As Byte, offset As Integer, count As Integer)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The packager is disposed first, then the buffer is emptied.
        Me.HLSPackageManager.Dispose()
        Me.HLSBuffer.ClearBuffer()
    End Sub
    Public Property Id As Integer
        Get
            ' Reads and writes go straight to the packager's Id.
            Return Me.HLSPackageManager.Id
        End Get
        Set(value As Integer)
            Me.HLSPackageManager.Id = value
        End Set
    End Property


    Public Sub LoadPackageManager(name As String)
        ' Replaces the packager with a new one. None of the constructor's settings are applied to
        ' it; it is only enabled and given Id 1000.
        Me.HLSPackageManager = New HLS.HLSPackager(name)
        Me.HLSPackageManager.Enabled = True
        Me.HLSPackageManager.Id = 1000

    End Sub
    Public Sub AddEncoders(enc As CleanStreamPrototypes.CodecProfile, bitrate As Integer)
        Me.HLSPackageManager.AddEncoding(enc, bitrate)
    End Sub
    Public Sub AddFileOutputs(dest As String, enabled As Boolean, name As String)
        Me.HLSPackageManager.AddOutput(New HLS.HLSFileOutput(dest) With {.Enabled = enabled, .Name = name})
    End Sub
    Public Sub AddSFTPOutputs(dest As String, enabled As Boolean, name As String, password As String, username As String, port As Integer, baseaddress As String)
        Dim sftp As New HLS.HLSSFTPOutput() With {.BaseAddress = baseaddress, .Enabled = enabled, .Name = name, .Password = password, .UserName = username, .Port = port, .OutputDirectory = dest}
        ' Initialized before it is registered, as the S3 output is: registering writes the master playlist.
        sftp.Init()
        Me.HLSPackageManager.AddOutput(sftp)
    End Sub
    Public Sub AddFTPOutputs(dest As String, enabled As Boolean, name As String, password As String, username As String, port As Integer, baseaddress As String)
        Dim ftp As New HLS.HLSFTPOutput() With {.BaseAddress = baseaddress, .Enabled = enabled, .Name = name, .Password = password, .UserName = username, .Port = port, .OutputDirectory = dest}
        ftp.Init()
        Me.HLSPackageManager.AddOutput(ftp)
    End Sub
    Public Sub AddWebDavOutputs(dest As String, enabled As Boolean, name As String, password As String, username As String, baseaddress As String)
        ' No separator is added between the base address and dest, so any slash must come from one
        ' of them.
        Dim dav As New HLS.HLSWebDavOutput() With {.BaseAddress = baseaddress & dest, .Enabled = enabled, .Name = name, .Password = password, .UserName = username}
        dav.Init()
        Me.HLSPackageManager.AddOutput(dav)
    End Sub
    Public Sub AddS3Outputs(region As String, bucketname As String, bucketpath As String, accesskey As String, secretkey As String, name As String, enabled As Boolean)
        Dim s3 As New HLS.HLSS3Output() With {.RegionEndpoint = region, .Enabled = enabled, .Name = name, .BucketName = bucketname, .S3Directory = bucketpath, .S3AccessKey = accesskey, .S3SecretKey = secretkey}
        s3.Init()
        Me.HLSPackageManager.AddOutput(s3)
    End Sub
    Public Sub SetArchiveRetention(hours As Double)
        ' Fractional hours are allowed; 1.5 gives a 90-minute retention.
        Me.HLSPackageManager.ArchiveRetention = TimeSpan.FromHours(hours)
    End Sub
    Public Sub SetEncoderArchiveRetention(encoderId As Integer, hours As Double)
        Me.HLSPackageManager.SetEncoderArchiveRetention(encoderId, TimeSpan.FromHours(hours))
    End Sub
    Public Sub AddTimeShiftedManifest(name As String, offsetSeconds As Integer, Optional windowSize As Integer = -1, Optional offsetCorrectionSeconds As Integer = 0)
        ' The offsets are whole seconds, so 3600 is one hour. A windowSize of -1 is passed on
        ' unchanged.
        Me.HLSPackageManager.AddTimeShiftedManifest(name, TimeSpan.FromSeconds(offsetSeconds), windowSize, TimeSpan.FromSeconds(offsetCorrectionSeconds))
    End Sub
    Public Sub UpdateTimeShiftedManifest(name As String, offsetSeconds As Integer, windowSize As Integer, offsetCorrectionSeconds As Integer)
        Me.HLSPackageManager.UpdateTimeShiftedManifest(name, TimeSpan.FromSeconds(offsetSeconds), windowSize, TimeSpan.FromSeconds(offsetCorrectionSeconds))
    End Sub
    Public Sub RemoveTimeShiftedManifest(name As String)
        Me.HLSPackageManager.RemoveTimeShiftedManifest(name)
    End Sub
End Class
Public Class HLSOutputInterface
    ''' <summary>
    ''' Lists the five output kinds that match the Add…Outputs methods above.
    ''' </summary>
    Enum HLSOutputType
        FILE
        SFTP
        WEBDAV
        S3
        FTP
    End Enum
End Class
