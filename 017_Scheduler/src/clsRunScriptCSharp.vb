Imports HomeSeerAPI
Imports System.Threading
Imports System.Text
Imports CSScriptLibrary

''' <summary>
''' Compiles and runs C# script files or text.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Class clsRunScriptCSharp

  Public Shared gScriptNetEngines() As ScriptNetItems
  Public Shared gScriptNetEnginesLock As Object = New Object
  Public _name As String '.Name
  Public _parm1 As Object = ""
  Public _func As String = ""
  Public _state As StateObject = Nothing
  Public _phone_line As Short = 0
  Public _result As Object = ""
  Public _host As String
  Public _evref As Integer
  Dim _script As Object
  Dim scr As String
  Public compiled As Boolean = False
  Public fpath As String '.Path
  Public file_date As DateTime '.FileDate
  Public nspace As String
  Public cached_host As Boolean = False
  Public running As Boolean
  Public abort_now As Boolean
  Public MREV_Run As New ManualResetEvent(True)
  Public MREV_Done As New ManualResetEvent(False)

  Dim hs_legacy As Object = Nothing
  Dim hs_hs4 As Object = Nothing
  Dim class_shaped As Boolean = False ' the file holds a whole class (ScriptShapes)

  ''' <summary>
  ''' Builds and runs a single C# script statement.
  ''' THREAD REQUIRED!!!
  ''' </summary>
  ''' <returns>the value returned by the script, if any</returns>
  ''' <remarks></remarks>
  Public Function RunHSScript() As Object
    Try
      Dim sb As New System.Text.StringBuilder 'Builds the script for the C# compiler
      ' The first two characters are a prefix. A second character of "f" takes the expression
      ' form, whose text is returned as the value of run().
      If _name.Substring(1, 1) = "f" Then 'Unused legacy people. Function as before
        sb.Append("using System;" & vbCrLf)
        sb.Append("using Scheduler;" & vbCrLf)
        sb.Append("using HomeSeerAPI;" & vbCrLf)
        sb.Append("public class Script {" & vbCrLf)
        sb.Append("  hsapplication hs;" & vbCrLf)
        sb.Append("  HomeSeer.PluginSdk.IHsController hs4;" & vbCrLf)
        sb.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _hs4) {" & vbCrLf)
        sb.Append("    hs = _hs;" & vbCrLf)
        sb.Append("    hs4 = _hs4;" & vbCrLf)
        sb.Append(" }" & vbCrLf)
        sb.Append(" public object run() {" & vbCrLf)
        ' No semicolon is added, so the expression text must carry its own.
        sb.Append("     return " & _name.Substring(2) & vbCrLf)
        sb.Append(" }" & vbCrLf)
        sb.Append("}" & vbCrLf)
        _script = CSScript.Evaluator.LoadCode(sb.ToString) 'Compiles the script
        If _script IsNot Nothing Then
          ' hs4 is passed as Nothing in the expression form.
          _result = _script.InitHS(hsiface, Nothing)
          _result = _script.run() 'Runs the script()
        End If
        Return _result
      End If
      sb.Append("using System;" & vbCrLf)
      sb.Append("using Scheduler;" & vbCrLf)
      sb.Append("using HomeSeerAPI;" & vbCrLf)
      sb.Append("public class Script {" & vbCrLf)
      sb.Append("  hsapplication hs;" & vbCrLf)
      sb.Append("  HomeSeer.PluginSdk.IHsController hs4;" & vbCrLf)
      sb.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _hs4) {" & vbCrLf)
      sb.Append("    hs = _hs;" & vbCrLf)
      sb.Append("    hs4 = _hs4;" & vbCrLf)
      sb.Append(" }" & vbCrLf)
      sb.Append(" public void run() {" & vbCrLf)
      sb.Append("   " & _name.Substring(2) & vbCrLf)
      sb.Append(" }" & vbCrLf)
      sb.Append("}" & vbCrLf)
      hs_legacy = CType(New hsapplication, IHSApplication)
      hs_hs4 = CType(New hsapplication, HomeSeer.PluginSdk.IHsController)
      _script = CSScript.Evaluator.LoadCode(sb.ToString)
      If _script IsNot Nothing Then
        _script.InitHS(hs_legacy, hs_hs4)
        _script.run()
      End If
      Return Nothing
    Catch ex As Exception
      WriteMon("SCRIPT", _name.Substring(2))
      WriteMon("Error", "Running C# script statement: " & ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' A new version of Init for C# scripts.
  ''' Run before the script-run event so that it gives us
  ''' time to compile the script code and not slow down
  ''' the script's execution.
  ''' </summary>
  ''' <remarks></remarks>
  Sub Init()
    Dim sb As New StringBuilder
    Dim errs As String = ""
    Dim dir As String = ""
    _name = FixPath(_name)
    Try
      ' Once a run has succeeded, the compiled script is reused and is not reread from disk.
      If cached_host Then Exit Sub
      ' A name that is an existing path is used as it stands. Otherwise it is looked up in the
      ' scripts folder under gExePath.
      ExtractParms()
      If System.IO.File.Exists(FixPath(_name)) Then
        dir = ""
      Else
        dir = gExePath
        dir &= "\scripts\"
      End If
      ' The "(...)" suffix must be stripped before the file path is built.
      fpath = FixPath(dir & _name)
      fpath = ScriptShapes.ScriptFileOnDisk(fpath)

      Try
        scr = ReadScript(fpath, dir)
        file_date = IO.File.GetLastWriteTime(fpath)
      Catch ex As Exception
        WriteMon("Error", "Initializing script run: " & ex.Message)
        Exit Sub
      End Try
      ' An empty script is reported the same as a missing file.
      If scr = "" Then
        errs = "File not found: " & _name
        WriteMon("Error", "Loading script " & _name & " :" & errs)
        Exit Sub
      End If
      scnum += 1

      'we need to seperate the using statements from the rest of the script
      Dim ascr() As String = scr.Split(vbLf)
      For d As Integer = 0 To ascr.Count - 1
        ' Every line that starts with a "using" directive is moved ahead of the
        ' class. The line is blanked rather than removed, so the body keeps its line count.
        Dim usingLine As String = ascr(d).Trim
        If usingLine.StartsWith("using ", StringComparison.Ordinal) AndAlso Not usingLine.Contains("(") Then
          sb.Append(ascr(d) & vbCrLf)
          ascr(d) = ""
        End If
      Next
      scr = Join(ascr, vbCrLf)
      sb.Append(vbLf)
      sb.Append("using System;" & vbCrLf)
      sb.Append("using System.Linq;" & vbCrLf)
      sb.Append("using Scheduler;" & vbCrLf)
      sb.Append("using HomeSeerAPI;" & vbCrLf)
      sb.Append("using HomeSeer.PluginSdk;" & vbCrLf)
      class_shaped = ScriptShapes.IsClassShapedCS(scr)
      If class_shaped Then
        sb.Append(scr)
      Else
      sb.Append("public class Script {" & vbCrLf)
      sb.Append("  hsapplication hs;" & vbCrLf)
      sb.Append("  HomeSeer.PluginSdk.IHsController hs4;" & vbCrLf)
      sb.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _hs4) {" & vbCrLf)
      sb.Append("    hs = _hs;" & vbCrLf)
      sb.Append("    hs4 = _hs4;" & vbCrLf)
      sb.Append(" }" & vbCrLf)
      ' The script text becomes the body of class Script. A whole-file run calls its
      ' Main(object[]), and a named entry point must be a method of that class.
      sb.Append(scr)
      sb.Append("}")
      End If
      Try
        _script = If(class_shaped, ScriptShapes.LoadClassShapedCS(sb.ToString, hs_legacy, hs_hs4), CSScript.Evaluator.LoadCode(sb.ToString))
        If _script Is Nothing Then Exit Sub
        Dim args(1) As Object
        ' These instances stay in fields. ExecuteScript stamps evref on them and passes them to
        ' InitHS.
        If hs_legacy Is Nothing Then hs_legacy = CType(New hsapplication, IHSApplication)
        args(0) = hs_legacy
        If hs_hs4 Is Nothing Then hs_hs4 = CType(New hsapplication, HomeSeer.PluginSdk.IHsController)
        args(1) = hs_hs4

      Catch ex As Exception
        WriteMon("Error", "Compiling script (3)" & _name & ": " & ex.Message)
        Exit Sub
      End Try
      ' Set only when compilation returned an object without throwing.
      compiled = True
    Catch ex As Exception
      WriteMon("Error", "Initializing script engine: " & ex.Message)
    End Try
    Exit Sub
  End Sub

  ''' <summary>
  ''' Extracts parameters from the script name if exist.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub ExtractParms()
    Dim parenPos As Integer
    Dim parms As String = ""
    ' The "(" is searched for only after the last backslash, so parentheses in folder names are
    ' kept in the path.
    Dim slashPos As Integer = _name.LastIndexOf("\")
    If slashPos <= 0 Then slashPos = 0
    parenPos = _name.IndexOf("(", slashPos)
    If parenPos >= 0 Then
      ' Mid is 1-based, so this keeps the text from the "(" on, and the next line keeps the first
      ' parenPos characters. For scripts\a.cs("Main","x") the name becomes scripts\a.cs, _func
      ' Main and _parm1 x.
      parms = Mid(_name, parenPos + 1)
      _name = Mid(_name, 1, parenPos)
      'Check for parameters
      parms = parms.Replace("(", "")
      parms = parms.Replace(")", "")
      ' Both values must be in double quotes, or the Substring calls throw. Any parentheses inside
      ' the values are stripped as well.
      Dim quoteStart As Integer = parms.IndexOf("""")
      Dim quoteEnd As Integer = parms.IndexOf("""", quoteStart + 1)
      _func = parms.Substring(quoteStart + 1, quoteEnd - quoteStart - 1)
      quoteStart = parms.IndexOf("""", quoteEnd + 1)
      quoteEnd = parms.IndexOf("""", quoteStart + 1)
      _parm1 = parms.Substring(quoteStart + 1, quoteEnd - quoteStart - 1)
    End If
    Exit Sub
  End Sub

  ''' <summary>
  ''' This is the main procedure that will run as the thread
  ''' </summary>
  ''' <remarks></remarks>
  Sub ExecuteScript()
    Dim mScrobj(0) As Object
    Do While True
      Try
        ' MREV_Run starts signaled, so the first pass runs at once. The Reset makes each later
        ' pass wait for another Set.
        MREV_Run.WaitOne()
        MREV_Run.Reset()
        ' Setting abort_now and then MREV_Run ends the thread at the next wake-up.
        If abort_now Then Exit Sub
        running = True
        ExtractParms() 'in case the script name was called with parms()
        If hs_legacy IsNot Nothing Then hs_legacy.evref = _evref
        If hs_hs4 IsNot Nothing Then hs_hs4.evref = _evref
        Try
          If _evref <> 0 Then
            EventManager.GetEvent(_evref)
          End If
        Catch ex As Exception
        End Try
        Dim found_space As Boolean = False
        Dim n As Integer
        SyncLock gScrActiveLock
          'Alright, we will now find an open slot in the array
          'and insert our script name in it, to say that our
          'script is running.
          For n = 0 To 40
            If gScrActive(n) = "" Then
              found_space = True
              Exit For
            End If
          Next
          If found_space = False Then
            WriteMon("Error", "Too many scripts running, cannot run script: " & _name)
            WriteMon("Warning", "The following scripts are running: ")
            For t1 As Integer = 0 To 40
              WriteMon("Script", gScrActive(t1))
            Next
            running = False
            ' No slot was taken, so the slot release is skipped.
            GoTo skip_script 'Can't run script. Full array
          End If
          gScrActive(n) = _name
        End SyncLock
        If _script IsNot Nothing Then 'script compiled ok
          ' The single parameter is passed as a one-element object array to Main or to the named
          ' method.
          mScrobj(0) = _parm1
          If _func.Trim = "" Then 'Run entire script from top to bottom.

            Try
              If Not class_shaped Then _result = _script.InitHS(hs_legacy, hs_hs4)
              _result = If(class_shaped, CallByNameLocal(_script, _script.GetType, "Main", CallType.Method, mScrobj), _script.Main(mScrobj))

            Catch ex As Exception
              WriteMon("Error 1", "Running script " & _name & " :" & ex.Message)
              If ex.InnerException IsNot Nothing Then
                WriteMon("Error 1", "Running script more info: " & ex.InnerException.Message)
              End If
              GoTo EndScript
            End Try
          Else 'execute a specific function in the script

            Try
              If Not class_shaped Then _result = _script.InitHS(hs_legacy, hs_hs4)
              _result = CallByNameLocal(_script, _script.GetType, _func, CallType.Method, mScrobj)
            Catch ex As Exception
              WriteMon("Error 3", "Running script " & _name & " :" & ex.Message & "->Does entry point " & _func & " exist in script?" & ex.StackTrace)
              GoTo EndScript
            End Try
          End If

          ' This is reached only when the call did not throw. A failed run therefore gets
          ' recompiled by the next Init.
          cached_host = True  'consider the host to be cached immediately
        End If
EndScript:
        'The script is no longer running. Set entry in array to empty
        'so that other scripts may run.
        gScrActive(n) = ""
skip_script:
        running = False
        'Before we get rid of this thread, check to make sure there are no phantom
        '"Do not log" per thread entries. When there are no
        'more voice commands running on this thread, these hashtable
        'entries should be toast.
        Dim thrd As Integer = Thread.CurrentThread.ManagedThreadId
        Try
          ' Entries are keyed by "K" plus the managed thread id.
          If gcolNoLog.ContainsKey("K" & thrd.ToString) Then gcolNoLog.Remove("K" & thrd.ToString) 'Do not log on this thread
        Catch ex As Exception
        End Try
        'also check the voice commands
        Dim vr As RemoteHost = Nothing
        Try
          vr = GetRemoteHost(_host)
        Catch ex As Exception
          vr = Nothing
        End Try
        If vr IsNot Nothing AndAlso vr.valid Then
          ' Voice commands are rebuilt and listening restarted only when custom commands were
          ' switched on for this host.
          If vr.vr.gCustomCommandsActive Then
            vr.vr.gCustomCommandsActive = False
            'reset the custom voice commands, and listen again.
            vr.vr.CreateVoiceCommands()
            vr.client.StartListen()
          End If
          vr = Nothing
        End If
        ' Signals completion of each pass. It is not reset here.
        MREV_Done.Set()
      Catch thex As ThreadAbortException
        running = False
        WriteMon("Script", "Thread " & _name & " was aborted and has exited")
        Exit Do
      Catch ex As Exception
        running = False
        WriteMon("Warning", "C# script exception(" & Erl.ToString & "), re-starting: " & ex.Message)
      End Try
    Loop
  End Sub

End Class
