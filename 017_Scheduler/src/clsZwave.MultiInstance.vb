' Sends Z-Wave get requests for several command classes, either directly or through a queue, and
' can wrap a payload in multi-instance encapsulation for one endpoint instance.
' Command_MultiInstance_Real builds the encapsulated frame and strips the header from the reply.
' The Get_*_Real functions build a request frame and hand it to Command_Multi when a positive
' instance is given; otherwise they send it as it is. The Get_Set_* subs take a device and an
' optional report that was already received. When that report is missing or shorter than the
' minimum for its class, they resolve the node to address and call the matching Get_*_Real
' function.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports Scheduler.Classes
Imports Scheduler.Global_Vars
Imports Scheduler.Global_Utils
Imports Scheduler.ZW_Constants
Imports Scheduler.ZWave_Utils
Imports Zensys.ZWave

Partial Public Class clsZwave
   Inherits System.MarshalByRefObject

#Region "Multi-instance"
   'Instance is always the final instance, for End Points.

   Friend Function Command_MultiInstance_Real(ByVal NodeID As Integer, ByVal Instance As Integer, ByVal cmdEncapsulated As Byte(), _
                                                     ByVal WaitForResponse As Boolean, _
                                                      ByVal Func_ID As Byte, _
                                                      ByVal MoreMatch As Byte(), _
                                                      ByVal NoQueue As Boolean _
                                                     ) As Byte()

      ' The failure value is the text "ERROR" encoded as bytes, not Nothing. Each early exit, a
      ' failed direct send and the exception handler all return it, so callers can tell a rejected
      ' call from a Nothing reply.
      Dim bRes As Byte() = System.Text.Encoding.Default.GetBytes("ERROR")

      ' The instance is written into the frame as a single byte. It must be at least 1, and values
      ' above 255 pass this check but make CByte throw an OverflowException below, which the Catch
      ' turns into the ERROR result.
      If Instance < 1 Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Multi Instance Command called with an invalid instance for node " & NodeID.ToString)
         Return bRes
      End If

      If InvalidNode(NodeID) Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Multi Instance Command called with an invalid node number " & NodeID.ToString)
         Return bRes
      End If

      If cmdEncapsulated Is Nothing Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Multi Instance Command called with an invalid payload for node " & NodeID.ToString)
         Return bRes
      End If

      ' At least two bytes are needed, since an inner Z-Wave command carries a command class byte
      ' followed by a command byte.
      If cmdEncapsulated.Length < 2 Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Multi Instance Command called with an invalid length payload for node " & NodeID.ToString)
         Return bRes
      End If

      Try
         Dim Data As Byte()

         ' New Byte(n + 2) gives the upper bound, so the array has n + 3 elements: three header
         ' bytes followed by the payload. For example, a 2-byte payload makes a 5-byte frame with
         ' the payload at indexes 3 and 4.
         Data = New Byte(cmdEncapsulated.Length + 1 + 1) {}

         Dim LocRes As Byte() = Nothing
         Dim i As Integer
         Dim res As Boolean = False

         Data(0) = CByte(ZWCCs.MULTI_INSTANCE) 'Command Class COmmand Class Multi Instance
         Data(1) = CByte(MULTI_INSTANCE_CMD.MULTI_INSTANCE_CMD_ENCAP)

         ' Index 2 holds the target instance. The payload copy below therefore starts at index 3,
         ' and the reply stripping further down removes the same three leading bytes.
         Data(2) = CByte(Instance)

         For i = 0 To cmdEncapsulated.Length - 1
            Data(3 + i) = cmdEncapsulated(i)
         Next

         ' On the direct path the reply is read from LocRes after the call, and a False result
         ' ends the call with ERROR. Both paths match the reply on the multi-instance class and
         ' the encapsulation command, not on the inner command.
         If NoQueue Then
            res = SendRawBytesLocal(LocRes, NodeID, Data, Data.Length, WaitForResponse, CByte(ZWCCs.MULTI_INSTANCE), New Byte() {CByte(MULTI_INSTANCE_CMD.MULTI_INSTANCE_CMD_ENCAP)}, ZWSecureTrans.Undefined)
            If res = False Then Return bRes
         Else
            LocRes = SendRawBytes(NodeID, Data, Data.Length, WaitForResponse, CByte(ZWCCs.MULTI_INSTANCE), New Byte() {CByte(MULTI_INSTANCE_CMD.MULTI_INSTANCE_CMD_ENCAP)}, ZWSecureTrans.Undefined)
         End If

         If LocRes IsNot Nothing Then
            If LocRes.Length > 5 Then
               ' A reply longer than five bytes loses its first three bytes, matching the class,
               ' command and instance header built above, so the caller sees only the inner
               ' report. ReDim(Length - 4) gives Length - 3 elements. For example, an 8-byte reply
               ' becomes 5 bytes copied from indexes 3 through 7.
               ReDim Data(LocRes.Length - 4)
               For i = 3 To LocRes.Length - 1
                  Data(i - 3) = LocRes(i)
               Next
               Return Data
            End If
         End If

         ' A reply of five bytes or fewer, or Nothing from the queued path, is returned unchanged,
         ' including any header bytes.
         Return LocRes
      Catch exp As Exception
         Return bRes
      End Try

   End Function


   ''' <summary>
   ''' Returns the raw reply bytes, or Nothing when no reply is obtained. Any exception is
   ''' swallowed, and whatever bRes held at that moment is returned.
   ''' </summary>
   Friend Function Get_ScreenMD_Real(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, Optional ByVal Instance As Integer = -1, Optional ByVal NoQueue As Boolean = True) As Byte()

      Dim bRes As Byte() = Nothing
      Dim b As Byte()

      Try

         b = FrameGenerator.Zw_ScreenMdGetFrame(1, 0)
         ' Only a positive instance goes through Command_Multi. The default of -1, and zero, send
         ' the bare frame to the node itself.
         If Instance > 0 Then
            ' IIf returns an Object, and Option Strict Off lets it convert to the Boolean wait
            ' flag that the send functions take.
            bRes = Command_Multi(NodeID, Instance, b, IIf(eWait = eWaitOrNot.Wait, True, False), ZWCCs.SCREENMD, Nothing, NoQueue)
         Else
            If NoQueue Then
               ' The Boolean result of SendRawBytesLocal is not checked here; bRes is returned as
               ' it stands after the call.
               SendRawBytesLocal(bRes, NodeID, b, b.Length, IIf(eWait = eWaitOrNot.Wait, True, False), ZWCCs.SCREENMD, Nothing, ZWSecureTrans.Undefined)
            Else
               bRes = SendRawBytes(NodeID, b, b.Length, IIf(eWait = eWaitOrNot.Wait, True, False), ZWCCs.SCREENMD, Nothing, ZWSecureTrans.Undefined)
            End If
         End If

         Return bRes

      Catch exp As Exception

      End Try

      Return bRes

   End Function

   Friend Function Get_TEMPLATE_Real(ByVal NodeID As Integer, Optional ByVal Instance As Integer = -1, Optional ByVal NoQueue As Boolean = True) As Byte()
      Return Nothing
   End Function

   ''' <summary>
   ''' Same flow as Get_ScreenMD_Real, with one difference: the one-byte match array {3} is passed
   ''' on every path, so the reply is matched the same way whether or not it is encapsulated.
   ''' </summary>
   Friend Function Get_SensorBinary_Real(ByVal node_id As Integer, ByVal eWait As eWaitOrNot, Optional ByVal Instance As Integer = -1, Optional ByVal NoQueue As Boolean = True) As Byte()

      Dim bRes As Byte() = Nothing
      Dim b As Byte()

      Try

         b = FrameGenerator.Zw_SensorBinaryGetFrame()
         If Instance > 0 Then
            bRes = Command_Multi(node_id, Instance, b, IIf(eWait = eWaitOrNot.Wait, True, False), ZWCCs.SENSOR_BINARY, New Byte() {3}, NoQueue)
         Else
            If NoQueue Then
               SendRawBytesLocal(bRes, node_id, b, b.Length, IIf(eWait = eWaitOrNot.Wait, True, False), ZWCCs.SENSOR_BINARY, New Byte() {3}, ZWSecureTrans.Undefined)
            Else
               bRes = SendRawBytes(node_id, b, b.Length, IIf(eWait = eWaitOrNot.Wait, True, False), ZWCCs.SENSOR_BINARY, New Byte() {3}, ZWSecureTrans.Undefined)
            End If
         End If

         Return bRes

      Catch exp As Exception

      End Try

      Return bRes

   End Function


   ''' <summary>
   ''' Fetches a multilevel sensor report for a device when the caller did not supply a usable one.
   ''' A report is usable only when it is at least 5 bytes. A device without a sensor type is
   ''' refused with a monitor warning.
   ''' </summary>
   Friend Sub Get_Set_SensorMultilevel(ByRef dv As DeviceClass, _
                                       ByVal eWait As eWaitOrNot, _
                                       Optional ByVal no_queue As Boolean = True, _
                                       Optional ByVal Data As Byte() = Nothing _
                                       )

      If dv Is Nothing Then Exit Sub
      If dv.ZWave_SensorType < 1 Then
         WriteMon("Warning", "Z-Wave Multilevel Sensor device " & DeviceName(dv) & " is missing Sensor Type information - cannot update sensor status.", "")
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Z-Wave Multilevel Sensor device " & DeviceName(dv) & " is missing Sensor Type information - cannot update sensor status.")
         Exit Sub
      End If

      ' BadData marks a supplied report that is missing or shorter than 5 bytes. Only in that case
      ' is a new request sent further down.
      Dim BadData As Boolean = False
      If Data IsNot Nothing Then
         If Data.Length < 5 Then BadData = True
      Else
         BadData = True
      End If

      If Data IsNot Nothing Then
         If Data.Length < 5 Then
            BadData = True
         End If
      Else
         BadData = True
      End If


      'Check setting which appear to be asking for levels or settings incorrectly
      Dim NodeID As Integer = dv.zwave_nodeid
      ' For a child device, NodeID starts as the device's own node ID and is replaced only when a
      ' parent is found. A failing or empty parent lookup therefore falls back to the child's own
      ' ID rather than to 0.
      If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
         'We need to use the Multi-instance/channel Node ID to receive calls.
         Dim chnl As DeviceClass = Nothing
         Try
            chnl = Get_ZWave_Parent(dv)
         Catch exp As Exception
            chnl = Nothing
         End Try
         If chnl IsNot Nothing Then NodeID = chnl.zwave_nodeid
      End If

      ' Unlike the other Get_Set_* subs, this one checks the node even when a usable report was
      ' supplied, so an unresolved node always ends the call.
      If InvalidNode(NodeID) Then
         WriteMon("Error", "Node ID from Parent or Child could not be established when attempting to get Sensor Multilevel data from " & DeviceName(dv), "")
         Exit Sub
      End If

      If BadData Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Get_Set_SensorMultilevel is requesting the level for device " & DeviceName(dv) & ", Instance=" & dv.ZWave_CommandClass_Instance.ToString)
         ' Before version 5 the sensor type and scale are sent as 0 and 0. From version 5 onward,
         ' the device's configured type and scale are sent, so the request asks for that
         ' particular sensor reading.
         If dv.ZWave_CommandClass_Version < 5 Then
            Data = Get_Sensor_Multilevel_Real(NodeID, _
                                              eWait, _
                                              no_queue, _
                                              dv.ZWave_CommandClass_Instance, _
                                              dv.ZWave_CommandClass_Version, _
                                              0, _
                                              0 _
                                              )
         Else
            Data = Get_Sensor_Multilevel_Real(NodeID, _
                                             eWait, _
                                             no_queue, _
                                             dv.ZWave_CommandClass_Instance, _
                                             dv.ZWave_CommandClass_Version, _
                                             CByte(dv.ZWave_SensorType), _
                                             dv.ZWave_SensorScale _
                                             )
         End If

      End If

      ' The reply is re-validated with the same 5-byte minimum. A request that returned Nothing or
      ' a short array counts as a failure.
      BadData = False
      If Data IsNot Nothing Then
         If Data.Length < 5 Then
            BadData = True
         End If
      Else
         BadData = True
      End If

      If BadData Then
         ' No warning is written for devices that IsHSM100 or IsHSM101 recognise. Their values
         ' come from incoming reports instead, as the comment inside notes.
         If IsHSM100(dv) Or IsHSM101(dv) Then
            'we know this device does not allow Set/Get.
            'this will be handled in the Receive from reports
         Else
            If eWait = eWaitOrNot.Wait Then WriteMon("Warning", "Failed to get updated sensor information for " & DeviceName(dv) & ", Sensor: " & dv.ZWave_SensorType.ToString & ".", "")
         End If
         ' Both the monitor warning and the debug line are produced only for waiting requests, so
         ' a failed no-wait request stays silent.
         If eWait = eWaitOrNot.Wait Then If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Failed to get updated sensor information for " & DeviceName(dv) & ", Sensor: " & dv.ZWave_SensorType.ToString & ".")
      End If


   End Sub


   ''' <summary>
   ''' Fetches a sensor alarm report for the given alarm type unless the caller passed one of at
   ''' least 7 bytes. A Sensor value that is not defined in ZW_CLASS_SENSOR_ALARM_TYPES ends the
   ''' call before any other work.
   ''' </summary>
   Friend Sub Get_Set_SensorAlarm(ByRef dv As DeviceClass, _
                                  ByVal Sensor As ZW_CLASS_SENSOR_ALARM_TYPES, _
                                  Optional ByVal no_queue As Boolean = True, _
                                  Optional ByVal Data As Byte() = Nothing _
                                  )

      If dv Is Nothing Then Exit Sub
      If [Enum].IsDefined(GetType(ZW_CLASS_SENSOR_ALARM_TYPES), Sensor) = False Then
         Exit Sub
      End If

      Dim BadData As Boolean = False
      If Data IsNot Nothing Then
         If Data.Length < 7 Then BadData = True
      Else
         BadData = True
      End If


      'Check setting which appear to be asking for levels or settings incorrectly
      Dim NodeID As Integer
      ' NodeID is an Integer that starts at 0. For a child device with no parent found it stays 0;
      ' otherwise it takes the parent's or the device's own node ID.
      If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
         'We need to use the Multi-instance/channel Node ID to receive calls.
         Dim chnl As DeviceClass = Nothing
         Try
            chnl = Get_ZWave_Parent(dv)
         Catch exp As Exception
            chnl = Nothing
         End Try
         If chnl IsNot Nothing Then NodeID = chnl.zwave_nodeid
      Else
         NodeID = dv.zwave_nodeid
      End If


      ' The node only matters when a request must be sent. A complete supplied report is accepted
      ' even if the node cannot be resolved.
      If BadData And InvalidNode(NodeID) Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_SensorAlarm called for " & DeviceName(dv) & " but the Node ID could not be found.")
         Exit Sub
      End If

      If BadData Then
         ' The request goes through the shared gZwave instance and carries the device's command
         ' class instance, so a child's alarm is read from its own endpoint on the parent node.
         Data = gZwave.Get_SensorAlarm_Real(NodeID, _
                                           no_queue, _
                                           Sensor, _
                                           dv.ZWave_CommandClass_Instance)
      End If

      ' After a request, or with supplied data, anything shorter than 7 bytes or Nothing ends the
      ' sub with a debug message.
      If Data IsNot Nothing Then
         If Data.Length < 7 Then
            If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_SensorAlarm called for " & DeviceName(dv) & ", the request was made but the return was Nothing.")
            Exit Sub
         End If
      Else
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_SensorAlarm called for " & DeviceName(dv) & ", the request was made but the return was incomplete.")
         Exit Sub
      End If

   End Sub


   ''' <summary>
   ''' Reads the current window level, fetching it when the supplied report is missing or shorter
   ''' than 3 bytes, and always finishes by queueing a level update through Set_New_Level_Enqueue.
   ''' </summary>
   Friend Sub Get_Set_BasicWindow(ByRef dv As DeviceClass, _
                                  ByVal eWait As eWaitOrNot, _
                                  Optional ByVal no_queue As Boolean = True, _
                                  Optional ByVal Data As Byte() = Nothing _
                                  )

      If dv Is Nothing Then Exit Sub

      Dim BadData As Boolean = False
      If Data IsNot Nothing Then
         If Data.Length < 3 Then BadData = True
      Else
         BadData = True
      End If


      'Check setting which appear to be asking for levels or settings incorrectly
      Dim NodeID As Integer
      If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
         'We need to use the Multi-instance/channel Node ID to receive calls.
         Dim chnl As DeviceClass = Nothing
         Try
            chnl = Get_ZWave_Parent(dv)
         Catch exp As Exception
            chnl = Nothing
         End Try
         If chnl IsNot Nothing Then NodeID = chnl.zwave_nodeid
      Else
         NodeID = dv.zwave_nodeid
      End If


      ' As in the other subs, an unresolved node, including 0 left by a missing parent, stops the
      ' call only when data still has to be fetched.
      If BadData And InvalidNode(NodeID) Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_BasicWindow called for " & DeviceName(dv) & " but the Node ID could not be found.")
         Exit Sub
      End If

      If BadData Then
         Data = gZwave.Get_BasicWindow_Real(NodeID, _
                                           eWait, _
                                           dv.ZWave_CommandClass_Instance, _
                                           no_queue)
      End If

      ' BadData is reset so that it now describes the result after any fetch, not the supplied
      ' argument. A report of at least 3 bytes is accepted.
      BadData = False
      If Data IsNot Nothing Then
         If Data.Length < 3 Then
            If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_BasicWindow called for " & DeviceName(dv) & ", the request was made but the return was Nothing.")
            BadData = True
         End If
      Else
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_BasicWindow called for " & DeviceName(dv) & ", the request was made but the return was incomplete.")
         BadData = True
      End If

      If BadData Then
         ' On failure a level of -100 is queued with the flag False. The short array or Nothing is
         ' still passed along as the data argument.
         Set_New_Level_Enqueue(dv, -100, ZWCCs.BASICWINDOW, Data, False, dv.ZWave_CommandClass_Instance, "", -1, False)
      Else
         ' The 3-byte minimum checked above makes Data(2) safe to read. For example, a reply of
         ' {a, b, 40} queues level 40 with the flag True.
         Set_New_Level_Enqueue(dv, Data(2), ZWCCs.BASICWINDOW, Data, True, dv.ZWave_CommandClass_Instance, "", -1, False)
      End If

   End Sub
#End Region

   ''' <summary>
   ''' Fetches an alarm report for AlarmType when the supplied data is missing or shorter than 4
   ''' bytes. The result is validated and logged but not stored by this sub.
   ''' </summary>
   Friend Sub Get_Set_Alarm_V1(ByRef dv As DeviceClass, _
                               ByVal AlarmType As Integer, _
                               Optional ByVal no_queue As Boolean = True, _
                               Optional ByVal Data As Byte() = Nothing _
                               )

      If dv Is Nothing Then Exit Sub

      Dim BadData As Boolean = False
      If Data IsNot Nothing Then
         If Data.Length < 4 Then BadData = True
      Else
         BadData = True
      End If

      'Check setting which appear to be asking for levels or settings incorrectly
      Dim NodeID As Integer
      ' A child device takes its parent's node ID. If the parent lookup fails, NodeID keeps its
      ' default of 0.
      If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
         'We need to use the Multi-instance/channel Node ID to receive calls.
         Dim chnl As DeviceClass = Nothing
         Try
            chnl = Get_ZWave_Parent(dv)
         Catch exp As Exception
            chnl = Nothing
         End Try
         If chnl IsNot Nothing Then NodeID = chnl.zwave_nodeid
      Else
         NodeID = dv.zwave_nodeid
      End If

      If BadData And InvalidNode(NodeID) Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Alarm_V1 called for " & DeviceName(dv) & " but the Node ID could not be found.")
         Exit Sub
      End If

      ' Here the fetch calls Get_Alarm_V1_Real on this instance, not through gZwave, passing the
      ' device's command class instance.
      If BadData Then
         Data = Get_Alarm_V1_Real(NodeID, _
                                  AlarmType, _
                                  dv.ZWave_CommandClass_Instance, _
                                  no_queue)
      End If

      ' The same 4-byte minimum is applied to the fetched or supplied data. The outcome only
      ' decides which debug message is written.
      BadData = False
      If Data IsNot Nothing Then
         If Data.Length < 4 Then
            If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Alarm_V1 called for " & DeviceName(dv) & ", the request was made but the return was incomplete.")
            BadData = True
         End If
      Else
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Alarm_V1 called for " & DeviceName(dv) & ", the request was made but the return was NOTHING.")
         BadData = True
      End If

   End Sub

   ''' <summary>
   ''' Fetches an alarm report when the supplied data is missing or shorter than 9 bytes, passing
   ''' both AlarmType and ZWAlarmType to Get_Alarm_V2_Real.
   ''' </summary>
   Friend Sub Get_Set_Alarm_V2(ByRef dv As DeviceClass, _
                               ByVal AlarmType As Byte, _
                               ByVal ZWAlarmType As Byte, _
                               Optional ByVal no_queue As Boolean = True, _
                               Optional ByVal Data As Byte() = Nothing _
                               )

      'ZWAlarmType identifies which Access control, burglar or smoke data is wanted.
      If dv Is Nothing Then Exit Sub

      Dim BadData As Boolean = False
      If Data IsNot Nothing Then
         If Data.Length < 9 Then BadData = True
      Else
         BadData = True
      End If

      'Check setting which appear to be asking for levels or settings incorrectly
      Dim NodeID As Integer
      If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
         'We need to use the Multi-instance/channel Node ID to receive calls.
         Dim chnl As DeviceClass = Nothing
         Try
            chnl = Get_ZWave_Parent(dv)
         Catch exp As Exception
            chnl = Nothing
         End Try
         If chnl IsNot Nothing Then NodeID = chnl.zwave_nodeid
      Else
         NodeID = dv.zwave_nodeid
      End If

      ' With a usable report supplied, an unresolved node is ignored; with no usable report, it
      ' ends the call before any request.
      If BadData And InvalidNode(NodeID) Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Alarm_V2 called for " & DeviceName(dv) & " but the Node ID could not be found.")
         Exit Sub
      End If

      If BadData Then
         Data = Get_Alarm_V2_Real(NodeID, _
                                  AlarmType, _
                                  ZWAlarmType, _
                                  dv.ZWave_CommandClass_Instance, _
                                  no_queue)
      End If

      ' Validation after the fetch uses the same 9-byte minimum as the input check. Failure
      ' produces only a debug message.
      BadData = False
      If Data IsNot Nothing Then
         If Data.Length < 9 Then
            If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Alarm_V2 called for " & DeviceName(dv) & ", the request was made but the return was incomplete.")
            BadData = True
         End If
      Else
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Alarm_V2 called for " & DeviceName(dv) & ", the request was made but the return was NOTHING.")
         BadData = True
      End If

   End Sub

   ''' <summary>
   ''' Fetches a lock report when the supplied data is missing or shorter than 3 bytes. Node
   ''' resolution follows the same child-to-parent rule as the other Get_Set_* subs.
   ''' </summary>
   Friend Sub Get_Set_Lock(ByRef dv As DeviceClass, _
                           ByVal eWait As eWaitOrNot, _
                           Optional ByVal no_queue As Boolean = True, _
                           Optional ByVal Data As Byte() = Nothing _
                           )

      If dv Is Nothing Then Exit Sub

      Dim BadData As Boolean = False
      If Data IsNot Nothing Then
         If Data.Length < 3 Then BadData = True
      Else
         BadData = True
      End If


      'Check setting which appear to be asking for levels or settings incorrectly
      Dim NodeID As Integer
      If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
         'We need to use the Multi-instance/channel Node ID to receive calls.
         Dim chnl As DeviceClass = Nothing
         Try
            chnl = Get_ZWave_Parent(dv)
         Catch exp As Exception
            chnl = Nothing
         End Try
         If chnl IsNot Nothing Then NodeID = chnl.zwave_nodeid
      Else
         NodeID = dv.zwave_nodeid
      End If


      If BadData And InvalidNode(NodeID) Then
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Lock called for " & DeviceName(dv) & " but the Node ID could not be found.")
         Exit Sub
      End If

      If BadData Then
         ' The request goes through gZwave with the wait mode and the device's command class
         ' instance.
         Data = gZwave.Get_Lock_Real(NodeID, _
                                     eWait, _
                                     dv.ZWave_CommandClass_Instance, _
                                     no_queue)
      End If

      ' A fetched or supplied report under 3 bytes, or Nothing, is logged as a failure. Nothing
      ' further is done with the data here.
      BadData = False
      If Data IsNot Nothing Then
         If Data.Length < 3 Then
            If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Lock called for " & DeviceName(dv) & ", the request was made but the return was incomplete.")
            BadData = True
         End If
      Else
         If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("GetSet_Lock called for " & DeviceName(dv) & ", the request was made but the return was NOTHING.")
         BadData = True
      End If

   End Sub
End Class
