Imports System.IO
Imports System.Threading
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

''' <summary>
''' Brings up the parts of the core that the event engine and the store need, without the rest of
''' the program: a program folder of the run (RunFolder), the event manager, the trigger evaluator
''' and the clock (Trigger.StartEventThreads and InitScheduler, as SC_main starts them), and
''' devices with On (100) and Off (0) status/control pairs. What the tests start in this domain is
''' shut down when the run ends (ShutDownAtEnd).
''' </summary>
Friend Module EngineHarness

    Private started As Boolean
    Private registered, ending As Boolean
    Private ReadOnly startLock As New Object
    Private nextRef As Integer = 1000
    Private mRunFolder As String

    ''' <summary>
    ''' The program folder of this run (Data and Config under the temp folder), so that no run reads
    ''' what an earlier one left beside the tests; it is removed when the run ends.
    ''' </summary>
    Friend ReadOnly Property RunFolder As String
        Get
            SyncLock startLock
                If mRunFolder Is Nothing Then
                    Dim folder As String = Path.Combine(Path.GetTempPath(), "scheduler_tests_" & Guid.NewGuid.ToString("N"))
                    Directory.CreateDirectory(Path.Combine(folder, "Data"))
                    Directory.CreateDirectory(Path.Combine(folder, "Config"))
                    mRunFolder = folder
                    EndWithTheRun()
                End If
                Return mRunFolder
            End SyncLock
        End Get
    End Property

    ''' <summary>Has ShutDownAtEnd run at the end of the run (for the parts started in this domain).</summary>
    Friend Sub EndWithTheRun()
        SyncLock startLock
            If registered Then Exit Sub
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf ShutDownAtEnd
            AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf ShutDownAtEnd
            registered = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' The end of the run (the runner unloads the tests' domain, or the process ends), before the
    ''' threads still running are aborted: as SC_main.ShutDownApp, the shutdown flag first (the
    ''' evaluator, the clock and the mail sender end on it; the executive's thread, aborted outside
    ''' a shutdown, starts itself again), then the mail checker; the threads are waited for.
    ''' </summary>
    Private Sub ShutDownAtEnd(ByVal sender As Object, ByVal e As EventArgs)
        SyncLock startLock
            If ending Then Exit Sub
            ending = True
        End SyncLock
        Global_Vars2.gStartShutdown = True
        Global_Vars2.gInShutDown = True
        Dim threads As New List(Of Thread) From {Trigger.EventTriggerEvalThread, Trigger.SchedulerThread, ExecCommand.gExecThread}
        Try
            If Global_Vars2.gPOPMail IsNot Nothing Then Global_Vars2.gPOPMail.ShutdownPOPClient()
            If Global_Vars2.gSendEmail IsNot Nothing Then threads.Add(Global_Vars2.gSendEmail.gSendMailThread)
            ' the executive's loop has no end of its own (the program ends with it)
            If ExecCommand.gExecThread IsNot Nothing Then ExecCommand.gExecThread.Abort()
        Catch ex As Exception
        End Try
        For Each t As Thread In threads
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(10000)
        Next
        Try
            Directory.Delete(mRunFolder, True)
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub StartEngine()
        SyncLock startLock
            If started Then Exit Sub
            Global_Vars2.gExePath = RunFolder
            If Global_Lists.gInHomeSeer.Count = 0 Then Global_Lists.gInHomeSeer.Add("test")
            Global_Utils.LogToConsole = (Environment.GetEnvironmentVariable("SCHEDULER_TEST_LOG") = "1")
            Global_Vars.gEnableEventProcessing = True
            Global_Vars2.gStartingUp = False
            Global_Vars2.gInShutDown = False
            Global_Vars2.gCatchingUp = False
            Global_Vars.gPauseSystem = False
            Trigger.StartEventThreads()
            Trigger.InitScheduler()
            started = True
        End SyncLock
    End Sub

    ''' <summary>The executive's thread (device commands), as SC_main starts it.</summary>
    Friend Sub StartExecutive()
        SyncLock startLock
            If ExecCommand.ExecQ IsNot Nothing Then Exit Sub
            ExecCommand.InitExecThread()
            ExecCommand.gExecThread.IsBackground = True
        End SyncLock
    End Sub

    Friend Function NewRef() As Integer
        Return Interlocked.Increment(nextRef)
    End Function

    ''' <summary>
    ''' A device with On (100) and Off (0) pairs, stored in the device list.
    ''' </summary>
    Friend Function AddDevice(ByVal name As String) As DeviceClass
        Dim dv As New DeviceClass
        dv.HSRef = NewRef()
        dv.HSName = name
        Dim pOn As New VSVGPairs.VSPair(ePairStatusControl.Both)
        pOn.PairType = VSVGPairs.VSVGPairType.SingleValue
        pOn.Value = 100
        pOn.Status = "On"
        Dim pOff As New VSVGPairs.VSPair(ePairStatusControl.Both)
        pOff.PairType = VSVGPairs.VSVGPairType.SingleValue
        pOff.Value = 0
        pOff.Status = "Off"
        dv.VSPairs.SetValue(pOn)
        dv.VSPairs.SetValue(pOff)
        SyncLock Global_Lists.DeviceListSL.SyncRoot
            Global_Lists.DeviceListSL("K" & dv.HSRef.ToString) = dv
        End SyncLock
        Return dv
    End Function

    ''' <summary>
    ''' An event in group "Tests" with the given triggers (first one the main trigger) and actions.
    ''' </summary>
    Friend Function AddEvent(ByVal name As String, ByVal triggers() As EvTrig_BASE, ByVal actions() As EvAct_BASE) As EventClass
        Dim g As EventGroup = Global_Vars2.EventManager.GetEvGroup("Tests")
        If g Is Nothing Then
            g = New EventGroup
            g.Group = "Tests"
            Global_Vars2.EventManager.AddGroup(g)
        End If
        Dim ev As New EventClass
        ev.evRef = Global_Vars2.EventManager.GenEvRef
        ev.Name = name
        ev.SetEvGroup = g.Ref
        For Each t As EvTrig_BASE In triggers
            ev.Triggers.Add(t, -1)
        Next
        For Each a As EvAct_BASE In actions
            ev.Actions.Add(a)
        Next
        Global_Vars2.EventManager.AddEvent(ev)
        Return ev
    End Function

    ''' <summary>
    ''' A device action that sends the device's control labelled Label.
    ''' </summary>
    Friend Function DeviceAction(ByVal dv As DeviceClass, ByVal Label As String, Optional ByVal DelaySeconds As Integer = 0) As EvACT_DEVICE
        Dim a As New EvACT_DEVICE
        Dim da As New EvACT_DEVICE.clsDevAction
        da.dvRef = dv.HSRef
        da.ControlLabel = Label
        a.DVAdd(da)
        a.delay = TimeSpan.FromSeconds(DelaySeconds)
        Return a
    End Function

    ''' <summary>
    ''' Waits until the test holds, for the given seconds at most; a test that throws meanwhile is
    ''' tried again, and the last try's exception is the caller's.
    ''' </summary>
    Friend Function WaitFor(ByVal test As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            Try
                If test() Then Return True
            Catch ex As Exception
            End Try
            Thread.Sleep(100)
        Loop While Now < until
        Return test()
    End Function

End Module
