' Reads and sends Z-Wave Simple AV Control commands, stores a node's supported meter data, and
' maps a command class or generic device class to a node level. Get_SimpleAVControl sends a Get
' and reads the number of supported-command reports from the reply. It then calls
' Get_SimpleAVControl_Supported once per report and turns every set bit into a command number,
' saving them joined by "|" on the device. Set_SimpleAVControl builds a key frame that carries a
' per-node sequence number, incremented on each call. Each send goes through Command_Multi when
' Instance is above 0, and otherwise through SendRawBytesLocal or SendRawBytes depending on
' noqueue.
#Region "Options"
Option Strict Off
Option Explicit On
#End Region

#Region "Imports"
Imports System.Security.Cryptography.X509Certificates
Imports Scheduler.ZWave_Utils
Imports System.Web.Caching
Imports System.IO.Ports
Imports System.Timers
Imports Zensys.ZWave
Imports Zensys.ZWave.Layers
Imports Zensys
Imports Scheduler.RFG_Enum
Imports Scheduler.ZW_Constants
Imports Scheduler.Classes
Imports Scheduler.Scene_Classes
Imports Scheduler.ZWave_Classes
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.CommandClasses.Maps
#End Region

Partial Public Class clsZwave
    Inherits MarshalByRefObject

    ' Private Const SWITCHED_ON As Integer = 255  ' declared in clsZwave.vb

    Friend Function Get_SimpleAVControl(ByRef dv As Scheduler.Classes.DeviceClass, ByVal eWait As eWaitOrNot, Optional ByVal Instance As Integer = -1, Optional ByVal noqueue As Boolean = True) As Boolean

        ' A missing device fails at once; the debug line is written only when bit 64 of gDebug is
        ' set, as with every message in this file.
        If (dv Is Nothing) Then
            If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: dv is nothing.")
            Return False
        End If

        Dim nodeID As Integer = dv.zwave_nodeid

        ' A child device that is not flagged Z-Wave, or has an invalid node ID, borrows its Z-Wave
        ' parent's node ID; if the parent lookup throws or finds nothing, the original ID is kept
        ' and rejected at the next check.
        If Not dv.MISC_Check(dvMISC.ZWAVE) Or InvalidNode(nodeID) Then
            Dim dvParent As Classes.DeviceClass = Nothing
            Try
                dvParent = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex As Exception
                dvParent = Nothing
            End Try
            If dvParent IsNot Nothing Then
                nodeID = dvParent.zwave_nodeid
            End If
        End If

        If InvalidNode(nodeID) Then
            If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: dv has an invalid Node ID.")
            Return False
        End If

        Dim ZW_Report() As Byte = Nothing

        Dim data() As Byte = Zensys.ZWave.FrameGenerator.Zw_SimpleAvControlGetFrame

        If Instance > 0 Then
            ' 148 and the single byte 3 are the class and command that the reply is checked
            ' against below, so a change here must be matched there.
            ZW_Report = Command_Multi(nodeID, Instance, data, IIf(eWait = eWaitOrNot.Wait, True, False), 148, New Byte() {3}, noqueue)
        Else
            If noqueue Then
                SendRawBytesLocal(ZW_Report, nodeID, data, data.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 148, New Byte() {3})
            Else
                ZW_Report = SendRawBytes(nodeID, data, data.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 148, New Byte() {3})
            End If
        End If

        If ZW_Report Is Nothing Then
            If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: Data from GET is Nothing.")
            Return False
        End If

        If ZW_Report.Length < 3 Then
            If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: Data from GET is < 3 in Length.")
            Return False
        End If

        ' The reply must be a Simple AV Control Report (class 148, command 3); its third byte is
        ' the number of supported-command reports to request.
        If ZW_Report(0) <> 148 Or ZW_Report(1) <> 3 Then
            If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: Data from GET is not SIMPLE_AV_CONTROL/REPORT.")
            Return False
        End If

        ' With a count of 0 the loop below never runs, the list stays empty and the function
        ' returns False.
        Dim numbitmasks As Byte = ZW_Report(2)

        Dim AVCommands As New List(Of String)

        ' currentByte counts bitmask bytes across all reports, so numbering continues from one
        ' report into the next instead of restarting at 1.
        Dim currentByte As UInteger = 0
        Dim cnt As UShort

        ' Reports are numbered from 1, and any missing, short or mismatched reply aborts the whole
        ' read without saving anything.
        For iMask As Byte = 1 To numbitmasks
            Dim AVSupported() As Byte = Get_SimpleAVControl_Supported(nodeID, iMask, eWait, Instance, noqueue)

            If AVSupported Is Nothing Then
                If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: Supported Report " & CStr(iMask) & " is Nothing.")
                Return False
            End If
            If AVSupported.Length < 4 Then
                If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: Supported Report " & CStr(iMask) & " has a length < 4.")
                Return False
            End If
            ' The reply must echo the requested report number at index 2; bitmask bytes start at
            ' index 3.
            If AVSupported(2) <> iMask Then
                If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: Supported Report " & CStr(iMask) & " does not match the Supported Report received.")
                Return False
            End If
            'AVSupported(0) = Command class 0x94, AVSupported(1) = Report 5, SimpleAVControl_Report.NumberBitMasks, SimpleAVControl_Report.BitMask0, ... SimpleAVControl_Report.BitMaskN
            For x As Integer = 3 To AVSupported.Length - 1
                currentByte += 1
                For ByteBitcount As UShort = 0 To 7
                    ' Bits map to 1-based command numbers: bit 0 of the first bitmask byte is 1,
                    ' and bit 3 of the second byte overall gives (2-1)*8+3+1 = 12.
                    cnt = (currentByte - 1) * 8 + (ByteBitcount + 1)
                    ' The mask is nonzero, and so counts as True, only when that bit is set in the
                    ' byte.
                    If AVSupported(x) And (Math.Pow(2, ByteBitcount)) Then
                        AVCommands.Add(cnt.ToString)
                    End If
                Next ByteBitcount
            Next
        Next

        If AVCommands Is Nothing Then
            If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: AVCommands list is empty.")
            Return False
        End If

        If AVCommands.Count < 1 Then
            If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Get_SimpleAVControl ERROR: AVCommands list is empty.")
            Return False
        End If

        Dim s As String = ""
        Dim sSupport() As String = AVCommands.ToArray
        ' For example, bits for commands 1, 2 and 12 give the support string "1|2|12".
        s = Join(sSupport, "|")
        dv.ZWave_Support_String = s

        ' The support string is written to the device and then persisted through SaveConfigItem
        ' with the device's ref.
        Global_Utils.SaveConfigItem(DBSaveWhat.Devices, dv, False, CInt(dv.ref))

        Return True

    End Function

    ''' <summary>
    ''' Requests one numbered Simple AV Control Supported report (expected reply class 148, command
    ''' 5) and returns the raw reply unchecked, possibly Nothing; the caller validates length and
    ''' report number.
    ''' </summary>
    Friend Function Get_SimpleAVControl_Supported(ByVal NodeID As Integer, ByVal Report As Byte, ByVal eWait As eWaitOrNot, Optional ByVal Instance As Integer = -1, Optional ByVal noqueue As Boolean = True) As Byte()

        Dim ZW_Report() As Byte = Nothing

        Dim data() As Byte = Zensys.ZWave.FrameGenerator.Zw_SimpleAvControlSupportedGetFrame(Report)

        If Instance > 0 Then
            ZW_Report = Command_Multi(NodeID, Instance, data, IIf(eWait = eWaitOrNot.Wait, True, False), 148, New Byte() {5}, noqueue)
        Else
            If noqueue Then
                SendRawBytesLocal(ZW_Report, NodeID, data, data.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 148, New Byte() {5})
            Else
                ZW_Report = SendRawBytes(NodeID, data, data.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 148, New Byte() {5})
            End If
        End If

        Return ZW_Report

    End Function

    ''' <summary>
    ''' Returns "Error" when the send fails or the reply decodes to "ERROR", and "" otherwise,
    ''' including when an exception was caught and logged to the monitor.
    ''' </summary>
    Public Function Set_SimpleAVControl(ByVal dv As Classes.DeviceClass, ByVal key_attribute As SimpleAVKeyCommands, ByVal keys As String) As String
        If dv Is Nothing Then Return "ERROR"
        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return "ERROR"
        Try
            ' The frame header is six bytes: class 148, command 1, sequence number, key attribute,
            ' then index and length left at 0; key pairs follow from index 6.
            Dim msg(5) As Byte
            Dim ReturnData() As Byte = Nothing
            Dim key_array() As String
            msg(0) = 148
            msg(1) = 1
            'msg(2) - Sequence Number is placed below
            msg(3) = key_attribute
            msg(4) = 0      'index
            msg(5) = 0      'Length
            Dim zwave2 As ZwaveAPI = Nothing
            ' The interface that owns the node is preferred, with gZwave.zwave1 as the fallback.
            zwave2 = ZWave_Utils.GetInterfaceZWAPI(dv.zwave_nodeid)
            If zwave2 Is Nothing Then zwave2 = Global_Vars.gZwave.zwave1
            ' The node's current sequence number goes into the frame and is then incremented, so
            ' the next Set to the same node carries the following number.
            msg(2) = zwave2.ZWNodes(dv.zwave_nodeid).SimpleAVSeqNumber
            With zwave2
                .ZWNodes(dv.zwave_nodeid).SimpleAVSeqNumber += 1
            End With
            Dim msglen As Integer
            Dim msgidx As Integer = 6
            msglen = 6
            Dim i As Integer
            ' Keys are comma-separated numbers; empty entries such as the gap in "1,,2" are
            ' skipped, and Val reads only a leading number, so "abc" becomes 0.
            key_array = Split(keys, ",")
            Dim value As Integer
            For i = 0 To UBound(key_array)
                If key_array(i) <> "" Then
                    Try
                        value = Val(key_array(i))
                        ' Each key is sent as two bytes, high then low: 513 gives 2 and 1. A value
                        ' above 65535 or below 0 makes the high byte overflow; the exception skips
                        ' that key before msglen changes.
                        Dim hiByte As Byte = value >> 8
                        Dim loByte As Byte = value And &HFF
                        ' msglen is the byte count passed to the send: 6 header bytes plus 2 per
                        ' key, so two keys give 10.
                        msglen += 2
                        ReDim Preserve msg(msglen)
                        msg(msgidx) = hiByte ' High byte
                        msg(msgidx + 1) = loByte 'Low Byte
                        msgidx += 2
                    Catch ex As Exception
                    End Try
                End If
            Next i
            ' SendRawBytesLocal's Boolean result decides failure; a reply that does not decode to
            ' "ERROR", or no reply at all, counts as success.
            If Not SendRawBytesLocal(ReturnData, dv.zwave_nodeid, msg, msglen) Then
                Return "Error"
            Else
                If ReturnData IsNot Nothing Then
                    If ByteArrayToString(ReturnData) = "ERROR" Then
                        Return "Error"
                    End If
                Else
                    Return ""
                End If
            End If
        Catch ex As Exception
            WriteMon("Warning", "Error in ZwaveSimpleAVControl: " & ex.Message, "")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Fetches the node's Meter Supported report and, when it parses, stores the raw bytes, the
    ''' parsed object and the meter type on the child device; any short, missing, wrong-class or
    ''' unparseable reply returns False and leaves the child unchanged.
    ''' </summary>
    Friend Function Get_Set_Meter_Supported(ByVal NodeID As Integer, ByRef dvChild As Classes.DeviceClass, ByVal Instance As Integer, ByVal NoQueue As Boolean) As Boolean
        ' Length is checked before the class and command bytes are read, because a reply shorter
        ' than 4 bytes is rejected first.
        Dim MeterSupp() As Byte = gZwave.Get_Meter_Supported_Real(NodeID, NoQueue, Instance)
        If MeterSupp IsNot Nothing Then
            If MeterSupp.Length < 4 Then
                Return False
            End If
        Else
            Return False
        End If

        'MeterSupp(0) = CommandClasses.Types.COMMAND_CLASS_METER = &H32
        If MeterSupp(0) <> CommandClasses.Types.COMMAND_CLASS_METER Then
            Return False
        End If
        'MeterSupp(1) = Command.ID.Meter_Supported_Report = &H4
        If MeterSupp(1) <> Maps.Command.ID.Meter_Supported_Report Then
            Return False
        End If
        'MeterSupp(0) = Command class
        'MeterSupp(1) = Report type
        'MeterSupp(2) = Meter type + Meter reset
        'MeterSupp(3) = Scale format
        '    4-7 = number of scale bytes
        'MeterSupp(4) = scale
        'MeterSupp(n) = any other bytes.
        Dim MeterSupported1 As New ZW_Constants.ZW_CLASS_METER_SUPPORTED
        If (gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Node " & NodeID.ToString & " Meter Support: " & ZwaveAPI.Debug_Frame(MeterSupp))
        ' Assigning Populate parses the bytes; the child is only updated when Populated reports
        ' success.
        MeterSupported1.Populate = MeterSupp
        If MeterSupported1.Populated Then
            dvChild.ZWave_Support_Bytes = MeterSupp
            dvChild.ZWave_MeterSuppObj = MeterSupported1
            ' The meter type is stored as the child's sensor type, so a child device is
            ' distinguished by meter type.
            dvChild.ZWave_SensorType = CInt(MeterSupported1.Meter_Type)
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Picks a node level from the command class first and falls back to the generic device class
    ''' only when the command class gives no match; the default COMMAND_CLASS_MARK matches none of
    ''' the cases, so without DC the generic class alone decides.
    ''' </summary>
    Friend Function Convert_NodeType_to_DeviceClass(ByVal NT As ZW_GENERIC_DEVICE_CLASS, Optional ByVal DC As Zensys.ZWave.CommandClasses.Types = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK) As GetNodeLevelType
        Dim NodeLevel As GetNodeLevelType = GetNodeLevelType.zzz_Undefined

        Select Case DC
            ' Any of these five AV classes gives AV_Control_Point whatever NT is.
            Case CommandClasses.Types.COMMAND_CLASS_SIMPLE_AV_CONTROL, CommandClasses.Types.COMMAND_CLASS_AV_CONTENT_DIRECTORY_MD, CommandClasses.Types.COMMAND_CLASS_AV_RENDERER_STATUS, CommandClasses.Types.COMMAND_CLASS_AV_CONTENT_SEARCH_MD, CommandClasses.Types.COMMAND_CLASS_AV_TAGGING_MD
                NodeLevel = GetNodeLevelType.AV_Control_Point
            Case CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK
                NodeLevel = GetNodeLevelType.Door_Lock
            Case CommandClasses.Types.COMMAND_CLASS_BATTERY
                NodeLevel = GetNodeLevelType.Battery
            Case CommandClasses.Types.COMMAND_CLASS_LOCK
                NodeLevel = GetNodeLevelType.Entry_Control
            Case CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY
                NodeLevel = GetNodeLevelType.Sensor_Binary
            Case CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                NodeLevel = GetNodeLevelType.Sensor_Multilevel
            Case CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY
                NodeLevel = GetNodeLevelType.Switch_Binary
            Case CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL
                NodeLevel = GetNodeLevelType.Switch_Multilevel
            ' Every one of these thermostat-related classes gives Thermostat, so a node with a
            ' setpoint class and a switch generic type still maps to Thermostat.
            Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_HEATING, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK
                NodeLevel = GetNodeLevelType.Thermostat
            Case CommandClasses.Types.COMMAND_CLASS_BASIC_WINDOW_COVERING
                NodeLevel = GetNodeLevelType.Window_Covering
            Case CommandClasses.Types.COMMAND_CLASS_METER
                NodeLevel = GetNodeLevelType.Meter
            Case CommandClasses.Types.COMMAND_CLASS_METER_PULSE
                NodeLevel = GetNodeLevelType.Meter_Pulse
            Case Else
                NodeLevel = GetNodeLevelType.zzz_Undefined
        End Select

        ' Door_Lock, Battery and Meter can come only from the command class, and Remote_Switch
        ' only from the generic class; a generic class not listed below leaves zzz_Undefined.
        If NodeLevel = GetNodeLevelType.zzz_Undefined Then
            Select Case NT
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_AV_CONTROL_POINT
                    NodeLevel = GetNodeLevelType.AV_Control_Point
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_ENTRY_CONTROL
                    NodeLevel = GetNodeLevelType.Entry_Control
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_REMOTE
                    NodeLevel = GetNodeLevelType.Remote_Switch
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SENSOR_BINARY
                    NodeLevel = GetNodeLevelType.Sensor_Binary
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SENSOR_MULTILEVEL
                    NodeLevel = GetNodeLevelType.Sensor_Multilevel
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_BINARY
                    NodeLevel = GetNodeLevelType.Switch_Binary
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_MULTILEVEL
                    NodeLevel = GetNodeLevelType.Switch_Multilevel
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT
                    NodeLevel = GetNodeLevelType.Thermostat
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_WINDOW_COVERING
                    NodeLevel = GetNodeLevelType.Window_Covering
                Case ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_METER_PULSE
                    NodeLevel = GetNodeLevelType.Meter_Pulse
            End Select
        End If

        Return NodeLevel
    End Function

End Class
