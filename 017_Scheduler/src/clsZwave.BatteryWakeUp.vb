' Reads battery and meter pulse values from Z-Wave nodes, handles a battery node's wake-up by
' draining that device's queue of deferred commands, and answers node capability and scene
' questions for the rest of clsZwave. Each getter resolves a device to a node ID, using the parent
' device when the INTERFACE_IMPLEMENTED flag is set. It then either parses a report passed in as
' Data or sends a get frame, through SendRawBytesLocal when no_queue is true and SendRawBytes
' otherwise. WakeUpNotification runs in a fixed order: load missing class info, send every queued
' item, refresh levels, and finally, when allowed, send a closing frame. The no_queue flag is
' passed through every send, so one wake-up stays on one send path.
Imports System.Threading.Thread
Imports System.IO.Ports
Imports System.Text
Imports System.Timers
Imports Scheduler.Classes
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports System.text.RegularExpressions
Imports System.Threading
Imports System.Globalization

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Battery"
    ''' <summary>
    ''' Returns the battery level byte, or -1 when the node cannot be resolved, the call does not
    ''' wait, or no usable reply arrives. A Data array of at least three bytes is treated as an
    ''' already received report and parsed instead of sending a get frame.
    ''' </summary>
    Public Function Get_Set_Battery_Level(ByRef dv As DeviceClass, ByVal eWait As eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing) As Integer
        Dim cmdBytes() As Byte
        Dim nodeid As Integer
        Dim d As DeviceClass = Nothing
        Dim get_data As Boolean = False
        Dim retData() As Byte = Nothing

        Dim Battery_Level As Integer

        If (Not Data Is Nothing) Then
            If (Data.Length >= 3) Then
                get_data = True
            End If
        End If

        ' Nothing converts to the Integer default, so a missing device returns 0 here rather than
        ' -1.
        If dv Is Nothing Then Return Nothing

        ' Devices flagged INTERFACE_IMPLEMENTED take the node ID of their parent device rather
        ' than their own; a parent lookup that throws is treated the same as a missing parent.
        If dv.misc And Enums.dv_misc.INTERFACE_IMPLEMENTED Then
            Try
                d = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex As Exception
                d = Nothing
            End Try
            If d Is Nothing Then
                WriteMon("Error", "Could not get the battery level for " & DeviceName(dv) & " because the parent device could not be found.", "")
                Return -1
            Else
                nodeid = d.zwave_nodeid
            End If
        Else
            nodeid = dv.zwave_nodeid
        End If

        If ZW_Constants.InvalidNode(nodeid) Then
            WriteMon("Error", "Cannot get battery level for " & DeviceName(dv) & " as the node ID cannot be determined.", "")
            Return -1
        End If

        ' Only the first three bytes of Data are copied, so a longer report is trimmed to the part
        ' this method reads.
        If get_data Then
            ReDim retData(2)
            For i As Integer = 0 To 2
                retData(i) = Data(i)
            Next
        Else
            ' SendRawBytesLocal receives retData as an argument to fill, whereas SendRawBytes
            ' returns it; both get the same frame, wait flag and the 128 and {3} arguments.
            cmdBytes = Zensys.ZWave.FrameGenerator.Zw_BatteryGetFrame()
            If no_queue Then
                SendRawBytesLocal(retData, nodeid, cmdBytes, cmdBytes.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 128, New Byte() {3}, ZWSecureTrans.Undefined)
            Else
                retData = Me.SendRawBytes(nodeid, cmdBytes, cmdBytes.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 128, New Byte() {3}, ZWSecureTrans.Undefined)
            End If
        End If
        ' With DoNotWait the frame has already gone out, so -1 here does not mean the send failed;
        ' callers must not read it as an error in that mode.
        If eWait = eWaitOrNot.DoNotWait Then Return -1 'ignore response since we are not waiting for it
        If retData Is Nothing Then Return -1
        ' The send routines can hand back the text ERROR in place of reply bytes, so the reply is
        ' compared as a string before any byte is read.
        If System.Text.Encoding.Default.GetString(retData) = "ERROR" Then Return -1
        ' The level is the third reply byte; a three-byte reply with 75 at index 2 makes the
        ' method return 75.
        Battery_Level = retData(2)

        'finally, we know the battery level
        'lets find the battery device that we need to update
        Dim associated_battery_device As DeviceClass = Nothing
        ' The battery device lookup only decides whether to log a warning; the value returned does
        ' not depend on what is found.
        If dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY Then
            associated_battery_device = dv
        Else
            associated_battery_device = Find_Associated_Device_by_ccType(nodeid, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY, -1, -1, -1)
        End If


        If associated_battery_device Is Nothing Then
            ' The NO_LOG flag suppresses only this warning; the level is still returned.
            If dv.misc And Enums.dv_misc.NO_LOG Then
                'ok, do not warn here
            Else
                WriteMon("Warning", "Battery device for " & DeviceName(dv) & " was not found in the system - nothing to update.", "")
            End If
        Else
            'FYI, actually updating the battery device value happens when the response is received
            'see RXDataFromDev for more details
        End If

        Return Battery_Level

    End Function
#End Region
#Region "Meter Pulse"
    ''' <summary>
    ''' Works like Get_Set_Battery_Level but decodes a four-byte count: reply bytes 2 through 5 are
    ''' converted with ZWave_Bytes_to_Value, and -1 is returned on any failure.
    ''' </summary>
    Public Function Get_Set_Meter_Pulse(ByRef dv As DeviceClass, ByVal eWait As eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing) As Integer
        Dim cmdBytes() As Byte
        Dim nodeid As Integer
        Dim d As DeviceClass = Nothing
        Dim get_data As Boolean = False
        Dim retData() As Byte = Nothing

        Dim meter_pulse As Integer

        If (Not Data Is Nothing) Then
            If (Data.Length >= 3) Then
                get_data = True
            End If
        End If

        ' Nothing converts to the Integer default, so a missing device returns 0 here rather than
        ' -1.
        If dv Is Nothing Then Return Nothing

        If dv.misc And Enums.dv_misc.INTERFACE_IMPLEMENTED Then
            Try
                d = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex As Exception
                d = Nothing
            End Try
            If d Is Nothing Then
                WriteMon("Error", "Could not get the meter pulse count for " & DeviceName(dv) & " because the parent device could not be found.", "")
                Return -1
            Else
                nodeid = d.zwave_nodeid
            End If
        Else
            nodeid = dv.zwave_nodeid
        End If

        If ZW_Constants.InvalidNode(nodeid) Then
            WriteMon("Error", "Cannot get the meter pulse count for " & DeviceName(dv) & " as the node ID cannot be determined.", "")
            Return -1
        End If

        If get_data Then
            ' Unlike the battery getter, the whole Data array is copied, because the count spans
            ' four bytes after the two header bytes.
            ReDim retData(Data.Length - 1)
            For i As Integer = 0 To Data.Length - 1
                retData(i) = Data(i)
            Next
        Else
            cmdBytes = Zensys.ZWave.FrameGenerator.Zw_MeterPulseGetFrame()
            If no_queue Then
                ' The 53 and {5} passed here are the same two values the reply header is checked
                ' against below.
                SendRawBytesLocal(retData, nodeid, cmdBytes, cmdBytes.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 53, New Byte() {5}, ZWSecureTrans.Undefined)
            Else
                retData = Me.SendRawBytes(nodeid, cmdBytes, cmdBytes.Length, IIf(eWait = eWaitOrNot.Wait, True, False), 53, New Byte() {5}, ZWSecureTrans.Undefined)
            End If
        End If
        If eWait = eWaitOrNot.DoNotWait Then Return -1 'ignore response since we are not waiting for it
        If retData Is Nothing Then Return -1
        ' The reply must start with 53 and 5 and be longer than five bytes, so a six-byte reply is
        ' the shortest that reaches the copy.
        If retData(0) = 53 And retData(1) = 5 And retData.Length > 5 Then
            'good
        Else
            Return -1
        End If

        Dim tmpData(3) As Byte
        Try
            ' Bytes 2 to 5 are copied into a four-byte buffer; a reply of exactly six bytes
            ' supplies all four.
            Array.Copy(retData, 2, tmpData, 0, 4)
        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception preparing data for conversion with the Meter Pulse command class on node (" & nodeid.ToString & "): " & ex.Message, "")
            If (gDebug And Enums.eDebugLevel.ZWave) = Enums.eDebugLevel.ZWave Then
                fDEBUG_ZW("Exception preparing data for conversion with the Meter Pulse command class on node (" & nodeid.ToString & "): " & ex.Message)
            End If
            Return -1
        End Try
        Try
            ' Any conversion failure, including a value CInt cannot hold, is logged and returns -1
            ' instead of propagating.
            meter_pulse = CInt(ZWave_Utils.ZWave_Bytes_to_Value(tmpData, 4))
        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception converting data for the Meter Pulse command class on node (" & nodeid.ToString & "): " & ex.Message, "")
            If (gDebug And Enums.eDebugLevel.ZWave) = Enums.eDebugLevel.ZWave Then
                fDEBUG_ZW("Exception converting data for the Meter Pulse command class on node (" & nodeid.ToString & "): " & ex.Message)
            End If
            Return -1
        End Try

        'finally, we know the meter_pulse
        'lets find the meter_pulse device that we need to update
        Dim associated_meter_pulse_device As DeviceClass = Nothing
        ' The meter pulse device lookup only decides whether to log a warning; the count returned
        ' does not depend on it.
        If dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER_PULSE Then
            associated_meter_pulse_device = dv
        Else
            associated_meter_pulse_device = Find_Associated_Device_by_ccType(nodeid, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER_PULSE, -1, -1, -1)
        End If


        If associated_meter_pulse_device Is Nothing Then
            If dv.misc And Enums.dv_misc.NO_LOG Then
                'ok, do not warn here
            Else
                WriteMon("Warning", "Meter Pulse device for " & DeviceName(dv) & " was not found in the system - nothing to update.", "")
            End If
        Else
            'FYI, actually updating the meter pulse count happens when the response is received
            'see RXDataFromDev for more details
        End If

        Return meter_pulse

    End Function
#End Region
#Region "WakeUp Notification"
    ''' <summary>
    ''' Handles a wake-up from nodeid. Only the first device found with that node ID is processed.
    ''' SendWakeUpNoMore only takes effect together with no_queue.
    ''' </summary>
    Friend Sub WakeUpNotification(ByVal nodeid As Integer, ByVal no_queue As Boolean, ByVal SendWakeUpNoMore As Boolean)
        Dim d As DeviceClass = Nothing
        ' Set only when a setback item is sent; it stops the later battery request for devices
        ' matched by IsDanfossRadiator.
        Dim sent As Boolean = False
        Dim sentdata() As Byte = Nothing

        If (gDebug And Enums.eDebugLevel.ZWave) = Enums.eDebugLevel.ZWave Then
            fDEBUG_ZW("Z-Wave WakeUp Notification, ID: " & nodeid.ToString)
        End If

        ' An empty device list means no device can match the node, so nothing is sent at all, not
        ' even the closing frame.
        If DeviceListSL.Count = 0 Then Exit Sub

        Try

            d = Nothing
            Try
                ' A lookup that throws is treated as not found, and the wake-up is then ignored.
                d = ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(nodeid)
            Catch ex As Exception
                d = Nothing
            End Try

            If d Is Nothing Then
                Exit Sub
            End If
            If Not d.ZWave_Classes_Present Then
                'this device does not have ZW class info
                'we need this information for wakeup notification and others
                'so, go get the device ZW class info.
                If (gDebug And Enums.eDebugLevel.ZWave) = Enums.eDebugLevel.ZWave Then
                    fDEBUG_ZW("Device " & DeviceName(d) & " (" & CType(d.zwave_nodeid, Short).ToString & ") is missing ZW class info, WakeUp Notification is attempting to retrieve it.")
                End If
                'do not get switch values, battery, thermostat, color, meter, iotype, and group.
                'all of these are retrieved on a WakeUp notification
                Call LoadNodeDetails(d, False, False, False, True, False)
            End If
            ' The queue is drained completely in one wake-up. Each item is dequeued before it is
            ' sent, so an item whose send fails is dropped rather than kept for the next wake-up.
            If Not (d.zwave_wakeup_queue Is Nothing) Then
                'look for a configuration command to send back to the device
                'see if they have a config command waiting for them.
                Do While d.zwave_wakeup_queue.Count > 0
                    Dim ci As DeviceClass.zwave_wakeup_queue_item = d.zwave_wakeup_queue.Dequeue
                    ' rst and sent2 are reset for each item: sent2 says whether a send was
                    ' attempted and rst holds the error text, empty meaning success.
                    Dim rst As String = ""
                    Dim sent2 As Boolean = False
                    If ci.item_type = DeviceClass.zwave_wakeup_queue_item_types.CONFIG_COMMAND Then
                        rst = gZwave.Set_Configuration(d.zwave_nodeid, ci.config_number, ci.config_value, no_queue, 0)
                        sent2 = True
                    ElseIf ci.item_type = DeviceClass.zwave_wakeup_queue_item_types.WAKEUP_INTERVAL Then
                        rst = gZwave.Set_WakeUp_Interval_Real(d, d.zwave_nodeid, ci.config_value, no_queue)
                        sent2 = True
                    ElseIf ci.item_type = DeviceClass.zwave_wakeup_queue_item_types.ASSOCIATION_SET Then
                        ' All three association fields must be positive before the add is
                        ' attempted.
                        If ci.assoc_source > 0 And ci.assoc_dest > 0 And ci.assoc_group > 0 Then
                            rst = gZwave.Set_Association_Add_SingleNode_Real(ci.assoc_source, ci.assoc_dest, ci.assoc_group, no_queue)
                        Else
                            rst = ""
                        End If
                        sent2 = True
                    ElseIf ci.item_type = DeviceClass.zwave_wakeup_queue_item_types.ASSOCIATION_SET_BRAVOBEX Then
                        If ci.assoc_group > 0 Then
                            rst = gZwave.Set_Association_Add_BravoBex(d, ci.assoc_group, no_queue)
                        Else
                            rst = ""
                        End If
                        sent2 = True
                    ElseIf ci.item_type = DeviceClass.zwave_wakeup_queue_item_types.SET_DANFOSS_HORSTMANN_TEMP Then
                        ' For this item type, config_number holds the thermostat's node address
                        ' and config_value must be 1; otherwise nothing is sent and sent2 stays
                        ' false, which is logged as a failed send.
                        If ci.config_value = 1 Then
                            'send ci.config_number
                            If ZW_Constants.ValidNode(ci.config_number) Then
                                Dim tObj As HSPI_ZWAVETHERM.Thermostat = Nothing
                                Try
                                    ' A lookup failure or missing thermostat leaves tObj Nothing,
                                    ' so the item is dropped and logged as not sent.
                                    Dim StatIndex As Integer = ThermPlug.GetThermByAddress(ci.config_number)
                                    tObj = ThermPlug.StatObj(StatIndex)
                                Catch tobj_ex As Exception
                                    tObj = Nothing
                                End Try
                                If Not tObj Is Nothing Then
                                    ' The setpoint is passed as the text of Setpoint_Temp; a false
                                    ' return becomes the Command Failed result.
                                    If tObj.SendCMD(HSPI_ZWAVETHERM.Thermostat.EVals.Setpoint, False, CStr(ci.Setpoint_Temp), ci.config_value, no_queue) Then
                                        rst = ""
                                    Else
                                        rst = "Command Failed"
                                    End If
                                    sent2 = True
                                    ' Devices matched by IsHorstmann_HRT4ZW_Transmitter get a
                                    ' second SendCMD call with True and an empty value; its result
                                    ' is not checked.
                                    If Not tObj.dv Is Nothing AndAlso IsHorstmann_HRT4ZW_Transmitter(tObj.dv) Then
                                        tObj.SendCMD(HSPI_ZWAVETHERM.Thermostat.EVals.Setpoint, True, "", ci.config_value, no_queue)
                                    End If
                                End If ' check that a thermostat can be mapped
                            End If ' check for invalid node
                        End If
                    ElseIf ci.item_type = DeviceClass.zwave_wakeup_queue_item_types.SETBACK_SET Then
                        ' Setting the outer sent flag here keeps the radiator battery request
                        ' below from being sent during this wake-up.
                        sent = True
                        ' The helper sets sent2 and rst through its ByRef parameters, so the
                        ' shared logging below still applies to this item.
                        WakeUpNotification_Danfoss_Setback(ci, sentdata, sent2, d, rst, no_queue)
                    End If
                    ' When sent2 is false nothing went out; otherwise an empty rst counts as
                    ' success and any other text is reported as the error.
                    If sent2 Then
                        If rst <> "" Then
                            If ci.item_type = DeviceClass.zwave_wakeup_queue_item_types.SET_DANFOSS_HORSTMANN_TEMP Then
                                WriteMon("Warning", "Thermostat woke up, but queued setpoint command encountered an error when sent.", "")
                            Else
                                WriteMon("Warning", "Sensor woke up, but queued configuration command encountered an error when sent. Type=" & ci.item_type.ToString & ", Result=" & rst, "")
                            End If
                        Else
                            WriteMon("Z-Wave", "Sensor woke up and value for " & ci.item_type.ToString & " was successfully set.", "")
                        End If
                    Else
                        If ci.item_type = DeviceClass.zwave_wakeup_queue_item_types.SET_DANFOSS_HORSTMANN_TEMP Then
                            WriteMon("Warning", "Thermostat woke up, but the queued setpoint command failed to be sent.", "")
                        Else
                            WriteMon("Warning", "Sensor woke up, but queued configuration command failed to be sent. Type=" & ci.item_type.ToString, "")
                        End If
                    End If
                Loop
            End If

            'always refresh the main battery level of a sensor on battery?
            If gZwave.IsDanfossRadiator(d) Then
                ' Radiators get only a battery request, and only when no setback frame was sent in
                ' this wake-up.
                If Not sent Then Me.Get_Set_Battery_Level(d, eWaitOrNot.Wait, no_queue, Nothing)
            ElseIf IsDanfossRETBZ(d) Then
                WakeUpNotification_Danfoss_RETBZ(d, no_queue)
            ElseIf d.zwave_MFG_ID = 113 And d.zwave_MFG_Prod_ID = 861 And (d.zwave_MFG_Prod_Type = 2 Or d.zwave_MFG_Prod_Type = 4 Or d.zwave_MFG_Prod_Type = 5) Then
                'Duco devices do not support battery reporting, and
                'manually retrieving will cause the device to become initialized and delete itself
            Else
                ' All other devices get a full refresh through GetAllLevels, waiting for replies,
                ' after the queued items have been sent.
                GetAllLevels(d, eWaitOrNot.Wait, no_queue, True)
            End If

            ' The closing frame is sent last, so every queued command and level request above
            ' reaches the node before it.
            If no_queue And SendWakeUpNoMore Then
                'send that wake up is complete
                If gZwave.IsDanfossRadiator(d) Then
                    ' Radiators get a fixed six-byte frame built by hand instead of the
                    ' generator's frame; its bytes are sent as they stand.
                    Dim RFRadiator_CMD() As Byte
                    ReDim RFRadiator_CMD(5)
                    RFRadiator_CMD(0) = 143 ' chNODEINFOFRAME
                    RFRadiator_CMD(1) = 1
                    RFRadiator_CMD(2) = 1
                    RFRadiator_CMD(3) = 2
                    RFRadiator_CMD(4) = 132
                    RFRadiator_CMD(5) = 8
                    If no_queue Then
                        ' Neither closing send waits for a reply.
                        SendRawBytesLocal(sentdata, d.zwave_nodeid, RFRadiator_CMD, RFRadiator_CMD.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                    Else
                        sentdata = SendRawBytes(d.zwave_nodeid, RFRadiator_CMD, RFRadiator_CMD.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                    End If
                Else
                    Dim sCmd() As Byte = Zensys.ZWave.FrameGenerator.Zw_WakeUpNoMoreInformationFrame()
                    If no_queue Then
                        SendRawBytesLocal(sentdata, d.zwave_nodeid, sCmd, sCmd.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                    Else
                        sentdata = SendRawBytes(d.zwave_nodeid, sCmd, sCmd.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                    End If
                End If
                ' The confirmation is logged only when gLogZWPollErrors is on.
                If gLogZWPollErrors = True Then
                    WriteMon("Z-Wave", "Z-Wave WakeUp 'No More Info' Notification sent to Node " & nodeid.ToString, "")
                End If
            End If
        Catch ex1 As System.Threading.ThreadAbortException
            'ignore these
        Catch ex As Exception
            ' A ThreadAbortException is swallowed without logging. Any other exception ends the
            ' wake-up handling, skipping the remaining steps, and is logged.
            WriteMon("Error", "zwave1_WakeUpNotification error(" & Erl.ToString & "), " & ex.Message & ", " & ex.Source, "")
        End Try

    End Sub
    ''' <summary>
    ''' Builds and sends the fixed 17-byte setback frame for ci to dv's node; only bytes 6 and 7
    ''' vary, taken from setback_enable and setback_value. Results go back through the ByRef sent,
    ''' rdata and rst, and exceptions are logged rather than thrown.
    ''' </summary>
    Private Sub WakeUpNotification_Danfoss_Setback(ByRef ci As DeviceClass.zwave_wakeup_queue_item, ByRef rdata() As Byte, ByRef sent As Boolean, ByRef dv As DeviceClass, ByRef rst As String, ByVal no_queue As Boolean)
        Try
            Dim sData(16) As Byte
            sData(0) = 143 ' chNODEINFOFRAME
            sData(1) = 1
            sData(2) = 4
            sData(3) = 4
            sData(4) = 70
            sData(5) = 6
            Dim SetBackVal As Byte
            ' setback_value is read as hexadecimal of at most two digits; empty, longer or
            ' unparsable text falls back to &H7A. For example "1F" gives 31, while "100" and "G1"
            ' both give &H7A.
            If String.IsNullOrEmpty(ci.setback_value) Then
                SetBackVal = &H7A
            ElseIf ci.setback_value.Length <= 2 Then
                Try
                    SetBackVal = Byte.Parse(ci.setback_value, Globalization.NumberStyles.HexNumber)
                Catch ex As Exception
                    SetBackVal = &H7A
                End Try
            Else
                SetBackVal = &H7A
            End If
            ' An enable value of 1 or 2 is copied into byte 6 with the parsed value in byte 7; any
            ' other enable value zeroes both bytes and the parsed value is ignored.
            If ci.setback_enable = 2 Then
                sData(6) = 2
                sData(7) = SetBackVal
            ElseIf ci.setback_enable = 1 Then
                sData(6) = 1
                sData(7) = SetBackVal
            Else
                sData(6) = 0
                sData(7) = 0
            End If
            sData(8) = 2
            sData(9) = 70
            sData(10) = 7
            sData(11) = 2
            sData(12) = &H80
            sData(13) = 2
            sData(14) = 2
            sData(15) = &H84
            sData(16) = 8
            ' On the local path only the send result sets sent, and rst stays empty. On the queued
            ' path sent is always true and rst becomes the reply text, or ERROR when there is no
            ' reply, which the caller logs as a failure.
            If no_queue = True Then
                sent = SendRawBytesLocal(rdata, dv.zwave_nodeid, sData, sData.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
            Else
                rdata = SendRawBytes(dv.zwave_nodeid, sData, sData.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                sent = True
                If rdata Is Nothing Then
                    rst = "ERROR"
                Else
                    rst = System.Text.Encoding.Default.GetString(rdata)
                End If
            End If
        Catch ex As Exception
            If dv IsNot Nothing Then
                WriteMon("Z-Wave", "Exception handling queued Danfoss Setback command for " & DeviceName(dv) & ": " & ex.Message, "")
            Else
                WriteMon("Z-Wave", "Exception handling queued Danfoss Setback command for a device: " & ex.Message, "")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sends the fixed 16-byte status request to dv's node whenever it wakes; no byte depends on
    ''' the device apart from the destination node ID. The send outcome stays in locals and is not
    ''' passed back, so the caller logs nothing for it.
    ''' </summary>
    Private Sub WakeUpNotification_Danfoss_RETBZ(ByRef dv As DeviceClass, ByVal no_queue As Boolean)
        If dv Is Nothing Then Exit Sub

        Dim sentdata() As Byte = Nothing
        Dim rst As String = ""
        Dim sent As Boolean = False

        If (gDebug And Enums.eDebugLevel.ZWave) = Enums.eDebugLevel.ZWave Then
            fDEBUG_ZW("Handling wake-up signal from RET-BZ: " & DeviceName(dv))
        End If
        'always get the thermostat state when the radiator wakes up
        Dim sData(15) As Byte
        Try
            sData(0) = 143 ' chNODEINFOFRAME
            sData(1) = 1
            sData(2) = 4		' TX Options
            sData(3) = 2
            sData(4) = 49
            sData(5) = 4		' Size
            sData(6) = 3		' Request (NOT MULTI_LEVEL_SWITCH_SWITCH_TYPE_GET because the RETBZ only responds to BZ_STATUS request)
            sData(7) = 67		' Get Radiator Status
            sData(8) = 2		' TX Options
            sData(9) = 1
            sData(10) = 2
            sData(11) = &H80
            sData(12) = 2
            sData(13) = 2
            sData(14) = &H84	' Wake up info
            sData(15) = 8
            ' no_queue picks the same local or queued send path used by the rest of the wake-up.
            If no_queue = True Then
                sent = SendRawBytesLocal(sentdata, dv.zwave_nodeid, sData, sData.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
            Else
                sentdata = SendRawBytes(dv.zwave_nodeid, sData, sData.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                sent = True
                If sentdata Is Nothing Then
                    rst = "ERROR"
                Else
                    rst = System.Text.Encoding.Default.GetString(sentdata)
                End If
            End If
        Catch ex As Exception
            If dv IsNot Nothing Then
                WriteMon("Z-Wave", "Exception handling Danfoss RET BZ status command for " & DeviceName(dv) & ": " & ex.Message, "")
            Else
                WriteMon("Z-Wave", "Exception handling Danfoss RET BZ status command for a device: " & ex.Message, "")
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' A device counts as an association source only if NodeSupportsClass reports the association
    ''' class; the DeviceClass overload is chosen because dv is a DeviceClass.
    ''' </summary>
    Public Function DeviceCanBeAssociateSource(ByVal dv As Classes.DeviceClass) As Boolean
        If NodeSupportsClass(dv, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) = True Then Return True '0x85
        Return False
    End Function

    ''' <summary>
    ''' With serial API version 2, only the association class returns True; any other class reaches
    ''' the end of the function and returns the Boolean default False. Otherwise the device's own
    ''' class list is consulted, but only once its class info is present. Any exception, such as one
    ''' raised by a Nothing device outside the version 2 shortcut, yields False.
    ''' </summary>
    Public Function NodeSupportsClass(ByRef dv As DeviceClass, ByVal classid As Zensys.ZWave.CommandClasses.Types) As Boolean
        Try
            If zwave1.SerialAPIVersion = 2 Then
                'for version 2, hard code the association class
                'being supported by all devices
                If classid = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION Then Return True '0x85
            Else
                If dv.ZWave_Classes_Present = False Then Return False
                Return dv.ZWave_CheckClass(classid)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks to see if a specified node supports a specific class
    ''' </summary>
    ''' <param name="NodeID">The id of the node to check</param>
    ''' <param name="classid">The class to check for</param>
    ''' <returns>True if the node supports the class, False if not</returns>
    ''' <remarks></remarks>
    Public Function NodeSupportsClass(ByVal NodeID As Integer, ByVal classid As Zensys.ZWave.CommandClasses.Types) As Boolean
        ' Node IDs rejected by InvalidNode return False before ZWNodes is indexed.
        If ZW_Constants.InvalidNode(NodeID) Then
            Return False
        End If

        'get the node information according to the z-wave api
        If zwave1.ZWNodes(NodeID).HaveClassInfo Then
            'we already have class information, so use it
            If zwave1.ZWNodes(NodeID).ClassesSupported Is Nothing Then
                Return False
            ElseIf zwave1.ZWNodes(NodeID).ClassesSupported.Length < 1 Then
                Return False
            Else
                ' A linear search of the controller's class list for the node; a node with an
                ' empty or missing list supports nothing.
                For i As Integer = 0 To zwave1.ZWNodes(NodeID).ClassesSupported.Length - 1
                    If zwave1.ZWNodes(NodeID).ClassesSupported(i) = classid Then
                        Return True
                    End If
                Next
                Return False
            End If
        Else
            'ok, no class information, so we need to get it
            'find a device using this node ID

            Dim enumerator As clsDeviceEnumeration = Nothing
            Dim d As Scheduler.Classes.DeviceClass = Nothing
            Dim FoundDeviceUsingNodeID As Boolean = False
            Try
                ' Without controller class info, the answer comes from the first device flagged
                ' ZWAVE_DEVICE with a matching node ID. An exception while enumerating is ignored
                ' and leaves the search result as it stood.
                enumerator = DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, "")
                If Not enumerator Is Nothing Then
                    Do While Not enumerator.Finished
                        d = enumerator.GetNext
                        If Not d Is Nothing Then
                            If d.misc And Enums.dv_misc.ZWAVE_DEVICE Then
                                If d.zwave_nodeid = NodeID Then
                                    FoundDeviceUsingNodeID = True
                                    Exit Do
                                End If
                            End If
                        End If
                    Loop
                End If
            Catch ex As Exception
            End Try
            If Not FoundDeviceUsingNodeID Then Return False

            If d Is Nothing Then Return False

            Try
                'for version 2, hard code the association class
                'being supported by all devices
                If zwave1.SerialAPIVersion = 2 Then
                    If classid = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION Then
                        Return True '0x85
                    End If
                Else
                    Return d.ZWave_CheckClass(classid)
                End If


            Catch ex As Exception
                Return False
            End Try

            Return False

        End If

    End Function

    ''' <summary>
    ''' Only devices whose node type is the generic multilevel sensor are refused; every other node
    ''' type, including unknown ones, is accepted.
    ''' </summary>
    Public Function DeviceCanBeAssociateDestination(ByVal dv As Classes.DeviceClass) As Boolean
        If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SENSOR_MULTILEVEL Then
            'most sensors can be sources (report events) only, not destinations
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sends nodeid a report of the last scene and level through the queued SendRawBytes, without
    ''' waiting. The reported scene is 0 whenever LastSceneLevel is 0. For example, LastSceneSet 5
    ''' with level 0 reports scene 0 level 0, while level 99 reports scene 5 level 99. The reply
    ''' bytes are returned as text.
    ''' </summary>
    Public Function Handle_SceneConfiguration_Request(ByVal nodeid As Integer, ByVal scene_id As Integer) As String
        'return the last known scene set
        Dim cmd() As Byte = Zensys.ZWave.FrameGenerator.Zw_SceneActuatorConfReportFrame(CByte(IIf(Me.LastSceneLevel = 0, 0, CByte(Me.LastSceneSet))), CByte(Me.LastSceneLevel), 0)

        Dim rst() As Byte = Global_Vars.gZwave.SendRawBytes(nodeid, cmd, cmd.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        Dim rst_str As String = ""
        Try
            ' GetString throws when rst is Nothing, and that case returns an empty string.
            rst_str = System.Text.Encoding.Default.GetString(rst)
        Catch ex As Exception
            rst_str = ""
        End Try
        ' LastSceneSet is cleared after each report, so a second request before a new scene is set
        ' reports scene 0.
        Me.LastSceneSet = 0
        Return rst_str
    End Function


End Class
