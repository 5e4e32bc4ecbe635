' Runs one script through a COM script control engine, either as inline code when the name starts
' with "&" or by loading a script file and calling an entry procedure in it. Callers fill the
' public fields and then call RunHSScript, directly or through RunScriptProc on a pool thread; the
' script's return value ends up in _result. A file script holds a slot in the shared gScrActive
' table, taken under gScrActiveLock, until the run ends. When a web state is supplied, the script
' also gets request, response and server objects, and any error message is written back into the
' response. After every path the engine is reset and released, voice commands on the named remote
' host are rebuilt if custom commands were turned on, and this thread's gcolNoLog entry is
' removed.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Web
Imports System.Web.HttpUtility

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Class clsRunScript
    Public _name As String
    ''' <summary>
    ''' An empty value means the entry procedure is called with no argument; otherwise it is passed
    ''' as the single argument.
    ''' </summary>
    Public _parm1 As Object
    ''' <summary>
    ''' The entry procedure to call in a file script; an empty value selects "Main".
    ''' </summary>
    Public _func As String
    Public _state As StateObject ' current server state
    Public _phone_line As Short
    Public _allow_ui As Boolean
    Public _result As Object ' Return value from Function
    Public _dtmf As String
    ''' <summary>
    ''' Applied as the engine Timeout for file scripts only; the inline "&amp;" path never sets it.
    ''' </summary>
    Public _timeout As Integer
    ''' <summary>
    ''' Used after the run to look up the remote host whose custom voice commands may need
    ''' rebuilding.
    ''' </summary>
    Public _host As String
    Public _evref As Integer ' event ref that fired to cause script to run
    Public _Threaded As Boolean

    ''' <summary>
    ''' The empty-string defaults make the later parm1 = "" and func = "" checks pick a plain
    ''' Run("Main") when the caller sets nothing; _name stays Nothing until RunHSScript replaces it.
    ''' </summary>
    Sub New()
        _parm1 = ""
        _func = ""
        _state = Nothing
        _phone_line = 0
        _allow_ui = False
        _result = ""
        _Threaded = True
    End Sub

    ' Runs the script using a procedure from the thread pool
    Sub RunScriptProc(stateInfo As Object)
        RunHSScript()
    End Sub

    ' Runs the script using a new thread
    Sub RunHSScript()
        ' Keeps the engine lookup and the later Mid and IndexOf calls from failing on a name that
        ' was never set.
        If _name Is Nothing Then _name = ""

        Dim dup_name As String = "Script_" & GTS() & "_" & _name
        Dim exe_path As String
        Dim scriptout As String = ""
        Dim resp As response = Nothing
        Dim req As request = Nothing
        Dim s As Server = Nothing
        Dim err_msg As String = ""
        Dim i As Short
        Dim found_slot As Boolean
        Dim failed As Boolean = False
        Dim name As String = ""
        Dim parm1 As String = ""
        Dim func As String = ""
        Dim state As StateObject
        Dim phone_line As Short

        Try

            Dim crr As HomeSeerAPI.RemoteHost

            ' The id is kept so the final cleanup removes the key built from it, for example "K17"
            ' for thread 17.
            Dim sd As Integer = Threading.Thread.CurrentThread.ManagedThreadId

            ' Returning here happens before any slot is claimed or object is created, so no
            ' cleanup is needed.
            Dim ovs As MSScriptControl.ScriptControl = GetScriptingEngine(_name)
            If ovs Is Nothing Then Exit Sub

            ' The fields are copied into locals so the rest of the run uses the values as they
            ' were when it started.
            name = _name
            parm1 = _parm1
            func = _func
            state = _state
            phone_line = _phone_line

            ' Inline code is the text after "&"; this path claims no slot, reads no file, adds no
            ' web objects and sets no timeout.
            If Mid(name, 1, 1) = "&" Then ' we want to run the code right away
                Try
                    ovs.Language = "vbscript"
                    Dim hs5 As hsapplication = New hsapplication
                    ovs.AddObject("hs", hs5, False)
                    hs5.evref = _evref
                    Try
                        If _evref <> 0 Then
                            Dim re As HomeSeerAPI.Event = EventManager.GetEvent(_evref)
                        End If
                    Catch ex As Exception
                    End Try
                    ovs.AllowUI = _allow_ui

                    ' We need to interperate in 1 of 2 ways
                    ' either as a function  some_function("the parm","anotherparm")
                    ' or as a statement:
                    '   dim a : n = 300 * 1.23
                    '
                    ' standard VB statements would either be a evaluate to a fuction
                    ' or with a math operation a single assignment ( one equal sign)
                    ' I think
                    ' Set myobject = createobject("some.object")
                    ' x = 3
                    ' x = x + 1
                    Dim ndx As Integer = name.IndexOf(" ")
                    ' A call shape is guessed from the first space: "&Foo (1)" leaves " (1)",
                    ' which trims to "(", so it is a call; "&x = Foo(1)" leaves "= Foo(1)", so it
                    ' is treated as a statement; with no space, any "(" counts, as in "&Foo(1)".
                    Dim isFunc As Boolean = False
                    If ndx <> -1 Then
                        If name.Substring(ndx).Trim.StartsWith("(") Then
                            isFunc = True
                        End If
                    Else
                        If name.IndexOf("(") <> -1 Then
                            isFunc = True
                        End If
                    End If

                    If (isFunc) Then
                        Try ' first try as an expresson
                            ' Eval is tried first for call shapes; if it throws, the same text is
                            ' run as a statement and _result is set to "".
                            _result = ovs.Eval(Mid(name, 2))
                        Catch ex As Exception
                            ' if that failed, execute it as a function
                            Try
                                ovs.ExecuteStatement(Mid(name, 2))
                                ' result can't endup unassinged? or it
                                ' becomes a referece to the ?old? value
                                _result = ""
                            Catch exec_ex As Exception
                                WriteMon("Error", "Running script(1) " & name & ", init error: " & exec_ex.Message)
                                failed = True
                            End Try
                        End Try
                    Else ' try as a function first, then as a expresson
                        ' Statements go first because Eval reads "x = 3" as a comparison, while
                        ' ExecuteStatement assigns 3 to x.
                        Try
                            ' Try to execute a command
                            ovs.ExecuteStatement(Mid(name, 2))
                            _result = ""
                        Catch ex As Exception
                            Try
                                ' if that failed, see if it was an expression
                                _result = ovs.Eval(Mid(name, 2))
                            Catch ev2 As Exception
                                WriteMon("Error", "Running script(2) " & name & ", init error: " & ev2.Message)
                                failed = True
                            End Try
                        End Try
                    End If
                Catch ex As Exception
                    WriteMon("Error", "Running script, init error(3) " & name & ": " & ex.Message)
                    failed = True
                End Try ' code executption
                ' Success resets the engine here; the shared cleanup below resets and releases it
                ' again either way.
                If Not failed Then
                    ovs.Reset()
                End If
            Else
                ' The lock keeps two threads from claiming the same empty slot; the loop checks
                ' indexes 0 to 40, 41 slots in all.
                SyncLock gScrActiveLock
                    found_slot = False
                    For i = 0 To 40
                        If gScrActive(i) = "" Then
                            found_slot = True
                            Exit For
                        End If
                    Next
                    If Not found_slot Then
                        WriteMon("Error", "Too many scripts running, cannot run script: " & name)
                        failed = True
                    Else
                        ' Only the file name part is stored, so "sub\a.vbs" marks the slot as
                        ' "a.vbs"; i keeps this index for the release below.
                        gScrActive(i) = Path.GetFileName(name)
                    End If
                End SyncLock

                If Not failed Then
                    Try
                        ' The first extension found anywhere in the uppercased name wins, in this
                        ' order; "test.vbe" matches none of the earlier ones and gets the encoded
                        ' VBScript engine, and any other name falls back to plain VBScript.
                        If InStr(1, UCase(name), ".JS") <> 0 Then
                            ovs.Language = "jscript"
                        Else
                            If InStr(1, UCase(name), ".PL") <> 0 Then
                                ovs.Language = "perlscript"
                            Else
                                If InStr(1, UCase(name), ".RS") <> 0 Then
                                    ovs.Language = "RubyScript"
                                Else
                                    If InStr(1, UCase(name), ".PHP") <> 0 Then
                                        ovs.Language = "PHPScript"
                                    Else
                                        If InStr(1, UCase(name), ".PY") <> 0 Then
                                            ovs.Language = "Python"
                                        Else
                                            If InStr(1, UCase(name), ".VBE") <> 0 Then
                                                ovs.Language = "VBScript.encode"
                                            Else
                                                ovs.Language = "vbscript"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' The script sees this object as "hs", tied to the event reference that
                        ' triggered the run.
                        Dim hs5 As hsapplication = New hsapplication
                        hs5.evref = _evref
                        Try
                            If _evref <> 0 Then
                                Dim re As HomeSeerAPI.Event = EventManager.GetEvent(_evref)
                            End If
                        Catch ex As Exception
                        End Try
                        ovs.AddObject("hs", hs5, False)
                    Catch ex As Exception
                        WriteMon("Error", "Running script, cannot add script engines: " & ex.Message)
                        failed = True
                    End Try
                End If

                ' Web objects are only added when a server state was passed in, meaning the script
                ' runs for a web request.
                If Not failed AndAlso state IsNot Nothing Then
                    Try
                        resp = New response
                        resp.state = state
                        resp.Cookies.state = state
                        ovs.AddObject("response", resp, False)
                        req = New request
                        ' The request object is filled from the web state and the script name.
                        gWebServer.InitReqObj(req, state, name)
                        ovs.AddObject("request", req, False)
                        s = New Server
                        ovs.AddObject("server", s, False)
                    Catch ex As Exception
                        WriteMon("Error", "Running script, cannot add http server: " & ex.Message)
                        failed = True
                    End Try
                End If

                If Not failed Then
                    Try
                        ' Timeout and AllowUI are set before AddCode, so they apply to compiling
                        ' and running the file.
                        ovs.Timeout = _timeout
                        ovs.AllowUI = _allow_ui
                    Catch ex As Exception
                        WriteMon("Error", "Running script, cannot set script options: " & ex.Message)
                        failed = True
                    End Try
                End If

                If Not failed Then
                    Try
                        ' A colon is taken as a drive in an absolute path, which is used as is;
                        ' "a.vbs" becomes gExePath & "\scripts\a.vbs".
                        If InStr(1, name, ":") <> 0 Then
                            exe_path = ""
                        Else
                            exe_path = gExePath & "\scripts\"
                        End If
                        scriptout = ReadScript(exe_path & name, gExePath & "\scripts\")
                        ' Empty text is treated as not found, so an empty script file reports the
                        ' same error.
                        If scriptout = "" Then
                            err_msg = "File not found: " & name
                            WriteMon("Error", "Running script: " & err_msg)
                            failed = True
                        Else
                            gLastScriptPath = Path.GetDirectoryName(exe_path & name)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Running script, cannot load script file: " & ex.Message)
                        failed = True
                    End Try
                End If

                If Not failed Then
                    Try
                        ' AddCode compiles the whole file; the run then calls Main or the named
                        ' function, passing parm1 only when it is not empty.
                        ovs.AddCode(scriptout)
                        If func = "" Then
                            If parm1 = "" Then
                                _result = ovs.Run("Main")
                            Else
                                _result = ovs.Run("Main", parm1)
                            End If
                        Else
                            If parm1 = "" Then
                                _result = ovs.Run(func)
                            Else
                                _result = ovs.Run(func, parm1)
                            End If
                        End If

                    Catch ex As Exception
                        ' A run or compile error does not set failed, but the non-empty err_msg
                        ' makes the cleanup below send it to the web response.
                        err_msg = ovs.[Error].Number & ":" & ovs.[Error].Description & " in line " & ovs.[Error].Line
                        WriteMon("Error", "Running script, script run or compile error in file: " & name & err_msg & " More info: " & ex.Message)
                    End Try
                End If
            End If

            Try
                ' found_slot is only True on the file path after a slot was claimed, so inline
                ' runs never clear another script's slot.
                If found_slot Then gScrActive(i) = ""
            Catch ex As Exception
            End Try

            Try
                If ovs IsNot Nothing Then
                    ovs.Reset()

                    ' Releasing the COM reference frees the engine now instead of waiting for
                    ' garbage collection.
                    If Marshal.IsComObject(ovs) Then Marshal.ReleaseComObject(ovs)
                    ovs = Nothing

                End If
                If state IsNot Nothing Then
                    ' Errors reach the browser only for web runs, and only when err_msg was set by
                    ' a missing file or a failed run.
                    If resp IsNot Nothing AndAlso err_msg <> "" Then
                        resp.send("<p><i><b>Script Error:</b></i><br>" & err_msg & "</p>")
                    End If
                End If

                crr = GetRemoteHost(_host)
                If crr.valid Then
                    ' If a script switched this host into custom command mode, the flag is
                    ' cleared, the voice commands are rebuilt and listening restarts.
                    If crr.vr.gCustomCommandsActive Then
                        crr.vr.gCustomCommandsActive = False
                        crr.vr.CreateVoiceCommands()
                        crr.client.StartListen()
                    End If
                    crr = Nothing
                End If
            Catch ex As Exception

            End Try
            Try
                ' Drops the key this thread may have added, so a later run on a reused thread id
                ' does not inherit it.
                If gcolNoLog.ContainsKey("K" & sd.ToString) Then
                    gcolNoLog.Remove("K" & sd.ToString)
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' Catches failures outside the inner handlers, such as engine creation, and reports
            ' them with the script name.
            WriteMon("Error", "Running VBScript " & _name & " :" & ex.Message)
        End Try

    End Sub
End Class
