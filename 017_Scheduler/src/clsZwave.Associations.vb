' Sends Z-Wave query and configuration frames to nodes and parses the replies: power level, scene
' controller and scene actuator settings, association groups, security nonces and the security
' scheme, and switch levels. Most frames come from Zensys.ZWave.FrameGenerator. Each query passes
' the command class and report command it expects, and either calls SendRawBytesLocal when
' no_queue is True, which fills the reply through a ByRef buffer, or calls SendRawBytes, which
' returns it. Several methods treat a Nothing reply, or one whose text reads "ERROR", as failure.
' Nonce reports for nodes are queued and sent by one background thread, which is woken by an
' AutoResetEvent and guarded by a shared lock.
Option Strict Off
Option Explicit On
Imports System.Text
Imports System.Threading
Imports Zensys
Imports Scheduler.Classes
Imports System.Runtime.InteropServices
Imports System.Web
Imports Scheduler.ZWSecurity


Partial Public Class clsZwave
    Inherits MarshalByRefObject


#Region "GET_POWERLEVEL"
    ''' <summary>
    ''' Returns the power level byte from a power level report (class &amp;H73, command 3). It
    ''' returns 0 when the send fails, throws, yields Nothing or yields the "ERROR" text.
    ''' </summary>
    Public Function Get_PowerLevel_Real(ByVal nodeid As Integer, Optional ByVal no_queue As Boolean = False) As Integer
        Dim b As Byte() = Nothing
        Dim cmd As String = ""
        Dim spec_frame As Byte() = Zensys.ZWave.FrameGenerator.Zw_PowerlevelGetFrame()
        Try
            If no_queue = True Then
                ' In the no_queue path the reply lands in b through the ByRef argument, and a
                ' False result ends the call with 0.
                If Me.SendRawBytesLocal(b, nodeid, spec_frame, spec_frame.Length, True, &H73, New Byte() {3}, ZWSecureTrans.Undefined) = False Then
                    Return 0
                End If
            Else
                b = Me.SendRawBytes(nodeid, spec_frame, spec_frame.Length, True, &H73, New Byte() {3}, ZWSecureTrans.Undefined)
            End If
        Catch ex As Exception
            b = Nothing
        End Try
        If b Is Nothing = True Then
            Return 0
        End If
        ' The reply bytes are decoded with the system default encoding only so that the "ERROR"
        ' sentinel can be recognised.
        If System.Text.Encoding.Default.GetString(b) = "ERROR" Then Return 0
        ' Index 0 holds the class and index 1 the command, so the level is the first payload byte.
        ' For example, a reply of {&H73, 3, x} returns x.
        Return b(2)
    End Function

#End Region

#Region "SET_SCENE_CONFIG_IN_CONTROLLER"
    ''' <summary>
    ''' Builds the scene controller configuration set frame by hand and sends it without waiting for
    ''' a reply. The result is whatever SendRawBytes returned, decoded as default-encoding text, or
    ''' an empty string if decoding throws.
    ''' </summary>
    Public Function Set_Scene_Config_in_Controller(ByVal nodeid As Integer, ByVal scene_id As Integer, ByVal duration As Integer, ByVal button_number As Integer) As String
        'this sets a scene's properties (duration and button number) but doesn't associate any device with it
        Dim data(4) As Byte
        Dim spec_frame As Byte()
        Dim sTmp As String = ""
        data(0) = &H2D 'class
        data(1) = &H1 'SET command
        ' Option Strict Off lets these Integer arguments narrow to Byte implicitly at run time.
        data(2) = button_number '1-4 in mode 1, 1-256 in mode 2 (mode is default)
        data(3) = scene_id '1-4 in mode 1, 1-256 in mode 2 (mode is default)
        data(4) = duration
        ' Wait is False, with no expected class and no expected reply bytes, so only the send
        ' outcome comes back in spec_frame.
        spec_frame = gZwave.SendRawBytes(nodeid, data, data.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) Then
            Global_Utils.fDEBUG_ZW("SET SCENE CONFIG IN CONTROLLER AT NODE " & nodeid.ToString & " FOR SCENE " & scene_id.ToString & " ON BUTTON " & button_number.ToString)
        End If
        ' GetString throws when spec_frame is Nothing; the empty Catch then leaves sTmp as "".
        Try
            sTmp = System.Text.Encoding.Default.GetString(spec_frame)
        Catch ex As Exception

        End Try
        Return sTmp
    End Function
#End Region

#Region "GET_SCENE_CONFIG"
    ''' <summary>
    ''' Returns the raw scene controller configuration report (class &amp;H2D, command 3) for a
    ''' group, unparsed, so callers must check its layout. A scene controller button is queried
    ''' through its parent Z-Wave node. If the parent lookup throws or returns Nothing, nodeid stays
    ''' 0 and is passed to the InvalidNode check.
    ''' </summary>
    Public Function Get_Scene_Config_Real(ByVal dv As DeviceClass, ByVal group As Integer, Optional ByVal no_queue As Boolean = False) As Byte()
        Dim spec_frame As Byte()
        Dim nodeid As Integer = 0
        Dim b As Byte() = Nothing
        Dim cmd As String = ""
        'If the node is a scene controller, we need to get the parent zwave node (consumer unit)
        If IsSceneControllerButton(dv) Then
            Dim parent As DeviceClass = Nothing
            Try
                parent = Get_ZWave_Parent(dv)
            Catch ex As Exception
                parent = Nothing
            End Try

            If parent Is Nothing = False Then
                nodeid = parent.zwave_nodeid
            End If
        Else
            nodeid = dv.zwave_nodeid
        End If

        If ZW_Constants.InvalidNode(nodeid) Then
            Return Nothing
        End If

        spec_frame = Zensys.ZWave.FrameGenerator.Zw_SceneControllerConfGetFrame(group)
        Try
            If no_queue = True Then
                ' The Boolean result is not checked here, so b is whatever SendRawBytesLocal left
                ' in it.
                Me.SendRawBytesLocal(b, nodeid, spec_frame, spec_frame.Length, True, &H2D, New Byte() {3}, ZWSecureTrans.Undefined)
            Else
                b = Me.SendRawBytes(nodeid, spec_frame, spec_frame.Length, True, &H2D, New Byte() {3}, ZWSecureTrans.Undefined)
            End If
        Catch ex As Exception
            b = Nothing
        End Try
        Return b
    End Function

    ''' <summary>
    ''' Queries the scene actuator configuration (class &amp;H2C, command 3) for scene_id directly
    ''' at the device's own node. It returns the raw report, or Nothing on failure or exception.
    ''' </summary>
    Public Function Get_SceneDevice_Config_Real(ByVal dv1 As DeviceClass, ByVal scene_id As Integer, Optional ByVal no_queue As Boolean = False) As Byte()
        Dim spec_frame As Byte()
        Dim b As Byte() = Nothing
        Dim cmd As String = ""
        spec_frame = Zensys.ZWave.FrameGenerator.Zw_SceneActuatorConfGetFrame(scene_id)
        Try
            If no_queue = True Then
                Me.SendRawBytesLocal(b, dv1.zwave_nodeid, spec_frame, spec_frame.Length, True, &H2C, New Byte() {3}, ZWSecureTrans.Undefined)
            Else
                b = Me.SendRawBytes(dv1.zwave_nodeid, spec_frame, spec_frame.Length, True, &H2C, New Byte() {3}, ZWSecureTrans.Undefined)
            End If
        Catch ex As Exception
            b = Nothing
        End Try
        If b Is Nothing = True Then
            Return Nothing
        End If
        Return b
    End Function

#End Region

#Region "GROUPING and ASSOCIATION"
    ''' <summary>
    ''' Returns the associated node IDs of a group as comma-separated text. It returns "ERROR" for a
    ''' missing device, an invalid node, a failed or malformed reply, or a group with zero capacity.
    ''' As a side effect it records on dv whether the group is supported.
    ''' </summary>
    Public Function Get_Association_String_Real(ByRef dv As DeviceClass, ByVal group As Integer, Optional ByVal no_queue As Boolean = False) As String
        If dv Is Nothing Then Return "ERROR"
        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return "ERROR"
        Dim b As Byte() = Nothing
        Dim sRet As String = ""
        Dim spec_frame As Byte() = Zensys.ZWave.FrameGenerator.Zw_AssociationGetFrame(group)
        Try
            Dim ok As Boolean = True
            If no_queue = True Then
                ' The expected bytes {3, group} ask for an association report that belongs to this
                ' specific group.
                ok = Me.SendRawBytesLocal(b, dv.zwave_nodeid, spec_frame, spec_frame.Length, True, &H85, New Byte() {3, group}, ZWSecureTrans.Undefined)
            Else
                b = Me.SendRawBytes(dv.zwave_nodeid, spec_frame, spec_frame.Length, True, &H85, New Byte() {3, group}, ZWSecureTrans.Undefined)
            End If
            If ok = False Or b Is Nothing Then
                sRet = "ERROR"
            Else
                sRet = System.Text.Encoding.Default.GetString(b)
            End If
            ' A Return inside the Try exits immediately; only an exception falls through with b
            ' cleared.
            If sRet = "ERROR" Then
                Return "ERROR"
            End If

        Catch ex As Exception
            b = Nothing
        End Try
        ' sRet is reset so that every validation exit below returns "ERROR".
        sRet = "ERROR"
        If b Is Nothing Then Return sRet
        ' Layout checked here: index 1 must be the report command 3, index 2 the requested group,
        ' index 3 is the group's maximum node count, and node IDs start at index 5.
        If b.Length < 5 Then Return sRet
        If b(1) <> 3 Then Return sRet
        If b(2) <> group Then Return sRet
        ' For this manufacturer, product type and product ID, a validated report for group 1
        ' removes group 1 from dv and returns an empty string before any node list is parsed.
        If dv.zwave_MFG_ID = 1 And dv.zwave_MFG_Prod_Type = &H444D And dv.zwave_MFG_Prod_ID = &H3036 Then
            'aeon labs gen 4 hubs have a bug that causes them to send back a group 1 support on a group 0, so delete any group 0 support.
            If group = 1 Then
                dv.ZWave_Assoc_Groups_Remove_Group(group)
                Return ""
            End If
        End If


        Dim sDevName As String = ""
        Try
            sDevName = Global_Utils.DeviceName(dv)
        Catch ex As Exception
            sDevName = "(Unknown)"
        End Try
        If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) Then
            Global_Utils.fDEBUG_ZW("ASSOCIATION REPORT: Device " & sDevName & " supports " & b(3).ToString & " associations on group " & group.ToString)
        End If
        ' A maximum of 0 nodes means the group cannot hold associations.
        If b(3) < 1 Then
            'there is no support for associations in this group, explictly tell the dv object there is no support for this group.
            dv.ZWave_Assoc_Groups_Remove_Group(group)
            Return "ERROR"
        End If
        'at this point we know there is support for this group, either through the command class (supported) or the version info command class (not supported but has a non-zero maximum nodes). 
        dv.ZWave_Assoc_Groups_Add_Group(group)

        Dim lUBound As Integer = UBound(b)
        sRet = ""
        ' Zero bytes are skipped. For example, a reply of {&H85, 3, 1, 5, 0, 2, 0, 7} yields
        ' "2,7".
        For ii As Integer = 5 To lUBound
            If b(ii) <> 0 Then
                If sRet.Trim = "" Then
                    sRet = b(ii).ToString
                Else
                    sRet &= "," & b(ii).ToString
                End If
            End If
        Next
        Return sRet
    End Function
    ''' <summary>
    ''' Returns the associated node IDs of a group as integers. It returns Nothing for an invalid or
    ''' unknown node, and also when the report lists no nodes. It returns a one-element array {-1}
    ''' on a failed or malformed reply. GroupMax receives the reported capacity only after the reply
    ''' validates.
    ''' </summary>
    Public Function Get_Associations_Real(ByVal NodeID As Integer, ByVal group As Integer, Optional ByVal no_queue As Boolean = False, Optional ByRef GroupMax As Integer = 0) As Integer()
        Dim spec_frame As Byte() = Zensys.ZWave.FrameGenerator.Zw_AssociationGetFrame(group)
        Dim RetErr(0) As Integer : RetErr(0) = -1
        If ZW_Constants.InvalidNode(NodeID) Then Return Nothing
        If NodeExists(NodeID) = False Then Return Nothing
        Dim b As Byte() = Nothing
        Dim sRet As String = ""
        Dim mOK As Boolean = True
        Try

            If no_queue = True Then
                mOK = Me.SendRawBytesLocal(b, NodeID, spec_frame, spec_frame.Length, True, &H85, New Byte() {3, group}, ZWSecureTrans.Undefined)
            Else
                b = Me.SendRawBytes(NodeID, spec_frame, spec_frame.Length, True, &H85, New Byte() {3, group}, ZWSecureTrans.Undefined)
            End If
            ' sRet is overwritten on the next line. When b is Nothing, GetString throws
            ' ArgumentNullException, and the Catch turns that into the {-1} result below.
            If mOK = False Or b Is Nothing Then
                sRet = "ERROR"
            End If
            sRet = System.Text.Encoding.Default.GetString(b)
            If sRet = "ERROR" Then
                Return RetErr
            End If

        Catch ex As Exception
            b = Nothing
        End Try
        If b Is Nothing Then Return RetErr
        If b.Length < 5 Then Return RetErr
        If b(1) <> 3 Then Return RetErr
        If b(2) <> group Then Return RetErr

        ' The ByRef GroupMax keeps its incoming value on every error return above.
        GroupMax = b(3)

        Dim nl As New List(Of Integer)
        For i As Integer = 5 To b.Length - 1 'the first four bytes of the return frame are 1=report, 2=#nodes supported, and 3-4 being the offset and #node support
            If b(i) > 0 Then
                nl.Add(b(i))
            End If
        Next
        ' An empty association list and an invalid node both return Nothing, so the two cases look
        ' the same to callers.
        If nl.Count > 0 Then
            Return nl.ToArray
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same association query as Get_Associations_Real, but the result is packaged as a
    ''' Get_Associations_Return. An invalid or unknown node gives Nothing. Any failure gives
    ''' MaxNodes -1 with NodeList {-1}. A group with nodes gives MaxNodes from b(3) plus the list. A
    ''' group with no nodes gives MaxNodes 0 and NodeList Nothing.
    ''' </summary>
    Friend Function Get_Associations_RealEx(ByVal NodeID As Integer, ByVal group As Integer, Optional ByVal no_queue As Boolean = False) As Get_Associations_Return
        Dim spec_frame As Byte() = Zensys.ZWave.FrameGenerator.Zw_AssociationGetFrame(group)
        Dim RetErr(0) As Integer : RetErr(0) = -1
        Dim RetData As New Get_Associations_Return
        RetData.GroupID = group : RetData.MaxNodes = -1
        If ZW_Constants.InvalidNode(NodeID) Then Return Nothing
        If NodeExists(NodeID) = False Then Return Nothing
        Dim b As Byte() = Nothing
        Dim sRet As String = ""
        Dim mOK As Boolean = True
        Try
            If no_queue = True Then
                mOK = Me.SendRawBytesLocal(b, NodeID, spec_frame, spec_frame.Length, True, &H85, New Byte() {3, group}, ZWSecureTrans.Undefined)
            Else
                b = Me.SendRawBytes(NodeID, spec_frame, spec_frame.Length, True, &H85, New Byte() {3, group}, ZWSecureTrans.Undefined)
            End If
            If mOK = False Or b Is Nothing Then
                sRet = "ERROR"
            Else
                sRet = System.Text.Encoding.Default.GetString(b)
            End If
            If sRet = "ERROR" Then
                ' Jumping out of the Try to the label is allowed in VB and skips all parsing.
                GoTo no_support
            End If

        Catch ex As Exception
            b = Nothing
        End Try
        If b Is Nothing Then GoTo no_support
        If b.Length < 5 Then GoTo no_support
        If b(1) <> 3 Then GoTo no_support
        If b(2) <> group Then GoTo no_support

        Dim nl As New List(Of Integer)
        ' This value is replaced by 0 below when no node IDs are found. For example, {&H85, 3, 2,
        ' 5, 0, 0} ends with MaxNodes 0 even though the device reported 5.
        RetData.MaxNodes = b(3)
        For i As Integer = 5 To b.Length - 1 'the first four bytes of the return frame are 1=report, 2=#nodes supported, and 3-4 being the offset and #node support
            If b(i) > 0 Then
                nl.Add(b(i))
            End If
        Next
        If nl.Count > 0 Then
            RetData.NodeList = nl.ToArray
            Return RetData
        End If
        'no nodes
        RetData.MaxNodes = 0
        RetData.NodeList = Nothing
        Return RetData

' The shared error exit, also reached from the validation checks, marks the group as unsupported
' with MaxNodes -1 and a {-1} sentinel list.
no_support:
        RetData.GroupID = group
        RetErr(0) = -1
        RetData.MaxNodes = -1
        RetData.NodeList = RetErr
        Return RetData
    End Function

#End Region

#Region "NONCE"
    ''' <summary>
    ''' Shared across all instances; it serialises queue creation, enqueue, dequeue and the decision
    ''' to start the nonce thread.
    ''' </summary>
    Private Shared ReadOnly SSNR_Lock As New Object
    ''' <summary>
    ''' Requests a security nonce (class &amp;H98, report &amp;H80) and returns the 8 nonce bytes. A
    ''' reply needs at least 10 bytes. For example, {&amp;H98, &amp;H80, n0..n7} returns n0 to n7,
    ''' copied from offset 2.
    ''' </summary>
    Public Function Get_NONCE_Real(ByVal NodeID As Integer, Optional ByVal no_queue As Boolean = False) As Byte()
        If ZW_Constants.InvalidNode(NodeID) Then Return Nothing
        If NodeExists(NodeID) = False Then Return Nothing
        Dim b As Byte() = Nothing
        Dim spec_frame As Byte() = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceGetFrame()
        Try
            If no_queue = True Then
                If Me.SendRawBytesLocal(b, NodeID, spec_frame, spec_frame.Length, True, &H98, New Byte() {&H80}, ZWSecureTrans.Undefined) = False Then
                    Return Nothing
                End If
            Else
                b = Me.SendRawBytes(NodeID, spec_frame, spec_frame.Length, True, &H98, New Byte() {&H80}, ZWSecureTrans.Undefined)
            End If
            If b Is Nothing Then Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
        If b.Length < 10 Then Return Nothing
        If b(0) <> &H98 Then Return Nothing
        If b(1) <> &H80 Then Return Nothing
        Dim AR(7) As Byte
        Try
            System.Array.Copy(b, 2, AR, 0, 8)
        Catch ex As Exception
            Return Nothing
        End Try
        Return AR
    End Function


    ''' <summary>
    ''' Queues a node that needs a nonce report and returns at once; the report is sent
    ''' asynchronously. Under the lock it creates the queue and event on first use, and starts a new
    ''' worker only when none exists or the previous one has died, so at most one live worker
    ''' dequeues.
    ''' </summary>
    Friend Sub SecuritySendNonceReport(ByVal NodeID As Byte)
        SyncLock SSNR_Lock
            If SSNR_Queue Is Nothing Then SSNR_Queue = New Queue
            SSNR_Queue.Enqueue(NodeID)
            Dim ShouldStart As Boolean = False
            If SSNR_Thread Is Nothing Then
                ShouldStart = True
            Else
                If SSNR_Thread.IsAlive = False Then ShouldStart = True
            End If
            If SSNR_AutoResetEvent Is Nothing Then SSNR_AutoResetEvent = New AutoResetEvent(False)
            If ShouldStart Then
                SSNR_Thread = New Thread(AddressOf SecuritySendNonceReport_Proc)
                SSNR_Thread.Name = "Z-Wave Security Nonce Send Thread"
                SSNR_Thread.Start()
            End If
        End SyncLock
        ' The event is set after the lock is released, which wakes a worker that is waiting in
        ' WaitOne for up to 5 seconds.
        SSNR_AutoResetEvent.Set()
    End Sub

    ''' <summary>
    ''' Worker loop that sends one nonce report per pass. It dequeues a node ID, asks
    ''' gZWSecurity.MakeInternalNonce for a nonce bound to that node, builds the report frame and
    ''' sends it directly without waiting. The loop ends only on an exception: a
    ''' ThreadAbortException is swallowed and any other exception is logged. A later
    ''' SecuritySendNonceReport call then starts a fresh thread.
    ''' </summary>
    Private Sub SecuritySendNonceReport_Proc()
        Dim spec_NonceReport() As Byte
        Try
            Dim NodeID As Byte
            Dim null As Byte() = Nothing
            While True
                If Not SSNR_Queue Is Nothing Then
                    If SSNR_Queue.Count > 0 Then
                        ' While either global is Nothing the item stays queued. Because the count
                        ' stays above zero, the loop then re-polls every 10 ms instead of waiting
                        ' on the event.
                        If Not gZwave Is Nothing AndAlso Not gZWSecurity Is Nothing Then
                            SyncLock SSNR_Lock
                                ' The count is read outside the lock, but the dequeue is locked
                                ' because SecuritySendNonceReport can enqueue at the same moment.
                                NodeID = SSNR_Queue.Dequeue()
                            End SyncLock
                            Dim NonceOut() As Byte = gZWSecurity.MakeInternalNonce(NodeID)
                            spec_NonceReport = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceReportFrame(NonceOut)
                            ' No reply is awaited; the null buffer only satisfies the ByRef
                            ' parameter.
                            Me.SendRawBytesLocal(null, NodeID, spec_NonceReport, spec_NonceReport.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                        End If
                    End If
                End If
                Thread.Sleep(10)
                Application.DoEvents()
                ' Rechecking the count catches items enqueued during the send, so they are not
                ' delayed by a 5-second wait.
                If SSNR_Queue.Count > 0 Then
                    'raced, do again
                Else
                    SSNR_AutoResetEvent.WaitOne(5000, False)
                End If
            End While
        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            WriteMon("Error", "Exception in Z-Wave Security Nonce Thread: " & ex.Message, "")
        End Try
    End Sub

#End Region

#Region "SECURITY SCHEME GET"
    ''' <summary>
    ''' Sends a security scheme get with scheme mask 0 and checks for a report with class &amp;H98
    ''' and command 5. Because SchReq is 0, (sch And 0) = 0 always holds, so any such report of at
    ''' least 3 bytes returns True; for example, {&amp;H98, 5, &amp;H00} returns True. Invalid
    ''' nodes, failed sends, exceptions and short or mismatched replies return False.
    ''' </summary>
    Public Function Get_SECURITY_SCHEME_Real(ByVal NodeID As Integer, Optional ByVal no_queue As Boolean = False) As Boolean
        If ZW_Constants.InvalidNode(NodeID) Then Return False
        If NodeExists(NodeID) = False Then Return False
        Dim b As Byte() = Nothing
        Dim sch As Byte
        Dim SchReq As Byte = &H0
        Dim spec_frame As Byte() = Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeGetFrame(SchReq)
        Try
            If no_queue = True Then
                If Me.SendRawBytesLocal(b, NodeID, spec_frame, spec_frame.Length, True, &H98, New Byte() {5}, ZWSecureTrans.Undefined) = False Then Return False
            Else
                b = Me.SendRawBytes(NodeID, spec_frame, spec_frame.Length, True, &H98, New Byte() {5}, ZWSecureTrans.Undefined)
            End If
            If b Is Nothing Then Return False
        Catch ex As Exception
            Return False
        End Try
        If b.Length < 3 Then Return False
        If b(0) <> &H98 Then Return False
        If b(1) <> 5 Then Return False
        sch = b(2)
        If (sch And SchReq) = SchReq Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "SWITCH"
    ''' <summary>
    ''' Reads a binary (&amp;H25) or multilevel (&amp;H26) switch report; BinaryTrue selects which.
    ''' Instance &gt; 0 routes the frame through Command_Multi for that endpoint. Otherwise noqueue,
    ''' which defaults to True here unlike the other methods, chooses between SendRawBytesLocal and
    ''' SendRawBytes. With DoNotWait the frame is sent and Nothing is returned.
    ''' </summary>
    Public Function Get_Switch_Real(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, ByVal BinaryTrue As Boolean, Optional ByVal Instance As Integer = -1, Optional ByVal noqueue As Boolean = True) As Byte()
        Dim ret As Byte() = Nothing
        Dim frame As Byte()
        Dim expected As Byte
        Try
            If BinaryTrue = True Then
                frame = Zensys.ZWave.FrameGenerator.Zw_SwitchBinaryGetFrame()
                expected = &H25 'SWITCH_BINARY_REPORT = 0x03
            Else
                frame = Zensys.ZWave.FrameGenerator.Zw_SwitchMultilevelGetFrame()
                expected = &H26 'SWITCH_MULTILEVEL_REPORT = 0x03
            End If
            If Instance > 0 Then
                If BinaryTrue = True Then
                    ' IIf returns Object, and Option Strict Off converts it to the Boolean wait
                    ' flag.
                    ret = Command_Multi(NodeID, Instance, frame, IIf(eWait = eWaitOrNot.Wait, True, False), &H25, New Byte() {3}, noqueue)
                Else
                    ret = Command_Multi(NodeID, Instance, frame, IIf(eWait = eWaitOrNot.Wait, True, False), &H26, New Byte() {3}, noqueue)
                End If
            Else
                If BinaryTrue = True Then
                    If noqueue = True Then
                        If Me.SendRawBytesLocal(ret, NodeID, frame, frame.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H25, New Byte() {3}, ZWSecureTrans.Undefined) = False Then
                            Return Nothing
                        End If
                    Else
                        ret = Me.SendRawBytes(NodeID, frame, frame.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H25, New Byte() {3}, ZWSecureTrans.Undefined)
                    End If
                Else
                    If noqueue = True Then
                        If Me.SendRawBytesLocal(ret, NodeID, frame, frame.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H26, New Byte() {3}, ZWSecureTrans.Undefined) = False Then
                            Return Nothing
                        End If
                    Else
                        ret = Me.SendRawBytes(NodeID, frame, frame.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H26, New Byte() {3}, ZWSecureTrans.Undefined)
                    End If

                End If

            End If
            If eWait = eWaitOrNot.DoNotWait Then Return Nothing
            If ret Is Nothing Then Return Nothing
            If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) Then
                Global_Utils.fDEBUG_ZW("GET_SWITCH_REAL for node " & NodeID.ToString & " received: " & ZwaveAPI.Debug_Frame(ret))
            End If
            If ret.Length < 3 Then Return Nothing
            ' Only the class byte at index 0 is compared here; the report command is passed to the
            ' sender as the expected bytes {3}.
            If ret(0) <> expected Then Return Nothing
            Return ret
        Catch ex As Exception
            ' After an exception the method returns ret as it stood, which may still hold a reply
            ' received before the error.
            Global_Utils.WriteMon("Warning", "Z-Wave GetSwitchLevel: " & ex.Message, "")
        End Try
        Return ret
    End Function

#End Region


End Class
