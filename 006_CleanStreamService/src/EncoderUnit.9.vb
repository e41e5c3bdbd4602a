Option Compare Text

Imports Newtonsoft.Json.Linq
Imports FingerPrintIdentifier

Partial Public Class EncoderUnit

    ''' <summary>
    ''' Gives the asset's hash to the fingerprint provider; an asset loaded without one is
    ''' fingerprinted from its WAV file first and keeps the hash. A file that cannot be read is
    ''' logged and left out.
    ''' </summary>
    Private Sub AddFingerPrintHash(ByVal asset As FingerPrintAsset)
        Try
            If asset.hash Is Nothing Then asset.hash = FingerPrint.GetFingerPrint(asset.fileinfo.FullName, asset.id).Result
            FingerPrintProvider.AddFingerPrint(CType(asset.hash, FingerPrint))
        Catch ex As Exception
            logger.Error("Player_" & playerid & " Fingerprint asset " & asset.name & " could not be added - " & ex.GetBaseException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A match is logged and sent to the web clients as {"fingerprint": {encoder, id, name, ...}}.
    ''' </summary>
    Private Sub FingerPrintMatched(ByVal sender As Object, ByVal e As FingerPrintEventArgs)
        Dim asset As FingerPrintAsset = fingerprintlist.Find(Function(x) x.id = e.Guid)
        Dim name As String = If(asset IsNot Nothing, asset.name, e.Guid.ToString)
        logger.Info("Player_" & playerid & " Fingerprint matched: " & name & " (" & e.Guid.ToString & ")")
        Dim cmd As New JArray(New JObject(
                New JProperty("fingerprint", New JObject(
                    New JProperty("encoder", EncoderUnitGuid),
                    New JProperty("id", e.Guid),
                    New JProperty("name", name),
                    New JProperty("matchLength", e.ResultEntry.MatchLength),
                    New JProperty("trackMatchStartsAt", e.ResultEntry.TrackMatchStartsAt)
                ))
            ))
        RaiseEvent BroadcastMessage(cmd.ToString)
    End Sub

End Class
