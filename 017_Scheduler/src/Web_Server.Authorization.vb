' Decides who a web request belongs to and serves pages that plugins have registered, as one part
' of Web_Server. It checks whether the client address is on the server's subnet or on a configured
' subnet. It reads cookies from the request headers, either into the shared gCookiePairs array or
' as a single lookup by name. It then authorizes the request from a Basic Authorization header, or
' falls back to a local user. Logins are tracked in the gSessions table: under its SyncRoot lock,
' each entry is matched by its user field. Matched plugin links are dispatched either to the
' plugin's page generator or to a guest refusal page.
Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web

Imports HomeSeerAPI
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq

Partial Class Web_Server

   ''' <summary>
   ''' Set to True only by ServerRead_SetLocalUser, after a local-subnet or empty-credential login
   ''' succeeds. Nothing else in this file reads it.
   ''' </summary>
   Dim gForceLoginPrompt As Boolean


   ''' <summary>
   ''' Shared list that the first phase of ServerRead_Handle_Registered_Links scans in order.
   ''' Entries that are Nothing, or whose link cannot be read, are skipped.
   ''' </summary>
   Friend Shared gRegLinks As List(Of RegLinks)

   ''' <summary>
   ''' Returns True only while gNoPW192 is on and the remote address lies in the server's own subnet
   ''' or in one of the gWebSubnets entries. Every other path falls off the end with the Boolean
   ''' default, False.
   ''' </summary>
   Private Function ServerRead_is_local_add(ByRef remoteIP As IPAddress, ByRef localIP As IPAddress) As Boolean
       Dim fFixSubnet1 As Array
       Dim s() As String
       Dim i As Integer

       Try
           If gNoPW192 = True Then   'Is gNoPW192 enabled so we can check for a non-present password?
               ' The server's own address, with its mask converted to a prefix, defines the first
               ' subnet tested.
               If SameSubnet(localIP.ToString, NetMask2IPPrefix(gHostSubnetMask), remoteIP.ToString) Then  'request comes from the local subnet of the server
                   Return True
               End If

               'Otherwise look at the subnets set up in the web config
               If gWebSubnets Is Nothing Then
                   Return False
               End If
               If gWebSubnets.Trim = "" Then
                   Return False
               End If
               ' gWebSubnets is a comma-separated list. Empty items between commas are skipped,
               ' and each remaining item is handed to FixSubnet, whose result array holds the
               ' subnet and the prefix at the cFixSubnetEnums indexes.
               s = gWebSubnets.Split(",")
               For i = 0 To UBound(s)
                   If s(i) <> "" Then
                       fFixSubnet1 = FixSubnet(s(i))
                       If SameSubnet(fFixSubnet1(cFixSubnetEnums.cSubNet_const), fFixSubnet1(cFixSubnetEnums.cNetworkPrefix_const), remoteIP.ToString()) Then
                           Return True
                       End If
                   End If
               Next
           End If
       Catch ex As Exception
           ' After the error is logged, the function still ends without a Return, so a failure is
           ' reported as not local.
           WriteMon("Error", "Exception in local_add: " & ex.Message, "", 0, "HomeSeer", 0, True)
       End Try
   End Function


   ''' <summary>
   ''' Rebuilds the shared gCookiePairs array from scratch on every call. Cookies from different
   ''' header lines are appended in header order.
   ''' </summary>
   Private Sub ServerRead_GetCookies(ByRef state As StateObject)  'Handles the cookie processing, fills the pairs array with the cookie names/values
       Dim s As String
       Dim i, j, k As Short
       Dim cook As String = ""
       Dim cname As String = ""
       Dim cval As String = ""
       Dim pIdx As Integer

       Dim ss() As String
       Try
           If Not state.hdrs Is Nothing Then
               If state.hdrs.Count > 0 Then
                   ' The initial size gives Count + 1 slots. When these run out, the array grows
                   ' by 20 at a time.
                   ReDim gCookiePairs(state.hdrs.Count)
                   pIdx = 0
                   For Each s In state.hdrs  '2. Screen Headers (strings in the state.hdrs array) for the "Cookie:" header
                       ' The whole header line is uppercased and searched, so any line that
                       ' contains "cookie" anywhere is parsed from its first colon onward.
                       If InStr(1, UCase(s), "COOKIE") <> 0 Then
                           i = InStr(1, s, ":")
                           If i <> 0 Then
                               'First, get everything after the colon.
                               cook = Mid(s, i + 1)  '3. Each line can contain MULTIPLE cookies seperated by semicoloins  
                               ss = Split(cook, ";")

                               For j = 0 To UBound(ss)
                                   If ss(j) <> "" Then
                                       cook = ss(j)
                                       'Now find the "=" sign
                                       i = InStr(1, cook, "=")

                                       If i <> 0 Then
                                           'Add this cookie name and value to the array
                                           cname = Mid(cook, 1, i - 1).Trim()  '4. Each cookie is a pair name=value
                                           cval = Mid(cook, i + 1).Trim()

                                           k = UBound(gCookiePairs)
                                           ' k is the last valid index, so k < pIdx means every
                                           ' slot is used and the next write needs more room.
                                           If k < pIdx Then
                                               ReDim Preserve gCookiePairs(k + 20)
                                           End If
                                           gCookiePairs(pIdx).Name = cname
                                           gCookiePairs(pIdx).Value = cval
                                           pIdx += 1
                                       End If
                                   End If

                               Next

                           End If
                       End If
                   Next
                   ' The array is shrunk to exactly pIdx entries. When no cookie was found, pIdx
                   ' stays 0 and the array keeps its Count + 1 empty entries.
                   If pIdx > 0 Then
                       ReDim Preserve gCookiePairs(pIdx - 1)
                   End If
               End If
           End If
       Catch ex As Exception
           WriteMon("Error", "Error processing cookies from " & state.remoteip & ", " & ex.Message, "", 0, "HomeSeer", 0, True)
       End Try
   End Sub
   ''' <summary>
   ''' Uses the same parsing as ServerRead_GetCookies but stores nothing, and returns the first
   ''' value whose name matches. The result is "" when the cookie is missing, when its value is
   ''' empty, or when an error occurs, so these cases cannot be told apart.
   ''' </summary>
   Public Function GetCookieByName(ByRef state As StateObject, cookie As String) As String
       Dim s As String
       Dim i, j As Short
       Dim cook As String = ""
       Dim cname As String = ""
       Dim cval As String = ""
       Try
           If Not state.hdrs Is Nothing Then
               If state.hdrs.Count > 0 Then
                   For Each s In state.hdrs  '2. Screen Headers (strings in the state.hdrs array) for the "Cookie:" header
                       If InStr(1, UCase(s), "COOKIE") <> 0 Then
                           i = InStr(1, s, ":")
                           If i <> 0 Then
                               'First, get everything after the colon.
                               cook = Mid(s, i + 1)  '3. Each line can contain MULTIPLE cookies seperated by semicoloins  
                               Dim ss() As String = Split(cook, ";")

                               For j = 0 To UBound(ss)
                                   If ss(j) <> "" Then
                                       cook = ss(j)
                                       'Now find the "=" sign
                                       i = InStr(1, cook, "=")

                                       If i <> 0 Then
                                           cname = Mid(cook, 1, i - 1).Trim()  '4. Each cookie is a pair name=value
                                           cval = Mid(cook, i + 1).Trim()

                                           If cname.ToLower = cookie.ToLower Then   'ignore case
                                               Return cval
                                           End If
                                       End If
                                   End If

                               Next

                           End If
                       End If
                   Next

               End If
           End If
       Catch ex As Exception
           WriteMon("Error", "Error processing cookies from " & state.remoteip & ", " & ex.Message, "", 0, "HomeSeer", 0, True)
       End Try
       Return ""

   End Function
   ''' <summary>
   ''' Matches on each entry's user field, not on the table key, using an exact case-sensitive
   ''' comparison. The callers here pass lowercased names. Any exception yields False.
   ''' </summary>
   Private Function CheckLoggedIn(user As String) As Boolean
       Try

           Dim de As DictionaryEntry
           SyncLock gSessions.SyncRoot
               For Each de In gSessions
                   If CType(de.Value, session_entry).user = user Then
                       Return True
                   End If
               Next de
           End SyncLock
       Catch ex As Exception

       End Try
       Return False
   End Function
   ''' <summary>
   ''' Only active when gInactivityLogin is set. Otherwise every user counts as not timed out.
   ''' </summary>
   Private Function CheckUserTimedOut(user As String) As Boolean
       If Not gInactivityLogin Then Return False
       Dim se As session_entry
       Dim de As DictionaryEntry
       SyncLock gSessions.SyncRoot
           For Each de In gSessions
               se = CType(de.Value, session_entry)
               If se.user = user Then
                   ' DateDiff with minutes counts minute boundaries crossed, not elapsed seconds.
                   ' A login at 10:00:50 checked at 10:11:05 gives 11 and times out, while at
                   ' 10:10:59 it gives 10 and does not. login_time is then set to now before True
                   ' is returned.
                   If DateDiff(DateInterval.Minute, CDate(se.login_time), Date.Now) > 10 Then  'Users can be marked as logged in for 10 minutes before having to authenticate again
                       se.login_time = Date.Now
                       Return True '10 minutes has passed
                   End If
               End If
           Next de
       End SyncLock
       Return False
   End Function

   ''' <summary>
   ''' Looks through the headers for the first Authorization header that uses Basic. It decodes the
   ''' credentials and checks them with CheckUser. On acceptance it updates the session, the
   ''' last-login globals and the state's user and rights. The authorized flag is only changed on
   ''' some paths, so otherwise the caller's value stands.
   ''' </summary>
   Private Sub ServerRead_GetAuthorization(ByRef state As StateObject, ByRef authorized As Boolean, ByRef local_add As Boolean, ByRef ip As IPAddress)
       Dim UpArr() As String = Nothing
       Try

           For Each s As String In state.hdrs
               If InStr(1, UCase(s), "AUTHORIZATION") <> 0 Then  '1. AUTHORIZATION header found
                   If (gDebug And 512) = 512 Then
                       fDEBUG_SERVER("Read_Authorization: Found Authorization Header")
                   End If

                   Dim i As Integer = InStr(1, UCase(s), "BASIC")
                   If i <> 0 Then
                       If (gDebug And 512) = 512 Then
                           fDEBUG_SERVER("Read_Authorization: Found BASIC Authorization, Checking User and Pass")
                       End If
                       ' InStr finds the 1-based position of "BASIC", and "Basic " is 6 characters
                       ' long. For "Authorization: Basic dXNlcjpwYXNz", the text from i + 6 is the
                       ' Base64 part, which decodes to "user:pass".
                       Dim decode() As Byte = Convert.FromBase64String(Mid(s, i + 6).Trim()) '2. username:password Base64 encoded
                       ' Splitting into at most 2 parts lets the password itself contain ":". If
                       ' the decoded text has no ":", reading UpArr(1) throws, and the handler
                       ' below reports a bad user/pass format.
                       UpArr = Split(System.Text.Encoding.Default.GetString(decode, 0, decode.Length), ":", 2) '3. username:password
                       If (CheckUser(UpArr(0), UpArr(1))) Then
                           If (gDebug And 512) = 512 Then
                               fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Checking Timeout")
                           End If
                           ' When the timeout fires, authorized is left as the caller passed it,
                           ' and gLcnt is incremented.
                           If CheckUserTimedOut(UpArr(0).ToLower) Then
                               If (gDebug And 512) = 512 Then
                                   fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Timeout invoked, displaying LOGIN prompt.")
                               End If
                               gLcnt += 1  'we want to prompt for a login, authorization timeout was invoked
                           Else
                               If (gDebug And 512) = 512 Then
                                   fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Not Timed Out")
                               End If
                               authorized = True  'didn't time out, so they are logged in
                               gLastLoggedInUser = UpArr(0).ToLower
                               SetCurrentUserObj(gLastLoggedInUser)

                               ' A login is logged only for GET or HEAD requests, from a non-local
                               ' address, and when the user has no session yet or the IP differs
                               ' from the last login. CheckLoggedIn runs before LoginUser below,
                               ' so a user's first login is still absent and gets logged.
                               If (InStr(1, state.hdrs(1), "GET") <> 0 Or InStr(1, state.hdrs(1), "HEAD") <> 0) AndAlso (gWebSvrLogLoginsEnabled And Not local_add) AndAlso 'Don't log logins from the same ip as the last one (web refresh)
                                               (Not CheckLoggedIn(UpArr(0).ToLower) Or ip.ToString <> gLastIPLogin) Then
                                   WriteMon("Web Server", "Web Server authorized login successful from: " & ip.ToString & " User: " & gLastLoggedInUser, "", 0, "HomeSeer", 0, True)
                               End If
                               LoginUser(UpArr(0).ToLower, gLcnt)
                               ' A non-zero MYHSClientID records the host's IP as the last login
                               ' address instead of the client's.
                               If state.MYHSClientID = 0 Then   'if this is not more than one write request from the same browser session
                                   gLastIPLogin = ip.ToString
                               Else
                                   gLastIPLogin = gHostIP
                               End If
                           End If
                           ' Both accepted branches reach this point. In the timed-out branch
                           ' SetCurrentUserObj is not called, so the rights come from
                           ' gCurrentUserObj as it already stands.
                           state.UserName = UpArr(0).ToLower()
                           state.UserRights = gCurrentUserObj.Rights
                       Else
                           If (gDebug And 512) = 512 Then
                               fDEBUG_SERVER("Read_Authorization: User/Pass INVALID")
                           End If
                           ' On the local subnet, rejected credentials leave authorized unchanged,
                           ' so the caller's value stands.
                           If local_add Then  'Auth by Local Subnet
                               If (gDebug And 512) = 512 Then
                                   fDEBUG_SERVER("Read_Authorization: User/Pass INVALID, authorized by Local Subnet")
                               End If
                           Else
                               authorized = False
                               gLastLoggedInUser = ""
                               If gWebSvrLogLoginsEnabled Then
                                   WriteMon("Web Server", "Web Server login failed from: " & ip.ToString & " User: " & UpArr(0), "", 0, "HomeSeer", 0, True)
                               End If
                           End If
                       End If
                       ' Only the first Basic header is processed. An Authorization header without
                       ' "BASIC" is skipped and the scan continues.
                       Return
                   End If

               End If
           Next
       Catch ex As Exception
           ' Any exception here, such as bad Base64 or a missing ":", forces authorized to False
           ' even for a local-subnet client. UpArr can still be Nothing at this point, hence the
           ' inner Try.
           authorized = False
           gLastLoggedInUser = ""
           If gWebSvrLogLoginsEnabled Then
               Dim user As String = ""
               Try
                   user = UpArr(0)
               Catch
               End Try
               WriteMon("Web Server", "Web Server login failed due to bad user/pass format, from: " & ip.ToString & " User: " & user, "", 0, "HomeSeer", 0, True)
           End If
       End Try
   End Sub


   ''' <summary>
   ''' The state always receives the current user object's name and rights first. These are replaced
   ''' only when empty credentials are accepted or the client is local.
   ''' </summary>
   Private Sub ServerRead_SetLocalUser(ByRef state As StateObject, ByRef authorized As Boolean, ByRef local_add As Boolean, ByRef ip As String)
       Try
           If gCurrentUserObj Is Nothing Then gCurrentUserObj = New Users
           If gCurrentUserObj.username Is Nothing Then gCurrentUserObj.username = ""
           state.UserName = gCurrentUserObj.username
           state.UserRights = gCurrentUserObj.Rights

           'User Blank or else this is a locally auth sub net server will do...
           If (CheckUser("", "")) Or local_add Then  'Auth by Local Subnet

               ' The user name comes from GetLocalUser, not from any header.
               authorized = True
               gLastLoggedInUser = GetLocalUser()
               SetCurrentUserObj(gLastLoggedInUser)
               state.UserName = gCurrentUserObj.username
               state.UserRights = gCurrentUserObj.Rights

               ' The inner Not CheckLoggedIn check means an existing session suppresses the log
               ' even when the IP has changed. In practice, only a user's first local login is
               ' logged.
               If (gWebSvrLogLoginsEnabled) And (Not CheckLoggedIn(gLastLoggedInUser) Or ip <> gLastIPLogin) Then 'Don't log logins from the same ip as the last one
                   If gLogLocalLogins Then 'Don't log local logins if gLogLocalLogins is false
                       If Not CheckLoggedIn(gLastLoggedInUser) Then
                           WriteMon("Web Server", "Web Server authorized local login successful from: " & ip & " User: " & gLastLoggedInUser, "", 0, "HomeSeer", 0, True)
                       End If
                   End If
               End If
               LoginUser(gLastLoggedInUser, gLcnt)
               gLastIPLogin = ip
               ' Only this successful path sets gForceLoginPrompt, and it stays True afterwards.
               gForceLoginPrompt = True
           End If
       Catch ex As Exception
           WriteMon("Error", "Error setting local user for client at " & ip.ToString & " :" & ex.Message, "", 0, "HomeSeer", 0, True)
       End Try
   End Sub
   ''' <summary>
   ''' Serves a request whose path matches a plugin link, in two phases. First gRegLinks is
   ''' searched, and only if nothing matched, gRegConfLinks. Any match sets link_handled and sends a
   ''' response on the state.
   ''' </summary>
   Private Sub ServerRead_Handle_Registered_Links(ByRef state As StateObject, ByRef link_handled As Boolean, ByRef lnk As String)
       Dim pageIn As String = ""
       Dim rl As RegLinks
       Dim sIn As String = ""

       If (gDebug And 512) = 512 Then
           fDEBUG_SERVER("tcpserver_Read->Checking Registered Links for " & lnk)
       End If

       ' lnk is passed ByRef, so the caller also sees the unescaped path.
       lnk = Uri.UnescapeDataString(lnk)
       Try
           Dim r As Integer
           For r = 0 To gRegLinks.Count - 1
               If gRegLinks(r) IsNot Nothing Then
                   rl = CType(gRegLinks(r), RegLinks)
                   Try
                       sIn = rl.wpdObj.link
                   Catch ex As Exception
                       Continue For
                   End Try

                   'due to the introduction of <a href="/...?A=B;C=D" use of response.redirect is no longer valid.  Have to break out of passed lnk
                   Dim link As String = lnk
                   ' The query and one leading "/" are cut from a copy before comparing. For
                   ' example, "/myplugin?x=1" is compared as "myplugin".
                   If link.Contains("?") Then
                       link = link.Substring(0, link.IndexOf("?"))
                   End If
                   If link.StartsWith("/") Then
                       link = link.Substring(1)
                   End If


                   ' The comparison is exact and case-sensitive.
                   If sIn = link Then
                       link_handled = True

                       ' When CheckUserAccess(cAcessLevels.Guest) returns True, a refusal page
                       ' with the link's title bar is sent instead of the plugin page.
                       If CheckUserAccess(cAcessLevels.Guest) Then
                           pageIn = pageIn & "<p><b>Guests are not authorized to access this feature</b></p>"
                           Dim page As New PageBuilderAndMenu.clsPageBuilder("temp")
                           page.reset()

                           Dim body As String = page.AddTitleBar(rl.wpdObj.page_title, "", False) & pageIn

                           page.AddBody(body)

                           tcpsend_data(state, page.BuildPage, "text/html")
                       Else
                           ' JUI pages receive the full unescaped lnk, query included.
                           If (rl.wpdObj.IsJUI = True) Then
                               tcpsend_data(state, gHSPI.GenJUIPage(rl.wpdObj, state, lnk), "text/html")
                           Else
                               Try
                                   pageIn = gHSPI.GenPage(rl.wpdObj.plugInName, lnk, rl.obj_ref) 'this time used for plug in config links
                               Catch ex As Exception
                                   WriteMon("Error", "Calling GenPage for plugin, link: " & lnk & " Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
                               End Try

                               If pageIn Is Nothing Then pageIn = ""

                               ' If the generated text contains an HTTP/1.0 or HTTP/1.1 marker
                               ' anywhere, in any case, it is treated as a complete response and
                               ' sent raw with no wrapping.
                               If pageIn.ToUpper.Contains("HTTP/1.0") Or pageIn.ToUpper.Contains("HTTP/1.1") Then
                                   If (gDebug And 512) = 512 Then
                                       fDEBUG_SERVER("tcpserver_Read->Sending RAW page " & lnk)
                                   End If
                                   tcp_start_send(state, pageIn, True)
                               Else
                                   'don't attach header and footer if a file is being sent
                                   If pageIn.Trim.StartsWith("\") Then
                                       If (gDebug And 512) = 512 Then
                                           fDEBUG_SERVER("tcpserver_Read->Sending file " & lnk)
                                       End If
                                       TCPSendFile(state, pageIn, False, False)
                                   Else
                                       If (gDebug And 512) = 512 Then
                                           fDEBUG_SERVER("tcpserver_Read->Adding header/footer and sending to client " & lnk)
                                       End If

                                       Dim page As New PageBuilderAndMenu.clsPageBuilder("temp")
                                       page.reset()

                                       Dim body As String = page.AddTitleBar(rl.wpdObj.page_title, "", False) & pageIn

                                       page.AddBody(body)

                                       tcpsend_data(state, page.BuildPage, "text/html")
                                   End If
                               End If
                           End If
                       End If
                       pageIn = "" 'clear the page cache to free the ram
                   End If
               End If
           Next r

       Catch ex As Exception
           WriteMon("Error", "Error processing plug-in links for " & lnk & " requested by " & state.UserName & " from " & state.remoteip & ", " & ex.Message, "", 0, "HomeSeer", 0, True)
       End Try

       ' This phase has its own Try, so it still runs when the first phase threw, for example on a
       ' Nothing gRegLinks.
       Try
           If link_handled = False Then
               'Check the registered config links of the plugins
               If gRegConfLinks Is Nothing = False AndAlso gRegConfLinks.Count > 0 Then
                   Dim rde As DictionaryEntry
                   For Each rde In gRegConfLinks
                       rl = CType(rde.Value, RegLinks)
                       Err.Clear()

                       Try
                           sIn = rl.wpdObj.link
                       Catch ex As Exception
                           Continue For
                       End Try

                       If Err.Number = 0 Then
                           Dim j As Integer
                           ' Mid(lnk, 2, j) always drops the first character and stops before any
                           ' "?". For "/cfg?a=1", "?" is at 5, so j is 3 and the result is "cfg".
                           ' For "/cfg", j is 3 and the result is also "cfg".
                           j = InStr(1, lnk, "?")
                           If j = 0 Then   'this config link does not have an additional option line
                               j = Len(lnk) - 1
                           Else
                               j -= 2
                           End If
                           If sIn = Mid(lnk, 2, j) Then
                               link_handled = True

                               ' The refusal page here is built with Web_UI_Util.PageTitle and
                               ' PageFooter rather than the page builder used in the first phase.
                               If CheckUserAccess(cAcessLevels.Guest) Then
                                   pageIn = Web_UI_Util.PageTitle("", rl.wpdObj.page_title, state.UserName, "", "", False, False, False, False, False, "logotable", Nothing)
                                   pageIn = pageIn & "<p><b>Guests are not authorized to access this feature</b></p>"
                                   pageIn = pageIn & Web_UI_Util.PageFooter(False, "")
                                   tcpsend_data(state, pageIn, "text/html")
                               Else
                                   If (gDebug And 512) = 512 Then
                                       fDEBUG_SERVER("tcpserver_Read->get page from plugin " & lnk)
                                   End If

                                   Try
                                       pageIn = gHSPI.GenPage(rl.wpdObj.plugInName, lnk, rl.obj_ref) 'this time used for plug in config links
                                   Catch ex As Exception
                                       WriteMon("Error", "Calling GenPage for plugin, link: " & lnk & " Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
                                   End Try

                                   If pageIn Is Nothing Then
                                       pageIn = ""
                                   End If

                                   If pageIn.ToUpper.Contains("HTTP/1.0") Or pageIn.ToUpper.Contains("HTTP/1.1") Then
                                       If (gDebug And 512) = 512 Then
                                           fDEBUG_SERVER("tcpserver_Read->Sending RAW page " & lnk)
                                       End If
                                       tcp_start_send(state, pageIn, True)
                                   Else
                                       'don't attach header and footer if a file is sent back
                                       If pageIn.Trim.StartsWith("\") Then
                                           If (gDebug And 512) = 512 Then
                                               fDEBUG_SERVER("tcpserver_Read->Sending file " & lnk)
                                           End If
                                           TCPSendFile(state, pageIn, False, False)
                                       Else
                                           If (gDebug And 512) = 512 Then
                                               fDEBUG_SERVER("tcpserver_Read->Adding header/footer and sending to client " & lnk)
                                           End If
                                           ' Plain HTML from the plugin is wrapped between the
                                           ' standard title and footer before it is sent.
                                           pageIn = Web_UI_Util.PageTitle("", rl.wpdObj.page_title, state.UserName, "", "", False, False, False, False, False, "logotable", Nothing) & pageIn
                                           pageIn = pageIn & Web_UI_Util.PageFooter(False, "")
                                           'Any remaining page should be html code and should be allowed to flow through here
                                           tcpsend_data(state, pageIn, "text/html")
                                       End If
                                   End If
                               End If
                               pageIn = ""
                           End If
                       End If
                   Next
               End If
           End If
       Catch ex As Exception
           WriteMon("Error", "Error processing plug-in config links for " & lnk & " requested by " & state.UserName & " from " & state.remoteip & ", at:" & CStr(Erl()) & ", " & ex.Message, "", 0, "HomeSeer", 0, True)
       End Try
   End Sub

End Class
