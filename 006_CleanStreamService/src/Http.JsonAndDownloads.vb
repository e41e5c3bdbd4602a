' Partial members of the Http class that build JSON response bodies and write raw HTTP replies.
' GetClientKeys, GetJSONObjectParseErrors, the log builder and the licence builder return JSON
' strings. GetWavFileDuration reads audio length and sample rate into a JsonWaveFormat. The
' download senders follow one order: header lines go through the StreamWriter and are flushed, the
' body bytes go through the BinaryWriter, and then the request reader is closed.
Imports System.IO
Imports LiteDB
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Http

    Private Function GetClientKeys(ccextend As ExtendedCookie)
        If checkIsLoggedInandAdmin(ccextend) Then
            ' LiteDB's Query.All(-1) walks the index in descending order; the skip of 0 and limit
            ' of 100 keep at most 100 documents, which are then sorted by ClientID.
            Dim results As IOrderedEnumerable(Of apiuser) = db.GetCollection(Of apiuser)("apiusers").Find(Query.All(-1), 0, 100).OrderBy(Function(x) x.ClientID)
            Dim array As New JArray
            For i As Integer = 0 To results.Count - 1
                Dim obj As New JObject
                obj.Add("_guid", results(i)._guid)
                obj.Add("Id", results(i).Id)
                obj.Add("ClientID", results(i).ClientID)
                obj.Add("Read", results(i).Read)
                obj.Add("Write", results(i).Write)
                array.Add(obj)
            Next
            ' The error handler marks each serialization error as handled, so a failing member is
            ' skipped rather than aborting the whole response.
            Return JsonConvert.SerializeObject(array, Formatting.Indented, New Newtonsoft.Json.JsonSerializerSettings With
                                                {.ContractResolver = New IgnoreGuidsResolver(),
                                                    .Error = Sub(serializer As Object, err As Newtonsoft.Json.Serialization.ErrorEventArgs)
                                                                 err.ErrorContext.Handled = True
                                                             End Sub})
        End If
        ' Callers that are not logged-in admins get Nothing instead of a JSON string.
        Return Nothing
    End Function

    Private Function buildJsonArray_Logs() As String
        Dim array As New JArray
        Dim loglines As List(Of String) = Helpers.GetLogs()
        Dim logs As New JArray
        For i As Integer = 0 To loglines.Count - 1
            ' Each line becomes an object keyed by its index, so lines "a" and "b" produce
            ' [{"Logs":[{"0":"a"},{"1":"b"}]}].
            logs.Add(New JObject(New JProperty(i, loglines.Item(i))))
        Next
        array.Add(New JObject(New JProperty("Logs", logs)))
        Return array.ToString
    End Function

    Overloads Shared Function GetJSONObjectParseErrors(obj As Object) As String
        ' Uses the same resolver and error-swallowing settings as GetClientKeys.
        Return JsonConvert.SerializeObject(obj, Formatting.Indented, New Newtonsoft.Json.JsonSerializerSettings With
                                                {.ContractResolver = New IgnoreGuidsResolver(),
                                                    .Error = Sub(serializer As Object, err As Newtonsoft.Json.Serialization.ErrorEventArgs)
                                                                 err.ErrorContext.Handled = True
                                                             End Sub})
    End Function

    Shared Function GetWavFileDuration(fileName As String) As JsonWaveFormat
        Dim wavFileDuration As New JsonWaveFormat
        Try
            ' If the file cannot be opened or read, the catch returns a zero length and an error
            ' marker instead of throwing.
            Dim reader As New NAudio.Wave.AudioFileReader(fileName)
            wavFileDuration.length = reader.TotalTime
            wavFileDuration.samplerate = reader.WaveFormat.SampleRate.ToString
            reader.Dispose()
            reader = Nothing
        Catch ex As Exception
            wavFileDuration.length = New TimeSpan(0)
            wavFileDuration.samplerate = "Error no Chunk Data"
        End Try
        Return wavFileDuration
    End Function

    Private Function buildJsonArray_licence() As String
        Try
            ' A licensed install reports an empty name; unlicensed installs, or any exception
            ' here, report "Not License".
            If isLicenced = True Then
                Return New JObject(
                    New JProperty("name", "")).ToString
            Else
                Return New JObject(
                    New JProperty("name", "Not License")).ToString
            End If
        Catch ex As Exception
            Return New JObject(
                    New JProperty("name", "Not License")).ToString
        End Try
    End Function

    ''' <summary>
    ''' Replies to an OPTIONS request with status 204; the blank line ends the header block and no
    ''' body follows.
    ''' </summary>
    Sub SendOptionsHeader(sw As StreamWriter)
        sw.WriteLine("HTTP/1.1 204 No Content")
        sw.WriteLine("Allow:  OPTIONS, GET, DELETE, POST")
        sw.WriteLine("x-ec - custom -error: 1")
        sw.WriteLine()
    End Sub

    Private Sub sendSettingsFile(ByVal r As BinaryReader, ByVal filetoopen As String,
    ByVal p As BinaryWriter, ByVal sw As StreamWriter, font As Boolean, Optional contenttype As String = "")

        sw.WriteLine("HTTP/1.0 200 OK")
        sw.WriteLine("Content-Type: text/xml")
        sw.WriteLine("Content-Disposition: attachment; filename=""settings.xml""")
        sw.WriteLine("Connection: close")
        sw.WriteLine("")
        ' Flushing here puts all header text on the wire before any body bytes are written through
        ' the separate binary writer.
        sw.Flush()

        ' The whole file is loaded into memory and written in one call; a missing file makes
        ' ReadAllBytes throw.
        Dim allbytes() As Byte = File.ReadAllBytes(filetoopen)
        p.Write(allbytes)
        p.Flush()
        r.Close()

    End Sub

    Private Sub sendDebug(ByVal r As BinaryReader, ByVal text As String, ByVal p As BinaryWriter, ByVal sw As StreamWriter, font As Boolean, Optional contenttype As String = "")

        sw.WriteLine("HTTP/1.0 200 OK")
        sw.WriteLine("Content-Type: text/xml")
        sw.WriteLine("Content-Disposition: attachment; filename=""debug.txt""")
        sw.WriteLine("Connection: close")
        sw.WriteLine("")
        sw.Flush()

        ' Encoding.Unicode gives UTF-16 little-endian bytes with no byte order mark, so "hi"
        ' becomes four bytes.
        Dim allbytes() As Byte = System.Text.Encoding.Unicode.GetBytes(text)
        p.Write(allbytes)
        p.Flush()
        r.Close()

    End Sub

End Class
