' Serves script pages. handle_script reads a file under gExePath\html and does one of two things:
' it runs the file as a whole script through clsRunScript, or it treats it as classic ASP. For ASP
' it expands include comments with HandleIncludes, then walks the text, sending literal runs and
' executing each <% %> block in a script control that has hs, Response, Request and Server objects
' added. handle_aspnet passes pages to the cached ASP.NET host ASPHostsCache, which
' CreateASPNETHost builds on first use under ASPNetStartLock; it then sets the host's per-request
' fields under a lock on the host before processing. StateObject carries the redirect, the end
' flag and the pending content type between these methods.
Imports System.Threading

Partial Friend Class Web_Server

    ''' <summary>
    ''' CreateASPNETHost assigns this field when it builds a host; handle_aspnet declares a local of
    ''' the same name and reads ASPHostsCache instead.
    ''' </summary>
    Private host1 As ASPHost.ASPRuntimeHost
    Private ASPNetStarted As Boolean ' True if ASP.NET is started
    ''' <summary>
    ''' Shared lock that serializes the check-and-create of the ASP.NET host in handle_aspnet, so
    ''' concurrent first requests run CreateASPNETHost one at a time.
    ''' </summary>
    Private Shared ReadOnly ASPNetStartLock As New Object

    ''' <summary>
    ''' Repeats passes that splice quoted files into include comments, then strips the first &lt;%@
    ''' %&gt; directive and returns its value through lang. For &lt;!--#include file="inc.asp"--&gt;
    ''' with cpath C:\App\html\sub, the text of C:\App\html\sub\inc.asp replaces the comment.
    ''' </summary>
    Private Function HandleIncludes(ByRef data As String, ByRef cpath As String, ByRef lang As String) As String
        ' Caps the number of passes so a file that includes itself cannot loop forever.
        Const MAX_NEST = 10
        Dim key As String = ""
        Dim i As Integer, j As Integer
        Dim nest As Short
        Dim id As Integer, tmp As String = ""
        Dim x As String = "", y As String = ""
        Dim err_code As Short

        While (True)
            id = 1
            While (True)
                ' id is the scan position; text before each comment start is copied to x
                ' unchanged.
                i = InStr(id, data, "<!--")
                If (i > 0) Then
                    x = x & Mid(data, id, i - id)
                Else
                    x = x & Mid(data, id)
                    Exit While
                End If

                j = InStr(i, data, "-->")
                If j = 0 Then
                    'end was missing, so return original text
                    HandleIncludes = data
                    Exit Function
                Else
                    ' Adding 3 keeps both "<!--" and "-->" in key.
                    key = Mid(data, i, j - i + 3) 'to include the -->
                End If

                ' The test runs on the upper-cased key, so any comment containing "include" in any
                ' case is treated as an include. Other comments are copied through.
                If InStr(1, UCase(key), "INCLUDE", vbBinaryCompare) <> 0 Then

                    'find the end quote so we get path and filename
                    Dim qs As Integer = InStr(1, key, Chr(34))
                    ' With no quote, qs is 0 and qe is 0; with one quote, qe is 0. In both cases
                    ' qe > qs fails and the comment is dropped from the output.
                    Dim qe As Integer = InStr(qs + 1, key, Chr(34))
                    If qe > qs Then
                        y = Mid(key, qs + 1, qe - qs - 1)
                        y = y.Trim
                        ' A colon marks a drive path, which is used as given; a relative name with
                        ' neither FILE nor VIRTUAL is also left as is.
                        If InStr(1, y, ":") = 0 Then
                            'just a filename or folder\filename given, so process it
                            If InStr(1, UCase(key), "FILE") <> 0 Then
                                y = cpath & "\" & y 'cur_dir
                            ElseIf InStr(1, UCase(key), "VIRTUAL") <> 0 Then
                                y = gExePath & "\html\" & y
                            End If
                        End If

                        ' The text read is appended whatever err_code reports.
                        tmp = TextFileToString(y, True, err_code, False)
                        x = x & tmp

                    End If
                Else
                    x = x & key
                End If

                ' Scanning resumes just after "-->".
                id = j + 3
            End While

            'include any new includes that may be contained in the include files ...
            nest = nest + 1
            ' nest starts at 0, so at most 10 passes run; includes still left after the tenth stay
            ' unexpanded.
            If nest >= MAX_NEST Then Exit While
            ' Only "<!--#" starts another pass. The next pass rescans the whole expanded text,
            ' copying plain comments again.
            If InStr(1, x, "<!--#") = 0 Then Exit While
            data = x
            x = ""
        End While

        'remove language line - <%@ Language=VBScript %>
        i = InStr(1, x, "<%@")
        If i Then
            tmp = Left(x, i - 1)
            j = InStr(i, x, "%>")
            If j Then
                ' The length j - i - 1 stops two characters before "%>". For "<%@
                ' Language=VBScript %>", j is 23 and key is "<%@ Language=VBScript"; the "=" is at
                ' 13, so lang becomes "VBScript".
                key = Mid(x, i, j - i - 1)
                i = InStr(1, key, "=")
                key = Right(key, Len(key) - i)
                lang = key
            End If
            ' When "%>" is found, the directive through its closing "%>" is removed and the text
            ' on both sides is joined.
            x = tmp & Right(x, Len(x) - j - 1)
        End If

        HandleIncludes = x
    End Function

    ''' <summary>
    ''' Runs a page through the cached ASP.NET host. It creates the host on first use, splits the
    ''' link into page and query, and copies the headers and any POST body into the host. Then it
    ''' asks the host to process the page.
    ''' </summary>
    Private Sub handle_aspnet(ByRef state As StateObject, ByRef lnk As String, ByRef query_data As String, action As String)
        'Handle aspx pages
        Dim host1 As ASPHost.ASPRuntimeHost = Nothing
        Dim debug_msg As String = ""
        Dim page As String = ""
        Dim i As Integer
        Dim query_string As String = ""

        SyncLock ASPNetStartLock
            ' The flag is set before creation and cleared again on failure, all inside the lock,
            ' so only one request builds the host.
            If ASPNetStarted = False Then
                ASPNetStarted = True
                WriteMon("Startup", "Creating ASP.NET application host...", "", 0, "HomeSeer", 0, True)
                If Not gWebServer.CreateASPNETHost() Then ASPNetStarted = False
                WriteMon("Startup", "ASP.NET application host created", "", 0, "HomeSeer", 0, True)
                ' ASPNetStarted is cleared when CreateASPNETHost fails, so this stops the request
                ' when no host exists and a later request tries again.
                If ASPNetStarted = False Then Exit Sub
            End If
        End SyncLock

        Try

            page = lnk

            ' "/sub/page.aspx?a=1" becomes page "sub/page.aspx" with query_string "a=1".
            If Mid(page, 1, 1) = "/" Then
                page = Mid(page, 2)
            End If

            i = InStr(page, "?")
            If i Then
                query_string = Mid(page, i + 1)
                page = Mid(page, 1, i - 1)
            End If

            host1 = ASPHostsCache

        Catch ex As Exception
            WriteMon("Error", "Processing link in asp.net page " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        If state Is Nothing Then
            Console.WriteLine("state is nothing")
        End If
        ' Resets the per-request fields on state before the host runs.
        state.redirect = ""
        state.end_processing = False
        state.content_type = "text/html"

        Try
            If host1 Is Nothing Then
                Console.WriteLine("host1 is nothing")
            End If

            ' All requests share one cached host, so the per-request fields below are set under a
            ' lock. Wait here until the host is no longer busy.
            SyncLock host1
            ' Inside the lock, polls every millisecond until the host no longer reports busy
            ' before overwriting its fields.
            Do
                Thread.Sleep(1)
            Loop While host1.busy
            host1.skt = state.workSocket
            host1.action = action

            host1.username = state.UserName
            ' Headers go into a flat list as name then value, so "Host: pc" adds "Host" and "pc".
            host1.headers = New ArrayList
            host1.remote_ip = state.remoteip

            Dim hdr As String = ""
            Dim c As Integer
            Dim key As String = ""
            Dim value As String = ""
            Dim qi As Integer

            For i = 1 To state.hdrs.Count
                hdr = state.hdrs(i)
                c = hdr.IndexOf(":") 'get name:value
                ' Lines without a colon, or starting with one, are skipped.
                If c > 0 Then
                    key = hdr.Substring(0, c).Trim
                    value = hdr.Substring(c + 1).Trim
                    host1.headers.Add(key)
                    host1.headers.Add(value)
                End If
            Next

            page = Replace(page, "/", "\")

            ' Cuts a trailing " HTTP..." request-line tail, so for GET the rest can serve as the
            ' query string.
            qi = query_data.IndexOf(" HTTP")
            If qi >= 0 Then
                query_data = query_data.Substring(0, qi)
            End If

            If action = "POST" Then
                If query_data IsNot Nothing Then
                    ' A trailing CRLF is removed from the POST body before it is encoded with the
                    ' system default encoding.
                    If query_data.EndsWith(vbCrLf, StringComparison.Ordinal) Then
                        query_data = Mid(query_data, 1, Len(query_data) - 2)
                    End If

                    host1.AddPostBuffer(System.Text.Encoding.Default.GetBytes(query_data), Nothing)
                End If
                ' POST takes its query from the link; other actions pass query_data as the query.
                host1.ProcessRequestToString(page, query_string)
            Else
                host1.ProcessRequestToString(page, query_data)
            End If
            End SyncLock
        Catch ex As Exception
            ' Any failure sends an error page with its own header.
            debug_msg = "Processing ASP.NET page: " & ex.Message
            WriteMon("Error", debug_msg, "", 0, "HomeSeer", 0, True)
            tcpsend_header(state, "text/html")
            tcp_start_send(state, "<html><body>Error " & debug_msg & "</body></html>", True)
        End Try

    End Sub
    ''' <summary>
    ''' Stops any cached host and builds a new one with virtual path "/" and physical folder
    ''' gExePath\html. It passes hsiface as parameter data and sets the listed assemblies to shadow
    ''' copy. The new host is cached only when Start reports no error.
    ''' </summary>
    Function CreateASPNETHost() As Boolean
        Dim debug_msg As String = ""
        Dim web_path As String = "/"
        Dim user_path As String
        Dim i As Integer

        CreateASPNETHost = False

        If ASPHostsCache IsNot Nothing Then
            Try
                ' Errors from stopping the old host are ignored so the rebuild still proceeds.
                ASPHostsCache.Stop()
            Catch ex As Exception

            End Try
        End If
        Try
            user_path = gExePath & "/html/"
            user_path = Replace(user_path, "/", "\")
            user_path = FixPath(user_path)

            ' DoEvents lets pending window messages run between the setup steps.
            Application.DoEvents()
            host1 = New ASPHost.ASPRuntimeHost
            Application.DoEvents()
            Application.DoEvents()
            host1.cVirtualPath = web_path
            Application.DoEvents()
            host1.cPhysicalDirectory = user_path
            Application.DoEvents()

            i = InStr(user_path, "html")
            ' Ends two characters before "html" to drop the separator: "C:\App\html\" has "html"
            ' at 8, so the base is Mid(..., 1, 6) = "C:\App".
            host1.cApplicationBase = Mid(user_path, 1, i - 2)
            host1.ParameterData = hsiface
            Application.DoEvents()

            Dim files As String = ""
            ' Assembly paths are joined with ";" into one string.
            files = gExePath & "/Scheduler.dll;" &
                    gExePath & "/bin/homeseer/HomeSeerUtil.dll;" &
                    gExePath & "/HSCF.dll;" &
                    gExePath & "/HomeSeerAPI.dll;" &
                    gExePath & "/bin/homeseer/PluginSdk.dll"

            files = FixPath(files)

            Application.DoEvents()
            host1.ShadowCopyAssemblies = files
            Application.DoEvents()
            host1.Start()
            Application.DoEvents()
            Application.DoEvents()
            ' The host reports start failures through bError and cErrorMsg rather than exceptions.
            ' The old host is already stopped and the cache is left as it was.
            If host1.bError Then
                WriteMon("Error", "Creating ASP Host (1): " & host1.cErrorMsg, "", 0, "HomeSeer", 0, True)
                Return False
            Else
                Application.DoEvents()
                ASPHostsCache = host1

                ASPNetStarted = True
                Return True
            End If

        Catch ex As Exception
            debug_msg = "Creating ASP Host (2): " & ex.Message
            WriteMon("Error", debug_msg, "", 0, "HomeSeer", 0, True)
            ASPNetStarted = False
            Return False

        End Try

    End Function
    Public Sub UpdateASPHostAssemblies()
    End Sub

    ''' <summary>
    ''' Maps the link to a file under gExePath\html. Files with .vbs or .vbh, or files with no
    ''' "&lt;%", run whole through clsRunScript at "main"; other files run as ASP. Afterwards a
    ''' pending redirect is sent, and otherwise a closing send is made when send_header is set.
    ''' </summary>
    Private Sub handle_script(ByRef state As StateObject, ByRef lnk As String, ByRef send_header As Boolean)
        Dim file As String = ""
        Dim dp As Integer
        Dim s As New System.Text.StringBuilder
        Dim asp As MSScriptControl.ScriptControl = Nothing
        Dim req As request
        Dim srv As Server
        Dim aspdata As String = ""
        Dim s1 As Integer
        Dim e1 As Integer
        Dim se As String = ""
        Dim end_token As String = ""
        Dim lkey As String = ""
        Dim cur_dir As String = ""
        Dim lang As String = ""
        Dim l_err As String = ""
        Dim err_code As Short

        Dim gj As New clsRunScript

        Dim u As String = ""

        If (gDebug And debug_types.DebugTrace) = debug_types.DebugTrace Then fDEBUG_TRACE("Enter handle_script->Script: " & lnk)

        u = lnk

        If u.Contains("?") Then
            lkey = Mid(u, u.IndexOf("?") + 2)
            u = u.Substring(0, u.IndexOf("?"))
        End If

        ' default to default language in html folder
        dp = InStrRev(u, ".")

        ' This keeps the path without its leading "/" and ends three characters past the last
        ' dot, so longer extensions are cut to three. For "/dir/page.asp", dp is 10 and Mid(u, 2,
        ' 12) gives "dir/page.asp".
        file = gExePath & "\html\" & Mid(u, 2, dp + 2)

        ' Decoding happens before the folder check, so escaped characters are resolved before
        ' containment is tested.
        file = System.Web.HttpUtility.UrlDecode(file, WebEncoding)

        state.redirect = ""
        state.end_processing = False
        state.content_type = "text/html"

        ' Files whose full path falls outside gExePath\html, for example after ".." segments, get
        ' the Not Found page instead of being read.
        If IsInsideFolder(file, gExePath & "\html\") Then
            aspdata = TextFileToString(file, True, err_code, False)
        Else
            err_code = 404
            aspdata = "<html><body>Not Found</body></html>"
        End If

        ' A 404 code, set here or reported by TextFileToString, sends aspdata as it stands.
        If err_code = 404 Then
            tcp_start_send(state, aspdata, True)

        Else
            If (InStr(1, LCase(u), ".vbs") <> 0) Or ((InStr(1, aspdata, "<%") = 0) Or (InStr(1, LCase(u), ".vbh") <> 0)) Then
                gj._name = file
                gj._parm1 = u
                gj._func = "main"
                gj._state = state
                gj._allow_ui = False
                gj._timeout = -1
                gj.RunHSScript()

            Else

                If (gDebug And debug_types.DebugASP) <> 0 Then
                    WriteDebugLog("Running ASP: " & file & " Timer: " & VBTimer, 1, False, False, False, False, False)
                End If

                Try
                    cur_dir = System.IO.Path.GetDirectoryName(file)
                    lang = "vbscript"
                    ' lang defaults to vbscript; a <%@ Language=... %> directive overrides it.
                    aspdata = HandleIncludes(aspdata, cur_dir, lang)
                    asp = GetScriptingEngine("ASP script")
                    asp.Language = lang
                    asp.AllowUI = False
                    asp.Timeout = -1
                    ' These four objects are the names the page's blocks can use; Response and its
                    ' Cookies both get the same state.
                    asp.AddObject("hs", hsiface, False)
                    Dim r As New response()
                    r.state = state
                    r.Cookies.state = state
                    asp.AddObject("Response", r, False)

                    Dim t1 As request = Nothing
                    t1 = New request
                    InitReqObj(t1, state, file)

                    req = t1
                    asp.AddObject("Request", req, False)
                    srv = New Server
                    asp.AddObject("Server", srv, False)
                Catch e As Exception
                    WriteMon("Error", "Processing ASP page: " & e.Message, "", 0, "HomeSeer", 0, True)
                    ' The page's blocks are not run; the error is sent in their place, with the header.
                    aspdata = "<br><br>Error processing ASP page: " & System.Web.HttpUtility.HtmlEncode(e.Message)
                End Try

                ' Each iteration sends the literal text before the next "<%" and runs the block up
                ' to "%>".
                Do
                    ' Once end_processing is set, no further text or blocks of the page are sent.
                    If state.end_processing Then Exit Do
                    dp = InStr(aspdata, "<%")
                    s1 = 1
                    e1 = 1

                    end_token = "%>"

                    If dp = 0 Then
                        If send_header Then
                            ' content_type is cleared after the header is sent, so the header goes
                            ' out once, before the first output. A block run earlier can change
                            ' the type it uses.
                            If state.content_type <> "" Then
                                tcpsend_header(state, state.content_type)
                                state.content_type = ""
                            End If
                        End If

                        tcp_start_send(state, aspdata, False)
                        Exit Do
                    End If
                    ' send up to <% tag
                    If Left(aspdata, dp - 1) <> "" Then

                        If send_header Then
                            If state.content_type <> "" Then
                                tcpsend_header(state, state.content_type)
                                state.content_type = ""
                            End If
                        End If

                        tcp_start_send(state, Left(aspdata, dp - 1), False)
                    End If
                    ' With s1 = 1 this drops the literal text and "<%": for "ab<%x%>c", dp is 3
                    ' and Right(..., 4) leaves "x%>c".
                    aspdata = Right(aspdata, Len(aspdata) - dp - s1)

                    ' find the ending tag or return failure
                    dp = InStr(aspdata, end_token)
                    ' A block with no "%>" gets an error message with the rest of the text, and
                    ' the page stops.
                    If dp = 0 Then

                        If send_header Then
                            If state.content_type <> "" Then
                                tcpsend_header(state, "text/html")
                                state.content_type = ""
                            End If
                        End If
                        tcp_start_send(state, "<br><br>Error unmatched " & end_token & "in: " & file & "<br><br>" & aspdata, False)
                        Exit Do
                    End If

                    se = Left(aspdata, dp - 1)
                    ' With e1 = 1 this drops the block and "%>": "x%>c" gives se = "x" and leaves
                    ' "c".
                    aspdata = Right(aspdata, Len(aspdata) - dp - e1)

                    ' Only these four casings are rewritten; other mixes of case pass through
                    ' unchanged.
                    se = Replace(se, "Server.Createobject", "CreateObject")
                    se = Replace(se, "server.createobject", "CreateObject")
                    se = Replace(se, "Server.createobject", "CreateObject")
                    se = Replace(se, "server.Createobject", "CreateObject")

                    ' Indexer-style calls are rewritten into explicit Item calls on the
                    ' collections.
                    se = Replace(se, "Request.QueryString(", "Request.QueryString.Item(")
                    se = Replace(se, "request.querystring(", "Request.QueryString.Item(")
                    se = Replace(se, "Request.querystring(", "Request.QueryString.Item(")
                    se = Replace(se, "request.QueryString(", "Request.QueryString.Item(")
                    se = Replace(se, "Request.Querystring(", "Request.QueryString.Item(")

                    se = Replace(se, "Request.Form(", "Request.Form.Item(")
                    se = Replace(se, "request.form(", "Request.Form.Item(")
                    se = Replace(se, "Request.form(", "Request.Form.Item(")
                    se = Replace(se, "request.Form(", "Request.Form.Item(")

                    se = Replace(se, "Request.Cookie(", "Request.Cookie.Item(")
                    se = Replace(se, "request.cookie(", "Request.Cookie.Item(")
                    se = Replace(se, "Request.cookie(", "Request.Cookie.Item(")
                    se = Replace(se, "request.Cookie(", "Request.Cookie.Item(")

                    se = se.TrimStart()

                    ' "<%=x+1%>" becomes "response.write Cstr( x+1)".
                    If se.StartsWith("=") Then
                        se = " " & se.Substring(1)
                        se = "response.write Cstr(" & se & ")"
                    End If

                    Try
                        ' Each block runs as a separate statement in the same engine, so variables
                        ' persist between blocks, but each block must be complete in itself.
                        asp.ExecuteStatement(se)
                    Catch e As Exception

                        If (gDebug And debug_types.DebugASP) <> 0 Then
                            WriteDebugLog("ASP error: " & e.Message & " " & se, 1, False, False, False, False, False)
                        End If

                        If send_header Then
                            If state.content_type <> "" Then
                                tcpsend_header(state, "text/html")
                                state.content_type = ""
                            End If
                        End If
                        ' The line the engine reports and the line after it are passed to FindLine
                        ' for the error page.
                        l_err = FindLine(se, asp.Error.Line)
                        tcp_start_send(state, "<pre><br><br>Script error: " & e.Message & "<br><br>" & l_err & "<br>" & FindLine(se, asp.Error.Line + 1) & "</pre>", False)
                        Exit Do
                    End Try

                Loop While state.redirect = "" AndAlso aspdata <> ""
            End If

            ' A redirect replaces the normal closing send; text already sent stays sent.
            If state.redirect <> "" Then
                If (gDebug And debug_types.DebugASP) <> 0 Then
                    WriteDebugLog("Redirecting page to: " & state.redirect & " Timer: " & VBTimer, 1, False, False, False, False, False)
                End If

                TCPSendRedirect(state, state.redirect)

            ElseIf send_header Then
                tcp_start_send(state, " ", True)
            End If

            If (gDebug And debug_types.DebugASP) <> 0 Then
                WriteDebugLog("Finished running ASP: " & file & " Timer: " & VBTimer, 1, False, False, False, False, False)
            End If

            ' Clears the pending type so nothing later sends a header for this page.
            state.content_type = ""
        End If

        asp = Nothing
        fDEBUG_TRACE("Exit handle_script->Script: " & lnk)

    End Sub
    ''' <summary>
    ''' Both paths are made absolute with GetFullPath, so "." and ".." are resolved. The appended
    ''' separator keeps "html2" from matching "html". Comparison ignores case, and paths that throw
    ''' count as outside.
    ''' </summary>
    Private Function IsInsideFolder(ByVal path As String, ByVal folder As String) As Boolean
        Try
            Dim root As String = System.IO.Path.GetFullPath(folder)
            If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                root &= System.IO.Path.DirectorySeparatorChar
            End If
            Return System.IO.Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Init the request data with information of the current request being processed....
    ' Build all the dictionaries and cookies from the data in the current request....
    Sub InitReqObj(ByRef req As request, ByRef state As StateObject, ByRef Path As String)
        ' The fields are set before InitObjects runs last, since it builds the collections from
        ' this request.
        req.rem_ip = state.remoteip
        req.asp_path = Path
        req.state = state
        req.InitObjects()
    End Sub
    Sub SetContentType(ByRef state As StateObject, ByRef new_type As String)
        ' The new type is used only if it is set before handle_script sends the header.
        state.content_type = new_type

    End Sub
End Class
