Option Compare Text

Imports System.IO
Imports WebSocketSharp.Net

Partial Public Class Http

    ''' <summary>
    ''' GET /listen?id=&lt;unit guid or player id&gt;&amp;delay=pre|post: the unit's audio before
    ''' (pre, the default) or after (post) its delay, as the live MP3 of its webencoder, for an
    ''' audio element of the page. The request is held until the listener goes away or the unit
    ''' stops; the response is closed when the unit stops.
    ''' </summary>
    Public Sub ProcessListen(ByVal req As HttpListenerRequest, ByVal res As HttpListenerResponse)
        Dim id As String = req.QueryString("id")
        ' Read before streaming: the request is gone once the listener leaves.
        Dim delay As String = req.QueryString("delay"), remote As String = req.RemoteEndPoint.ToString
        Dim eu As EncoderUnit = FindEncoderUnit(id)
        If eu Is Nothing AndAlso Not String.IsNullOrEmpty(id) Then
            SyncLock EncoderUnit
                eu = EncoderUnit.Find(Function(x) CStr(x.playerid) = id)
            End SyncLock
        End If
        Dim encoder As webencoder = Nothing
        If eu IsNot Nothing Then encoder = If(delay = "post", eu.postdelayencoder, eu.predelayencoder)
        If encoder Is Nothing OrElse Not encoder.CanWrite Then
            SendText(res, HttpStatusCode.NotFound, "Encoder not found")
            Exit Sub
        End If
        res.StatusCode = HttpStatusCode.OK
        res.ContentType = "audio/mpeg"
        res.SendChunked = True
        res.AddHeader("Cache-Control", "no-cache")
        Dim listener As New ListenStream(res.OutputStream)
        encoder.AddStream(listener)
        ' The encoder drops the stream from its list when a write to it fails.
        While Not listener.Ended.WaitOne(1000)
            If Not encoder.CanWrite Then
                ' The unit went away: the listener is still there, so its response ends here.
                res.Close()
                Exit While
            End If
        End While
        logger.Debug("Listen " & delay & " of " & eu.EncoderUnitName & " from " & remote & " ended")
    End Sub

    ''' <summary>
    ''' The response of one listener as a webencoder output: each MP3 piece is sent at once as a
    ''' chunk; a failed send (the listener went away) ends it and is thrown on to the encoder.
    ''' </summary>
    Private Class ListenStream
        Inherits Stream
        Private ReadOnly output As Stream
        Public ReadOnly Ended As New Threading.ManualResetEvent(False)

        Public Sub New(ByVal output As Stream)
            Me.output = output
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Try
                output.Write(buffer, offset, count)
                output.Flush()
            Catch ex As Exception
                Ended.Set()
                Throw
            End Try
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return Not Ended.WaitOne(0)
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Throw New NotSupportedException()
        End Function

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class

End Class
