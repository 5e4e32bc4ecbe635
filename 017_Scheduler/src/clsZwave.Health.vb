' Runs a background loop that, during a configured hour window, walks the Z-Wave node list one
' node at a time. Each non-controller node is asked to update its neighbors through Optimize_Node,
' and each processed node is then sent null commands. Outcomes are tallied per node id in two
' arrays: ZHStat is cleared at each start hour and holds one cycle, while ZHStatLong keeps its
' counters across cycles. At the stop hour, or earlier once every listed node is counted as done,
' ZHealth_ReportStats logs the cycle and ZHealth_ReportHistory may log the running totals.
' NodeExists, which checks the local and remote controllers' node tables, decides which queued
' nodes are processed; the remaining helpers return the node count, apply queued baud changes and
' build a short location label for a device.
Option Strict Off
Option Explicit On
Imports System.Web
Imports System.Threading
Imports System.Threading.Thread
Imports System.Collections.Queue
Imports System.Math
Imports System.Collections
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.XML.XPath
Imports System.Xml.Serialization
Imports Scheduler.clsDeviceEnumeration
Imports Scheduler.Classes.clsZWNodes
Imports Scheduler.Classes.clsZwaveController
Imports Scheduler.ZW_Constants
Imports Scheduler.ZwaveAPI
Imports Scheduler.Classes.clsCircularQueue

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Methods related to ZWaveHealth instance"

    ' Private Const SWITCHED_ON As Integer = 255  ' declared in clsZwave.vb

    '====================   Beginning of Zwave ping process    ======================
    Private Sub ZHealth_Proc()

        ' Holds the latest Optimize_Node outcome; it is set back to Unknown before each call so a
        ' previous node's result never carries over.
        Dim Res As RNNU_ARR_Returns
        Dim CurrentNode As Scheduler.Classes.DeviceClass = Nothing
        ' Set after an early stop so the start-hour trigger cannot restart a cycle within the same
        ' window; cleared when the stop hour comes round.
        Dim HadToDo As Boolean
        ' True only from the start-hour trigger until the stop hour or an early stop; it gates all
        ' node processing and the short sleep.
        Dim DoingZHealth As Boolean = False
        ' Nodes still to visit in the current pass; once it empties, a fresh list is fetched and
        ' counted as another pass.
        Dim NodeQueue As Queue = Nothing
        Dim InterfaceName As String = ""
        ' Pause after each non-controller node; starts at two minutes and is recalculated from
        ' NodeCount on every turn of the loop.
        Dim TimeForNextZwaveRequest As TimeSpan = New TimeSpan(0, 2, 0)
        Dim LastOptimizeTime As System.Diagnostics.Stopwatch
        Dim WaitTime As TimeSpan
        Dim NodeCt As Integer
        Dim NodeCount As Integer
        ' Per-cycle tallies indexed directly by Z-Wave node id, so the 1 to 233 loops never read
        ' element 0.
        Dim ZHStat(SWITCHED_ON) As ZHealthStat
        Dim Quiet As Boolean
        Dim MakeReport As Boolean = True
        ' Counts node-list refills in the current cycle; its parity selects the Optimize_Node mode
        ' and values above 4 enable the early-stop check.
        Static LastZHealthParse As Integer
        Res = RNNU_ARR_Returns.Unknown
        ' Holds the five null-command results for one node; NOPresult becomes true if any one of
        ' them succeeded.
        Dim NOP(4) As Boolean
        Dim NOPresult As Integer = 0

        '-------------------------------------------------------------------
        '  Request Node Neighbor Update and Null Pings
        '-------------------------------------------------------------------

        Try
            ' With thread logging on, the thread gets a timestamped name and is registered; a .NET
            ' thread name can only be assigned once, so a failed assignment is swallowed and the
            ' thread is still registered.
            If ThreadLogging Then
                Try
                    If System.Threading.Thread.CurrentThread.Name Is Nothing Then
                        Try
                            System.Threading.Thread.CurrentThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Z-Wave Health"
                        Catch ex As Exception
                        End Try
                        AddSystemThread(CurrentThread())
                    End If
                Catch ex As Exception
                    AddSystemThread(CurrentThread())
                End Try
                ' Second pass covers a thread that already had a name consisting only of blanks.
                Try
                    If System.Threading.Thread.CurrentThread.Name IsNot Nothing Then
                        If System.Threading.Thread.CurrentThread.Name.Trim = "" Then
                            Try
                                System.Threading.Thread.CurrentThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Z-Wave Health"
                            Catch ex As Exception
                            End Try
                            AddSystemThread(CurrentThread())
                        End If
                    End If
                Catch ex As Exception
                    AddSystemThread(CurrentThread())
                End Try
            End If

            ' The setting string is converted to Boolean implicitly under Option Strict Off; True
            ' suppresses the per-node lines in ZHealth_ReportStats.
            Quiet = GetConfigSetting("AutoHome", "Settings", "ZHealth_Quiet", "False").Trim

            ' Endless loop; only an exception, including a thread abort, ends it.
            Do
                Application.DoEvents()

                ' Work happens only while Z-Wave is initialized, health is enabled and the local
                ' controller is primary; otherwise each turn just sleeps 5 seconds.
                If (gZwaveInitialized And gZHealth And gZwave.zwave1.m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_PRIMARY) Then

                    ' Is the clock within the Zwave health time range?
                    If Hour(Now()) = gZHealth_Start And (DoingZHealth = False) And (HadToDo = False) Then
                        ' Entering the start hour clears the cycle tallies and the long-term name
                        ' and presence flags; ZHStatLong's counters are left untouched so they
                        ' accumulate across cycles.
                        LastZHealthParse = 0 'reset this flag in case we turn the hour back
                        For i As Integer = 0 To SWITCHED_ON
                            ZHStat(i).DeviceName = ""
                            ZHStat(i).NodePresent = False
                            ZHStat(i).RNNUSuccess = 0
                            ZHStat(i).RNNUFailure = 0
                            ZHStat(i).NOPSuccess = 0
                            ZHStat(i).NOPFailure = 0
                            ZHStat(i).Controller = False
                            ZHStatLong(i).DeviceName = ""
                            ZHStatLong(i).NodePresent = False
                        Next
                        DoingZHealth = True
                        WriteMon("Z-Wave Health", "ZHealth is starting Z-Wave network optimization.")
                    End If

                    ' The early-stop check runs only from the fifth list fetch of a cycle onward.
                    ' A present node counts as done if it is a controller or has more than three
                    ' successful updates; for example, NodeCount 10 with one controller and nine
                    ' others at four or more successes gives NodeCt 10 and stops the cycle.
                    If LastZHealthParse > 4 Then
                        NodeCt = 0
                        For X As Integer = 1 To 233
                            If ZHStat(X).NodePresent Then
                                If (ZHStat(X).Controller) Then
                                    NodeCt += 1
                                ElseIf ZHStat(X).RNNUSuccess > 3 Then
                                    NodeCt += 1
                                End If
                            End If
                        Next

                        If NodeCt = NodeCount Then
                            'We can't stop optimizing early unless every node is counted -- one node may be missing from the network and "greyed out".
                            'Once stopped early, optimization waits for the stop hour to pass before it can start again the next day.
                            HadToDo = True
                            DoingZHealth = False
                            WriteMon("Z-Wave Health", "ZHealth is stopping Z-Wave network optimization early - all nodes optimized - ZHealth stats:")
                            ZHealth_ReportStats(ZHStat, NodeCount, Quiet)
                            ' MakeReport becomes False when any node's cycle success count differs
                            ' from its long-term count, which happens once an earlier cycle has
                            ' already added to ZHStatLong; in the first cycle both arrays match
                            ' and the history report is skipped.
                            MakeReport = True
                            For X As Integer = 1 To 233
                                If ZHStat(X).RNNUSuccess <> ZHStatLong(X).RNNUSuccess Then

                                    MakeReport = False '  need to update long stats
                                    Exit For
                                End If
                            Next

                            '  If this is different from long stats, add it to long stats
                            If MakeReport = False Then
                                ZHealth_ReportHistory(ZHStatLong, NodeCount)
                            End If
                            ' Resetting the pass counter keeps the early-stop check from firing
                            ' again while HadToDo holds the loop idle.
                            LastZHealthParse = 0
                        End If
                    End If

                    ' Clearing HadToDo at the stop hour lets the next start hour begin a new
                    ' cycle.
                    If Hour(Now()) = gZHealth_Stop And HadToDo = True Then
                        HadToDo = False
                    End If

                    ' Normal end of a cycle, with the same reporting sequence as the early stop;
                    ' LastZHealthParse is not reset here but is cleared at the next start hour.
                    If Hour(Now()) = gZHealth_Stop And DoingZHealth = True Then
                        DoingZHealth = False
                        WriteMon("Z-Wave Health", "ZHealth is stopping Z-Wave network optimization - ZHealth stats:")
                        ZHealth_ReportStats(ZHStat, NodeCount, Quiet)
                        MakeReport = True
                        For X As Integer = 1 To 233
                            If ZHStat(X).RNNUSuccess <> ZHStatLong(X).RNNUSuccess Then
                                MakeReport = False '  need to update long stats
                                Exit For
                            End If
                        Next
                        '  If this is different from long stats, add it to long stats
                        If MakeReport = False Then
                            ZHealth_ReportHistory(ZHStatLong, NodeCount)
                        End If
                    End If

                    If DoingZHealth Then

                        ' Before starting on the next node, the shared Z-Wave command queue must
                        ' drain; the wait sleeps MAX_ZWAVE_COMMANDS_TO_QUEUE milliseconds between
                        ' checks.
                        If (zwCmdQ.Count > 0) Then
                            Application.DoEvents()
                            Do
                                ' If we have a lot going on, don't just spin. Wait and let this get caught up.
                                Thread.Sleep(MAX_ZWAVE_COMMANDS_TO_QUEUE)
                            Loop Until zwCmdQ.Count = 0
                        End If

                        ' Collect devices
                        If NodeQueue Is Nothing Then NodeQueue = New System.Collections.Queue
                        ' Refill only when empty; NodeCount becomes the size of the fresh list,
                        ' and the early-stop tally must match it.
                        If (NodeQueue.Count < 1) Then
                            NodeQueue = Get_Optimize_Node_List(InterfaceName, True, True)
                            NodeCount = NodeQueue.Count
                            WaitTime = Get_Optimize_WaitTime(NodeCount)
                            LastZHealthParse += 1
                        End If

                        ' get waittimes
                        If NodeCount < 10 Then
                            ' Pause chosen from NodeCount, for example 5 nodes give 3 minutes, 30
                            ' give 2 minutes, 50 give 1 minute and 75 give 30 seconds; counts from
                            ' 10 through 20 match no branch and keep the previous value.
                            TimeForNextZwaveRequest = New TimeSpan(0, 3, 0)
                        ElseIf (NodeCount > 20 And NodeCount < 40) Then
                            TimeForNextZwaveRequest = New TimeSpan(0, 2, 0)
                        ElseIf (NodeCount >= 40 And NodeCount < 60) Then
                            TimeForNextZwaveRequest = New TimeSpan(0, 1, 0)
                        ElseIf NodeCount >= 60 Then
                            TimeForNextZwaveRequest = New TimeSpan(0, 0, 30)
                        End If

                        ' Only one node is handled per turn of the outer loop, so the start and
                        ' stop hour checks run between nodes.
                        If (NodeCount > 0 And NodeQueue.Count > 0) Then
                            ' Get each node's device information to deal with 
                            CurrentNode = NodeQueue.Dequeue
                            If Not CurrentNode Is Nothing Then
                                ' Ids that fail validation or exist on no controller are dequeued
                                ' and dropped without any tally.
                                If (ValidNode(CurrentNode.zwave_nodeid) And NodeExists(CurrentNode.zwave_nodeid)) Then
                                    ' Names are filled once per cycle; Nothing is turned into an
                                    ' empty string first so Trim cannot throw.
                                    If ZHStat(CurrentNode.zwave_nodeid).DeviceName Is Nothing Then ZHStat(CurrentNode.zwave_nodeid).DeviceName = ""
                                    If (ZHStat(CurrentNode.zwave_nodeid).DeviceName.Trim = "") Then
                                        ZHStat(CurrentNode.zwave_nodeid).DeviceName = DeviceName(CurrentNode)
                                    End If
                                    If ZHStatLong(CurrentNode.zwave_nodeid).DeviceName Is Nothing Then ZHStatLong(CurrentNode.zwave_nodeid).DeviceName = ""
                                    If (ZHStatLong(CurrentNode.zwave_nodeid).DeviceName.Trim = "") Then
                                        ZHStatLong(CurrentNode.zwave_nodeid).DeviceName = DeviceName(CurrentNode)
                                    End If
                                    ZHStat(CurrentNode.zwave_nodeid).NodePresent = True
                                    ZHStatLong(CurrentNode.zwave_nodeid).NodePresent = True
                                    ' Static and generic controllers are never asked to update
                                    ' neighbors; they only get five null commands, and no pause
                                    ' follows them.
                                    If (CurrentNode.zwave_nodetype = ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Or CurrentNode.zwave_nodetype = ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER) Then
                                        ZHStat(CurrentNode.zwave_nodeid).Controller = True
                                        ZHStatLong(CurrentNode.zwave_nodeid).Controller = True
                                        ' NOPresult is an Integer, so False and True are stored as
                                        ' 0 and -1, and the If treats any nonzero value as
                                        ' success.
                                        NOPresult = False
                                        For i As Integer = 0 To 4
                                            NOP(i) = False
                                            NOP(i) = gZwave.Send_NullCommand_Queued(CurrentNode.zwave_nodeid, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK)
                                            If NOP(i) Then NOPresult = True
                                        Next
                                        If NOPresult Then
                                            ZHStat(CurrentNode.zwave_nodeid).NOPSuccess += 1
                                            ZHStatLong(CurrentNode.zwave_nodeid).NOPSuccess += 1
                                        Else
                                            ZHStat(CurrentNode.zwave_nodeid).NOPFailure += 1
                                            ZHStatLong(CurrentNode.zwave_nodeid).NOPFailure += 1
                                        End If
                                    Else
                                        Res = RNNU_ARR_Returns.Unknown
                                        ' Odd pass numbers call Optimize_Node with 0 and even ones
                                        ' with 1, so successive passes alternate: the first fetch
                                        ' gives 1 and mode 0, the second gives 2 and mode 1.
                                        If (LastZHealthParse And 1) = 1 Then
                                            Res = Optimize_Node(CurrentNode.zwave_nodeid, 0, Quiet, False)
                                        Else
                                            Res = Optimize_Node(CurrentNode.zwave_nodeid, 1, Quiet, False)
                                        End If

                                        ' These five results count as a successful update; any
                                        ' other return, including Unknown, counts as a failure.
                                        Select Case Res
                                            Case RNNU_ARR_Returns.Completed_OK, RNNU_ARR_Returns.NWUP_Completed, RNNU_ARR_Returns.Completed_NoROUTE, _
                                            RNNU_ARR_Returns.Completed_NoACK, RNNU_ARR_Returns.Completed_RegularUsed
                                                ZHStat(CurrentNode.zwave_nodeid).RNNUSuccess += 1
                                                ZHStatLong(CurrentNode.zwave_nodeid).RNNUSuccess += 1
                                            Case Else
                                                ZHStat(CurrentNode.zwave_nodeid).RNNUFailure += 1
                                                ZHStatLong(CurrentNode.zwave_nodeid).RNNUFailure += 1
                                        End Select
                                        NOPresult = False
                                        For i As Integer = 0 To 4
                                            NOP(i) = False
                                            NOP(i) = gZwave.Send_NullCommand_Queued(CurrentNode.zwave_nodeid, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK)
                                            If NOP(i) Then NOPresult = True
                                        Next
                                        If NOPresult Then
                                            ZHStat(CurrentNode.zwave_nodeid).NOPSuccess += 1
                                            ZHStatLong(CurrentNode.zwave_nodeid).NOPSuccess += 1
                                        Else
                                            ZHStat(CurrentNode.zwave_nodeid).NOPFailure += 1
                                            ZHStatLong(CurrentNode.zwave_nodeid).NOPFailure += 1
                                        End If
                                        ' The stopwatch is created once and reused; the wait
                                        ' sleeps in 250 ms steps, processing events, until the
                                        ' pause chosen from NodeCount has elapsed.
                                        If LastOptimizeTime Is Nothing Then
                                            LastOptimizeTime = New Stopwatch
                                        End If
                                        LastOptimizeTime.Reset()
                                        LastOptimizeTime.Start()
                                        Do
                                            Thread.Sleep(250)
                                            Application.DoEvents()
                                        Loop Until LastOptimizeTime.Elapsed > TimeForNextZwaveRequest
                                    End If
                                End If
                            End If
                        End If
                    End If ' if doing zhealth
                End If 'if zwaveinit and zhealth

                Application.DoEvents()

                ' if doing zhealth--don't sleep so long!
                If DoingZHealth = True Then
                    ' The short sleep during a cycle keeps nodes moving; outside a cycle the loop
                    ' only polls every 5 seconds for the start hour.
                    System.Threading.Thread.Sleep(100)
                Else
                    System.Threading.Thread.Sleep(5000)
                End If
            Loop

        Catch ex2 As System.Threading.ThreadAbortException
            ' A thread abort ends the procedure without writing anything to the monitor.
            Exit Sub
        Catch ex2 As Exception
            ' Any other exception is logged and ends the loop, so no further health processing
            ' happens in this call.
            WriteMon("Error", "Exception in ZHealth Process " + "(Reinitialize Z-Wave interface or Restart BravoBex to fix): " & ex2.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sums one cycle's tallies over node ids 1 to 233 and logs percentages, then per-node lines
    ''' unless Quiet. The node denominator is NodeCount minus the controllers present; for example,
    ''' NodeCount 12 with two controllers and eight other nodes seen gives 8 / 10, logged as
    ''' "80.0%".
    ''' </summary>
    Private Sub ZHealth_ReportStats(ByRef ZHStat As ZHealthStat(), ByRef NodeCount As Integer, ByVal Quiet As Boolean)
        Dim NodeCtRemoveController As Integer = NodeCount
        Dim Ratio As Double
        Dim PercentStr As String = ""
        Dim RNNUFailure As Integer
        Dim RNNUSuccess As Integer
        Dim RNNUops As Integer
        Dim NOPFailure As Integer
        Dim NOPSuccess As Integer
        Dim NOPops As Integer
        Dim NodesOptimized As Integer
        Dim NodesOptimizedFull As Integer

        ' Controllers are left out of the node and update totals but still add their null-command
        ' counts.
        For X As Integer = 1 To 233
            If ZHStat(X).NodePresent Then
                If (ZHStat(X).Controller) Then
                    NodeCtRemoveController -= 1
                Else
                    NodesOptimized += 1
                    If ZHStat(X).RNNUSuccess > 3 Then NodesOptimizedFull += 1
                    RNNUops += ZHStat(X).RNNUSuccess + ZHStat(X).RNNUFailure
                    RNNUSuccess += ZHStat(X).RNNUSuccess
                    RNNUFailure += ZHStat(X).RNNUFailure
                End If
                NOPSuccess += ZHStat(X).NOPSuccess
                NOPFailure += ZHStat(X).NOPFailure
                NOPops += ZHStat(X).NOPSuccess + ZHStat(X).NOPFailure
            End If
        Next
        ' Integer operands divide as Double; the ratio is scaled to percent, rounded to one
        ' decimal place and formatted with "#0.0", so 0.8 becomes "80.0%".
        Ratio = NodesOptimized / NodeCtRemoveController
        PercentStr = Format(Round(Ratio * 100, 1), "#0.0") & "%"
        WriteMon("Z-Wave Health", "BravoBex optimized " & NodesOptimized.ToString & " nodes out of " + NodeCtRemoveController.ToString + " possible, resulting in " + PercentStr + _
                        " of the network being optimized fully or partially.")
        ' The full-optimization line appears only when at least one node passed the
        ' more-than-three-successes threshold.
        If (NodesOptimizedFull > 0) Then
            Ratio = NodesOptimizedFull / NodeCtRemoveController
            PercentStr = Format(Round(Ratio * 100, 1), "#0.0") & "%"
            WriteMon("Z-Wave Health", "BravoBex fully optimized " & NodesOptimizedFull.ToString & " nodes out of " + NodeCtRemoveController.ToString + " possible, resulting in " + PercentStr + _
                        " of the network being fully optimized.")
        End If

        Ratio = RNNUSuccess / RNNUops
        PercentStr = Format(Round(Ratio * 100, 1), "#0.0") & "%"
        WriteMon("Z-Wave Health", "ZHealth performed " & RNNUops.ToString & " optimizations of which " & RNNUFailure.ToString & " failed and " & RNNUSuccess.ToString & " succeeded for a " & PercentStr + " success rate.")

        Ratio = NOPSuccess / NOPops
        PercentStr = Format(Round(Ratio * 100, 1), "#0.0") & "%"
        WriteMon("Z-Wave Health", "ZHealth sent " + NOPops.ToString + " ""Null Operation"" commands of which " + NOPFailure.ToString + " failed and " + NOPSuccess.ToString + " succeeded for a " + PercentStr + " success rate.")

        ' Per-node lines show null-command counts for controllers and update counts for every
        ' other node.
        If Quiet = False Then
            For X As Integer = 1 To 233
                If ZHStat(X).NodePresent Then
                    If ZHStat(X).Controller Then
                        WriteMon("Z-Wave Health", "Status of " + ZHStat(X).DeviceName + " (Node " + X.ToString + "): " + ZHStat(X).NOPSuccess.ToString + " successful ""Null Operation"" transmissions, " + ZHStat(X).NOPFailure.ToString + " failures.")
                    Else
                        WriteMon("Z-Wave Health", "Status of " + ZHStat(X).DeviceName + " (Node " + X.ToString + "): " + ZHStat(X).RNNUSuccess.ToString + " successful optimizations, " + ZHStat(X).RNNUFailure.ToString + " failures.")
                    End If
                End If
            Next
        End If

        WriteMon("Z-Wave Health", "ZHealth Finished.")
    End Sub

    ''' <summary>
    ''' Computes the same totals as ZHealth_ReportStats over the long-term array, so the counters
    ''' cover every cycle since the process started, while the presence flags were refreshed at the
    ''' last start hour. Unlike the cycle report, it writes no per-node lines and no closing
    ''' message.
    ''' </summary>
    Private Sub ZHealth_ReportHistory(ByRef ZHStat As ZHealthStat(), ByRef NodeCount As Integer)
        Dim NodeCtRemoveController As Integer = NodeCount
        Dim Ratio As Double
        Dim PercentStr As String = ""
        Dim RNNUFailure As Integer
        Dim RNNUSuccess As Integer
        Dim RNNUops As Integer
        Dim NOPFailure As Integer
        Dim NOPSuccess As Integer
        Dim NOPops As Integer
        Dim NodesOptimized As Integer
        Dim NodesOptimizedFull As Integer

        For X As Integer = 1 To 233
            If ZHStat(X).NodePresent Then
                If (ZHStat(X).Controller) Then
                    NodeCtRemoveController -= 1
                Else
                    NodesOptimized += 1
                    If ZHStat(X).RNNUSuccess > 3 Then NodesOptimizedFull += 1
                    RNNUops += ZHStat(X).RNNUSuccess + ZHStat(X).RNNUFailure
                    RNNUSuccess += ZHStat(X).RNNUSuccess
                    RNNUFailure += ZHStat(X).RNNUFailure
                End If
                ' Null-command totals again include controllers, matching the cycle report.
                NOPops += ZHStat(X).NOPSuccess + ZHStat(X).NOPFailure
                NOPSuccess += ZHStat(X).NOPSuccess
                NOPFailure += ZHStat(X).NOPFailure
            End If
        Next
        WriteMon("Z-Wave Health", "ZHealth Statistics since BravoBex was last started:")
        Ratio = NodesOptimized / NodeCtRemoveController
        PercentStr = Format(Round(Ratio * 100, 1), "#0.0") & "%"
        WriteMon("Z-Wave Health", "Since startup, BravoBex optimized " & NodesOptimized.ToString & " nodes out of " + NodeCtRemoveController.ToString + " possible, resulting in " + PercentStr + _
                        " of the network being optimized fully or partially.")
        If (NodesOptimizedFull > 0) Then
            Ratio = NodesOptimizedFull / NodeCtRemoveController
            PercentStr = Format(Round(Ratio * 100, 1), "#0.0") & "%"
            WriteMon("Z-Wave Health", "Since startup, BravoBex fully optimized " & NodesOptimizedFull.ToString & " nodes out of " + NodeCtRemoveController.ToString + " possible, resulting in " + PercentStr + _
                        " of the network being fully optimized.")
        End If

        Ratio = RNNUSuccess / RNNUops
        PercentStr = Format(Round(Ratio * 100, 1), "#0.0") & "%"
        WriteMon("Z-Wave Health", "Since startup, ZHealth performed " & RNNUops.ToString & " optimizations of which " & RNNUFailure.ToString & " failed and " & RNNUSuccess.ToString & " succeeded for a " & PercentStr + " success rate.")

        Ratio = NOPSuccess / NOPops
        PercentStr = Format(Round(Ratio * 100, 1), "#0.0") & "%"
        WriteMon("Z-Wave Health", "Since startup, ZHealth sent " + NOPops.ToString + " ""Null Operation"" commands of which " + NOPFailure.ToString + " failed and " + NOPSuccess.ToString + " succeeded for a " + PercentStr + " success rate.")

    End Sub

    ''' <summary>
    ''' NodeID arrives as Object; its text form is parsed with Val, so " 12 " and "12x" both give
    ''' 12, with CInt as a fallback and -1 if both fail, which then goes through the InvalidNode
    ''' check.
    ''' </summary>
    Private Function NodeExists(ByRef NodeID As Object) As Boolean
        Dim iNID As Integer
        Try
            iNID = CInt(Val(NodeID.ToString.Trim))
        Catch ex As Exception
            Try
                iNID = CInt(NodeID)
            Catch exx As Exception
                iNID = -1
            End Try
        End Try

        If (InvalidNode(iNID)) Then Return False
        ' The local controller is checked first; remote interfaces are searched only when the node
        ' is not found locally.
        If (gZwave.zwave1.ZWNodes(iNID).Exists) Then Return True

        ' If not, try all remote interfaces
        For Each intf As ZwaveAPI In gZwaveRemoteCol
            ' Nothing entries are skipped, and exceptions from one remote interface are ignored so
            ' the search continues with the next one.
            If intf Is Nothing Then Continue For
            Try
                If intf.ZWNodes(iNID).Exists Then
                    Return True
                End If
            Catch exx As Exception
            End Try
        Next
        Return False

    End Function
#End Region

    Public Function GetNumberOfNodes() As Integer
        ' Reads this instance's zwave1, whereas the other methods here go through gZwave.zwave1.
        Return zwave1.NodeCount
    End Function

    ''' <summary>
    ''' Drains the node ids queued in BaudChange and requests 9600 baud for each valid one. An
    ''' exception ends the drain, and ids not yet dequeued stay queued for the next call. Debug
    ''' output appears only when DEBUG_ZWAVE_BIT is set in gDebug.
    ''' </summary>
    Friend Sub ProcessBaudChanges()
        Dim NodeID As Integer
        Try
            If gZwave.zwave1.BaudChange Is Nothing Then Return
            Do While gZwave.zwave1.BaudChange.Count > 0
                NodeID = CInt(gZwave.zwave1.BaudChange.Dequeue)
                If InvalidNode(NodeID) Then Continue Do
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Attempting to make a rate change for node " & NodeID.ToString)
                gZwave.zwave1.Set_Node_Baud_9600(NodeID)
            Loop
        Catch ex As Exception
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Rate change exception for node " & NodeID.ToString & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a trimmed location label of at most 16 characters and replaces empty location fields
    ''' on the device with "". With bUseLocation2 and bLocationFirst it uses location, with
    ''' bUseLocation2 alone it uses location2, and otherwise it uses location. Left runs after Trim,
    ''' so "Upstairs Master Bedroom" becomes "Upstairs Master " with a trailing space.
    ''' </summary>
    Friend Function CooperLocationMatch(ByRef dv As Scheduler.Classes.DeviceClass) As String
        If dv Is Nothing Then Return ""
        If String.IsNullOrEmpty(dv.location) Then dv.location = ""
        If String.IsNullOrEmpty(dv.location2) Then dv.location2 = ""
        If bUseLocation2 Then
            If bLocationFirst Then
                If dv.location.Trim = "" Then Return ""
                If dv.location.Trim.Length > 16 Then Return Left(dv.location.Trim, 16)
                Return dv.location.Trim
            Else
                If dv.location2.Trim = "" Then Return ""
                If dv.location2.Trim.Length > 16 Then Return Left(dv.location2.Trim, 16)
                Return dv.location2.Trim
            End If
        Else
            If dv.location.Trim = "" Then Return ""
            If dv.location.Trim.Length > 16 Then Return Left(dv.location.Trim, 16)
            Return dv.location.Trim
        End If
    End Function

End Class
