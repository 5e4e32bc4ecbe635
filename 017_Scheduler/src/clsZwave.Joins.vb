Option Strict Off
Option Explicit On

Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Scheduler.Classes
Imports ZWave_Utils

' Members of clsZwave that its pieces and the web pages call and that no piece declares: the
' command ids and class ids the pieces read by short names, and the queued/real functions below.

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Names the pieces read"
    ' Alarm (clsZwave.SwitchAllAlarm.vb)
    Private Const COMMAND_CLASS_ALARM As Byte = &H71
    Private Const ALARM_GET As Byte = ZW_Constants.ZW_CLASS_ALARM.ALARM_GET
    Private Const ALARM_REPORT As Byte = ZW_Constants.ZW_CLASS_ALARM.ALARM_REPORT
    Private Const ALARM_SET As Byte = ZW_Constants.ZW_CLASS_ALARM.ALARM_SET_V2

    ' Basic, lock and door lock reports (clsZwave.LevelGets.vb)
    Private Const CmdID_BASIC_REPORT As Byte = ZW_Constants.ZW_CLASS_BASIC.BASIC_REPORT
    Private Const CmdClassID_LOCK As Byte = &H76
    Private Const Lock_Report As Byte = ZW_Constants.ZW_CLASS_LOCK.LOCK_REPORT
    Private Const CmdClassID_DOOR_LOCK As Byte = &H62
    Private Const CmdID_DoorLockOperationReport As Byte = &H3

    ' Value/status separators of the old values string (clsZwave.SendRaw.vb)
    Private ReadOnly v1s As String = Chr(1)
    Private ReadOnly v2s As String = Chr(2)

    ' Device status values (UpdateValueStatusArray / GetDeviceStatus): 2 on, 3 off, 17 unknown.
    Private Const HSSTATUS_ON As Integer = 2
    Private Const HSSTATUS_OFF As Integer = 3

    Private Enum DeviceStates As Integer
        [On] = HSSTATUS_ON
        Off = HSSTATUS_OFF
    End Enum

    ''' <summary>
    ''' The status a device gets when a command to it could not be sent (clsZwave.SendToNodes.vb): unknown.
    ''' </summary>
    Private Enum zwsafeValueEnum As Integer
        zwsenderr = 17
    End Enum

    ''' <summary>
    ''' Command classes read by short names (clsZwave.MultiInstance.vb).
    ''' </summary>
    Private Enum ZWCCs As Byte
        SENSOR_BINARY = &H30
        BASICWINDOW = &H50
        MULTI_INSTANCE = &H60
        SCREENMD = &H92
    End Enum

    Private Enum MULTI_INSTANCE_CMD As Byte
        MULTI_INSTANCE_CMD_ENCAP = &H6
    End Enum

    ''' <summary>
    ''' Configuration class commands (clsZwave.Configuration.vb).
    ''' </summary>
    Private Enum ConfigParameters As Byte
        CONFIGURATION_REPORT = &H6
    End Enum

    ''' <summary>
    ''' Device MISC bits read by clsZwave.AssociationInfo.vb: association groups are asked of a node's root device
    ''' (the Z-Wave device bit, 4096), not of its child devices.
    ''' </summary>
    Private Enum EnumMisc As Integer
        Allow_AssociationReportsGet = &H1000
    End Enum

    ''' <summary>
    ''' The command codes ExecNow_ZWave receives (the X10 function codes the core uses for every
    ''' device, device_command_value): 0 all units off, 1 all lights on, 2 on, 3 off, 4 dim, 5
    ''' bright, 6 all lights off, 7 extended code, 19 value set.
    ''' </summary>
    Private Enum X10 As Integer
        ALL_UNITS_OFF = 0
        ALL_LIGHTS_ON = 1
        TURN_ON = 2
        TURN_OFF = 3
        [DIM] = 4
        BRIGHT = 5
        ALL_LIGHTS_OFF = 6
        EXTENDED_CODE = 7
        VALUE_SET = 19
    End Enum
#End Region

#Region "Waits"
    ''' <summary>
    ''' The pieces' Application.DoEvents() in their waits (see ZWave_DoEvents).
    ''' </summary>
    Private NotInheritable Class Application
        Friend Shared Sub DoEvents()
            ZWave_DoEvents()
        End Sub
    End Class
#End Region

#Region "House/unit codes"
    ''' <summary>
    ''' A house code as the device codes hold it: one upper-case letter ("a" gives "A").
    ''' </summary>
    Private Shared Function x10c_hc(ByVal housecode As String) As String
        If housecode Is Nothing Then Return ""
        Return housecode.Trim.ToUpper
    End Function

    ''' <summary>
    ''' A unit code as the device codes hold it: the number without spaces (" 12" gives "12").
    ''' </summary>
    Private Shared Function x10c_dc(ByVal devicecode As String) As String
        If devicecode Is Nothing Then Return ""
        Return devicecode.Trim
    End Function

    ''' <summary>
    ''' The device whose code is house code and unit code ("Q" and "12" find the device "Q12").
    ''' </summary>
    Private Shared Function Getx10codesDV(ByVal housecode As String, ByVal devicecode As String) As DeviceClass
        Return GetDeviceByCode(housecode & devicecode)
    End Function
#End Region

#Region "Interface start"
    ''' <summary>
    ''' Reads the interface settings (section Settings of the configuration, under the names of the
    ''' globals they fill): the interface type name ("None", "Ethernet", "COM Port" ...), the IP
    ''' address and TCP port of an Ethernet interface and the COM port number. An interface type
    ''' left empty counts as "None".
    ''' </summary>
    Private Sub Load_ZWave_Interface_Settings()
        gSelectedZwaveInterface = GetConfigSetting("AutoHome", "Settings", "gSelectedZwaveInterface", "None").Trim
        If String.IsNullOrEmpty(gSelectedZwaveInterface) Then gSelectedZwaveInterface = "None"
        gZwaveIPAddress = GetConfigSetting("AutoHome", "Settings", "gZwaveIPAddress", gZwaveIPAddress).Trim
        gZwaveEthernetPort = CInt(Val(GetConfigSetting("AutoHome", "Settings", "gZwaveEthernetPort", gZwaveEthernetPort.ToString)))
        gZwaveComPort = CInt(Val(GetConfigSetting("AutoHome", "Settings", "gZwaveComPort", gZwaveComPort.ToString)))
    End Sub

    ''' <summary>
    ''' After an interface has read its node list, hands it the command classes saved with the
    ''' devices, so a node the program already knows need not be asked for its node information
    ''' again. Only root devices (MISC 4096) of nodes the interface reports carry the node's classes.
    ''' </summary>
    Private Sub Populate_ZWave_Classes()
        Dim DEnum As clsDeviceEnumeration = Nothing
        Dim dv As DeviceClass
        Dim count As Integer = 0
        Try
            DEnum = DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, "")
            If DEnum Is Nothing Then Exit Sub
            Do While Not DEnum.Finished
                dv = DEnum.GetNext
                If dv Is Nothing Then Continue Do
                If (dv.misc And dvMISC.ZWAVE) = 0 Then Continue Do
                If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Continue Do
                If Not dv.ZWave_Classes_Present Then Continue Do
                Dim ZI As ZwaveAPI = GetInterfaceZWAPI(dv.zwave_nodeid)
                If ZI Is Nothing OrElse ZI.ZWNodes Is Nothing Then Continue Do
                Dim ni As ZwaveAPI.NodeInfo = ZI.ZWNodes(dv.zwave_nodeid)
                If ni Is Nothing OrElse Not ni.Exists Then Continue Do
                If ni.HaveClassInfo Then Continue Do
                ni.ClassesSupported = dv.ZWave_Class_Array
                ni.HaveClassInfo = True
                If dv.ZWave_Secure_Classes_Present AndAlso Not ni.HaveSecureClassInfo Then
                    ni.ClassesSupportedSecure = dv.ZWave_Class_Array_Secure
                    ni.HaveSecureClassInfo = True
                End If
                count += 1
            Loop
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Populate_ZWave_Classes: class information of " & count.ToString & " node(s) taken from the devices.")
        Catch ex As Exception
            WriteMon("Z-Wave Warning", "Could not load the command classes of the Z-Wave devices: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' At start, once the interface has read its node list: when a node of the controller (other
    ''' than the controller itself) has no device yet, the node sync (ZWave_Devices.SyncNodes_Start)
    ''' runs on its own thread and creates the missing devices and their child devices, then starts
    ''' the thermostat functions when a thermostat is among them.
    ''' </summary>
    Private Sub SyncNodes_AtStart()
        Try
            If Not gZwaveInitialized OrElse zwave1 Is Nothing OrElse SyncingNodes Then Exit Sub
            Dim list As String = zwave1.GetNodeList
            If String.IsNullOrEmpty(list) Then Exit Sub
            Dim missing As Boolean = False
            For Each entry As String In Split(list, ";")
                Dim node As Integer = CInt(Val(Split(entry, ",")(0)))
                If ZW_Constants.InvalidNode(node) OrElse node = zwave1.NodeID Then Continue For
                If Find_First_Device_Using_ZWave_NodeID(node) Is Nothing Then
                    missing = True
                    Exit For
                End If
            Next
            If Not missing Then Exit Sub
            WriteMon("Z-Wave", "Z-Wave nodes without a device were found - synchronizing the nodes with the device list.", "")
            Dim t As New Thread(Sub() SyncNodes_Start(False, Nothing, False))
            t.Name = "(System)_Z-Wave node sync"
            t.IsBackground = True
            t.CurrentCulture = HSCulture
            t.Start()
        Catch ex As Exception
            WriteMon("Z-Wave Warning", "Could not start the Z-Wave node sync: " & ex.Message, "")
        End Try
    End Sub
#End Region

#Region "Node tests"
    ''' <summary>
    ''' The node of a device: its own, or for a child device (no node of its own) its parent's.
    ''' </summary>
    Private Function NodeOfDevice(ByVal dv As DeviceClass) As Integer
        If dv Is Nothing Then Return 0
        If ZW_Constants.ValidNode(dv.zwave_nodeid) Then Return dv.zwave_nodeid
        Try
            Dim p As DeviceClass = Get_ZWave_Parent(dv)
            If p IsNot Nothing Then Return p.zwave_nodeid
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' True when the node is always reachable (listening, or woken by a beam), so it can be asked
    ''' for its state at any time.
    ''' </summary>
    Public Function IsListener(ByVal NodeID As Integer) As Boolean
        If ZW_Constants.InvalidNode(NodeID) Then Return False
        Dim ZI As ZwaveAPI = GetInterfaceZWAPI(NodeID)
        If ZI Is Nothing Then ZI = zwave1
        If ZI Is Nothing OrElse ZI.ZWNodes Is Nothing OrElse ZI.ZWNodes(NodeID) Is Nothing Then Return False
        Return ZI.IsListening(NodeID)
    End Function

    Public Function IsListener(ByVal dv As DeviceClass) As Boolean
        Return IsListener(NodeOfDevice(dv))
    End Function

    ''' <summary>
    ''' True when the device's node can be polled: a listening node that is not a controller.
    ''' </summary>
    Public Function IsPollable(ByVal dv As DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        Dim node As Integer = NodeOfDevice(dv)
        If ZW_Constants.InvalidNode(node) Then Return False
        Select Case dv.zwave_nodetype
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER, ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER
                Return False
        End Select
        Return IsListener(node)
    End Function

    ''' <summary>
    ''' True for the root device of a node (the device that holds the node, not a child device of
    ''' one of its command classes).
    ''' </summary>
    Public Function IsRoot(ByVal dv As DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then Return False
        If (dv.misc And dvMISC.ZWAVE) = 0 Then Return False
        Return ZW_Constants.ValidNode(dv.zwave_nodeid)
    End Function

    ''' <summary>
    ''' Three bytes of a wake-up report, most significant first, as seconds (00 0E 10 gives 3600).
    ''' </summary>
    Private Function Convert_WakeUp_Bytes(ByVal ByteArray() As Byte) As Integer
        If ByteArray Is Nothing OrElse ByteArray.Length < 3 Then Return 0
        Return (CInt(ByteArray(0)) << 16) + (CInt(ByteArray(1)) << 8) + CInt(ByteArray(2))
    End Function
#End Region

#Region "Queued level request"
    ''' <summary>
    ''' Queues a level request for the device (GET_NODE_LEVEL, handled by ExecThreadProc with
    ''' Request_Node_Level_Real, which also updates the device). With WaitForResponse the call waits
    ''' for the queue to handle it and returns the level; otherwise, or when it is not handled in
    ''' time, it returns -1.
    ''' </summary>
    Friend Function Request_Node_Level(ByRef dv As DeviceClass, ByVal WaitForResponse As Boolean) As Integer
        If dv Is Nothing Then Return -1
        If Not gZwaveInitialized Then Return -1
        Dim zq As New zwque_entry
        zq.command_type = command_type_values.GET_NODE_LEVEL
        zq.dv = dv
        zq.hc = dv.hc
        zq.dc = dv.dc
        zq.nodeid = NodeOfDevice(dv)
        zq.returned_level = -1
        zq.wait = WaitForResponse
        Try
            If (gDebug And 64) = 64 Then fDEBUG_ZW_THREAD("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zq.command_type.ToString & " command from Request_Node_Level for node " & zq.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
        Catch ex As Exception
        End Try
        zwCmdQ.Enqueue(zq)
        If Not WaitForResponse Then Return -1
        Dim sw As Stopwatch = Stopwatch.StartNew
        While Not zq.completed
            Thread.Sleep(50)
            If sw.ElapsedMilliseconds > Response_Wait * 5 Then Return -1
        End While
        Return zq.returned_level
    End Function
#End Region

#Region "Set commands to a node list"
    ''' <summary>
    ''' Notification (alarm v2) set: enables (Level 255) or disables (0) the reports of one
    ''' notification type on the nodes of NodeList ("5,9,12").
    ''' </summary>
    Friend Function Set_Alarm_Real(ByVal AlarmType As Byte, ByVal Level As Integer, ByVal NodeList As String, ByVal NoQueue As Boolean) As Integer
        Dim Frame() As Byte = {COMMAND_CLASS_ALARM, ALARM_SET, AlarmType, CByte(IIf(Level > 0, SWITCHED_ON, 0))}
        Return Send_To_NodeList(NodeList, Frame, NoQueue, True)
    End Function

    ''' <summary>
    ''' Basic window covering: starts the cover moving; bit &amp;H40 of Level gives the direction
    ''' (set: close, clear: open).
    ''' </summary>
    Friend Function Set_BasicWindow_Real(ByVal Level As Integer, ByVal NodeList As String, ByVal NoQueue As Boolean) As Integer
        Dim Frame() As Byte = {ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_BASIC_WINDOW_COVERING, ZW_Constants.ZW_CLASS_WINDOW_COVERING.BASIC_WINDOW_COVERING_START_LEVEL_CHANGE, CByte(Level And &H40)}
        Return Send_To_NodeList(NodeList, Frame, NoQueue, True)
    End Function

    ''' <summary>
    ''' Lock class set: a level above 0 locks, 0 unlocks.
    ''' </summary>
    Friend Function Set_Lock_Real(ByVal Level As Integer, ByVal NodeList As String, ByVal NoQueue As Boolean) As Integer
        Dim Frame() As Byte = {CmdClassID_LOCK, ZW_Constants.ZW_CLASS_LOCK.LOCK_SET, CByte(IIf(Level > 0, ZW_Constants.ZW_CLASS_LOCK.LOCK_ON, ZW_Constants.ZW_CLASS_LOCK.LOCK_OFF))}
        Return Send_To_NodeList(NodeList, Frame, NoQueue, True)
    End Function

    ''' <summary>
    ''' Door lock operation set: a level above 0 secures the door, 0 unsecures it.
    ''' </summary>
    Friend Function Set_Door_Lock_Real(ByVal Level As Integer, ByVal NodeList As String, ByVal NoQueue As Boolean) As Integer
        Dim Frame() As Byte = {CmdClassID_DOOR_LOCK, &H1, CByte(IIf(Level > 0, ZW_Constants.ZW_DOOR_LOCK_MODE.Door_LOCKED, ZW_Constants.ZW_DOOR_LOCK_MODE.Door_UNLOCKED))}
        Return Send_To_NodeList(NodeList, Frame, NoQueue, True)
    End Function

    ''' <summary>
    ''' Scene activation set: the nodes of NodeList go to the level each holds for SceneID, over
    ''' Duration (the dimming duration byte; 255 is the device default).
    ''' </summary>
    Public Function Set_Scene_Activate(ByVal NodeList As String, ByVal SceneID As Integer, ByVal Duration As Integer, ByVal NoQueue As Boolean) As Integer
        If SceneID < 1 Or SceneID > 255 Then Return -1
        If Duration < 0 Or Duration > 255 Then Duration = 255
        Dim Frame() As Byte = {ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_SCENE_ACTIVATION, &H1, CByte(SceneID), CByte(Duration)}
        Return Send_To_NodeList(NodeList, Frame, NoQueue, True)
    End Function
#End Region

#Region "Raw sends without a reply"
    ''' <summary>
    ''' Sends a frame to a node now (on the command thread) without waiting for a report.
    ''' </summary>
    Friend Function SendRawBytesLocal(ByRef Results() As Byte, ByVal nodeid As Integer, ByVal byteData() As Byte, ByVal Length As Integer) As Boolean
        Return SendRawBytesLocal(Results, nodeid, byteData, Length, False, 0, Nothing, ZWSecureTrans.Undefined)
    End Function

    ''' <summary>
    ''' Queues a frame for a node without waiting for a report.
    ''' </summary>
    Public Function SendRawBytes(ByVal nodeid As Integer, ByVal byteData() As Byte, ByVal Length As Integer) As Byte()
        Return SendRawBytes(nodeid, byteData, Length, False, 0, Nothing, ZWSecureTrans.Undefined)
    End Function
#End Region

#Region "User codes and meter reset"
    ''' <summary>
    ''' Reads one user code slot of a lock. Returns the user code report as received (class,
    ''' command, slot, status, code bytes), the text "ERROR" as bytes when the node answered with an
    ''' error, or Nothing when nothing came back.
    ''' </summary>
    Public Function Get_User_Code_Real(ByVal dv As DeviceClass, ByVal UserID As Byte, ByVal noqueue As Boolean) As Byte()
        Dim node As Integer = NodeOfDevice(dv)
        If ZW_Constants.InvalidNode(node) Then Return Nothing
        Dim Frame() As Byte = {ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_USER_CODE, ZW_Constants.ZW_CLASS_USER_CODE.USER_CODE_GET, UserID}
        Dim Buf() As Byte = Nothing
        If noqueue Then
            If Not SendRawBytesLocal(Buf, node, Frame, Frame.Length, True, ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_USER_CODE, New Byte() {ZW_Constants.ZW_CLASS_USER_CODE.USER_CODE_REPORT, UserID}, ZWSecureTrans.Undefined) Then Return Nothing
        Else
            Buf = SendRawBytes(node, Frame, Frame.Length, True, ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_USER_CODE, New Byte() {ZW_Constants.ZW_CLASS_USER_CODE.USER_CODE_REPORT, UserID}, ZWSecureTrans.Undefined)
        End If
        Return Buf
    End Function

    ''' <summary>
    ''' Writes one user code slot of a lock: Status OCCUPIED with the code digits, or AVAILABLE
    ''' (the code is then sent as four zero bytes) to clear the slot. False when the frame could not
    ''' be sent.
    ''' </summary>
    Public Function Set_User_Code_Real(ByVal nodeid As Integer, ByVal UserID As Byte, ByVal Status As ZW_Constants.USER_CODE_ID_STATUS, ByVal Code() As Byte, ByVal noqueue As Boolean) As Boolean
        If ZW_Constants.InvalidNode(nodeid) Then Return False
        If Code Is Nothing OrElse Code.Length = 0 Then Code = New Byte() {0, 0, 0, 0}
        Dim Frame(3 + Code.Length - 1) As Byte
        Frame(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_USER_CODE
        Frame(1) = ZW_Constants.ZW_CLASS_USER_CODE.USER_CODE_SET
        Frame(2) = UserID
        Frame(3) = CByte(Status)
        Array.Copy(Code, 0, Frame, 4, Code.Length)
        If noqueue Then
            Dim Buf() As Byte = Nothing
            Return SendRawBytesLocal(Buf, nodeid, Frame, Frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        End If
        SendRawBytes(nodeid, Frame, Frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        Return True
    End Function

    ''' <summary>
    ''' Meter reset: clears the accumulated values of a meter node (the root device of the node).
    ''' True when the command was sent.
    ''' </summary>
    Public Function Reset_Meter_Real(ByVal dv As DeviceClass, ByVal noqueue As Boolean) As Boolean
        Dim node As Integer = NodeOfDevice(dv)
        If ZW_Constants.InvalidNode(node) Then Return False
        Dim Frame() As Byte = {ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_METER, ZW_Constants.ZW_CLASS_METER.METER_RESET}
        If noqueue Then
            Dim Buf() As Byte = Nothing
            Return SendRawBytesLocal(Buf, node, Frame, Frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        End If
        SendRawBytes(node, Frame, Frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        Return True
    End Function
#End Region

End Class

Partial Module ZWave_Devices

    ''' <summary>
    ''' Lets the program's window handle its messages while Z-Wave code waits, when that code runs
    ''' on the window's thread. On any other thread (the Z-Wave receive, command, poll and sync
    ''' threads, a service without a window) there are no messages of its own to handle, and
    ''' pumping the window's messages from there is not safe (the X11 driver of Mono hangs when
    ''' several threads do it at once).
    ''' </summary>
    Friend Sub ZWave_DoEvents()
        Try
            Dim forms As System.Windows.Forms.FormCollection = System.Windows.Forms.Application.OpenForms
            If forms.Count = 0 Then Exit Sub
            If forms(0).InvokeRequired Then Exit Sub
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Manufacturer ids the lock handling compares against (clsZwave.GetSet.vb).
    ''' </summary>
    Friend Enum ePanelMFG_lookup As Integer
        Schlage = 59
    End Enum

    ''' <summary>
    ''' Makes dvChild a child device (feature) of dvParent: the parent lists the child among its
    ''' associated devices and becomes a root, the child lists only the parent and becomes a child
    ''' (Get_ZWave_Parent reads that one reference back).
    ''' </summary>
    Friend Sub Associate_Devices(ByRef dvParent As DeviceClass, ByRef dvChild As DeviceClass)
        If dvParent Is Nothing OrElse dvChild Is Nothing Then Exit Sub
        If dvParent.HSRef = dvChild.HSRef Then Exit Sub
        dvParent.HSAssociatedDevice_Add(dvChild.HSRef)
        dvParent.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root
        dvChild.HSAssociatedDevice_ClearAll()
        dvChild.HSAssociatedDevice_Add(dvParent.HSRef)
        dvChild.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child
    End Sub

    ''' <summary>
    ''' The text of a fixed-length name field (replication data): the bytes up to the first zero
    ''' byte, as ASCII.
    ''' </summary>
    Friend Function ByteArrayToStringUpToNull(ByVal b() As Byte) As String
        If b Is Nothing OrElse b.Length = 0 Then Return ""
        Dim n As Integer = Array.IndexOf(b, CByte(0))
        If n < 0 Then n = b.Length
        Return System.Text.Encoding.ASCII.GetString(b, 0, n)
    End Function

    ''' <summary>
    ''' Tells the plug-ins and scripts that registered for Z-Wave events that a node reported a
    ''' level (HSEvent.ZWAVE with the device's address, the level and the device reference).
    ''' </summary>
    Friend Sub SetZwaveEvent(ByVal dvRef As Integer, ByVal level As Integer)
        Try
            Dim dv As DeviceClass = GetDeviceByRef(dvRef)
            If dv Is Nothing Then Exit Sub
            Dim EO(3) As Object
            EO(0) = CInt(HomeSeerAPI.Enums.HSEvent.ZWAVE)
            EO(1) = dv.HSAddress
            EO(2) = level
            EO(3) = dvRef
            If hsiface IsNot Nothing Then hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.ZWAVE, EO)
        Catch ex As Exception
            If (gDebug And 64) = 64 Then fDEBUG_ZW("SetZwaveEvent: " & ex.Message)
        End Try
    End Sub

End Module

Partial Public Class ZwaveAPI

    ''' <summary>
    ''' The pieces' Application.DoEvents() in their waits (see ZWave_DoEvents).
    ''' </summary>
    Private NotInheritable Class Application
        Friend Shared Sub DoEvents()
            ZWave_DoEvents()
        End Sub
    End Class

    ''' <summary>
    ''' The multi-channel (version 2 of class &amp;H60) class id the report matcher compares
    ''' (ZwaveAPI.Receive).
    ''' </summary>
    Private Const COMMAND_CLASS_MULTI_CHANNEL_V2 As Byte = &H60

End Class
