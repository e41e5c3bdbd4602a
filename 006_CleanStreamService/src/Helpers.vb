Option Compare Text

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports NAudio.Wave

''' <summary>
''' Small shared functions that the units, the web server and the TCP control call.
''' </summary>
Public Module Helpers

    ''' <summary>
    ''' The value that follows "KEY=" in a control command, trimmed: "TCPDATAPORT=5000,5001" with
    ''' key TCPDATAPORT gives "5000,5001". A command without the key gives "".
    ''' </summary>
    Public Function GetSetState(ByVal command As String, ByVal key As String) As String
        If command Is Nothing Then Return ""
        Dim at As Integer = command.IndexOf(key & "=", StringComparison.OrdinalIgnoreCase)
        If at < 0 Then Return ""
        Return command.Substring(at + key.Length + 1).Trim()
    End Function

    ''' <summary>
    ''' A copy of the bytes for logging, the same length, with every byte that is not printable
    ''' ASCII (nor CR, LF or TAB) replaced by ".".
    ''' </summary>
    Public Function ConvertNonAscii(ByVal data As Byte()) As Byte()
        Dim result(data.Length - 1) As Byte
        For i As Integer = 0 To data.Length - 1
            Dim b As Byte = data(i)
            If (b >= 32 AndAlso b < 127) OrElse b = 9 OrElse b = 10 OrElse b = 13 Then
                result(i) = b
            Else
                result(i) = 46
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The text form of a message as it is typed in settings: CR, LF and TAB are written as \r,
    ''' \n and \t, which initMsgString turns back into bytes. Nothing gives "".
    ''' </summary>
    Public Function asciiOctets2String(ByVal data As Byte()) As String
        If data Is Nothing Then Return ""
        Dim sb As New StringBuilder
        For Each b As Byte In data
            Select Case b
                Case 13
                    sb.Append("\r")
                Case 10
                    sb.Append("\n")
                Case 9
                    sb.Append("\t")
                Case Else
                    sb.Append(ChrW(b))
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The WaveIn capture devices, ID being the device number.
    ''' </summary>
    Public Function GetWaveInDevices() As List(Of WaveOutOptions)
        Dim lst As New List(Of WaveOutOptions)
        For i = 0 To WaveIn.DeviceCount - 1
            lst.Add(New WaveOutOptions With {.FriendlyName = WaveIn.GetCapabilities(i).ProductName, .ID = i})
        Next
        Return lst
    End Function

    ''' <summary>
    ''' The WaveOut playback devices, ID being the device number.
    ''' </summary>
    Public Function GetWaveOutDevices() As List(Of WaveOutOptions)
        Dim lst As New List(Of WaveOutOptions)
        For i = 0 To WaveOut.DeviceCount - 1
            lst.Add(New WaveOutOptions With {.FriendlyName = WaveOut.GetCapabilities(i).ProductName, .ID = i})
        Next
        Return lst
    End Function

    ''' <summary>
    ''' The last lines (at most maxLines) of the files that the service logger writes to.
    ''' </summary>
    Public Function GetLogs(Optional ByVal maxLines As Integer = 500) As List(Of String)
        Dim lines As New List(Of String)
        If CleanStream.logger Is Nothing Then Return lines
        Dim hierarchyLogger = TryCast(CleanStream.logger.Logger, log4net.Repository.Hierarchy.Logger)
        If hierarchyLogger Is Nothing Then Return lines
        For Each appender In hierarchyLogger.Appenders
            Dim fileAppender = TryCast(appender, log4net.Appender.FileAppender)
            If fileAppender Is Nothing OrElse fileAppender.File Is Nothing Then Continue For
            ' A rolling appender writes to the file name with its date or count added
            ' (svc-20240101.log for svc.log), so the newest file of that name is read.
            Dim logFile As String = fileAppender.File
            If Not File.Exists(logFile) Then
                Dim dir As String = Path.GetDirectoryName(logFile)
                If Not Directory.Exists(dir) Then Continue For
                Dim candidates = New DirectoryInfo(dir).GetFiles(Path.GetFileNameWithoutExtension(logFile) & "*" & Path.GetExtension(logFile))
                If candidates.Length = 0 Then Continue For
                logFile = candidates.OrderByDescending(Function(f) f.LastWriteTimeUtc).First().FullName
            End If
            ' The appender keeps the file open, so it is read with sharing allowed.
            Using fs As New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using reader As New StreamReader(fs)
                    While Not reader.EndOfStream
                        lines.Add(reader.ReadLine())
                    End While
                End Using
            End Using
        Next
        If lines.Count > maxLines Then lines.RemoveRange(0, lines.Count - maxLines)
        Return lines
    End Function

    Public Function ReadFromBinaryFile(Of T)(ByVal filePath As String) As T
        Using stream As Stream = File.Open(filePath, FileMode.Open, FileAccess.Read)
            Return DirectCast(New BinaryFormatter().Deserialize(stream), T)
        End Using
    End Function

    ''' <summary>
    ''' A peak sample (1.0 = full scale) as whole dB, kept within minDb to maxDb: 0.5 gives -6,
    ''' silence gives minDb.
    ''' </summary>
    Public Function GetMeterValue(ByVal sample As Double, ByVal minDb As Double, ByVal maxDb As Double) As Integer
        Dim db As Double = If(sample > 0, 20 * Math.Log10(sample), minDb)
        Return CInt(Math.Round(Math.Max(minDb, Math.Min(maxDb, db))))
    End Function

    Public Function BuildNotificationBody(ByVal title As String, ByVal unitName As String) As String
        Return title & vbCrLf & vbCrLf &
            "Encoder unit: " & unitName & vbCrLf &
            "Host: " & Environment.MachineName & vbCrLf &
            "Time: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf
    End Function

    ''' <summary>
    ''' The value of a public property read by name, or Nothing when the object has no such
    ''' property.
    ''' </summary>
    Public Function GetPropertyValue(ByVal obj As Object, ByVal propertyName As String) As Object
        Dim info = obj.GetType().GetProperty(propertyName)
        If info Is Nothing Then Return Nothing
        Return info.GetValue(obj, Nothing)
    End Function

    ''' <summary>
    ''' How many units the licence lets keep time-shifted (delayed) manifests; 0 without a licence.
    ''' </summary>
    Public Function GetDelayedManifestCount(ByVal tlli As TreeksLicensingLibrary2.EasyIntegration.TLLInterface) As Integer
        If tlli Is Nothing OrElse Not tlli.CheckLicense() Then Return 0
        Return tlli.GetFeatureCount("DelayedManifestCount")
    End Function

End Module

''' <summary>
''' Sample format conversions between 32-bit float and 16-bit PCM (little-endian byte buffers).
''' </summary>
Public Module Convertors

    ''' <summary>
    ''' Converts count bytes of float samples from source(offset) into 16-bit samples at the start
    ''' of dest, clipping to full scale, and returns the bytes written (count / 2).
    ''' </summary>
    Public Function FloattoWave16(ByVal source As Byte(), ByVal dest As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim samples As Integer = count \ 4
        For i As Integer = 0 To samples - 1
            Dim f As Single = BitConverter.ToSingle(source, offset + i * 4)
            If f > 1.0F Then f = 1.0F
            If f < -1.0F Then f = -1.0F
            Dim s As Short = CShort(Math.Round(f * 32767.0F))
            dest(i * 2) = CByte(s And &HFF)
            dest(i * 2 + 1) = CByte((s >> 8) And &HFF)
        Next
        Return samples * 2
    End Function

    ''' <summary>
    ''' Converts count bytes of 16-bit samples from source into float samples in dest (count * 2
    ''' bytes) and returns the bytes written.
    ''' </summary>
    Public Function Wave16ToFloat(ByVal source As Byte(), ByVal dest As Byte(), ByVal count As Integer) As Integer
        Dim samples As Integer = count \ 2
        For i As Integer = 0 To samples - 1
            Dim f As Single = BitConverter.ToInt16(source, i * 2) / 32768.0F
            Buffer.BlockCopy(BitConverter.GetBytes(f), 0, dest, i * 4, 4)
        Next
        Return samples * 4
    End Function

End Module
