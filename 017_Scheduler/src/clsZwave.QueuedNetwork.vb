' Submits Z-Wave network operations as zwque_entry records on the shared zwCmdQ and blocks the
' caller until that entry's completed flag is set or a timeout passes. These operations are node
' optimization, adding and removing nodes, failed-node removal, controller info, routing info,
' null pings and single-node sync. Callers read results from the same entry object they queued
' (returned_level, response_boolean, response_bytes), so whatever dequeues it must fill those
' fields before setting completed. Every wait pumps Application.DoEvents between sleeps.
' RemoveFailedNodeReal calls the interface directly instead of queuing, and reports through global
' status variables, while ClearZWQueues and HandleWakeUpQ manage the other shared queues and poll
' arrays.
#Region "Imports"

Imports System.Threading
Imports Scheduler.Classes

#End Region 'Imports

Partial Class clsZwave
    Inherits MarshalByRefObject

#Region "Refresh Variables"

    ''' <summary>
    ''' Validates the node, queues a neighbor-update command, waits up to 105 seconds, then maps
    ''' returned_level to an RNNU_ARR_Returns value. Each early guard returns Invalid_Environment:
    ''' Z-Wave not initialized, no device for the node, a device whose zwave_nodeid differs, a
    ''' device without the ZWAVE misc bit, or a node that InvalidNode rejects. When DoListener is
    ''' False the node must also be a listener and must not be flagged IgnorantNonListener; passing
    ''' True skips those two checks.
    ''' </summary>
    Public Function Optimize_Node(ByVal nodeid As Integer, ByVal SkipARR As Integer, Optional ByVal Quietly As Boolean = False, Optional ByVal DoListener As Boolean = False) As ZW_Constants.RNNU_ARR_Returns
        If Not gZwaveInitialized Then Return ZW_Constants.RNNU_ARR_Returns.Invalid_Environment

        Dim dv As Classes.DeviceClass = ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(nodeid)
        If dv Is Nothing Then Return ZW_Constants.RNNU_ARR_Returns.Invalid_Environment
        If dv.zwave_nodeid <> nodeid Then Return ZW_Constants.RNNU_ARR_Returns.Invalid_Environment
        ' The ZWAVE bit of misc must be set; the empty branch simply lets the checks continue.
        If (dv.misc And dvMISC.ZWAVE) <> 0 Then
            ' do nothing
        Else
            Return ZW_Constants.RNNU_ARR_Returns.Invalid_Environment
        End If

        If Not DoListener Then
            If Not IsListener(dv) Then Return ZW_Constants.RNNU_ARR_Returns.Invalid_Environment
            If gZwave.zwave1.ZWNodes(nodeid).IgnorantNonListener Then Return ZW_Constants.RNNU_ARR_Returns.Invalid_Environment
        End If

        If ZW_Constants.InvalidNode(nodeid) Then Return ZW_Constants.RNNU_ARR_Returns.Invalid_Environment

        ' Overall wait budget for the queued command; when it runs out the loop stops and whatever
        ' returned_level holds is used.
        Dim MaxTimeTimeSpan As TimeSpan = New TimeSpan(0, 0, 105)
        Dim zq1 As New zwque_entry ' reusable
        zq1.dv = dv
        ' Static and generic controllers are refused before anything is queued, returning
        ' Controller_No_Function, so they add no queue traffic.
        If gZwave.zwave1.ZWNodes(dv.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Or _
           gZwave.zwave1.ZWNodes(dv.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then
            WriteMon("Z-Wave", _
                     "Node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ") is a controller and cannot be optimized - please use REPLICATION to update its routing table.", "")
            Return ZW_Constants.RNNU_ARR_Returns.Controller_No_Function
        Else
            ' Two flags pick one of four command types: Quietly selects the _Quietly variants and
            ' SkipARR above zero selects NoARR over FULL. Example: Quietly=True with SkipARR=1
            ' gives REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly, while SkipARR of 0 or below
            ' gives the FULL variant.
            If Quietly Then
                If SkipARR > 0 Then
                    zq1.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly
                Else
                    zq1.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly
                End If
            Else
                If SkipARR > 0 Then
                    zq1.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS
                Else
                    zq1.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS
                End If
            End If
            ' Result fields start cleared, so if the command does not finish within the wait the
            ' caller sees returned_level 0.
            zq1.response_boolean = False
            zq1.response_string = ""
            zq1.returned_level = 0
            ' The trace runs only when bit 64 of gDebug is set, and its own failures are swallowed
            ' so logging cannot stop the enqueue.
            Try
                If (gDebug And 64) = 64 Then fDEBUG_ZW_THREAD("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zq1.command_type.ToString & " command from Optimize_Node for node " & zq1.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            Catch ex As Exception
            End Try
            zwCmdQ.Enqueue(zq1)
            Dim start_time As Date = Now
            ' Polls completed every 100 ms while pumping DoEvents; elapsed time comes from the
            ' wall clock, so time spent in DoEvents counts toward the 105 second limit.
            While Not zq1.completed
                Thread.Sleep(100)
                Application.DoEvents()
                If Now.Subtract(start_time) >= MaxTimeTimeSpan Then Exit While
            End While
            Dim result As ZW_Constants.RNNU_ARR_Returns = CType(zq1.returned_level, ZW_Constants.RNNU_ARR_Returns)

            ' IsDefined screens out a level with no enum member; such a value skips logging and
            ' the routing refresh and yields Unknown.
            If System.Enum.IsDefined(GetType(ZW_Constants.RNNU_ARR_Returns), zq1.returned_level) Then
                ' Monitor messages are written only when Quietly is False; the returned result is
                ' the same either way.
                If Not Quietly Then
                    Select Case result ' added 20101126
                        Case ZW_Constants.RNNU_ARR_Returns.ZW_SUC_EXEC_SUCCEEDED_ADD_ROUTE_NA
                            WriteMon("Z-Wave", "Device " & DeviceName(dv) & " Optimization succeeded, Add Route is not applicable for this node.", "")
                        Case ZW_Constants.RNNU_ARR_Returns.Controller_Optimization_Not_Done
                            WriteMon("Z-Wave", "Optimization of " & DeviceName(dv) & " was not done. (Controller)", "")
                        Case ZW_Constants.RNNU_ARR_Returns.Invalid_Environment
                            WriteMon("Z-Wave Warning", DeviceName(dv) & " optimization was not done due to an invalid environment problem.", "")
                        Case ZW_Constants.RNNU_ARR_Returns.NONZERO_LVL_STR_11_ERR_ZOBJ_NULL_OR_PT_NODE_ID_INVALID_
                            WriteMon("Z-Wave Error", "Device " & DeviceName(dv) & " Optimization encountered an error, Add Route was not attempted.", "")
                        Case ZW_Constants.RNNU_ARR_Returns.NONZERO_LVL_STR_12_NODE_UNREACHABLE_OR_STARTZERO
                            WriteMon("Z-Wave Error", "Device " & DeviceName(dv) & " Optimization did NOT start successfully, Add Route was not attempted.", "")
                        Case ZW_Constants.RNNU_ARR_Returns.ZW_SUC_EXEC_FAILED_ADD_ROUTE_FAILURE
                            WriteMon("Z-Wave Error", "Device " & DeviceName(dv) & " Optimization succeeded, Add Route experienced a failure.", "")
                        Case ZW_Constants.RNNU_ARR_Returns.ZW_SUC_EXEC_SUCCEEDED_ADD_ROUTE_NO_ROUTE_AVAIL
                            WriteMon("Z-Wave Warning", "Device " & DeviceName(dv) & " Optimization succeeded, Add Route could not find a return route.", "")
                        Case ZW_Constants.RNNU_ARR_Returns.Optimization_Completed_Add_Return_Route_Not_Done
                            WriteMon("Z-Wave", "Device " & DeviceName(dv) & " Optimization succeeded, Add Return Route was not done.", "")
                        Case ZW_Constants.RNNU_ARR_Returns.Optimization_Completed_Successfully
                            WriteMon("Z-Wave", "Device " & DeviceName(dv) & " Optimization and Add Route completed successfully.", "")
                        Case Else
                            WriteMon("Z-Wave Error", "Device " & DeviceName(dv) & " Optimization and Add Route result could not be determined. Return=" & zq1.returned_level.ToString, "")
                    End Select
                End If
                ' Routing bytes are re-read only on a primary controller whose library is the
                ' installer type or whose Serial API version is 5 or higher. Otherwise the result
                ' is returned without refreshing the stored routing data. GetRoutingInfo queues
                ' its own entry, which can add up to another 60 seconds of waiting.
                If gZwave.zwave1.m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_PRIMARY Then
                    If gZwave.zwave1.LibType = ZW_Constants.ZW_Controller_Types.ZW_LIB_INSTALLER Or gZwave.zwave1.SerialAPIVersion >= 5 Then
                        Try
                            ' update the routing information for this device
                            Dim _routInfo As Byte() = GetRoutingInfo(dv.zwave_nodeid, False)
                            If _routInfo IsNot Nothing Then
                                ' Only replies longer than 28 bytes replace dv.ZWave_GRI_Bytes and
                                ' get saved, so a shorter reply or Nothing leaves the stored bytes
                                ' untouched. Failures here are swallowed and cannot change the
                                ' returned result.
                                If _routInfo.Length > 28 Then
                                    dv.ZWave_GRI_Bytes = _routInfo
                                    Try
                                        ' Notice the false on the end.  Saving this config item does not result in another save of it.
                                        SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
                Return result
            Else
                WriteMon("Z-Wave Error", "Device " & DeviceName(dv) & " Optimization and Add Route result could not be determined.", "")
                Return ZW_Constants.RNNU_ARR_Returns.Unknown
            End If
        End If
    End Function

    ''' <summary>
    ''' Shared wait for the simple queued wrappers. It polls every 100 ms and pumps DoEvents, and
    ''' after ms_timeout it leaves with the entry still incomplete, so callers read whatever the
    ''' entry already holds. Stopwatch timing counts DoEvents time as well as sleep time.
    ''' </summary>
    Private Sub WaitForCommandCompletion(ByRef zq As zwque_entry, ByVal ms_timeout As Integer)
        Dim stopwatch As New Stopwatch()
        stopwatch.Start()
        While Not zq.completed
            Thread.Sleep(100)
            Application.DoEvents()
            If stopwatch.ElapsedMilliseconds >= ms_timeout Then
                ' end the wait - helps to not have unexpected infinite waits.
                ' It is assumed that the command failed if it does not complete in this time frame
                Exit While
            End If
        End While
    End Sub

    ''' <summary>
    ''' Queues NODE_STOP and waits up to 60 seconds; nothing from the entry is reported back.
    ''' </summary>
    Public Sub NodeStopQueued()
        Dim zq As New zwque_entry
        zq.command_type = command_type_values.NODE_STOP
        zq.response_boolean = False
        zwCmdQ.Enqueue(zq)
        WaitForCommandCompletion(zq, 60000)
    End Sub

    ''' <summary>
    ''' Returns response_boolean as written by whatever processes the entry; after a 60 second
    ''' timeout it is still False, so False covers both failure and no answer.
    ''' </summary>
    Public Function RemoveNodeFromNetworkQueued() As Boolean
        Dim zq As New zwque_entry
        zq.command_type = command_type_values.REMOVE_NODE_FROM_NETWORK
        zq.response_boolean = False
        zwCmdQ.Enqueue(zq)
        WaitForCommandCompletion(zq, 60000)
        Return zq.response_boolean
    End Function

    ''' <summary>
    ''' Follows the same pattern as RemoveNodeFromNetworkQueued but with ADD_NODE_TO_NETWORK, so a
    ''' timeout also gives False.
    ''' </summary>
    Public Function AddNodeToNetworkQueued() As Boolean
        Dim zq As New zwque_entry
        zq.command_type = command_type_values.ADD_NODE_TO_NETWORK
        zq.response_boolean = False
        zwCmdQ.Enqueue(zq)
        WaitForCommandCompletion(zq, 60000)
        Return zq.response_boolean
    End Function

    ' gets some controller info
    Public Sub GetControllerInfoQueued()
        ' Only waits for completion, up to 60 seconds; no field of the entry is read back here.
        Dim zq As New zwque_entry
        zq.command_type = command_type_values.GET_CONTROLLER_INFO
        zq.response_boolean = False
        zwCmdQ.Enqueue(zq)
        WaitForCommandCompletion(zq, 60000)
    End Sub

    ' this queued version should be used during background z-wave processing
    Public Sub RemoveFailedNodeQueued(ByVal nodeid As Integer)
        ' Only nodeid and the command type are set, and nothing is read back from the entry after
        ' the wait of up to 60 seconds.
        Dim zq As New zwque_entry
        zq.nodeid = nodeid
        zq.command_type = command_type_values.REMOVE_FAILED_NODE
        zq.response_boolean = False
        zwCmdQ.Enqueue(zq)
        WaitForCommandCompletion(zq, 60000)
    End Sub

    ' this version (real) should only be done by the z-wave background process
    Private Sub RemoveFailedNodeReal(ByVal nodeid As Integer)
        ' Starts as -1 cast to the enum, so it holds no known result until the API call replaces
        ' it.
        Dim result As ZwaveAPI.Enum_RemoveFailedNodeResult = CType(-1, ZwaveAPI.Enum_RemoveFailedNodeResult)
        Dim zwAPI As ZwaveAPI = Nothing
        zwAPI = ZWave_Utils.GetInterfaceZWAPI(nodeid)
        ' The removal number and status globals are written first, so they describe this attempt
        ' even when no interface is found; each outcome below overwrites the status text.
        gZwaveNodeRemovalNumber = nodeid
        gZwaveNodeRemovalStatus = "Attempting to remove node " & nodeid.ToString
        ' Without an interface for the node no ping or removal is attempted, and only the failure
        ' status is recorded.
        If zwAPI Is Nothing Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("In HandleDevicePost, failed to find a Z-Wave interface for node " & nodeid.ToString)
            gZwaveNodeRemovalStatus = "Failed, the Z-Wave interface is inoperable."
        Else
            ' Ping node to avoid asynchronous comm with node during removal
            zwAPI.COMMAND_CLASS_NO_OPERATION(nodeid, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK)
            ' wait 2 seconds because REMOVE_FAILED_NODE fails if the node has become awake
            Global_Utils.wait(2)

            result = zwAPI.FUNC_ID_ZW_REMOVE_FAILED_NODE_ID(nodeid)             ' Remove bad node from routing table and return route.
            ' Each known result maps to a fixed status string; any other value is reported with
            ' its ToString text.
            Select Case result
                Case ZwaveAPI.Enum_RemoveFailedNodeResult.FAILED_NODE_NOT_REMOVED__CONTROLLER_NOT_PRIMARY__NODE_NOT_FOUND
                    gZwaveNodeRemovalStatus = "Failed, node may still exist"
                Case ZwaveAPI.Enum_RemoveFailedNodeResult.FAILED_NODE_REMOVED
                    gZwaveNodeRemovalStatus = "Completed Successfully"
                Case ZwaveAPI.Enum_RemoveFailedNodeResult.FAILED_NODE_NOT_REMOVED__COMM_ACK_RECEIVED_WAKEUP_OR_INCLUSION
                    gZwaveNodeRemovalStatus = "Failed, node is communicating properly, not removed."
                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REPLACE_FAILED_NODE__NODE_READY_TO_BE_REPLACED
                    gZwaveNodeRemovalStatus = "Node Replacement - Ready For New Node"
                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REPLACE_FAILED_NODE__NEW_NODE_COMPLETED_TO_IN_CLUSION
                    gZwaveNodeRemovalStatus = "Node Replacement Finished"
                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REPLACE_FAILED_NODE__OLD_NODE_COMPLETED_FROM_EXCLUSION
                    gZwaveNodeRemovalStatus = "Node Replacement Failed"
                Case Else
                    gZwaveNodeRemovalStatus = "Unknown status received: " & result.ToString
            End Select
        End If
    End Sub

    ' this version is queued up in the zwave processing Q
    ' this will return the routing information for the specified nodeid
    Public Function GetRoutingInfo(ByVal nodeid As Integer, RemoveNonRepeatingNodes As Boolean) As Byte()
        ' Returns Nothing when Z-Wave is not initialized, when the waiting thread is aborted, or
        ' after logging any other exception. After a timeout it returns whatever response_bytes
        ' holds at that moment.
        If Not gZwaveInitialized Then Return Nothing

        Try
            Dim zq As New zwque_entry
            zq.command_type = command_type_values.GET_ROUTING_INFO
            zq.nodeid = nodeid
            ' The flag travels on the entry for the queue consumer to act on; Optimize_Node passes
            ' False.
            zq.RemoveNonRepeatingNodes = RemoveNonRepeatingNodes
            Try
                If (gDebug And 64) = 64 Then fDEBUG_ZW_THREAD("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zq.command_type.ToString & " command from GetRoutingInfo for node " & zq.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            Catch ex As Exception
            End Try
            zwCmdQ.Enqueue(zq)

            ' Waits in 10 ms sleeps and adds 10 to TimeWaited each pass, so 6000 passes reach the
            ' 60000 limit. DoEvents time is not added to the count.
            Dim TimeWaited As Integer = 0
            While Not zq.completed
                Thread.Sleep(10)
                Application.DoEvents()
                TimeWaited += 10
                If TimeWaited >= 60000 Then Exit While
            End While
            Return zq.response_bytes
        Catch ex As System.Threading.ThreadAbortException
            Return Nothing
        Catch ex As Exception
            WriteMon("Error", "Z-Wave GetRoutingInfo experienced an error and did not succeed: " & ex.Message, "")
        End Try
        Return Nothing
    End Function

#End Region 'Refresh Variables

#Region "Self Learn Mode - Queued"

    ''' <summary>
    ''' This sends a NULL command to the Z-Wave Node, meaning that it will just wait for a transmit problem and use the ACK as
    ''' the facility to determine if the node is active or not.  This does not wait for a status to be picked up by the status
    ''' subroutine.  Only the node receives it.
    ''' </summary>
    ''' <param name="nodeid"></param>
    ''' <param name="send_options"></param>
    ''' <returns></returns>
    ''' <remarks>Added 20100924</remarks>
    Public Function NullCommand(ByVal nodeid As Integer, ByVal send_options As ZwaveAPI.transmit_options_values) As Boolean
        ' Thin alias: all checks and waiting happen in Send_NullCommand_Queued.
        Return Send_NullCommand_Queued(nodeid, send_options)
    End Function

    ''' <summary>
    ''' This sends a NULL command to the Z-Wave Node, meaning that it will just wait for a transmit problem and use the ACK as
    ''' the facility to determine if the node is active or not.  This does not wait for a status to be picked up by the status
    ''' subroutine.  Only the node receives it.
    ''' </summary>
    ''' <param name="nodeid"></param>
    ''' <param name="send_options"></param>
    ''' <returns></returns>
    ''' <remarks>Added 20100924
    ''' modified 20110630</remarks>
    Public Function Send_NullCommand_Queued(ByVal nodeid As Integer, ByVal send_options As ZwaveAPI.transmit_options_values) As Boolean
        ' False comes from an uninitialized environment, a thread abort, or a logged exception;
        ' otherwise the result is the entry's response_boolean after the 60 second wait, whether
        ' or not the entry completed.
        If Not gZwaveInitialized Then Return False
        Try
            Dim zq As New zwque_entry
            zq.command_type = command_type_values.NULL_COMMAND
            zq.nodeid = nodeid
            ' Transmit options pass through to the consumer unchanged on the entry.
            zq.TransmitOptions = send_options
            Try
                If (gDebug And 64) = 64 Then fDEBUG_ZW_THREAD("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zq.command_type.ToString & " command from Send_NullCommand_Queued for node " & zq.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            Catch ex As Exception
            End Try
            zwCmdQ.Enqueue(zq)

            ' Uses the same 10 ms counting wait as GetRoutingInfo, ending after 6000 passes.
            Dim TimeWaited As Integer = 0
            While Not zq.completed
                Thread.Sleep(10)
                Application.DoEvents()
                TimeWaited += 10
                If TimeWaited >= 60000 Then Exit While
            End While
            Return zq.response_boolean
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            WriteMon("Error", "Z-Wave Null Command experienced an error and did not succeed: " & ex.Message, "")
        End Try
        Return False
    End Function

#Region "Modify a Single Node"

    ''' <summary>
    ''' Rejects a Nothing device or one without the ZWAVE misc bit, then delegates to
    ''' ZWave_Devices.SyncSingleNode_Queued. Exceptions from that call are logged and give False,
    ''' while a thread abort gives False without logging.
    ''' </summary>
    Public Function SyncSingleNode(ByRef dv As Scheduler.Classes.DeviceClass, ByVal NoQueue As Boolean) As Boolean
        Dim result As Boolean = False
        Try
            If dv Is Nothing Then
                Return False
            Else
                If (dv.misc And dvMISC.ZWAVE) <> 0 Then
                    ' do nothing
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception-A in SyncSingleNode: " & ex.Message)
            Return False
        End Try
        Try
            Return ZWave_Devices.SyncSingleNode_Queued(dv)
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            WriteMon("Error", "Z-Wave SyncSingleNode Command experienced an error and did not succeed: " & ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Each clear has its own Try, so a failure in one step does not prevent the others. The poll
    ''' loop resets zwPollQ, zwPollTrans and zwPollReceive by the same index, relying on the latter
    ''' two being at least as long as zwPollQ.
    ''' </summary>
    Friend Sub ClearZWQueues()
        Try
            If zwCmdQ IsNot Nothing Then
                zwCmdQ.Clear()
            End If
        Catch ex As Exception
        End Try
        Try
            If zwStatPollQ IsNot Nothing Then
                zwStatPollQ.Clear()
            End If
        Catch ex As Exception
        End Try
        Try
            For i As Integer = 0 To zwPollQ.Length - 1
                zwPollQ(i) = False
                zwPollTrans(i) = Nothing
                zwPollReceive(i) = Nothing
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drains the wake-up queue in arrival order and calls WakeUpNotification only for valid nodes
    ''' whose wake-up was queued within the last 1999 ms. Older entries are dropped and logged when
    ''' debug bit 64 is set. Example: a wake-up stamped 1.5 s ago is handled, while one stamped 2.5
    ''' s ago is cancelled. The body dequeues before Count is checked, so the queue must hold at
    ''' least one entry on entry.
    ''' </summary>
    Public Sub HandleWakeUpQ()
        Dim VO As WakeUp_Object
        If (gDebug And 64) = 64 Then fDEBUG_ZW_EXEC("Handling WAKE-UP: Queue contains " & zwWakeUpQ.Count.ToString & " entries.")
        ' get any old WAKE-UP's out of the way first.
        Do
            VO = zwWakeUpQ.Dequeue
            If (gDebug And 64) = 64 Then fDEBUG_ZW_EXEC("Handling WAKE-UP from Node " & VO.NodeID.ToString & " Received at " & VO.DateTime.ToString)
            ' Entries with an invalid node ID are removed from the queue and dropped without any
            ' log line.
            If ZW_Constants.ValidNode(VO.NodeID) Then
                Dim ts As TimeSpan = Now.Subtract(VO.DateTime)
                If ts.TotalMilliseconds > 1999 Then
                    If (gDebug And 64) = 64 Then fDEBUG_ZW_EXEC("Handling WAKE-UP Cancelled for node " & VO.NodeID.ToString & " - wake-up queued at " & VO.DateTime.ToString)
                Else
                    WakeUpNotification(VO.NodeID, True, True)
                End If
            End If
        Loop While zwWakeUpQ.Count > 0 And Not Replicating
    End Sub

#End Region ' Modify a Single Node

#End Region 'Self Learn Mode - Queued

#Region "Replication"

#End Region 'Replication

End Class
