' Processes each chunk of bytes read from a client connection and drives the whole request through
' to a reply. ServerRead counts the bytes of the request, finds the client's address, applies IP
' blocking and parses the headers through ServerRead_GetHeaders. It then decides which requests
' skip the login and authorizes the rest through cookies, headers or a MyHS user cookie. POST
' bodies are accumulated in the StateObject across calls until the expected length arrives and are
' then handed to ServerPost. GET requests go through static files, the registration redirect,
' authorization errors, built-in pages, registered links and finally file-type handlers.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports HomeSeerAPI
Imports System.Web
Imports HomeSeer.PluginSdk.Logging

Partial Class Web_Server
    ''' <summary>
    ''' Lets the missing-MyHS-user warning be logged only once per instance instead of on every
    ''' request.
    ''' </summary>
    Dim UserMissingMessageDisplayed As Boolean
    Public Shared data As String
    ''' <summary>
    ''' Called once per read. Progress of a request across calls lives in state: TotalBytes,
    ''' PreIndex, post_data, post_array and post_len.
    ''' </summary>
    Public Sub ServerRead(sdata As String, state As StateObject)
        Dim ts As Boolean
        Dim h As String = ""
        Dim g As String = ""
        Dim i As String
        Dim pos As Integer
        Dim pos2 As Integer
        Dim pData() As String
        Dim localpage As Boolean
        Dim NeedToLogIn As Boolean
        Dim e As Net.IPEndPoint
        Dim e2 As Net.IPEndPoint
        Dim lipa As Net.IPAddress
        Dim ripa As Net.IPAddress
        Dim localclient As Boolean
        Dim post_data As String = ""
        Dim track As IPAddressTrack = Nothing
        Dim PostHeadLen As Integer
        Dim DoPost As Boolean
        Dim x() As Byte = Nothing

        ' With Resume Next, any runtime error skips to the next statement. For example, when
        ' MYHSClientID is not 0, ripa stays Nothing and the debug lines that use it fail silently.
        On Error Resume Next
        If String.IsNullOrEmpty(sdata) Then
            sdata = ""
        End If
        If (Global_Vars.gDebug And 512) = 512 Then
            Global_Utils.fDEBUG_TRACE("Enter ServerRead (Index: " & state.index.ToString & ", Len=" & sdata.Length.ToString & ")")
        End If
        ' Bytes add up while the index stays the same, and a new index starts the count again. For
        ' example, reads of 1000 and then 500 bytes on one index give 1500.
        If state.index = state.PreIndex Then
            state.TotalBytes += sdata.Length
        Else
            state.PreIndex = state.index
            state.TotalBytes = sdata.Length
        End If
        ' Socket endpoints are read only for direct clients (MYHSClientID 0). For other clients
        ' gHostIP is used in place of both addresses below.
        If state.MYHSClientID = 0 Then
            e = state.workSocket.RemoteEndPoint
            ripa = e.Address
            Dim addrfam8 As Net.Sockets.AddressFamily = e.AddressFamily
            e2 = state.workSocket.LocalEndPoint
            lipa = e2.Address
        End If

        If state.MYHSClientID = 0 Then
            state.remoteip = ripa.ToString
            Global_Vars2.gLastLoggedInRemoteIP = ripa.ToString
        Else
            Global_Vars2.gLastLoggedInRemoteIP = Global_Vars2.gHostIP
        End If

        If state.MYHSClientID = 0 Then
            If IPBlock_Enabled = True Then
                track = Nothing
                ' The host's own address is never tracked or blocked.
                If Global_Vars2.gHostIP <> ripa.ToString Then
                    track = Add_Check_IP(ripa)
                    If Not track Is Nothing Then
                        If track.Status = IPAddressTrack.IPAT_Status.Block Then
                            If (Global_Vars.gDebug And 512) = 512 Then
                                Global_Utils.fDEBUG_SERVER("Read: Blocking IP " & ripa.ToString)
                            End If
                            ' A blocked client's socket is closed with no reply at all.
                            state.workSocket.Close()
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        localpage = False
        If (Global_Vars.gDebug And 512) = 512 Then
            Global_Utils.fDEBUG_SERVER("  ")
            Global_Utils.fDEBUG_SERVER("=========================================================")
            Global_Utils.fDEBUG_SERVER("Read Start: Data Arrival #" & state.index.ToString)
            Global_Utils.fDEBUG_SERVER("Read Start: From IP=" & ripa.ToString)
            Global_Utils.fDEBUG_SERVER("Read Start: Data Length=" & sdata.Length.ToString)
            Global_Utils.fDEBUG_SERVER("Read Start: Data (Up to 50)=" & IIf(sdata.Length > 50, Left(sdata, 50), sdata))
            Global_Utils.fDEBUG_SERVER("=========================================================")
        End If
        If (Global_Vars.gDebug And 512) = 512 Then
            Global_Utils.fDEBUG_SERVER("Read: Getting headers.")
        End If
        PostHeadLen = 0
        ' ServerRead_GetHeaders fills state.hdrs and returns, through ByRef arguments, DoPost, the
        ' text body part, the header length and the raw body bytes in x.
        ServerRead_GetHeaders(state, DoPost, post_data, sdata, PostHeadLen, x)
        ' state.hdrs is a 1-based Collection whose first entry is the request line. With one entry
        ' or none, this read ends without a reply.
        If state.hdrs.Count <= 1 Then
            If (Global_Vars.gDebug And 512) = 512 Then
                Global_Utils.fDEBUG_TRACE("Exit  ServerRead(1)")
                Global_Utils.fDEBUG_SERVER("------------------")
                Global_Utils.fDEBUG_SERVER("  Read: EXIT (1)")
                Global_Utils.fDEBUG_SERVER("------------------")
            End If
            Exit Sub
        End If

        i = state.hdrs(1).ToString

        ' A GET or HEAD goes on to be processed only when ServerRead_GetHeaders set DoPost.
        ' Otherwise the read ends here.
        If i.ToUpper.StartsWith("GET") Or i.ToUpper.StartsWith("HEAD") Then
            If DoPost = False Then
                If (Global_Vars.gDebug And 512) = 512 Then
                    Global_Utils.fDEBUG_TRACE("Exit  ServerRead(2)")
                    Global_Utils.fDEBUG_SERVER("------------------")
                    Global_Utils.fDEBUG_SERVER("  Read: EXIT (2)")
                    Global_Utils.fDEBUG_SERVER("------------------")
                End If
                Exit Sub
            End If
        ElseIf i.ToUpper.StartsWith("OPTIONS") Then
            If (Global_Vars.gDebug And 512) = 512 Then
                Global_Utils.fDEBUG_TRACE("Exit  ServerRead(3)")
                Global_Utils.fDEBUG_SERVER("------------------")
                Global_Utils.fDEBUG_SERVER("  Read: EXIT (3)")
                Global_Utils.fDEBUG_SERVER("------------------")
            End If
            Exit Sub
        ElseIf i.ToUpper.StartsWith("POST") Then
            If (Global_Vars.gDebug And 512) = 512 Then
                Global_Utils.fDEBUG_SERVER("Found POST")
            End If
            ' Records the path as gLastPage. For example, "POST /page?x=1 HTTP/1.1" gives
            ' "/page?x=1", which ServerPost later resends as its default answer.
            pos = InStr(1, i, "/")
            If pos <> 0 Then
                g = Mid(i, pos)
                pos = InStr(1, g, " ")
                If pos <> 0 Then
                    g = Mid(g, 1, pos - 1)
                    Global_Vars2.gLastPage = g
                End If
            End If
            ' A POST whose body has not started yet ends here, and the body is picked up on later
            ' reads.
            If post_data = "" Then
                If (Global_Vars.gDebug And 512) = 512 Then
                    Global_Utils.fDEBUG_SERVER("Read: (POST) Exiting due to no more data.")
                    Global_Utils.fDEBUG_TRACE("Exit  ServerRead(4)")
                    Global_Utils.fDEBUG_SERVER("------------------")
                    Global_Utils.fDEBUG_SERVER("  Read: EXIT (4)")
                    Global_Utils.fDEBUG_SERVER("------------------")
                End If
                Exit Sub
            End If
        End If
        If (Global_Vars.gDebug And 512) = 512 Then
            Global_Utils.fDEBUG_SERVER("Checking if local IP address")
        End If
        If state.MYHSClientID = 0 Then
            localclient = ServerRead_is_local_add(ripa, lipa)
        Else
            localclient = True
        End If

        g = state.hdrs(1).ToString.ToUpper
        ' For example, "GET /A.PNG HTTP/1.1" is kept, while "GET /A.PNG?V=2 HTTP/1.1" and a line
        ' with extra spaces become "".
        Dim gt As String = If(g.Contains("?") OrElse g.Split(" "c).Length <> 3, "", g) ' the tests below that let a page through without a login: on a plain request line alone, not on one with a query

        If gt.Contains("GET / HTTP") And gStartWithCustom And (gCustomPageFile1.Trim <> "") And (gCustomPassword = False) Then
            If (Global_Vars.gDebug And 512) = 512 Then
                Global_Utils.fDEBUG_SERVER("Authorized by Custom Start Page No Password")
            End If
            ' A True NeedToLogIn means the request is allowed through, in this branch and in every
            ' test below.
            NeedToLogIn = True
        ElseIf gt.Contains(".WML HTTP") Then
            If (Global_Vars.gDebug And 512) = 512 Then
                Global_Utils.fDEBUG_SERVER("Authorized by WML")
            End If
            NeedToLogIn = True
        ElseIf gt.Contains(" HTTP") Then
            ' The extension must sit directly before " HTTP". The line is uppercased, so the tests
            ' are in effect case-insensitive.
            If gt.Contains(".ZIP HTTP") Or gt.Contains(".JPG HTTP") Or gt.Contains(".WAV HTTP") Or gt.Contains(".JPEG HTTP") Or gt.Contains(".MOV HTTP") Or gt.Contains(".WMA HTTP") Or gt.Contains(".GIF HTTP") Or gt.Contains(".CSS HTTP") Or gt.Contains(".MP3 HTTP") Or gt.Contains(".MPG HTTP") Or gt.Contains(".MPEG HTTP") Or gt.Contains(".PNG HTTP") Or gt.Contains(".SVG HTTP") Or gt.Contains(".WMV HTTP") Or gt.Contains(".ICO HTTP") Or gt.Contains(".AVI HTTP") Then
                Global_Utils.fDEBUG_SERVER("Authorized by MEDIA")
                NeedToLogIn = True
            End If
        End If

        ' gNeedToLogIn forces one 401 challenge and clears the current user. It resets itself, and
        ' requests that skip the login do not trigger it.
        If gNeedToLogIn = True And Not NeedToLogIn Then
            gNeedToLogIn = False
            h = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=" & Chr(34) & "HomeSeer" & gLcnt.ToString & Chr(34) & vbCrLf & vbCrLf
            Send(state, h)
            gLastLoggedInUser = ""
            SetCurrentUserObj(gLastLoggedInUser)
            Exit Sub
        End If

        ' Requests that skip the login also skip cookie and authorization parsing.
        If Not NeedToLogIn Then
            ServerRead_GetCookies(state)
            ServerRead_GetAuthorization(state, NeedToLogIn, localclient, ripa)
            If (state.MYHSClientID <> 0) Then
                ' For MyHS connections, a non-empty decrypted user cookie logs that user in and
                ' copies the name and rights into state. A user unknown to the system gets the
                ' one-time warning.
                For Each p As Pair In Global_Vars2.gCookiePairs
                    If p.Name.ToLower = "user" Then
                        Dim STREncrypter As HomeSeerAPI.AES = New HomeSeerAPI.AES("REPLACE_WITH_COOKIE_KEY")
                        Dim EncUser As String = STREncrypter.DecryptFromBase64(p.Value)
                        If EncUser <> "" Then
                            gLastLoggedInUser = EncUser
                            SetCurrentUserObj(gLastLoggedInUser)
                            LoginUser(EncUser.ToLower, gLcnt)
                            state.UserName = gCurrentUserObj.username
                            state.UserRights = gCurrentUserObj.Rights
                            NeedToLogIn = True
                            localclient = False
                            If Not CheckUserOnlyExists(EncUser) Then
                                If Not Me.UserMissingMessageDisplayed Then
                                    Me.UserMissingMessageDisplayed = True
                                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "A remote user from MyHS has connected but the user " & EncUser & " has not been added to your system so the rights are being set to guest. Please add this user in setup to give them the proper access.")
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' g is the uppercased request line, so actionpage is compared as "/LOGIN".
        Dim pg() As String = g.Split(" ")
        Dim actionpage As String = ""
        If pg IsNot Nothing Then
            If pg.Length >= 2 Then
                actionpage = pg(1)
            End If
        End If
        ' Requests still unauthorized, other than the login page, fall back to the local-user
        ' rules keyed by the client IP (or gHostIP for MyHS).
        If NeedToLogIn = False And actionpage <> "/LOGIN" Then
            If state.MYHSClientID = 0 Then
                ServerRead_SetLocalUser(state, NeedToLogIn, localclient, ripa.ToString)
            Else
                ServerRead_SetLocalUser(state, NeedToLogIn, localclient, gHostIP)
            End If
        End If
        ' Only requests left unauthorized count as a hit against the client's IP record.
        If (state.MYHSClientID = 0) AndAlso (IPBlock_Enabled = True) Then
            If Not NeedToLogIn Then
                If Not track Is Nothing Then track.Hit()
            End If
        End If
        If i.Contains("POST") Then
            ' Each body chunk is appended both as text and as bytes. Past 5000000 bytes, the byte
            ' buffer is appended to temp\post<file_index> and both buffers are emptied; ServerPost
            ' writes the remainder when the upload completes.
            If post_data <> "" Then 'had to change to allow for zero length name value pairs normally only in special fiels but possible
                Dim hasboundary As Boolean = False
                If Not state.boundary = "" Then hasboundary = True
                state.post_data.Append(post_data)
                state.post_array_length += x.Length
                state.post_array = MergeByteBuffers(state.post_array, x, x.Length)
                If state.post_array.Length > 5000000 Then
                    AppendAllBytes(FixPath(gExePath & "\temp\post" & state.file_index.ToString), state.post_array)
                    state.post_array = Nothing
                    state.post_array = New Byte() {}
                    state.post_data.Clear()
                End If
                Dim OldHeadLen As Integer = PostHeadLen
                ' For multipart bodies, the header length becomes the boundary length times the
                ' number of split parts. For example, a 40-character boundary splitting into 3
                ' parts gives 120. The value is only logged.
                If hasboundary = True Then
                    If state.post_data IsNot Nothing Then
                        Dim newno() As String = {state.boundary}
                        Dim arlen() As String = state.post_data.ToString.Split(newno, StringSplitOptions.None)
                        If arlen Is Nothing Then
                            PostHeadLen = state.boundary.Length
                        Else
                            PostHeadLen = state.boundary.Length * arlen.Length
                        End If
                    End If
                    If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("tcpserver_Read->POST " & i & ", HeadLen (Old)=" & OldHeadLen.ToString & ", (New)=" & PostHeadLen.ToString)
                End If
                If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("tcpserver_Read->POST " & i & ", Just Received: " & post_data.Length.ToString & ", Current Total: " & state.post_data.Length.ToString & ", Expected Total: " & state.post_len.ToString & ", New Method=" & state.TotalBytes.ToString)
                ' The POST is complete when the bytes collected reach post_len, or, for multipart,
                ' when the bytes read for this request index reach it. Until then each read only
                ' accumulates.
                If state.post_array_length >= state.post_len Or (hasboundary = True AndAlso state.TotalBytes >= state.post_len) Then
                    If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Read: (POST) POST_END")
                    pData = i.Split(" ")
                    Dim r As String = pData(1)
                    ts = False
                    If NeedToLogIn = True Then
                        ts = True
                    Else
                        If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Not Authorized - getting login(1)")
                        g = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=" & Chr(34) & "HomeSeer" & gLcnt.ToString & Chr(34) & vbCrLf & vbCrLf
                        state.DevBookmark = 0
                        Send(state, g)
                    End If
                    If ts = True Then
                        ' Only the text collected since the last spill is passed. For large
                        ' uploads the rest is already in the temp file.
                        ServerPost(state, state.post_data.ToString, i, NeedToLogIn)
                    Else
                        g = PageError(RM.GS("UnAuthorized"), "#FF0000", RM.GS("Secondary_authorization"))
                        tcp_start_send(state, g, True)
                    End If
                    ' post_len is set back to a large value. If it stayed small, the next chunk on
                    ' this state would satisfy the completion test at once.
                    state.post_data.Length = 0
                    state.post_len = 999999
                    If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Read: (POST) POST_ACTION_DONE")
                End If
            Else
                If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("tcpserver_Read->POST " & i)
            End If
        ElseIf gWebPostOnly = True Then
            state.workSocket.Shutdown(Net.Sockets.SocketShutdown.Both)
            state.workSocket.Close()
            If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("POST only exit")
        Else
            If Not NeedToLogIn Then
                If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Not Authorized - getting login(2)")
                h = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=" & Chr(34) & "HomeSeer" & gLcnt.ToString & Chr(34) & vbCrLf & vbCrLf
                state.DevBookmark = 0
                Send(state, h)
                Exit Sub
            End If
            i = state.hdrs(1).ToString
            If i.Contains("HEAD") Then
                If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("tcpserver_Read->HEAD " & i)
                ' Takes the path between the first two spaces. For example, "HEAD /a.html
                ' HTTP/1.1" gives "/a.html".
                pos = InStr(1, i, " ")
                pos2 = InStr(pos + 1, i, " ")
                g = Mid(i, pos, pos2 - pos).Trim
                TCPSendFile(state, g, True, False)
            ElseIf Not (i.Contains("GET")) Then
                If gWebSvrLogErrorsEnabled Then
                    WriteMon("Web Server", " Got data but was not PUT or GET, from: " & ripa.ToString & " Data: " & i, "", 0, "HomeSeer", 0, True)
                    state.workSocket.Shutdown(Net.Sockets.SocketShutdown.Both)
                    state.workSocket.Close()
                End If
                If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Not PUT or GET exit")
            Else
                Dim tss As String = "" ' this can contain a file extension if it is not a gif or html ie: css or vbs
                Dim QueryString As String = ""
                If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("tcpserver_Read->GET " & i)
                pos = InStr(1, i, "?")
                ' The pairs are cleared first so that a GET without a query carries no pairs from
                ' an earlier request.
                state.lPairs = 0
                If pos <> 0 Then
                    QueryString = Mid(i, pos + 1)
                    pos2 = InStr(pos, i, " ")

                    GetFormData(Mid(i, pos + 1, pos2 - pos - 1), state)
                End If
                pos = InStr(1, i, " ")
                pos2 = InStr(pos + 1, i, " ")
                ' Takes the path with its query. The extension in tss runs from the first '.' of
                ' the path. For example, "GET /x.css?v=1 HTTP/1.1" gives g "/x.css?v=1" and tss
                ' ".CSS".
                g = Mid(i, pos, pos2 - pos).Trim
                pos = g.IndexOf("?")
                If (pos >= 0) Then
                    tss = g.Substring(0, pos)
                    If tss.Contains(".") Then
                        tss = tss.Substring(tss.IndexOf("."))
                        tss = tss.ToUpper
                    Else
                        tss = ""
                    End If
                ElseIf g.Contains(".") Then
                    tss = g.Substring(g.IndexOf("."))
                    tss = tss.ToUpper
                Else
                    tss = ""
                End If
                ' Static assets are sent before the registration and authorization checks below.
                If (tss = ".JS") Or (tss = ".CSS") Or (tss = ".PNG") Or (tss = ".GIF") Or (tss = ".ICO") Or (tss = ".JPG") Or (tss = ".SVG") Then

                    TCPSendFile(state, g, False, False)
                    If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Sending js document exit.")
                ElseIf gDisplayRegistrationPage Then
                    gDisplayRegistrationPage = False
                    state.redirect = "/register.html?page=userinfo"
                    TCPSendRedirect(state, state.redirect)
                    Exit Sub
                ElseIf (Not g.Trim.ToUpper.EndsWith(".JPG") And Not g.Trim.ToUpper.EndsWith(".CSS") And Not g.Trim.ToUpper.EndsWith(".GIF") And Not g.Trim.ToUpper.EndsWith(".JPEG") And Not g.Trim.ToUpper.EndsWith(".JS") And Not g.Trim.ToUpper.EndsWith(".SVG") And Not g.Trim.ToUpper.EndsWith(".PNG")) AndAlso (Not clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTER_FREE) AndAlso (g.Trim.ToLower <> "/about") AndAlso (Not g.Trim.ToLower.Contains("/register.html")) AndAlso (Not g.Trim.ToLower.StartsWith("/json?request=register")) AndAlso clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTER_REQUIRED Then
                    state.redirect = "/register.html"
                    TCPSendRedirect(state, state.redirect)
                    Exit Sub
                Else
                    Dim passpage As Boolean = False
                    If NeedToLogIn Then passpage = True
                    ' Any path containing "../" is refused as unauthorized.
                    If g.Contains("../") Then NeedToLogIn = False
                    If Not NeedToLogIn Then
                        ' if NeedToLogin = 0 then user did not provide correct Username and Password 
                        g = PageError(RM.GS("UnAuthorized"), "#FF0000", RM.GS("You_must_provide"))
                        tcp_start_send(state, g, True)
                        If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("NOT Authorized exit")
                    ElseIf Not passpage Then
                        g = PageError(RM.GS("UnAuthorized"), "#FF0000", "Secondary authorization denies access to this site.(2)")
                        tcp_start_send(state, g, True)
                        If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("NOT Secondary Authorized exit")
                    Else
                        ' built in site pages
                        If NeedToLogIn = True And g = "/login" Then g = "/"
                        ' The root page serves the custom start page by its type (ASP.NET, script
                        ' or plain file) when one is configured. Otherwise it is switched to
                        ' /devices.html.
                        If g = "/" Then
                            gPageViews = gPageViews + 1
                            If gStartWithCustom Then
                                If gCustomPageFile1.ToLower.Contains(".aspx") Then
                                    Dim qpos As Integer = InStr(gCustomPageFile1, "?")
                                    If qpos > 0 Then QueryString = Mid(gCustomPageFile1, qpos + 1)
                                    If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Calling handle_aspnet for custom web page 1")
                                    handle_aspnet(state, "/" & gCustomPageFile1, QueryString, "GET")
                                ElseIf gCustomPageFile1.ToLower.Contains(".vbs") Or gCustomPageFile1.ToLower.Contains(".asp") Or gCustomPageFile1.ToLower.Contains(".vbh") Or gCustomPageFile1.ToLower.Contains(".vben") Or gCustomPageFile1.ToLower.Contains(".ash") Then
                                    If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Calling handle_script for custom web page 1")
                                    handle_script(state, "/" & gCustomPageFile1, True)
                                Else
                                    If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Sending custom web page 1")
                                    TCPSendFile(state, "\" & gCustomPageFile1, False, False)
                                End If
                            Else
                                If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Returning status page.")
                                g = "/devices.html"
                            End If
                        End If
                        If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("tcpserver_Read->get page " & g)
                        gPageViews = gPageViews + 1

                        Dim handled As Boolean
                        ' The built-in pages get the local IP, or gHostIP for MyHS clients, and
                        ' report through handled whether they replied.
                        If state.MYHSClientID = 0 Then
                            ServerRead_BigCaseStatement(state, handled, tss, g, lipa.ToString)
                        Else
                            ServerRead_BigCaseStatement(state, handled, tss, g, gHostIP)
                        End If
                        If handled Then Exit Sub

                        If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Checking Registered Links")
                        ServerRead_Handle_Registered_Links(state, handled, g)
                        If handled Then Exit Sub

                        ' Last fallback, by extension: HTML files, scripts and ASP.NET pages each
                        ' go to their own handler. Anything else is sent as a file with its query
                        ' removed.
                        If (tss = ".HTM") Or (tss = ".HTML") Then
                            TCPSendFile(state, g, False, False)
                            gPageViews = gPageViews + 1
                            If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Sending HTM document exit.")
                        ElseIf (tss = ".VBS") Or (tss = ".VBH") Then
                            If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Calling handle_script for VBS or VBH script - exit.")
                            handle_script(state, g, True)
                        ElseIf (tss = ".ASP") Or (tss = ".ASH") Then
                            gPageViews = gPageViews + 1
                            If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Calling handle_script for ASP or ASH script - exit.")
                            handle_script(state, g, True)
                        ElseIf (tss = ".ASPX") Or (tss = ".AXD") Or (tss = ".ASMX") Then
                            gPageViews = gPageViews + 1
                            If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("Calling handle_aspnet for ASPX or AXD page - exit.")
                            handle_aspnet(state, g, QueryString, "GET")
                        Else
                            If (Global_Vars.gDebug And 512) = 512 Then Global_Utils.fDEBUG_SERVER("No match to built-in pages, registered links, or files - exit - sending: " & g)
                            If g.Contains("?") Then g = g.Substring(0, g.IndexOf("?"))
                            TCPSendFile(state, g, False, False)
                        End If
                    End If
                End If
            End If
        End If

        If (Global_Vars.gDebug And 512) = 512 Then
            Global_Utils.fDEBUG_SERVER("-------------------")
            Global_Utils.fDEBUG_SERVER("  Read: DONE EXIT")
            Global_Utils.fDEBUG_SERVER("-------------------")
        End If
        If (Global_Vars.gDebug And 512) = 512 Then
            Global_Utils.fDEBUG_TRACE("Exit  ServerRead (Index: " & state.index.ToString & ")")
        End If
    End Sub
End Class
