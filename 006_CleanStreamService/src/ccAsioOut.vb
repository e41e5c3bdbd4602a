' Opens every ASIO driver the system reports, starts each one recording and playing stereo at the
' default rate, and records each driver's input and output channel names. Each driver buffer is
' then sent to the encoder units bound to that driver by name: the unit's input channel pair
' becomes interleaved floats that are fed to the unit. When its processor is off, the unit's
' packagers get 16-bit samples, and the unit's output is written back into the driver's output
' buffers. LoadEncoderUnits resolves unit channel names against the channel lists that LoadIO
' builds, so it needs the constructor to have run first. Option Compare Text makes those name
' matches case-insensitive.
Option Compare Text

Imports System.Threading
Imports CleanStreamPrototypes
Imports log4net
Imports NAudio.Wave
Imports ccsAsio

Public Class ccAsioOut
    Public asiooutdrivers As New List(Of ccsAsioOutDriver)
    Public input As List(Of WaveOutOptions) = New List(Of WaveOutOptions)()
    Public output As List(Of WaveOutOptions) = New List(Of WaveOutOptions)()
    Public _encoderunits As List(Of EncoderUnit)
    Public _defaultsamplerate As Integer = 48000
    Public AsioClear As Queue(Of AsioClearObject) = Nothing
    Public stopWatch As New Stopwatch
    Public globalcounter As Integer = 0
    Public log As ILog
    Public asioDrivers() As String
    Public inputs As New Dictionary(Of String, List(Of WaveOutOptions))
    Public outputs As New Dictionary(Of String, List(Of WaveOutOptions))
    ''' <summary>
    ''' Shared by every instance and keyed by driver name; GetMutex creates an entry the first time
    ''' a name is asked for and returns the same Mutex afterwards.
    ''' </summary>
    Private Shared Mutexes As New Dictionary(Of String, Mutex)
    ' Set by StopPlaying and StopAsio so that a stop asked for is not undone by the stopped handler.
    Private stopRequested As Boolean = False
    ''' <summary>
    ''' A driver that throws anywhere in the loop body is logged and skipped, so one failing driver
    ''' does not stop the others from loading.
    ''' </summary>
    Public Sub New(ByRef encoderunits As List(Of EncoderUnit), ByRef AsioClear As Queue(Of AsioClearObject), log As ILog, Optional asioDriver As String = "")
        Me.AsioClear = AsioClear
        Me.log = log
        log.Info("Load Asio Driver")
        _encoderunits = encoderunits
        asioDrivers = ccsAsioOutDriver.GetDriverNames()

        For i As Integer = 0 To asioDrivers.Count - 1

            Try
                Dim audioOutDriver = New ccsAsioOutDriver(asioDrivers(i))
                CleanStream.asioDriver = asioDriver
                audioOutDriver.ChannelOffset = 0
                audioOutDriver.InputChannelOffset = 0
                ' No wave provider is passed; the driver is opened with 2 channels at
                ' _defaultsamplerate (48000 unless changed before construction).
                audioOutDriver.InitRecordAndPlayback(Nothing, 2, _defaultsamplerate)
                AddHandler audioOutDriver.AudioAvailable, AddressOf AsioDataAvailable
                AddHandler audioOutDriver.PlaybackStopped, Sub(sender, e)
                                                               UpdateAsioPlayBackState(NAudio.Wave.PlaybackState.Stopped)
                                                               SyncLock _encoderunits
                                                                   ' A driver that stops by itself is started again as
                                                                   ' long as any encoder unit exists.
                                                                   If _encoderunits.Count > 0 AndAlso Not stopRequested Then audioOutDriver.Play()
                                                               End SyncLock
                                                           End Sub
                AddHandler audioOutDriver.PlaybackStart, Sub(sender, e)
                                                             UpdateAsioPlayBackState(NAudio.Wave.PlaybackState.Playing)
                                                         End Sub
                AddHandler audioOutDriver.PlaybackPaused, Sub(sender, e)
                                                              UpdateAsioPlayBackState(NAudio.Wave.PlaybackState.Paused)
                                                          End Sub
                ' Playback starts before the driver is added and its channels are read, so a
                ' failure in LoadIO leaves a playing driver in asiooutdrivers with only part of
                ' its channel lists.
                audioOutDriver.Play()
                asiooutdrivers.Add(audioOutDriver)
                LoadIO(audioOutDriver)
            Catch ex As Exception
                CleanStream.logger.Error("Failed to Load ASIO Driver " & asioDrivers(i) & " " & ex.Message)
            End Try
        Next
        ' asioDrivers is replaced by the names that got channel lists. For example, if drivers A
        ' and B are found and B throws during InitRecordAndPlayback, asioDrivers ends up holding
        ' only A.
        Dim allDrivers = inputs.Keys.Concat(outputs.Keys).ToList()
        asioDrivers = allDrivers.Distinct().ToArray()
    End Sub

    ''' <summary>
    ''' Drivers are stopped but keep their handlers, so PlayAsio can restart them later.
    ''' </summary>
    Public Sub StopPlaying()
        stopRequested = True
        asiooutdrivers.ForEach(Sub(x) x.Stop())
    End Sub

    Public Sub PlayAsio()
        ' Clearing the flag lets the stopped handler restart a driver again.
        stopRequested = False
        asiooutdrivers.ForEach(Sub(x) x.Play())
    End Sub

    ''' <summary>
    ''' stopRequested is set first so the stopped handler does not restart a driver while it is
    ''' being stopped and disposed.
    ''' </summary>
    Public Sub StopAsio()
        stopRequested = True
        asiooutdrivers.ForEach(Sub(x)
                                   RemoveHandler x.AudioAvailable, AddressOf AsioDataAvailable
                                   RemoveHandler x.PlaybackStopped, Function() Nothing
                                   RemoveHandler x.PlaybackStart, Function() Nothing
                                   RemoveHandler x.PlaybackPaused, Function() Nothing
                                   x.Stop()
                                   x.Dispose()
                               End Sub)
    End Sub

    ''' <summary>
    ''' The state is written to every encoder unit, whichever driver it is bound to.
    ''' </summary>
    Public Sub UpdateAsioPlayBackState(state As PlaybackState)
        SyncLock _encoderunits
            If _encoderunits IsNot Nothing Then
                For i As Integer = 0 To _encoderunits.Count - 1
                    _encoderunits(i).asioplaystate = state
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' An unknown driver name falls back to the first list in the dictionary's enumeration order.
    ''' For example, if only "X" is loaded, GetInputs("Y") returns X's list, which is the stored
    ''' list itself. An empty dictionary gives a new empty list.
    ''' </summary>
    Public Function GetInputs(driver As String) As List(Of WaveOutOptions)
        If inputs.ContainsKey(driver) Then
            Return inputs(driver)
        ElseIf inputs.Count > 0 Then
            Return inputs.Values(0)
        Else
            Return New List(Of WaveOutOptions)()
        End If
    End Function

    Public Function GetOutputs(driver As String) As List(Of WaveOutOptions)
        If outputs.ContainsKey(driver) Then
            Return outputs(driver)
        ElseIf outputs.Count > 0 Then
            Return outputs.Values(0)
        Else
            Return New List(Of WaveOutOptions)()
        End If
    End Function

    Private Shared Function GetMutex(driverName As String) As Mutex
        SyncLock Mutexes
            If Not Mutexes.ContainsKey(driverName) Then
                Mutexes(driverName) = New Mutex()
            End If
            Return Mutexes(driverName)
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs for each buffer a driver delivers. The units are copied from the list under its lock,
    ''' so other threads can change _encoderunits while the units are processed.
    ''' </summary>
    Public Sub AsioDataAvailable(sender As Object, e As AsioEventArgs)
        Dim driverName = TryCast(sender, ccsAsioOutDriver).DriverName


        Dim unitsForDriver As List(Of EncoderUnit)
        SyncLock _encoderunits
            unitsForDriver = _encoderunits.Where(Function(u) u IsNot Nothing AndAlso u.AudioInputMode = AudioInputInterface.WaveInputMode.ASIO AndAlso u.asioDriverName = driverName).ToList()
        End SyncLock
        For Each unit In unitsForDriver
            ' UnitWait is set while a unit is being processed. A call that finds it already set
            ' only releases the mutex and skips that unit for this buffer.
            unit.UnitMutex.WaitOne()
            If Not unit.UnitWait Then
                unit.UnitWait = True
                Try
                    ' Continue For inside this Try still runs the Finally block, so UnitWait is
                    ' reset and the mutex is released.
                    If Not (unit.AudioInputMode = AudioInputInterface.WaveInputMode.ASIO AndAlso unit.AudioInput IsNot Nothing) Then Continue For
                    ' Reads two channels starting at the unit's input index as interleaved floats.
                    ' For example, 256 samples per buffer give 512 floats, which BlockCopy turns
                    ' into 2048 bytes at 4 bytes per float.
                    Dim samples As Single() = New Single(e.SamplesPerBuffer * 2 - 1) {}
                    e.GetAsInterleavedSamples(samples, unit.AudioInput.Index, 2)
                    Dim samplesfloats As Integer = e.SamplesPerBuffer * 2 * 4
                    Dim buffer As Byte() = New Byte(samplesfloats - 1) {}
                    System.Buffer.BlockCopy(samples, 0, buffer, 0, samplesfloats)

                    unit.AddSamples(buffer, buffer.Length)

                    If Not unit.ProcessorEnabled Then
                        ' Half the float byte count, because each 4-byte float becomes a 2-byte
                        ' sample: 2048 bytes in give 1024 bytes out.
                        Dim rawbuffer(buffer.Length \ 2 - 1) As Byte
                        Convertors.FloattoWave16(buffer, rawbuffer, 0, buffer.Length)
                        ' The packager lists are copied under their locks so that adding samples
                        ' does not hold those locks and other threads can change the lists
                        ' meanwhile.
                        Dim rtmpPackageManagersCopy As List(Of RtmpBufferPackager)
                        SyncLock unit.RTMPPackageManagers
                            rtmpPackageManagersCopy = unit.RTMPPackageManagers.ToList()
                        End SyncLock
                        Dim icecastPackageManagersCopy As List(Of IcecastBufferPackager)
                        SyncLock unit.IcecastPackageManagers
                            icecastPackageManagersCopy = unit.IcecastPackageManagers.ToList()
                        End SyncLock

                        For Each rtmpPackage In rtmpPackageManagersCopy
                            rtmpPackage.AddSamples(rawbuffer, 0, rawbuffer.Length)
                        Next

                        For Each icecastPackage In icecastPackageManagersCopy
                            icecastPackage.AddSamples(rawbuffer, 0, rawbuffer.Length)
                        Next
                        If unit.HLSBuffer IsNot Nothing Then
                            unit.HLSBuffer.AddSamples(rawbuffer, 0, rawbuffer.Length)
                            ' These counters record how many HLS adds there were, how many bytes
                            ' were added and when the last one happened.
                            unit.DiagHlsBufferAddCalls += 1
                            unit.DiagHlsBufferBytesAdded += rawbuffer.Length
                            unit.DiagHlsBufferLastAddUtc = DateTime.UtcNow
                        End If
                    End If

                    ' Receives half the float byte count, for example 1024 for a 2048-byte buffer.
                    unit.AsioTimerUpdate(buffer.Length \ 2)

                    If unit.GetOutput IsNot Nothing Then
                        ' Called late-bound on sender, which is typed Object, and writes at the
                        ' unit's output channel offset.
                        sender.outputBufferStream(unit.GetOutput, e.OutputBuffers, unit.asiooutputoffset)
                    End If
                Catch ex As Exception
                    ' The logging call has its own Try so that a failure while logging cannot
                    ' escape the driver callback.
                    Try
                        CleanStream.logger?.Error("AsioDataAvailable error for unit " & unit.playerid & ": " & ex.ToString())
                    Catch
                    End Try
                Finally
                    unit.UnitWait = False
                    unit.UnitMutex.ReleaseMutex()
                End Try
            Else
                unit.UnitMutex.ReleaseMutex()
            End If

        Next

    End Sub

    ''' <summary>
    ''' The lists are appended to, not rebuilt, so calling this twice for the same driver lists each
    ''' channel twice. IDs are the channel positions 0 to count-1.
    ''' </summary>
    Public Sub LoadIO(driver As ccsAsioOutDriver)
        Dim driverName As String = driver.DriverName
        If Not inputs.ContainsKey(driverName) Then
            inputs.Add(driverName, New List(Of WaveOutOptions))
        End If
        For j As Integer = 0 To driver.DriverInputChannelCount - 1
            inputs(driverName).Add(New WaveOutOptions() With {.ID = j, .FriendlyName = driver.AsioInputChannelName(j)})
        Next

        If Not outputs.ContainsKey(driverName) Then
            outputs.Add(driverName, New List(Of WaveOutOptions))
        End If
        For j As Integer = 0 To driver.DriverOutputChannelCount - 1
            outputs(driverName).Add(New WaveOutOptions() With {.ID = j, .FriendlyName = driver.AsioOutputChannelName(j)})
        Next
    End Sub

    ''' <summary>
    ''' Only units whose AudioInput type is ASIO are matched, by driver name. Each such unit gets
    ''' the driver's shared channel lists by reference.
    ''' </summary>
    Public Sub LoadEncoderUnits()
        Try
            SyncLock _encoderunits
                Dim allunits = _encoderunits
                For j As Integer = 0 To allunits.Count - 1

                    If allunits.Item(j).AudioInput IsNot Nothing AndAlso allunits.Item(j).AudioInput.AudioInputType = AudioInputInterface.WaveInputMode.ASIO Then
                        For i As Integer = 0 To asiooutdrivers.Count - 1
                            If asiooutdrivers.Item(i).DriverName = allunits(j).asioDriverName Then
                                allunits(j).asioplaystate = asiooutdrivers.Item(i).PlaybackState
                                allunits(j).asioinputs = inputs(asiooutdrivers(i).DriverName)
                                allunits(j).asiooutputs = outputs(asiooutdrivers(i).DriverName)
                                For x As Integer = 0 To asiooutdrivers.Item(i).DriverInputChannelCount - 1
                                    ' If several channel names match, the last one wins. If none
                                    ' match, the unit's existing index is left unchanged.
                                    If asiooutdrivers.Item(i).AsioInputChannelName(x) = allunits(j)._waveinDeviceString Then
                                        allunits(j).AudioInput.Index = x
                                    End If
                                Next
                                For y As Integer = 0 To asiooutdrivers.Item(i).DriverOutputChannelCount - 1
                                    If asiooutdrivers.Item(i).AsioOutputChannelName(y) = allunits(j)._waveoutDeviceString Then
                                        allunits(j).asiooutputoffset = y
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End SyncLock
        Catch ex As Exception

        End Try

    End Sub


End Class
