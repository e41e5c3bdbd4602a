Option Compare Text

Imports System
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Linq
Imports System.Text
Imports System.Xml
Imports HLS
Imports LuaEngine
Imports CleanStreamPrototypes
Imports Icecast
Imports RTMP
Imports log4net
Imports System.IO
Imports System.ServiceProcess
Imports System.Timers
Imports Quartz
Imports Quartz.Impl
Imports TreeksLicensingLibrary2
Imports System.Security.Cryptography
Imports System.Xml.XPath

Partial Public Class CleanStream
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Writes the current in-memory configuration into Settings.xml in the application directory.
    ''' Scalar global settings are updated in place, and missing ones are created. Mail groups,
    ''' blades, data channels and encoder units are removed and fully rebuilt.
    ''' </summary>
    Public Sub SaveSettings()
        ' Only the nodes named in this method are changed or replaced. Any other element already
        ' in Settings.xml is carried through the load and the save untouched, so the file on disk
        ' acts as the template for the written result.
        Dim myDoc As New System.Xml.XmlDocument()
        ' The whole file is loaded, changed in memory and written back only by the Save at the
        ' end. If Load or any later step throws, for example on a missing node or a failed
        ' DirectCast, the file on disk stays as it was. A missing or malformed Settings.xml makes
        ' Load throw before anything else runs.
        myDoc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")

        ' tcpControl is updated when present but, unlike most settings here, is never created when
        ' missing.
        If myDoc.SelectSingleNode("/configuration/globalSettings/tcpControl") IsNot Nothing Then
            ' When a value is not already a string, Visual Basic converts it to text as it is
            ' assigned to InnerText. The same happens for every value written through InnerText
            ' below.
            myDoc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText = TCPControlPort
        End If
        ' sortingMode is the first of the update-or-create settings. An existing node gets the
        ' current sortingoptions, and a missing one is appended to globalSettings with that same
        ' current value, so after one save the node is present.
        If myDoc.SelectSingleNode("/configuration/globalSettings/sortingMode") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/sortingMode").InnerText = sortingoptions
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sortingMode", sortingoptions, myDoc))
        End If
        ' These seven nodes are never created. Each must already exist in the file, because
        ' SelectSingleNode returns Nothing for a missing node and setting InnerText on it throws.
        myDoc.SelectSingleNode("/configuration/globalSettings/mailServer").InnerText = mailsettings.Server.server
        ' These mail values come from mailsettings.Server, the same server object LuaEmail reads
        ' for its host, port and sender address when it builds an EmailMessage.
        myDoc.SelectSingleNode("/configuration/globalSettings/mailPort").InnerText = mailsettings.Server.port
        myDoc.SelectSingleNode("/configuration/globalSettings/mailAuth").InnerText = mailsettings.Server.auth
        myDoc.SelectSingleNode("/configuration/globalSettings/mailUser").InnerText = mailsettings.Server.user
        myDoc.SelectSingleNode("/configuration/globalSettings/mailPass").InnerText = mailsettings.Server.pass
        myDoc.SelectSingleNode("/configuration/globalSettings/mailFrom").InnerText = mailsettings.Server.mailfrom
        myDoc.SelectSingleNode("/configuration/globalSettings/password").InnerText = EPLicence.loginpassword
        If myDoc.SelectSingleNode("/configuration/globalSettings/luaEngineStartUpDelay") IsNot Nothing Then
            ' startLuaScriptDelay follows the sortingMode pattern: the current in-memory value is
            ' written both when the node is updated and when it is newly created.
            myDoc.SelectSingleNode("/configuration/globalSettings/luaEngineStartUpDelay").InnerText = startLuaScriptDelay
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("luaEngineStartUpDelay", startLuaScriptDelay, myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/waveMode") IsNot Nothing Then
            ' waveMode is stored by enum name rather than number, both when updating and when
            ' creating the node.
            myDoc.SelectSingleNode("/configuration/globalSettings/waveMode").InnerText = [Enum].GetName(GetType(EncoderUnit.WaveOutputMode), waveMode)
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("waveMode", [Enum].GetName(GetType(EncoderUnit.WaveOutputMode), waveMode), myDoc))
        End If

        ' When webTheme exists but http is Nothing, the stored theme is left unchanged. When the
        ' node is missing it is created with "0", not with the current theme, and the live theme
        ' is written on the next save.
        If myDoc.SelectSingleNode("/configuration/globalSettings/webTheme") IsNot Nothing Then
            If http IsNot Nothing Then
                myDoc.SelectSingleNode("/configuration/globalSettings/webTheme").InnerText = http.cssTheme
            End If
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webTheme", "0", myDoc))
        End If

        If myDoc.SelectSingleNode("/configuration/globalSettings/mailSendAudio") IsNot Nothing Then
            ' Like tcpControl, mailSendAudio is updated only when its node is already in the file.
            ' A file without it never gains the node from this method.
            myDoc.SelectSingleNode("/configuration/globalSettings/mailSendAudio").InnerText = mailsendaudio
        End If
        ' keepsLogsForDays, asioDriver, defaultEncodingRate, webPort and HLSwebPort all follow the
        ' sortingMode pattern. The current value is written whether the node is updated or newly
        ' created.
        If myDoc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays").InnerText = keepsLogsForDays
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("keepsLogsForDays", keepsLogsForDays, myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/asioDriver") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/asioDriver").InnerText = asioDriver
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("asioDriver", asioDriver, myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/defaultEncodingRate") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/defaultEncodingRate").InnerText = defaultEncodingRate
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("defaultEncodingRate", defaultEncodingRate, myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/webPort") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText = WebPort
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webPort", WebPort, myDoc))
        End If
        ' There are three cases. When the node is present and http is set, http.LoggingEnabled is
        ' written. When the node is present and http is Nothing, neither branch matches and the
        ' stored value stays. When the node is missing, webApiLogging is appended as "false"
        ' whatever http is.
        If myDoc.SelectSingleNode("/configuration/globalSettings/webApiLogging") IsNot Nothing And http IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/webApiLogging").InnerText = http.LoggingEnabled
        ElseIf myDoc.SelectSingleNode("/configuration/globalSettings/webApiLogging") Is Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webApiLogging", "false", myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/HLSwebPort") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/HLSwebPort").InnerText = HLSWebPort
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("HLSwebPort", HLSWebPort, myDoc))
        End If
        ' When the node is missing it is seeded with "false", not with useEmberPlus. The live
        ' value is only written by a later save, once the node exists. useSSL, sslCertPath,
        ' sslCertPass and the syslog settings below follow the same pattern with their own seed
        ' values.
        If myDoc.SelectSingleNode("/configuration/globalSettings/useEmberPlus") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/useEmberPlus").InnerText = useEmberPlus
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useEmberPlus", "false", myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/useAxia") IsNot Nothing Then
            ' Unlike the neighbouring settings, a missing useAxia node is created with the current
            ' value, not a fixed default.
            myDoc.SelectSingleNode("/configuration/globalSettings/useAxia").InnerText = AxiaGpioObj.useAxia
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useAxia", AxiaGpioObj.useAxia, myDoc))
        End If

        If myDoc.SelectSingleNode("/configuration/globalSettings/useSSL") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText = useSSL
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useSSL", False, myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/sslCertPath") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText = sslCertPath
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPath", "", myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/sslCertPass") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText = sslCertPass
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPass", "", myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/syslogEnabled") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/syslogEnabled").InnerText = syslogEnabled
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogEnabled", "false", myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress") IsNot Nothing Then
            ' The field and element names differ here: syslogServer is stored under the element
            ' name syslogRemoteAddress, and syslogPort under syslogRemotePort.
            myDoc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress").InnerText = syslogServer
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemoteAddress", "127.0.0.1", myDoc))
        End If
        If myDoc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort") IsNot Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort").InnerText = syslogPort
        Else
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemotePort", "514", myDoc))
        End If

        ' A missing fingerPrintAssets element is created empty at global level. Its asset
        ' children are rewritten from the fingerprint list: the id and file name of each.
        If myDoc.SelectSingleNode("/configuration/globalSettings/fingerPrintAssets") Is Nothing Then
            myDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("fingerPrintAssets", "", myDoc))
        End If

        Dim assets As XmlNodeList = myDoc.SelectNodes("configuration/globalSettings/fingerPrintAssets/asset")
        ' This path has no leading slash. Evaluated from the document node, it selects the same
        ' element as the absolute paths used above.
        Dim assetparent As XmlNode = myDoc.SelectSingleNode("configuration/globalSettings/fingerPrintAssets")
        ' Only the asset children are removed. Any other child of the global fingerPrintAssets
        ' element stays in place.
        For i = 0 To assets.Count - 1
            assetparent.RemoveChild(assets(i))
        Next
        ' Each loaded asset is written back as an id and name pair. LoadFingerPrintAssets matches
        ' a WAV file by this name and reuses the stored id, so an asset keeps its id on a later
        ' load instead of getting a new Guid. A newly added file has no entry and receives a fresh
        ' one.
        For Each fpasset As FingerPrintAsset In fingerprint
            Dim assetnode As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "asset", "")
            assetnode.AppendChild(CreateSetting("id", fpasset.id.ToString, myDoc))
            assetnode.AppendChild(CreateSetting("name", fpasset.name, myDoc))
            assetparent.AppendChild(assetnode)
        Next

        ' The mailGroups element must exist whenever the mailGroups list holds a group. Without
        ' it, mailgroupparent is Nothing and the append throws before Save, so the file stays as
        ' it was.
        Dim mailgrouplist As XmlNodeList = myDoc.SelectNodes("configuration/globalSettings/mailGroups/mailGroup")
        Dim mailgroupparent As XmlNode = myDoc.SelectSingleNode("configuration/globalSettings/mailGroups")

        ' This list is selected before the existence check. When there is no wheatstoneBlade
        ' section it is simply empty and is never used.
        Dim bladelist As XmlNodeList = myDoc.SelectNodes("configuration/globalSettings/wheatstoneBlade/blade")
        Dim bladeparent As XmlNode
        ' The blade list is rewritten only when a wheatstoneBlade section already exists. Without
        ' one, wheatstoneblades is not saved at all.
        If myDoc.SelectSingleNode("configuration/globalSettings/wheatstoneBlade") IsNot Nothing Then
            bladeparent = myDoc.SelectSingleNode("configuration/globalSettings/wheatstoneBlade")
            For i = 0 To bladelist.Count - 1
                bladeparent.RemoveChild(bladelist(i))
            Next
            ' Each entry's key supplies guid and name, and its value supplies address (host:port
            ' when the blade's port is not the usual one).
            For Each bladeitem In wheatstoneblades
                ' Elements are created with an empty namespace URI, so they carry no namespace.
                Dim newblade As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "blade", "")
                ' An entry whose port equals WheatstonePort is saved with its bare address; any
                ' other port is appended. For example, a blade on port 8000, with a different
                ' WheatstonePort, is written as its address followed by ":8000".
                newblade.AppendChild(CreateSetting("address", bladeitem.Value.address & If(bladeitem.Value.port <> WheatstonePort, ":" & bladeitem.Value.port, ""), myDoc))
                newblade.AppendChild(CreateSetting("guid", bladeitem.Key._guid, myDoc))
                newblade.AppendChild(CreateSetting("name", bladeitem.Key.name, myDoc))
                bladeparent.AppendChild(newblade)
            Next
        End If

        'remove existing mailgroups
        For i = 0 To mailgrouplist.Count - 1
            ' This removal uses the list read before the blades were rebuilt. The blade work
            ' touches a different element, so the list still holds the old mailGroup nodes.
            mailgroupparent.RemoveChild(mailgrouplist(i))
        Next
        'create all groups again
        For i = 0 To mailGroups.Count - 1
            ' Each group becomes a mailGroup element whose children are name, guid and then the
            ' address container, in that order.
            Dim newmailgroup As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "mailGroup", "")
            newmailgroup.AppendChild(CreateSetting("name", mailGroups(i).groupname, myDoc))
            newmailgroup.AppendChild(CreateSetting("guid", mailGroups(i)._guid, myDoc))
            ' Each group's addresses are written as address children of an element named
            ' "addresss", spelled exactly as it stands here.
            Dim maillist As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "addresss", "")
            ' A group with no addresses still gets its address container, written as an element
            ' with no children.
            For i2 = 0 To mailGroups(i).address.Count - 1
                maillist.AppendChild(CreateSetting("address", mailGroups(i).address(i2), myDoc))
            Next
            newmailgroup.AppendChild(maillist)
            mailgroupparent.AppendChild(newmailgroup)
        Next

        ' All EncoderUnit nodes are removed and rebuilt from EncoderUnits, so the file keeps the
        ' in-memory count and order of units. This assumes the Cleanstream element exists;
        ' otherwise parentnode is Nothing.
        Dim encoderlist As XmlNodeList = myDoc.SelectNodes("configuration/Cleanstream/EncoderUnit")
        ' parentnode is used both to remove the old units and to append the rebuilt ones. The
        ' units therefore end up as the last children of Cleanstream, after any other elements it
        ' holds.
        Dim parentnode As XmlNode = myDoc.SelectSingleNode("configuration/Cleanstream")
        'remove existing encoderunits
        For i = 0 To encoderlist.Count - 1
            parentnode.RemoveChild(encoderlist(i))
        Next
        ' Each receiver, timer and watcher section is removed whole and rebuilt from the live
        ' channels. A channel deleted at runtime therefore disappears from the file. The rebuilt
        ' sections are appended at the end of globalSettings, in the fixed order used further
        ' down, so their position in the file may move.
        If myDoc.SelectSingleNode("configuration/globalSettings/UDPReceivers") IsNot Nothing Then
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(myDoc.SelectSingleNode("configuration/globalSettings/UDPReceivers"))
        End If
        If myDoc.SelectSingleNode("configuration/globalSettings/TCPReceivers") IsNot Nothing Then
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(myDoc.SelectSingleNode("configuration/globalSettings/TCPReceivers"))
        End If
        If myDoc.SelectSingleNode("configuration/globalSettings/TCPClientReceivers") IsNot Nothing Then
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(myDoc.SelectSingleNode("configuration/globalSettings/TCPClientReceivers"))
        End If
        If myDoc.SelectSingleNode("configuration/globalSettings/AxiaReceivers") IsNot Nothing Then
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(myDoc.SelectSingleNode("configuration/globalSettings/AxiaReceivers"))
        End If
        If myDoc.SelectSingleNode("configuration/globalSettings/EventTimers") IsNot Nothing Then
            Dim timerlist As XmlNode = myDoc.SelectSingleNode("configuration/globalSettings/EventTimers")
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(timerlist)
        End If
        If myDoc.SelectSingleNode("configuration/globalSettings/Watchers") IsNot Nothing Then
            Dim watchList As XmlNode = myDoc.SelectSingleNode("configuration/globalSettings/Watchers")
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(watchList)
        End If
        If myDoc.SelectSingleNode("configuration/globalSettings/ZettaReceivers") IsNot Nothing Then
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(myDoc.SelectSingleNode("configuration/globalSettings/ZettaReceivers"))
        End If
        If myDoc.SelectSingleNode("configuration/globalSettings/WheatstoneReceivers") IsNot Nothing Then
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(myDoc.SelectSingleNode("configuration/globalSettings/WheatstoneReceivers"))
        End If
        If myDoc.SelectSingleNode("configuration/globalSettings/EmberPlusReceivers") IsNot Nothing Then
            myDoc.SelectSingleNode("configuration/globalSettings").RemoveChild(myDoc.SelectSingleNode("configuration/globalSettings/EmberPlusReceivers"))
        End If

        ' Only channels whose Type is one of these seven strings are written back. Because the
        ' sections were removed above, a channel of any other type is not in the saved file.
        ' Option Compare Text makes these comparisons case-insensitive, so "UDP" also matches
        ' "udp".
        Dim udpreceivers As List(Of IDataChannelReceive) = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "udp")
        Dim tcpreceivers As List(Of IDataChannelReceive) = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "tcpServer")
        Dim tcpclientreceivers As List(Of IDataChannelReceive) = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "tcpClient")
        Dim axiareceivers As List(Of IDataChannelReceive) = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "axia")
        Dim timers As List(Of IDataChannelReceive) = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "eventTimer")
        Dim watchers As List(Of IDataChannelReceive) = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "fileWatcher")
        Dim zettareceivers As List(Of IDataChannelReceive) = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "zettaClient")

        ' Nine section elements are created, one for each section removed above, and none of them
        ' is in the tree yet. WheatstoneReceivers and EmberPlusReceivers receive no children in
        ' this method, so those two sections are written back empty.
        Dim udpparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "UDPReceivers", "")
        Dim tcpclientparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "TCPClientReceivers", "")
        Dim tcpparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "TCPReceivers", "")
        Dim axiaparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "AxiaReceivers", "")
        Dim wheatstoneparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "WheatstoneReceivers", "")
        Dim emberplusparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "EmberPlusReceivers", "")
        Dim timerParent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "EventTimers", "")
        Dim fileWatcherParent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "Watchers", "")
        Dim zettareceiverparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "ZettaReceivers", "")

        ' Each Zetta client is rewritten with its connection values, flags, name and id. These are
        ' followed by a ZettaSites list holding the id and name of each of its sites.
        For i = 0 To zettareceivers.Count - 1
            Dim zettareceiver As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "ZettaReceiver", "")
            ' DirectCast throws InvalidCastException if a channel reports this Type but is not a
            ' ZettaClientDataChannel. Since this happens before Save, the file is left unchanged.
            ' The same applies to the timer, watcher, Axia, UDP and TCP loops below.
            zettareceiver.AppendChild(CreateSetting("Username", DirectCast(zettareceivers(i), ZettaClientDataChannel).Username, myDoc))
            zettareceiver.AppendChild(CreateSetting("Enabled", DirectCast(zettareceivers(i), ZettaClientDataChannel).Enabled, myDoc))
            zettareceiver.AppendChild(CreateSetting("Password", DirectCast(zettareceivers(i), ZettaClientDataChannel).Password, myDoc))
            ' Address and Port are written through ToString, while Enabled and the logging,
            ' alerting and queue flags are passed as their raw values.
            zettareceiver.AppendChild(CreateSetting("Address", DirectCast(zettareceivers(i), ZettaClientDataChannel).IPAddress.ToString, myDoc))
            zettareceiver.AppendChild(CreateSetting("Port", DirectCast(zettareceivers(i), ZettaClientDataChannel).Port.ToString, myDoc))
            zettareceiver.AppendChild(CreateSetting("LoggingEnabled", DirectCast(zettareceivers(i), ZettaClientDataChannel).LoggingEnabled, myDoc))
            zettareceiver.AppendChild(CreateSetting("AlertingEnabled", DirectCast(zettareceivers(i), ZettaClientDataChannel).AlertingEnabled, myDoc))
            zettareceiver.AppendChild(CreateSetting("IgnoreQueueChanges", DirectCast(zettareceivers(i), ZettaClientDataChannel).ignoreQueueChanges, myDoc))
            ' Any "EventTimer: " text in the name is removed before saving. A channel named
            ' "EventTimer: Studio" is stored as "Studio", and a name without that text is stored
            ' unchanged.
            zettareceiver.AppendChild(CreateSetting("Name", DirectCast(zettareceivers(i), ZettaClientDataChannel).Name.Replace("EventTimer: ", ""), myDoc))
            zettareceiver.AppendChild(CreateSetting("Id", DirectCast(zettareceivers(i), ZettaClientDataChannel).Id, myDoc))
            Dim zettasitelist As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "ZettaSites", "")
            ' An empty myzettasites list still writes a ZettaSites element with no children.
            For j = 0 To DirectCast(zettareceivers(i), ZettaClientDataChannel).myzettasites.Count - 1
                Dim zettasite As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "ZettaSite", "")
                zettasite.AppendChild(CreateSetting("Id", DirectCast(zettareceivers(i), ZettaClientDataChannel).myzettasites(j).id, myDoc))
                zettasite.AppendChild(CreateSetting("Name", DirectCast(zettareceivers(i), ZettaClientDataChannel).myzettasites(j).name, myDoc))
                zettasitelist.AppendChild(zettasite)
            Next
            zettareceiver.AppendChild(zettasitelist)
            zettareceiverparent.AppendChild(zettareceiver)
        Next

        ' Each LuaTimer becomes one EventTimer element with Time, Enabled, LoggingEnabled, Name
        ' and Id.
        For i = 0 To timers.Count - 1
            Dim ev As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "EventTimer", "")
            ' Time is written with its own ToString form.
            ev.AppendChild(CreateSetting("Time", DirectCast(timers(i), LuaTimer).Time.ToString, myDoc))
            ev.AppendChild(CreateSetting("Enabled", DirectCast(timers(i), LuaTimer).Enabled, myDoc))
            ev.AppendChild(CreateSetting("LoggingEnabled", DirectCast(timers(i), LuaTimer).LoggingEnabled, myDoc))
            ' String.Replace removes every occurrence of the text, not just a leading one. A timer
            ' named "EventTimer: News" is saved as "News".
            ev.AppendChild(CreateSetting("Name", DirectCast(timers(i), LuaTimer).Name.Replace("EventTimer: ", ""), myDoc))
            ev.AppendChild(CreateSetting("Id", DirectCast(timers(i), LuaTimer).Id, myDoc))
            timerParent.AppendChild(ev)
        Next

        For i = 0 To watchers.Count - 1
            Dim watcher As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "Watcher", "")
            ' Path and Filter are written through ToString from the watcher's FilePath and Filter.
            ' Unlike timer names, watcher names are saved in full, with no text stripped.
            watcher.AppendChild(CreateSetting("Path", DirectCast(watchers(i), FileWatcherDataChannel).FilePath.ToString, myDoc))
            watcher.AppendChild(CreateSetting("Filter", DirectCast(watchers(i), FileWatcherDataChannel).Filter.ToString, myDoc))
            ' Enabled is taken from isEnabled on the watcher.
            watcher.AppendChild(CreateSetting("Enabled", DirectCast(watchers(i), FileWatcherDataChannel).isEnabled, myDoc))
            watcher.AppendChild(CreateSetting("LoggingEnabled", DirectCast(watchers(i), FileWatcherDataChannel).LoggingEnabled, myDoc))
            watcher.AppendChild(CreateSetting("Name", DirectCast(watchers(i), FileWatcherDataChannel).Name, myDoc))
            watcher.AppendChild(CreateSetting("Id", DirectCast(watchers(i), FileWatcherDataChannel).Id, myDoc))
            fileWatcherParent.AppendChild(watcher)
        Next
        For i = 0 To axiareceivers.Count - 1
            Dim receiver As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "AxiaReceiver", "")
            ' The Axia receiver stores IpAddress (with that casing), Port, LoggingEnabled, Name
            ' and Id. Unlike the UDP and TCP receivers, it has no Enabled element.
            receiver.AppendChild(CreateSetting("IpAddress", DirectCast(axiareceivers(i), AxiaRxDataChannel).IPAddress.ToString, myDoc))
            ' Port is written as the raw value, without the ToString used for IPAddress.
            receiver.AppendChild(CreateSetting("Port", DirectCast(axiareceivers(i), AxiaRxDataChannel).Port, myDoc))
            receiver.AppendChild(CreateSetting("LoggingEnabled", DirectCast(axiareceivers(i), AxiaRxDataChannel).LoggingEnabled, myDoc))
            receiver.AppendChild(CreateSetting("Name", DirectCast(axiareceivers(i), AxiaRxDataChannel).Name, myDoc))
            receiver.AppendChild(CreateSetting("Id", DirectCast(axiareceivers(i), AxiaRxDataChannel).Id, myDoc))
            axiaparent.AppendChild(receiver)
        Next
        ' UDP receivers and TCP server receivers are written with the same five elements in the
        ' same order. They differ only in their element name and in the class used to read
        ' Enabled.
        For i = 0 To udpreceivers.Count - 1
            Dim udpreceiver As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "UDPReceiver", "")

            udpreceiver.AppendChild(CreateSetting("LoggingEnabled", udpreceivers(i).LoggingEnabled, myDoc))
            ' LoggingEnabled, Name, Id and Port come from the IDataChannelReceive interface. Only
            ' Enabled needs the cast to UdpRxDataChannel.
            udpreceiver.AppendChild(CreateSetting("Enabled", DirectCast(udpreceivers(i), UdpRxDataChannel).Enabled, myDoc))
            udpreceiver.AppendChild(CreateSetting("Name", udpreceivers(i).Name, myDoc))
            udpreceiver.AppendChild(CreateSetting("Id", udpreceivers(i).Id, myDoc))
            udpreceiver.AppendChild(CreateSetting("Port", udpreceivers(i).Port, myDoc))
            udpparent.AppendChild(udpreceiver)

        Next
        For i = 0 To tcpreceivers.Count - 1
            Dim myTcpReceiver As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "TCPReceiver", "")
            myTcpReceiver.AppendChild(CreateSetting("LoggingEnabled", tcpreceivers(i).LoggingEnabled, myDoc))
            ' Only Enabled needs the cast to TcpRxServerDataChannel; the other values come from
            ' the interface.
            myTcpReceiver.AppendChild(CreateSetting("Enabled", DirectCast(tcpreceivers(i), TcpRxServerDataChannel).Enabled, myDoc))
            myTcpReceiver.AppendChild(CreateSetting("Name", tcpreceivers(i).Name, myDoc))
            myTcpReceiver.AppendChild(CreateSetting("Id", tcpreceivers(i).Id, myDoc))
            myTcpReceiver.AppendChild(CreateSetting("Port", tcpreceivers(i).Port, myDoc))
            tcpparent.AppendChild(myTcpReceiver)
        Next

        For i = 0 To tcpclientreceivers.Count - 1
            Dim myTcpClientReceiver As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "TCPClientReceiver", "")
            ' TCP client receivers have the five shared elements, then add the remote Address, the
            ' init message and the keep-alive settings.
            myTcpClientReceiver.AppendChild(CreateSetting("LoggingEnabled", tcpclientreceivers(i).LoggingEnabled, myDoc))
            ' Enabled, Address, the messages and the keep-alive values need
            ' TcpRxClientDataChannel; the rest comes from the interface.
            myTcpClientReceiver.AppendChild(CreateSetting("Enabled", DirectCast(tcpclientreceivers(i), TcpRxClientDataChannel).Enabled, myDoc))
            myTcpClientReceiver.AppendChild(CreateSetting("Name", tcpclientreceivers(i).Name, myDoc))
            myTcpClientReceiver.AppendChild(CreateSetting("Id", tcpclientreceivers(i).Id, myDoc))
            myTcpClientReceiver.AppendChild(CreateSetting("Port", tcpclientreceivers(i).Port, myDoc))
            myTcpClientReceiver.AppendChild(CreateSetting("Address", DirectCast(tcpclientreceivers(i), TcpRxClientDataChannel).IPAddress.ToString, myDoc))
            ' Control characters are stored as two-character escape text: carriage return becomes
            ' \r, line feed \n and tab \t. An InitMsg of HELLO followed by CR and LF is stored as
            ' HELLO\r\n, so the XML holds no raw line breaks.
            myTcpClientReceiver.AppendChild(CreateSetting("InitMsg", DirectCast(tcpclientreceivers(i), TcpRxClientDataChannel).InitMsg.Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t"), myDoc))
            myTcpClientReceiver.AppendChild(CreateSetting("KeepAliveEnabled", DirectCast(tcpclientreceivers(i), TcpRxClientDataChannel).KeepAliveEnabled, myDoc))
            ' KeepAliveMsg is escaped in the same way, while KeepAliveInterval is written as its
            ' raw value.
            myTcpClientReceiver.AppendChild(CreateSetting("KeepAliveMsg", DirectCast(tcpclientreceivers(i), TcpRxClientDataChannel).KeepAliveMsg.Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t"), myDoc))
            myTcpClientReceiver.AppendChild(CreateSetting("KeepAliveInterval", DirectCast(tcpclientreceivers(i), TcpRxClientDataChannel).KeepAliveInterval, myDoc))
            tcpclientparent.AppendChild(myTcpClientReceiver)
        Next

        ' The rebuilt sections are appended in this fixed order, after every other child of
        ' globalSettings.
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(udpparent)
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(tcpclientparent)
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(tcpparent)
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(axiaparent)
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(wheatstoneparent)
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(emberplusparent)
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(timerParent)
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(fileWatcherParent)
        myDoc.SelectSingleNode("configuration/globalSettings").AppendChild(zettareceiverparent)

        ' Child order per unit is FriendlyName, asioDriverName, WaveinDeviceID, AudioInputMode,
        ' AudioInput, WaveoutDeviceID, Settings, hlsPackageManager, rtmpPackageManagers,
        ' icecastPackageManagers, fingerPrintAssets, axiaControlPorts, axiaStatusPorts,
        ' wsControlPorts, wsStatusPorts.
        For i = 0 To EncoderUnits.Count - 1
            ' Each unit is rebuilt from scratch into a new EncoderUnit element. Nothing from the
            ' unit's old node survives, because all the old nodes were removed above.
            Dim myEncoderUnit As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "EncoderUnit", "")

            ' The Settings element is filled further down and appended only after AudioInput and
            ' WaveoutDeviceID, which fixes its place among the unit's children.
            Dim myEncoderUnitSettings As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "Settings", "")
            myEncoderUnit.AppendChild(CreateSetting("FriendlyName", EncoderUnits(i).EncoderUnitName, myDoc))
            myEncoderUnit.AppendChild(CreateSetting("asioDriverName", EncoderUnits(i).asioDriverName, myDoc))

            myEncoderUnit.AppendChild(CreateSetting("WaveinDeviceID", EncoderUnits(i).WaveInDeviceID, myDoc))
            ' AudioInputMode is saved by its enum name through ToString, here and again as the
            ' Type of AudioInput.
            myEncoderUnit.AppendChild(CreateSetting("AudioInputMode", EncoderUnits(i).AudioInputMode.ToString, myDoc))

            Dim inputaudio As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "AudioInput", "")
            ' The stored "friendlyname" setting takes priority over the live input's name. When
            ' neither exists, an empty string is written.
            Dim name As String = If((EncoderUnits(i).AudioInputSettings.ContainsKey("friendlyname")), EncoderUnits(i).AudioInputSettings("friendlyname"), (If((EncoderUnits(i).AudioInput IsNot Nothing), EncoderUnits(i).AudioInput.FriendlyName, "")))
            inputaudio.AppendChild(CreateSetting("FriendlyName", name, myDoc))
            inputaudio.AppendChild(CreateSetting("Type", EncoderUnits(i).AudioInputMode.ToString, myDoc))
            ' ChannelMixMode is likewise stored by its enum name.
            inputaudio.AppendChild(CreateSetting("ChannelMixMode", EncoderUnits(i).ChannelMixMode.ToString, myDoc))

            ' Only the settings keys belonging to the current input mode are written. Keys left
            ' over from another mode stay in AudioInputSettings but are not saved.
            Select Case EncoderUnits(i).AudioInputMode
                Case AudioInputInterface.WaveInputMode.RTP
                    ' RTP keys are looked up in lower case ("bindaddress", "multicastaddress",
                    ' "multicastport") and written under PascalCase element names. A missing key
                    ' leaves its element out entirely rather than writing an empty one.
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("bindaddress") Then inputaudio.AppendChild(CreateSetting("BindAddress", EncoderUnits(i).AudioInputSettings("bindaddress"), myDoc))

                    If EncoderUnits(i).AudioInputSettings.ContainsKey("multicastaddress") Then inputaudio.AppendChild(CreateSetting("MulticastAddress", EncoderUnits(i).AudioInputSettings("multicastaddress"), myDoc))
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("multicastport") Then inputaudio.AppendChild(CreateSetting("MulticastPort", EncoderUnits(i).AudioInputSettings("multicastport"), myDoc))

                Case AudioInputInterface.WaveInputMode.ASIO
                    ' The stored "inputname" setting takes priority. Otherwise the name is read
                    ' from the live input, but only when it is an AudioInputASIO; failing both, no
                    ' InputName is written.
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("inputname") Then
                        inputaudio.AppendChild(CreateSetting("InputName", EncoderUnits(i).AudioInputSettings("inputname"), myDoc))
                    ElseIf EncoderUnits(i).AudioInput IsNot Nothing AndAlso TypeOf EncoderUnits(i).AudioInput Is AudioInputASIO Then
                        inputaudio.AppendChild(CreateSetting("InputName", DirectCast(EncoderUnits(i).AudioInput, AudioInputASIO).InputName, myDoc))
                    End If
                    ' The ASIO driver name, input channel and output channel come only from
                    ' AudioInputSettings, and each is written only when its key is present.
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("drivername") Then inputaudio.AppendChild(CreateSetting("DriverName", EncoderUnits(i).AudioInputSettings("drivername"), myDoc))
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("inputchannel") Then inputaudio.AppendChild(CreateSetting("InputChannel", EncoderUnits(i).AudioInputSettings("inputchannel"), myDoc))
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("outputchannel") Then inputaudio.AppendChild(CreateSetting("OutputChannel", EncoderUnits(i).AudioInputSettings("outputchannel"), myDoc))

                Case AudioInputInterface.WaveInputMode.WAVEIN
                    ' WAVEIN and WASAPI read FriendlyName straight from the live AudioInput, with
                    ' no ContainsKey fallback like the ASIO case.
                    inputaudio.AppendChild(CreateSetting("InputName", EncoderUnits(i).AudioInput.FriendlyName, myDoc))
                    ' The device names are stored from the lower-case "inputdevice" and
                    ' "outputdevice" keys, each only when present.
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("inputdevice") Then inputaudio.AppendChild(CreateSetting("InputDevice", EncoderUnits(i).AudioInputSettings("inputdevice"), myDoc))
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("outputdevice") Then inputaudio.AppendChild(CreateSetting("OutputDevice", EncoderUnits(i).AudioInputSettings("outputdevice"), myDoc))
                Case AudioInputInterface.WaveInputMode.WASAPI
                    ' Here too AudioInput must not be Nothing, because its FriendlyName is read
                    ' directly. A Nothing input throws before Save is reached, so the file keeps
                    ' its old content.
                    inputaudio.AppendChild(CreateSetting("InputName", EncoderUnits(i).AudioInput.FriendlyName, myDoc))

                    If EncoderUnits(i).AudioInputSettings.ContainsKey("inputdevice") Then inputaudio.AppendChild(CreateSetting("InputDevice", EncoderUnits(i).AudioInputSettings("inputdevice"), myDoc))
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("outputdevice") Then inputaudio.AppendChild(CreateSetting("OutputDevice", EncoderUnits(i).AudioInputSettings("outputdevice"), myDoc))

                    ' Only the WASAPI case also stores the device ids, from the "inputdeviceid"
                    ' and "outputdeviceid" keys, next to the device names written just above.
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("inputdeviceid") Then inputaudio.AppendChild(CreateSetting("InputDeviceId", EncoderUnits(i).AudioInputSettings("inputdeviceid"), myDoc))
                    If EncoderUnits(i).AudioInputSettings.ContainsKey("outputdeviceid") Then inputaudio.AppendChild(CreateSetting("OutputDeviceId", EncoderUnits(i).AudioInputSettings("outputdeviceid"), myDoc))

            End Select
            ' The children of AudioInput are therefore FriendlyName, Type and ChannelMixMode,
            ' followed by whatever elements the current mode added.
            myEncoderUnit.AppendChild(inputaudio)

            myEncoderUnit.AppendChild(CreateSetting("WaveoutDeviceID", EncoderUnits(i).WaveOutDeviceID, myDoc))
            ' The Settings element holds PlayerID, DelayedManifestLicensed, AudioDelay, MinDb and
            ' MaxDb, then AppendLF, emailGroup and Processing, in that order.
            myEncoderUnitSettings.AppendChild(CreateSetting("PlayerID", EncoderUnits(i).playerid, myDoc))
            myEncoderUnitSettings.AppendChild(CreateSetting("DelayedManifestLicensed", EncoderUnits(i).DelayedManifestLicensed, myDoc))
            myEncoderUnitSettings.AppendChild(CreateSetting("AudioDelay", EncoderUnits(i).AudioDelay, myDoc))
            myEncoderUnitSettings.AppendChild(CreateSetting("MinDb", EncoderUnits(i).MinDb, myDoc))
            myEncoderUnitSettings.AppendChild(CreateSetting("MaxDb", EncoderUnits(i).MaxDb, myDoc))

            ' AppendLF is written as the constant text "True" for every unit, whatever the unit
            ' holds.
            myEncoderUnitSettings.AppendChild(CreateSetting("AppendLF", "True", myDoc))
            myEncoderUnitSettings.AppendChild(CreateSetting("emailGroup", EncoderUnits(i).EmailGroup, myDoc))

            Dim stereotool As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "Processing", "")
            ' Processing holds the processor's Enabled flag and licence, followed by Bypass.
            stereotool.AppendChild(CreateSetting("Enabled", EncoderUnits(i).ProcessorEnabled, myDoc))
            stereotool.AppendChild(CreateSetting("Licence", EncoderUnits(i).stereotoolLicence, myDoc))

            ' Bypass is written as the real state only while the processor is enabled. A disabled
            ' processor is always saved with Bypass False.
            If EncoderUnits(i).ProcessorEnabled Then
                stereotool.AppendChild(CreateSetting("Bypass", EncoderUnits(i).ProcessorBypassed, myDoc))
            Else
                ' For example, a unit with ProcessorEnabled False and ProcessorBypassed True is
                ' saved with Enabled False and Bypass False.
                stereotool.AppendChild(CreateSetting("Bypass", False, myDoc))
            End If

            myEncoderUnitSettings.AppendChild(stereotool)
            myEncoderUnit.AppendChild(myEncoderUnitSettings)

            ' HLS start

            Dim RTMPManagerParent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "rtmpPackageManagers", "")
            ' Inside the If block, the RTMP, Icecast and fingerprint parents are replaced by
            ' freshly created nodes. These first ones are written only for a unit that has no
            ' HLSPackageManager.
            Dim IcecastManagerParent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "icecastPackageManagers", "")
            Dim fingerprintparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "fingerPrintAssets", "")
            Dim hlspackagemanager As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "hlsPackageManager", "")
            ' The HLS details, the RTMP and Icecast managers and the unit's fingerprint assets are
            ' all built inside this block, so they are only produced when the unit has an
            ' HLSPackageManager; otherwise they are written empty.
            If EncoderUnits(i).HLSPackageManager IsNot Nothing Then
                ' Inside hlsPackageManager, Name, Id, MediaSegmentDuration, MediaSegmentCount and
                ' ArchiveRetentionHours come first. They are followed by the optional
                ' SilenceAssetFilePath, then TimeShiftedManifests, Encoders and finally Outputs.
                hlspackagemanager.AppendChild(CreateSetting("Name", EncoderUnits(i).HLSPackageManager.Name, myDoc))
                hlspackagemanager.AppendChild(CreateSetting("Id", EncoderUnits(i).HLSPackageManager.Id, myDoc))
                ' The duration is stored as total seconds, for example 6 seconds is written as 6.
                hlspackagemanager.AppendChild(CreateSetting("MediaSegmentDuration", EncoderUnits(i).HLSPackageManager.MediaSegmentDuration.TotalSeconds, myDoc))
                hlspackagemanager.AppendChild(CreateSetting("MediaSegmentCount", EncoderUnits(i).HLSPackageManager.MediaSegmentCount, myDoc))
                ' Retention is stored as total hours, for example 2 days is written as 48 and 90
                ' minutes as 1.5.
                hlspackagemanager.AppendChild(CreateSetting("ArchiveRetentionHours", EncoderUnits(i).HLSPackageManager.ArchiveRetention.TotalHours, myDoc))
                ' The element is left out when the path is Nothing or empty.
                If Not String.IsNullOrEmpty(EncoderUnits(i).HLSPackageManager.SilenceAssetFilePath) Then
                    hlspackagemanager.AppendChild(CreateSetting("SilenceAssetFilePath", EncoderUnits(i).HLSPackageManager.SilenceAssetFilePath, myDoc))
                End If

                ' TimeShiftedManifests is written for every unit that has HLS, with no children
                ' when there are no time-shifted manifests.
                Dim timeShiftParent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "TimeShiftedManifests", "")
                For Each timeManifest In EncoderUnits(i).HLSPackageManager.TimeShiftedManifests
                    Dim manifestNode As XmlNode = myDoc.CreateElement("Manifest")
                    manifestNode.AppendChild(CreateSetting("Name", timeManifest.Name, myDoc))
                    ' Offset and OffsetCorrection are stored as total seconds, for example a
                    ' one-hour offset is written as 3600.
                    manifestNode.AppendChild(CreateSetting("OffsetSeconds", timeManifest.Offset.TotalSeconds, myDoc))
                    ' WindowSize is written as its raw value. Offset and OffsetCorrection are
                    ' stored in seconds, so a 90-second correction is written as 90 and a
                    ' half-second one as 0.5.
                    manifestNode.AppendChild(CreateSetting("WindowSize", timeManifest.WindowSize, myDoc))
                    manifestNode.AppendChild(CreateSetting("OffsetCorrectionSeconds", timeManifest.OffsetCorrection.TotalSeconds, myDoc))

                    ' Encoder-specific corrections
                    If timeManifest.EncoderCorrectionsSeconds IsNot Nothing Then
                        ' A corrections dictionary that is empty but not Nothing still writes an
                        ' EncoderCorrections element with no children. Only Nothing leaves the
                        ' element out.
                        Dim correctionsNode As XmlNode = myDoc.CreateElement("EncoderCorrections")
                        For Each corr In timeManifest.EncoderCorrectionsSeconds
                            Dim corrNode As XmlNode = myDoc.CreateElement("EncoderCorrection")
                            ' Each dictionary entry becomes one EncoderCorrection, with the key
                            ' under Variant and the seconds value under Seconds, in the
                            ' dictionary's enumeration order.
                            corrNode.AppendChild(CreateSetting("Variant", corr.Key, myDoc))
                            corrNode.AppendChild(CreateSetting("Seconds", corr.Value, myDoc))
                            correctionsNode.AppendChild(corrNode)
                        Next
                        manifestNode.AppendChild(correctionsNode)
                    End If

                    ' Schedule-based offsets
                    If timeManifest.Schedules IsNot Nothing AndAlso timeManifest.Schedules.Count > 0 Then
                        ' LastAppliedSchedule and ScheduleTimeZoneId are written only inside this
                        ' branch. A manifest whose Schedules is Nothing or empty therefore writes
                        ' neither of them, even if they hold values.
                        Dim schedulesNode As XmlNode = myDoc.CreateElement("Schedules")
                        For Each sched In timeManifest.Schedules
                            Dim schedNode As XmlNode = myDoc.CreateElement("Schedule")
                            ' Each schedule is written as one Schedule element, with Month, Week,
                            ' DayOfWeek, Hour, Minute and OffsetSeconds stored as they are held.
                            schedNode.AppendChild(CreateSetting("Month", sched.Month, myDoc))
                            schedNode.AppendChild(CreateSetting("Week", sched.Week, myDoc))
                            schedNode.AppendChild(CreateSetting("DayOfWeek", sched.DayOfWeek, myDoc))
                            schedNode.AppendChild(CreateSetting("Hour", sched.Hour, myDoc))
                            schedNode.AppendChild(CreateSetting("Minute", sched.Minute, myDoc))
                            schedNode.AppendChild(CreateSetting("OffsetSeconds", sched.OffsetSeconds, myDoc))
                            schedulesNode.AppendChild(schedNode)
                        Next
                        manifestNode.AppendChild(schedulesNode)
                        ' If(x, "") writes an empty string in place of Nothing.
                        manifestNode.AppendChild(CreateSetting("LastAppliedSchedule", If(timeManifest.LastAppliedSchedule, ""), myDoc))
                        manifestNode.AppendChild(CreateSetting("ScheduleTimeZoneId", If(timeManifest.ScheduleTimeZoneId, ""), myDoc))
                    End If
                    timeShiftParent.AppendChild(manifestNode)
                Next
                hlspackagemanager.AppendChild(timeShiftParent)
                Dim encoderparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "Encoders", "")
                ' Encoders are written before Outputs inside hlsPackageManager. Outputs is
                ' appended last, after the RTMP, Icecast and fingerprint parts are built.
                For j = 0 To EncoderUnits(i).HLSPackageManager.Encoders.Count - 1
                    ' Each encoder gets CodecProfile by enum name, Bitrate and Id. The Encoders
                    ' element is written for every unit that has HLS, with no children when there
                    ' are no encoders.
                    Dim encodernode As XmlNode = myDoc.CreateElement("Encoder")
                    ' CodecProfile is stored by enum name rather than by number.
                    encodernode.AppendChild(CreateSetting("CodecProfile", [Enum].GetName(GetType(CodecProfile), EncoderUnits(i).HLSPackageManager.Encoders(j).Profile), myDoc))
                    encodernode.AppendChild(CreateSetting("Bitrate", EncoderUnits(i).HLSPackageManager.Encoders(j).Bitrate, myDoc))
                    encodernode.AppendChild(CreateSetting("Id", EncoderUnits(i).HLSPackageManager.Encoders(j).Id, myDoc))
                    encoderparent.AppendChild(encodernode)
                Next
                hlspackagemanager.AppendChild(encoderparent)

                Dim outputparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "Outputs", "")
                For j = 0 To EncoderUnits(i).HLSPackageManager.Outputs.Count - 1
                    Dim outputnode As XmlNode = myDoc.CreateElement("Output")
                    ' Outputs are matched by the type name string. Under Option Compare Text the
                    ' match ignores case. An output whose type name is none of these five still
                    ' gets FriendlyName, Enabled and Id, but no Type element.
                    Select Case EncoderUnits(i).HLSPackageManager.Outputs(j).Type
                        ' FILE outputs store only their OutputDirectory, as Directory, besides the
                        ' common elements added after the Select.
                        Case GetType(HLSFileOutput).Name
                            outputnode.AppendChild(CreateSetting("Type", [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.FILE), myDoc))
                            outputnode.AppendChild(CreateSetting("Directory", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSFileOutput).OutputDirectory, myDoc))
                        ' FTP and SFTP outputs store the same five values, Directory, BaseAddress,
                        ' Username, Password and Port, each read through its own class.
                        Case GetType(HLSFTPOutput).Name
                            outputnode.AppendChild(CreateSetting("Type", [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.FTP), myDoc))
                            outputnode.AppendChild(CreateSetting("Directory", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSFTPOutput).OutputDirectory, myDoc))
                            outputnode.AppendChild(CreateSetting("BaseAddress", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSFTPOutput).BaseAddress, myDoc))
                            outputnode.AppendChild(CreateSetting("Username", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSFTPOutput).UserName, myDoc))
                            outputnode.AppendChild(CreateSetting("Password", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSFTPOutput).Password, myDoc))
                            outputnode.AppendChild(CreateSetting("Port", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSFTPOutput).Port, myDoc))
                        Case GetType(HLSSFTPOutput).Name
                            outputnode.AppendChild(CreateSetting("Type", [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.SFTP), myDoc))
                            outputnode.AppendChild(CreateSetting("Directory", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSSFTPOutput).OutputDirectory, myDoc))
                            outputnode.AppendChild(CreateSetting("BaseAddress", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSSFTPOutput).BaseAddress, myDoc))
                            outputnode.AppendChild(CreateSetting("Username", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSSFTPOutput).UserName, myDoc))
                            outputnode.AppendChild(CreateSetting("Password", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSSFTPOutput).Password, myDoc))
                            outputnode.AppendChild(CreateSetting("Port", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSSFTPOutput).Port, myDoc))
                        ' WebDAV outputs store BaseAddress, Username and Password, but no
                        ' Directory or Port.
                        Case GetType(HLSWebDavOutput).Name
                            outputnode.AppendChild(CreateSetting("Type", [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.WEBDAV), myDoc))
                            outputnode.AppendChild(CreateSetting("BaseAddress", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSWebDavOutput).BaseAddress, myDoc))
                            outputnode.AppendChild(CreateSetting("Username", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSWebDavOutput).UserName, myDoc))
                            outputnode.AppendChild(CreateSetting("Password", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSWebDavOutput).Password, myDoc))
                        ' S3 outputs store their region endpoint, bucket name, path within the
                        ' bucket and key pair, under the element names Region, BucketName,
                        ' BucketPath, AccessKey and SecretKey.
                        Case GetType(HLSS3Output).Name
                            outputnode.AppendChild(CreateSetting("Type", [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.S3), myDoc))
                            outputnode.AppendChild(CreateSetting("Region", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSS3Output).RegionEndpoint, myDoc))
                            outputnode.AppendChild(CreateSetting("BucketName", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSS3Output).BucketName, myDoc))
                            outputnode.AppendChild(CreateSetting("BucketPath", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSS3Output).S3Directory, myDoc))
                            outputnode.AppendChild(CreateSetting("AccessKey", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSS3Output).S3AccessKey, myDoc))
                            outputnode.AppendChild(CreateSetting("SecretKey", DirectCast(EncoderUnits(i).HLSPackageManager.Outputs(j), HLSS3Output).S3SecretKey, myDoc))
                    End Select
                    ' These three come after the type-specific elements. In each Output, the Type
                    ' element, when present, comes first and Id comes last.
                    outputnode.AppendChild(CreateSetting("FriendlyName", EncoderUnits(i).HLSPackageManager.Outputs(j).Name, myDoc))
                    outputnode.AppendChild(CreateSetting("Enabled", EncoderUnits(i).HLSPackageManager.Outputs(j).Enabled, myDoc))
                    outputnode.AppendChild(CreateSetting("Id", EncoderUnits(i).HLSPackageManager.Outputs(j).Id, myDoc))
                    outputparent.AppendChild(outputnode)
                Next

                ' RTMP
                RTMPManagerParent = myDoc.CreateNode(XmlNodeType.Element, "rtmpPackageManagers", "")
                ' There is one rtmpPackageManager per buffer packager. CodecProfile, Bitrate,
                ' Name, Id and the history settings come from its inner rtmpPackager.
                For j = 0 To EncoderUnits(i).RTMPPackageManagers.Count - 1
                    Dim packagemanagernode As XmlNode = myDoc.CreateElement("rtmpPackageManager")
                    packagemanagernode.AppendChild(CreateSetting("CodecProfile", [Enum].GetName(GetType(CodecProfile), EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.Profile), myDoc))
                    ' AudioDelay is read from the buffer packager's Delay, not from the unit's
                    ' AudioDelay saved in Settings, so each RTMP manager keeps its own delay.
                    packagemanagernode.AppendChild(CreateSetting("AudioDelay", EncoderUnits(i).RTMPPackageManagers(j).Delay, myDoc))
                    packagemanagernode.AppendChild(CreateSetting("Bitrate", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.Bitrate, myDoc))
                    packagemanagernode.AppendChild(CreateSetting("Name", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.Name, myDoc))
                    packagemanagernode.AppendChild(CreateSetting("Id", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.Id, myDoc))
                    ' DaysToKeep is read from the packager's MetadataHistory.
                    packagemanagernode.AppendChild(CreateSetting("DaysToKeep", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.MetadataHistory.DaysToKeep, myDoc))
                    packagemanagernode.AppendChild(CreateSetting("InternallyTriggered", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.InternallyTriggered, myDoc))

                    Dim socketparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "Outputs", "")
                    ' The count comes from a ToList copy, but each socket is read by index from
                    ' RTMPSockets itself.
                    For k = 0 To EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets.ToList.Count - 1
                        Dim rtmpsocketnode As XmlNode = myDoc.CreateElement("Output")
                        ' Each socket is written with Id, Host, Name, PublishPath, StreamName,
                        ' Password, Port and Username, in that order.
                        rtmpsocketnode.AppendChild(CreateSetting("Id", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets(k).Id, myDoc))
                        rtmpsocketnode.AppendChild(CreateSetting("Host", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets(k).Host, myDoc))
                        rtmpsocketnode.AppendChild(CreateSetting("Name", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets(k).Name, myDoc))
                        rtmpsocketnode.AppendChild(CreateSetting("PublishPath", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets(k).PublishPath, myDoc))
                        rtmpsocketnode.AppendChild(CreateSetting("StreamName", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets(k).StreamName, myDoc))
                        rtmpsocketnode.AppendChild(CreateSetting("Password", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets(k).Password, myDoc))
                        rtmpsocketnode.AppendChild(CreateSetting("Port", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets(k).Port, myDoc))
                        rtmpsocketnode.AppendChild(CreateSetting("Username", EncoderUnits(i).RTMPPackageManagers(j).rtmpPackager.RTMPSockets(k).Username, myDoc))
                        socketparent.AppendChild(rtmpsocketnode)
                    Next
                    packagemanagernode.AppendChild(socketparent)
                    RTMPManagerParent.AppendChild(packagemanagernode)
                Next

                ' Icecast
                IcecastManagerParent = myDoc.CreateNode(XmlNodeType.Element, "icecastPackageManagers", "")
                ' Icecast managers follow the RTMP layout: CodecProfile, AudioDelay from the
                ' buffer packager's Delay, Bitrate, Name, Id, DaysToKeep and InternallyTriggered,
                ' then Outputs.
                For j = 0 To EncoderUnits(i).IcecastPackageManagers.Count - 1
                    Dim packagemanagernode As XmlNode = myDoc.CreateElement("icecastPackageManager")
                    packagemanagernode.AppendChild(CreateSetting("CodecProfile", [Enum].GetName(GetType(CodecProfile), EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.Profile), myDoc))
                    packagemanagernode.AppendChild(CreateSetting("AudioDelay", EncoderUnits(i).IcecastPackageManagers(j).Delay, myDoc))
                    packagemanagernode.AppendChild(CreateSetting("Bitrate", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.Bitrate, myDoc))

                    packagemanagernode.AppendChild(CreateSetting("Name", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.Name, myDoc))
                    packagemanagernode.AppendChild(CreateSetting("Id", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.Id, myDoc))
                    ' DaysToKeep is read from the packager's MetadataHistory.
                    packagemanagernode.AppendChild(CreateSetting("DaysToKeep", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.MetadataHistory.DaysToKeep, myDoc))
                    packagemanagernode.AppendChild(CreateSetting("InternallyTriggered", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.InternallyTriggered, myDoc))
                    Dim socketparent As XmlNode = myDoc.CreateNode(XmlNodeType.Element, "Outputs", "")
                    ' The count comes from a ToList copy, but each socket is read by index from
                    ' IcecastSockets itself.
                    For k = 0 To EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets.ToList.Count - 1
                        Dim icecastsocketnode As XmlNode = myDoc.CreateElement("Output")
                        icecastsocketnode.AppendChild(CreateSetting("Id", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Id, myDoc))
                        icecastsocketnode.AppendChild(CreateSetting("Host", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Host, myDoc))
                        icecastsocketnode.AppendChild(CreateSetting("Name", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Name, myDoc))
                        ' The socket's PublishPath is stored under the element name Mount.
                        icecastsocketnode.AppendChild(CreateSetting("Mount", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).PublishPath, myDoc))
                        icecastsocketnode.AppendChild(CreateSetting("StreamName", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).StreamName, myDoc))
                        icecastsocketnode.AppendChild(CreateSetting("Password", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Password, myDoc))
                        icecastsocketnode.AppendChild(CreateSetting("Port", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Port, myDoc))
                        icecastsocketnode.AppendChild(CreateSetting("Username", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Username, myDoc))
                        ' Beyond the fields shared with RTMP sockets, each Icecast socket adds
                        ' URL, Genre and Description.
                        icecastsocketnode.AppendChild(CreateSetting("URL", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Url, myDoc))
                        icecastsocketnode.AppendChild(CreateSetting("Genre", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Genre, myDoc))
                        icecastsocketnode.AppendChild(CreateSetting("Description", EncoderUnits(i).IcecastPackageManagers(j).icecastPackager.IcecastSockets(k).Description, myDoc))

                        socketparent.AppendChild(icecastsocketnode)
                    Next
                    packagemanagernode.AppendChild(socketparent)
                    IcecastManagerParent.AppendChild(packagemanagernode)
                Next



                ' This replaces the parent made before the If. Both start empty, so the written
                ' result differs only by the asset children added below.
                fingerprintparent = myDoc.CreateNode(XmlNodeType.Element, "fingerPrintAssets", "")
                ' Each asset is stored by its id only, as an asset element under this unit's
                ' fingerPrintAssets.
                For k = 0 To EncoderUnits(i).fingerprintlist.Count - 1
                    ' The global list written earlier maps each id back to a file name.
                    ' LoadFingerPrintAssets uses that name to give the asset the same id again,
                    ' which keeps the unit's entry pointing at the same file.
                    fingerprintparent.AppendChild(CreateSetting("asset", EncoderUnits(i).fingerprintlist(k).id.ToString, myDoc))
                Next

                hlspackagemanager.AppendChild(outputparent)
            End If
            ' These three are appended for every unit, whether or not the HLS block ran, so each
            ' EncoderUnit always holds hlsPackageManager, rtmpPackageManagers and
            ' icecastPackageManagers elements.
            myEncoderUnit.AppendChild(hlspackagemanager)
            myEncoderUnit.AppendChild(RTMPManagerParent)
            myEncoderUnit.AppendChild(IcecastManagerParent)

            ' The unit's fingerPrintAssets comes after the Icecast managers and before the four
            ' GPIO port sections.
            myEncoderUnit.AppendChild(fingerprintparent)
            ' GPIO: the unit's Axia control and status ports and its Wheatstone ones.
            myEncoderUnit.AppendChild(CreatePortSettings("axiaControlPorts", "axiaControlPort", EncoderUnits(i).ControlPorts, myDoc))
            myEncoderUnit.AppendChild(CreatePortSettings("axiaStatusPorts", "axiaStatusPort", EncoderUnits(i).StatusPorts, myDoc))
            myEncoderUnit.AppendChild(CreatePortSettings("wsControlPorts", "wsControlPort", EncoderUnits(i).WSControlPorts, myDoc))
            myEncoderUnit.AppendChild(CreatePortSettings("wsStatusPorts", "wsStatusPort", EncoderUnits(i).WSStatusPorts, myDoc))
            ' HLS end
            parentnode.AppendChild(myEncoderUnit)
        Next
        ' Save overwrites Settings.xml in place with the updated document.
        myDoc.Save(My.Application.Info.DirectoryPath & "\Settings.xml")
    End Sub

End Class
