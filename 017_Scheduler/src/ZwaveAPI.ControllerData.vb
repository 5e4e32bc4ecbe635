Option Strict Off
Option Explicit On

Imports System.Threading
Imports HS2Util
Imports System.Text

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject

    Public Overloads Function RestoreNodeInfoFromControllerData(Optional ByRef State As StateObject = Nothing) As Boolean
        'Returns True when the interface has been synchronized with the controller data
        Dim buf(9) As Byte
        Dim sbTerm As System.Text.StringBuilder = Nothing
        Dim TermMsg As String

        ' Terminal text is gathered in sbTerm only when a State object is passed in.
        If Not State Is Nothing Then
            sbTerm = New StringBuilder
        End If

        'Collect the remote interfaces that share the main interface's home ID
        Dim RemoteInterfaces As New SortedList
        Dim ChangesMade As Boolean = False

        Try
            For Each ZW As ZwaveAPI In gZwaveRemoteCol
                If ZW Is Nothing Then Continue For

                If ZW.HomeID = gZwave.zwave1.HomeID Then
                    ' SortedList.Add throws on a duplicate key. Two remote interfaces with the
                    ' same node ID would therefore end this loop early, and the empty Catch hides
                    ' it.
                    RemoteInterfaces.Add("K" & ZW.NodeID.ToString, ZW.NodeID)
                End If
            Next
        Catch ex As Exception

        End Try

        If Controller_Data Is Nothing Then Return False

        'First: check that the controller data holds a home ID

        Try
            ' Bytes are never negative, so the sum is zero only when all four home ID bytes are
            ' zero. An exception here is swallowed and the check is skipped.
            Dim MatchValue As Integer = Controller_Data.HomeID(0)
            MatchValue += Controller_Data.HomeID(1)
            MatchValue += Controller_Data.HomeID(2)
            MatchValue += Controller_Data.HomeID(3)

            If MatchValue = 0 Then Return False
        Catch ex As Exception

        End Try

        If ZW_Constants.InvalidNode(Controller_Data.NodeID) Then Return False

        ' Only the node ID is compared here, not the home ID.
        If String.IsNullOrEmpty(gFriendlyName) And gZwave.zwave1.NodeID = NodeID Then
            gFriendlyName = "(Main)"
        End If
        'Check to see if the controller HomeID disagrees with the main interface
        'And make sure that we aren't accidentally comparing the main interface
        Dim Erase_Controller As Boolean = False

        If HomeID.Trim = gZwave.zwave1.HomeID.Trim Then
            ' VB reads this as (NodeID = Controller_Data.NodeID) = False, so the interface is
            ' erased when it shares the main home ID but holds a different node ID.
            If NodeID = Controller_Data.NodeID = False Then
                Erase_Controller = True
            End If
        Else
            'This is a remote interface
            Erase_Controller = True
        End If

        If Erase_Controller Then
            'Erase the controller's interface
            EraseController(gFriendlyName)

            'Wait 7 seconds for the controller to restart
            Call wait(7)

            'Write Home ID & Node ID to controller
            buf(0) = &H8
            buf(1) = &H0
            buf(2) = ZW_Constants.FUNC_ID.FUNC_ID_STORE_HOMEID
            buf(3) = Controller_Data.HomeID(0)
            buf(4) = Controller_Data.HomeID(1)
            buf(5) = Controller_Data.HomeID(2)
            buf(6) = Controller_Data.HomeID(3)
            buf(7) = Controller_Data.NodeID

            ChangesMade = True

            ' The first byte (8) matches the count sent, so only the first 8 bytes of the 10-byte
            ' buffer go out.
            If Not SendToZWInterface(buf, 8, False, 0, True) Then
                WriteMon("Error", "Sending controller information to interface (RNIFCD)", "")
                TermMsg = "<b>Error, failed to send controller information to " & gFriendlyName & "</b>"
                WriteTerm(TermMsg, State, sbTerm, 1, "#FF0000")

                'Erroring out
                Return False
            End If
            Call wait(0.25)
        End If

        'Make sure that the nodes of the controller data match the nodes of the interface - write them if not
        Dim NodeExistsOnSlave As Boolean = False
        Try

            If Not Controller_Data.Nodes Is Nothing Then
                If Controller_Data.Nodes.Count > 0 Then
                    For i = 0 To Controller_Data.Nodes.Count - 1
                        NodeExistsOnSlave = False
                        ' An exception for one node is logged and the loop moves on. A failed
                        ' send, however, ends the whole method with False.
                        Try
                            Dim n As Node_Data = Controller_Data.Nodes.Item(i)

                            'If the interface was erased there's no way the node info matches
                            'Otherwise make sure that the basics match - Capability, Security and node types
                            Dim refNode As NodeInfo
                            ' After an erase, every node is rewritten without comparison.
                            If Not Erase_Controller Then
                                ' A node is skipped only when it exists here and all five of these
                                ' fields match.
                                If ZWNodes(n.a00_NodeID).Exists Then
                                    refNode = ZWNodes(n.a00_NodeID)

                                    If n.a0_Capability = refNode.Capability And _
                                        n.a1_Security = refNode.Security And _
                                        n.a3_nodetype_Basic = CByte(refNode.BasicType) And _
                                        n.a4_nodetype_Generic = CByte(refNode.GenericType) And _
                                        n.a5_nodetype_Specific = CByte(refNode.SpecificType) Then

                                        NodeExistsOnSlave = True
                                    End If

                                End If
                            End If

                            'If it does not match, write the node information to the interface
                            If Not NodeExistsOnSlave Then
                                If n.a6_Classes Is Nothing Then
                                    ReDim buf(9)
                                Else
                                    If n.a6_Classes.Length < 1 Then
                                        ReDim buf(9)
                                    Else
                                        ' The upper bound 6+len+3 gives len+10 bytes: a 10-byte
                                        ' header, then the classes from index 10. For example, 3
                                        ' classes give ReDim buf(12), 13 bytes, with the classes
                                        ' in indexes 10 to 12.
                                        ReDim buf(6 + n.a6_Classes.Length + 3)
                                    End If
                                End If

                                'Write the node information buffer
                                buf(0) = buf.Length
                                buf(1) = &H0
                                buf(2) = ZW_Constants.FUNC_ID.FUNC_ID_STORE_NODEINFO
                                buf(3) = n.a00_NodeID
                                buf(4) = n.a0_Capability
                                buf(5) = n.a1_Security
                                buf(6) = n.a2_Reserved
                                buf(7) = n.a3_nodetype_Basic
                                buf(8) = n.a4_nodetype_Generic
                                buf(9) = n.a5_nodetype_Specific

                                If buf.Length > 10 Then
                                    For buf_index = 10 To buf.Length - 1
                                        Try
                                            buf(buf_index) = n.a6_Classes(buf_index - 10)
                                        Catch ex2 As Exception

                                        End Try

                                    Next
                                End If

                                ChangesMade = True

                                'Set the information buffer
                                If Not SendToZWInterface(buf, buf.Length, False, 0, True) Then
                                    WriteMon("Error", "Sending controller node information for " & n.a00_NodeID.ToString & " to interface (RNIFCD)", "")
                                    TermMsg = "<b>Error, failed to send controller node information to " & gFriendlyName & " for node " & n.a00_NodeID.ToString & "</b>"
                                    WriteTerm(TermMsg, State, sbTerm, 1, "#FF0000")

                                    'Erroring out
                                    Return False
                                End If

                                TermMsg = "Sent information for node " & n.a00_NodeID.ToString & " to " & gFriendlyName & " successfully."
                                WriteTerm(TermMsg, State, sbTerm, 1, "#000080")

                                'Wait for 150ms
                                waitms(150)
                            End If
                        Catch ex As Exception
                            WriteMon("Error", "Exception sending controller node information to interface (RNIFCD) : " & ex.Message, "")
                            TermMsg = "<b>Error, exception sending controller node information to interface " & gFriendlyName & ": </b>" & ex.Message
                            WriteTerm(TermMsg, State, sbTerm, 1, "#FF0000")

                            'Continuing with the next node
                        End Try

                    Next
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Sending controller node information to interface (RNIFCD): " & ex.Message, "")
            TermMsg = "<b>Error Sending controller node information to interface (RNIFCD): </b>" & ex.Message
            WriteTerm(TermMsg, State, sbTerm, 1, "#FF0000")

            Return False
        End Try


        'Remove the nodes from the interface that do not exist in the main one
        Try

            ' The main interface is recognised only when both home ID and node ID match. An
            ' interface on another home ID always goes through removal.
            If HomeID = gZwave.zwave1.HomeID And _
                NodeID = gZwave.zwave1.NodeID Then
                'This is the main interface itself - nothing to remove

            Else
                ' Covers node IDs 1 through 232. Entry 0 is not checked.
                For i = 1 To 232
                    ' Only nodes present here but absent from the main interface are considered
                    ' for removal.
                    If ZWNodes(i).Exists And Not gZwave.zwave1.ZWNodes(i).Exists Then

                        'Log the attempt to remove it
                        TermMsg = "Attempting to remove node " & i.ToString & " from interface: " & gFriendlyName
                        WriteTerm(TermMsg, State, sbTerm, 1, "#000080")

                        'A node that still answers is not removed
                        If COMMAND_CLASS_NO_OPERATION(i, transmit_options_values.DEFAULT_OPTION_ROUTE_ACK) Then
                            WriteMon("Z-Wave Warning", "Node " & i.ToString & " does not exist in the main interface and received a response to a NULL OPERATION from interface: " & gFriendlyName & ", thus it is not being removed.", "")
                            TermMsg = "<b>Warning, Node " & i.ToString & " does not exist in the main interface and received a response to a NULL OPERATION from interface: " & gFriendlyName & ", thus it is not being removed.</b>"
                            WriteTerm(TermMsg, State, sbTerm, 1, "#D58000")

                        Else
                            ' Removal results are logged only. Neither outcome changes the return
                            ' value.
                            Dim RemoveResult As Enum_RemoveFailedNodeResult = FUNC_ID_ZW_REMOVE_FAILED_NODE_ID(i)
                            Select Case RemoveResult
                                Case Enum_RemoveFailedNodeResult.ZW_FAILED_NODE_NOT_REMOVED
                                    WriteMon("Z-Wave Warning", "Node " & i.ToString & " does not exist in the main interface and failed to be removed from interface: " & gFriendlyName & ". Does the device still exist in the network?", "")
                                    TermMsg = "<b>Warning, Node " & i.ToString & " does not exist in the main interface and failed to be removed from interface: " & gFriendlyName & ". Does the device still exist in the network?</b>"
                                    WriteTerm(TermMsg, State, sbTerm, 1, "#D58000")

                                Case Enum_RemoveFailedNodeResult.ZW_FAILED_NODE_REMOVED
                                    WriteMon("Z-Wave", "Node " & i.ToString & " was removed from interface " & gFriendlyName, "")
                                    TermMsg = "Node " & i.ToString & " was removed from interface " & gFriendlyName
                                    WriteTerm(TermMsg, State, sbTerm, 1, "#000080")

                                Case Else
                                    WriteMon("Z-Wave", "Warning, Node " & i.ToString & " was attempted to be removed from interface " & gFriendlyName & ", and received an unknown result: " & _
                                             RemoveResult.ToString, "")
                                    TermMsg = "<b>Warning, Node " & i.ToString & " was attempted to be removed from interface " & gFriendlyName & ", and received an unknown result: " & _
                                             RemoveResult.ToString & "</b>"
                                    WriteTerm(TermMsg, State, sbTerm, 1, "#D58000")

                            End Select

                        End If

                    End If
                Next
            End If



        Catch ex As Exception
            WriteMon("Error", "Checking " & gFriendlyName & " for nodes to be removed: " & ex.Message, "")
            TermMsg = "<b>Error Checking " & gFriendlyName & " for nodes to be removed: </b>" & ex.Message
            WriteTerm(TermMsg, State, sbTerm, 1, "#FF0000")

            Return False
        End Try

        'Restart the interface if anything was written to it
        If ChangesMade Then
            TermMsg = "Interface " & gFriendlyName & " is being restarted... Please wait."
            WriteTerm(TermMsg, State, sbTerm, 1, "#000080")
            FUNC_ID_SERIAL_API_SOFT_RESET()
            ' The 2-second wait comes before reading the controller data back.
            Call wait(2)
        Else
            TermMsg = "Interface " & gFriendlyName & " was not changed and does not need to be restarted."
            WriteTerm(TermMsg, State, sbTerm, 1, "#000080")
        End If

        'Read the controller data back from the interface
        TermMsg = "Retrieving controller data from interface " & gFriendlyName & "... Please wait."
        WriteTerm(TermMsg, State, sbTerm, 1, "#000080")
        ' The capabilities request depends on SerialAPIVersion, which is read at 299 after the
        ' 3-second wait.
        GetControllerInfo()
        Call wait(3)
        If SerialAPIVersion >= 4 Then FUNC_ID_SERIAL_API_GET_CAPABILITIES()

        TermMsg = "<b>FINISHED Synchronizing interface " & gFriendlyName & ".</b>"
        WriteTerm(TermMsg, State, sbTerm, 2, "#000080")

        ' True is returned even if some individual nodes raised exceptions above.
        Return True
    End Function
    Public Function Set_Node_Baud_9600(ByVal NodeID As Integer) As Boolean
        If ZW_Constants.InvalidNode(NodeID) Then
            Return False
        End If

        Dim writebuf(9) As Byte
        ' &HA is the 10-byte buffer length. This uses the same &H83 node-information layout that
        ' RestoreNodeInfoFromControllerData writes.
        writebuf(0) = &HA
        writebuf(1) = &H0
        writebuf(2) = ZW_Constants.FUNC_ID.FUNC_ID_STORE_NODEINFO
        writebuf(3) = NodeID

        'get old value imbedded node
        writebuf(4) = ZWNodes(NodeID).Capability
        'Clear bits 3 to 5 with &HC7
        Dim CapClearByte As Byte = (writebuf(4) And &HC7)
        'Set bit 3 (&H8)
        CapClearByte = CapClearByte Or &H8
        'Write that to the writebuf; the main array is updated once the send succeeds
        writebuf(4) = CapClearByte

        writebuf(5) = ZWNodes(NodeID).Security
        writebuf(6) = ZWNodes(NodeID).Reserved
        writebuf(7) = ZWNodes(NodeID).BasicType
        writebuf(8) = ZWNodes(NodeID).GenericType
        writebuf(9) = ZWNodes(NodeID).SpecificType

        If Not SendToZWInterface(writebuf, 10, False, 0, True) Then
            WriteMon("Z-Wave Error", "Failed to send node configuration change to the controller for node " & NodeID.ToString(), "")
            If (gDebug And 64) = 64 Then
                fDEBUG_ZW("Failed to send node configuration change to the controller for node " & NodeID.ToString())
            End If
            Return False
        End If
        ZWNodes(NodeID).Capability = CapClearByte
        Return True
    End Function
    Public Function IsListening(ByVal node_id As Integer) As Boolean
        ' Node 0, this interface's own node, and any node checked while GettingControllerInfo is
        ' set are all treated as listening.
        If node_id = 0 Or node_id = NodeID Or GettingControllerInfo Then Return True

        ' if controller is a listener then it is part of our comm PAN so don't check if we lost it
        If (ZWNodes(node_id).Capability And &H80) <> 0 Then Return True

        'Sensor wakeup beam flags
        If (ZWNodes(node_id).Security And &H20) = &H20 Then Return True
        ' Either Security bit &H20 or &H40 counts as listening.
        If (ZWNodes(node_id).Security And &H40) = &H40 Then Return True

        Return False ' we are not part of node_id's comm PAN
    End Function

    Private Sub ProcessRandomData(ByVal buf As Byte())
        'Process random data from device or controller
        'Assumed to be called from ProcessCallBack()

        If buf Is Nothing Then
            'Log an error and then abort the process
            If (gDebug And 64) = 64 Then fDEBUG_ZW("ZW_RANDOM Failed - buffer was nothing.")
            ' Every failure path sets RandomBuffer to Nothing, so a reader never sees bytes left
            ' over from an earlier request.
            ZWSecurity.ZWaveSecurityAPI.RandomBuffer = Nothing
            Exit Sub
        ElseIf buf.Length < 5 Then
            'Log an error then abort the process
            If (gDebug And 64) = 64 Then fDEBUG_ZW("ZW_RANDOM Failed - buffer length was too short.")
            ZWSecurity.ZWaveSecurityAPI.RandomBuffer = Nothing
            Exit Sub
        End If

        'Now look for a 1 return value
        Dim TrueValue As Boolean = buf(3) <> 0

        If Not TrueValue Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("ZW_RANDOM Failed - False indicated from controller: " & Hex(buf(3)))
            ZWSecurity.ZWaveSecurityAPI.RandomBuffer = Nothing
            Exit Sub
        End If

        'This is our byte length
        Dim ByteLen As Integer = buf(4)

        If ByteLen < 1 Then
            'Log an error then abort the process
            If (gDebug And 64) = 64 Then fDEBUG_ZW("ZW_RANDOM Failed - Number of bytes generated invalid: " & Hex(buf(4)))
            ZWSecurity.ZWaveSecurityAPI.RandomBuffer = Nothing
            Exit Sub
        End If

        ' The frame must reach at least one byte past the random data, which starts at index 5.
        ' For example, ByteLen 8 needs a length of 14 or more, with the data in indexes 5 to 12.
        If buf.Length < ByteLen + 6 Then
            'Log an error then abort the process
            If (gDebug And 64) = 64 Then fDEBUG_ZW("ZW_RANDOM Failed - Number of bytes generated was not in the frame: " & Hex(buf(4)) & " called for, frame length = " & (buf.Length - 4).ToString)

            ZWSecurity.ZWaveSecurityAPI.RandomBuffer = Nothing
            Exit Sub
        End If

        'Everything is fine, read out the data
        ReDim ZWSecurity.ZWaveSecurityAPI.RandomBuffer(ByteLen - 1)
        Try
            Array.Copy(buf, 5, ZWSecurity.ZWaveSecurityAPI.RandomBuffer, 0, ByteLen)
        Catch ex As Exception
            If (gDebug And 64) = 64 Then fDEBUG_ZW("ZW_RANDOM Failed - Copying buffer exception: " & ex.Message)

            ZWSecurity.ZWaveSecurityAPI.RandomBuffer = Nothing
        End Try

    End Sub
    Private Sub ProcessInitData(ByVal rbuf As Byte())
        Try
            ' Frames of 35 bytes or less are ignored entirely, and mvarProcessedInitData keeps its
            ' previous value.
            If rbuf.Length <= 35 Then
            Else
                If (gDebug And 64) = 64 Then
                    fDEBUG_ZW("SerialAPI Info: " & Debug_Frame(rbuf))
                End If
                SerialAPIVersion = rbuf(3)

                ' Bit 2 of byte 4 selects secondary mode. Any other value is treated as primary.
                If (rbuf(4) And &H4) <> 0 Then
                    m_ControllerMode = controller_mode_values.CONTROLLER_SECONDARY
                Else
                    m_ControllerMode = controller_mode_values.CONTROLLER_PRIMARY
                End If

                If rbuf.Length > 36 Then
                    m_ChipType = rbuf(35)
                    m_ChipVersion = rbuf(36)
                End If

                'Get the Z-Wave node count
                Dim NumberOfNodeBytes As Integer = rbuf(5)

                Dim i As Integer
                ' Index 0 is never filled, because node IDs start at 1.
                For i = 1 To ZWNodes.Length - 1
                    If ZWNodes(i) Is Nothing Then
                        ZWNodes(i) = New NodeInfo(Me)
                    End If

                Next

                Dim node_id = 1
                Dim mask As Byte
                Const j_count = 7
                For i = 0 To NumberOfNodeBytes - 1

                    ' The bitmap starts at index 6 and covers eight nodes per byte, with bit 0 of
                    ' the first byte being node 1. So bit j of byte i is node i*8+j+1. For
                    ' example, a first byte of &H05 marks nodes 1 and 3 as existing and clears
                    ' nodes 2 and 4 to 8.
                    mask = rbuf(6 + i)
                    For j = 0 To j_count
                        If (mask And (1 << j)) <> 0 Then

                            If Not ZWNodes(node_id).Exists Then
                                ZWNodes(node_id).Exists = True
                            End If
                        ElseIf ZWNodes(node_id).Exists Then
                            ZWNodes(node_id).Exists = False

                        End If
                        node_id += 1
                    Next
                Next

                ' The flag is set only after the whole bitmap has been read. An exception anywhere
                ' above leaves it unchanged, because the Catch discards the error.
                mvarProcessedInitData = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Function Is_Battery_or_Non_Listener(ByVal Node_ID As Integer) As Boolean
        ' Node 0 is never reported as battery-powered or non-listening.
        If Node_ID = 0 Then Return False
        'First and foremost - if the node is not listening
        'Do not attempt to communicate on the reboot
        If ZW_Constants.InvalidNode(Node_ID) Then Return True
        If ZWNodes Is Nothing Then Return True
        If ZWNodes.Length < 1 Then Return True

        ' IsListening indexes ZWNodes, so it must run after the Nothing and length checks.
        If IsListening(Node_ID) = False Then Return True

        If ZWNodes(Node_ID).Exists Then
            'Some devices must not pass the test
            If ZWNodes(Node_ID).IgnorantNonListener Then Return True

            'If we have the classes, see if it has a battery class
            If ZWNodes(Node_ID).HaveClassInfo Then
                If ZWNodes(Node_ID).ClassesSupported Is Nothing Then Return False
                If ZWNodes(Node_ID).ClassesSupported.Length < 1 Then Return False


                ' A battery node (class &H80) is reported only when Security bit &H40 is clear.
                ' That bit also makes IsListening return True.
                For ci = 0 To ZWNodes(Node_ID).ClassesSupported.Length - 1
                    'Battery command class (&H80)
                    If ZWNodes(Node_ID).ClassesSupported(ci) = &H80 Then
                        'We have a node with class information that has a battery class
                        If (ZWNodes(Node_ID).Security And &H40) = &H40 Then Return False

                        'This is a node that should only be contacted when awake
                        Return True
                    End If
                Next
                ' A node with class information but no battery class is treated as mains-powered.
                Return False
            Else
                'Without class information the node is not treated as a battery node
                Return False
            End If

        End If

        'The node does not exist
        Return True

    End Function

    Private Function SendToZWInterface(ByVal buf() As Byte, ByVal count As Integer, ByVal wait_for_response As Boolean, ByVal node_id As Integer, ByVal SecondTime As Boolean) As Boolean

        ' sendBusy is not set in this method. The loop only waits for another sender, polling
        ' every 250 ms and pumping UI messages so the form stays responsive.
        While sendBusy
            Thread.Sleep(250)
            Application.DoEvents()
        End While

        Dim sendReturn As ZW_Constants.ZW_TRANSMIT_STATUS
        sendReturn = SendToInterface_Real(buf, count, wait_for_response, node_id, SecondTime)
        If sendReturn = ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_OK Then Return True
        ' A NOROUTE status counts as success, just like COMPLETE_OK. Every other status returns
        ' False.
        If sendReturn = ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_NOROUTE Then Return True
        Return False
    End Function

End Class
