' Wraps another wave provider and forwards every Read to it, then raises DataAvailable with the
' caller's buffer and the byte count, so listeners can tap audio as it is pulled downstream. The
' ISampleProvider constructor first converts its source with ToWaveProvider.
Imports log4net
Imports NAudio.Wave
Imports Newtonsoft.Json

Public Class PostStreamingProvider
    Implements IWaveProvider
    Private ReadOnly sourceProvider As IWaveProvider
    Public Event DataAvailable(sender As Object, e As WaveInEventArgs)
    ''' <summary>
    ''' JsonIgnore keeps the logger out of Json.NET serialization.
    ''' </summary>
    <JsonIgnore>
    Public logger As ILog

    Public Sub New(sourceProvider As IWaveProvider, logger As ILog)
        Me.sourceProvider = sourceProvider
        Me.logger = logger

    End Sub

    Public Sub New(sourceProvider As ISampleProvider, logger As ILog)
        Me.sourceProvider = sourceProvider.ToWaveProvider()
        Me.logger = logger
    End Sub

    Public ReadOnly Property WaveFormat() As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return sourceProvider.WaveFormat
        End Get
    End Property

    Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Dim bytesRead As Integer = sourceProvider.Read(buffer, offset, count)
        ' Raised synchronously on the reading thread before Read returns, including when the
        ' source returns 0 bytes.
        RaiseEvent DataAvailable(Me, New WaveInEventArgs(buffer, bytesRead))
        Return bytesRead
    End Function

End Class
