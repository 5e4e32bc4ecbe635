' Accepts HTTP connections on a plain TCP port and on a TLS port, reads request data
' asynchronously, and parses posted form bodies into name/value pairs. ListenThread and
' ListenThreadSSL each loop by starting one asynchronous accept and then blocking on allDone or
' allDoneSSL until the accept callback signals, so one accept is pending per listener at a time.
' The accept callbacks give each connection a StateObject with a rotating index from the shared
' intMax counter, taken under intMaxLock, and then start a read. ReadCallbackSSL decodes each
' chunk as UTF-8, hands it to ServerRead, and re-arms the read. GetFormData publishes its result
' through state.tPair and state.lPairs, and LoginUser and LogoutUser maintain gSessions under its
' SyncRoot lock.
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Web
Imports HomeSeerAPI
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Authentication

Partial Friend Class Web_Server
    ''' <summary>
    ''' Byte count passed to BeginReceive for plain connections; the TLS path reads up to
    ''' state.buffer.Length instead.
    ''' </summary>
    Public Const BufferSize As Integer = 8192

    ''' <summary>
    ''' Started and stopped by ListenThreadSSL and completed against in AcceptCallbackSSL, so both
    ''' must see the same instance.
    ''' </summary>
    Shared _ListenerSSL As TcpListener
    ''' <summary>
    ''' Reset before each BeginAccept and set by AcceptCallback on both its success and failure
    ''' paths, which is what lets the listen loop issue the next accept.
    ''' </summary>
    Public Shared allDone As ManualResetEvent
    ''' <summary>
    ''' Set by AcceptCallbackSSL as soon as the client is accepted, before the TLS handshake, so a
    ''' slow handshake does not hold up the next accept.
    ''' </summary>
    Public Shared allDoneSSL As ManualResetEvent


    ''' <summary>
    ''' Loaded once in ListenThreadSSL and presented by every handshake in AcceptCallbackSSL.
    ''' </summary>
    Private Shared serverCertificate As X509Certificate
    ''' <summary>
    ''' Guards the read-increment-wrap of intMax, because the plain and TLS accept callbacks can run
    ''' at the same time on pool threads.
    ''' </summary>
    Private Shared ReadOnly intMaxLock As New Object
    ''' <summary>
    ''' Parses a request body into state.tPair and state.lPairs. If a boundary is known, the body is
    ''' treated as multipart and split on it; otherwise it is read as urlencoded name=value pairs
    ''' joined by "&amp;". Pairs with blank names are dropped, and empty values are kept as "".
    ''' </summary>
    Public Sub GetFormData(ByVal sFormData As String, ByRef state As StateObject)
        Dim iStart As Integer
        Dim iEqual As Integer
        Dim iAPersand As Integer
        Dim sTemp As String = ""
        Dim i As Integer
        Dim iSemiColon As Integer

        Dim sName As String

        ' Any runtime error skips just the failing statement and carries on, so a bad header list
        ' or odd body still reaches the code that stores plist.
        On Error Resume Next

        ' a form data looks like this
        ' asdf=sdfsdfwer&frm=1&Page=OpModStatus.asp&DeviceMod_Address=8&DeviceMod_Group=47&DeviceMod_Status=True

        iStart = 1

        ' Cleared up front; each branch sets it again from plist at the end.
        state.lPairs = 0

        ' Turns Nothing into "" so the Length and Split calls below work on an empty body.
        If String.IsNullOrEmpty(sFormData) Then
            sFormData = ""
        End If


        fDEBUG_SERVER("GetFormData: Processing Form Data of length: " & sFormData.Length.ToString & " from Index=" & state.index.ToString)

        Dim boundary As String = ""
        Dim Lines() As String
        Dim line As String

        ' A boundary saved on the state takes precedence and is cleared so that it is used only
        ' once; otherwise it is looked up in the request headers.
        If String.IsNullOrEmpty(state.boundary) Then

            'get boundary string
            For Each line In state.hdrs
                sTemp = line
                sTemp = sTemp.ToLower
                ' The header line is lowercased before the search. For example, "Content-Type:
                ' multipart/form-data; boundary=----Ab1" yields the boundary "----Ab1", which is
                ' everything after the first "=" in the original line.
                i = InStr(sTemp, "multipart/form-data")
                If i <> 0 Then
                    iSemiColon = InStr(sTemp, "=")
                    If iSemiColon Then
                        boundary = Mid(line, iSemiColon + 1)
                        Exit For
                    End If

                End If
            Next
        Else
            boundary = state.boundary
            state.boundary = ""
        End If

        Dim plist As New List(Of Pair)()

        'if we have a boundary string, then this is multipart form data
        If Not String.IsNullOrEmpty(boundary) Then
            'get payload content to search for boundary - this could come from more than one Receive call
            Dim sPayload As String = state.post_data.ToString

            ' InStr is 1-based and returns 0 when the boundary is absent from the accumulated
            ' post_data.
            Dim iBoundary As Integer = InStr(sPayload, boundary)
            'if we don't find the boundary here, it may cross receive boundaries
            'adjust the state data by this amount
            If iBoundary = 0 Then
                ' Fallback: split only the data passed in, not the accumulated post_data.
                Lines = sFormData.Split(New String() {boundary}, StringSplitOptions.None)
            Else
                'adjust string
                sPayload = Mid(sPayload, iBoundary)
                ' Cutting at the first boundary drops any preamble, so Lines(0) is empty and is
                ' skipped by the blank-line check below.
                Dim str_array() As String = {boundary}
                Lines = sPayload.Split(str_array, StringSplitOptions.None)
            End If

            fDEBUG_SERVER("GetFormData: Parts=" & Lines.Length.ToString & ", Boundary=[" & boundary & "]")

            For i = 0 To UBound(Lines)
                Dim sPair As New Pair

                'split string on return-newline-newline to separate header from data
                iAPersand = InStr(Lines(i), vbCrLf & vbCrLf)
                ' Parts without a blank line between headers and body, such as the empty leading
                ' part or the closing "--" tail, are skipped.
                If iAPersand = 0 Then Continue For

                'everything before is the header section, which contains filename and 'name' value
                sTemp = Mid(Lines(i), 1, iAPersand - 1)
                ' With several header lines, split on CR and keep the first line that contains
                ' "name=" in any case. Lines after the first begin with LF, which is stripped
                ' further down. If no line matches, the whole header block is kept.
                If sTemp.Contains(vbCrLf) Then
                    Dim shdr As String = sTemp
                    Dim fnd As Boolean = False
                    Dim arr() As String = sTemp.Split(vbCr)
                    For Each line In arr
                        sTemp = line
                        If Not String.IsNullOrEmpty(sTemp) Then
                            If sTemp.ToLower.Contains("name=") Then
                                fnd = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not fnd Then
                        sTemp = shdr
                    End If
                End If
                iEqual = InStr(sTemp, "name=")

                If iEqual Then

                    'everything after the name=" portion is the name, already url decoded
                    sName = Mid(sTemp, iEqual + 5)

                    ' Example: from the header line Content-Disposition: form-data; name="file";
                    ' filename="a.txt", the text after "name=" is "file"; filename="a.txt", and
                    ' after quotes are removed the name is file; filename=a.txt.
                    sName = sName.Replace("""", "")

                    sPair.Name = sName

                Else
                    ' With no "name=" in the header text, the header text itself becomes the name.
                    sPair.Name = sTemp
                End If

                If String.IsNullOrEmpty(sPair.Name) Then
                    'если имени нет сейчас, оно могло быть передано ранее (при предыдущей серии оперций Receive), но в этом случае смыслового значения не имеет, поэтому присвоим ему значение пустой строки
                    sPair.Name = ""
                End If

                sPair.Name = sPair.Name.Replace(vbCr, "")
                sPair.Name = sPair.Name.Replace(vbLf, "")


                'everything after the two returnnewlines is the data
                sTemp = Mid(Lines(i), iAPersand + 4)

                'remove any file end boundary info (after newline dash dash)
                sTemp = sTemp.Replace(vbCrLf & "--", "")
                If String.IsNullOrEmpty(sTemp) Then
                    sTemp = ""
                End If
                sPair.Value = sTemp
                If String.IsNullOrEmpty(sPair.Value) Then
                    'if value is not yet provided (perhaps on a previous read()), assign it an empty value - cannot have empty name or empty value 
                    sPair.Value = ""
                End If

                ' A pair is kept only if its name is not blank; an empty value is allowed.
                If Not String.IsNullOrEmpty(sPair.Name) Then
                    If sPair.Name.Trim <> "" Then
                        'add only if it has a name
                        plist.Add(sPair)
                    End If
                End If

                ' Bit 512 of gDebug turns on per-item logging, with values cut to their first 50
                ' characters.
                If (gDebug And 512) = 512 Then
                    fDEBUG_SERVER(
                        "GetFormData(1): Item # " & i.ToString & " Name=[" & sPair.Name & "] Value(<50)=[" &
                        If(sPair.Value.Length < 50, sPair.Value, sPair.Value.Substring(0, 50)) & "]")
                End If

            Next i

            ' Both branches publish their result the same way: a zero-based array plus its length.
            state.lPairs = plist.Count
            state.tPair = plist.ToArray()


        Else
            'this is not multipart form data - just standard key-value pairs and data is urlencoded
            'Found Type as = ==>> application/x-www-form-urlencoded or is not provided
            iStart = 1

            Dim sSearch As String

            sSearch = sFormData


            Dim Pstart As Integer
            ' Pstart is the body length. Example: for "a=1&b=2" (length 7), the first pass yields
            ' a=1 and moves iStart to 5. The second pass finds no "&", so the value runs to 8 and
            ' yields b=2, and iStart becomes 9, which is at least 7, so the loop ends. A trailing
            ' "&" also ends the loop.
            Pstart = Len(sSearch)
            Dim cnt As Integer = 0
            Do
                iEqual = InStr(iStart, sSearch, "=")
                If iEqual < 1 Then
                    Exit Do
                End If

                Dim sPair As New Pair
                ' Names are URL-decoded with WebEncoding, and any CR or LF is stripped.
                sPair.Name = HttpUtility.UrlDecode(Mid(sSearch, iStart, iEqual - iStart), WebEncoding)
                If Not String.IsNullOrEmpty(sPair.Name) Then
                    sPair.Name = sPair.Name.Replace(vbCr, "")
                    sPair.Name = sPair.Name.Replace(vbLf, "")
                End If

                ' The "&" search starts at the "=", so in "a=b=c&d=1" the first value is "b=c".
                iAPersand = InStr(iEqual, sSearch, "&")
                If iAPersand < 1 Then
                    ' Without another "&" the value runs to the end of the string.
                    iAPersand = Len(sSearch) + 1
                End If

                sPair.Value = HttpUtility.UrlDecode(Mid(sSearch, iEqual + 1, iAPersand - iEqual - 1), WebEncoding)
                If String.IsNullOrEmpty(sPair.Value) Then
                    sPair.Value = ""
                End If

                If Not String.IsNullOrEmpty(sPair.Name.Trim) Then
                    plist.Add(sPair)
                End If

                iStart = iAPersand + 1
                If iStart >= Pstart Then
                    Exit Do
                End If
                cnt += 1
            Loop

            state.lPairs = plist.Count
            state.tPair = plist.ToArray()
        End If

    End Sub

    ''' <summary>
    ''' Runs the plain HTTP listener. It resolves the bind address, binds a TCP socket with a
    ''' backlog of 400, marks the server as running, and saves the port. It then loops on
    ''' asynchronous accepts until the thread is aborted or startup fails.
    ''' </summary>
    Private Shared Sub ListenThread()

        ' The host entry is used only to test whether gBindIP equals the IPv4 address GetIPv4_6
        ' returns for this host, which chooses the local-only messages.
        Dim serverHost As IPHostEntry = Dns.[GetHostEntry](gThisHostName)
        Dim localEndPoint As IPEndPoint
        Dim client As Sockets.Socket

        'After installing a new cert, the https site won't work. Possibly a problem with binding to ::0
        If gServerAddressBind Is Nothing Then
            ' With no configured binding, listen on every IPv4 interface.
            gBindIP = IPAddress.Any
        Else
            Dim servAddressBind As String = gServerAddressBind
            Try
                If servAddressBind = "(No Binding)" Then servAddressBind = "0.0.0.0"
                gBindIP = IPAddress.Parse(servAddressBind)
            Catch
                WriteMon("Error", "The web server could not bind to IP address """ & servAddressBind & """.  The address format is invalid", "", 0, "HomeSeer", 0, True)
                ' An unparsable address is logged and replaced by IPAddress.Any, so startup
                ' continues.
                gBindIP = IPAddress.Any
            End Try
            If Not (gBindIP.Equals(IPAddress.Any)) Then
                WriteMon("Web Server", "The web server has been bound specifically to IP address " & gBindIP.ToString, "", 0, "HomeSeer", 0, True)
            End If
        End If

        If gBindIP.Equals(GetIPv4_6(serverHost, AddressFamily.InterNetwork)) Then
            WriteMon("Web Server", "Web server remote access is disabled.  It can only be accessed from this computer", "", 0, "HomeSeer", 0, True)
        End If

        localEndPoint = Nothing
        Try
            ' IPEndPoint throws for a port outside 0 to 65535. localEndPoint then stays Nothing,
            ' and Bind below throws into the general handler.
            localEndPoint = New IPEndPoint(gBindIP, gWebSvrPort)
        Catch ex As Exception
            WriteMon("Warning", "Port number " & gWebSvrPort.ToString & " is invalid, trying " & (gWebSvrPort + 1).ToString, "", 0, "HomeSeer", 0, True)
        End Try

        client = Nothing
        Try
            client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            client.ReceiveBufferSize = 10000
        Catch ex As Exception
            WriteMon("Warning", "Could not create a socket using port " & gWebSvrPort.ToString & ", trying " & (gWebSvrPort + 1).ToString, "", 0, "HomeSeer", 0, True)
        End Try


        If gBindIP.Equals(IPAddress.Any) Then
            WriteMon("Web Server", "Web Server started on port " & gWebSvrPort.ToString, "", 0, "HomeSeer", 0, True)
        Else
            If gBindIP.Equals(GetIPv4_6(serverHost, AddressFamily.InterNetwork)) Then
                WriteMon("Web Server", "Web Server started on localhost, port " & gWebSvrPort.ToString, "", 0, "HomeSeer", 0, True)
            Else
                WriteMon("Web Server", "Web Server started on IP Address " & gBindIP.ToString & ", port " & gWebSvrPort.ToString, "", 0, "HomeSeer", 0, True)
            End If
        End If

        Try

            client.Bind(localEndPoint)
            ' A backlog of 400 pending connections. RunStatus and the saved port are updated only
            ' after Bind and Listen succeed.
            client.Listen(400)
            Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_RUNNING
            SaveConfigSetting("HomeSeer", "Settings", "gWebSvrPort", CObj(gWebSvrPort), False, "")

            While True
                allDone.Reset()

                Try
                    ' The listening socket travels as AsyncState so AcceptCallback can call
                    ' EndAccept on it. WaitOne blocks until that callback sets allDone.
                    client.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), client)
                Catch ex As Exception
                End Try
                allDone.WaitOne()
            End While

        Catch the_exception As Threading.ThreadAbortException
            'abort is called on the listener thread to stop the web server            
            Try
                client.Shutdown(SocketShutdown.Both)
                client.Close()
            Catch

            End Try
        Catch the_exception As SocketException
            ' The socket error code is kept for status reporting before the socket is closed.
            Web_UI_Util.ServerErrorCode = the_exception.ErrorCode
            If client IsNot Nothing Then client.Close()
            WriteMon("Warning", "Error starting web server, port in use? Are you running a web server on the designated port? Edit settings.ini in the Config folder and change gWebSvrPort=## to a different port #. " & the_exception.Message, "", 0, "HomeSeer", 0, True)
        Catch the_exception As Exception
            WriteMon("Error", "Web Server could not start: " & the_exception.Message, "", 0, "HomeSeer", 0, True)
            Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR
        End Try

        ' Reached after a start failure. A ThreadAbortException is re-raised by the runtime at the
        ' end of its Catch block, so an abort normally skips these lines.
        WriteMon("Warning", "Web Server Stopped", "", 0, "HomeSeer", 0, True)
        Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR

    End Sub

    ''' <summary>
    ''' Runs the TLS listener. The certificate is loaded first, and if that fails the thread returns
    ''' before binding and without changing RunStatus. Otherwise it follows the same address choice
    ''' as ListenThread and loops on TcpListener accepts.
    ''' </summary>
    Private Shared Sub ListenThreadSSL()
        Dim serverhost As IPHostEntry

        Try
            ' The password comes from configuration, with a built-in default when the setting is
            ' absent.
            Dim pw = GetConfigSetting("HomeSeer", "Settings", "gCertPW", "test")
            serverCertificate = New X509Certificate2(FixPath(gExePath & "\server.pfx"), pw)
        Catch ex As Exception
            WriteMon("Error", "Unable to access SSL certificate file: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Exit Sub
        End Try

        serverhost = Dns.[GetHostEntry](gThisHostName)
        'After installing a new cert, the https site won't work. Possibly a problem with binding to ::0
        If gServerAddressBind Is Nothing Then
            gBindIP = IPAddress.Any
        Else
            Dim servAddressBind As String = gServerAddressBind
            ' Unlike the plain listener, the "(No Binding)" mapping happens before the parse; the
            ' result is the same.
            If servAddressBind = "(No Binding)" Then servAddressBind = "0.0.0.0"
            Try
                gBindIP = IPAddress.Parse(servAddressBind)
            Catch
                WriteMon("Error", "The SSL web server could not bind to IP address """ & servAddressBind & """.  The address format is invalid", "", 0, "HomeSeer", 0, True)
                gBindIP = IPAddress.Any
            End Try
            If Not (gBindIP.Equals(IPAddress.Any)) Then
                WriteMon("Web Server", "The SSL web server has been bound specifically to IP address " & gBindIP.ToString, "", 0, "HomeSeer", 0, True)
            End If
        End If


        If gBindIP.Equals(GetIPv4_6(serverhost, AddressFamily.InterNetwork)) Then
            WriteMon("Web Server", "SSL Web server remote access is disabled.  It can only be accessed from this computer", "", 0, "HomeSeer", 0, True)
        End If
        Dim localEndPoint = New IPEndPoint(gBindIP, gWebSvrSSLPort)


        If gBindIP.Equals(IPAddress.Any) Then
            WriteMon("Web Server", "SSL Web Server started on port " & gWebSvrSSLPort.ToString, "", 0, "HomeSeer", 0, True)
        Else
            If gBindIP.Equals(GetIPv4_6(serverhost, AddressFamily.InterNetwork)) Then
                WriteMon("Web Server", "SSL Web Server started on localhost, port " & gWebSvrSSLPort.ToString, "", 0, "HomeSeer", 0, True)
            Else
                WriteMon("Web Server", "SSL Web Server started on IP Address " & gBindIP.ToString & ", port " & gWebSvrSSLPort.ToString, "", 0, "HomeSeer", 0, True)
            End If
        End If

        Try
            _ListenerSSL = New TcpListener(gBindIP, gWebSvrSSLPort)
            ' Starts listening with a backlog of 400.
            _ListenerSSL.Start(400)
            While True
                allDoneSSL.Reset()
                Try
                    ' A fresh state object is made before each accept and passed as AsyncState, so
                    ' AcceptCallbackSSL fills it for that one connection.
                    Dim state_Renamed As New StateObject
                    state_Renamed._IsSSL = True
                    _ListenerSSL.BeginAcceptTcpClient(New AsyncCallback(AddressOf AcceptCallbackSSL), state_Renamed)
                Catch
                End Try
                allDoneSSL.WaitOne()
            End While
        Catch the_exception As Threading.ThreadAbortException
            'abort is called on the listener thread to stop the web server            
            Try
                ' Stopping the listener ends any pending accept.
                _ListenerSSL.Stop()
            Catch

            End Try
        Catch the_exception As Exception
            WriteMon("Error", "SSL Web Server could not start: " & the_exception.Message, "", 0, "HomeSeer", 0, True)
            Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR
        End Try

        WriteMon("Warning", "SSL Webserver Stopped", "", 0, "HomeSeer", 0, True)
        Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR

    End Sub

    ''' <summary>
    ''' Finds an existing entry whose stored user matches and refreshes its login time, returning at
    ''' once. Otherwise it adds a new entry keyed by the user name. Exit Sub inside SyncLock still
    ''' releases the lock.
    ''' </summary>
    Public Sub LoginUser(ByVal user As String, ByVal realm As Integer)
        Dim session As session_entry
        Dim kvp As DictionaryEntry
        SyncLock gSessions.SyncRoot
            For Each kvp In gSessions
                session = CType(kvp.Value, session_entry)
                If session.user = user Then
                    'found the match
                    session.login_time = Date.Now
                    Exit Sub
                End If
            Next
        End SyncLock

        'no match was found
        session = New session_entry
        session.user = user
        session.login_time = Date.Now
        Try
            ' The lock was released after the scan, so ContainsKey is checked again before Add in
            ' case another thread added the same user in between. Add failures are ignored.
            SyncLock gSessions.SyncRoot
                If Not gSessions.ContainsKey(user) Then
                    gSessions.Add(user, session)
                End If
            End SyncLock

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Finds an entry by its stored user, then removes the key equal to that user name, which
    ''' matches how LoginUser keys entries.
    ''' </summary>
    Friend Sub LogoutUser(ByVal user As String)
        Dim kvp As DictionaryEntry
        SyncLock gSessions.SyncRoot
            For Each kvp In gSessions
                If CType(kvp.Value, session_entry).user = user Then
                    'found the match
                    gSessions.Remove(user)
                    glastiplogin = "" 'remove last iplogin field. next failed login shouldn't be counted twice (for different reasons)
                    ' Leaving right after Remove keeps the For Each from advancing over the
                    ' collection it just changed.
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pool-thread completion of BeginAccept. A failed EndAccept jumps to cleanup so the listen
    ''' loop is still released. Otherwise the new socket gets an index and a read of BufferSize
    ''' bytes, which continues in ReadCallback.
    ''' </summary>
    Private Shared Sub AcceptCallback(ByVal ar As IAsyncResult)
        ' Get the socket that handles the client request.
        Dim listener As Socket = DirectCast(ar.AsyncState, Socket)
        Dim handler As Socket
        Try
            handler = listener.EndAccept(ar)
        Catch ex As Exception
            WriteMon("Error", "AcceptCallback: " & ex.Message, "", 0, "HomeSeer", 0, True)
            GoTo cleanup
        End Try

        ' Create the state object.
        Dim state As New StateObject
        state.workSocket = handler
        SyncLock intMaxLock
            state.index = intMax
            intMax += 1
            ' The index wraps within 0 to 399. For example, intMax 399 gives index 399, and then
            ' 400 is reset to 0.
            If intMax = 400 Then intMax = 0
        End SyncLock
        Try
            If state.workSocket.Connected Then handler.BeginReceive(state.buffer, 0, BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
        Catch ex As Exception
            WriteMon("Warning", "Webserver accept callback: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
cleanup:
        ' Signals on every path, which lets ListenThread issue the next accept.
        allDone.Set()
    End Sub

    ''' <summary>
    ''' Completes a TLS accept, releases the listener loop early, wraps the connection in an
    ''' SslStream, and handshakes synchronously. On handshake failure both streams are closed and no
    ''' read is started.
    ''' </summary>
    Private Shared Sub AcceptCallbackSSL(ByVal ar As IAsyncResult)
        ' Get the socket that handles the client request.
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim handler As TcpClient
        Try
            handler = _ListenerSSL.EndAcceptTcpClient(ar)
        Catch ex As Exception
            WriteMon("Error", "AcceptCallback: " & ex.Message, "", 0, "HomeSeer", 0, True)
            GoTo cleanup
        End Try
        allDoneSSL.Set()
        state._tcpclientssl = handler
        state.workSocket = handler.Client
        SyncLock intMaxLock
            state.index = intMax
            ' Passing False for leaving the inner stream open means closing the SslStream also
            ' closes the underlying network stream.
            state._SSLStream = New SslStream(handler.GetStream(), False)
            intMax += 1
            If intMax = 400 Then intMax = 0
        End SyncLock
        Try
            ' The handshake runs synchronously after allDoneSSL is set, so the next accept does
            ' not wait for this handshake. Only TLS 1.2 is offered, no client certificate is
            ' requested, and revocation is not checked.
            state._SSLStream.AuthenticateAsServer(serverCertificate, False, SslProtocols.Tls12, False)
        Catch ex As Exception
            WriteMon("Error", "Authenticating SSL stream: " & ex.Message, "", 0, "HomeSeer", 0, True)
            If ex.InnerException IsNot Nothing Then
                WriteMon("Error", "Authenticating SSL stream inner exception: " & ex.InnerException.Message, "", 0, "HomeSeer", 0, True)
            End If
            state._SSLStream.Close()
            handler.Close()
            Exit Sub
        End Try

        Try
            ' Reads continue in ReadCallbackSSL into the whole buffer.
            If state._tcpclientssl.Connected Then state._SSLStream.BeginRead(state.buffer, 0, state.buffer.Length, New AsyncCallback(AddressOf ReadCallbackSSL), state)
        Catch ex As Exception
            WriteMon("Warning", "Webserver accept callback: " & ex.Message, "", 0, "HomeSeer", 0, True)

        End Try
        ' Success already set allDoneSSL above, so this return skips the second Set at cleanup.
        Exit Sub
cleanup:
        allDoneSSL.Set()
    End Sub

    ''' <summary>
    ''' Finishes one TLS read, decodes it, passes the text to ServerRead, and starts the next read.
    ''' A zero-byte read means the client closed, and both streams are closed.
    ''' </summary>
    Private Shared Sub ReadCallbackSSL(ByVal ar As IAsyncResult)
        Dim sTemp As String = ""

        Dim state As StateObject = Nothing
        Dim tcp As TcpClient = Nothing
        Try
            state = CType(ar.AsyncState, StateObject)
            tcp = state._tcpclientssl
        Catch ex As Exception
            WriteMon("Error", "In ReadCallback:" & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try


        Try

            ' Returns without calling EndRead when the connection is already gone.
            If tcp Is Nothing Then
                'client disconnected before we could handle the read callback
                Exit Sub
            End If
            If tcp.Connected = False Then
                'client disconnected before we could handle the read callback
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try

        Try
            Dim bytesRead As Integer
            bytesRead = state._SSLStream.EndRead(ar)

            If bytesRead > 0 Then
                ' A one-byte read is kept at buffer(0), and the next read fills from offset 1. If
                ' the next read returns 99 bytes, n becomes 100 and the saved byte is decoded with
                ' them.
                If bytesRead = 1 Then
                    'Work around for unterminated newline by some browsers
                    state._BytesBuffered = 1   'Looks like we got end of line (newline)
                    state._SSLStream.BeginRead(state.buffer, 1, state.buffer.Length - 1, New AsyncCallback(AddressOf ReadCallbackSSL), state)
                    'handle last newline character on next read
                Else


                    ' There  might be more data, so store the data received so far.
                    Dim dec As Decoder = utf8Decoders.GetValue(state, Function(st As StateObject) System.Text.Encoding.UTF8.GetDecoder())
                    ' One decoder per state object, created on first use by the factory passed to
                    ' GetValue. It holds a multi-byte UTF-8 sequence split across reads until the
                    ' rest arrives. n is capped at the buffer length.
                    Dim n As Integer = Math.Min(bytesRead + state._BytesBuffered, state.buffer.Length)
                    ' The array is sized by GetCharCount, and the string takes only the count
                    ' GetChars reports.
                    Dim chars(dec.GetCharCount(state.buffer, 0, n) - 1) As Char
                    sTemp = New String(chars, 0, dec.GetChars(state.buffer, 0, n, chars, 0))
                    state.bytesRead = bytesRead + state._BytesBuffered


                    ' Bit 512 of gDebug also dumps the raw received bytes, tagged with the
                    ' connection index.
                    If gDebug And 512 Then
                        Try
                            Dim bbuf(bytesRead) As Byte
                            Array.Copy(state.buffer, bbuf, bytesRead)
                            WriteServerData(state.index, bbuf)
                        Catch
                        End Try
                    End If

                    Try
                        ' Errors from ServerRead are ignored so the connection keeps reading.
                        gWebServer.ServerRead(sTemp, state)
                    Catch
                    End Try

                    Try
                        ' The next read starts at offset 0 and overwrites the buffer contents just
                        ' handled.
                        If state._tcpclientssl.Connected Then state._SSLStream.BeginRead(state.buffer, 0, state.buffer.Length, New AsyncCallback(AddressOf ReadCallbackSSL), state)
                    Catch
                    End Try
                End If

            Else
                'client closed the connection

                state._SSLStream.Close()
                tcp.Close()

            End If
        Catch ex As Exception
            ' Any read or decode error closes the TLS stream and the client.
            Console.WriteLine("Webserver read (socket): " & ex.ToString)
            fDEBUG_SERVER("Web Server ex0 Exception: " & ex.Message)
            Try
                state._SSLStream.Close()
                tcp.Close()
            Catch
            End Try

        End Try


    End Sub

End Class
