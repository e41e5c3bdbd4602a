' Builds a JSON snapshot of the host's ASIO drivers with their inputs and outputs, its WaveIn,
' WaveOut and WASAPI capture and render devices, and the IPv4 addresses of its up network
' interfaces. A snapshot younger than ten seconds is reused unless forceRefresh is set, and both
' return paths hand back a deep clone, so callers' edits never reach the cached object. Each
' source has its own Try block, so one failing source adds an "...Error" key holding the exception
' message while the other sections still fill in.
Imports System.Net.NetworkInformation
Imports NAudio.CoreAudioApi

Partial Public Class Http

    ' Legacy device list caches (backend background collection)

    Public Function BuildLegacyDeviceListsJson(ByVal forceRefresh As Boolean) As Newtonsoft.Json.Linq.JObject
        ' The lock spans both the cache check and the rebuild, so concurrent callers wait for one
        ' enumeration instead of running several, and _legacyDeviceListsCache and its timestamp
        ' are never read half-updated.
        SyncLock _audioCatalogLock
            If (Not forceRefresh) AndAlso (_legacyDeviceListsCache IsNot Nothing) Then
                ' Short cache to keep things responsive + avoid repeated heavy enumeration.
                If DateTime.UtcNow.Subtract(_legacyDeviceListsCacheUtc).TotalSeconds < 10 Then
                    ' Example: a cache stored 9.9 s ago is cloned and returned here; at 10 s or
                    ' more, or with forceRefresh true, control falls through and everything is
                    ' enumerated again.
                    Return DirectCast(_legacyDeviceListsCache.DeepClone(), Newtonsoft.Json.Linq.JObject)
                End If
            End If

            Dim data As New Newtonsoft.Json.Linq.JObject()

            ' ASIO
            Try
                ' When service._asioout is Nothing, no availableAsioDevices key is written at all,
                ' unlike the other audio lists, which appear as empty arrays.
                If service._asioout IsNot Nothing Then
                    Dim asioHosts As New Newtonsoft.Json.Linq.JArray()
                    For Each driver As String In service._asioout.asioDrivers
                        Dim host As New Newtonsoft.Json.Linq.JObject()
                        host.Add("driverName", driver)
                        ' A driver missing from the inputs or outputs dictionary gets no such key
                        ' rather than an empty array.
                        If service._asioout.inputs.ContainsKey(driver) Then
                            host.Add("inputs", Newtonsoft.Json.Linq.JArray.FromObject(service._asioout.inputs(driver)))
                        End If
                        If service._asioout.outputs.ContainsKey(driver) Then
                            host.Add("outputs", Newtonsoft.Json.Linq.JArray.FromObject(service._asioout.outputs(driver)))
                        End If
                        asioHosts.Add(host)
                    Next
                    data("availableAsioDevices") = asioHosts
                End If
            Catch ex As Exception
                data("asioError") = ex.Message
            End Try

            ' WaveIn
            Try
                Dim waveInDevices As New Newtonsoft.Json.Linq.JArray()
                data("availableWaveInDevices") = waveInDevices
                For i As Integer = 0 To NAudio.Wave.WaveIn.DeviceCount - 1
                    Try
                        ' A device whose capabilities can't be read is skipped silently, so
                        ' positions in this array need not match WaveIn device numbers.
                        waveInDevices.Add(NAudio.Wave.WaveIn.GetCapabilities(i).ProductName)
                    Catch
                    End Try
                Next
            Catch ex As Exception
                data("waveInError") = ex.Message
            End Try

            ' WaveOut
            Try
                Dim waveOutDevices As New Newtonsoft.Json.Linq.JArray()
                data("availableWaveOutDevices") = waveOutDevices
                For i As Integer = 0 To NAudio.Wave.WaveOut.DeviceCount - 1
                    Try
                        ' Same silent skip as for WaveIn: a failing device leaves a gap, and
                        ' positions need not match WaveOut device numbers.
                        waveOutDevices.Add(NAudio.Wave.WaveOut.GetCapabilities(i).ProductName)
                    Catch
                    End Try
                Next
            Catch ex As Exception
                data("waveOutError") = ex.Message
            End Try

            ' Wasapi
            Try
                ' The four lists are stored before any enumeration, so a failing enumerator leaves
                ' them empty (or the capture lists filled) with wasapiError beside them.
                Dim availableDevices As New Newtonsoft.Json.Linq.JArray()
                Dim availableDeviceObjects As New Newtonsoft.Json.Linq.JArray()
                Dim availableOutDevices As New Newtonsoft.Json.Linq.JArray()
                Dim availableOutDeviceObjects As New Newtonsoft.Json.Linq.JArray()

                data("availableWasapiDevices") = availableDevices
                data("availableWasapiDevicesWithIds") = availableDeviceObjects
                data("availableWasapiOutDevices") = availableOutDevices
                data("availableWasapiOutDevicesWithIds") = availableOutDeviceObjects
                Using enumerator As New MMDeviceEnumerator()

                ' Wasapi input devices - active
                For Each device As MMDevice In enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                    Dim name As String = device.FriendlyName
                    Dim deviceID As String = device.ID

                    availableDevices.Add(name)
                    availableDeviceObjects.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("friendlyName", name), New Newtonsoft.Json.Linq.JProperty("id", deviceID)))
                    ' Each MMDevice is disposed once its name and ID are copied; the enumerator
                    ' itself is released by the Using block.
                    device.Dispose()
                Next

                ' Wasapi output devices - active
                For Each device As MMDevice In enumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                    Dim name As String = device.FriendlyName
                    Dim deviceID As String = device.ID

                    availableOutDevices.Add(name)
                    availableOutDeviceObjects.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("friendlyName", name), New Newtonsoft.Json.Linq.JProperty("id", deviceID)))
                    device.Dispose()
                Next
                End Using

            Catch ex As Exception
                data("wasapiError") = ex.Message
            End Try

            ' Network interfaces
            Try
                Dim netInterfaces As New Newtonsoft.Json.Linq.JArray()
                ' always include 0.0.0.0
                netInterfaces.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("address", "0.0.0.0"), New Newtonsoft.Json.Linq.JProperty("name", "All Interfaces")))

                For Each iface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                    If iface.OperationalStatus = OperationalStatus.Up Then
                        For Each addr In iface.GetIPProperties().UnicastAddresses
                            ' Only interfaces whose status is Up are listed, and only their IPv4
                            ' unicast addresses; an interface with two IPv4 addresses yields two
                            ' entries with the same name.
                            If addr.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                netInterfaces.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("address", addr.Address.ToString()), New Newtonsoft.Json.Linq.JProperty("name", iface.Name)))
                            End If
                        Next
                    End If
                Next
                ' Unlike the audio lists, this array is stored only after the loop ends, so a
                ' failure leaves no availableNetworkInterfaces key, only networkInterfacesError.
                data("availableNetworkInterfaces") = netInterfaces
            Catch ex As Exception
                data("networkInterfacesError") = ex.Message
            End Try

            ' Update cache
            _legacyDeviceListsCache = data
            ' The cache is replaced even when some sections failed, so their error keys are served
            ' from the cache for up to ten seconds as well; the timestamp is taken after all
            ' enumeration, so the window starts when the rebuild finishes.
            _legacyDeviceListsCacheUtc = DateTime.UtcNow

            Return DirectCast(data.DeepClone(), Newtonsoft.Json.Linq.JObject)
        End SyncLock
    End Function

End Class
