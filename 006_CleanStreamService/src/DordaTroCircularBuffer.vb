' Ring buffer of bytes: a producer calls Write with audio and a consumer calls Read, and the
' reader can be held a set number of bytes behind the writer. Write, Read, ReSizeBuffer and Reset
' share the two positions under one lock, and each ends by recomputing BufferedBytes from those
' positions. Setting DelayAmount or calling DelayBy only arms a delay, and the next Read applies
' it. Reset instead reopens the buffer with that many zero bytes already queued.
Imports NAudio.Wave
Public Class DordaTroCircularBuffer
    Private buffer() As Byte
    Private ReadOnly lockObject As Object
    Public writePosition As Integer
    Public readPosition As Integer
    Private byteCount As Integer

    Event bufferFull()
    Public setDelay As Boolean = False

    Public _delayAmount As Integer = 0
    Public BufferedBytes As Integer

    Sub New(ByVal size As Integer)
        buffer = New Byte(size - 1) {}
        lockObject = New Object()
        readPosition = 0
        writePosition = 0
        byteCount = buffer.Length
    End Sub
    ''' <summary>
    ''' Setting zero still arms the flag, so the next Read moves readPosition to writePosition and
    ''' leaves nothing buffered.
    ''' </summary>
    Public Sub ResetDelay()
        DelayAmount = 0
    End Sub

    ''' <summary>
    ''' Equal positions mean empty. When the writer has wrapped, with length 10, read 7 and write 3,
    ''' the count is 10 - 7 + 3 = 6.
    ''' </summary>
    Private Sub updateBufferedBytes()
        If writePosition >= readPosition Then
            BufferedBytes = writePosition - readPosition
        Else
            BufferedBytes = MaxLength - readPosition + writePosition
        End If
    End Sub

    Public Property DelayAmount() As Integer
        Get
            Return _delayAmount
        End Get
        Set(ByVal value As Integer)
            _delayAmount = value
            setDelay = True
        End Set
    End Property

    ''' <summary>
    ''' Bytes = frames (ms × rate / 1000) × channels × 4 or 2 bytes per sample. For example, 500 ms
    ''' at 48000 in 16-bit stereo gives 24000 × 2 × 2 = 96000. Bit depths other than 32 and 16 give
    ''' 0.
    ''' </summary>
    Public Shared Function TimeSpanToBytes(ByVal time As TimeSpan, ByVal _globalWaveFormat As WaveFormat, Optional ByVal samplerate As Double = 48000) As Long
        Dim val As Long = 0

        If _globalWaveFormat.BitsPerSample = 32 Then
            val = (Convert.ToInt64(time.TotalMilliseconds * (samplerate / 1000)) * _globalWaveFormat.Channels * 4)
        ElseIf _globalWaveFormat.BitsPerSample = 16 Then
            val = (Convert.ToInt64(time.TotalMilliseconds * (samplerate / 1000)) * _globalWaveFormat.Channels * 2)
        End If

        Return val
    End Function

    Public Function Write(ByVal data() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        SyncLock lockObject
            Dim bytesWritten As Integer = 0
            ' What does not fit before the read position is dropped: equal positions count as empty.
            If count > buffer.Length - 1 - BufferedBytes Then
                RaiseEvent bufferFull()
                ' With length 10 and 5 bytes buffered there is room for 4, so a 6-byte write
                ' raises bufferFull and stores only 4.
                count = buffer.Length - 1 - BufferedBytes
            End If

            ' The first copy runs up to the end of the array, and any remainder wraps to index 0,
            ' so at most two copies are needed.
            Dim part As Integer = Math.Min(buffer.Length - writePosition, count)

            Array.Copy(data, offset, buffer, writePosition, part)
            writePosition += part
            writePosition = writePosition Mod buffer.Length
            bytesWritten += part

            If bytesWritten < count Then
                Array.Copy(data, offset + bytesWritten, buffer, writePosition, count - bytesWritten)
                writePosition += (count - bytesWritten)
                bytesWritten = count
            End If

            updateBufferedBytes()
            Return bytesWritten
        End SyncLock
    End Function

    Public Sub ReSizeBuffer(ByVal size As Integer)
        SyncLock lockObject
            ' All contents are discarded, and the delay amount and its pending flag are left
            ' unchanged.
            buffer = New Byte(size - 1) {}
            byteCount = buffer.Length
            readPosition = 0
            writePosition = 0
            updateBufferedBytes()
        End SyncLock
    End Sub

    Public Function Read(ByVal data() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal readPositionoffset As Integer) As Integer
        SyncLock lockObject
            ' Read never goes past what was written, and with nothing buffered it copies zero
            ' bytes and returns 0.
            count = Math.Min(count, BufferedBytes)

            Dim bytesRead As Integer = 0
            Dim part As Integer = Math.Min(buffer.Length - readPosition, count)

            Array.Copy(buffer, readPosition, data, offset, part)
            bytesRead += part
            readPosition += part
            readPosition = readPosition Mod buffer.Length

            If bytesRead < count Then
                Array.Copy(buffer, readPosition, data, offset + bytesRead, count - bytesRead)
                readPosition += (count - bytesRead)
                bytesRead = count
            End If


            ' A pending delay puts the reader DelayAmount bytes behind the writer, wrapping below
            ' zero. With length 1000, write 100 and delay 300, readPosition becomes 800 and 300
            ' bytes stay buffered.
            If setDelay Then
                If writePosition - DelayAmount < 0 Then
                    Dim remaining As Integer = DelayAmount - writePosition
                    Dim newOffset As Integer = buffer.Length - remaining
                    readPosition = newOffset

                Else
                    readPosition = writePosition - DelayAmount
                End If
                setDelay = False
            End If

            updateBufferedBytes()
            Return bytesRead
        End SyncLock
    End Function

    Public Sub DelayBy(ByVal delay As TimeSpan, ByVal wf As WaveFormat)
        ' The delay is converted with a fixed 48000 rate, not the format's own rate.
        Dim delayBytes As Integer = CInt(TimeSpanToBytes(delay, wf, 48000))
        DelayAmount = delayBytes
    End Sub

    Public ReadOnly Property MaxLength() As Integer
        Get
            Return buffer.Length
        End Get
    End Property

    ''' <summary>
    ''' Returns the size given at construction or by ReSizeBuffer, not the buffered byte count.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            SyncLock lockObject
                Return byteCount
            End SyncLock
        End Get
    End Property

    Public Sub Reset()
        SyncLock lockObject
            buffer = New Byte(byteCount - 1) {}
            readPosition = 0
            ' Starting the writer at the delay offset leaves that many zero bytes ahead of the
            ' reader.
            writePosition = _delayAmount
            updateBufferedBytes()
        End SyncLock
    End Sub

End Class
