' Assigns Z-Wave return routes, removes association groups, and sets or reads node indicators and
' node info, either by calling the controller interface directly or through the shared command
' queue zwCmdQ. The queued methods all follow one pattern. They fill a zwque_entry, enqueue it,
' then poll its completed flag every 10 ms for at most 120 seconds while pumping DoEvents, and
' finally read whichever result field the queue consumer filled in. The route assignment first
' calls GetAllNodesForAllGroups to gather every association target of a source node. It then adds
' a return route to each target and, when asked, to an interface node as well. Debug output
' throughout is written only when bit &H40 of gDebug is set.
Imports HS2Util
Imports ZWave_Company
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Management
Imports ScheduleLib

Partial Public Class clsZwave
    Inherits MarshalByRefObject


    ' Private Const MAX_NODES_IN_GROUP As Integer = &H40   '/* R1: 1A 02: Change #13: Support for a maximum of 64 nodes in a group for lifeline device class. See policy in INS10679 */  ' declared in clsZwave.SwitchAllAlarm.vb
    ' Private Const SWITCHED_ON As Integer = 255  ' declared in clsZwave.vb

#Region " ZWave Routing Functions "

    ''' <summary>
    ''' Returns Invalid_Environment for an invalid node, Controller_No_Function for controllers and
    ''' ARR_Not_Applicable for slaves before doing any route work. ret_val is overwritten on every
    ''' assignment, so the caller sees only the result of the last one. For example, targets {5, 9}
    ''' plus HSIFaceNode 20 give three assignments, and the result for node 20 is the one returned.
    ''' </summary>
    Private Function AssignRoutesForAllDestNodes(ByVal source_id As Integer, ByVal no_queue As Boolean, Optional ByVal HSIFaceNode As Integer = -1) As ZW_Constants.ARR_Returns
        ' Add return routes for all destination nodes of a device

        ' ASSIGN_COMPLETE SUptoNodeIDResponse.ResponseData.RetVal=0 invalid parameter, nothing done
        ' ASSIGN_NODEIDnotInListFailed SUptoNodeIDResponse.ResponseData.RetVal=1 a NodeID was not in the controller's nodeinfo list. Check for youre able to see your device in the list, Or reset your Controller.
        ' ASSIGN_ROUTE_LOCKED_BY_ANOTHER_NODE SUptoNodeIDResponse.ResponseData.RetVal=2 route is locked by another node. if another node is doing route assignment at the same time.
        ' ASSIGN_SUCCESS SUptoNodeIDResponse.ResponseData.RetVal=3 route assignment success
        ' ASSIGN_BUSY SUptoNodeIDResponse.ResponseData.RetVal=4s a route assignment is currently ongoing. Reset the controller and then try again.
        Dim ret_val As ZW_Constants.ARR_Returns = ZW_Constants.ARR_Returns.Successful
        ' Set when the interface node is already one of the association targets, so its route is
        ' not assigned a second time after the loop.
        Dim found_hsi_face As Boolean = False
        Try
            If ZW_Constants.InvalidNode(source_id) = True Then Return ZW_Constants.ARR_Returns.Invalid_Environment

            'Ensure that power-operated controllers do not continuously add routes
            Try
                ' If reading the node's class throws, the error is only logged and the method
                ' carries on as if the node were not a controller.
                If zwave1.ZWNodes(source_id).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_STATIC_CONTROLLER Or zwave1.ZWNodes(source_id).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_CONTROLLER Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("AddRoutesForAllDestNodes is exiting as the source node " & source_id.ToString & " is a Controller")
                    Return ZW_Constants.ARR_Returns.Controller_No_Function
                End If
            Catch ex As Exception
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW("ERROR in AddRoutesForAllDestNodes for node " & source_id.ToString & ": " & ex.Message)
            End Try
            Try
                ' The exception here is swallowed, so a node whose class information is not yet
                ' known still goes on to route assignment.
                If gZwave.zwave1.ZWNodes(source_id).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_SLAVE Then Return ZW_Constants.ARR_Returns.ARR_Not_Applicable
            Catch ex As Exception
                'most cases this error is result of path when a new node is added to the network. it will not trigger getting the information and the first try will trigger an exception
            End Try

            Dim no_nodes As Boolean = False
            ' GetAllNodesForAllGroups returns Nothing instead of an empty list, but both cases are
            ' checked here and treated the same.
            Dim nodes_list As SortedList = GetAllNodesForAllGroups(source_id, no_queue)
            If nodes_list Is Nothing Then
                no_nodes = True
            ElseIf nodes_list.Count < 1 Then
                no_nodes = True
            End If

            If no_nodes = True Then
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW("AddRoutesForAllDestNodes for node " & source_id.ToString & " cannot complete - no node list available.")
                ' With no association targets the method continues only when a positive
                ' HSIFaceNode was passed. With the default of -1 it stops and returns
                ' ARR_Not_Done.
                If HSIFaceNode < 1 Then Return ZW_Constants.ARR_Returns.ARR_Not_Done
            End If

            If no_nodes = False Then

                Dim dict_entry As DictionaryEntry
                Dim node As Integer

                ' Each entry's value is a node ID under the key "K" & id, so the loop runs in
                ' string key order: "K12" comes before "K5".
                For Each dict_entry In nodes_list
                    node = CInt(dict_entry.Value)
                    If node = HSIFaceNode Then found_hsi_face = True
                    If no_queue Then
                        Dim ziface As ZwaveAPI = Nothing
                        Try
                            ' A lookup failure and a Nothing result are handled the same way, by
                            ' the check below.
                            ziface = GetInterfaceZWAPI(CInt(source_id))
                        Catch ex As Exception
                            ziface = Nothing
                        End Try
                        If ziface Is Nothing Then
                            If (gDebug And &H40) = &H40 Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (ASSIGN RETURN ROUTE) because the requested Z-Wave interface is not operational.")
                            WriteMon("Error", "BravoBex cannot handle a Z-Wave command (ASSIGN RETURN ROUTE) because the requested Z-Wave interface is not operational.", "")
                            ' A missing interface ends the whole method at this point, so targets
                            ' later in the list get no route.
                            Return ZW_Constants.ARR_Returns.Invalid_Environment
                        End If
                        ret_val = ziface.FUNC_ID_ZW_ASSIGN_RETURN_ROUTE(source_id, node, True)
                        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("ADDED RETURN ROUTE FROM " & source_id.ToString & " TO " & node.ToString & " result=" & ret_val.ToString)
                        WriteMon("Z-Wave", "Return route added from node " & source_id.ToString & " to " & node.ToString & ", Result=" & ret_val.ToString, "")
                    Else
                        'addReturnRoutes_Queued
                        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("ADDED RETURN ROUTE FROM " & source_id.ToString & " TO " & node.ToString & " (queued)")
                        WriteMon("Z-Wave", "Return route queued to be added from node " & source_id.ToString & " to " & node.ToString, "")
                        ' This blocks until the queue consumer completes the entry or 120 seconds
                        ' pass, so each queued target can take up to two minutes.
                        ret_val = AssignReturnRoutes_Queued(source_id, node)
                    End If
                    ' The pause follows every assignment, the last one included, but only when
                    ' there is more than one target. A single target returns without delay.
                    If nodes_list.Count > 1 Then wait(2)
                Next

            End If

            If found_hsi_face = False Then
                ' Only interface node IDs from 1 to 233 are accepted here. Values outside that
                ' range are ignored without any message.
                If HSIFaceNode > 0 And HSIFaceNode < 234 Then
                    Dim ziface As ZwaveAPI = Nothing
                    Try
                        ziface = GetInterfaceZWAPI(CInt(source_id))
                    Catch ex As Exception
                        ziface = Nothing
                    End Try
                    If ziface Is Nothing Then
                        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (ASSIGN RETURN ROUTE HS) because the requested Z-Wave interface is not operational.")
                        WriteMon("Error", "BravoBex cannot handle a Z-Wave command (ASSIGN RETURN ROUTE HS) because the requested Z-Wave interface is not operational.", "")
                        Return ZW_Constants.ARR_Returns.Invalid_Environment
                    End If
                    ' Uses the same direct-or-queued choice as the loop, so one call never mixes
                    ' the two paths.
                    If no_queue Then
                        ret_val = ziface.FUNC_ID_ZW_ASSIGN_RETURN_ROUTE(source_id, HSIFaceNode, True)
                    Else
                        ret_val = AssignReturnRoutes_Queued(source_id, HSIFaceNode)
                    End If
                End If
            End If
            Return ret_val
        Catch ex As Exception
            WriteMon("Z-Wave Error", "Adding return routes for all destination nodes of a device: " & ex.Message, "")
            If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Z-Wave Error Adding return routes for all destination nodes of a device: " & ex.Message)
        End Try
        ' Reached only after an exception was caught above, since every path that does not throw
        ' returns earlier.
        Return ZW_Constants.ARR_Returns.Unknown
    End Function

    ''' <summary>
    ''' Builds a set of target node IDs with no duplicates, keyed "K" &amp; id. A duplicate Add
    ''' throws, and the empty Catch drops it. For example, group 1 → {3,5} and group 2 → {5,7} give
    ''' K3, K5, K7. Returns Nothing when there are no targets or on any error.
    ''' </summary>
    Private Function GetAllNodesForAllGroups(ByVal source_id As Integer, ByVal no_queue As Boolean) As SortedList
        If ZW_Constants.InvalidNode(source_id) = True Then Return Nothing

        ' Get the node list for all groups
        Try
            Dim dev() As Scheduler.Classes.DeviceClass = ZWave_Utils.Find_Devices_Using_ZWave_NodeID(source_id)
            Dim str As String = ""
            Dim i As Integer
            Dim lst As New SortedList

            ' If the device lookup returns Nothing, no association is queried and the method
            ' returns Nothing.
            If (dev Is Nothing) = False Then

                If dev.Length = 0 Then
                    ' cross devices here...        
                    Dim assoc_return As New Get_Associations_Return
                    ' With no device record for the node, only association group 1 is read.
                    assoc_return = Get_Associations_RealEx(source_id, 1, no_queue)
                    If assoc_return.MaxNodes > 0 Then
                        For i = 0 To UBound(assoc_return.NodeList)
                            If assoc_return.NodeList(i) <> 0 Then
                                Try
                                    lst.Add("K" & assoc_return.NodeList(i).ToString, assoc_return.NodeList(i))
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                    End If
                Else
                    Dim zdev As Scheduler.Classes.DeviceClass = dev(0)

                    If (zdev Is Nothing) = False Then

                        ' The group list is comma separated. Empty items are skipped, and Val
                        ' turns text without a leading number into 0, which the range check then
                        ' rejects. So "1,,x,3" queries groups 1 and 3.
                        Dim s() As String = Split(zdev.ZWave_Assoc_Groups_String, ",")

                        Dim grp_str As String
                        Dim grp As Integer
                        For Each grp_str In s

                            Dim grp_str_display As String = ""

                            If (String.IsNullOrEmpty(grp_str) = False) Then
                                grp = CInt(Val(grp_str))
                                ' Only group numbers 1 to 255 are queried, which matches the CByte
                                ' range used for grouping identifiers elsewhere.
                                If grp > 0 And grp < 256 Then

                                    Dim assoc_return As New Get_Associations_Return
                                    ' Queries by the device record's own node ID. Only the first
                                    ' device found for the node is used.
                                    assoc_return = Get_Associations_RealEx(zdev.zwave_nodeid, grp, no_queue)
                                    ' MaxNodes of 0 means no usable report, and zero entries in
                                    ' NodeList are empty slots, not node IDs.
                                    If assoc_return.MaxNodes > 0 Then
                                        For i = 0 To UBound(assoc_return.NodeList)
                                            If assoc_return.NodeList(i) <> 0 Then
                                                Try
                                                    lst.Add("K" & assoc_return.NodeList(i).ToString, assoc_return.NodeList(i))
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                        Next grp_str

                    End If

                End If
            End If
            ' An empty list becomes Nothing, so callers cannot tell "no members" apart from
            ' "lookup failed".
            If lst.Count > 0 Then Return lst Else Return Nothing
        Catch ex As Exception
            WriteMon("Z-Wave Error", "Getting all nodes for all association groups: " & ex.Message, "")
            If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Z-Wave Error Getting all nodes for all association groups: " & ex.Message)
        End Try
        Return Nothing
    End Function


#End Region


#Region " ZWave Association Functions "

    ''' <summary>
    ''' Returns nothing to the caller. It only waits, for at most 120 seconds, for the queue
    ''' consumer to handle DELETE_RETURN_ROUTES for the node.
    ''' </summary>
    Public Sub DeleteReturnRoutes_Queued(ByVal nodeid As Integer)

        Dim timerW As New Stopwatch

        Dim zq_entry As New zwque_entry
        Try
            zq_entry.command_type = command_type_values.DELETE_RETURN_ROUTES
            zq_entry.nodeid = nodeid
            zq_entry.wait = False
            zq_entry.dv = Nothing

            ' Thread-safe handling 
            Try
                ' Logging is wrapped in its own Try so that a failure while building the message
                ' never stops the enqueue.
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW_THREAD("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zq_entry.command_type.ToString & " command from DeleteReturnRoutes_Queued for node " & zq_entry.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            Catch ex As Exception
            End Try

            zwCmdQ.Enqueue(zq_entry)

            timerW.Start()

            ' The completed flag is set by whatever consumes zwCmdQ. When the wait times out the
            ' method stops waiting but does not take the entry out of the queue.
            Do Until zq_entry.completed = True OrElse timerW.ElapsedMilliseconds >= 120000 '120 seconds max
                Thread.Sleep(10)
                Application.DoEvents()
            Loop
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' ThreadAbortException is caught separately so it is not logged, and the runtime
            ' raises it again at the end of its Catch block.
            WriteMon("Error", "Z-Wave DeleteReturnRoutesQueued failed, " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Queues one ADD_RETURN_ROUTES entry from nodeid to dest_nodeid and returns the
    ''' response_integer the queue consumer stores, converted to ARR_Returns.
    ''' </summary>
    Public Function AssignReturnRoutes_Queued(ByVal nodeid As Integer, ByVal dest_nodeid As Integer) As ZW_Constants.ARR_Returns

        Dim timerW As New Stopwatch

        Dim zq_entry As New zwque_entry
        Try
            zq_entry.command_type = command_type_values.ADD_RETURN_ROUTES
            zq_entry.nodeid = nodeid
            zq_entry.dest_nodeid = dest_nodeid
            zq_entry.wait = False
            zq_entry.dv = Nothing
            ' Preset so that a wait that times out returns 4 rather than whatever default the
            ' field would otherwise have.
            zq_entry.response_integer = 4

            ' Thread-safe handling 
            Try
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW_THREAD("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zq_entry.command_type.ToString & " command from AssignReturnRoutes_Queued for node " & zq_entry.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            Catch ex As Exception
            End Try

            zwCmdQ.Enqueue(zq_entry)

            timerW.Start()

            Do Until zq_entry.completed = True OrElse timerW.ElapsedMilliseconds >= 120000 '120 seconds max
                Thread.Sleep(10)
                Application.DoEvents()
            Loop

            ' This holds the consumer's result if the entry completed in time, and otherwise the
            ' preset value above.
            Return zq_entry.response_integer

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            WriteMon("Error", "Z-Wave AddReturnRoutesQueued failed, " & ex.Message, "")
        End Try

    End Function

    ''' <summary>
    ''' Sends the Association Remove frame directly through SendRawBytes, not through zwCmdQ. With
    ''' the default RemoveNode of SWITCHED_ON, RemoveBytes stays Nothing and the frame carries only
    ''' the group, so the whole group is cleared. RemoveNode 7 instead gives RemoveBytes {7}.
    ''' </summary>
    Public Function Set_Association_Remove_Real_Queued(ByVal snode As Integer, ByVal group As Integer, Optional ByVal RemoveNode As Byte = SWITCHED_ON) As String
        Dim result As String = ""
        Dim RemoveBytes() As Byte = Nothing
        If RemoveNode <> SWITCHED_ON Then
            ReDim RemoveBytes(0)
            RemoveBytes(0) = RemoveNode
        End If

        Dim zdev As Scheduler.Classes.DeviceClass = Nothing
        Try
            ' A failed lookup leaves zdev as Nothing. The removal is still sent, and only the
            ' later device check is skipped.
            zdev = ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(snode)
        Catch ex As Exception
            zdev = Nothing
        End Try

        Try

            ' Zw_AssociationRemoveFrame(Byte groupingIdentifier, [Optional] List<Byte> nodeIDs)
            ' Set off just the grouping identifier to remove all nodes from the group
            Dim AssociationRemoveFrame() As Byte = Zensys.ZWave.FrameGenerator.Zw_AssociationRemoveFrame(CByte(group), RemoveBytes)

            Dim sendResult() As Byte = SendRawBytes(snode, AssociationRemoveFrame, AssociationRemoveFrame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)

            If (gDebug And &H40) = &H40 Then fDEBUG_ZW("REMOVED ALL ASSOCIATIONS FROM GROUP " & group.ToString & " FOR NODE " & snode.ToString)

            If (zdev Is Nothing) = False Then
                If zdev.zwave_MFG_ID = MAX_NODES_IN_GROUP Then wait(3) ' #define DELAY_AFTER_ASSOCIATION_SET	64
            End If

            ' Success is reported whenever the send returns without throwing. The bytes returned
            ' from the send are not examined.
            result = "Association removed successfully"

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception

            result = "Removing Association failed" & ex.Message
        End Try
        Return result
    End Function

#End Region

#Region " Indicator Functions "

    ''' <summary>
    ''' DoNotQueueCommand sends at once through Set_Indicator_Real_Local. Otherwise the single value
    ''' byte goes into data_bytes of a SET_INDICATOR entry, and the response_boolean left by the
    ''' consumer is returned after completion or the 120-second timeout.
    ''' </summary>
    Public Function Set_Indicator_Real(ByVal nodeid As Integer, ByVal value As Byte, Optional ByVal DoNotQueueCommand As Boolean = False) As Boolean
        If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("Set_Indicator_Real, nodeid: " & nodeid.ToString & " DoNotQ=" & DoNotQueueCommand.ToString)
        If DoNotQueueCommand = True Then
            Return Set_Indicator_Real_Local(nodeid, value)
        Else
            Dim zq_entry As New zwque_entry
            Dim cmdData(0) As Byte
            Try
                zq_entry.command_type = command_type_values.SET_INDICATOR
                cmdData(0) = value
                zq_entry.nodeid = nodeid
                zq_entry.data_bytes = cmdData
                zq_entry.wait = False
                zq_entry.dv = Nothing
                zq_entry.Func_ID = 0

                zwCmdQ.Enqueue(zq_entry)

                Dim timerW As Stopwatch = New Stopwatch
                timerW.Start()

                Do Until zq_entry.completed = True OrElse timerW.ElapsedMilliseconds >= 120000 '120 seconds max
                    Thread.Sleep(10)
                    Application.DoEvents()
                Loop

                Return zq_entry.response_boolean
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                WriteMon("Error", "Z-Wave Set_Indicator_Real failed, " & ex.Message, "")
            End Try
        End If
        ' Reached only when the queued path threw, so any failure there returns False.
        Return False
    End Function

    ''' <summary>
    ''' CByte throws an OverflowException for values outside 0 to 255, for example 256. That
    ''' exception is caught below and the method returns False without sending anything.
    ''' </summary>
    Private Function Set_Indicator_Real_Local(ByVal nodeid As Integer, ByVal value As Integer) As Boolean
        Dim cmdData() As Byte
        Dim retData() As Byte = Nothing

        Try

            ' #define WRITE_ZWAVE_GW(ZWAVE_SET_INDICATOR,0x04,0,1,0xFF or 0x00)
            cmdData = Zensys.ZWave.FrameGenerator.Zw_IndicatorSetFrame(CByte(value))

            ' Sent without waiting for a reply, so True only reflects the result of
            ' SendRawBytesLocal, not any state reported by the node.
            Return SendRawBytesLocal(retData, nodeid, cmdData, cmdData.Length, False, 0, Nothing, ZWSecureTrans.Undefined)

        Catch ex As Exception
            If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Exception in Set_Indicator_Real_Local for node " & nodeid.ToString & ", value " & value.ToString & ": = " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the level from the indicator report, or -1 when the queued path throws. A queued
    ''' call that times out returns whatever returned_level already holds.
    ''' </summary>
    Public Function Get_Indicator_Real(ByVal nodeid As Integer, ByVal eWait As eWaitOrNot, Optional ByVal DoNotQueueCommand As Boolean = False) As Integer
        If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("Get_Indicator_Real, nodeid: " & nodeid.ToString & ", DoNotQ=" & DoNotQueueCommand.ToString)
        If DoNotQueueCommand = True Then
            Return Get_Indicator_Real_Local(nodeid, eWait)
        Else
            Dim zq_entry As New zwque_entry
            Try
                zq_entry.command_type = command_type_values.GET_INDICATOR
                zq_entry.nodeid = nodeid
                ' IIf returns an Object, so the eWaitOrNot value is turned into a Boolean for the
                ' entry's wait flag.
                zq_entry.wait = IIf(eWait = eWaitOrNot.Wait, True, False)
                zq_entry.dv = Nothing
                zq_entry.Func_ID = 135
                zwCmdQ.Enqueue(zq_entry)

                Dim timerW As Stopwatch = New Stopwatch
                timerW.Start()

                Do Until zq_entry.completed = True OrElse timerW.ElapsedMilliseconds >= 120000 ' 120 seconds max
                    Thread.Sleep(10)
                    Application.DoEvents()
                Loop

                Return zq_entry.returned_level
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                WriteMon("Error", "Z-Wave Get_Indicator_Real failed, " & ex.Message, "")
            End Try
            Return -1
        End If
    End Function

    ''' <summary>
    ''' With NoQueue the node info request goes straight to the interface and the result is returned
    ''' without waiting for the node's reply. The queued path sets wait to True and returns the
    ''' consumer's response_boolean.
    ''' </summary>
    Public Function Get_Protocol_NodeInfo(ByVal nodeid As Integer, ByVal NoQueue As Boolean) As Boolean
        If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("Get_Protocol_NodeInfo, nodeid: " & nodeid.ToString)
        If NoQueue Then
            'GET_PROTOCOL_NODEINFO
            Dim ziface As ZwaveAPI = Nothing
            Try
                ziface = GetInterfaceZWAPI(CInt(nodeid))
            Catch ex As Exception
                ziface = Nothing
            End Try
            If ziface Is Nothing Then
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (Get Protocol Node Info) because the requested Z-Wave interface is not operational.")
                WriteMon("Error", "BravoBex cannot handle a Z-Wave command (Get Protocol Node Info) because the requested Z-Wave interface is not operational.", "")
                Return False
            End If
            ' The False argument is passed through to FUNC_ID_ZW_REQUEST_NODE_INFO unchanged.
            Return ziface.FUNC_ID_ZW_REQUEST_NODE_INFO(nodeid, False) 'Sends a request for nodeinformation frame (NIF) from a specific node.
        Else
            Dim zq_entry As New zwque_entry
            Try
                zq_entry.command_type = command_type_values.GET_NODEINFO
                zq_entry.nodeid = nodeid
                zq_entry.wait = True
                zq_entry.dv = Nothing

                zwCmdQ.Enqueue(zq_entry)

                Dim timerW As Stopwatch = New Stopwatch
                timerW.Start()

                Do Until zq_entry.completed = True OrElse timerW.ElapsedMilliseconds >= 120000 '120 seconds max
                    Thread.Sleep(10)
                    Application.DoEvents()
                Loop

                Return zq_entry.response_boolean
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                WriteMon("Error", "Z-Wave Get_Protocol_NodeInfo failed, " & ex.Message, "")
            End Try
        End If
        ' Reached only after the queued path threw.
        Return False
    End Function

    ''' <summary>
    ''' Returns the byte at index 2 of the reply when eWait is Wait and a reply arrived. In every
    ''' other case it returns -1, including DoNotWait even after a successful send, so -1 cannot be
    ''' read as a failure on its own.
    ''' </summary>
    Private Function Get_Indicator_Real_Local(ByVal nodeid As Integer, ByVal eWait As eWaitOrNot) As Integer

        ' #define WRITE_ZWAVE_GW(ZWAVE_INDICATOR_GET,0x03,0,0,0)"
        Dim retData() As Byte = Nothing
        Dim indret As String = ""

        Dim cmdData() As Byte

        cmdData = Zensys.ZWave.FrameGenerator.Zw_IndicatorGetFrame()

        Try

            ' The values 135 and {&H3} and the wait flag are passed to SendRawBytesLocal only as
            ' arguments, and retData is filled by reference. A False result returns -1 straight
            ' away.
            If SendRawBytesLocal(retData, nodeid, cmdData, cmdData.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 135, New Byte() {&H3}, ZWSecureTrans.Undefined) = False Then Return -1

        Catch ex As Exception
            ' A send exception clears retData, so the Wait branch below returns -1 for it.
            retData = Nothing
        End Try

        If eWait = eWaitOrNot.DoNotWait Then
            'wait = False so we don't want to wait for a reply - not expecting one
            Return -1
        Else
            If retData Is Nothing Then
                Return -1
            Else
                ' For a reply such as {a, b, 255} this returns 255 as the indicator level.
                Return retData(2)
            End If
        End If
    End Function


#End Region

End Class
