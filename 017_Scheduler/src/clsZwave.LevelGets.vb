' Reads device state over Z-Wave and runs a background worker that applies queued level changes.
' The read helpers build a request frame and send it one of three ways: through Command_Multi when
' an instance above zero is given, through SendRawBytesLocal when noqueue is set, or through
' SendRawBytes otherwise. Set_New_Level_Enqueue adds a SetLevelData item to SetLevelQ, makes sure
' the worker thread exists, then sets Set_New_Level_MRE. Set_New_Level_Proc drains the queue into
' Set_New_Level_Real and holds off while Replicating or SyncingNodes is set. GetAllLevels_Check
' keeps one timestamp per node and limits how often a node is polled.
#Const ZWAVE = True
#Const TRACETOFILE = False

Imports Zensys.ZWave.Devices
Imports Zensys.ZWave
Imports Zensys.ZWave.ColorSwitch
Imports Zensys.ZWave.CommandClasses
Imports Scheduler.Classes
Imports System.Text
Imports System.Threading
Imports System.Reflection
Imports System.Net.Sockets

Partial Public Class clsZwave
    Inherits MarshalByRefObject
#If ZWAVE Then
    ' Const MAX_NODES_IN_GROUP As Integer = 64  ' declared in clsZwave.SwitchAllAlarm.vb

#Region "Module Variables"

#Region "DECLARATIONS BASIC"

    ' Const SWITCHED_ON_FULL As Integer = 99  ' declared in clsZwave.vb

#End Region

    ' Friend SyncingNodes As Boolean  ' declared in clsZwave.vb
    ' Public Replicating As Boolean  ' declared in clsZwave.vb

#Region "SET_NEW_LEVEL"

    ' Dim Set_New_Level_MRE As ManualResetEvent  ' declared in clsZwave.vb
    ' Dim Set_New_Level_Thread As Thread  ' declared in clsZwave.vb
    ' Dim SetLevelQ As Queue  ' declared in clsZwave.vb

#End Region

#End Region

    ' Dim GetAllLevels_Check() As Date  ' declared in clsZwave.vb

    Friend Function Get_BasicWindow_Real(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, Optional ByVal Instance As Integer = -1, Optional ByVal noqueue As Boolean = True) As Byte()
        ' Two-byte request frame. The reply is expected under the same first byte &H20 with
        ' CmdID_BASIC_REPORT.
        Dim Frame(1) As Byte
        Dim Buf() As Byte = Nothing
        ' Added check for instance. If present, call multiinstance function
        Frame(0) = &H20
        Frame(1) = &H2
        ' Any instance above zero goes through the multi-instance path. The default of -1, and 0,
        ' both address the node itself.
        If Instance > 0 Then
            Buf = Command_Multi(NodeID, Instance, Frame, eWait = eWaitOrNot.Wait, &H20, New Byte() {CmdID_BASIC_REPORT}, noqueue)
        Else
            If noqueue Then
                ' The Boolean result is ignored here. Buf is returned afterwards, so the local
                ' path is relied on to fill it through its first argument.
                SendRawBytesLocal(Buf, NodeID, Frame, Frame.Length, eWait = eWaitOrNot.Wait, &H20, New Byte() {CmdID_BASIC_REPORT}, ZWSecureTrans.Undefined)
            Else
                Buf = SendRawBytes(NodeID, Frame, Frame.Length, eWait = eWaitOrNot.Wait, &H20, New Byte() {CmdID_BASIC_REPORT}, ZWSecureTrans.Undefined)
            End If
        End If
        ' The raw reply is returned without parsing. It is Nothing when nothing came back or the
        ' call did not wait.
        Return Buf
    End Function

    ''' <summary>
    ''' Returns the reported level, 0 to 255, taken from the third reply byte. Any failure returns
    ''' -1 rather than raising.
    ''' </summary>
    Public Function Get_Basic_Level_Real(ByVal nodeid As Integer, ByVal eWait As eWaitOrNot, Optional ByVal noqueue As Boolean = True, Optional ByVal SendType As ZWSecureTrans = ZWSecureTrans.Undefined) As Integer
        Dim Frame() As Byte
        Dim Buf() As Byte = Nothing
        Try
            Frame = FrameGenerator.Zw_BasicGetFrame

            If noqueue Then
                ' When the local send reports failure, the reply is never inspected.
                If Not SendRawBytesLocal(Buf, nodeid, Frame, Frame.Length, eWait = eWaitOrNot.Wait, &H20, New Byte() {CmdID_BASIC_REPORT}, SendType) Then
                    Return -1
                End If
            Else
                Buf = SendRawBytes(nodeid, Frame, Frame.Length, eWait = eWaitOrNot.Wait, &H20, New Byte() {CmdID_BASIC_REPORT}, SendType)
            End If


            ' A call that does not wait has no reply to read, so it always gives -1 even when the
            ' send succeeded.
            If eWait = eWaitOrNot.DoNotWait Then Return -1
            If Buf Is Nothing Then Return -1
            If Buf.Length < 3 Then Return -1
            ' Both header bytes must match before the level is trusted. For example, a reply of
            ' &H20 &H3 &H63 returns 99, while &H20 &H2 &H63 returns -1.
            If Buf(0) = &H20 And Buf(1) = &H3 Then
                Return Buf(2)
            Else
                Return -1
            End If
        Catch ex As Exception
            WriteMon("Warning", "Z-Wave Get_Basic_Level: " & ex.Message)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Same routing as Get_BasicWindow_Real, but with the lock get frame and Lock_Report as the
    ''' expected reply. The raw reply goes back to the caller.
    ''' </summary>
    Friend Function Get_Lock_Real(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, Optional ByVal Instance As Integer = -1, Optional ByVal noqueue As Boolean = True) As Byte()
        Dim Frame() As Byte
        Dim Buf() As Byte = Nothing
        Frame = FrameGenerator.Zw_LockGetFrame
        If Instance > 0 Then
            Buf = Command_Multi(NodeID, Instance, Frame, eWait = eWaitOrNot.Wait, CmdClassID_LOCK, New Byte() {Lock_Report}, noqueue)
        Else
            If noqueue Then
                SendRawBytesLocal(Buf, NodeID, Frame, Frame.Length, eWait = eWaitOrNot.Wait, CmdClassID_LOCK, New Byte() {Lock_Report}, ZWSecureTrans.Undefined)
            Else
                Buf = SendRawBytes(NodeID, Frame, Frame.Length, eWait = eWaitOrNot.Wait, CmdClassID_LOCK, New Byte() {Lock_Report}, ZWSecureTrans.Undefined)
            End If
        End If

        Return Buf
    End Function

    ''' <summary>
    ''' Door-lock operation query. Routing and the raw return are the same as in the lock read
    ''' above.
    ''' </summary>
    Friend Function Get_Door_Lock_Real(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, Optional ByVal Instance As Integer = -1, Optional ByVal noqueue As Boolean = True) As Byte()
        Dim Frame() As Byte
        Dim Buf() As Byte = Nothing
        Frame = FrameGenerator.Zw_DoorLockOperationGetFrame

        If Instance > 0 Then
            Buf = Command_Multi(NodeID, Instance, Frame, eWait = eWaitOrNot.Wait, CmdClassID_DOOR_LOCK, New Byte() {CmdID_DoorLockOperationReport}, noqueue)

        Else
            If noqueue Then
                SendRawBytesLocal(Buf, NodeID, Frame, Frame.Length, eWait = eWaitOrNot.Wait, CmdClassID_DOOR_LOCK, New Byte() {CmdID_DoorLockOperationReport}, ZWSecureTrans.Undefined)
            Else
                Buf = SendRawBytes(NodeID, Frame, Frame.Length, eWait = eWaitOrNot.Wait, CmdClassID_DOOR_LOCK, New Byte() {CmdID_DoorLockOperationReport}, ZWSecureTrans.Undefined)
            End If
        End If
        Return Buf
    End Function

    ''' <summary>
    ''' Works from a device object instead of a node ID. A child device is resolved to its parent's
    ''' node first. Unlike the other reads, this always waits and defaults to the queued path.
    ''' </summary>
    Friend Function Get_User_Code_Count_Real(ByRef dv As DeviceClass, Optional ByVal Instance As Integer = -1, Optional ByVal noqueue As Boolean = False) As Integer
        Dim Buf() As Byte
        Dim Frame() As Byte
        Dim nodeid As Integer = 0
        Dim Parent As DeviceClass

        Parent = Nothing

        If dv Is Nothing Then
            Return -1
        End If
        ' A child device has no usable node of its own, so the parent's zwave_nodeid is used.
        If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
            Try
                ' A failed parent lookup is treated like a missing parent. nodeid stays 0 and the
                ' InvalidNode check below rejects it.
                Parent = Get_ZWave_Parent(dv)
            Catch ex As Exception
                Parent = Nothing
            End Try

            If Parent IsNot Nothing Then
                nodeid = Parent.zwave_nodeid
            End If
        Else
            nodeid = dv.zwave_nodeid
        End If

        If ZW_Constants.InvalidNode(nodeid) Then
            If (Global.Scheduler.Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("Get_User_Code_Count could not determine the ZWave Node ID for " & DeviceName(dv))
            End If
            Return -1
        End If

        Buf = Nothing
        Frame = FrameGenerator.Zw_UsersNumberGetFrame
        If Instance > 0 Then
            ' SWITCHED_ON_FULL and &H5S are passed as the expected reply header. The same pair is
            ' checked on the result below.
            Buf = Command_Multi(nodeid, Instance, Frame, True, SWITCHED_ON_FULL, New Byte() {&H5S}, noqueue)
        Else
            If noqueue Then
                If Not SendRawBytesLocal(Buf, nodeid, Frame, Frame.Length, True, SWITCHED_ON_FULL, New Byte() {&H5S}, ZWSecureTrans.Undefined) Then
                    Return -1
                End If
            Else
                Buf = SendRawBytes(nodeid, Frame, Frame.Length, True, SWITCHED_ON_FULL, New Byte() {&H5S}, ZWSecureTrans.Undefined)
            End If
        End If

        If Buf Is Nothing Then
            Return -1
        ElseIf Buf.Length = 5 And System.Text.Encoding.Default.GetString(Buf) = "ERROR" Then
            Return -1
        End If

        ' A valid reply needs at least three bytes, the two header bytes plus the count. The count
        ' is a single byte, 0 to 255.
        If Buf.Length > 2 Then
            If Buf(0) = SWITCHED_ON_FULL And Buf(1) = &H5S Then
                Return Buf(2)
            End If
        End If
        Return -1
    End Function

#Region "SET_NEW_LEVEL"

    ''' <summary>
    ''' Worker loop behind Set_New_Level_Enqueue. It runs until it is aborted or any exception
    ''' escapes, and then the thread ends. Set_New_Level_ThreadCheck starts a new one on the next
    ''' enqueue because IsAlive is then False.
    ''' </summary>
    Private Sub Set_New_Level_Proc()
        If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SET_NEW_LEVEL Thread Proc STARTING")

        Try
            While True
                If SetLevelQ.Count > 0 Then
                    ' Queued changes are held back while replication or node syncing is running.
                    ' The flags are polled every 100 ms, and the item is only dequeued after both
                    ' clear.
                    If Replicating Or SyncingNodes Then
                        Do
                            Thread.Sleep(100)
                            Application.DoEvents()
                        Loop While Replicating Or SyncingNodes
                    End If
                    Dim CCtoSet As SetLevelData = CType(SetLevelQ.Dequeue(), SetLevelData)
                    ' Nothing entries are dropped silently.
                    If Not CCtoSet Is Nothing Then
                        If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SET_NEW_LEVEL Thread Proc is handling item: " & IIf(CCtoSet.dv IsNot Nothing, DeviceName(CCtoSet.dv), "(Unknown Device)") & ", CCType=" & CCtoSet.ccType.ToString() & ", Level=" & CCtoSet.level.ToString())
                        ' Each item is handled in turn, so a slow device delays every change
                        ' queued after it.
                        Set_New_Level_Real(CCtoSet, True, False)
                    End If
                Else
                    ' The worker sleeps here until Set_New_Level_Enqueue sets the event. The queue is
                    ' looked at again after the reset, so an item queued just before it is not left waiting.
                    Set_New_Level_MRE.Reset()
                    If SetLevelQ.Count = 0 Then Set_New_Level_MRE.WaitOne()
                End If
            End While
        Catch ex As ThreadAbortException
            If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SET_NEW_LEVEL Thread Proc STOPPING due to the thread being aborted.")
        Catch ex As Exception
            If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SET_NEW_LEVEL Thread Proc STOPPING due to exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Lazily creates the wake event and a worker thread. A thread is started only when none exists
    ''' or the old one has died, so at most one live worker is started from here.
    ''' </summary>
    Private Sub Set_New_Level_ThreadCheck()
        Dim StartNewThread As Boolean = False

        If Set_New_Level_Thread Is Nothing Then
            StartNewThread = True
        ElseIf Not Set_New_Level_Thread.IsAlive Then
            StartNewThread = True
        End If

        ' The event must exist before Set_New_Level_Enqueue calls Set on it. It is created before
        ' any thread is started.
        If Set_New_Level_MRE Is Nothing Then
            Set_New_Level_MRE = New ManualResetEvent(False)
        End If

        If StartNewThread Then
            Set_New_Level_Thread = New Thread(AddressOf Set_New_Level_Proc)
            Set_New_Level_Thread.Name = "ZWave_SetLevel"
            Set_New_Level_Thread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Level and commit are copied into SetLevelData at enqueue time. Changes the caller makes to
    ''' them afterwards do not reach the worker.
    ''' </summary>
    Friend Sub Set_New_Level_Enqueue(ByRef dv As DeviceClass, ByRef Level As Integer _
                                        , ByVal ccType As Types, ByVal Frame() As Byte, ByRef commit As Boolean, Optional ByVal Instance As Integer = -1 _
                                        , Optional ByVal ScaleText As String = "", Optional ByVal SensorType As Integer = -1, Optional ByVal DeviceSetBravoBex As Boolean = False)

        Dim NewLevel As New SetLevelData
        NewLevel.dv = dv
        NewLevel.level = Level
        NewLevel.commit = commit
        NewLevel.Frame = Frame
        NewLevel.ccType = ccType
        NewLevel.Instance = Instance
        NewLevel.ScaleText = ScaleText
        NewLevel.SensorType = SensorType
        NewLevel.DeviceSetBravoBex = DeviceSetBravoBex

        ' The item is queued before the worker is checked and signalled, so the worker finds it
        ' once it wakes.
        SetLevelQ.Enqueue(NewLevel)
        ' Failures while starting or signalling are swallowed. The item stays queued and is picked
        ' up on a later enqueue that does start the worker.
        Try
            Set_New_Level_ThreadCheck()
            Set_New_Level_MRE.Set()
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Rate limit for full level polls. Returns True only when more than 9 seconds have passed
    ''' since this node's previous call.
    ''' </summary>
    Private Function GetAllLevels_CheckOK(ByVal NodeID As Integer) As Boolean
        If ZW_Constants.InvalidNode(NodeID) Then Return False
        Dim LastCheck As Date = GetAllLevels_Check(NodeID)
        ' The stamp is updated even when the call returns False. Calls every 5 seconds therefore
        ' keep returning False, because each one is only 5 seconds after the last.
        GetAllLevels_Check(NodeID) = Now

        Try
            Dim diff As TimeSpan = Now.Subtract(LastCheck)
            ' A node never stamped holds the default Date, so its difference is huge and the first
            ' call returns True. A stamp exactly 9 seconds old still returns False.
            If diff.TotalSeconds > 9 Then Return True
        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Plain substring test. An empty or Nothing value on either side gives False instead of an
    ''' exception. Values is never modified, despite being ByRef.
    ''' </summary>
    Private Function CheckValueStatus(CheckFor As String, ByRef Values As String) As Boolean
        If String.IsNullOrEmpty(CheckFor) Then Return False
        If String.IsNullOrEmpty(Values) Then Return False
        If Values.Contains(CheckFor) Then Return True
        Return False
    End Function
#End If
End Class
