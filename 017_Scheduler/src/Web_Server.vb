Option Strict Off
Option Explicit On

Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Scheduler.Methods
Imports HomeSeerAPI.CAPI
Imports System.IO
Imports System.Web
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.CodeDom.Compiler
Imports Scriban
Imports System.Reflection
Imports HomeSeer.PluginSdk


''' <summary>
''' Exposed to COM for page scripts. The state field must be assigned before InitObjects or
''' ServerVariables is called, because both read from it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> Public Class request
    Public Cookies As Cookies

    Private FormLocal As QueryString
    Public QueryString As QueryString

    Public rem_ip As String
    Public rem_name As String
    Public asp_path As String

    Public state As StateObject

    ''' <summary>
    ''' Stored in Query. Every indexed read returns an empty string, and sets and add calls are
    ''' discarded, so a script that touches Query gets no data and no error.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> Public Class dummy_Query
        Default Public Property item(index As Integer) As String
            Get
                Return ""
            End Get
            Set(value As String)

            End Set
        End Property
        Public Sub add(data As String)
        End Sub
    End Class
    Public Query As Object

    ''' <summary>
    ''' Rebuilds Form and QueryString from scratch out of state.tPair, so calling it again drops any
    ''' earlier contents. Cookies keeps a state it already has and only takes this request's state
    ''' when it has none.
    ''' </summary>
    Public Sub InitObjects()

        Dim p As Integer
        Dim tst As String = ""

        Query = New dummy_Query

        Form = New QueryString
        Me.QueryString = New QueryString
        Me.Cookies = New Cookies


        ' A lookup of a missing name is expected to set LastError. Resume Next keeps that, or any
        ' other failure, from stopping the copy loops.
        On Error Resume Next

        If Me.Cookies.state Is Nothing Then Me.Cookies.state = Me.state
        ' Repeated names are merged into one comma-joined entry. For example, pairs a=1 and a=2
        ' leave Form("a") = "1,2". The Remove then Add is needed because the entry is replaced
        ' rather than edited in place.
        For p = 0 To Me.state.lPairs - 1

            Form.LastError = 0
            tst = Form.item(state.tPair(p).Name)
            If Form.LastError <> 0 Or Form.count = 0 Then
                Form.Add(state.tPair(p).Value, state.tPair(p).Name)
            Else
                Form.Remove(state.tPair(p).Name)
                Form.Add(tst & "," & state.tPair(p).Value, state.tPair(p).Name)
            End If

        Next p

        ' Runs the same merge over the same pairs, so QueryString and Form end up with identical
        ' contents.
        For p = 0 To Me.state.lPairs - 1

            Me.QueryString.LastError = 0
            tst = Me.QueryString.item(state.tPair(p).Name)
            If Me.QueryString.LastError <> 0 Or Me.QueryString.count = 0 Then
                Me.QueryString.Add(state.tPair(p).Value, state.tPair(p).Name)
            Else
                Me.QueryString.Remove(state.tPair(p).Name)
                Me.QueryString.Add(tst & "," & state.tPair(p).Value, state.tPair(p).Name)
            End If


        Next p

    End Sub
    Public Sub InitServerVariables()

    End Sub

    ''' <summary>
    ''' The name is trimmed and upper-cased, so "remote_addr" matches too. Names not listed return
    ''' an empty string.
    ''' </summary>
    Public Function ServerVariables(Optional ByRef var As String = "") As String
        Dim va As String = ""
        Dim arr As Collection
        Dim line As String
        Dim lname As String = ""
        Dim value As String = ""
        Dim tmp As String = ""

        ' Header lines are fetched on every call, even for names that never use them.
        arr = gWebServer.GetHeaders(state)

        Dim all_raw As String = ""

        ServerVariables = ""
        Select Case var.Trim.ToUpper
            Case "PATH_INFO"
                ServerVariables = Me.asp_path
            Case "REMOTE_ADDR"
                ServerVariables = Me.rem_ip
            Case "REMOTE_HOST"
                ServerVariables = Me.rem_name
            Case "HTTP_SERVER_SOFTWARE"
                ServerVariables = "HomeSeer"
            ' Joins the header lines with commas in the order they were collected. For example,
            ' "Host: x" and "Accept: y" give "Host: x,Accept: y".
            Case "ALL_RAW"
                For Each line In arr
                    If all_raw = "" Then
                        all_raw = all_raw & line
                    Else
                        all_raw = all_raw & "," & line
                    End If
                Next
                ServerVariables = all_raw
            Case "HTTP_SERVER_PROTOCOL"
                ServerVariables = "HTTP/1.0"
            Case "HTTP_USER_AGENT"
                For Each line In arr
                    ' Matching is case-insensitive and stops at the first header line containing
                    ' AGENT. Only the text after that line's first colon is returned.
                    If InStr(1, UCase(line), "AGENT") Then

                        lname = System.Convert.ToString(line)
                        GetNameVal(lname, tmp, value)

                        ServerVariables = value
                        Exit Function
                    End If
                Next
            ' An empty user name is reported as the text "Username not set", never as an empty
            ' string.
            Case "AUTH_USER"
                va = Me.state.UserName
                If va = "" Then va = ""
                ServerVariables = va
                If ServerVariables = "" Then
                    ServerVariables = "Username not set"
                End If

            Case Else
                ServerVariables = ""

        End Select
    End Function


    ''' <summary>
    ''' Splits a header line at its first colon. InStr is 1-based, so pos is the index just past the
    ''' colon. For "User-Agent: X1", pos = 11, val = "X1" after trimming, and Name = "User-Agent".
    ''' Callers pass lines that contain a colon.
    ''' </summary>
    Private Sub GetNameVal(ByRef H As String, ByRef Name As String, ByRef val As String)

        Dim pos As Integer
        Dim temp As String = ""

        pos = InStr(1, H, ":")
        temp = H.Substring(pos)
        temp = temp.Trim
        val = temp
        pos = InStr(1, H, ":")
        Name = H.Substring(0, pos - 1)


    End Sub


    Public Property Form() As QueryString
        Get
            Return FormLocal
        End Get
        Set(value As QueryString)
            FormLocal = value
        End Set
    End Property


End Class

''' <summary>
''' Output side of a page. Every call is routed to gWebServer with state, which the caller must
''' assign after construction.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> Public Class response

    Public Cookies As Cookies

    Public state As StateObject

    ''' <summary>
    ''' The object is passed unchanged to the binary sender. Any exception from sending is
    ''' swallowed, so a failed write is silent.
    ''' </summary>
    Public Sub BinaryWrite(ByVal data As [Object])
        Dim ba As [Byte]()

        Try

            ba = CType(data, [Byte]())

        Catch ex As Exception
            ba = Nothing

        End Try

        Try
            gWebServer.tcp_start_send_binarywrite(state, data, False)
        Catch ex As Exception

        End Try

    End Sub
    Public Sub Write(ByRef data As Object)
        send(data)
    End Sub

    ''' <summary>
    ''' A QueryString is sent one item at a time, by 1-based index from 1 to count, with each item
    ''' as its own send. Anything else is converted to a string and sent once. Resume Next means a
    ''' failing item does not stop the rest.
    ''' </summary>
    Public Sub send(ByRef data As Object)
        On Error Resume Next
        Dim tq As QueryString
        Dim i As Short
        Dim iCount As Short
        Dim tv As Object
        Dim str As String

        If TypeOf data Is QueryString Then
            tq = CType(data, QueryString)
            If tq.count > 0 Then

                iCount = tq.count()
                For i = 1 To iCount

                    tv = tq.item(i)
                    str = System.Convert.ToString(tv)

                    gWebServer.tcp_start_send_script(state, str, False)
                Next
            End If
            tq = Nothing
        Else

            str = System.Convert.ToString(data)
            gWebServer.tcp_start_send_script(state, str, False)
        End If
        Exit Sub

    End Sub

    Public Sub redirect(ByRef page As String)
        gWebServer.SetRedirect(page, state)
    End Sub
    Public Sub end_page()
        gWebServer.TerminateASP(state)
    End Sub
    ''' <summary>
    ''' Does the same as end_page, under the name that ASP-style scripts call.
    ''' </summary>
    Public Sub [end]()

        ' halts this page now
        gWebServer.TerminateASP(state)
    End Sub
    ''' <summary>
    ''' Write-only in practice: reads always return an empty string, and set values go straight to
    ''' gWebServer for this state.
    ''' </summary>
    Public Property ContentType() As String
        Get
            ContentType = ""

        End Get
        Set(ByVal Value As String)

            gWebServer.SetContentType(state, Value)

        End Set
    End Property
    ''' <summary>
    ''' Holds no value: sets are ignored and reads return 0.
    ''' </summary>
    Public Property Expires() As Integer
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property


    ''' <summary>
    ''' Only Cookies is created here; state stays Nothing until the caller sets it.
    ''' </summary>
    Public Sub New()

        Cookies = New Cookies

    End Sub

End Class


''' <summary>
''' Holds one compiled script and the thread loop that runs it. The caller sets _name, and
''' optionally _func, _parm1, _host and _evref, then calls Init, then runs ExecuteScript on a
''' thread.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Friend Class clsRunVBNetScript
    Public _name As String
    Public _parm1 As Object = ""
    Public _func As String = ""
    Public _state As StateObject = Nothing
    Public _phone_line As Short = 0
    Public _result As Object = ""
    Public _host As String
    Public _evref As Integer 'If running a script from events, this is the event dataset ref 
    Dim scr As String

    Public compiled As Boolean = False
    Public fpath As String
    Public file_date As Date
    Public nspace As String

    ''' <summary>
    ''' When True, Init skips reading and compiling. ExecuteScript sets it after the first
    ''' successful call.
    ''' </summary>
    Public cached_host As Boolean = False

    ''' <summary>
    ''' True only while ExecuteScript is handling one run request.
    ''' </summary>
    Public running As Boolean

    ''' <summary>
    ''' Checked each time the run loop wakes. Setting it and then MREV_Run makes the thread exit.
    ''' </summary>
    Public abort_now As Boolean

    ''' <summary>
    ''' Created signaled, so the first pass of ExecuteScript runs at once without a trigger.
    ''' </summary>
    Public MREV_Run As New ManualResetEvent(True)
    ''' <summary>
    ''' Set after each run request has been handled. This class never resets it.
    ''' </summary>
    Public MREV_Done As New ManualResetEvent(False)


    Private oCodeProvider As VBCodeProvider
    Private oMethodInfo As MethodInfo
    Private oCResults As CompilerResults
    Private oType As Type
    Private oExecInstance As Object = Nothing
    Private hs_legacy As Object = Nothing
    Private hs_hs4 As Object = Nothing

    ''' <summary>
    ''' Builds the script once. It finds and reads the file, adds the references, wraps the source,
    ''' compiles it in memory, creates the wrapper and passes it two host objects through InitHS.
    ''' Every failure is logged and leaves compiled False.
    ''' </summary>
    Sub Init()

        Dim oCParams As New CompilerParameters
        Dim oAssembly As Reflection.Assembly
        Dim stbScript As New Text.StringBuilder
        Dim tmp() As String
        Dim i As Integer
        Dim errstr As String = ""
        Dim dir_add As String = ""

        _name = Global_Utils.FixPath(_name)

        Try
            If Not cached_host Then
                ' This test sees _name after ExtractParms strips any "(...)" suffix. A name
                ' not found as given is read from the scripts folder under gExePath.
                ExtractParms()
                If System.IO.File.Exists(Global_Utils.FixPath(_name)) = True Then
                    dir_add = ""
                Else
                    dir_add = Global_Vars2.gExePath
                    dir_add = dir_add & "\scripts\"
                End If
                fpath = Global_Utils.FixPath(dir_add & _name)
                fpath = ScriptShapes.ScriptFileOnDisk(fpath)
                Try
                    scr = Global_Utils.ReadScript(fpath, dir_add)
                    file_date = System.IO.File.GetLastWriteTime(fpath)
                Catch ex As Exception
                    Global_Utils.WriteMon("Error", "Initializing script run: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Exit Sub
                End Try
                ' An empty read is reported as a missing file and stops the build.
                If scr = "" Then
                    errstr = "File not found: " & _name
                    Global_Utils.WriteMon("Error", "Loading script " & _name & " :" & errstr, "", 0, "HomeSeer", 0, True)
                    Exit Sub
                End If

                oCodeProvider = New VBCodeProvider()

                Global_Vars2.scnum += 1
                ' each script needs a unique namespace
                nspace = "scriptcode" & Convert.ToString(Global_Vars2.scnum)

                ' To be more user friendly, make some things reference by default:

                oCParams.ReferencedAssemblies.Add("System.dll")
                oCParams.ReferencedAssemblies.Add("System.Core.dll")
                oCParams.ReferencedAssemblies.Add("System.Xml.dll")
                oCParams.ReferencedAssemblies.Add("System.Data.dll")
                oCParams.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")


                ' New references
                oCParams.ReferencedAssemblies.Add("System.Data.DataSetExtensions.dll")
                oCParams.ReferencedAssemblies.Add("System.Data.Linq.dll")
                oCParams.ReferencedAssemblies.Add("System.Xml.Linq.dll")

                ' These references use the paths of the assemblies the host has already loaded, so
                ' the script compiles against the same builds.
                oCParams.ReferencedAssemblies.Add(GetType(Newtonsoft.Json.JsonConvert).Assembly.Location)
                oCParams.ReferencedAssemblies.Add(GetType(IHsController).Assembly.Location)


                Dim s2 As HomeSeerAPI.IHSApplication
                Dim s4 As IHsController
                oCParams.ReferencedAssemblies.Add(Global_Utils.FixPath(Global_Vars2.gExePath & "/HSCF.dll"))
                oCParams.ReferencedAssemblies.Add(GetType(HomeSeerAPI.IHSApplication).Assembly.Location)

                oCParams.ReferencedAssemblies.Add(Global_Utils.FixPath(Global_Vars2.gExePath & "/Scheduler.dll"))

                ' Now add any other references from settings.ini with ScriptingReferences=, via event/action page or web page
                Dim refs() As String = Split(Global_Utils.GetConfigSetting("HomeSeer", "Settings", "ScriptingReferences", ""), ",")
                Dim add_ref As String = ""
                ' Each entry is expected as "x;path", and only the part after the first semicolon
                ' is used. For example, "a;lib\my.dll" becomes gExePath\lib\my.dll.
                For i = 0 To UBound(refs)
                    Try
                        If refs(i) <> "" Then
                            add_ref = Split(refs(i), ";")(1)
                            ' Paths that start with a slash or contain a colon are kept as
                            ' absolute. Other paths with a separator are taken relative to
                            ' gExePath. A bare file name is handed to the compiler unchanged.
                            If add_ref.StartsWith("/") Or add_ref.Contains(":") Then
                            ElseIf add_ref.Contains("\") Or add_ref.Contains("/") Then
                                add_ref = Global_Vars2.gExePath & "\" & add_ref
                            End If
                            add_ref = Global_Utils.FixPath(add_ref)
                            oCParams.ReferencedAssemblies.Add(add_ref)
                        End If
                    Catch ex As Exception
                        Global_Utils.WriteMon("Warning", "VB Net scripting, could not add assembly referenced from settings.ini (item is case sensitive): " & add_ref, "", 0, "HomeSeer", 0, True)
                    End Try
                Next


                ' Builds a library held in memory, so no assembly file is written.
                oCParams.CompilerOptions = "/t:library"
                oCParams.GenerateInMemory = True


                ' Class-shaped scripts are converted by ScriptShapes. All other scripts are
                ' wrapped here in a generated namespace and class.
                If ScriptShapes.IsClassShapedVB(scr) Then
                    stbScript.Append(ScriptShapes.ClassShapedVB(scr, nspace))
                Else
                stbScript.Append("Imports System" & vbCrLf)
                stbScript.Append("Imports System.Xml" & vbCrLf)
                stbScript.Append("Imports System.Data" & vbCrLf)
                stbScript.Append("Imports System.Linq" & vbCrLf)
                stbScript.Append("Imports System.Data.Linq" & vbCrLf)
                stbScript.Append("Imports Microsoft.VisualBasic" & vbCrLf)
                stbScript.Append("Imports Scheduler" & vbCrLf)
                stbScript.Append("Imports HomeSeerAPI" & vbCrLf)
                stbScript.Append("Imports HomeSeerAPI.CAPI" & vbCrLf)
                stbScript.Append("Imports System.Collections" & vbCrLf)
                stbScript.Append("Imports HomeSeer.PluginSdk" & vbCrLf)

                ' Splits on LF only, so a CR stays at the end of each piece, and Join puts the
                ' same text back together.
                tmp = scr.Split(vbLf)

                For i = 0 To tmp.Count - 1
                    ' VB requires Imports before any Namespace, so every line starting with
                    ' the Imports keyword, in any case, is moved above the wrapper. The line is
                    ' blanked rather than removed, so the remaining lines keep their order.
                    If tmp(i).TrimStart.ToLower.StartsWith("imports ") OrElse tmp(i).TrimStart.ToLower.StartsWith("imports" & vbTab) Then
                        stbScript.Append(tmp(i) & vbCrLf)
                        tmp(i) = ""
                    End If
                Next
                scr = Join(tmp, vbLf)
                stbScript.Append(vbCrLf)
                ' The script text becomes the body of VBWrapper. Its Subs and Functions become
                ' members that can use the hs and hs4 fields set by InitHS.
                stbScript.Append("Namespace " & nspace & vbCrLf)
                stbScript.Append("Class VBWrapper " & vbCrLf)
                stbScript.Append("dim hs as object" & vbCrLf)
                stbScript.Append("dim hs4 as HomeSeer.PluginSdk.IHsController" & vbCrLf)
                stbScript.Append("public sub InitHS(_hs as object,_hs4 as object)" & vbCrLf)
                stbScript.Append("hs = _hs" & vbCrLf)
                stbScript.Append("hs4 = _hs4" & vbCrLf)
                stbScript.Append("end sub" & vbCrLf)
                stbScript.Append(scr)
                stbScript.Append("End Class " & vbCrLf)
                stbScript.Append("End Namespace" & vbCrLf)
                End If

                Try
                    ' Each compiler error is logged on its own, and the build stops without
                    ' creating an instance.
                    oCResults = VBScriptCompiler.Compile(oCodeProvider, oCParams, stbScript.ToString)
                    If oCResults.Errors.Count <> 0 Then
                        For i = 0 To oCResults.Errors.Count - 1
                            Global_Utils.WriteMon("Error", "Compiling script (1)" & _name & ": " & oCResults.Errors.Item(i).ErrorText, "", 0, "HomeSeer", 0, True)
                        Next
                        Exit Sub
                    End If

                    ' Upper bound 1 gives two slots, one for each InitHS parameter.
                    Dim params As Object() = New Object(1) {}

                    oAssembly = oCResults.CompiledAssembly
                    ' The type is looked up as nspace.VBWrapper, so class-shaped output must also
                    ' declare that type, with an InitHS that takes two arguments. Otherwise the
                    ' next lines throw and the build is logged as failed.
                    oExecInstance = oAssembly.CreateInstance(nspace & ".VBWrapper")
                    oType = oExecInstance.GetType()
                    oMethodInfo = oType.GetMethod("InitHS")
                    ' Two separate HSApplication instances are made, so setting evref on one does
                    ' not touch the other.
                    s2 = New HSApplication
                    hs_legacy = s2
                    params(0) = hs_legacy

                    s4 = New HSApplication
                    hs_hs4 = s4
                    params(1) = hs_hs4

                    oMethodInfo.Invoke(oExecInstance, params)

                Catch ex As Exception
                    Global_Utils.WriteMon("Error", "Compiling script (2)" & _name & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Exit Sub
                End Try

                ' Reached only after compiling, creating the instance and calling InitHS have all
                ' succeeded.
                compiled = True

            End If

        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Initializing script engine: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' Splits an optional call suffix off _name. For myscript.vb("Go","abc"), the "(" is at index
    ''' 11, so _name becomes myscript.vb, _func becomes Go and _parm1 becomes abc.
    ''' </summary>
    Private Sub ExtractParms()
        Dim p As Integer
        Dim sp As Integer
        Dim parms As String = ""

        sp = _name.LastIndexOf("\")
        ' Searching starts after the last backslash, so parentheses in folder names are ignored.
        ' With no backslash the search starts at 0.
        If sp <= 0 Then sp = 0
        p = _name.IndexOf("(", sp)
        If p >= 0 Then
            parms = Mid(_name, p + 1)
            _name = Mid(_name, 1, p)

            ' Every parenthesis is removed, including any inside the quoted values.
            parms = parms.Replace("(", "")
            parms = parms.Replace(")", "")
            ' Expects two double-quoted values. The first is the function name and the second is
            ' the single argument.
            Dim pp As Integer = parms.IndexOf("""")
            Dim pp2 As Integer = parms.IndexOf("""", pp + 1)
            _func = parms.Substring(pp + 1, pp2 - pp - 1)

            pp = parms.IndexOf("""", pp2 + 1)
            pp2 = parms.IndexOf("""", pp + 1)
            _parm1 = parms.Substring(pp + 1, pp2 - pp - 1)
        End If
    End Sub

    ''' <summary>
    ''' Thread body. Each time MREV_Run is set it does one run: claim a slot, call the entry point,
    ''' clean up, then set MREV_Done.
    ''' </summary>
    Sub ExecuteScript()

        Dim args(0) As Object

        While True

            Try

                While (1)

                    ' Reset right after waking turns the manual-reset event into a one-shot
                    ' trigger, so each Set gives one run.
                    MREV_Run.WaitOne()
                    MREV_Run.Reset()
                    If abort_now Then
                        Exit Sub
                    End If
                    running = True
                    ' With no "(" in _name, the previous _func and _parm1 stay in force for this
                    ' run.
                    ExtractParms()
                    ' Passes the event reference to both host objects, late-bound, so script calls
                    ' can use it during this run.
                    If Me.hs_legacy IsNot Nothing Then Me.hs_legacy.evref = _evref
                    If hs_hs4 IsNot Nothing Then hs_hs4.evref = _evref


                    Try
                        If _evref <> 0 Then
                            Global_Vars2.EventManager.GetEvent(Me._evref)
                        End If
                    Catch ex As Exception
                    End Try

                    ' The thread id is kept to build this run's gcolNoLog key.
                    Dim mid As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
                    Try
                        ' When compilation had errors, the thread ends here and MREV_Done is not
                        ' set. A missing result object throws, which is swallowed, and the run
                        ' carries on.
                        If (Me.oCResults.Errors.Count > 0) Then
                            running = False
                            Exit Sub
                        End If
                    Catch ex As Exception

                    End Try

                    Dim scriptok As Boolean = False
                    Dim i As Integer
                    ' Slots 0 to 40 give at most 41 scripts running at once. The first empty slot
                    ' is claimed under the lock and holds the script name until the run ends.
                    SyncLock Global_Vars2.gScrActiveLock
                        For i = 0 To 40
                            If Global_Vars2.gScrActive(i) = "" Then
                                scriptok = True
                                Exit For
                            End If
                        Next
                        If Not scriptok Then
                            Global_Utils.WriteMon("Error", "Too many scripts running, cannot run script: " & _name, "", 0, "HomeSeer", 0, True)
                            Global_Utils.WriteMon("Warning", "The following scripts are running: ", "", 0, "HomeSeer", 0, True)
                            Dim tmp As String = "Running scripts: "
                            For j As Integer = 0 To 40
                                tmp = tmp & "->" & Global_Vars2.gScrActive(j)
                            Next
                            Global_Utils.WriteMon("Scripts", tmp, "", 0, "HomeSeer", 0, True)
                            running = False
                            ' Jumping past skip matters: no slot was claimed, and i is now 41, one
                            ' past the last slot.
                            GoTo no_slot
                        End If
                        Global_Vars2.gScrActive(i) = _name
                    End SyncLock
                    ' Every entry point is called with exactly one argument, _parm1.
                    args(0) = _parm1

                    If _func.Trim = "" Then

                        ' Locking on the instance keeps two calls into the same compiled script
                        ' from overlapping.
                        SyncLock Me

                            Try

                                Dim s As Stopwatch
                                ' Timing is measured and logged only when bit value 2 of gDebug is
                                ' set.
                                If (Global_Vars.gDebug And 2) Then
                                    Global_Utils.fDEBUG_EVENTS("Calling Main in vb.net script " & _name)
                                    s = New Stopwatch
                                    s.Start()
                                End If

                                oMethodInfo = oType.GetMethod("Main")
                                _result = oMethodInfo.Invoke(Me.oExecInstance, args)

                                If (Global_Vars.gDebug And 2) Then
                                    s.Stop()
                                    Global_Utils.fDEBUG_EVENTS("Done Calling Main in vb.net script " & _name & " Runtime: " & s.ElapsedMilliseconds.ToString & " milliseconds")
                                End If

                            Catch ex As Exception
                                Global_Utils.WriteMon("Error 1", "Running script " & _name & " :" & ex.Message, "", 0, "HomeSeer", 0, True)
                                ' Leaving by GoTo releases the lock. cached_host stays unchanged,
                                ' and the slot is still freed at skip.
                                GoTo skip
                            End Try

                        End SyncLock

                    Else

                        SyncLock Me

                            Try

                                Dim s As Stopwatch
                                If (Global_Vars.gDebug And 2) Then
                                    Global_Utils.fDEBUG_EVENTS("Calling " & _func & " in vb.net script " & _name)
                                    s = New Stopwatch
                                    s.Start()
                                End If

                                ' The named method must exist as a public member of the wrapper
                                ' type and take one parameter. If not, the call fails and is
                                ' logged with the hint below.
                                oMethodInfo = oType.GetMethod(_func)
                                _result = oMethodInfo.Invoke(Me.oExecInstance, args)

                                If (Global_Vars.gDebug And 2) Then
                                    s.Stop()
                                    Global_Utils.fDEBUG_EVENTS("Done Calling " & _func & " in vb.net script " & _name & " Runtime: " & s.ElapsedMilliseconds.ToString & " milliseconds")
                                End If


                            Catch ex As Exception
                                Global_Utils.WriteMon("Error 3", "Running script " & _name & " :" & ex.Message & "->Does entry point " & _func & " exist in script?" & ex.StackTrace, "", 0, "HomeSeer", 0, True)
                                GoTo skip
                            End Try

                        End SyncLock

                    End If

                    ' Set only after a call that succeeded, so later Init calls reuse this build.
                    cached_host = True

skip:

                    ' Frees the slot this run claimed. A run that could not get a slot jumps past
                    ' this line.
                    Global_Vars2.gScrActive(i) = ""

no_slot:

                    Try   'abort kills threads so try might not work

                        ' Removes any no-log entry keyed by this thread's id.
                        If Global_Vars2.gcolNoLog.ContainsKey("K" & mid.ToString) Then
                            Global_Vars2.gcolNoLog.Remove("K" & mid.ToString)
                        End If


                    Catch ex As Exception

                    End Try

                    Dim rh As HomeSeerAPI.RemoteHost
                    rh = Nothing

                    Try

                        rh = Global_Utils.GetRemoteHost(_host)
                    Catch ex6 As Exception
                        rh = Nothing
                    End Try

                    ' If voice custom commands are still on when a script ends, they are switched
                    ' off, rebuilt and listening is restarted for the script's host.
                    If rh IsNot Nothing AndAlso rh.valid Then

                        'voice script? turn handler back on if script turn it off
                        If CBool(rh.vr.gCustomCommandsActive) Then
                            rh.vr.gCustomCommandsActive = False
                            rh.vr.CreateVoiceCommands()
                            rh.client.StartListen()

                        End If

                        rh = Nothing

                    End If


                    running = False

                    ' Signals that this request has been handled, after running is cleared.
                    Me.MREV_Done.Set()

                End While

            Catch exx As System.Threading.ThreadAbortException

                ' A thread abort ends the loop and the thread for good.
                running = False
                Global_Utils.WriteMon("Script", "Thread " & _name & " was aborted and has exited", "", 0, "HomeSeer", 0, True)
                Exit While

            Catch ex As Exception

                ' Any other error is logged, and the outer loop starts the inner loop again,
                ' waiting for the next trigger.
                running = False

                Global_Utils.WriteMon("Warning", "VB.Net script exception(" & Erl.ToString & "), re-starting: " & ex.Message, "", 0, "HomeSeer", 0, True)

            End Try

        End While

    End Sub

End Class
