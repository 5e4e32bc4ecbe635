' Runs a neighbor update ("optimize") over every Z-Wave device in the optimize node list. It
' streams HTML progress to an optional web page connection and records the outcome in
' RediscoverStatus. Optimize_All_Nodes_Real drives the loop: it dequeues each device, passes
' non-controller devices to RequestNodeNeighborUpdate_ProcessNode, then fetches and stores the
' device's routing-info bytes, which Get_Neighbor_List turns into a readable neighbor list.
' Polling is suspended and Optimizing is set for the pass, and the remote interface cache is
' cleared at the start and reloaded on each return path after that. Set_Reset_Return_Route
' separately deletes a node's return routes and reassigns them toward its remote interface or the
' local controller.
Option Strict Off
Option Explicit On

Imports System.Text
Imports Scheduler.Classes

Partial Public Class clsZwave
    Inherits MarshalByRefObject

    ''' <summary>
    ''' SkipARR is not used here; it is passed unchanged to the per-node call for each device.
    ''' RediscoverStatus follows the run: 1 at start, 10000 plus the number of devices still queued
    ''' during the loop, 4 on an exception, 5 on a user abort, and 0, 2 or 3 at the end.
    ''' </summary>
    Friend Sub Optimize_All_Nodes_Real(ByVal SkipARR As Integer)
        Dim SB As New StringBuilder

        RediscoverStatus = 1
        WriteMon("Z-Wave", "Starting Z-Wave node neighbor update for all Z-Wave devices...", "")
        ' Progress goes to the page only when a connection state exists and its socket is still
        ' connected. The same StringBuilder is reused for each message and cleared by setting
        ' Length to 0.
        If Not Optimize_All_Nodes_State Is Nothing Then
            If Optimize_All_Nodes_State.workSocket.Connected = True Then
                SB.Append("Starting Z-Wave node neighbor update for all Z-Wave devices...")
                SB.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(Optimize_All_Nodes_State, SB.ToString, False)
                SB.Length = 0

            End If
        End If

        Dim dv As DeviceClass = Nothing
        Dim FailedNodes As String = ""
        Dim SkippedNodes As String = ""

        Dim queue1 As Queue
        Dim fCont As Boolean
        Dim fPageClosed As Boolean = False

        'clear interface cache
        ClearRemoteInterfaceCache()

        ' With no devices there is nothing to optimize. The cache cleared above is reloaded before
        ' leaving, and polling and Optimizing have not been touched yet.
        If DeviceListSL.Count = 0 Then
            RediscoverStatus = 0
            LoadRemoteInterfaceCache()
            Exit Sub
        End If

        Try

            ' SkippedNodes is passed ByRef, so devices the list builder leaves out are already
            ' recorded before the loop starts.
            queue1 = Get_Optimize_Node_List(SkippedNodes, False, False)
            If queue1 Is Nothing OrElse queue1.Count = 0 Then
                RediscoverStatus = 0
                LoadRemoteInterfaceCache()
                Exit Sub
            End If

            Dim ErrorList As String

            ' The wait time is derived from the number of queued devices and passed ByRef to each
            ' per-node call.
            Dim waittime As TimeSpan = Get_Optimize_WaitTime(queue1.Count)


            ErrorList = ""
            ' These flags are cleared again after the Try block, or in the Catch, so polling
            ' resumes however the loop ends.
            PollingSuspended = True

            Optimizing = True

            If Not Optimize_All_Nodes_State Is Nothing Then
                If Optimize_All_Nodes_State.workSocket.Connected = True Then
                    SB.Append("There are approximately " & queue1.Count.ToString & " nodes to optimize.")
                    SB.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(Optimize_All_Nodes_State, SB.ToString, False)
                    SB.Length = 0
                End If
            End If


            Do While queue1.Count > 0


                ' A closed page aborts the pass only when a page started it. When
                ' Optimize_All_Nodes_State is Nothing, the loop always runs to completion.
                If Optimize_All_Nodes_State IsNot Nothing AndAlso Not Optimize_All_Nodes_State.workSocket.Connected Then
                    WriteMon("Warning", "Aborting Optimize because web page was closed.", "")
                    gZwave.RediscoverStatus = 0
                    fPageClosed = True
                    Exit Do 'abort
                End If

                ' Nothing entries are skipped without affecting the status.
                dv = CType(queue1.Dequeue, DeviceClass)
                If dv Is Nothing Then
                    Continue Do
                End If

                ' The remaining count is taken after the dequeue. For example, with 12 devices
                ' left after dequeuing, the status becomes 10012. DoEvents and the short sleep let
                ' the UI react between nodes.
                RediscoverStatus = 10000 + queue1.Count
                Application.DoEvents()
                System.Threading.Thread.Sleep(10)


                fCont = False
                Dim fRemoteIFUpdated As Boolean = False
                Dim fReturnRoute As Boolean = False
                Dim OldZWRemoteID As Integer = -9
                Dim res As ZW_Constants.RNNU_ARR_Returns

                ' Static and generic controller nodes are not sent for neighbor update. They are
                ' listed as skipped, which counts as a success at the end.
                If (gZwave.zwave1.ZWNodes(dv.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER) Or (gZwave.zwave1.ZWNodes(dv.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER) Then
                    WriteMon("Z-Wave", "Node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ") is a controller and cannot be optimized - please use REPLICATION to update its routing table.", "")
                    If Not Optimize_All_Nodes_State Is Nothing Then
                        If Optimize_All_Nodes_State.workSocket.Connected Then
                            SB.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
                            SB.Append("Node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ") is a controller and cannot be optimized - please use REPLICATION to update its routing table.")
                            SB.Append("<br>" & vbCrLf & vbCrLf)
                            gWebServer.tcp_start_send(Optimize_All_Nodes_State, SB.ToString, False)
                            SB.Length = 0
                        End If
                    End If
                    SkippedNodes &= dv.zwave_nodeid.ToString & " "
                Else
                    If Not Optimize_All_Nodes_State Is Nothing Then
                        If Optimize_All_Nodes_State.workSocket.Connected Then
                            SB.Append("<br>" & vbCrLf & vbCrLf)
                            SB.Append("Optimizing node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ")...")
                            gWebServer.tcp_start_send(Optimize_All_Nodes_State, SB.ToString, False)
                            SB.Length = 0
                        End If
                    End If

                    ErrorList = FailedNodes
                    FailedNodes = ""
                    OldZWRemoteID = dv.zwave_remote_id
                    res = RequestNodeNeighborUpdate_ProcessNode(dv, FailedNodes, fCont, fRemoteIFUpdated, fReturnRoute, waittime, False, SkipARR)
                    Dim msg1 As String = "Done.  "

                    ' Each outcome of the per-node call becomes an HTML sentence. Red marks
                    ' outcomes where the update failed or could not start. Orange marks a
                    ' successful update whose return route step had a problem.
                    Select Case res

                        Case ZW_Constants.RNNU_ARR_Returns.AddReturnRoute_Not_Applicable
                            msg1 &= "The optimization was successful, Add Return Route is not applicable for this node.  "

                        Case ZW_Constants.RNNU_ARR_Returns.ARR_Aborted
                            msg1 &= "The operation did not complete because it is not applicable to a controller.  "

                        Case ZW_Constants.RNNU_ARR_Returns.Invalid_Environment
                            msg1 &= HTML_StartFont("#FF0000")
                            msg1 &= "The operation was not started because of an environmental error (e.g. Bad node number).  "
                            msg1 &= "</font>"

                        Case ZW_Constants.RNNU_ARR_Returns.AddReturnRoute_Fail
                            msg1 &= HTML_StartFont("#FF0000")
                            msg1 &= "The operation did not succeed, Add Return Route was not attempted.  Check the log for any additional information.  "
                            msg1 &= "</font>"

                        Case ZW_Constants.RNNU_ARR_Returns.RNNU_Fail
                            msg1 &= HTML_StartFont("#FF0000")
                            msg1 &= "The operation did not start successfully, Add Return Route was not attempted.  Check the log for any additional information.  "
                            msg1 &= "</font>"

                        Case ZW_Constants.RNNU_ARR_Returns.AddReturnRoute_Error
                            msg1 &= HTML_StartFont("#D58000")
                            msg1 &= "The optimization was successful, Add Return Route encountered an error.  Check the log for any additional information.  "
                            msg1 &= "</font>"

                        Case ZW_Constants.RNNU_ARR_Returns.No_Return_Route
                            msg1 &= HTML_StartFont("#D58000")
                            msg1 &= "The optimization was successful, Add Return Route could not find a return route.  "
                            msg1 &= "</font>"

                        Case ZW_Constants.RNNU_ARR_Returns.Skip_ARR
                            msg1 &= "The optimization was successful, Add Return Route was not done.  "

                        Case ZW_Constants.RNNU_ARR_Returns.GoodResult
                            msg1 &= "The optimization and Add Return Route was successful.  "

                        Case Else
                            msg1 &= HTML_StartFont("#FF0000")
                            msg1 &= "The results could not be determined due to an unknown error.  Check the log for any additional information.  "
                            msg1 &= "</font>"

                    End Select

                    FailedNodes = ErrorList & FailedNodes

                    ' The interface-change note is added only when four things hold: the callee
                    ' reports an update, the new ID is non-negative, remote interfaces exist, and
                    ' the ID differs from the one saved before the call.
                    If fRemoteIFUpdated Then
                        If dv.zwave_remote_id >= 0 Then
                            If gZwaveRemoteCol.Count > 0 Then
                                If OldZWRemoteID <> dv.zwave_remote_id Then
                                    msg1 &= "The remote ZW interface to use was updated.  "
                                End If
                            End If

                        End If
                    End If

                    If Not Optimize_All_Nodes_State Is Nothing Then
                        If Optimize_All_Nodes_State.workSocket.Connected Then
                            SB.Append(msg1)
                            SB.Append("<br>" & vbCrLf & vbCrLf)
                            gWebServer.tcp_start_send(Optimize_All_Nodes_State, SB.ToString, False)
                            SB.Length = 0
                        End If
                    End If

                End If

                ' This runs for every dequeued device, including controllers skipped above. The
                ' stored routing bytes therefore get refreshed for them too.
                If gZwave.zwave1.m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_PRIMARY Then 'non-primary cannot get routing info
                    If gZwave.zwave1.LibType = ZW_Constants.ZW_Controller_Types.ZW_LIB_INSTALLER Or gZwave.zwave1.SerialAPIVersion >= 5 Then

                        Try

                            Dim rinfo() As Byte = GetRoutingInfo(dv.zwave_nodeid, False)
                            If Not rinfo Is Nothing Then
                                ' Get_Neighbor_List reads bytes 0 through 28, so only replies
                                ' longer than 28 bytes are stored and shown.
                                If rinfo.Length > 28 Then
                                    dv.ZWave_GRI_Bytes = rinfo
                                    Try
                                        ' Save errors are swallowed so that the neighbor list is
                                        ' still reported for this node.
                                        SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        Dim nl As String = Get_Neighbor_List(dv, False)
                                        If Not Optimize_All_Nodes_State Is Nothing Then
                                            If Optimize_All_Nodes_State.workSocket.Connected Then
                                                SB.Append("Node " & dv.zwave_nodeid.ToString & " Neighbor Status: " & nl)
                                                SB.Append("<br>" & vbCrLf & vbCrLf)
                                                gWebServer.tcp_start_send(Optimize_All_Nodes_State, SB.ToString, False)
                                                SB.Length = 0
                                            End If
                                        End If

                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If


                End If
                If ZWave_ControllerFunc.ZWave_Replication_Abort_Flag Then
                    WriteMon("Warning", "Z-Wave Optimization of the entire network was aborted early by the user.", "")
                    RediscoverStatus = 5 'failed
                    Exit Do
                End If
            Loop

            ' Unless aborted (5), the in-loop progress value is replaced by 0. The final status is
            ' decided after the Try block.
            If RediscoverStatus <> 5 Then RediscoverStatus = 0


            Dim z As ZwaveAPI = Nothing

            If Not gZwaveRemoteCol Is Nothing Then
                If gZwaveRemoteCol.Count > 0 Then

                    ' After the pass, the add-node stop call is issued on each remote interface,
                    ' and a queued stop is issued on the main interface.
                    For Each z In gZwaveRemoteCol
                        If Not z Is Nothing Then
                            z.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                        End If
                    Next

                End If
            End If

            gZwave.NodeStopQueued()

            LoadRemoteInterfaceCache()

        Catch ex As Exception
            ' Any exception ends the whole pass with status 4. The flags and cache are restored
            ' here because the normal path was skipped.
            WriteMon("Error", "In node neighbor update for entire network: " & ex.Message, "")
            RediscoverStatus = 4
            Optimizing = False
            PollingSuspended = False
            LoadRemoteInterfaceCache()
        End Try

        ' The cases are checked in order. An abort keeps status 5 and resets the flag. A closed
        ' page keeps 0, and an error keeps 4. Otherwise, failures give 3, while skipped-only or
        ' clean runs give 2. For example, no failures with SkippedNodes "4 " gives 2.
        If ZWave_ControllerFunc.ZWave_Replication_Abort_Flag Then
            ZWave_ControllerFunc.ZWave_Replication_Abort_Flag = False
        ElseIf fPageClosed Or RediscoverStatus = 4 Then
            ' Keeps the page-closed or error status.
        ElseIf FailedNodes.Trim = "" And SkippedNodes.Trim = "" Then
            WriteMon("Z-Wave", "Done Z-Wave node neighbor update for all Z-Wave devices.", "")
            RediscoverStatus = 2
        ElseIf SkippedNodes.Trim = "" Then
            WriteMon("Z-Wave", "Done Z-Wave node neighbor update for all Z-Wave devices, the following nodes failed: " & FailedNodes, "")
            RediscoverStatus = 3
        ElseIf FailedNodes.Trim = "" Then
            WriteMon("Z-Wave", "Done Z-Wave node neighbor update for all Z-Wave devices, the following nodes were skipped: " & SkippedNodes, "")
            RediscoverStatus = 2 'not a failure
        Else
            WriteMon("Z-Wave", "Done Z-Wave node neighbor update for all Z-Wave devices, the following nodes failed: " & FailedNodes.Trim & ", and the following nodes were skipped: " & SkippedNodes, "")
            RediscoverStatus = 3
        End If
        Optimizing = False
        PollingSuspended = False
    End Sub

    ''' <summary>
    ''' Decodes the stored routing bytes as a bitmask of node IDs: bit j of byte i stands for node
    ''' i*8 + j + 1. Bytes 0 to 28 therefore cover nodes 1 through 232. The device's own node is
    ''' never listed.
    ''' </summary>
    Friend Function Get_Neighbor_List(ByRef dv As DeviceClass, Optional ByVal BareList As Boolean = False) As String
        If dv Is Nothing Then Return ""
        If dv.ZWave_GRI_Bytes Is Nothing Then Return ""
        ' Only an empty array is rejected here. An array with 1 to 28 bytes causes an index
        ' exception in the loop, which is returned as an "Error: " string.
        If dv.ZWave_GRI_Bytes.Length < 1 Then Return ""
        Dim res As String = ""
        Dim cnt As Integer = 0
        Try
            For i As Integer = 0 To 28
                Dim NodeID As Integer

                For j As Integer = 0 To 7            '8 bits per byte, bit 0 = 1

                    ' For example, byte 0 holding 5 sets bits 0 and 2, giving nodes 1 and 3. Bit 3
                    ' of byte 2 gives node 20.
                    NodeID = (i * 8) + (j + 1)

                    If NodeID <> dv.zwave_nodeid Then


                        Select Case j
                            Case 0
                                ' With Option Strict Off, the masked byte is used directly as a
                                ' condition, so any non-zero result counts as a neighbor.
                                If dv.ZWave_GRI_Bytes(i) And 1 Then
                                    cnt += 1
                                    If res.Trim = "" Then
                                        res = NodeID.ToString
                                    Else
                                        res &= ", " & NodeID.ToString
                                    End If
                                End If

                            Case 1
                                If dv.ZWave_GRI_Bytes(i) And 2 Then
                                    cnt += 1
                                    If res.Trim = "" Then
                                        res = NodeID.ToString
                                    Else
                                        res &= ", " & NodeID.ToString
                                    End If
                                End If

                            Case 2
                                If dv.ZWave_GRI_Bytes(i) And 4 Then
                                    cnt += 1
                                    If res.Trim = "" Then
                                        res = NodeID.ToString
                                    Else
                                        res &= ", " & NodeID.ToString
                                    End If
                                End If

                            Case 3
                                If dv.ZWave_GRI_Bytes(i) And 8 Then
                                    cnt += 1
                                    If res.Trim = "" Then
                                        res = NodeID.ToString
                                    Else
                                        res &= ", " & NodeID.ToString
                                    End If
                                End If

                            Case 4
                                If dv.ZWave_GRI_Bytes(i) And 16 Then
                                    cnt += 1
                                    If res.Trim = "" Then
                                        res = NodeID.ToString
                                    Else
                                        res &= ", " & NodeID.ToString
                                    End If
                                End If

                            Case 5
                                If dv.ZWave_GRI_Bytes(i) And 32 Then
                                    cnt += 1
                                    If res.Trim = "" Then
                                        res = NodeID.ToString
                                    Else
                                        res &= ", " & NodeID.ToString
                                    End If
                                End If

                            Case 6
                                If dv.ZWave_GRI_Bytes(i) And 64 Then
                                    cnt += 1
                                    If res.Trim = "" Then
                                        res = NodeID.ToString
                                    Else
                                        res &= ", " & NodeID.ToString
                                    End If
                                End If

                            Case 7
                                If dv.ZWave_GRI_Bytes(i) And 128 Then
                                    cnt += 1
                                    If res.Trim = "" Then
                                        res = NodeID.ToString
                                    Else
                                        res &= ", " & NodeID.ToString
                                    End If
                                End If
                        End Select
                    End If
                Next
            Next

            ' BareList returns just the comma list, or an empty string when there are no
            ' neighbors. Otherwise a count prefix is added, such as "One Neighbor: 4" or "3
            ' Neighbors: 1, 3, 20".
            If cnt = 0 Then
                If BareList Then Return ""
                Return "No Neighbors"
            ElseIf cnt = 1 Then
                If BareList Then Return res
                Return "One Neighbor: " & res
            Else
                If BareList Then Return res
                Return cnt.ToString & " Neighbors: " & res
            End If

        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Validation failures return Invalid_Environment. Certain scene and wall controllers return
    ''' Controller_No_Function. Basic slave nodes return ARR_Not_Applicable. If the node type lookup
    ''' throws, the error is ignored and processing continues.
    ''' </summary>
    Friend Function Set_Reset_Return_Route(ByRef dv As DeviceClass, ByVal NoQueue As Boolean) As ZW_Constants.ARR_Returns
        If dv Is Nothing Then Return ZW_Constants.ARR_Returns.Invalid_Environment
        If (dv.misc And dvMISC.ZWAVE) = 0 Then
            Return ZW_Constants.ARR_Returns.Invalid_Environment
        End If
        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return ZW_Constants.ARR_Returns.Invalid_Environment
        If IsCooperSceneController(dv) Or IsLevitonWallController(dv) Then Return ZW_Constants.ARR_Returns.Controller_No_Function
        Try
            If gZwave.zwave1.ZWNodes(dv.zwave_nodeid).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_SLAVE Then Return ZW_Constants.ARR_Returns.ARR_Not_Applicable
        Catch
        End Try
        Dim ReturnRouteRemoteID As Integer
        ' Return routes point to the device's remote interface ID when it is greater than 0.
        ' Otherwise they point to the local controller's own node ID.
        If dv.zwave_remote_id > 0 Then
            ReturnRouteRemoteID = dv.zwave_remote_id
        Else
            ReturnRouteRemoteID = zwave1.NodeID
        End If
        Dim nodeAPI As ZwaveAPI = Nothing
        Dim success As Boolean = False
        Try
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Removing current return routes for node " & dv.zwave_nodeid.ToString)
            nodeAPI = GetInterfaceZWAPI(dv.zwave_nodeid)
            ' With no interface for the node, the enumeration's zero value is returned and no
            ' routes are assigned.
            If nodeAPI Is Nothing Then
                If (gDebug And 64) = 64 Then
                    fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (SET/RESET RETURN ROUTE) because the requested Z-Wave interface is not operational.")
                End If
                WriteMon("Error", "BravoBex cannot handle a Z-Wave command (SET/RESET RETURN ROUTE) because the requested Z-Wave interface is not operational.", "")
                Return 0
            End If
            ' NoQueue chooses between deleting the routes immediately and queuing the deletion. A
            ' queued delete is counted as a success.
            If NoQueue Then
                success = nodeAPI.FUNC_ID_ZW_DELETE_RETURN_ROUTE(dv.zwave_nodeid)
            Else
                DeleteReturnRoutes_Queued(dv.zwave_nodeid)
                success = True
            End If
            If Not success Then
                If (gDebug And 64) = 64 Then fDEBUG_ZW("Delete Return Route for all routes in node " & dv.zwave_nodeid.ToString & " FAILED")
            End If
        Catch ex As Exception
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Delete Return Route for all routes in node " & dv.zwave_nodeid.ToString & " FAILED: " & ex.Message)
        End Try
        ' Reassignment runs even if the delete failed or threw; such failures are only written to
        ' debug output when bit 64 of gDebug is set.
        Return AssignRoutesForAllDestNodes(dv.zwave_nodeid, NoQueue, ReturnRouteRemoteID)
    End Function

    ''' <summary>
    ''' Forwards every argument to the longer overload and adds False as its final argument.
    ''' </summary>
    Private Overloads Function RequestNodeNeighborUpdate_ProcessNode(ByRef dv As DeviceClass, ByRef ErrorList As String, ByRef ContinueDoo As Boolean, ByRef RemoteIFUpdated As Boolean, ByRef ReturnRouteAdded As Boolean, ByRef TimeToWait As TimeSpan, ByVal NoQueue As Boolean, ByVal SkipARR As Integer) As ZW_Constants.RNNU_ARR_Returns

        Return RequestNodeNeighborUpdate_ProcessNode(dv, ErrorList, ContinueDoo, RemoteIFUpdated, ReturnRouteAdded, TimeToWait, NoQueue, SkipARR, False)

    End Function

End Class
