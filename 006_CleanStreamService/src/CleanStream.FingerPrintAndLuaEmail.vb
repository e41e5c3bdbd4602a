Option Compare Text

Imports System.Threading
Imports System.IO
Imports System.Xml

Partial Public Class CleanStream

	''' <summary>
	''' The fingerprint assets are the WAV files of the fpfiles folder. Settings.xml keeps the id of
	''' each (globalSettings/fingerPrintAssets/asset with id and name) so that the units' asset
	''' lists find them again; a file not listed there gets a new id. Each asset is hashed here
	''' and keeps its hash; a file that cannot be read is logged and left out.
	''' </summary>
	Public Sub LoadFingerPrintAssets(ByVal glob As XmlNode)
		fingerprint.Clear()
		For Each file As String In Directory.GetFiles(Path.Combine(My.Application.Info.DirectoryPath, "fpfiles"), "*.wav")
			Dim info As New FileInfo(file)
			Dim id As Guid = Guid.NewGuid
			For Each assetnode As XmlNode In glob.SelectNodes("fingerPrintAssets/asset")
				If ReadString(assetnode, "name", "") = info.Name Then Guid.TryParse(ReadString(assetnode, "id", ""), id)
			Next
			Try
				fingerprint.Add(New FingerPrintAsset(FingerPrintIdentifier.FingerPrint.GetFingerPrint(info.FullName, id).Result, info, id))
			Catch ex As Exception
				logger.Error("Fingerprint asset " & info.Name & " could not be read: " & ex.GetBaseException.Message)
			End Try
		Next
	End Sub

	''' <summary>
	''' Lua's Email(subject, body, to): to names an e-mail group (by its name or id), whose
	''' addresses get the mail; anything else is taken as the address. It is sent on its own
	''' thread through the configured server, as the units send their alerts.
	''' </summary>
	Private Sub LuaEmail(ByVal sender As Object, ByVal e As LuaEngine.EmailEventArgs)
		Try
			Dim group As EmailGroup = mailsettings.emailGroups.Find(Function(x) x.groupname = e.ToAddress OrElse x._guid = e.ToAddress)
			Dim addresses As List(Of String) = If(group IsNot Nothing, group.address, New List(Of String) From {e.ToAddress})
			Dim msg As New EmailMessage(mailsettings.Server.server, mailsettings.Server.port, addresses, mailsettings.Server.mailfrom, e.MessageBody, e.Subject)
			Dim server As EmailServer = mailsettings.Server
			Dim mailthread As New Thread(Sub() EncoderUnit.SendEmail(msg, server, logger, "Lua"))
			mailthread.IsBackground = True
			mailthread.Start()
		Catch ex As Exception
			logger.Error("Lua Email to " & e.ToAddress & " failed: " & ex.Message)
		End Try
	End Sub

End Class
