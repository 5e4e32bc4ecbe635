' Starts and supervises the background threads that drive Z-Wave work: a command execution thread,
' a polling thread and a health thread. Each is created when its thread reference is missing or no
' longer alive, and the execution thread is also recreated when it is in a bad state.
' InitInterface raises the initialized flag before starting the execution thread, and the polling
' loop does nothing until that flag is set. The polling thread sleeps on a shared AutoResetEvent
' and runs one pass per signal. Each pass counts down every Z-Wave device's poll timer by the
' whole seconds elapsed and flags the node in zwPollQ when the count reaches zero.
Imports System.Windows.Forms
Imports System.Threading
Imports System.IO.Ports
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports Scheduler.Classes

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "System Variables"
#Region "Polling"
#End Region
#End Region
#Region "System Control Routines"
    Private Sub InitInterface()
        Try
            ' If any step below throws, the flag is dropped again, which keeps the polling loop on
            ' its skip path.
            gZwaveInitialized = True
            LoadRemoteInterfaceCache()
            zwWakeUp_Start = Now
            zwWakeUp_OK = False
            ExecThreadProc_Start_Check()
        Catch ex As Exception
            gZwaveInitialized = False
            WriteMon("Error", "In Z-Wave startup: " & ex.Message, "")
        End Try
    End Sub

    Friend Sub ExecThreadProc_Start_Check()
        Dim LaunchExecThread As Boolean = False
        Try
            If ExecThread Is Nothing Then
                LaunchExecThread = True
            Else
                If Not ExecThread.IsAlive Then
                    LaunchExecThread = True
                End If
                ' The listed states are matched as exact values, so a combined flag value such as
                ' a stopped background thread is caught by the IsAlive test above instead.
                Select Case ExecThread.ThreadState
                    Case Threading.ThreadState.Aborted, Threading.ThreadState.AbortRequested, Threading.ThreadState.Stopped, Threading.ThreadState.StopRequested, Threading.ThreadState.Suspended, Threading.ThreadState.SuspendRequested, Threading.ThreadState.Unstarted
                        WriteMon("Z-Wave Error", "Z-Wave Command Execution thread was in a bad state - restarting: " & ExecThread.ThreadState.ToString, "")
                        LaunchExecThread = True
                End Select
            End If
            If LaunchExecThread Then
                ExecThread = New Threading.Thread(AddressOf ExecThreadProc)
                ' The timestamp in the name keeps each relaunched thread distinguishable in the
                ' thread log.
                ExecThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Z-Wave Commands"
                ExecThread.CurrentCulture = HSCulture
                ExecThread.Start()
                If ThreadLogging Then AddSystemThread(ExecThread)
            End If
        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception starting the Z-Wave Command Execution Thread: " & ex.Message, "")
            ' Bit 64 of gDebug enables the extra Z-Wave debug trace.
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception starting the Z-Wave Command Execution Thread: " & ex.Message)
        End Try
    End Sub

    Public Function GetNodeSpeed(NodeID As Integer) As ZWave_Node_Speed
        ' An invalid node number, an unloaded node table or a node that does not exist all give
        ' Unknown before the capability byte is read.
        If ZW_Constants.InvalidNode(NodeID) Then Return ZWave_Node_Speed.Unknown
        If gZwave.zwave1.ZWNodes Is Nothing Then Return ZWave_Node_Speed.Unknown
        If Not gZwave.zwave1.ZWNodes(NodeID).Exists Then Return ZWave_Node_Speed.Unknown
        Return NodeSpeed(gZwave.zwave1.ZWNodes(NodeID).Capability)
    End Function

    Public Function NodeSpeed(NodeCap As Byte) As ZWave_Node_Speed
        ' Only bits 3 to 5 of the capability byte (mask 56) are examined, and exactly one speed
        ' bit must be set. For example, 147 And 56 gives 16, so 40000; a byte with both bits (24)
        ' or neither gives Unknown.
        Select Case NodeCap And 56
            Case 8
                Return ZWave_Node_Speed.Speed_9600
            Case 16
                Return ZWave_Node_Speed.Speed_40000
            Case Else
                Return ZWave_Node_Speed.Unknown
        End Select
    End Function

    Public Sub PollThread_Start_Check()
        Dim LaunchPollThread As Boolean = False
        Try
            If PollThread Is Nothing Then
                LaunchPollThread = True
            ElseIf Not PollThread.IsAlive Then
                LaunchPollThread = True
            End If
            ' The event is created even when the thread is already running, and before any new
            ' thread starts, so PollThreadProc has an event to wait on.
            If PollThread_AREV Is Nothing Then
                PollThread_AREV = New AutoResetEvent(False)
            End If
            If LaunchPollThread Then
                WriteMon("Z-Wave", "Starting Z-Wave Polling...", "")
                PollThread = New System.Threading.Thread(AddressOf PollThreadProc)
                PollThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Z-Wave Polling"
                PollThread.CurrentCulture = HSCulture
                PollThread.Start()
                If ThreadLogging Then AddSystemThread(PollThread)
            End If
        Catch ex As Exception
            WriteMon("Error", "Starting Z-Wave Polling, exception is: " & ex.Message, "")
        End Try
    End Sub

    Private Sub PollThreadProc()
        Dim en As clsDeviceEnumeration
        Dim dv As Classes.DeviceClass = Nothing
        Dim Skip As Boolean = False
        Dim LastRunReceive As TimeSpan
        Dim LastRunTrans As TimeSpan
        Dim LastRunCarry As Double = 0

        Dim LastRunTimer As New System.Diagnostics.Stopwatch
        LastRunTimer.Start()

        ' These blocks act only when the thread arrives with a missing or blank name: they try to
        ' set one and register the thread. Reading Name.Trim on a missing name throws, and that
        ' catch registers the thread as well.
        If ThreadLogging Then
            Try
                Try
                    If System.Threading.Thread.CurrentThread.Name Is Nothing Then
                        Try
                            System.Threading.Thread.CurrentThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Z-Wave Polling"
                        Catch ex As Exception
                        End Try
                        AddSystemThread(System.Threading.Thread.CurrentThread)
                    End If
                Catch ex As Exception
                    AddSystemThread(System.Threading.Thread.CurrentThread)
                End Try
                Try
                    If System.Threading.Thread.CurrentThread.Name.Trim = "" Then
                        Try
                            System.Threading.Thread.CurrentThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Z-Wave Polling"
                        Catch ex As Exception
                        End Try
                        AddSystemThread(System.Threading.Thread.CurrentThread)
                    End If
                Catch ex As Exception
                    AddSystemThread(System.Threading.Thread.CurrentThread)
                End Try
            Catch ex As Exception
            End Try
        End If

        ' Every pass either does work or jumps to SkipRun, which blocks on PollThread_AREV, so the
        ' loop advances only when the event is signalled. The shutdown flags end the loop only
        ' once the thread has been woken.
        While True
            If DeviceListSL.Count = 0 Then GoTo SkipRun
            If Not gZwaveInitialized Then GoTo SkipRun
            If Optimizing Then GoTo SkipRun
            'Check for shutdown
            If gInShutDown Then Exit While
            If gStartShutdown Then Exit While
            If PollingSuspended Or Replicating Then GoTo SkipRun
            'If it's not time to run yet, loop back around.
            If Not LastRunTimer.IsRunning Then LastRunTimer.Start()
            ' Signals arriving within a second of the last pass are ignored while elapsed time
            ' keeps accumulating.
            If LastRunTimer.ElapsedMilliseconds < 1000 Then GoTo SkipRun
            LastRunTimer.Stop()
            Dim Ts As TimeSpan = LastRunTimer.Elapsed
            ' Example: 2.7 s elapsed plus a carry of 0.4 gives 3.1, so LastRun is 3 and 0.1 is
            ' carried.
            Dim LastRunSecs As Double = Ts.TotalSeconds + LastRunCarry
            Dim LastRun As Integer = CInt(Math.Floor(LastRunSecs))
            LastRunCarry = LastRunSecs - LastRun
            LastRunTimer.Reset()
            Try
                en = DV_Request(DeviceList_Request.Get_Enumerator, "")
                Do Until en.Finished
                    dv = en.GetNext
                    If dv Is Nothing Then Continue Do
                    'If the device does not have a Poll Rate, skip it.
                    If dv.zwave_pollrate = 0 Then Continue Do
                    'Skip devices that do not have the polling flag set
                    If (dv.misc And dvMISC.ZWAVE) <> dvMISC.ZWAVE Then Continue Do
                    If Not ZW_Constants.ValidNode(dv.zwave_nodeid) Then Continue Do
                    Try
                        Try
                            ' A node with no recorded transmit time (the default Date), or an
                            ' index that throws, is treated as last sent one minute ago.
                            If zwPollTrans(dv.zwave_nodeid) = Nothing Then
                                LastRunTrans = New TimeSpan(0, 1, 0)
                            Else
                                LastRunTrans = Now.Subtract(zwPollTrans(dv.zwave_nodeid))
                            End If
                        Catch ex As Exception
                            LastRunTrans = New TimeSpan(0, 1, 0)
                        End Try
                        Try
                            ' The last receive time gets the same one-minute default.
                            If zwPollReceive(dv.zwave_nodeid) = Nothing Then
                                LastRunReceive = New TimeSpan(0, 1, 0)
                            Else
                                LastRunReceive = Now.Subtract(zwPollReceive(dv.zwave_nodeid))
                            End If
                        Catch ex As Exception
                            LastRunReceive = New TimeSpan(0, 1, 0)
                        End Try
                        ' Response_Wait is in milliseconds. The countdown moves only while the
                        ' node is not already flagged and either its last transmit is older than
                        ' the wait or a reply arrived within it. Example with 2000: sent 1 s ago
                        ' and last heard 5 s ago skips the countdown, and those seconds are not
                        ' applied to this device.
                        If zwPollQ(dv.zwave_nodeid) = False And (LastRunTrans.TotalSeconds > Response_Wait / 1000 Or LastRunReceive.TotalSeconds < Response_Wait / 1000) Then
                            ' Whole elapsed seconds are subtracted from the countdown, and the
                            ' leftover fraction is carried into the next pass.
                            dv.zwave_polltimer = dv.zwave_polltimer - LastRun
                            If dv.zwave_polltimer > 0 Then GoTo NODONE
                            ' Setting the flag marks the node as due and also stops its countdown
                            ' until zwPollQ is false again.
                            zwPollQ(dv.zwave_nodeid) = True
                            ' A negative rate is cleared to 0, so the zero-rate check drops the
                            ' device on every later pass.
                            If dv.zwave_pollrate < 0 Then
                                dv.zwave_pollrate = 0
                            End If
                            ' Reloading from the rate starts the next interval; any overshoot
                            ' below zero is discarded.
                            dv.zwave_polltimer = dv.zwave_pollrate
                        End If
                    Catch ex2 As Exception
                        WriteMon("Warning", "In Z-Wave polling: " & ex2.Message, "")
                    End Try
' Jump target for a device whose countdown has not reached zero.
NODONE:
                Loop
                ' Time spent enumerating counts toward the next pass.
                LastRunTimer.Start()
            Catch threadabort As Threading.ThreadAbortException
                ' An abort during shutdown is expected and not logged.
                If Not gStartShutdown Then
                    WriteMon("Error", "Z-Wave Poll Thread abort exception: " & threadabort.Message & " at " & Erl.ToString, "")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Z-Wave Poll Thread abort exception: " & threadabort.Message & " at " & Erl.ToString)
                End If
            Catch ex As Exception When Err.Number <> 5
                WriteMon("Warning", "In Z-Wave polling, error enumerating devices (" & Err.Number.ToString & ") :" & ex.Message, "")
            Catch ex As Exception When Err.Number = 5
            End Try
SkipRun:
            Try
                PollThread_AREV.WaitOne()
            Catch ex As Exception
            End Try
        End While
    End Sub

    Public Sub ShutDown_ZWave()
        ' Errors from the API shutdown are ignored so shutdown carries on, and nothing is called
        ' if the interface never initialized.
        On Error Resume Next
        If gZwaveInitialized Then
            zwave1.ShutDown_ZWaveAPI()
        End If
    End Sub
    ''' <summary>
    ''' Uses the same launch rule as the polling starter, but a failure is caught only around thread
    ''' creation.
    ''' </summary>
    Friend Sub ZHealth_Start()
        Dim LaunchPollThread As Boolean = False

        If ZHealthThread Is Nothing Then
            LaunchPollThread = True
        ElseIf Not ZHealthThread.IsAlive Then
            LaunchPollThread = True
        End If
        If LaunchPollThread Then
            WriteMon("Z-Wave", "Starting 'Z-Wave Health' Process Starter...", "")
            Try
                ZHealthThread = New System.Threading.Thread(AddressOf ZHealth_Proc)
                ZHealthThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Z-Wave Health"
                ZHealthThread.CurrentCulture = HSCulture
                ZHealthThread.Start()
                If ThreadLogging Then AddSystemThread(ZHealthThread)
            Catch ex As Exception
                WriteMon("Error", "Starting Z-Wave Health Process Starter, exception is: " & ex.Message, "")
            End Try
        End If

    End Sub
#End Region

End Class
