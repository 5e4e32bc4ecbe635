' Builds Z-Wave commands and sends them to one node or to many. Exec_ZWave and RequeueCommand put
' entries on the shared zwCmdQ queue. The Set_*_Real functions build a Basic, SwitchBinary or
' SwitchMultilevel set frame and pass it to Send_To_Collection. Send_To_Collection and
' Send_To_NodeList choose between one multicast frame for several plain nodes and separate
' per-node sends through Send_To_NodeList_Sub, which logs failures and can mark a device's status
' as a send error. NoQueue picks direct local sends, which report success or failure, over queued
' sends; each send function returns 0 for success and -1 for failure.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports Scheduler.Classes
Imports ZWaveWrapper

Partial Public Class clsZwave
Inherits MarshalByRefObject

    ' Private Const SWITCHED_ON As Integer = 255  ' declared in clsZwave.vb
    ''' <summary>
    ''' Ceiling for dimmer levels in Set_SwitchMultilevel_Real. SWITCHED_ON is the only larger value
    ''' passed through unchanged.
    ''' </summary>
    ' Private Const SWITCHED_ON_FULL As Integer = 99  ' declared in clsZwave.vb

    Private Sub RequeueCommand(ByRef zq As zwque_entry, ByVal sType As String)

        ' A Nothing entry is dropped without notice, so the queue never holds a null entry from
        ' this path.
        If zq Is Nothing Then Return
        ' The type label is used only in the debug text, so an empty label is replaced rather than
        ' rejected.
        If String.IsNullOrEmpty(sType) Then sType = "(Unknown)"

        If (gDebug And debug_flag.zwave_console) Then
            Dim sSubType As String = ""
            ' GetName can fail or return Nothing for a command_type outside the enum, so both
            ' cases fall back to a label and logging cannot stop the requeue.
            Try : sSubType = System.Enum.GetName(GetType(command_type_values), zq.command_type) : Catch ex As Exception : sSubType = "Unknown" : End Try
            If String.IsNullOrEmpty(sSubType) Then sSubType = "EXCEPTION NULL SCMD"
            If (gDebug And debug_flag.zwave_console) = debug_flag.zwave_console Then fDEBUG_ZW("Z-Wave is RE-QUEUING Command type: " & sType & ", sub-type=" & sSubType)
        End If
        Try

            If (gDebug And debug_flag.zwave_console) = debug_flag.zwave_console Then
                ' The count shown is taken before the Enqueue below, so it is one less than the
                ' size after requeuing.
                fDEBUG_ZW_THREAD("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") " _
                & "is REQUEUING the " & zq.command_type.ToString & " command from RequeueCommand for node " & zq.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            End If

        Catch ex As Exception
        End Try

        Try
            ' Entries go to the back of zwCmdQ, so a requeued command runs after everything
            ' already waiting. An Enqueue failure is swallowed, and the command is then lost
            ' without a log entry.
            zwCmdQ.Enqueue(zq)
        Catch ex As Exception
        End Try

    End Sub

    '//////////////////////////////////////////////////
    '//#                 Exec_ZWave                   #
    '//////////////////////////////////////////////////
    Public Sub Exec_ZWave(ByRef dv As DeviceClass, ByRef housecode As String, ByRef devicecode As String, ByRef command As Short, ByRef brightness As Integer)
        Dim sDevName As String
        Dim zq As zwque_entry
        Dim dvParent As DeviceClass

        ' The lock on the instance makes this method wait for any other code that locks the same
        ' clsZwave object before it builds and queues an entry.
        SyncLock Me
            Try
                If dv Is Nothing Then
                    If (gDebug And debug_flag.zwave_console) Then WriteDebugLog("Exec called with a Null device.", debug_flag.zwave_console, False, False, False, False, False)
                    Return
                End If
                ' These parameters are ByRef, so a Nothing housecode or devicecode is also changed
                ' to "" in the caller's variable.
                If String.IsNullOrEmpty(housecode) Then housecode = ""
                If String.IsNullOrEmpty(devicecode) Then devicecode = ""
                sDevName = DeviceName(dv)
                If (gDebug And debug_flag.zwave_console) = debug_flag.zwave_console Then
                    fDEBUG_ZW("Exec with " & DeviceName(dv) & ", HC=" & housecode & ", DC=" & devicecode & ", Cmd=" & command.ToString & ", Bri=" & brightness.ToString)
                End If
                zq = New zwque_entry
                zq.dv = dv
                zq.hc = housecode
                zq.dc = devicecode
                zq.command = command
                ' EXEC_HC_DC marks the entry as a housecode/devicecode command, carrying dv, hc,
                ' dc, command and brightness for whoever takes it from the queue.
                zq.command_type = command_type_values.EXEC_HC_DC
                zq.brightness = brightness
                zq.nodeid = dv.zwave_nodeid
                ' A device flagged ZWAVE_CHILD is addressed through its parent's node id. If the
                ' parent lookup throws or returns Nothing, the child's own zwave_nodeid set above
                ' is kept.
                If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
                    dvParent = Nothing
                    Try
                        dvParent = ZWave_Utils.Get_ZWave_Parent(dv)
                    Catch ex As Exception
                        dvParent = Nothing
                    End Try
                    If Not dvParent Is Nothing Then zq.nodeid = dvParent.zwave_nodeid
                End If
                Try
                    If (gDebug And debug_flag.zwave_console) = debug_flag.zwave_console Then
                        fDEBUG_ZW_THREAD("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") " _
                        & "is adding the " & zq.command_type.ToString & " command from Exec_ZWave for node " & zq.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
                    End If
                Catch ex As Exception
                End Try
                ' An Enqueue failure here is caught below and reported to the monitor as an
                ' unqueued command, unlike in RequeueCommand.
                zwCmdQ.Enqueue(zq)
            Catch ex As Exception
                WriteMon("Error", "Z-Wave Exec error, command not queued properly: " & ex.Message)
            End Try
        End SyncLock
    End Sub


    '//////////////////////////////////////////////////
    '//#                 Send_To_Collection           #
    '//////////////////////////////////////////////////
    Friend Function Send_To_Collection(ByVal objCol As List(Of ZWave_Utils.ScenePair), ByVal Frame() As Byte, ByVal NoQueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Integer
        Dim NodesSP As New List(Of ZWave_Utils.ScenePair)
        Dim SingleCast As New List(Of ZWave_Utils.ScenePair)
        Dim Node As Integer
        Dim retstatus As Integer
        Dim sn As New ZWave_Utils.ScenePair
        Dim i As Integer
        Dim NodeList As String
        Dim Res As Boolean
        Dim Resp() As Byte
        Dim ResFail As Integer
        Dim itm As Integer
        Dim Multicast As Boolean = False

        ' An empty or missing collection returns 0, which callers read as success.
        If objCol Is Nothing Then Return 0
        If objCol.Count < 1 Then Return 0

        Try

            NodeList = ""
            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Send_To_Collection (objCol)=" & objCol.Count.ToString)
            For itm = 0 To objCol.Count - 1
                sn = objCol(itm)
                If Not sn.dv Is Nothing Then
                    ' Devices with a command class instance above 0 must be addressed through
                    ' Command_Multi with that instance, so they are held back from the multicast
                    ' and node-list sends and handled last.
                    If sn.dv.ZWave_CommandClass_Instance > 0 Then
                        SingleCast.Add(sn)
                        Continue For
                    End If
                End If
                ' NodeList becomes a comma-separated string of the plain nodes, e.g. nodes 4, 7
                ' and 12 give "4,7,12". This is the form the multicast senders take.
                If StringIsNullOrEmpty(NodeList) Then
                    NodeList = sn.Node.ToString
                Else
                    NodeList &= "," & sn.Node.ToString
                End If
                NodesSP.Add(sn)
            Next
            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Send_To_Collection (NodesSP)=" & SingleCast.Count.ToString & ", Regular Nodes=" & _
                NodesSP.Count.ToString & ", = " & NodeList)

            ' A multicast is used only for two or more plain nodes; a single plain node goes
            ' through the per-node path below.
            If NodesSP.Count > 1 Then   'Multicast
                If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Sending MULTICAST frame to nodes " & NodeList)
                If NoQueue Then
                    Res = SendRawBytesLocalMulti(NodeList, Frame, Frame.Length, IIf(UpdateOnError, True, False))

                Else
                    ' In queued mode the multicast result is overwritten with True, so only the
                    ' NoQueue path can report a failed multicast.
                    Res = SendRawBytesMulti(NodeList, Frame, Frame.Length, IIf(UpdateOnError, True, False))
                    Res = True
                End If

                If Res = False Then 'Failed 
                    If gLogZWPollErrors Then
                        WriteMon("Warning", "Failed sending Z-Wave Multicast command to one or more node(s): " & NodeList)
                        If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Warning, failed sending Z-Wave Multicast command to one or more node(s): " & NodeList)
                    End If
                End If

                ' With UpdateOnError set, Multicast stays False, so the per-node loop below also
                ' runs. That lets each node's failure be written to its device status.
                If Not UpdateOnError Then
                    If Res Then retstatus = 0 Else retstatus = -1
                    Multicast = True
                End If
            Else
                If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Sending SINGLECAST frame to node " & NodeList)
            End If
            Dim cnt As Integer
            Dim ResponseFrame() As Byte = Nothing
            Dim HasResponded As Boolean = False
            ' cnt is a flag, not a count: 1 when there are plain nodes with ScenePair data, 0 when
            ' there are none.
            If NodesSP Is Nothing OrElse NodesSP.Count <= 0 Then
                cnt = 0
            Else
                cnt = 1
            End If
            If Multicast Then
                ' Plain nodes were already reached by the multicast frame above.
            ElseIf cnt Then
                ' Passing each ScenePair lets Send_To_NodeList_Sub name the device in errors and
                ' update its status; ResFail collects the NoQueue failures.
                For i = 0 To NodesSP.Count - 1

                    sn = NodesSP(i)
                    Node = sn.Node
                    Send_To_NodeList_Sub(Node, Frame, ResponseFrame, NoQueue, Res, ResFail, UpdateOnError, sn, HasResponded)

                Next
            Else

                ' Reached only when there are no plain nodes, so NodeList is "" and the split
                ' yields one empty item. Val turns it into node 0, which is then passed to
                ' ValidNode.
                Dim nds As String() = Split(NodeList, ",")
                For i = 0 To nds.Length - 1
                    Try
                        Node = CInt(Val((nds(i))))
                    Catch ex As Exception
                        Node = 0
                    End Try

                    Send_To_NodeList_Sub(Node, Frame, ResponseFrame, NoQueue, Res, ResFail, UpdateOnError, sn, HasResponded)
                Next
            End If
            If Multicast Then
                ' The multicast status set above stands.
            ElseIf ResFail = 0 Then
                retstatus = 0
            Else
                ' With UpdateOnError, failures on device-backed nodes have already been written as
                ' zwsenderr status, so the call still returns 0. For example, one failed device
                ' send in NoQueue mode gives ResFail = 1 and HasResponded False, so the result is
                ' 0. A failure on a node with no device sets HasResponded, and the result becomes
                ' -1.
                If UpdateOnError = True And HasResponded = False Then
                    retstatus = 0
                Else
                    retstatus = -1
                End If
            End If

            If SingleCast.Count > 0 Then
                For i = 0 To SingleCast.Count - 1
                    sn = SingleCast(i)
                    ' Each multi-instance device gets its own Command_Multi call with its instance
                    ' number, whatever the outcome of the multicast or per-node sends.
                    Resp = Command_Multi(sn.Node, sn.dv.ZWave_CommandClass_Instance, Frame, False, 0, Nothing, NoQueue)
                    If Not Resp Is Nothing Then
                        ' Once a failure is recorded, later responses are not inspected. The
                        ' remaining devices are still sent the frame.
                        If retstatus = 0 Then
                            If Resp.Length = 5 Then
                                ' Only a five-byte response that reads "ERROR" when decoded and
                                ' upper-cased counts as a failure. Any other response, including
                                ' Nothing, leaves retstatus unchanged.
                                If System.Text.Encoding.Default.GetString(Resp).ToUpper = "ERROR" Then
                                    retstatus = -1
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            Return retstatus
        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception on Send_To_Collection(" & Erl().ToString & "): " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Takes either a comma-separated String or a List(Of Integer). Any other type, including
    ''' Nothing, matches neither branch and leaves i at 0 and NodeList empty.
    ''' </summary>
    Private Function Send_To_NodeList_Real(ByVal objNodeList As Object, ByVal Frame() As Byte, ByVal NoQueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Integer


        Dim NodesS As New List(Of String)
        Dim NodesSP As New List(Of ZWave_Utils.ScenePair)
        Dim Node As Integer
        Dim retstatus As Integer
        Dim sn As New ZWave_Utils.ScenePair
        Dim i As Integer = 0
        Dim NodeList As String = ""
        Dim Res As Boolean


        If TypeOf (objNodeList) Is String Then


            Dim sNodeList As String = ""
            Try
                sNodeList = CType(objNodeList, String)
            Catch ex As Exception
                If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Error converting object to string in Send_To_NodeList: " & ex.Message)
                sNodeList = ""
            End Try
            If StringIsNullOrEmpty(sNodeList) Then Return 0

            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Send_To_NodeList (String)=" & sNodeList)

            Try
                Dim sList() As String = Split(sNodeList, ",")
                If sList Is Nothing Then Return 0
                For i = 0 To sList.Length - 1
                    Try
                        ' Items are trimmed, and Val reads the leading digits, so " 5" gives 5 and
                        ' "x" gives 0. Anything below 1 or rejected by ValidNode is dropped before
                        ' the multicast decision.
                        Node = CInt(Val((sList(i).Trim)))
                    Catch ex As Exception
                        Node = 0
                    End Try
                    If Node < 1 Then
                    Else
                        If ValidNode(Node) Then
                            NodesS.Add(Node.ToString)
                        End If
                    End If

                Next
            Catch ex As Exception
                If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Send_To_NodeList (String) Exception: " & ex.Message)
            End Try
            If NodesS Is Nothing Then Return 0
            If NodesS.Count < 1 Then Return 0
            ' i is reused to hold the number of accepted nodes, which decides multicast below.
            i = NodesS.Count

            NodeList = Join(NodesS.ToArray, ",")
            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Send_To_NodeList (String)=" & NodeList)
        ElseIf TypeOf (objNodeList) Is List(Of Integer) Then
            Dim colNodes As New List(Of Integer)
            Try
                ' The integer list is joined as given, without the ValidNode filter applied to
                ' strings. Per-node sends still check ValidNode in Send_To_NodeList_Sub.
                colNodes = CType(objNodeList, List(Of Integer))

            Catch ex As Exception
                colNodes = Nothing
            End Try


            If colNodes Is Nothing Then Return 0


            If colNodes.Count < 1 Then Return 0

            NodeList = ""


            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Send_To_NodeList (col)=" & colNodes.Count.ToString)
            For i = 0 To colNodes.Count - 1
                If StringIsNullOrEmpty(NodeList) Then
                    NodeList = colNodes(i).ToString
                Else
                    NodeList &= "," & colNodes(i).ToString
                End If

            Next
            i = colNodes.Count
            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Send_To_NodeList (col)=" & colNodes.Count.ToString & ", =" & NodeList)

        End If


        ' Example: "3,abc,9" gives nodes 3 and 9, so i = 2 and one multicast frame goes out; "9"
        ' alone gives i = 1 and a single send.
        If i > 1 Then   'Multicast
            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Sending MULTICAST frame to nodes " & NodeList)
            If NoQueue Then
                Res = SendRawBytesLocalMulti(NodeList, Frame, Frame.Length, IIf(UpdateOnError, True, False))

            Else
                Res = SendRawBytesMulti(NodeList, Frame, Frame.Length, IIf(UpdateOnError, True, False))
                ' As in Send_To_Collection, a queued multicast is always taken as sent.
                Res = True
            End If

            If Res = False Then 'Failed 
                If gLogZWPollErrors Then
                    WriteMon("Warning", "Failed sending Z-Wave Multicast command to one or more node(s): " & NodeList)
                    If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Warning, failed sending Z-Wave Multicast command to one or more node(s): " & NodeList)
                End If
            End If

            ' Without UpdateOnError the multicast result is final. With it, control falls through
            ' and every node is also sent the frame individually.
            If Not UpdateOnError Then
                If Res Then
                    Return 0
                Else
                    Return -1
                End If
            End If
        Else
            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Sending SINGLECAST frame to node " & NodeList)
        End If
        Dim cnt As Integer
        Dim ResponseFrame() As Byte = Nothing
        Dim HasResponded As Boolean = False
        ' NodesSP is not filled in this function, so cnt stays 0 and the sends always go through
        ' the re-split NodeList below.
        If NodesSP Is Nothing OrElse NodesSP.Count <= 0 Then
            cnt = 0
        Else
            cnt = 1
        End If
        If cnt Then
            For i = 0 To NodesSP.Count - 1

                sn = NodesSP(i)
                Node = sn.Node
                ' retstatus is passed as the failure counter, so each NoQueue failure adds 1 to it
                ' directly.
                Send_To_NodeList_Sub(Node, Frame, ResponseFrame, NoQueue, Res, retstatus, UpdateOnError, sn, HasResponded)

            Next
        Else

            Dim nds As String() = Split(NodeList, ",")
            For i = 0 To nds.Length - 1
                Try
                    Node = CInt(Val((nds(i))))
                Catch ex As Exception
                    Node = 0
                End Try

                ' sn is the same empty ScenePair for every node, so a failure report names only
                ' the node number.
                Send_To_NodeList_Sub(Node, Frame, ResponseFrame, NoQueue, Res, retstatus, UpdateOnError, sn, HasResponded)
            Next
        End If
        If retstatus = 0 Then
            Return 0
        Else
            If UpdateOnError = True And HasResponded = False Then
                Return 0
            Else
                Return -1
            End If
        End If

    End Function
    '//////////////////////////////////////////////////
    '//#                 Send_To_Nodelist             #
    '//////////////////////////////////////////////////
    Friend Overloads Function Send_To_NodeList(ByVal objNodeList() As Integer, ByVal Frame() As Byte, ByVal NoQueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Integer
        ' The array is copied into a List(Of Integer) so that the TypeOf test in
        ' Send_To_NodeList_Real matches. A Nothing array is passed through and ends as a single
        ' send to node 0.
        If Not objNodeList Is Nothing Then Return Send_To_NodeList_Real(New List(Of Integer)(objNodeList), Frame, NoQueue, UpdateOnError)
        Return Send_To_NodeList_Real(objNodeList, Frame, NoQueue, UpdateOnError)

    End Function
    

    Friend Overloads Function Send_To_NodeList(ByVal objNodeList As String, ByVal Frame() As Byte, ByVal NoQueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Integer
        Return Send_To_NodeList_Real(objNodeList, Frame, NoQueue, UpdateOnError)

    End Function
    '  -----------------------------------------------------------------------------
    '  The Node is responding for each pof us, no need to check at this level
    'But some response (with invalid CRC) have caparable error and can be handle.
    'Valid response (with valid CRC) might contain payload that reveal that is not OK,
    'Each class need to check their payload
    '  -----------------------------------------------------------------------------
    Private Sub Send_To_NodeList_Sub(ByRef iNode As Integer, ByRef Frame() As Byte, ByRef Resp() As Byte, ByRef NoQueue As Boolean, ByRef bRes As Boolean, ByRef iRes As Integer, ByRef UpdateOnError As Boolean, ByRef SP As ZWave_Utils.ScenePair, ByRef bResException As Boolean)

        ' Nodes that fail ValidNode are skipped without logging, and no counter or flag changes.
        If ValidNode(iNode) Then
            If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Sending frame to node " & iNode.ToString & ", frame=" & ZwaveAPI.Debug_Frame(Frame))
            bRes = True
            If NoQueue Then
                ' Only the direct path gives a result. A False return adds 1 to the caller's
                ' failure counter, and Resp is filled through the ByRef argument.
                bRes = SendRawBytesLocal(Resp, iNode, Frame, Frame.Length)
                If bRes = False Then iRes = iRes + 1 'Failed
            Else
                ' In queued mode bRes stays True, so none of the failure handling below runs for
                ' queued sends.
                Resp = SendRawBytes(iNode, Frame, Frame.Length)   ''This will return if a failure occurs
            End If
            If bRes = False Then 'Failed 
                ' With a known device, UpdateOnError writes zwsenderr into its status and commits
                ' it at once, so the failure shows without waiting for the normal commit.
                If Not SP.dv Is Nothing Then
                    If UpdateOnError Then WriteMon("Error", "Failed sending Z-Wave command to device: " & DeviceName(SP.dv) & " (" & SP.dv.hc & SP.dv.dc & ")")
                    If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Error, failed sending Z-Wave command to device: " & DeviceName(SP.dv) & " (" & SP.dv.hc & SP.dv.dc & ")")
                    If UpdateOnError Then
                        UpdateValueStatusArray(SP.dv.hc, SP.dv.dc, zwsafeValueEnum.zwsenderr, 0, 0, True, True)
                        If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: START  A >>>>>>>>>>>>>>>")
                        CommitDeviceStatusNow()
                        If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: FINISH A >>>>>>>>>>>>>>>")
                    End If
                Else
                    ' A failure with no device to record it against sets this flag. The callers
                    ' then return -1 even when UpdateOnError is set.
                    bResException = True
                    If UpdateOnError Then WriteMon("Error", "Failed sending Z-Wave command to node: " & SP.Node.ToString)
                    If (gDebug And debug_flag.zwave_console) Then fDEBUG_ZW("Error, failed sending Z-Wave command to node: " & SP.Node.ToString)
                End If
            End If
        End If

    End Sub
    '//////////////////////////////////////////////////
    '//#                 SetBasicCmd                  #
    '//////////////////////////////////////////////////
    Friend Function Set_Basic_Real(ByVal SetValue As Integer, ByVal NodeList As List(Of ZWave_Utils.ScenePair), ByVal noqueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Integer

        Dim Frame() As Byte

        ' SetValue is narrowed with CByte, so a value outside 0 to 255 throws here instead of
        ' being clamped.
        Frame = Zensys.ZWave.FrameGenerator.Zw_BasicSetFrame(CByte(SetValue))
        Return Send_To_Collection(NodeList, Frame, noqueue, UpdateOnError)

    End Function
    '//////////////////////////////////////////////////
    '//#                 Set_SwitchBinary_Real           #
    '//////////////////////////////////////////////////
    Friend Function Set_SwitchBinary_Real(ByVal SetValue As Integer, ByVal NodeList As List(Of ZWave_Utils.ScenePair), ByVal noqueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Integer
        Dim Frame() As Byte
        Dim Val As Byte
        ' Any positive SetValue means on: 0 or -3 sends 0, while 1, 50 or 300 all send
        ' SWITCHED_ON.
        If SetValue < 1 Then
            Val = 0
        Else
            Val = SWITCHED_ON
        End If
        Frame = Zensys.ZWave.FrameGenerator.Zw_SwitchBinarySetFrame(Val)
        Return Send_To_Collection(NodeList, Frame, noqueue, UpdateOnError)
    End Function
    '//////////////////////////////////////////////////
    '//#                 Set_SwitchMultilevel_Real       #
    '//////////////////////////////////////////////////
    Friend Function Set_SwitchMultilevel_Real(ByVal SetValue As Integer, ByVal NodeList As List(Of ZWave_Utils.ScenePair), ByVal noqueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Integer
        Dim Frame() As Byte
        Dim Val As Byte
        If SetValue < 1 Then
            Val = 0
        Else
            ' SetValue above 0 is capped at SWITCHED_ON_FULL unless it equals SWITCHED_ON exactly.
            ' With the declared values 99 and 255: 50 sends 50, 99 and 150 send 99, 300 sends 99,
            ' and 255 sends 255.
            If SetValue < SWITCHED_ON_FULL Or SetValue = SWITCHED_ON Then 'NOtE THIS nuance!!!!!, SWITCHED_ON_FULL IS ALSO ON VALUE
                Val = SetValue
            Else
                Val = SWITCHED_ON_FULL
            End If
        End If
        ' Val is a Byte, so the cap above is what keeps large values such as 300 from overflowing
        ' the assignment.
        Frame = Zensys.ZWave.FrameGenerator.Zw_SwitchMultilevelSetFrame(Val)
        Return Send_To_Collection(NodeList, Frame, noqueue, UpdateOnError)
    End Function
End Class
