' Builds one program folder whose scripts folder holds the user scripts of 012_VBscripts and
' 009_part plus three scripts written here, then drives the core's script entry points against
' them. The fixture starts the event engine, points gExePath at the run folder, copies in the two
' DLLs the engine compiles against, turns logging on and only then creates the hsapplication the
' tests call. Each test takes LogMark before a call and reads LogSince afterwards, so it checks
' only what was logged after its mark. All tests share the one fixture through the "Scripts"
' collection.
Imports System.IO
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

''' <summary>
''' The core's script engine as the program reaches it (Trigger.TriggerRunScript from an event's
''' script action, hs.RunScript/RunScriptFunc, the start-up call, an immediate "&amp;" command) on the
''' user scripts of 012_VBscripts and 009_part, copied into the scripts folder of the program
''' folder (the test's output folder), as the build ships them.
''' </summary>
Public Class ScriptFixture

    Public ReadOnly Hs As hsapplication

    Public Sub New()
        ' The event engine's threads (EngineHarness) and the run's program folder: the engine
        ' compiles against <exe>/Scheduler.dll and <exe>/HSCF.dll.
        EngineHarness.StartEngine()
        Dim exe As String = EngineHarness.RunFolder
        Global_Vars2.gExePath = exe
        For Each dll As String In {"Scheduler.dll", "HSCF.dll"}
            ' Overwrite is on, so a rerun into a folder that already holds the DLLs does not
            ' throw.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dll), Path.Combine(exe, dll), True)
        Next
        Dim scripts As String = Path.Combine(exe, "scripts")
        Directory.CreateDirectory(scripts)
        Directory.CreateDirectory(Path.Combine(exe, "temp"))
        Dim repo As String = PhoneFixture.RepoRoot
        For Each f As String In Directory.GetFiles(Path.Combine(repo, "012_VBscripts", "src"), "*.vb")
            ' Every .vb source except ScriptGlobals.vb is copied, ToggleDevice.vb and startup.vb
            ' among those the tests name.
            If Path.GetFileName(f) <> "ScriptGlobals.vb" Then File.Copy(f, Path.Combine(scripts, Path.GetFileName(f)), True)
        Next
        ' The C# scripts include testit.cs and TestScript.cs, which TheCSharpScriptsRun runs.
        For Each f As String In Directory.GetFiles(Path.Combine(repo, "009_part", "src"), "*.cs")
            File.Copy(f, Path.Combine(scripts, Path.GetFileName(f)), True)
        Next
        ' A class-shaped script with a named function that returns a value (using hs: -1 is the ref of
        ' an unknown name), one that does not compile, and a JScript file.
        File.WriteAllText(Path.Combine(scripts, "EngineTest.vb"),
            "Public Class EngineTest" & vbCrLf &
            "    Public Sub Main(ByVal Parms As Object)" & vbCrLf &
            "        hs.WriteLog(""EngineTest"", ""Main "" & Parms.ToString)" & vbCrLf &
            "    End Sub" & vbCrLf &
            "    Public Function Twice(ByVal Parms As Object) As Object" & vbCrLf &
            "        Return CInt(Parms) * 2 + hs.GetDeviceRefByName(""no such device"") + 1" & vbCrLf &
            "    End Function" & vbCrLf &
            "End Class" & vbCrLf)
        ' Broken.vb calls a member hs lacks, so it cannot compile, and the test expects the
        ' compile error to name NoSuchMember.
        File.WriteAllText(Path.Combine(scripts, "Broken.vb"),
            "Public Class Broken" & vbCrLf &
            "    Public Sub Main(ByVal Parms As Object)" & vbCrLf &
            "        hs.NoSuchMember(""x"")" & vbCrLf &
            "    End Sub" & vbCrLf &
            "End Class" & vbCrLf)
        File.WriteAllText(Path.Combine(scripts, "EngineTest.js"),
            "function Main() { hs.WriteLog(""EngineTest"", ""JScript ran""); }" & vbCrLf)
        ' The tests read the log back from gLogTempData, so logging must be on before any script
        ' runs.
        Global_Vars.gLogEnabled = True
        Hs = New hsapplication
    End Sub

    ''' <summary>The log written since mark (a length of gLogTempData).</summary>
    Public Shared Function LogSince(ByVal mark As Integer) As String
        ' A null log counts as empty. With mark 10 and a 25-character log the last 15 characters
        ' are returned; a log no longer than the mark gives "".
        Dim s As String = If(Global_Vars2.gLogTempData, "")
        Return If(s.Length > mark, s.Substring(mark), "")
    End Function

    Public Shared Function LogMark() As Integer
        Return If(Global_Vars2.gLogTempData, "").Length
    End Function

End Class

''' <summary>
''' xUnit builds ScriptFixture once for every class in this collection and does not run those tests
''' in parallel with each other.
''' </summary>
<CollectionDefinition("Scripts")>
Public Class ScriptCollection
    Implements ICollectionFixture(Of ScriptFixture)
End Class

<Collection("Scripts")>
Public Class ScriptEngineTests

    Private ReadOnly F As ScriptFixture

    Public Sub New(ByVal fixture As ScriptFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub AnEventWhoseActionRunsToggleDeviceTogglesItsDevice()
        Dim dvRef As Integer = F.Hs.NewDeviceRef("Script Test Lamp")
        Assert.True(dvRef > 0)
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        ' The On pair is value 100 and the Off pair is value 0. Starting from 0, the first trigger
        ' must bring the device to 100 and the second back to 0.
        Dim onPair As New VSVGPairs.VSPair(ePairStatusControl.Both) With {.Value = 100, .Status = "On", .ControlUse = ePairControlUse._On, .Render = Enums.CAPIControlType.Button}
        Dim offPair As New VSVGPairs.VSPair(ePairStatusControl.Both) With {.Value = 0, .Status = "Off", .ControlUse = ePairControlUse._Off, .Render = Enums.CAPIControlType.Button}
        dv.VSPairs.SetValue(onPair)
        dv.VSPairs.SetValue(offPair)
        F.Hs.SetDeviceValueByRef(dvRef, 0, False)

        Dim evRef As Integer = F.Hs.NewEventGetRef("Toggle the test lamp", "Script tests", "")
        Assert.True(evRef > 0)
        F.Hs.AddActionRunScript(evRef, "ToggleDevice.vb", "Main", "Script Test Lamp")

        F.Hs.TriggerEvent("Toggle the test lamp")
        ' On failure the message carries the whole log from position 0, not just this test's part.
        Assert.True(EngineHarness.WaitFor(Function() F.Hs.DeviceValueEx(dvRef) = 100, 120), "the lamp did not go on: " & ScriptFixture.LogSince(0))
        F.Hs.TriggerEvent("Toggle the test lamp")
        Assert.True(EngineHarness.WaitFor(Function() F.Hs.DeviceValueEx(dvRef) = 0, 60), "the lamp did not go off: " & ScriptFixture.LogSince(0))
    End Sub

    <Fact>
    Public Sub RunScriptFuncCallsANamedFunctionOfAClassShapedScriptAndReturnsItsValue()
        ' Twice(21) gives 21 * 2 = 42, plus -1 for the unknown device name, plus 1, so 42.
        Dim result As Object = F.Hs.RunScriptFunc("EngineTest.vb", "Twice", 21, True, False)
        Assert.Equal(42, CInt(result))
        Dim mark As Integer = ScriptFixture.LogMark()
        F.Hs.RunScriptFunc("EngineTest.vb", "Main", "from the test", True, False)
        Assert.Contains("Main from the test", ScriptFixture.LogSince(mark))
    End Sub

    <Fact>
    Public Sub TheCSharpScriptsRun()
        Dim mark As Integer = ScriptFixture.LogMark()
        F.Hs.RunScriptFunc("testit.cs", "Main", "hello", True, False)
        Assert.Contains("myParm=hello", ScriptFixture.LogSince(mark))

        ' TestScript.cs logs the last change of device 174, fixed in its code.
        Dim dv As DeviceClass = EngineHarness.AddDevice("Script 174")
        ' TestScript.cs reads device 174, so the new device is re-keyed under the list's lock. Its
        ' old "K" key is removed first so the list does not hold it twice.
        SyncLock Global_Lists.DeviceListSL.SyncRoot
            Global_Lists.DeviceListSL.Remove("K" & dv.HSRef.ToString)
            dv.HSRef = 174
            Global_Lists.DeviceListSL("K174") = dv
        End SyncLock
        mark = ScriptFixture.LogMark()
        F.Hs.RunScript("TestScript.cs", True, False)
        Dim log As String = ScriptFixture.LogSince(mark)
        ' The run must not log a "Running script" line for this file, yet the device's last-change
        ' time must appear.
        Assert.DoesNotContain("Running script TestScript.cs", log)
        Assert.Contains(dv.HSLast_Change.ToString, log)
    End Sub

    <Fact>
    Public Sub ImmediateCommandsRun()
        ' The "&n" command's value is returned: 6*7 gives 42. "&c" then runs one C# statement.
        Assert.Equal(42, CInt(Trigger.TriggerRunScript("&n6*7", False, 1, "", False, "Manual Script Command")))
        Dim mark As Integer = ScriptFixture.LogMark()
        Trigger.TriggerRunScript("&c hs.WriteLog(""Immediate"", ""a C# statement"");", False, 1, "", False, "Manual Script Command")
        Assert.Contains("a C# statement", ScriptFixture.LogSince(mark))
    End Sub

    <Fact>
    Public Sub AnImmediateStatementThatRunsIsNotLoggedAsFailed()
        Dim mark As Integer = ScriptFixture.LogMark()
        Trigger.TriggerRunScript("&Call hs.WriteLog(""Immediate"", ""a statement"")", False, 1, "", False, "Manual Script Command")
        Dim log As String = ScriptFixture.LogSince(mark)
        Assert.Contains("a statement", log)
        ' A statement that ran must not also leave an "init error" line.
        Assert.DoesNotContain("init error", log)
    End Sub

    <Fact>
    Public Sub AJScriptFileRunsThroughTheScriptControl()
        Dim mark As Integer = ScriptFixture.LogMark()
        Trigger.TriggerRunScript("EngineTest.js", False, 1, "", True, "Test")
        Assert.Contains("JScript ran", ScriptFixture.LogSince(mark))
    End Sub

    <Fact>
    Public Sub AScriptThatDoesNotCompileIsLoggedAndNothingElseBreaks()
        Dim mark As Integer = ScriptFixture.LogMark()
        ' A script that does not compile gives Nothing. Afterwards Twice(4) = 4 * 2 - 1 + 1 = 8
        ' shows the other scripts still run.
        Assert.Null(F.Hs.RunScript("Broken.vb", True, False))
        Dim log As String = ScriptFixture.LogSince(mark)
        Assert.Contains("Compiling script (1)Broken.vb", log)
        Assert.Contains("NoSuchMember", log)
        Assert.Equal(8, CInt(F.Hs.RunScriptFunc("EngineTest.vb", "Twice", 4, True, False)))
    End Sub

    <Fact>
    Public Sub TheStartupScriptRuns()
        Dim mark As Integer = ScriptFixture.LogMark()
        ' startup.vb is run the way the start-up call runs it, with source "Startup".
        Trigger.TriggerRunScript("startup.vb", True, 0, "", True, "Startup")
        Dim log As String = ScriptFixture.LogSince(mark)
        Assert.Contains("Scripting is OK and is now running Startup.vb", log)
        Assert.Contains("HS variable RoombaStatusList created", log)
    End Sub

End Class
