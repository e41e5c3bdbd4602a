Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Collections.Concurrent
Imports CleanStreamService
Imports NAudio.Wave
Imports Xunit

''' <summary>
''' Issue 17: a unit with RTP input matches the audio of its fingerprint assets; assets come from
''' the fpfiles folder and Settings.xml and are saved back. The unit loads behind the licence
''' check through LoadPlayerSettings in a started service.
''' </summary>
Public Class FingerprintTests
    Implements IDisposable

    Private ReadOnly files As New List(Of String)
    Private ReadOnly svc As New TestService()

    Public Sub Dispose() Implements IDisposable.Dispose
        files.ForEach(Sub(f) File.Delete(f))
    End Sub

    ''' <summary>4 s of 48 kHz seeded noise under a level that changes every 0.1 s, over a chirp.</summary>
    Private Shared Function Audio(seed As Integer) As Single()
        Dim rnd As New Random(seed)
        Dim samples(4 * 48000 - 1) As Single
        Dim phase, level As Double
        For i = 0 To samples.Length - 1
            If i Mod 4800 = 0 Then level = rnd.NextDouble()
            phase += 2 * Math.PI * (200 + 100 * seed + 400.0 * i / 48000) / 48000
            samples(i) = CSng(0.3 * level * (rnd.NextDouble() * 2 - 1) + 0.2 * Math.Sin(phase))
        Next
        Return samples
    End Function

    ''' <summary>The audio as a stereo WAV file in the fpfiles folder beside the program.</summary>
    Private Function AssetFile(samples As Single()) As FileInfo
        Dim folder As String = Path.Combine(BaseDir, "fpfiles")
        Directory.CreateDirectory(folder)
        Dim name As String = Path.Combine(folder, "fptest-" & Guid.NewGuid.ToString("N") & ".wav")
        files.Add(name)
        Using writer As New WaveFileWriter(name, New WaveFormat(48000, 2))
            For Each s In samples
                writer.WriteSample(s)
                writer.WriteSample(s)
            Next
        End Using
        Return New FileInfo(name)
    End Function

    ''' <summary>
    ''' Starts the service with the asset file kept under id in Settings.xml, and loads the unit
    ''' "FP" (RTP input on rtpPort) that holds the asset by its id, as SaveSettings writes it.
    ''' </summary>
    Private Function StartWithAsset(asset As FileInfo, id As Guid, rtpPort As Integer) As EncoderUnit
        WriteSettings(Sub(d) d.SelectSingleNode("/configuration/globalSettings/fingerPrintAssets").InnerXml =
                          "<asset><id>" & id.ToString & "</id><name>" & asset.Name & "</name></asset>")
        svc.StartService()
        Return LoadUnits(svc, "<EncoderUnit><FriendlyName>FP</FriendlyName><AudioInputMode>RTP</AudioInputMode><AudioInput><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress>" &
                         "<MulticastAddress></MulticastAddress><MulticastPort>" & rtpPort & "</MulticastPort></AudioInput><Settings><PlayerID>1</PlayerID></Settings>" &
                         "<hlsPackageManager><Name>FP</Name></hlsPackageManager><fingerPrintAssets><asset>" & id.ToString & "</asset></fingerPrintAssets></EncoderUnit>").Single()
    End Function

    ''' <summary>Sends the samples and waits until the unit has taken them all in.</summary>
    Private Shared Sub Play(unit As EncoderUnit, sender As RtpSender, samples As Single())
        sender.Send(samples)
        Dim last As Long = -1
        Assert.True(WaitFor(Function()
                                Dim now = unit.RTPBytesReceived
                                Dim still = now = last
                                last = now
                                Return still
                            End Function), "RTP input settles")
    End Sub

    <Fact>
    Public Sub RtpUnitMatchesItsAssetAudioOnlyUntilTheAssetIsRemoved()
        Dim assetAudio = Audio(1)
        Dim info = AssetFile(assetAudio)
        Dim id = Guid.NewGuid
        Dim silence(5 * 48000 - 1) As Single
        Dim port = FreeUdpPort()
        Try
            Dim unit = StartWithAsset(info, id, port)
            Dim log As New log4net.Appender.MemoryAppender()
            CType(CleanStream.logger.Logger, log4net.Repository.Hierarchy.Logger).AddAppender(log)
            Dim matches As New ConcurrentQueue(Of String)
            AddHandler unit.BroadcastMessage, Sub(m As String) If m.Contains("""fingerprint""") Then matches.Enqueue(m)
            Using sender As New RtpSender(port)
                Assert.True(WaitFor(Function()
                                        sender.Send(silence.Take(4800).ToArray())
                                        Return unit.RTPBytesReceived > 0
                                    End Function), "the unit takes RTP in")

                Play(unit, sender, Audio(3).Concat(silence).ToArray())
                Thread.Sleep(1000)
                Assert.Empty(matches)

                Play(unit, sender, assetAudio.Concat(silence).ToArray())
                Assert.True(WaitFor(Function() matches.Count > 0), "the asset's audio matches")
                Assert.Contains(id.ToString, matches.Single())
                Assert.Contains(log.GetEvents(), Function(e) e.RenderedMessage.Contains("Fingerprint matched: " & info.Name))

                unit.RemoveFingerPrint(id)
                Play(unit, sender, assetAudio.Concat(silence).ToArray())
                Thread.Sleep(1000)
                Assert.Single(matches)
            End Using
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub AssetsLoadFromFpfilesAndSettingsAndSaveBack()
        Dim known = AssetFile(Audio(1))
        Dim added = AssetFile(Audio(2))
        Dim knownId = Guid.NewGuid
        Dim saved As New XmlDocument()
        Try
            Dim unit = StartWithAsset(known, knownId, FreeUdpPort())
            ' The file Settings.xml names keeps its id; a new file in fpfiles gets one.
            Dim asset = svc.fingerprint.Single(Function(a) a.name = known.Name)
            Assert.Equal(knownId, asset.id)
            Assert.Equal(knownId, CType(asset.hash, FingerPrintIdentifier.FingerPrint).Guid)
            Dim addedId = svc.fingerprint.Single(Function(a) a.name = added.Name).id
            Assert.NotEqual(Guid.Empty, addedId)
            Assert.Same(asset, unit.fingerprintlist.Single())

            svc.SaveSettings()
            saved.Load(SettingsPath)
            Dim ids = saved.SelectNodes("/configuration/globalSettings/fingerPrintAssets/asset").Cast(Of XmlNode).ToDictionary(Function(n) n.SelectSingleNode("name").InnerText, Function(n) n.SelectSingleNode("id").InnerText)
            Assert.Equal(knownId.ToString, ids(known.Name))
            Assert.Equal(addedId.ToString, ids(added.Name))
            Assert.Equal(knownId.ToString, saved.SelectSingleNode("//Cleanstream/EncoderUnit/fingerPrintAssets/asset").InnerText)

            ' A removed asset leaves the unit's list in Settings.xml, not the global one.
            unit.RemoveFingerPrint(knownId)
            svc.SaveSettings()
            saved.Load(SettingsPath)
            Assert.Null(saved.SelectSingleNode("//Cleanstream/EncoderUnit/fingerPrintAssets/asset"))
            Assert.Contains(known.Name, saved.SelectSingleNode("/configuration/globalSettings/fingerPrintAssets").InnerText)
        Finally
            svc.StopService()
        End Try
    End Sub
End Class
