Option Strict Off
Option Explicit On

Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web
Imports HomeSeerAPI

''' <summary>
''' The web server's start and stop, the reading of a request's headers, the GET switch (legacy
''' pages, the JSON requests, the page builders by name), the IP blocker's list, and the lists of
''' the pages that plug-ins register.
''' </summary>
Partial Friend Class Web_Server

    ''' <summary>
    ''' What the current user may do on a page, as GetPageSecurity answers it: 0 no access, 1 full
    ''' (administrator) access, 2 normal access.
    ''' </summary>
    Public Enum PageSecurity As Short
        NoAccess = 0
        Admin = 1
        Normal = 2
    End Enum

    ''' <summary>User rights as bits of Users.Rights (CheckUserAccess(cAcessLevels.Guest) is True for a guest).</summary>
    Friend Enum cAcessLevels As Integer
        Guest = USER_GUEST
        Admin = USER_ADMIN
        Local = USER_LOCAL
        Normal = USER_NORMAL
    End Enum

    ''' <summary>The bits of gDebug that the script pages test.</summary>
    <Flags()>
    Friend Enum debug_types As Integer
        DebugASP = DEBUG_SCRIPTS
        DebugTrace = DEBUG_TRACE
        DebugServer = DEBUG_SERVER
    End Enum

    ''' <summary>The prefix of the product's own page files in the html folder ("" for none).</summary>
    Friend Shared sOEM As String = ""

    ''' <summary>
    ''' A registered plug-in page. The old fields: obj_ref is the object the page was registered
    ''' with (its link and linktext), plugin_name the plug-in's name.
    ''' </summary>
    Partial Public Class RegLinks
        Public obj_ref As Object
        Public plugin_name As String = ""
    End Class

    ''' <summary>
    ''' Turns the fields of an uploaded form (co) back into post data: cp gives "name=value" for a
    ''' name, both url-encoded.
    ''' </summary>
    Friend Class aa
        Public co As NameValueCollection

        Public Sub New(ByVal c As NameValueCollection)
            co = c
            If co Is Nothing Then co = New NameValueCollection
        End Sub

        Public Function cp(ByVal key As String) As String
            Return HttpUtility.UrlEncode(If(key, "")) & "=" & HttpUtility.UrlEncode(If(co(key), ""))
        End Function
    End Class

    ''' <summary>The help links that plug-ins register (link = URL of the help page).</summary>
    Friend Shared gRegHelpLinks As New List(Of RegLinks)

    ''' <summary>Addresses seen by the IP blocker, by address text.</summary>
    Private Shared IPTracks As New Dictionary(Of String, IPAddressTrack)

    ''' <summary>Request headers that arrived without their ending blank line, by connection.</summary>
    Private Shared PendingHeaders As New Runtime.CompilerServices.ConditionalWeakTable(Of StateObject, StringBuilder)

    Private Shared PagesCreated As Boolean

    ''' <summary>How long a temporarily blocked address stays blocked.</summary>
    Friend Shared ReadOnly Property IPBlock_BlockTime As TimeSpan
        Get
            Return New TimeSpan(0, Math.Max(IPBlock_BlockTimeMinutes, 0), 0)
        End Get
    End Property

    ''' <summary>How close together failures must come to count towards a block.</summary>
    Friend Shared ReadOnly Property IPBlock_Fail_Interval As TimeSpan
        Get
            Return New TimeSpan(0, 0, Math.Max(IPBlock_Fail_IntervalSeconds, 0))
        End Get
    End Property

    Public Sub New()
        errorPages = New List(Of String)
        templateLock = New Object
        If WebEncoding Is Nothing Then WebEncoding = New UTF8Encoding(False)
        If gRegLinks Is Nothing Then gRegLinks = New List(Of RegLinks)
    End Sub

#Region "Start and stop"

    ''' <summary>
    ''' Creates and registers the web pages, then starts the listener thread (and the SSL listener
    ''' when it is enabled). The caller waits until RunStatus leaves RUN_STATUS_NOT_STARTED.
    ''' </summary>
    Public Sub StartHTTPServer()
        If allDone Is Nothing Then allDone = New ManualResetEvent(False)
        If allDoneSSL Is Nothing Then allDoneSSL = New ManualResetEvent(False)
        If gRegLinks Is Nothing Then gRegLinks = New List(Of RegLinks)
        If WebEncoding Is Nothing Then WebEncoding = New UTF8Encoding(False)
        If gSessions Is Nothing Then gSessions = New SortedList
        ' the listeners compare their address with this host's (ListenThread, ListenThreadSSL)
        If String.IsNullOrEmpty(gThisHostName) Then
            Try
                gThisHostName = Dns.GetHostName()
            Catch ex As Exception
                gThisHostName = "localhost"
            End Try
        End If
        Try
            Directory.CreateDirectory(FixPath(gExePath & "\temp"))
        Catch ex As Exception
        End Try

        CreatePages()

        If Web_UI_Util.RunStatus = 0 Then Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_NOT_STARTED
        gHTTPServerRunning = True

        HTTPServerThread = New Thread(Sub() RunListener(AddressOf ListenThread, "Web Server"))
        HTTPServerThread.Name = "(System)_WebServer"
        HTTPServerThread.IsBackground = True
        HTTPServerThread.Start()

        If gWebSvrSSLEnabled Then
            HTTPServerSSLThread = New Thread(Sub() RunListener(AddressOf ListenThreadSSL, "SSL Web Server"))
            HTTPServerSSLThread.Name = "(System)_WebServerSSL"
            HTTPServerSSLThread.IsBackground = True
            HTTPServerSSLThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Runs a listener; an error it does not handle itself (e.g. the host name not resolving)
    ''' ends the start with RUN_STATUS_START_ERROR instead of ending the program.
    ''' </summary>
    Private Shared Sub RunListener(ByVal listener As Action, ByVal what As String)
        Try
            listener.Invoke()
        Catch ex As ThreadAbortException
        Catch ex As Exception
            WriteMon("Error", what & " could not start: " & ex.Message, "", 0, "BravoBex", 0, True)
            Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR
        End Try
    End Sub

    ''' <summary>
    ''' Stops the listener threads; nothing is sent after this.
    ''' </summary>
    Public Sub StopHTTPServer()
        gHTTPServerRunning = False
        For Each th As Thread In New Thread() {HTTPServerThread, HTTPServerSSLThread}
            Try
                If th IsNot Nothing AndAlso th.IsAlive Then th.Abort()
            Catch ex As Exception
            End Try
        Next
        Try
            If _ListenerSSL IsNot Nothing Then _ListenerSSL.Stop()
        Catch ex As Exception
        End Try
        Try
            If allDone IsNot Nothing Then allDone.Set()
            If allDoneSSL IsNot Nothing Then allDoneSSL.Set()
        Catch ex As Exception
        End Try
        Try
            If ASPHostsCache IsNot Nothing Then ASPHostsCache.Stop()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Checks that the web server answers: connects to its port on the address it is bound to (the
    ''' loopback address when it listens on all of them) and logs the result.
    ''' </summary>
    Public Sub CheckHTTPConnections()
        If Web_UI_Util.RunStatus <> run_status_values.RUN_STATUS_RUNNING Then
            WriteMon("Warning", "The web server is not running (port " & gWebSvrPort.ToString & ")", "", 0, "BravoBex", 0, True)
            Exit Sub
        End If
        Dim addr As IPAddress = gBindIP
        If addr Is Nothing OrElse addr.Equals(IPAddress.Any) Then addr = IPAddress.Loopback
        Try
            Using c As New TcpClient
                Dim ar As IAsyncResult = c.BeginConnect(addr, gWebSvrPort, Nothing, Nothing)
                If ar.AsyncWaitHandle.WaitOne(3000) AndAlso c.Connected Then
                    c.EndConnect(ar)
                    WriteMon("Startup", "Web server answers on " & addr.ToString & ":" & gWebSvrPort.ToString, "", 0, "BravoBex", 0, True)
                Else
                    WriteMon("Warning", "The web server does not answer on " & addr.ToString & ":" & gWebSvrPort.ToString, "", 0, "BravoBex", 0, True)
                End If
            End Using
        Catch ex As Exception
            WriteMon("Warning", "The web server does not answer on " & addr.ToString & ":" & gWebSvrPort.ToString & ": " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the page objects once; each registers itself under its name (clsPageBuilder.New).
    ''' </summary>
    Friend Shared Sub CreatePages()
        If PagesCreated Then Exit Sub
        PagesCreated = True
        Dim creators As New List(Of Func(Of PageBuilderAndMenu.clsPageBuilder)) From {
            Function() New Web_UI_BootstrapDefault(Web_UI_BootstrapDefault.PAGE_NAME),
            Function() New DeviceUtilityPageBuilder(DeviceUtilityPageBuilder.PAGE_NAME),
            Function() New eventsPageBuilder("Events"),
            Function() New filesPageBuilder("files"),
            Function() New filesPageBuilder("status"),
            Function() New GVars_Timers_Counters_PageBuilder("GlobalVariables"),
            Function() New WebUIEnergyPageBuilder(WebUIEnergyPageBuilder.PAGE_NAME),
            Function() New WebAboutPageBuilder(WebAboutPageBuilder.PAGE_NAME),
            Function() New WebUIInterfaces("interfaces"),
            Function() New Web_UI_CategoriesDisplay(Web_UI_CategoriesDisplay.PAGE_NAME),
            Function() New ToolsPageBuilder(ToolsPageBuilder.PAGE_NAME),
            Function() New Web_UI_Registration(Web_UI_Registration.PAGE_NAME),
            Function() New Web_UI_LinuxToolsPageBuilder(Web_UI_LinuxToolsPageBuilder.PAGE_NAME),
            Function() New PageTemplatePageBuilder(PageTemplatePageBuilder.PAGE_NAME)}
        For Each c As Func(Of PageBuilderAndMenu.clsPageBuilder) In creators
            Try
                c.Invoke()
            Catch ex As Exception
                WriteMon("Error", "Creating a web page: " & ex.Message, "", 0, "BravoBex", 0, True)
            End Try
        Next
        If confPage Is Nothing Then confPage = New confPageBuilder("")
        WebUIEnergyPage = TryCast(PageBuilderAndMenu.clsPageBuilder.findRegisteredPage(WebUIEnergyPageBuilder.PAGE_NAME), WebUIEnergyPageBuilder)
    End Sub

#End Region

#Region "Reading a request"

    ''' <summary>
    ''' Reads one received chunk. A chunk that continues the body of a POST gives post_data (the
    ''' text) and x (the bytes). Otherwise the chunk starts a request: its header lines go into
    ''' state.hdrs (1 = request line), Content-Length into post_len, a multipart boundary into
    ''' boundary, and what follows the blank line is the first part of the body. Headers without
    ''' their blank line are kept until the rest arrives (hdrs is then empty). DoPost tells that
    ''' the headers are complete.
    ''' </summary>
    Private Sub ServerRead_GetHeaders(ByRef state As StateObject, ByRef DoPost As Boolean, ByRef post_data As String, ByRef sdata As String, ByRef PostHeadLen As Integer, ByRef x() As Byte)
        DoPost = False
        post_data = ""
        x = New Byte() {}
        If sdata Is Nothing Then sdata = ""

        ' the body of a POST whose headers came earlier
        If state.hdrs IsNot Nothing AndAlso state.hdrs.Count >= 1 AndAlso CStr(state.hdrs(1)).ToUpper.StartsWith("POST") AndAlso
           state.post_len <> 999999 AndAlso state.post_array_length < state.post_len AndAlso Not LooksLikeRequestLine(sdata) Then
            post_data = sdata
            x = ChunkBytes(state, sdata, 0)
            DoPost = True
            Exit Sub
        End If

        Dim pending As StringBuilder = Nothing
        Dim text As String = sdata
        Dim fromPending As Boolean = PendingHeaders.TryGetValue(state, pending)
        If fromPending Then
            text = pending.ToString & sdata
        End If

        Dim headEnd As Integer = text.IndexOf(vbCrLf & vbCrLf)
        Dim sepLen As Integer = 4
        If headEnd < 0 Then
            headEnd = text.IndexOf(vbLf & vbLf)
            sepLen = 2
        End If
        If headEnd < 0 Then
            ' not all the headers yet
            If Not fromPending Then
                pending = New StringBuilder
                PendingHeaders.Add(state, pending)
            End If
            pending.Append(sdata)
            If pending.Length > 65536 Then PendingHeaders.Remove(state)
            state.hdrs = New Collection
            Exit Sub
        End If
        If fromPending Then PendingHeaders.Remove(state)

        Dim head As String = text.Substring(0, headEnd)
        Dim body As String = text.Substring(headEnd + sepLen)
        PostHeadLen = headEnd + sepLen

        state.hdrs = New Collection
        state.boundary = ""
        state.post_len = 0
        state.post_data.Clear()
        state.post_array = New Byte() {}
        state.post_array_length = 0
        state.returnErrorCode = ""
        state.redirect = ""
        state.end_processing = False
        For Each line As String In head.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            If line.Trim = "" AndAlso state.hdrs.Count = 0 Then Continue For
            state.hdrs.Add(line)
            Dim c As Integer = line.IndexOf(":")
            If c > 0 AndAlso state.hdrs.Count > 1 Then
                Dim name As String = line.Substring(0, c).Trim.ToLower
                Dim value As String = line.Substring(c + 1).Trim
                Select Case name
                    Case "content-length"
                        Integer.TryParse(value, state.post_len)
                    Case "content-type"
                        Dim b As Integer = value.ToLower.IndexOf("boundary=")
                        If value.ToLower.Contains("multipart/form-data") AndAlso b >= 0 Then
                            state.boundary = value.Substring(b + 9).Trim.Trim(""""c)
                        End If
                End Select
            End If
        Next
        state.TotalBytes = body.Length
        post_data = body
        If body.Length > 0 Then
            If fromPending Then
                x = WebEncoding.GetBytes(body)
            Else
                x = ChunkBytes(state, body, -1)
            End If
        End If
        DoPost = True
    End Sub

    Private Shared Function LooksLikeRequestLine(ByVal s As String) As Boolean
        Dim u As String = If(s, "").ToUpper
        For Each m As String In New String() {"GET ", "POST ", "HEAD ", "OPTIONS ", "PUT ", "DELETE "}
            If u.StartsWith(m) AndAlso u.Contains(" HTTP/") Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The received bytes of the chunk from the start of part (the body text): start 0 means the
    ''' whole chunk, -1 means after the header's blank line. Falls back to encoding the text when
    ''' the buffer does not hold this chunk (relay clients).
    ''' </summary>
    Private Shared Function ChunkBytes(ByVal state As StateObject, ByVal part As String, ByVal start As Integer) As Byte()
        Try
            Dim n As Integer = state.bytesRead
            If state.MYHSClientID = 0 AndAlso n > 0 AndAlso state.buffer IsNot Nothing AndAlso n <= state.buffer.Length Then
                Dim from As Integer = start
                If from < 0 Then
                    from = -1
                    For i As Integer = 0 To n - 4
                        If state.buffer(i) = 13 AndAlso state.buffer(i + 1) = 10 AndAlso state.buffer(i + 2) = 13 AndAlso state.buffer(i + 3) = 10 Then
                            from = i + 4
                            Exit For
                        End If
                    Next
                    If from < 0 Then
                        For i As Integer = 0 To n - 2
                            If state.buffer(i) = 10 AndAlso state.buffer(i + 1) = 10 Then
                                from = i + 2
                                Exit For
                            End If
                        Next
                    End If
                End If
                If from >= 0 AndAlso from <= n Then
                    Dim b(n - from - 1) As Byte
                    Array.Copy(state.buffer, from, b, 0, n - from)
                    Return b
                End If
            End If
        Catch ex As Exception
        End Try
        Return WebEncoding.GetBytes(If(part, ""))
    End Function

    Private Shared Function ByteArrayToString(ByVal buffer() As Byte, ByVal count As Integer) As String
        If buffer Is Nothing Then Return ""
        If count > buffer.Length Then count = buffer.Length
        If count <= 0 Then Return ""
        Return Encoding.UTF8.GetString(buffer, 0, count)
    End Function

    ''' <summary>The header lines of the request (1 = request line).</summary>
    Public Function GetHeaders(ByRef state As StateObject) As Collection
        If state Is Nothing OrElse state.hdrs Is Nothing Then Return New Collection
        Return state.hdrs
    End Function

    ''' <summary>The value of a cookie of the current request ("" when it has none).</summary>
    Public Function GetCookieValue(ByVal name As String) As String
        Try
            If gCookiePairs Is Nothing OrElse name Is Nothing Then Return ""
            For Each p As Pair In gCookiePairs
                If p.Name Is Nothing Then Continue For
                If p.Name.Trim.ToLower = name.Trim.ToLower Then Return If(p.Value, "")
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>A script page asks to send the browser to page instead.</summary>
    Public Sub SetRedirect(ByVal page As String, ByRef state As StateObject)
        If state Is Nothing Then Exit Sub
        state.redirect = If(page, "")
    End Sub

    ''' <summary>A script page ends: nothing more of it runs.</summary>
    Public Sub TerminateASP(ByRef state As StateObject)
        If state Is Nothing Then Exit Sub
        state.end_processing = True
    End Sub

#End Region

#Region "IP blocking"

    ''' <summary>
    ''' The tracker of the address (created on its first request). A temporary block ends after
    ''' IPBlock_BlockTime.
    ''' </summary>
    Private Function Add_Check_IP(ByVal ip As IPAddress) As IPAddressTrack
        If ip Is Nothing Then Return Nothing
        Dim key As String = ip.ToString
        Dim t As IPAddressTrack = Nothing
        SyncLock IPTracks
            If Not IPTracks.TryGetValue(key, t) Then
                t = New IPAddressTrack(key)
                AddHandler t.Blocked, AddressOf IPBlock_Blocked
                AddHandler t.UnBlocked, AddressOf IPBlock_UnBlocked
                IPTracks.Add(key, t)
            End If
        End SyncLock
        If t.Status = IPAddressTrack.IPAT_Status.Block AndAlso t.IPBlock_Type <> IPAddressTrack.BType.Permanent AndAlso
           t.Block_Time IsNot Nothing AndAlso t.Block_Time.Elapsed >= IPBlock_BlockTime Then
            t.Reset()
        End If
        Return t
    End Function

    Private Sub IPBlock_Blocked(ByRef Sender As IPAddressTrack)
        If Sender Is Nothing Then Exit Sub
        Sender.Block_Time = Stopwatch.StartNew
        WriteMon("Warning", "Web server: too many failed logins, blocking address " & Sender.IPAddress &
                 If(Sender.IPBlock_Type = IPAddressTrack.BType.Permanent, "", " for " & IPBlock_BlockTime.TotalMinutes.ToString & " minute(s)"), "", 0, "BravoBex", 0, True)
    End Sub

    Private Sub IPBlock_UnBlocked(ByRef Sender As IPAddressTrack)
        If Sender Is Nothing Then Exit Sub
        Sender.Block_Time = Nothing
        WriteMon("Web Server", "Web server: address " & Sender.IPAddress & " is no longer blocked", "", 0, "BravoBex", 0, True)
    End Sub

#End Region

#Region "Plug-in links"

    Private Shared Function SameText(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(If(a, "").Trim, If(b, "").Trim, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function LinkOf(ByVal rl As RegLinks) As WebPageDesc
        If rl Is Nothing Then Return Nothing
        Return rl.wpdObj
    End Function

    Private Shared Sub UpdateLinkCount()
        gRegLinksCount = gRegLinks.Count
    End Sub

    ''' <summary>
    ''' Adds a plug-in page to the links the server answers (a page with the same link of the same
    ''' plug-in is replaced); obj is the object whose page it is, when a plug-in registered one.
    ''' </summary>
    Public Sub RegisterLinkEx(ByVal wpd As WebPageDesc, Optional ByVal obj As Object = Nothing)
        If wpd Is Nothing Then Exit Sub
        Dim rl As New RegLinks
        rl.wpdObj = wpd
        rl.obj_ref = If(obj, wpd)
        rl.plugin_name = If(wpd.plugInName, "")
        SyncLock gRegLinks
            For i As Integer = gRegLinks.Count - 1 To 0 Step -1
                Dim o As WebPageDesc = LinkOf(gRegLinks(i))
                If o IsNot Nothing AndAlso SameText(o.link, wpd.link) AndAlso SameText(o.plugInName, wpd.plugInName) AndAlso SameText(o.plugInInstance, wpd.plugInInstance) Then
                    gRegLinks.RemoveAt(i)
                End If
            Next
            gRegLinks.Add(rl)
            UpdateLinkCount()
        End SyncLock
    End Sub

    ''' <summary>Removes the plug-in page with this link (of this plug-in when it names one).</summary>
    Public Sub UnRegisterLink(ByVal wpd As WebPageDesc)
        If wpd Is Nothing Then Exit Sub
        SyncLock gRegLinks
            For i As Integer = gRegLinks.Count - 1 To 0 Step -1
                Dim o As WebPageDesc = LinkOf(gRegLinks(i))
                If o Is Nothing Then Continue For
                If SameText(o.link, wpd.link) AndAlso (If(wpd.plugInName, "") = "" OrElse SameText(o.plugInName, wpd.plugInName)) Then
                    gRegLinks.RemoveAt(i)
                End If
            Next
            UpdateLinkCount()
        End SyncLock
    End Sub

    ''' <summary>Removes every page of a plug-in instance.</summary>
    Public Sub UnRegisterLinks(ByVal plugin_name As String, ByVal plugin_instance As String)
        SyncLock gRegLinks
            For i As Integer = gRegLinks.Count - 1 To 0 Step -1
                Dim o As WebPageDesc = LinkOf(gRegLinks(i))
                If o Is Nothing OrElse (SameText(o.plugInName, plugin_name) AndAlso SameText(o.plugInInstance, plugin_instance)) Then
                    gRegLinks.RemoveAt(i)
                End If
            Next
            UpdateLinkCount()
        End SyncLock
    End Sub

    ''' <summary>Removes the configuration page of a plug-in instance.</summary>
    Public Sub UnRegisterConfigLink(ByVal plugin_name As String, ByVal plugin_instance As String)
        If gRegConfLinks Is Nothing Then Exit Sub
        SyncLock gRegConfLinks.SyncRoot
            For i As Integer = gRegConfLinks.Count - 1 To 0 Step -1
                Dim o As WebPageDesc = LinkOf(TryCast(gRegConfLinks.GetByIndex(i), RegLinks))
                If o Is Nothing OrElse (SameText(o.plugInName, plugin_name) AndAlso SameText(o.plugInInstance, plugin_instance)) Then
                    gRegConfLinks.RemoveAt(i)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>Adds a plug-in's help link.</summary>
    Public Sub RegisterHelpLink(ByVal wpd As WebPageDesc)
        If wpd Is Nothing Then Exit Sub
        Dim rl As New RegLinks
        rl.wpdObj = wpd
        rl.obj_ref = wpd
        rl.plugin_name = If(wpd.plugInName, "")
        SyncLock gRegHelpLinks
            gRegHelpLinks.RemoveAll(Function(h) h.wpdObj Is Nothing OrElse (SameText(h.wpdObj.link, wpd.link) AndAlso SameText(h.wpdObj.plugInName, wpd.plugInName)))
            gRegHelpLinks.Add(rl)
        End SyncLock
    End Sub

    ''' <summary>Removes the help links of a plug-in instance.</summary>
    Public Sub UnRegisterHelpLinks(ByVal plugin_name As String, ByVal plugin_instance As String)
        SyncLock gRegHelpLinks
            gRegHelpLinks.RemoveAll(Function(h) h.wpdObj Is Nothing OrElse (SameText(h.wpdObj.plugInName, plugin_name) AndAlso
                                                                             (If(plugin_instance, "") = "" OrElse SameText(h.wpdObj.plugInInstance, plugin_instance))))
        End SyncLock
    End Sub

    ''' <summary>Removes every plug-in page, configuration page and help link (at shut-down).</summary>
    Public Sub RemovePluginLinks()
        SyncLock gRegLinks
            gRegLinks.Clear()
            UpdateLinkCount()
        End SyncLock
        If gRegConfLinks IsNot Nothing Then
            SyncLock gRegConfLinks.SyncRoot
                gRegConfLinks.Clear()
            End SyncLock
        End If
        SyncLock gRegHelpLinks
            gRegHelpLinks.Clear()
        End SyncLock
        SyncLock gRegDeviceIncLinks
            gRegDeviceIncLinks.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when the plug-in (by id) has registered the page (its file name, e.g. "config.html").
    ''' </summary>
    Public Function CheckPluginPageRegistered(ByVal pluginId As String, ByVal page As String) As Boolean
        If String.IsNullOrEmpty(pluginId) OrElse String.IsNullOrEmpty(page) Then Return False
        page = page.Trim.TrimStart("/"c)
        If page.Contains("?") Then page = page.Substring(0, page.IndexOf("?"))
        Dim lists As New List(Of RegLinks)
        SyncLock gRegLinks
            lists.AddRange(gRegLinks)
        End SyncLock
        If gRegConfLinks IsNot Nothing Then
            SyncLock gRegConfLinks.SyncRoot
                For Each de As DictionaryEntry In gRegConfLinks
                    Dim rl As RegLinks = TryCast(de.Value, RegLinks)
                    If rl IsNot Nothing Then lists.Add(rl)
                Next
            End SyncLock
        End If
        For Each rl As RegLinks In lists
            Dim o As WebPageDesc = LinkOf(rl)
            If o Is Nothing Then Continue For
            If Not (SameText(o.PluginID, pluginId) OrElse SameText(o.plugInName, pluginId)) Then Continue For
            Dim l As String = If(o.link, "").Trim.TrimStart("/"c)
            If l.Contains("?") Then l = l.Substring(0, l.IndexOf("?"))
            If SameText(l, pluginId & "/" & page) OrElse SameText(l, page) OrElse l.ToLower.EndsWith("/" & page.ToLower) Then Return True
        Next
        For Each wpd As WebPageDesc In gRegDeviceIncLinks.Values
            If wpd IsNot Nothing AndAlso SameText(wpd.PluginID, pluginId) AndAlso SameText(wpd.link, pluginId & "/" & page) Then Return True
        Next
        Return False
    End Function

#End Region

#Region "The GET switch"

    ''' <summary>
    ''' Answers the GETs that are not files: the JSON requests (/json?request=...), the page
    ''' objects by name (/deviceutility, /Events ...), the template pages (*.html, through the
    ''' "default" page object) and the legacy pages (four letters, e.g. /deva12, /stat). handled
    ''' is False when the path is none of these (the caller tries the plug-in links and files).
    ''' </summary>
    Private Sub ServerRead_BigCaseStatement(ByRef state As StateObject, ByRef handled As Boolean, ByVal ext As String, ByVal page As String, ByVal ip As String)
        handled = False
        If page Is Nothing Then Exit Sub
        Dim path As String = page
        Dim query As String = ""
        Dim q As Integer = page.IndexOf("?")
        If q >= 0 Then
            path = page.Substring(0, q)
            query = page.Substring(q + 1)
        End If
        Dim name As String = Uri.UnescapeDataString(path).TrimStart("/"c)
        state.Link = page

        ' the JSON requests
        If name.ToLower = "json" Then
            handled = True
            tcpsend_data(state, HandleJSONRequest(state, query), "application/json")
            Exit Sub
        End If

        ' the template pages
        If ext = ".HTML" Then
            Dim p As PageBuilderAndMenu.clsPageBuilder = PageBuilderAndMenu.clsPageBuilder.findRegisteredPage(Web_UI_BootstrapDefault.PAGE_NAME)
            If p Is Nothing Then Exit Sub
            state.htmlpage = name
            SendPage(state, p, query)
            handled = True
            Exit Sub
        End If

        ' the page objects by name (the template object only through its pages)
        If ext = "" AndAlso name <> "" AndAlso Not name.Contains("/") AndAlso name.ToLower <> Web_UI_BootstrapDefault.PAGE_NAME Then
            Dim p As PageBuilderAndMenu.clsPageBuilder = PageBuilderAndMenu.clsPageBuilder.findRegisteredPage(name)
            If p IsNot Nothing Then
                state.htmlpage = name
                SendPage(state, p, query)
                handled = True
                Exit Sub
            End If
        End If

        ' the legacy pages
        If ext = "" AndAlso Server_Link_Exception(name) Then
            Dim html As String = Nothing
            Try
                html = LegacyPage(state, name, page.TrimStart("/"c))
            Catch ex As Exception
                WriteMon("Error", "Web page " & name & ": " & ex.Message, "", 0, "BravoBex", 0, True)
                html = PageError("Error", "#FF0000", HttpUtility.HtmlEncode(ex.Message))
            End Try
            If html IsNot Nothing Then
                handled = True
                If state.redirect <> "" Then
                    TCPSendRedirect(state, state.redirect)
                ElseIf Left(name, 4).ToLower = "stat" OrElse Left(name, 4).ToLower = "stah" Then
                    ' the status page sends its header and rows itself (GetStatusPage): its tail ends the answer
                    tcp_start_send(state, html, True)
                Else
                    tcpsend_data(state, html, "text/html")
                End If
            End If
        End If
    End Sub

    ''' <summary>Sends what the page object builds for the GET.</summary>
    Private Sub SendPage(ByRef state As StateObject, ByVal p As PageBuilderAndMenu.clsPageBuilder, ByVal query As String)
        Dim html As String
        SyncLock p
            p.PageUserName = state.UserName
            p.Browser = ""
            For Each line As String In state.hdrs
                If line.ToLower.StartsWith("user-agent") Then
                    p.Browser = line
                    Exit For
                End If
            Next
            Try
                html = p.GetPage(state, If(query, ""))
            Catch ex As Exception
                WriteMon("Error", "Building web page " & p.PageName & ": " & ex.Message, "", 0, "BravoBex", 0, True)
                html = PageError("Error", "#FF0000", HttpUtility.HtmlEncode("Building page " & p.PageName & ": " & ex.Message))
            End Try
        End SyncLock
        If html Is Nothing Then html = ""
        ' a page that sent its own answer (e.g. a file download) returns nothing
        If html = "" AndAlso state.disconnect > 0 Then Exit Sub
        If state.redirect <> "" Then
            TCPSendRedirect(state, state.redirect)
            Exit Sub
        End If
        tcpsend_data(state, html, If(String.IsNullOrEmpty(p.ContentType), "text/html", p.ContentType))
    End Sub

    ''' <summary>
    ''' The legacy pages by their four letters (lnk is the link without its "/", with its query).
    ''' Returns Nothing for a name that has no page here.
    ''' </summary>
    Private Function LegacyPage(ByRef state As StateObject, ByVal name As String, ByVal lnk As String) As String
        Dim four As String = Left(name, 4).ToLower
        Select Case four
            Case "blan"
                Return "&nbsp;"
            Case "stat"
                Return GetStatusPage(state)
            Case "stah"
                gHideDevices = Not gHideDevices
                Return GetStatusPage(state)
            Case "deva"
                Return ModDevice(lnk, state)
            Case "dvgp"
                Return GetDeviceValuesGraphicsPage(lnk, state)
            Case "repl"
                Return Replace_Device(state)
            Case "swlo"
                Dim devnum As Integer = 0
                For i As Integer = 0 To state.lPairs - 1
                    If state.tPair(i).Name.ToLower = "hsdevicenumber" Then devnum = CInt(Val(state.tPair(i).Value))
                Next
                Return SwitchLincConfig(state, devnum)
            Case "zwcf"
                Return ModDevice_Zwave(lnk, state)
            Case "zwsn"
                Return ModDevice_Zwave_SyncSingle(lnk, state)
            Case "zwuc"
                Return ZWave_User_Codes(state, lnk)
            Case "even", "trig", "evdr"
                ' the events are edited on the events page
                state.redirect = "/Events"
                Return ""
            Case "conf"
                Return ModConfigSettings(state, lnk)
            Case "hspw"
                confPage.reset()
                Return BuildPhoneWebPage(confPage, state)
        End Select
        Return Nothing
    End Function

#End Region

#Region "JSON requests"

    ''' <summary>
    ''' The JSON requests (/json?request=name&amp;...): getstatus (devices, all or ref=, location=,
    ''' location2=), getcontrol (ref=: the control values of a device), controldevicebyvalue (ref=,
    ''' value=), getevents, runevent (ref=, or group= and name=), voicecommand (phrase=: the spoken
    ''' answer), register (the licence state).
    ''' </summary>
    Friend Function HandleJSONRequest(ByRef state As StateObject, ByVal query As String) As String
        Dim parts As NameValueCollection = HttpUtility.ParseQueryString(If(query, ""))
        Dim req As String = If(parts("request"), "").Trim.ToLower
        If req <> "register" AndAlso Not gAllowJSONRequests Then Return JsonResponse("error, JSON requests are not enabled")
        Try
            Select Case req
                Case "getstatus"
                    Dim list As New List(Of Dictionary(Of String, Object))
                    Dim refFilter As Integer = 0
                    If parts("ref") IsNot Nothing Then Integer.TryParse(parts("ref"), refFilter)
                    Dim devs As New List(Of Classes.DeviceClass)
                    SyncLock DeviceListSL.SyncRoot
                        For Each de As DictionaryEntry In DeviceListSL
                            Dim dv As Classes.DeviceClass = TryCast(de.Value, Classes.DeviceClass)
                            If dv IsNot Nothing Then devs.Add(dv)
                        Next
                    End SyncLock
                    For Each dv As Classes.DeviceClass In devs
                        If refFilter <> 0 AndAlso dv.HSRef <> refFilter Then Continue For
                        If parts("location") IsNot Nothing AndAlso Not SameText(dv.HSLocation, parts("location")) Then Continue For
                        If parts("location2") IsNot Nothing AndAlso Not SameText(dv.HSLocation2, parts("location2")) Then Continue For
                        list.Add(DeviceJson(dv))
                    Next
                    list.Sort(Function(a, b) CInt(a("ref")).CompareTo(CInt(b("ref"))))
                    Dim r As New Dictionary(Of String, Object)
                    r.Add("Name", Global_Vars.sOEMProduct)
                    r.Add("Devices", list)
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(r)

                Case "getcontrol"
                    Dim dvRef As Integer = CInt(Val(parts("ref")))
                    Dim ctrls As New List(Of Dictionary(Of String, Object))
                    Dim cc() As CAPI.CAPIControl = hsiface.CAPIGetControl(dvRef)
                    If cc IsNot Nothing Then
                        For Each c As CAPI.CAPIControl In cc
                            If c Is Nothing Then Continue For
                            Dim d As New Dictionary(Of String, Object)
                            d.Add("Label", c.Label)
                            d.Add("ControlValue", c.ControlValue)
                            ctrls.Add(d)
                        Next
                    End If
                    Dim r As New Dictionary(Of String, Object)
                    r.Add("ref", dvRef)
                    r.Add("ControlPairs", ctrls)
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(r)

                Case "controldevicebyvalue"
                    If Not CanControl(state) Then Return JsonResponse("error, the user may not control devices")
                    Dim dvRef As Integer = CInt(Val(parts("ref")))
                    Dim value As Double
                    If Not Double.TryParse(If(parts("value"), ""), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, value) Then Return JsonResponse("error, no value")
                    Dim dv As Classes.DeviceClass = GetDeviceByRef(dvRef)
                    If dv Is Nothing Then Return JsonResponse("error, device " & dvRef.ToString & " does not exist")
                    Dim done As Boolean = False
                    Dim cc() As CAPI.CAPIControl = hsiface.CAPIGetControl(dvRef)
                    If cc IsNot Nothing Then
                        For Each c As CAPI.CAPIControl In cc
                            If c IsNot Nothing AndAlso c.ControlValue = value Then
                                hsiface.CAPIControlHandler(c)
                                done = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not done Then hsiface.SetDeviceValueByRef(dvRef, value, True)
                    Dim list As New List(Of Dictionary(Of String, Object))
                    list.Add(DeviceJson(dv))
                    Dim r As New Dictionary(Of String, Object)
                    r.Add("Devices", list)
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(r)

                Case "getevents"
                    Dim list As New List(Of Dictionary(Of String, Object))
                    Dim evs() As strEventData = hsiface.Event_Info_All()
                    If evs IsNot Nothing Then
                        For Each e As strEventData In evs
                            Dim d As New Dictionary(Of String, Object)
                            d.Add("Group", e.GroupName)
                            d.Add("Name", e.Event_Name)
                            d.Add("id", e.Event_Ref)
                            d.Add("Enabled", e.Flag_Enabled)
                            d.Add("LastTriggered", e.Last_Triggered)
                            list.Add(d)
                        Next
                    End If
                    Dim r As New Dictionary(Of String, Object)
                    r.Add("Name", Global_Vars.sOEMProduct)
                    r.Add("Events", list)
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(r)

                Case "runevent"
                    If Not CanControl(state) Then Return JsonResponse("error, the user may not run events")
                    Dim evRef As Integer = 0
                    If parts("ref") IsNot Nothing Then
                        evRef = CInt(Val(parts("ref")))
                    ElseIf parts("name") IsNot Nothing Then
                        Dim evs() As strEventData = hsiface.Event_Info_All()
                        If evs IsNot Nothing Then
                            For Each e As strEventData In evs
                                If SameText(e.Event_Name, parts("name")) AndAlso (parts("group") Is Nothing OrElse SameText(e.GroupName, parts("group"))) Then
                                    evRef = e.Event_Ref
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If evRef = 0 Then Return JsonResponse("error, event not found")
                    If hsiface.TriggerEventByRef(evRef) Then Return JsonResponse("ok")
                    Return JsonResponse("error, event " & evRef.ToString & " was not run")

                Case "voicecommand"
                    If Not CanControl(state) Then Return JsonResponse("error, the user may not give voice commands")
                    If String.IsNullOrEmpty(parts("phrase")) Then Return JsonResponse("error, no phrase")
                    Dim r As New Dictionary(Of String, Object)
                    r.Add("Response", "ok")
                    r.Add("SpeakPhrase", WebUIJSONPage.RunVoiceCommand(parts("phrase"), state.UserName))
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(r)

                Case "register"
                    Dim mode As Object = clsRegister.GetRegistrationStatus("hs4", False, False, False, "")
                    Dim r As New Dictionary(Of String, Object)
                    r.Add("Response", "ok")
                    r.Add("Registration", mode.ToString)
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(r)
            End Select
        Catch ex As Exception
            Return JsonResponse("error, " & ex.Message)
        End Try
        Return JsonResponse("error, unknown request")
    End Function

    Private Shared Function JsonResponse(ByVal text As String) As String
        Dim r As New Dictionary(Of String, Object)
        r.Add("Response", text)
        Return Newtonsoft.Json.JsonConvert.SerializeObject(r)
    End Function

    ''' <summary>Guests may look but not control.</summary>
    Private Shared Function CanControl(ByVal state As StateObject) As Boolean
        If state Is Nothing Then Return False
        If state.UserRights = -1 Then Return True
        Return (state.UserRights And (USER_ADMIN Or USER_NORMAL Or USER_LOCAL)) <> 0
    End Function

    Private Shared Function DeviceJson(ByVal dv As Classes.DeviceClass) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        d.Add("ref", dv.HSRef)
        d.Add("name", dv.HSName)
        d.Add("location", dv.HSLocation)
        d.Add("location2", dv.HSLocation2)
        d.Add("value", hsiface.DeviceValueEx(dv.HSRef))
        Dim st As String = ""
        Try
            st = hsiface.DeviceVSP_GetStatus(dv.HSRef, hsiface.DeviceValueEx(dv.HSRef), ePairStatusControl.Status)
            If String.IsNullOrEmpty(st) Then st = hsiface.DeviceString(dv.HSRef)
        Catch ex As Exception
        End Try
        d.Add("status", If(st, ""))
        d.Add("last_change", hsiface.DeviceLastChangeRef(dv.HSRef))
        Return d
    End Function

#End Region

End Class
