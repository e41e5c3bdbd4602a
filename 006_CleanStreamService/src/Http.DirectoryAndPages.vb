' Checks Windows directory credentials, maps a session cookie to a stored user, and builds HTML
' and JSON fragments for the Http class. AuthenticateUser and AuthenticateAdGroup both find the
' directory host through GetFQDN, which reads network adapter DNS suffix lists over WMI. A
' searcher returned by AuthenticateAdGroup can then be passed to GetADGroups to list group names.
' getUserFromSessionID reads two LiteDB collections in turn, first the session cookie and then the
' user. Option Compare Text makes `=` string comparisons in this file case-insensitive.
Option Compare Text

Imports System.DirectoryServices
Imports System.Management
Imports System.Reflection
Imports System.Security.Principal
Imports System.Web
Imports CleanStreamPrototypes
Imports ccsWebserverResources
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports LiteDB
Imports log4net
Imports Newtonsoft.Json.Linq
Imports System.Web.HttpUtility
Imports CleanStreamService.LDAPEnum
Imports HtmlAgilityPack
Imports ccsWebserver.RemoteEncoder
Imports MulticastReceiver

Partial Public Class Http

    ''' <summary>
    ''' Returns an empty string on success and the exception text on failure, so callers test for ""
    ''' rather than a Boolean.
    ''' </summary>
    Function AuthenticateUser(path As String, user As String, pass As String) As String
        ' An empty user or password would bind anonymously or as the service itself.
        If String.IsNullOrEmpty(user) OrElse String.IsNullOrEmpty(pass) Then Return "User name and password are required"
        Dim fqdn As String = GetFQDN(path)
        Dim de As DirectoryEntry = New DirectoryEntry("LDAP://" & fqdn, user, pass, Global.System.DirectoryServices.AuthenticationTypes.Secure)

        Try

            Dim ds As DirectorySearcher = New DirectorySearcher(de)
            ' A DirectoryEntry binds only when it is first used, so this search is what actually
            ' checks the credentials; a bad password throws here and is caught below.
            ds.FindOne()

            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The domain argument is matched as a substring, so "corp" would match "corp.example.local".
    ''' Adapters are checked in the order WMI returns them.
    ''' </summary>
    Function GetFQDN(ByVal domain As String) As String
        ' Determine the computer domain
        Dim query As New ManagementObjectSearcher("SELECT ServiceName,DNSDomainSuffixSearchOrder FROM Win32_NetworkAdapterConfiguration")
        Dim col As ManagementObjectCollection = query.Get()
        For Each wmi As ManagementObject In col
            If wmi.Properties("DNSDomainSuffixSearchOrder") IsNot Nothing Then
                Dim pd As PropertyData = wmi.Properties("DNSDomainSuffixSearchOrder")

                If pd.Value IsNot Nothing Then
                    ' Writes the adapter's service name to the console for each adapter that has a
                    ' suffix list, whether or not a suffix matches.
                    Console.WriteLine(wmi("ServiceName"))
                    For Each s As String In TryCast(pd.Value, String())
                        ' The first DNS suffix containing domain is returned. An empty string comes
                        ' back when no adapter lists one.
                        If s.Contains(domain) Then
                            Return s
                        End If
                    Next
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Escapes LDAP filter metacharacters, for example "a*(b)" becomes "a\2a\28b\29". Backslash is
    ''' replaced first so the backslashes added by later replacements are not escaped again.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' ds is set only when the user's own account is found with the supplied credentials. Error
    ''' ends up as "Successful Login" or as the exception message.
    ''' </summary>
    Function AuthenticateAdGroup(path As String, user As String, pass As String) As adGroupResult
        Dim adGroupsearch As New adGroupResult
        ' As in AuthenticateUser; the result keeps its "Login Failed".
        If String.IsNullOrEmpty(user) OrElse String.IsNullOrEmpty(pass) Then Return adGroupsearch
        Try
            Dim fqdn As String = GetFQDN(path)
            Dim de As DirectoryEntry = New DirectoryEntry("LDAP://" & fqdn, user, pass, Global.System.DirectoryServices.AuthenticationTypes.Secure)
            de.AuthenticationType = AuthenticationTypes.Secure

            Dim ds As System.DirectoryServices.DirectorySearcher = New System.DirectoryServices.DirectorySearcher()
            ds.SearchRoot = de
            ' Escaping stops a user name such as "*" from matching some other account.
            ds.Filter = "(samAccountName=" & EscapeLdapFilterValue(user) & ")"
            ds.PropertiesToLoad.Add("displayName")
            Dim sResult As System.DirectoryServices.SearchResult = ds.FindOne()
            If sResult IsNot Nothing Then
                ' Keeping the searcher lets GetADGroups repeat the lookup with the same bound
                ' credentials.
                adGroupsearch.ds = ds
                adGroupsearch.Error = "Successful Login"
            End If
        Catch ex As Exception
            logger.Error("Ad Authentication Fail - " & ex.Message)
            adGroupsearch.Error = ex.Message
        End Try
        Return adGroupsearch
    End Function

    ''' <summary>
    ''' Expects a searcher that already found the user. It runs one directory query per SID and
    ''' skips any SID that has no matching object.
    ''' </summary>
    Function GetADGroups(samSearcher As DirectorySearcher) As List(Of String)
        Dim memberOf As New List(Of String)
        Dim user As DirectoryEntry = samSearcher.FindOne.GetDirectoryEntry
        ' tokenGroups also lists groups the user belongs to indirectly through nested groups, not
        ' only direct memberships.
        user.RefreshCache(New String() {"tokenGroups"})


        ' tokenGroups is a special property loaded via the RefreshCache() method

        For Each byteSID As Byte() In user.Properties("tokenGroups")
            ' Create a security identifier from the byte array

            Dim sid As New SecurityIdentifier(byteSID, 0)

            ' Create a searcher to look for a group with the same SID

            Dim groupSearcher As New DirectorySearcher With {.SearchRoot = samSearcher.SearchRoot}
            ' sid.Value is the textual "S-1-..." form, which an objectSid filter accepts.
            groupSearcher.Filter = "(objectSid=" + sid.Value + ")"
            groupSearcher.PropertiesToLoad.Add("name")

            Dim result As SearchResult = groupSearcher.FindOne

            If result IsNot Nothing Then
                memberOf.Add(CStr(result.Properties("name")(0)))
            End If


        Next
        Return memberOf
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no JSESSIONID cookie, no stored session with that ID, or no
    ''' user with the session's name.
    ''' </summary>
    Public Shared Function getUserFromSessionID(db As LiteDatabase, ccextend As ExtendedCookie) As csuser
        If ccextend.cookie("JSESSIONID") IsNot Nothing Then
            Dim cookieCollection As LiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")
            ' EnsureIndex creates the index only if it is missing, so calling it on every request
            ' is harmless.
            cookieCollection.EnsureIndex(Function(x) x.SessionID)
            ' LiteDB 5 turns the lambda into a query and cannot call into captured objects, so the
            ' values are read into locals first.
            Dim sessionId As String = ccextend.cookie("JSESSIONID").Value
            Dim sessions As IEnumerable(Of RPCookie) = cookieCollection.Find(Function(x) x.SessionID.Equals(sessionId), 0, Int32.MaxValue)

            If sessions IsNot Nothing And sessions.Count > 0 Then
                Dim usercollection As LiteCollection(Of csuser) = db.GetCollection(Of csuser)("users")
                usercollection.EnsureIndex(Function(x) x.Username)
                ' Only the first matching session row is used; any further rows with the same ID
                ' are ignored.
                Dim sessionUser As String = sessions(0).Username
                Dim matchingUsers As IEnumerable(Of csuser) = usercollection.Find(Function(x) x.Username.Equals(sessionUser), 0, Int32.MaxValue)
                If matchingUsers IsNot Nothing And matchingUsers.Count > 0 Then
                    Return matchingUsers(0)
                End If
            End If
        End If
        Return Nothing
    End Function

    Public Shared Sub RestartService(serviceName As String, timeoutMilliseconds As Integer)
    End Sub

    Public Shared Function GetEmbeddedResource(ByVal file As String) As Stream
        Try
            Return Assembly.Load("ccsWebserverResources").GetManifestResourceStream("ccsWebserverResources.www" & file)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Because of Option Compare Text, "JS" and "Css" also match. Any other extension gets plain
    ''' "text".
    ''' </summary>
    Public Function GetFileType(extension As String) As String
        If extension = "js" Then
            Return "text/javascript; charset=UTF-8"
        ElseIf extension = "css" Then
            Return "text/css"
        Else
            Return "text"
        End If
    End Function

    Public Function SendPlayerString() As String
        Dim doc As New HtmlDocument

        ' Sorts the shared list in place, so the name order stays for every later reader of
        ' EncoderUnit.
        EncoderUnit.Sort(Function(x, y) x.EncoderUnitName.CompareTo(y.EncoderUnitName))
        For i = 0 To EncoderUnit.Count - 1
            ' The template is reloaded for each unit so that every card is a separate node tree
            ' before it is moved into doc.
            Dim cardDoc As New HtmlDocument
            cardDoc.Load(GetEmbeddedResource(".views.encoderunit.html"))
            Dim collapse As HtmlNodeCollection = cardDoc.DocumentNode.SelectNodes("//div[contains(@id, ""cardcollapse"")]")
            ' Appending the unit index keeps collapse ids unique across cards. For example, href
            ' "#info" with i = 2 becomes "#info_2" and the target id becomes "info_2".
            For c = 0 To collapse.Count - 1
                Dim href As String = collapse.Item(c).SelectSingleNode(".//*[@data-toggle]").GetAttributeValue("href", "")
                Dim targetId As String = collapse.Item(c).SelectSingleNode(".//*[@id='" & href.Replace("#", "") & "']").GetAttributeValue("id", "")


                collapse.Item(c).SelectSingleNode(".//*[@data-toggle]").SetAttributeValue("href", href & "_" & i)
                ' The panel is still found by its old id, because href holds the value read before
                ' the toggle was renamed.
                collapse.Item(c).SelectSingleNode(".//*[@id='" & href.Replace("#", "") & "']").SetAttributeValue("id", targetId & "_" & i)
                href = Nothing
                targetId = Nothing

            Next
            Dim playerstringDOM As HtmlNode = cardDoc.GetElementbyId("EncoderUnit")
            playerstringDOM.Attributes.Append("data-guid")
            playerstringDOM.SetAttributeValue("data-guid", EncoderUnit(i).EncoderUnitGuid.ToString)
            playerstringDOM.Attributes.Append("data-playerid")
            playerstringDOM.SetAttributeValue("data-playerid", CStr(EncoderUnit(i).playerid))
            playerstringDOM.Attributes.Append("data-delayedmanifestlicensed")
            ' Lowercase "true" or "false" so that browser script can compare it directly.
            playerstringDOM.SetAttributeValue("data-delayedmanifestlicensed", EncoderUnit(i).DelayedManifestLicensed.ToString.ToLower)

            ' Replaces the first text node under the element whose class contains encoderunitname.
            DirectCast(playerstringDOM.SelectSingleNode(".//*[contains(@class, 'encoderunitname')]//text()"), Global.HtmlAgilityPack.HtmlTextNode).Text = EncoderUnit(i).EncoderUnitName

            doc.DocumentNode.AppendChild(playerstringDOM)

        Next

        ' The cards are siblings with no wrapping element around them.
        Return doc.DocumentNode.OuterHtml
    End Function

    ''' <summary>
    ''' Writes only a 400 status line using msg as the reason phrase, followed by the blank line
    ''' that ends the headers. No body is sent.
    ''' </summary>
    Sub writeError(outputStream As StreamWriter, Optional msg As String = "Bad Request")
        outputStream.WriteLine("HTTP/1.1 400 " & msg)
        outputStream.WriteLine("")
    End Sub

    ''' <summary>
    ''' Produces a single-element array such as [{"FpFiles":[{"ID":…,"Name":…}]}], built from
    ''' service.fingerprint in list order.
    ''' </summary>
    Private Function buildJsonArray_FillFiles() As String
        Dim jarr As New Newtonsoft.Json.Linq.JArray

        Dim files As String() = IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory & "\fpfiles")
        Dim subfilearr As New JArray
        For i = 0 To service.fingerprint.Count - 1
            subfilearr.Add(New JObject(
                            New JProperty("ID", service.fingerprint(i).id),
                            New JProperty("Name", service.fingerprint(i).fileinfo.Name)
                       ))

        Next
        jarr.Add(New JObject(
                             New JProperty("FpFiles", subfilearr)
                            ))

        Return jarr.ToString()
    End Function

End Class
