' Optimizes Z-Wave routing for one device. RequestNodeNeighborUpdate_ProcessNode picks the main or
' a remote interface and asks the node to rediscover its neighbors. It then polls that interface's
' NodeNeighborUpdateResponse through the start (0x21) and done (0x22) states, then runs
' Find_Best_Interface and, for nodes that are not slaves, Set_Reset_Return_Route.
' Find_Best_Interface times no-operation frames over each interface and stores the fastest one in
' zwave_remote_id. LoadOneRemoteInterfaceCache then copies that id into the node's ZWNodes entry,
' where negative ids are stored as 0. Results come back through ByRef flags, the space-separated
' ErrorList string and an RNNU_ARR_Returns code.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports Scheduler.Classes

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Optimize Routes"
    ''' <summary>
    ''' The result combines two stages: the neighbor update (RNNU) and the return-route step (ARR).
    ''' Any RNNU failure returns before the ARR stage, so every "RNNU_Success_*" code means the
    ''' neighbor update reached status 0x22. ErrorList only grows, and the same node id can be
    ''' appended twice in one call, for example once for a missing remote and again for a failed
    ''' update.
    ''' </summary>
    Private Overloads Function RequestNodeNeighborUpdate_ProcessNode(ByRef dv As DeviceClass, ByRef ErrorList As String, ByRef ContinueDoo As Boolean, ByRef RemoteIFUpdated As Boolean, ByRef ReturnRouteAdded As Boolean, ByRef TimeToWait As TimeSpan, ByVal NoQueue As Boolean, ByVal SkipARR As Integer, ByVal Quietly As Boolean) As ZW_Constants.RNNU_ARR_Returns

        If dv Is Nothing Then Return ZW_Constants.RNNU_ARR_Returns.Invalid_Environment

        Dim Z As ZwaveAPI = Nothing
        ' Both lookups index ZWNodes with the device's node id, and Or evaluates both sides.
        ' Controllers are rejected before any interface is chosen or any frame is sent.
        If gZwave.zwave1.ZWNodes(dv.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Or gZwave.zwave1.ZWNodes(dv.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then
            If Not Quietly Then WriteMon("Z-Wave", "Node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ") is a controller and cannot be optimized - please use REPLICATION to update its routing table.", "")
            ErrorList &= dv.zwave_nodeid & " "
            ContinueDoo = True
            RemoteIFUpdated = False
            ReturnRouteAdded = False
            Return ZW_Constants.RNNU_ARR_Returns.Controller_No_Function
        End If

        'Get the Z-Wave interface to use for this device
        Dim remote_z_wave_found As Boolean = False
        ' A positive zwave_remote_id selects a remote interface by NodeID. A missing match falls
        ' back to the main interface but still records the node in ErrorList. An empty remote
        ' collection ends the call with an error and leaves ContinueDoo and the other ByRef flags
        ' untouched.
        If dv.zwave_remote_id > 0 Then
            If gZwaveRemoteCol.Count > 0 Then
                For Each Z In gZwaveRemoteCol
                    If Z.NodeID = dv.zwave_remote_id Then
                        remote_z_wave_found = True
                        If Not Quietly Then WriteMon("Z-Wave", "Instructing node # " & dv.zwave_nodeid.ToString & "," & DeviceName(dv) & ", to re-discover its neighbors using interface " & Z.gFriendlyName & "...", "")
                        Exit For
                    End If
                Next
                If Not remote_z_wave_found Then
                    Z = gZwave.zwave1
                    WriteMon("Warning", "Device " & DeviceName(dv) & " references a remote interface at node " & dv.zwave_remote_id.ToString & " which could not be found.  Optimization will be done using the MAIN Z-Wave interface.", "")
                    ErrorList &= dv.zwave_nodeid & " "
                End If
            Else
                WriteMon("Warning", "Cannot optimize node " & dv.zwave_nodeid.ToString & " because it is set to use remote interface " & dv.zwave_remote_id.ToString & " which does not exist.", "")
                Return ZW_Constants.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
            End If
        Else
            Z = gZwave.zwave1
            If Not Quietly Then WriteMon("Z-Wave", "Instructing node # " & dv.zwave_nodeid.ToString & "," & DeviceName(dv) & ", to re-discover its neighbors using the MAIN Z-Wave interface...", "")
        End If

        ' The response is cleared so that a status left over from an earlier node cannot satisfy
        ' the wait loops below.
        Z.NodeNeighborUpdateResponse = 0

        Dim SW As New Stopwatch
        SW.Reset()
        SW.Start()
        Dim RNNUret As Boolean
        Try
            ' NoQueue sends the request directly. Otherwise the request goes through zwCmdQ, and
            ' this thread polls the entry's completed flag every 100 ms, pumping UI messages, for
            ' at most two minutes.
            If NoQueue Then
                RNNUret = Z.FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE(dv.zwave_nodeid, True)
            Else
                Dim zq As New zwque_entry
                zq.nodeid = dv.zwave_nodeid
                zq.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE
                zq.response_boolean = False
                zq.response_string = ""
                zwCmdQ.Enqueue(zq)

                Dim StartTime As DateTime = Now
                Dim TimeoutTime As New TimeSpan(0, 2, 0)
                While Not zq.completed
                    System.Threading.Thread.Sleep(100)
                    Application.DoEvents()
                    If Now.Subtract(StartTime) > TimeoutTime Then Exit While
                End While

                ' If the two-minute limit passes first, completed stays False, and the request is
                ' treated as unanswered even if the queue finishes it later.
                RNNUret = zq.completed AndAlso zq.response_boolean
            End If
            If Not RNNUret Then
                ErrorList &= dv.zwave_nodeid & " "
                If Not Quietly Then
                    If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.CommandClassBattery) Then
                        WriteMon("Warning", "Unable to optimize node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ", it did not respond. This battery powered device needs to be awake to use this Z-Wave feature.", "")
                    Else
                        WriteMon("Warning", "Unable to optimize node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ", it did not respond. ", "")
                    End If
                End If

                ' Recovery from a rejected request: two Node Stops 2 s apart, then a 20 s pause,
                ' before reporting the error and setting ContinueDoo.
                Z.NodeNeighborUpdateResponse = 0
                WriteMon("Warning", "Optimize failure recovery - sending Node Stop and waiting...", "")
                If NoQueue Then
                    wait(2)
                    Z.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                    wait(2)
                    Z.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                Else
                    wait(2)
                    gZwave.NodeStopQueued()
                    wait(2)
                    gZwave.NodeStopQueued()
                End If
                wait(20)
                ContinueDoo = True
                WriteMon("Warning", "Optimize failure recovery - sending Node Stop and waiting... DONE.", "")

                Return ZW_Constants.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
            End If

            ' Wait until everything is all set, or we time out
            Dim startTime_Done As DateTime = Now()
            ' Only the exact value 0x21 ends this loop early. Any other value, including a later
            ' status, waits out the full TimeToWait while polling every 10 ms.
            While Z.NodeNeighborUpdateResponse <> &H21 'REQUEST_NEIGHBOR_UPDATE_STARTED = 0x21
                Application.DoEvents()
                System.Threading.Thread.Sleep(10)
                If Now().Subtract(startTime_Done) > TimeToWait Then Exit While
            End While

            ' A status below 0x21 means the node never reported a start. The interface gets a
            ' serial API soft reset, and any exception from it is ignored, followed by a 10 s
            ' pause.
            If Z.NodeNeighborUpdateResponse < &H21 Then
                If Not Quietly Then WriteMon("Warning", "Unable to optimize node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ", there was no indication that the node neighbor update started. ", "")
                ErrorList &= dv.zwave_nodeid & " "
                Try
                    Z.FUNC_ID_SERIAL_API_SOFT_RESET()
                Catch ex As Exception
                End Try
                wait(10)
                Return ZW_Constants.RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
            ElseIf Z.NodeNeighborUpdateResponse = &H21 Then        'REQUEST_NEIGHBOR_UPDATE_STARTED = 0x21
                If Not Quietly Then WriteMon("Z-Wave", "Optimization of node " & dv.zwave_nodeid.ToString & " successfully started...", "")
                Dim startTime_complete As DateTime = Now()

                ' The completion wait is 4/3 of TimeToWait. For example, 30 s gives 30 / 3 * 4 =
                ' 40 s, and 10 s gives 13.33, which CInt rounds to 13 s.
                Dim maxTimeDbl As Double = TimeToWait.TotalSeconds / 3
                maxTimeDbl *= 4
                Dim maxTime As New TimeSpan(0, 0, CInt(maxTimeDbl))

                ' The loop exits as soon as the status rises past 0x21 or the extended limit
                ' passes.
                While Z.NodeNeighborUpdateResponse <= &H21   'REQUEST_NEIGHBOR_UPDATE_DONE = 0x22
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                    If Now().Subtract(startTime_complete) > maxTime Then Exit While
                End While
                If Z.NodeNeighborUpdateResponse < &H22 Then
                    If Not Quietly Then WriteMon("Warning", "Optimization of node " & dv.zwave_nodeid.ToString & " failed to update its status within " & TimeToWait.ToString, "")
                End If
            End If

            ' Only statuses of 0x21 or higher reach this point, because lower ones returned above.
            ' Only 0x22 falls through to the success path; every other case returns an error.
            Select Case Z.NodeNeighborUpdateResponse
                ' Still at 0x21 after the extended wait means the update started but never
                ' finished. This path soft-resets the interface and pauses 7 s.
                Case &H21 'Already stated started (& cleared), so just not done (timed out).  Sent from controller to this node to update its list of PHYSICAL NEIGHBORS.
                    If Not Quietly Then WriteMon("Warning", "Unable to optimize node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ", the node neighbor update has exceeded the time period.", "")
                    ErrorList &= dv.zwave_nodeid & " "
                    Try
                        Z.FUNC_ID_SERIAL_API_SOFT_RESET()
                    Catch ex As Exception
                    End Try
                    wait(7)
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
                Case &H22 'Success
                    SW.Stop()
                    ' Bit 64 of gDebug enables timing output, comparing the elapsed stopwatch time
                    ' to the allowed TimeToWait.
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Optimize: Time=" & SW.Elapsed.ToString & ", Allowed=" & TimeToWait.ToString & " for device " & DeviceName(dv))
                    If NoQueue Then
                        Z.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                    Else
                        gZwave.NodeStopQueued()
                    End If
                ' This branch and Case Else both send two Node Stops 2 s apart before returning
                ' the error code.
                Case &H23
                    If Not Quietly Then WriteMon("Warning", "Unable to optimize node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ", the node neighbor update failed. (E/A=" & SW.Elapsed.ToString & "/" & TimeToWait.ToString & ")", "")
                    SW.Stop()
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Optimize: Time=" & SW.Elapsed.ToString & ", Allowed=" & TimeToWait.ToString & " for device " & DeviceName(dv))
                    ErrorList &= dv.zwave_nodeid & " "
                    If NoQueue Then
                        Z.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                        wait(2)
                        Z.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                        wait(2)
                    Else
                        gZwave.NodeStopQueued()
                        wait(2)
                        gZwave.NodeStopQueued()
                        wait(2)
                    End If
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
                Case Else
                    If Not Quietly Then WriteMon("Warning", "Unable to optimize node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ", the node neighbor update had an unexpected status=" & Hex(Z.NodeNeighborUpdateResponse), "")
                    ErrorList &= dv.zwave_nodeid & " "
                    If NoQueue Then
                        Z.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                        wait(2)
                        Z.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                        wait(2)
                    Else
                        gZwave.NodeStopQueued()
                        wait(2)
                        gZwave.NodeStopQueued()
                        wait(2)
                    End If
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
            End Select
            ' The response is cleared again so that the next node processed on this interface
            ' starts from 0.
            Z.NodeNeighborUpdateResponse = 0

            If Not Quietly Then WriteMon("Z-Wave", "Device " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & " successfully optimized.", "")
        Catch ex As Exception
            ErrorList &= dv.zwave_nodeid & " "
            If Not Quietly Then WriteMon("Warning", "Unable to optimize node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ", an error occurred: " & ex.Message, "")
            Return ZW_Constants.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
        End Try


        'Find best interface
        Try
            ' An exception in the steps above returns an error before this point is reached.
            ' Without remotes, or if the search throws, RemoteIFUpdated is still reported
            ' as True.
            If gZwaveRemoteCol.Count > 0 Then Me.Find_Best_Interface(dv, RemoteIFUpdated, NoQueue) Else RemoteIFUpdated = True
        Catch ex1 As Exception
            RemoteIFUpdated = True
        End Try

        ' A positive SkipARR ends the call after the neighbor update and interface search, without
        ' touching return routes.
        If SkipARR > 0 Then
            Return ZW_Constants.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
        End If


        ReturnRouteAdded = False
        Dim ApplyRouteDeletes As Boolean = True
        Try
            ' Slave nodes skip the route delete and re-add step. If the node lookup throws,
            ' ApplyRouteDeletes keeps its default of True.
            If gZwave.zwave1.ZWNodes(dv.zwave_nodeid).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_SLAVE Then ApplyRouteDeletes = False
        Catch ex As Exception
        End Try

        Dim sr_ARR As ZW_Constants.ARR_Returns
        If ApplyRouteDeletes Then
            ' There is a 4 s pause between the interface search and the return-route rebuild.
            wait(4)
            If Not Quietly Then WriteMon("Z-Wave", "Removing and Adding Return Routes for Device " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & "...", "")
            sr_ARR = Me.Set_Reset_Return_Route(dv, NoQueue)
            If sr_ARR = ZW_Constants.ARR_Returns.Successful Then ReturnRouteAdded = True
            If Not Quietly Then
                WriteMon("Z-Wave", "Removing and Adding Return Routes for Device " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ": Result=" & sr_ARR.ToString, "")
            End If
        Else
            sr_ARR = ZW_Constants.ARR_Returns.ARR_Not_Applicable
        End If

        If ReturnRouteAdded Then
            Return ZW_Constants.RNNU_ARR_Returns.Successful
        Else
            ' The ARR result is folded into an RNNU success code. Controller_No_Function maps to
            ' NoRoute, Invalid_Environment and Unknown map to Error, and any unlisted value gives
            ' Unknown.
            Select Case sr_ARR
                Case ZW_Constants.ARR_Returns.ARR_Not_Applicable
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
                Case ZW_Constants.ARR_Returns.ARR_Error
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Success_ARR_Error
                Case ZW_Constants.ARR_Returns.ARR_NoRoute
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                Case ZW_Constants.ARR_Returns.ARR_Not_Done
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                Case ZW_Constants.ARR_Returns.Controller_No_Function
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                Case ZW_Constants.ARR_Returns.Invalid_Environment
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Success_ARR_Error
                Case ZW_Constants.ARR_Returns.Unknown
                    Return ZW_Constants.RNNU_ARR_Returns.RNNU_Success_ARR_Error
                Case Else
                    Return ZW_Constants.RNNU_ARR_Returns.Unknown
            End Select
        End If

    End Function
    ''' <summary>
    ''' This runs the search only when remotes exist and the device's remote id is negative. Both
    ''' branches set RemoteIFUpdated to True, whether or not the chosen interface changed.
    ''' </summary>
    Friend Sub Find_Best_Interface(ByRef dv As DeviceClass, ByRef RemoteIFUpdated As Boolean, ByVal NoQueue As Boolean)
        'Find best interface
        If gZwaveRemoteCol.Count > 0 And dv.zwave_remote_id < 0 Then

            ' Keeping the previous id lets the code save and re-cache only when the chosen
            ' interface actually differs.
            Dim last_remote_id As Integer = dv.zwave_remote_id
            WriteMon("Z-Wave", "Testing all remote interfaces to determine most reliable one for this device...", "")
            Dim R As ZwaveAPI
            Dim sw As New Stopwatch
            Dim bestNodeID As Integer = 0
            Dim retBool As Boolean

            WriteMon("Z-Wave", "Testing communications with primary interface for node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ")", "")
            sw.Start()
            Dim k As Integer
            ' Three no-operation frames are sent, stopping at the first failure. The primary's
            ' time becomes the baseline even if one of its frames failed.
            For k = 1 To 3
                retBool = gZwave.zwave1.COMMAND_CLASS_NO_OPERATION(dv.zwave_nodeid, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK)
                If retBool = False Then Exit For
            Next
            sw.Stop()
            ' bestNodeID starts at 0, meaning the main interface, so a remote replaces it only by
            ' beating the primary's time.
            Dim bestTime As Integer = sw.ElapsedMilliseconds

            'first run through any Z-Wave remotes
            For Each R In gZwaveRemoteCol
                WriteMon("Z-Wave", "Testing communications with remote interface " & R.NodeID.ToString & " (" & R.gFriendlyName & ") for node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ")", "")
                sw.Reset()
                sw.Start()
                For k = 1 To 3
                    retBool = R.COMMAND_CLASS_NO_OPERATION(dv.zwave_nodeid, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK)
                    If retBool = False Then Exit For
                Next
                sw.Stop()
                ' A remote counts only if all three of its frames succeeded and its total time is
                ' strictly lower. For example, primary 450 ms, remote 5 at 300 ms and remote 9 at
                ' 320 ms leaves bestNodeID = 5.
                If retBool Then
                    If sw.ElapsedMilliseconds < bestTime Then
                        bestTime = sw.ElapsedMilliseconds
                        bestNodeID = R.NodeID
                    End If
                Else
                    'IO error - do nothing
                End If
            Next

            dv.zwave_remote_id = bestNodeID
            If dv.zwave_remote_id <> last_remote_id Then
                ' The changed device is saved first. The post-processing steps then run in order,
                ' and StepText records which step was running when an exception occurred.
                SaveConfigItem(Global_Enums.DBSaveWhat.Devices, dv, False, dv.ref)
                Dim StepText As String = "Resetting the Interface Cache"
                Try
                    ' This pushes the new remote id into the node cache before instant status and
                    ' return routes are redone for the new interface.
                    gZwave.LoadOneRemoteInterfaceCache(dv)
                    StepText = "Enabling Instant Status"
                    ZWave_Devices.EnableInstantStatus(dv, NoQueue)
                    StepText = "Resetting Return Route"
                    gZwave.Set_Reset_Return_Route(dv, NoQueue)
                Catch ex As Exception
                    WriteMon("Error", "The remote interface for " & DeviceName(dv) & " was changed (in FBI), and there was an exception doing change post processing (" & StepText & "): " & ex.Message, "")
                End Try
                gTempDV = Nothing

            End If

            RemoteIFUpdated = True
        Else
            RemoteIFUpdated = True
        End If
    End Sub
    ''' <summary>
    ''' Only devices flagged as Z-Wave with a valid node id are updated. A negative remote id is
    ''' stored as 0, so -1 becomes 0, the same value used for the main interface.
    ''' </summary>
    Friend Sub LoadOneRemoteInterfaceCache(ByRef dv As DeviceClass)
        If dv Is Nothing Then Exit Sub

        'since there is a change update here - Lets set the remote_interface if it is 
        'a Z-Wave device only assign the remote interface if it is related to a local dongle
        If (dv.misc And dvMISC.ZWAVE) <> 0 Then
            If ZW_Constants.ValidNode(dv.zwave_nodeid) Then
                zwave1.ZWNodes(dv.zwave_nodeid).RemoteInterface = dv.zwave_remote_id
                If zwave1.ZWNodes(dv.zwave_nodeid).RemoteInterface < 0 Then zwave1.ZWNodes(dv.zwave_nodeid).RemoteInterface = 0
            End If
        End If

    End Sub
    ''' <summary>
    ''' This does the same copy as LoadOneRemoteInterfaceCache for every enumerated device. It also
    ''' skips null devices and node ids whose ZWNodes entry is Nothing, and does nothing when no
    ''' remote interfaces exist.
    ''' </summary>
    Private Sub LoadRemoteInterfaceCache()
        'At startup, we'll eventually know the remote interface which sees the given device.  
        '  Here, we'll queue that up.
        'This info will be lost on restart, but will be requeued as devices are either
        'initiated by the PC, or report in.

        If gZwaveRemoteCol.Count <= 0 Then Exit Sub
        Dim devenum1 As clsDeviceEnumeration = DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, "")
        Dim dv As DeviceClass
        Dim z_dev As Boolean

        ' GetNext is called until Finished is set; null entries are skipped rather than ending the
        ' scan.
        While Not devenum1.Finished
            dv = devenum1.GetNext
            If dv Is Nothing Then Continue While
            z_dev = (dv.misc And dvMISC.ZWAVE) <> 0
            If z_dev AndAlso ZW_Constants.ValidNode(dv.zwave_nodeid) AndAlso zwave1.ZWNodes(dv.zwave_nodeid) IsNot Nothing Then
                zwave1.ZWNodes(dv.zwave_nodeid).RemoteInterface = dv.zwave_remote_id
                If zwave1.ZWNodes(dv.zwave_nodeid).RemoteInterface < 0 Then zwave1.ZWNodes(dv.zwave_nodeid).RemoteInterface = 0
            End If
        End While
    End Sub
    ''' <summary>
    ''' This resets RemoteInterface to 0 on every allocated ZWNodes entry, from index 0 to the upper
    ''' bound, leaving empty slots alone.
    ''' </summary>
    Private Sub ClearRemoteInterfaceCache()
        Dim nn As Integer
        For nn = 0 To UBound(zwave1.ZWNodes)
            If zwave1.ZWNodes(nn) Is Nothing = False Then
                zwave1.ZWNodes(nn).RemoteInterface = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Three checks must pass in order: the device carries the ZWAVE_CHILD flag, its command class
    ''' is scene controller configuration, and it matches one of the three model tests. Failing
    ''' either of the first two returns False.
    ''' </summary>
    Friend Shared Function IsSceneControllerButton(ByRef dv As DeviceClass) As Boolean
        If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
        Else
            Return False
        End If
        If dv.ZWave_CommandClass <> Zensys.ZWave.CommandClasses.Types.CommandClassSceneControllerConf Then Return False

        ' Or evaluates all three model tests, even after one has already returned True.
        If IsCooperSceneController(dv) Or IsLevitonWallController(dv) Or IsACTSceneController(dv) Then Return True

        Return False
    End Function
    ''' <summary>
    ''' This matches two manufacturer ids, a single product type and two product ids. Any other
    ''' combination falls out of the function with Boolean's default of False.
    ''' </summary>
    Friend Shared Function Is2GigCT100(ByRef dv As DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        If dv.zwave_MFG_ID = 155 Or dv.zwave_MFG_ID = 152 Then
            If dv.zwave_MFG_Prod_Type = 25601 Then
                If dv.zwave_MFG_Prod_ID = 259 Or dv.zwave_MFG_Prod_ID = 262 Then Return True
            End If
        End If

    End Function
    ''' <summary>
    ''' This returns False for every input, so in IsSceneControllerButton it never contributes a
    ''' match.
    ''' </summary>
    Friend Shared Function IsACTSceneController(ByRef dv As DeviceClass) As Boolean
        Return False

    End Function
#End Region

End Class
