' Encodes live PCM or float audio to MP3 with LAME and writes each encoded chunk to every stream
' in encodelist. Captured audio enters through AddSamples into a BufferedWaveProvider. A timer
' started by the constructor reads a 10 ms slice on each tick and passes it to Write. Write fills
' a buffer of about one second and calls Encode each time it is full; Encode then hands the
' samples to LAME and copies the output to each stream. Flush encodes what remains and drains
' LAME, and Dispose stops the timer before releasing LAME.
Imports CCSTimer
Imports NAudio.Wave
Imports System.Threading
Imports NAudio.Wave.SampleProviders
Imports System.IO
Imports System.Runtime.InteropServices



Public Class webencoder
	Inherits Stream

	''' <summary>
	''' Explicit layout puts every array field at the same offset, so all of them are one Double
	''' array seen as bytes, shorts, ints, longs, floats or doubles. Write copies bytes into that
	''' memory and Encode reads it back as shorts or floats. Element counts come from nBytes,
	''' because each array's own Length is the count of doubles.
	''' </summary>
	<StructLayout(LayoutKind.Explicit)> _
		Private Class ArrayUnion
		<FieldOffset(0)> _
		 Public ReadOnly nBytes As Integer

		Public ReadOnly Property nShorts As Integer
			Get
				Return nBytes / 2
			End Get
		End Property

		Public ReadOnly Property nInts As Integer
			Get
				Return nBytes / 4
			End Get
		End Property

		Public ReadOnly Property nLongs As Integer
			Get
				Return nBytes / 8
			End Get
		End Property

		Public ReadOnly Property nFloats As Integer
			Get
				Return nBytes / 4
			End Get
		End Property

		Public ReadOnly Property nDoubles As Integer
			Get
				Return doubles.Length
			End Get
		End Property

		<FieldOffset(16)> _
		Public ReadOnly bytes As Byte()

		<FieldOffset(16)> _
		Public ReadOnly shorts As Int16()

		<FieldOffset(16)> _
		Public ReadOnly ints As Int32()

		<FieldOffset(16)> _
		Public ReadOnly longs As Int64()

		<FieldOffset(16)> _
		Public ReadOnly floats As Single()

		<FieldOffset(16)> _
		Public ReadOnly doubles As Double()

		Public Sub New(ByVal reqBytes As Integer)
			' The division is floating point and is rounded on assignment, so nBytes is never
			' below reqBytes. For example, 192000 gives 24000.875, which rounds to 24001 doubles
			' and nBytes = 192008.
			Dim nDoubles As Integer = (reqBytes + 7) / 8

			Me.doubles = New Double(nDoubles - 1) {}
			Me.nBytes = nDoubles * 8
		End Sub

		''' <summary>
		''' Blocks construction without a size.
		''' </summary>
		Private Sub New()
			Throw New Exception("Default constructor cannot be called for ArrayUnion")
		End Sub
	End Class

	Public Delegate Function delEncode() As Integer
	''' <summary>
	''' Set to Nothing by Dispose; CanWrite and Encode test for this.
	''' </summary>
	Private _lame As LameDLLWrap.LibMp3Lame
	Private inputFormat As WaveFormat
	Private m_TimerStream As New EventTimer()
	''' <summary>
	''' Mirrors the timer's running state. Each tick checks it, and a failed tick clears it.
	''' </summary>
	Private m_IsTimerStreamRunning As Boolean = False
	Private m_Milliseconds As UInt32 = 10
	Private _encode As delEncode = Nothing
	Public disposeOutput As Boolean = False
	Public guid As String
    Public lamelist As List(Of PlayerLameClass)

	Private ReadOnly myExitEvent As New ManualResetEvent(False)
	Public exitevent

	''' <summary>
	''' Accepts only 1 or 2 channels, 16-bit PCM or 32-bit float, at 8000 to 48000 Hz. For example,
	''' 44.1 kHz stereo 16-bit PCM passes, while 24-bit PCM throws.
	''' </summary>
	Public Sub New(ByVal format As WaveFormat, quality As LAMEPreset, Optional bitrate As Integer = 128)
		If format Is Nothing Then
			Throw New ArgumentNullException("format")
		End If
		If format.Channels <> 1 AndAlso format.Channels <> 2 Then
			Throw New ArgumentException(String.Format("Unsupported number of channels {0}", format.Channels), "format")
		End If
		If format.Encoding <> WaveFormatEncoding.Pcm AndAlso format.Encoding <> WaveFormatEncoding.IeeeFloat Then
			Throw New ArgumentException(String.Format("Unsupported encoding format {0}", format.Encoding.ToString), "format")
		End If
		If format.Encoding = WaveFormatEncoding.Pcm AndAlso format.BitsPerSample <> 16 Then
			Throw New ArgumentException(String.Format("Unsupported PCM sample size {0}", format.BitsPerSample), "format")
		End If
		If format.Encoding = WaveFormatEncoding.IeeeFloat AndAlso format.BitsPerSample <> 32 Then 'Not 32,64
			Throw New ArgumentException(String.Format("Unsupported Float sample size {0}", format.BitsPerSample), "format")
		End If
		If format.SampleRate < 8000 OrElse format.SampleRate > 48000 Then
			Throw New ArgumentException(String.Format("Unsupported Sample Rate {0}", format.SampleRate), "format")
		End If

		_lame = New LameDLLWrap.LibMp3Lame()

		inputFormat = format
		' Holds 1.1 seconds of input; audio arriving while it is full is dropped rather than
		' raising an error.
		audiobuffer = New NAudio.Wave.BufferedWaveProvider(format) With {
					.DiscardOnBufferOverflow = True, .BufferDuration = New TimeSpan(0, 0, 0, 1, 100)
		}

		disposeOutput = False
		' Sized for one second of input, so Encode runs about once per second of audio.
		inBuffer = New ArrayUnion(format.AverageBytesPerSecond)
		' Sized from the sample rate: 48000 Hz gives 60000 + 7200 = 67200 bytes.
		outBuffer = New Byte(CInt(format.SampleRate * 5 / 4 + 7200 - 1)) {}

		_lame.InputSampleRate = format.SampleRate
		_lame.NumChannels = format.Channels
		_lame.SetPreset(quality)
		_lame.BitRate = bitrate
		' InitParams runs after the rate, channels, preset and bitrate are set, so it sees all of
		' them.
		_lame.InitParams()
		InitTimerStream()
		' The timer starts last, because its first tick writes into buffers and calls LAME, which
		' must already exist.
		StartTimerStream()
	End Sub

	Public Sub AddStream(_stream As Stream)
		encodelist.Add(_stream)
	End Sub

	Public Sub AddSamples(sender As Object, we As WaveInEventArgs)
		' Fits the WaveIn DataAvailable handler shape and copies only the BytesRecorded part of
		' the buffer.
		audiobuffer.AddSamples(we.Buffer, 0, we.BytesRecorded)
	End Sub

	Private Sub StopTimerStream()
		If (m_TimerStream.IsRunning) Then
			m_TimerStream.[Stop]()
			m_IsTimerStreamRunning = m_TimerStream.IsRunning
		End If
	End Sub
	Private Sub StartTimerStream()
		m_TimerStream.[Start](m_Milliseconds, 0UI)
		m_IsTimerStreamRunning = m_TimerStream.IsRunning
	End Sub

	Private Sub OnTimerStream()
		Try
			If m_IsTimerStreamRunning Then
				' One tick reads 10 ms of the input format, e.g. 1920 bytes of 48 kHz stereo 16-bit audio.
				Dim bytesPerTick = inputFormat.AverageBytesPerSecond \ 100
				Dim bytes() As Byte = New [Byte](bytesPerTick - 1) {}
				Dim samplesread = audiobuffer.Read(bytes, 0, bytesPerTick)
				Write(bytes, 0, samplesread)
			End If
		Catch e As Exception
			Console.WriteLine(e.Message)
			' Any exception stops the timer, and nothing in this class starts it again.
			StopTimerStream()
		End Try
	End Sub

	Private Sub InitTimerStream()
		AddHandler m_TimerStream.TimerTick, AddressOf OnTimerStream
	End Sub

	Private Sub RemoveOldLameEncoder(ByVal guid As String)
        For i As Integer = 0 To lamelist.Count - 1
            lamelist.RemoveAt(i)
        Next
	End Sub

	Public Sub UpdateEncoderQuality(ByVal quality As Integer)
		_lame.SetPreset(quality)
    End Sub

    Public Sub UpdateEncoderBitrate(ByVal bitrate As Integer)
        ' A new bitrate is followed by InitParams, as in the constructor.
        _lame.BitRate = bitrate
        _lame.InitParams()
    End Sub


    Protected Overrides Sub Dispose(ByVal final As Boolean)
		' The tick ends before LAME is closed, so no encode runs on a closed encoder.
		StopTimerStream()
		If exitevent IsNot Nothing Then
            exitevent.Set
		End If

		If _lame IsNot Nothing Then
			_lame.Dispose()
			_lame = Nothing
		End If

		MyBase.Dispose(final)
	End Sub

	Private inBuffer As ArrayUnion = Nothing
	Private inPosition As Integer
	Protected outBuffer As Byte()

	Private Sub Encode()
		If _lame Is Nothing Then
			Throw New InvalidOperationException("Output Stream closed.")
		End If

		' Encode needs at least one full 16-bit frame, 4 bytes for stereo. inPosition / 2 is the
		' count of shorts passed to LAME, or inPosition \ 4 the count of floats for float input.
		If inPosition >= inputFormat.Channels * 2 Then
			Dim len As Integer = 0
			' With no output streams nothing is encoded, yet the input still counts and inPosition
			' resets, so that audio is discarded.
			If encodelist.Count > 0 Then
				If inputFormat.Encoding = WaveFormatEncoding.IeeeFloat Then
					len = _lame.Write(inBuffer.floats, inPosition \ 4, outBuffer, outBuffer.Length, False)
				Else
					len = _lame.Write(inBuffer.shorts, inPosition / 2, outBuffer, outBuffer.Length, False)
				End If
			End If
			If len > 0 Then
				Dim output As Object = Nothing
				' Output is typed Object, so Write is late-bound. A stream whose Write throws is
				' removed from encodelist.
				For i As Integer = 0 To encodelist.Count - 1
					Try
						output = encodelist(i)
						output.Write(outBuffer, 0, len)
					Catch ex As Exception
						encodelist.Remove(output)
					End Try
				Next
				_outputByteCount += len
			End If

			_inputByteCount += inPosition
			inPosition = 0
        End If
	End Sub
	Private Event OnData As Action(Of Byte(), Integer)
	Public Sub BroadcastData(ByVal data() As Byte, ByVal sz As Integer)
		RaiseEvent OnData(data, sz)
	End Sub

	''' <summary>
	''' Write-only: reading and seeking are refused, and writing is allowed only while LAME is open.
	''' </summary>
	Public Overrides ReadOnly Property CanRead() As [Boolean]
		Get
			Return False
		End Get
	End Property

	Public Overrides ReadOnly Property CanSeek() As [Boolean]
		Get
			Return False
		End Get
	End Property

	Public Overrides ReadOnly Property CanWrite() As [Boolean]
		Get
			Return _lame IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' Position and Length always report 0; setting Position throws.
	''' </summary>
	Public Overrides Property Position() As Long
		Get
			Return 0
		End Get
		Set(value As Long)
			Throw New NotImplementedException()
		End Set
	End Property

	Public Overrides ReadOnly Property Length() As Long
		Get
			Return 0
		End Get
	End Property

	Private _inputByteCount As Long = 0
	Public audiobuffer As NAudio.Wave.BufferedWaveProvider
	''' <summary>
	''' Copies as much as the buffer can take and encodes each time it fills. For example, with
	''' nBytes 192008 and 1920-byte ticks, 100 ticks fill 192000 bytes; the 101st copies 8 bytes,
	''' encodes, and starts the next buffer with its remaining 1912.
	''' </summary>
	Public Overrides Sub Write(buffer1() As Byte, offset As Integer, count As Integer)
		While count > 0
			Dim copy As Integer = Math.Min(inBuffer.nBytes - inPosition, count)
			Buffer.BlockCopy(buffer1, offset, inBuffer.bytes, inPosition, copy)
			inPosition += copy
			count -= copy
			offset += copy

			If inPosition >= inBuffer.nBytes Then
				Encode()
			End If
		End While
	End Sub

	Public Overrides Sub Flush()
		' Encodes the partly filled buffer first, so its samples come before LAME's final frames.
		If inPosition > 0 Then
			Encode()
		End If

		' Drains the frames LAME still holds and sends them to each stream the same way Encode
		' does.
		Dim len As Integer = _lame.Flush(outBuffer, outBuffer.Length)
		If len > 0 Then
			Dim output As Object = Nothing
			For i As Integer = 0 To encodelist.Count - 1
				Try
					output = encodelist(i)
					output.Write(outBuffer, 0, len)
				Catch ex As Exception
					encodelist.Remove(output)
				End Try
			Next
			_outputByteCount += len
		End If

		' When disposeOutput is set, every output stream is disposed after the final frames are
		' written.
		If (disposeOutput) Then
			For i As Integer = 0 To encodelist.Count - 1
				encodelist(i).Dispose()
			Next
		End If
	End Sub

	Private _outputByteCount As Long = 0

	Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
		Throw New NotImplementedException()
	End Function

	Public Overrides Sub SetLength(value As Long)
		Throw New NotImplementedException()
	End Sub

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Read by Encode and Flush and filled by AddStream. A stream is removed once its Write throws.
    ''' </summary>
    Public encodelist As New List(Of Stream)

End Class
