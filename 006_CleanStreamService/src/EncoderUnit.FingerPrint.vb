Option Compare Text

Imports Newtonsoft.Json.Linq
Imports FingerPrintIdentifier

Partial Public Class EncoderUnit

    ''' <summary>
    ''' A match is logged and sent to the web clients as {"fingerprint": {encoder, id, name, ...}}.
    ''' </summary>
    Private Sub FingerPrintMatched(ByVal sender As Object, ByVal e As FingerPrintEventArgs)
        ' Find returns the first asset in fingerprintlist with this id, or Nothing when the list
        ' holds none.
        Dim asset As FingerPrintAsset = fingerprintlist.Find(Function(x) x.id = e.Guid)
        ' When the id is not in the list, the Guid text serves as the name, so the log line and
        ' broadcast still identify the match.
        Dim name As String = If(asset IsNot Nothing, asset.name, e.Guid.ToString)
        logger.Info("Player_" & playerid & " Fingerprint matched: " & name & " (" & e.Guid.ToString & ")")
        ' Wrapped in a one-element array, the same shape as the other BroadcastMessage payloads.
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
