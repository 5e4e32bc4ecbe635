' Builds Z-Wave serial API request frames and sends them through this interface's
' SendToZWInterface. The requests cover initialization, node information, adding and removing
' nodes, neighbor and return-route upkeep, raw data sends, soft reset and this controller's own
' node information. Most builders fill a byte array whose first byte equals the array length,
' whose second byte is 0 and whose third is a ZW_Constants function ID, followed by parameters.
' Several set shared state before sending, such as CurrentNode, AddRemoveNodeStatus,
' NodeNeighborUpdateResponse or RemoveFailedNodeStatus. All diagnostic output is gated by bit 64
' of Global_Vars.gDebug.
Imports System.Threading
Imports System.IO.Ports

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject

#Region "Debug Functions"
    ''' <summary>
    ''' Renders a frame as uppercase two-digit hex bytes joined by dashes, for log messages. For
    ''' example, {&amp;H1, &amp;HAB, &amp;H5} gives "01-AB-05". A null or empty frame gives an empty
    ''' string.
    ''' </summary>
    Friend Shared Function Debug_Frame(ByVal Frame() As Byte) As String
        If Frame Is Nothing Then Return ""
        If Frame.Length < 1 Then Return ""
        Dim R As String = ""
        For i As Integer = 0 To Frame.Length - 1
            ' R is empty only before the first byte is added, so no dash goes in front of the
            ' first byte.
            If R.Trim = "" Then
                R = Frame(i).ToString("x2").ToUpper
            Else
                R &= "-" & Frame(i).ToString("x2").ToUpper
            End If
        Next
        Return R
    End Function
#End Region

#Region "Serial Functions"
    Friend Function FUNC_ID_SERIAL_API_GET_INIT_DATA(Optional ByVal Node As Integer = 0) As Boolean

        Dim RequestBuf(2) As Byte

        ' The default node 0 clears SerialAPIVersion before asking for init data.
        ' SerialAPI_ApplicationNodeInformation refuses to run while that value is below 4.
        If Node = 0 Then SerialAPIVersion = 0

        Try
            'Send ID_SERIAL_API_GET_INIT_DATA requesting the bitfield of the nodearray
            RequestBuf(0) = 3
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_SERIAL_API_GET_INIT_DATA
            ' Three-byte frame: length 3, 0, function ID, with no parameters. Any exception from
            ' the send also ends in False, so callers can't tell a failed send from a thrown
            ' error.
            If Not SendToZWInterface(RequestBuf, 3, True, Node, True) Then Return False

        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function


#End Region

#Region "Node Information"
    ''' <summary>
    ''' Asks one node for its node information. True only means SendToZWInterface succeeded for that
    ''' node. Silent suppresses both monitor messages.
    ''' </summary>
    Function FUNC_ID_ZW_REQUEST_NODE_INFO(ByVal nodeid As Integer, Optional ByVal Silent As Boolean = False) As Boolean
        Dim RequestBuf(3) As Byte

        If Silent = False Then Global_Utils.WriteMon("Z-Wave", "Contacting node " & nodeid.ToString & " to get supported features", "")

        Try
            'Build the nodeinfo request frame
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_REQUEST_NODE_INFO
            RequestBuf(3) = nodeid
            ' CurrentNode is set through the class name, so it is shared by all instances. It is
            ' set before the send, so it already names this node while the request is outstanding.
            ZwaveAPI.CurrentNode = nodeid

            'And transmit it to our interface
            If Not SendToZWInterface(RequestBuf, 4, True, nodeid, True) Then
                If Silent = False Then
                    Global_Utils.WriteMon("Warning", "Node " & nodeid.ToString & " did not respond, device may not operate as expected", "")
                End If
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        'This node is deemed online.
        Return True

    End Function
    ''' <summary>
    ''' Same four-byte layout as FUNC_ID_ZW_REQUEST_NODE_INFO, with a different function ID and no
    ''' monitor messages. It also updates the shared CurrentNode before sending.
    ''' </summary>
    Friend Function FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO(ByVal nodeid As Integer) As Boolean
        Dim RequestBuf(3) As Byte
        Try
            'Build the nodeinfo request frame
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO
            RequestBuf(3) = nodeid
            ZwaveAPI.CurrentNode = nodeid

            'And transmit it to our interface
            If Not SendToZWInterface(RequestBuf, 4, True, nodeid, True) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        'This node is deemed online.
        Return True
    End Function
    Private Function FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION(ByVal listening As Integer, ByVal node_generic As Integer, ByVal node_specific As Integer) As Boolean
        Dim RequestBuf(6) As Byte
        ' The cast to the generic device class enum is used only to print a readable name in the
        ' debug line. The raw integer is what goes into the frame.
        Dim TypeGeneric As ZW_Constants.ZW_GENERIC_DEVICE_CLASS = node_generic

        If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("PROCEDURE: ApplicationNodeInformation - START with listening=" & listening.ToString & ", node_generic=" & TypeGeneric.ToString & ", node_specific=" & node_specific.ToString)

        Try
            'Build the SerialAPI SetAppNodeInfo request frame
            RequestBuf(0) = 7
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION
            ' The three integer parameters are narrowed to bytes here. Callers must pass values
            ' from 0 to 255 or the assignment throws, and the Catch then returns False.
            RequestBuf(3) = listening
            RequestBuf(4) = node_generic
            RequestBuf(5) = node_specific
            RequestBuf(6) = 0 'Reserved byte in Z-Wave API
            ' Passes False and node 0, the same values FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop
            ' passes when its wait flag is off.
            If Not SendToZWInterface(RequestBuf, 7, False, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Private Function FUNC_ID_SERIAL_API_GET_CAPABILITIES() As Boolean
        Dim RequestBuf(2) As Byte

        Try
            'Build the SerialAPI GetCapabilities request frame
            RequestBuf(0) = 3
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_SERIAL_API_GET_CAPABILITIES
            ' Like the init-data request, this is a bare three-byte frame, but it is sent with
            ' False in the position where FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop passes its wait
            ' flag.
            If Not SendToZWInterface(RequestBuf, 3, False, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Memory Functions"
    Private Function FUNC_ID_ZW_GET_VERSION() As Boolean
        Dim RequestBuf(2) As Byte
        Try
            'Build the ZW_GetVersion request frame
            RequestBuf(0) = 3
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_GET_VERSION
            ' Sent with True in that wait-flag position, unlike GET_CAPABILITIES above.
            If Not SendToZWInterface(RequestBuf, 3, True, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Private Function FUNC_ID_MEMORY_GET_ID() As Boolean
        Dim RequestBuf(2) As Byte

        Try

            'Build the SerialAPI ZW_MemoryGetID frame
            RequestBuf(0) = 3
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_MEMORY_GET_ID
            ' The blank lines around the request and its result set off this exchange in the debug
            ' log when bit 64 is on.
            If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("  ")
            If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("Requesting FUNC_ID_MEMORY_GET_ID...")
            If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("  ")
            If Not SendToZWInterface(RequestBuf, 3, True, 0, True) Then
                If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("                                   Finished (Error)")
                If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("  ")
                Return False
            End If
            If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("                                   Finished (OK)")
            If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("  ")
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Node Functions"
    Friend Function FUNC_ID_ZW_NEW_CONTROLLER(ByVal mode As ZW_Constants.new_controller_values) As Boolean
        Dim RequestBuf(3) As Byte

        Try
            'Build the ZW_NewController frame
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_NEW_CONTROLLER
            ' The mode enum value becomes the single parameter byte, so its value must fit in a
            ' byte.
            RequestBuf(3) = mode
            If Not SendToZWInterface(RequestBuf, 4, False, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Function FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeAny() As Boolean
        Dim RequestBuf(3) As Byte
        ' The status is reset to STARTING before the frame goes out, so the previous operation's
        ' status is gone even when the send then fails.
        AddRemoveNodeStatus = ZW_Constants.new_node_status_values.ADD_NODE_STATUS_STARTING

        Try
            'Build the FUNC_ID_ZW_ADD_NODE_TO_NETWORK_MODE_ANY frame
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_ADD_NODE_TO_NETWORK
            ' Parameter 1 is the "any node" mode named in the comment above;
            ' FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop sends 5 in the same position.
            RequestBuf(3) = 1
            If Not SendToZWInterface(RequestBuf, 4, False, 0, True) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Function FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK__NodeAny() As Boolean
        Dim RequestBuf(3) As Byte

        ' Removal reuses the add-node STARTING value as its initial status, so code reading
        ' AddRemoveNodeStatus sees the same starting value for both operations.
        AddRemoveNodeStatus = ZW_Constants.new_node_status_values.ADD_NODE_STATUS_STARTING
        Try
            'Build the FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK_MODE_ANY frame
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK
            RequestBuf(3) = 1
            If Not SendToZWInterface(RequestBuf, 4, False, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends the stop mode to end exclusion. AddRemoveNodeStatus is left as it was.
    ''' </summary>
    Public Function FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK__NodeStop() As Boolean
        Dim RequestBuf(3) As Byte
        Try
            'Build the FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK_MODE_STOP frame
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK
            RequestBuf(3) = 5
            If Not SendToZWInterface(RequestBuf, 4, False, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Function FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(Optional ByVal wait As Boolean = False) As Boolean
        Dim RequestBuf(3) As Byte

        Try
            'Build the SerialAPI FUNC_ID_ZW_ADD_NODE_TO_NETWORK_MODE_STOP request frame
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_ADD_NODE_TO_NETWORK
            RequestBuf(3) = 5
            ' The wait flag is passed straight through, so callers choose whether this stop
            ' request waits. It defaults to False.
            If Not SendToZWInterface(RequestBuf, 4, wait, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Sends the same mode byte under one of two function IDs: CONTROLLER_CHANGE when ShiftPrimary
    ''' is True, otherwise ADD_NODE_TO_NETWORK.
    ''' </summary>
    Friend Function FUNC_ID_ZW_ADD_NODE_TO_NETWORK__Replication(ByVal mode As ZW_Constants.new_node_values, ByVal ShiftPrimary As Boolean) As Boolean

        Dim RequestBuf(3) As Byte

        Try
            ' Only ADD_NODE_CONTROLLER resets AddRemoveNodeStatus to STARTING; other modes leave
            ' the status unchanged.
            If mode = ZW_Constants.new_node_values.ADD_NODE_CONTROLLER Then AddRemoveNodeStatus = ZW_Constants.new_node_status_values.ADD_NODE_STATUS_STARTING
            'Build the SerialAPI request frame for the given mode
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            If ShiftPrimary Then
                RequestBuf(2) = ZW_Constants.FUNC_ID.FUNC_ID_ZW_CONTROLLER_CHANGE
            Else
                RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_ADD_NODE_TO_NETWORK
            End If
            RequestBuf(3) = mode
            If Not SendToZWInterface(RequestBuf, 4, False, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    Public Function FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE(ByVal nodeid As Integer, ByVal SecondTime As Boolean) As Boolean
        Dim RequestBuf(4) As Byte
        Try
            ' Cleared before the request is sent, so a nonzero value seen later was not left over
            ' from an earlier call.
            NodeNeighborUpdateResponse = 0

            'Build the ZW_RequestNodeNeighbors request frame
            RequestBuf(0) = 5
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE
            RequestBuf(3) = nodeid
            ' The fifth byte is fixed at 3 for every neighbor update request built here.
            RequestBuf(4) = 3

            'First, check to see if we are on a remote.
            Dim bNonResponsive As Boolean = False
            ' ZWNodes(nodeid) must exist. Otherwise the exception is caught below and the method
            ' returns False without sending.
            Dim RI As Integer = ZWNodes(nodeid).RemoteInterface
            Dim InterfaceFound As Boolean = False
            'Check to see if the node (such as an IP node) is on a ZWave iNterface and wear THAT cap
            If Not RI = 0 Then
                Dim ZWai As ZwaveAPI = Nothing
                ' ZWai keeps the last element when the loop finds no match. InterfaceFound, not
                ' the Nothing check, tells whether the matching remote interface was found.
                For Each ZWai In Global_Vars.gZwaveRemoteCol
                    If ZWai.NodeID = RI Then
                        InterfaceFound = True
                        Exit For
                    End If
                Next
                If InterfaceFound And Not ZWai Is Nothing Then
                    ' bNonResponsive is set when the remote interface that serves this node runs
                    ' as a secondary controller.
                    If ZWai.m_ControllerMode = controller_mode_values.CONTROLLER_SECONDARY Then
                        bNonResponsive = True
                    End If
                End If
            End If

            'And transmit it to our interface
            If Not SendToZWInterface(RequestBuf, RequestBuf.Length, True, nodeid, SecondTime) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends the request, then blocks up to about 6.5 seconds while still pumping Windows messages.
    ''' It returns whatever removal result has been recorded by then.
    ''' </summary>
    Public Function FUNC_ID_ZW_REMOVE_FAILED_NODE_ID(ByVal nodeid As Integer) As Enum_RemoveFailedNodeResult
        Dim RequestBuf(3) As Byte
        Try
            RequestBuf(0) = 4
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_REMOVE_FAILED_NODE_ID
            RequestBuf(3) = nodeid

            Dim GetAfter As DateTime
            Dim TimeSpan As TimeSpan
            ' Reset before sending, so a send failure, a timeout or an exception all end as
            ' ZW_FAILED_NODE_NOT_REMOVED.
            RemoveFailedNodeStatus = Enum_RemoveFailedNodeResult.ZW_FAILED_NODE_NOT_REMOVED
            If Not SendToZWInterface(RequestBuf, 4, True, nodeid, True) Then
                Return Enum_RemoveFailedNodeResult.ZW_FAILED_NODE_NOT_REMOVED
            End If

            Dim OPNow As DateTime = Now
            ' The loop runs at least once. If ResponseReceived is already True on entry, it ends
            ' after that first pass.
            Do
                Application.DoEvents()
                Thread.Sleep(1)
                GetAfter = Now
                TimeSpan = GetAfter.Subtract(OPNow)
            Loop While TimeSpan.TotalMilliseconds < 6500 And Not Me.ResponseReceived

            ' The result is whatever RemoveFailedNodeStatus holds when the wait ends; this method
            ' clears it before sending, so after a timeout with no reply the caller gets
            ' ZW_FAILED_NODE_NOT_REMOVED.
            Return RemoveFailedNodeStatus
        Catch ex As Exception
            Return Enum_RemoveFailedNodeResult.ZW_FAILED_NODE_NOT_REMOVED
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when FUNC_ID_ZW_SEND_DATA succeeds and -1 when it fails. With debug bit 64 set,
    ''' byte_data must hold at least two bytes, because the first two are logged.
    ''' </summary>
    Public Function API_SendRaw(ByVal nodeid As Integer, ByVal byte_data() As Byte, ByVal length As Integer, ByVal Transmit_Option As transmit_options_values, ByVal SecondTime As Boolean) As Integer

        If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW_RAW("Sending raw data: " & Hex(byte_data(0)) & " " & Hex(byte_data(1)))

        If Not (FUNC_ID_ZW_SEND_DATA(nodeid, byte_data, length, Transmit_Option, SecondTime)) Then
            If (Global_Vars.gDebug And 64) = 64 Then
                ' Node flags are read from the global zwave1 instance, not from this instance. The
                ' warning is written only for a node that is listening and not marked
                ' IgnorantNonListener.
                If (Global_Vars.gZwave.zwave1.ZWNodes(nodeid).IgnorantNonListener = True) Or Not (Global_Vars.gZwave.zwave1.IsListening(nodeid)) Then
                Else
                    Global_Utils.WriteMon("Warning", "No response from Z-Wave device at node " & nodeid.ToString & "(" & Debug_Frame(byte_data) & ")", "")
                End If
            End If
            Return -1
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Sends one payload to a comma-separated list of nodes. Returns 0 on success or when no valid
    ''' node remains, and -1 when the multicast send fails.
    ''' </summary>
    Public Function API_SendRawMulti(ByVal NodeList As String, ByVal byte_data() As Byte, ByVal length As Integer, ByVal Transmit_Option As transmit_options_values) As Integer

        If String.IsNullOrEmpty(NodeList) Then Return 0
        Dim Parts() As String = Split(NodeList, ",")
        Dim IntList As New List(Of Integer)
        For i As Integer = 0 To Parts.Length - 1
            Dim NodeValue As Integer
            Try
                ' Val reads leading digits and returns 0 for text. For "3, 7,x,12abc" the values
                ' are 3, 7, 0 and 12. A number too large for CInt throws and also becomes 0.
                NodeValue = CInt(Val(Parts(i).Trim))
            Catch ex As Exception
                NodeValue = 0
            End Try
            ' Zeros and other values that ZW_Constants.ValidNode rejects are dropped, and
            ' duplicates are kept.
            If ZW_Constants.ValidNode(NodeValue) Then
                IntList.Add(NodeValue)
            End If
        Next

        If IntList Is Nothing Then Return 0
        If IntList.Count < 1 Then Return 0

        'Convert to an integer array
        Dim IntListArray() As Integer = IntList.ToArray
        ' FUNC_ID_ZW_SEND_DATA_MULTI takes node IDs as strings, so the filtered integers are
        ' converted one by one, keeping their order.
        Dim dNodeList(IntListArray.Length - 1) As String
        For i As Integer = 0 To dNodeList.Length - 1
            dNodeList(i) = IntListArray(i).ToString
        Next

        If Not (FUNC_ID_ZW_SEND_DATA_MULTI(IntListArray.Length, dNodeList, byte_data, length, Transmit_Option)) Then
            If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.WriteMon("Warning", "No response sending multicast to " & NodeList, "")
            Return -1
        End If
        Return 0

    End Function
    ''' <summary>
    ''' Always sends with True in the third position whatever wait is. wait only decides whether to
    ''' block in GetReportBuf for a reply matching the node, Func_Expected and MoreMatch. Without
    ''' it, the method returns Nothing.
    ''' </summary>
    Public Function API_SendProtocolRaw(ByVal buf() As Byte, ByVal length As Integer, ByVal wait As Boolean, ByVal nodeid As Integer, ByVal Func_Expected As Integer, ByVal MoreMatch As Byte(), ByVal SecondTime As Boolean) As Byte()
        If Not (SendToZWInterface(buf, length, True, nodeid, SecondTime)) Then Return Nothing
        If wait Then

            ' The Try only covers the thread debug line, so a logging failure can't stop the
            ' report fetch.
            Try
                If (Global_Vars.gDebug And 64) = 64 Then
                    fDEBUG_ZW_THREAD("Thread GetBuf: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is calling GetReportBuf from API_SendProtocolRaw.")
                End If
            Catch ex As Exception
            End Try
            ' CByte throws OverflowException for a nodeid outside 0 to 255, and this call is
            ' outside any Try.
            Return GetReportBuf(CByte(nodeid), Func_Expected, MoreMatch, False)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Seven-byte frame: length, 0, function ID, source node, 0, a 1 or 0 flag for removing
    ''' non-repeating nodes, and the speed byte.
    ''' </summary>
    Public Function FUNC_ID_GET_ROUTING_TABLE_LINE(ByVal src_nodeid As Integer, ByVal RemoveNonRepeatingNodes As Boolean) As Boolean

        Dim RequestBuf(6) As Byte

        Try
            'Build the FUNC_ID_GET_ROUTING_TABLE_LINE request
            RequestBuf(0) = 7
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_GET_ROUTING_TABLE_LINE
            RequestBuf(3) = src_nodeid
            RequestBuf(4) = 0

            If RemoveNonRepeatingNodes Then
                RequestBuf(5) = 1
            Else
                RequestBuf(5) = 0
            End If
            RequestBuf(6) = &H3 'Speed Request
            If Not SendToZWInterface(RequestBuf, 7, True, src_nodeid, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Function FUNC_ID_ZW_ASSIGN_RETURN_ROUTE(ByVal src_nodeid As Integer, ByVal dest_node As Integer, ByVal SecondTime As Boolean) As ZW_Constants.ARR_Returns

        ' Each check logs and returns Invalid_Environment before anything is sent, so a bad source
        ' or destination never reaches the interface.
        If ZW_Constants.InvalidNode(src_nodeid) Then Global_Utils.WriteMon("ERROR", "AddReturnRoute was given a bad source node of " & src_nodeid.ToString, "") : Return ZW_Constants.ARR_Returns.Invalid_Environment
        If ZW_Constants.InvalidNode(dest_node) Then Global_Utils.WriteMon("ERROR", "AddReturnRoute was given a bad destination node of " & dest_node.ToString, "") : Return ZW_Constants.ARR_Returns.Invalid_Environment

        Try
            ' Controllers, static or portable, are skipped with Controller_No_Function. If the
            ' node lookup throws, the error is only logged and the request is still sent.
            If Global_Vars.gZwave.zwave1.ZWNodes(src_nodeid).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_STATIC_CONTROLLER Or Global_Vars.gZwave.zwave1.ZWNodes(src_nodeid).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_CONTROLLER Then
                If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("Add Return Route called for node " & src_nodeid.ToString & " which is a controller - skipping request.")
                Return ZW_Constants.ARR_Returns.Controller_No_Function
            End If
        Catch Error_Renamed As Exception
            If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("ERROR in FUNC_ID_ZW_ASSIGN_RETURN_ROUTE: " + Error_Renamed.Message)
        End Try

        Dim RequestBuf(5) As Byte

        If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("Adding a return route from node " & src_nodeid.ToString & " to node " & dest_node.ToString)

        Try
            'Build the FUNC_ID_ZW_ASSIGN_RETURN_ROUTE request
            RequestBuf(0) = 6
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_ASSIGN_RETURN_ROUTE
            RequestBuf(3) = src_nodeid
            RequestBuf(4) = dest_node
            ' The last byte is fixed at 1 in every assign request, and the frame length is taken
            ' from the buffer, which is 6.
            RequestBuf(5) = 1
            'Transmit a request to add a return route
            If SendToZWInterface(RequestBuf, RequestBuf.Length, True, src_nodeid, SecondTime) Then
                'Assume it worked if OK
                Return ZW_Constants.ARR_Returns.Successful
            Else
                If (Global_Vars.gDebug And 64) = 64 Then
                End If
                Return ZW_Constants.ARR_Returns.ARR_Error
            End If
        Catch ex As Exception
            Return ZW_Constants.ARR_Returns.ARR_Error
        End Try

    End Function

    Public Function FUNC_ID_ZW_DELETE_RETURN_ROUTE(ByVal NodeID As Integer) As Boolean

        Try
            If ZW_Constants.InvalidNode(NodeID) Then Return False

            ' For a controller node, nothing is sent and the method returns True, so callers treat
            ' the skip as success. A failed lookup is logged and the delete request is still sent.
            If Global_Vars.gZwave.zwave1.ZWNodes(NodeID).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_STATIC_CONTROLLER Or Global_Vars.gZwave.zwave1.ZWNodes(NodeID).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_CONTROLLER Then
                If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("Delete Return Route called for node " & NodeID.ToString & " which is a controller - skipping request.")
                Return True
            End If
        Catch Error_Renamed As Exception
            If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("ERROR in FUNC_ID_ZW_DELETE_RETURN_ROUTE: " + Error_Renamed.Message)
        End Try

        Dim RequestBuf(4) As Byte

        Try
            'Build the FUNC_ID_ZW_DELETE_RETURN_ROUTE request
            RequestBuf(0) = 5
            RequestBuf(1) = 0
            RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_DELETE_RETURN_ROUTE
            RequestBuf(3) = NodeID
            ' The trailing byte is fixed at 1, as in the assign request, giving a five-byte frame.
            RequestBuf(4) = 1

            If Not SendToZWInterface(RequestBuf, RequestBuf.Length, True, NodeID, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Blocks for at least eight seconds. It raises RestartingZWI, waits about three seconds,
    ''' clears the queues, sends the reset frame, waits about five more seconds, then lowers the
    ''' flag.
    ''' </summary>
    Public Sub FUNC_ID_SERIAL_API_SOFT_RESET()
        Global_Utils.WriteMon("Warning", "A Z-Wave interface on the system is being restarted - some Z-Wave signals could be missed.", "")
        If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("A Z-Wave interface on the system is being restarted - some Z-Wave signals could be missed.")
        If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW_RAW("A Z-Wave interface on the system is being restarted - some Z-Wave signals could be missed.")
        ' The flag stays True for the whole sequence, including when clearing the queues or
        ' transmitting throws, because both errors are swallowed.
        Global_Vars.gZwave.RestartingZWI = True

        Dim sw As Stopwatch = New Stopwatch
        sw.Start()
        Do
            Application.DoEvents()
            ' Pumping messages between 100 ms sleeps keeps the UI responsive. The loop ends on the
            ' first check after 3000 ms, so the wait is 3.0 to about 3.1 seconds.
            Thread.Sleep(100)
        Loop While sw.ElapsedMilliseconds <= 3000
        Try
            Global_Vars.gZwave.ClearZWQueues()
        Catch ex As Exception
        End Try

        Dim RequestBuf(2) As Byte
        'Tells the z-wave api to start a soft reset
        RequestBuf(0) = 3
        RequestBuf(1) = 0
        RequestBuf(2) = ZW_Constants.FUNC_ID_SERIAL_API_SOFT_RESET

        Try
            ' Transmit writes the frame directly instead of going through SendToZWInterface, so no
            ' reply is awaited for the reset.
            Transmit(RequestBuf, 3)
            'After a soft-reset, we need to allow some time before we start talking to the ZWI again.
        Catch ex As Exception
        End Try

        sw = New Stopwatch
        sw.Start()
        Do
            Application.DoEvents()
            Thread.Sleep(100)
        Loop While sw.ElapsedMilliseconds <= 5000
        ' Cleared only after the full five-second wait after the reset frame.
        Global_Vars.gZwave.RestartingZWI = False

    End Sub

    Friend Function FUNC_ID_ZW_SET_LEARN_MODE(ByVal mode As ZW_Constants.Replicate_Mode_Values) As Boolean

        Dim RequestBuf(3) As Byte

        'Tells the z-wave api to start learning
        RequestBuf(0) = 4
        RequestBuf(1) = 0
        RequestBuf(2) = ZW_Constants.FUNC_ID_ZW_SET_LEARN_MODE
        ' The replicate mode value goes in as the one parameter byte.
        RequestBuf(3) = mode
        Try
            If Not SendToZWInterface(RequestBuf, 4, False, 0, True) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function SerialAPI_ApplicationNodeInformation() As Boolean
        ' SerialAPIVersion is cleared by FUNC_ID_SERIAL_API_GET_INIT_DATA when called without a
        ' node. Below 4, this method logs an error and sends nothing.
        If SerialAPIVersion < 4 Then
            WriteMon("Error", "Z-Wave Application Node information cannot be set on older Z-Wave interfaces.", "")
            Return False
        Else
            Dim ListeningAttribute As Byte = 3
            Dim GenericDevice As Byte = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER

            'Remaining Commands
            Dim RCommandSet() As Byte
            'Initial Request Setup
            Dim Prefix(5) As Byte

            'Controller Commands
            Dim CC As New List(Of Byte)

            Dim RequestBuf() As Byte
            ' Unlike the other frames in this file, the six-byte prefix starts with 0 and the
            ' function ID, with no length byte. The command class count goes in Prefix(5).
            Prefix(0) = 0
            Prefix(1) = ZW_Constants.FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION
            Prefix(2) = ListeningAttribute
            Prefix(3) = GenericDevice
            Prefix(4) = 0

            CC.Add(&H25) ' COMMAND_CLASS_SWITCH_BINARY
            CC.Add(&H26) ' COMMAND_CLASS_SWITCH_MULTILEVEL
            CC.Add(&H27) ' COMMAND_CLASS_SWITCH_ALL
            CC.Add(&H2B) ' COMMAND_CLASS_SCENE_ACTIVATION
            CC.Add(&H2C) ' COMMAND_CLASS_SCENE_ACTUATOR_CONF
            CC.Add(&H85) ' COMMAND_CLASS_ASSOCIATION
            CC.Add(ZW_Constants.COMMAND_CLASS_MANUFACTURER_SPECIFIC)
            CC.Add(&H86) ' COMMAND_CLASS_VERSION
            CC.Add(&H91) ' COMMAND_CLASS_MANUFACTURER_PROPRIETARY
            CC.Add(&H77) ' COMMAND_CLASS_NODE_NAMING
            CC.Add(&H73) ' COMMAND_CLASS_POWERLEVEL
            ' The classes are sent in list order, and HAIL is the only entry placed after the MARK
            ' entry.
            CC.Add(ZW_Constants.COMMAND_CLASS_MARK)
            CC.Add(&H82) ' COMMAND_CLASS_HAIL

            RCommandSet = CC.ToArray
            ' Thirteen classes are listed, so Prefix(5) becomes 13 and the request is 6 + 13 = 19
            ' bytes long.
            Prefix(5) = RCommandSet.Length
            ' ReDim takes the highest index, hence the minus one: 13 + 6 - 1 = 18 gives 19
            ' elements.
            ReDim RequestBuf(RCommandSet.Length + Prefix.Length - 1)
            Array.Copy(Prefix, 0, RequestBuf, 0, Prefix.Length)
            Array.Copy(RCommandSet, 0, RequestBuf, Prefix.Length, RCommandSet.Length)

            Try
                ' Sent without waiting and to node 0. True means only that the send call
                ' succeeded.
                If Not SendToZWInterface(RequestBuf, RequestBuf.Length, False, 0, True) Then Return False
            Catch ex As Exception
                Return False
            End Try

            Return True
        End If

    End Function

#End Region

End Class
