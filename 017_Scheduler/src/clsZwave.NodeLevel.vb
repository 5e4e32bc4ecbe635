' Reads the current level of one Z-Wave device and reports it as a single integer code.
' Request_Node_Level_Real picks the node to query (the parent's node when the device's own id is
' invalid) and returns early for nodes that are not listening. Otherwise it maps the device's node
' type and command class to a GetNodeLevelType and calls the getter for that kind of device. The
' result comes back both through the ByRef Level and the return value: zero or more is a level, -2
' means no answer was sought, -3 means no usable reply, and -4 means the controller itself is not
' getting acknowledgements. Failures that reach the end of the Select are counted on the device,
' and enough of them in a row enqueue an unknown level. The shared gWaitingForResponse flag stays
' raised while the request runs.
#Region "Imports"
Imports System.Threading
Imports System.IO.Ports
Imports Scheduler.ZWaveController
Imports Scheduler.ZWaveDevice
Imports Scheduler.ZWaveDevice.ZWaveDevice
Imports Zensys.ZWave.CommandClasses
Imports Scheduler.Classes
Imports Scheduler.ZWaveSegment
#End Region

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Generic Functions for Setting and Getting Node Levels"

    Private Function Request_Node_Level_Real(ByRef dv As DeviceClass, ByRef Level As Integer, ByVal WaitForResponse As Boolean, ByVal DoNotQueueCommand As Boolean) As Integer
        ' DoNotQueueCOmmand is for polling - if true, then fail the request if it can't start right away
        Dim node As Integer
        ' Holds the elapsed time of the request; it is only filled in and logged when Z-Wave
        ' debugging is on.
        Dim Wait As System.TimeSpan = Nothing
        ' Taken just before the request starts so the debug log at the end can report how many
        ' milliseconds the whole level request took.
        Dim DEBUG_START_TIME As DateTime

        ' Stays Nothing unless the device's own node id is invalid; it is also read later by the
        ' multilevel sensor case to recognise thermostat child devices.
        Dim parentnode As DeviceClass = Nothing

        ' Is the device's node id invalid?
        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then
            ' A failed parent lookup is treated the same as having no parent, so the device's own
            ' (invalid) node id is used and the NodeExists check below decides whether to go on.
            Try
                parentnode = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex0 As Exception
                parentnode = Nothing
            End Try
        End If

        ' Child or instance devices that carry no valid node id of their own are queried through
        ' their parent's node, so every request below goes to the physical node.
        If Not (parentnode Is Nothing) Then
            node = parentnode.zwave_nodeid
        Else
            node = dv.zwave_nodeid
        End If

        ' No value is assigned before this exit, so the function returns the Integer default of 0
        ' and Level keeps whatever the caller passed in.
        If Not NodeExists(node) Then Exit Function

        If dv Is Nothing Then
            WriteMon("Warning", "A request to get a Z-Wave node level (2) did not complete because the device reference passed was nothing.", "")
            Exit Function
        End If

        ' Devices with manufacturer ID 26 are not queried while IgnoreHAIL reports true for their
        ' node id; only a warning is logged, and with no return value assigned the function
        ' returns 0.
        If NodeExists(node) AndAlso ZW_Constants.ValidNode(node) AndAlso dv.zwave_MFG_ID = 26 AndAlso IgnoreHAIL(dv.zwave_nodeid) Then
            WriteMon("Warning", "A request to get a Z-Wave node level did not complete because the device referenced is currently a part of an Alarm operation.", "")

        Else
            ' A node that is not listening cannot answer a get, so -2 is returned without sending
            ' anything and without raising gWaitingForResponse.
            If zwave1.IsListening(node) = False Then
                Level = -2
                Request_Node_Level_Real = Level
            Else

                DEBUG_START_TIME = Now
                ' Raised before any traffic is sent and only lowered after the Try block, so other
                ' code reading this shared flag sees it for the full length of the request.
                gWaitingForResponse = True

                Try
                    ' This mapping of node type plus command class decides which Case below
                    ' handles the device; anything it maps to an unhandled value ends in Case Else
                    ' with -2.
                    Dim NodeLevelType As GetNodeLevelType = Convert_NodeType_to_DeviceClass(dv.zwave_nodetype, dv.ZWave_CommandClass)

                    ' Cooper scene controllers are handled before the general Select: only button
                    ' devices get a real answer, taken from the LED state instead of a level
                    ' report.
                    If IsCooperSceneController(dv) Then
                        If IsSceneControllerButton(dv) Then
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                fDEBUG_ZW("RNLR: Getting LED status for Cooper Controller " & DeviceName(dv) & " (Node " & node.ToString & ")")
                            End If
                            ' A True result from Set_Cooper_LEDs is reported as SWITCHED_ON and
                            ' False as 0, so a button only ever reads as fully on or off.
                            If Set_Cooper_LEDs(dv, True, True, DoNotQueueCommand) Then
                                Level = SWITCHED_ON
                                Request_Node_Level_Real = SWITCHED_ON
                                If GetDeviceStatus(dv.hc, dv.dc) <> DeviceStates.On Then
                                    ' The stored device status is only rewritten when it disagrees
                                    ' with the LED answer, keeping the device's recorded state in
                                    ' step with the controller.
                                    Set_New_Level_Enqueue(dv, SWITCHED_ON, dv.ZWave_CommandClass, Nothing, True, -1, "", -1, True)
                                End If
                            Else
                                Level = 0
                                Request_Node_Level_Real = 0
                                If GetDeviceStatus(dv.hc, dv.dc) <> DeviceStates.Off Then
                                    Set_New_Level_Enqueue(dv, 0, dv.ZWave_CommandClass, Nothing, True, -1, "", -1, True)
                                End If
                            End If
                            ' Exit Try leaves before the failure bookkeeping after the Select, so
                            ' Cooper button reads never change Poll_Failures.
                            Exit Try
                        End If

                        ' A Cooper controller device that is not a button has no level to read, so
                        ' it reports -2 and also skips the failure counting.
                        Level = -2
                        Request_Node_Level_Real = Level
                        Exit Try
                    Else
                        ' In every case below, Exit Try returns at once without touching
                        ' Poll_Failures, while Exit Select or reaching End Select falls into the
                        ' failure counting after the Select.
                        Select Case NodeLevelType

                            Case GetNodeLevelType.Battery
                                ' The battery read is only made when the device's command class is
                                ' Battery itself; for other command classes nothing is assigned in
                                ' this case.
                                If dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.Battery Then
                                    ' Get battery level

                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Getting battery level for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If

                                    ' IIf evaluates to an Object holding either eWaitOrNot.Wait or
                                    ' eWaitOrNot.DoNotWait, chosen by WaitForResponse; the same
                                    ' pattern is used for every getter below.
                                    Dim Result As Integer = Get_Set_Battery_Level(dv, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), DoNotQueueCommand, Nothing)
                                    ' Without waiting, any answer is handled elsewhere when it
                                    ' arrives, so the immediate result is ignored and -2 is
                                    ' returned.
                                    If WaitForResponse = False Then
                                        Level = -2
                                        Request_Node_Level_Real = -2
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                        End If
                                        Exit Try
                                    Else
                                        ' A negative result from the getter is taken as a timeout
                                        ' and turned into -3, which the bookkeeping below counts
                                        ' as a poll failure.
                                        If Result < 0 Then
                                            ' Timeouts are only written to the monitor when
                                            ' gLogZWPollErrors is set and the call is a polling
                                            ' call (DoNotQueueCommand True); the same rule applies
                                            ' in every case below.
                                            If (gLogZWPollErrors And DoNotQueueCommand) Then
                                                WriteMon("Z-Wave Warning", "No response before timeout to Get Battery Level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                            End If
                                            Level = -3
                                            Request_Node_Level_Real = -3
                                        Else
                                            Level = Result
                                            Request_Node_Level_Real = Result
                                        End If
                                    End If
                                End If

                            Case GetNodeLevelType.DoorLock
                                ' Lock that is exposed as a dimmer
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("RNLR: Getting DOOR LOCK status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                End If

                                ' Unlike the battery case, the door lock read has no command class
                                ' check, so every device mapped to DoorLock is queried.
                                Dim Result As Integer = Get_Set_Door_Lock(dv, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), DoNotQueueCommand, Nothing)
                                If WaitForResponse = False Then
                                    Level = -2
                                    Request_Node_Level_Real = -2
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If
                                    Exit Try
                                Else
                                    If Result < 0 Then
                                        If (gLogZWPollErrors And DoNotQueueCommand) Then
                                            WriteMon("Z-Wave Warning", "No response before timeout to Get Door Lock level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                        End If
                                        Level = -3
                                        Request_Node_Level_Real = -3
                                    Else
                                        Level = Result
                                        Request_Node_Level_Real = Result
                                    End If
                                End If

                            Case GetNodeLevelType.ScreenMD
                                ' The screen request is only made when the command class is
                                ' ScreenMeta; for any other class the case ends with Level 0
                                ' below.
                                If dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.ScreenMeta Then
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Getting SCREEN MD status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If
                                    Dim fail As Boolean
                                    Dim Result() As Byte = Nothing
                                    Result = Get_ScreenMD_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), dv.ZWave_CommandClass_Instance, DoNotQueueCommand)
                                    If WaitForResponse = False Then
                                        Level = -2
                                        Request_Node_Level_Real = -2
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                        End If
                                        Exit Try
                                    End If

                                    fail = False
                                    If Result Is Nothing Then fail = True
                                    ' A reply shorter than 7 bytes is treated the same as no
                                    ' reply, so Get_Set_ScreenMD below only ever receives at least
                                    ' 7 bytes.
                                    If Result IsNot Nothing AndAlso Result.Length < 7 Then fail = True
                                    If fail Then
                                        If (gLogZWPollErrors And DoNotQueueCommand) Then
                                            WriteMon("Z-Wave Warning", "No response before timeout to Get ScreenMD Level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                        End If
                                        Level = -3
                                        Request_Node_Level_Real = -3
                                        Exit Select
                                    Else
                                        ' The raw reply is handed on to Get_Set_ScreenMD, and the
                                        ' level reported for the device is always 0 on success.
                                        Get_Set_ScreenMD(dv, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), DoNotQueueCommand, Result)
                                    End If
                                End If

                                ' Reached both after a successful screen read and when the command
                                ' class was not ScreenMeta, so both paths report 0 and reset
                                ' Poll_Failures.
                                Level = 0
                                Request_Node_Level_Real = Level

                            Case GetNodeLevelType.EntryControl
                                ' Lock that is an Entry Control device
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("RNLR: Getting ENTRY CONTROL status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                End If

                                Dim fail As Boolean
                                ' Entry control devices are read with Get_Lock_Real for the
                                ' device's own command class instance, not through the door lock
                                ' path above.
                                Dim Result() As Byte = Get_Lock_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), dv.ZWave_CommandClass_Instance, DoNotQueueCommand)
                                If WaitForResponse = False Then
                                    Level = -2
                                    Request_Node_Level_Real = -2
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If
                                    Exit Try
                                End If
                                fail = False
                                If Result Is Nothing Then fail = True
                                ' At least 3 bytes are needed because the level is taken from
                                ' index 2.
                                If Result IsNot Nothing AndAlso Result.Length < 3 Then fail = True
                                If fail Then
                                    If (gLogZWPollErrors And DoNotQueueCommand) Then
                                        WriteMon("Z-Wave Warning", "No response before timeout to Get Lock Level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                    End If
                                    Request_Node_Level_Real = -3
                                    Level = -3
                                    Exit Select
                                Else
                                    ' The level is the third reply byte: a reply of three bytes
                                    ' ending in 255 gives Level 255, and a reply ending in 0 gives
                                    ' 0.
                                    Level = Result(2)
                                    Request_Node_Level_Real = Level
                                End If

                            Case GetNodeLevelType.Basic
                                ' Only pollable devices are sent a Basic get, with the security
                                ' setting left as ZWSecureTrans.Undefined; other Basic devices
                                ' report their stored value.
                                If IsPollable(dv) Then
                                    ' Remote Switch
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Getting REMOTE SWITCH status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If

                                    Dim TempLevel As Integer = Get_Basic_Level_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), DoNotQueueCommand, ZWSecureTrans.Undefined)

                                    If WaitForResponse = False Then
                                        Level = -2
                                        Request_Node_Level_Real = -2
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                        End If
                                        Exit Try
                                    ElseIf TempLevel < 0 Then
                                        If (gLogZWPollErrors And DoNotQueueCommand) Then
                                            WriteMon("Z-Wave Warning", "No response before timeout to Get Basic Level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                        End If
                                        Request_Node_Level_Real = -3
                                        Level = -3
                                    Else
                                        Level = TempLevel
                                        Request_Node_Level_Real = Level
                                    End If
                                Else
                                    ' The stored value from GetDeviceValue is returned without any
                                    ' network traffic, and Exit Try keeps this read out of the
                                    ' failure counting.
                                    Level = GetDeviceValue(dv.hc, dv.dc)
                                    Request_Node_Level_Real = Level
                                    Exit Try
                                End If

                            Case GetNodeLevelType.BinarySensor
                                Dim fail As Boolean

                                Dim Result() As Byte = Nothing
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("RNLR: Getting BINARY SENSOR status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                End If
                                ' The binary sensor is read for the device's command class
                                ' instance; as in the switch case, the level is the third reply
                                ' byte.
                                Result = Get_SensorBinary_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), dv.ZWave_CommandClass_Instance, DoNotQueueCommand)
                                If WaitForResponse = False Then
                                    Level = -2
                                    Request_Node_Level_Real = -2
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If
                                    Exit Try
                                End If

                                fail = False
                                If Result Is Nothing Then fail = True
                                ' Fewer than 3 bytes cannot hold the sensor value at index 2, so
                                ' short replies count as failures.
                                If Result IsNot Nothing AndAlso Result.Length < 3 Then fail = True
                                If fail Then
                                    If (gLogZWPollErrors And DoNotQueueCommand) Then
                                        WriteMon("Z-Wave Warning", "No response before timeout to Get Sensor Binary Level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                    End If
                                    Request_Node_Level_Real = -3
                                    Level = -3
                                    Exit Select
                                Else
                                    Level = Result(2)
                                    Request_Node_Level_Real = Level
                                End If
                                ' A successful binary sensor read leaves through Exit Try, so
                                ' Poll_Failures is left as it was and not reset to 0.
                                Exit Try

                            Case GetNodeLevelType.MultilevelSensor
                                ' The listening check is repeated here through gZwave.zwave1; a
                                ' node that is not listening returns -2 below without being
                                ' polled.
                                If gZwave.zwave1.IsListening(node) Then
                                    ' A multilevel sensor whose parent is a thermostat and whose
                                    ' instance is 0 or less is not polled; its stored value is
                                    ' returned instead.
                                    If Not parentnode Is Nothing AndAlso parentnode.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT AndAlso Not (dv.ZWave_CommandClass_Instance > 0) Then
                                        ' Thermostat child device, do not poll the child device
                                        Level = GetDeviceValue(dv.hc, dv.dc)
                                        Request_Node_Level_Real = Level
                                        Exit Try

                                    End If


                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Getting MULTILEVEL SENSOR status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If
                                    Dim Value As Double
                                    Dim unit As String
                                    Dim precision As Integer
                                    Dim sensortype As ZW_Constants.ZW_Multilevel_Sensor_Type
                                    Dim Result() As Byte
                                    ' Command class versions below 5 are asked with sensor type
                                    ' and scale both 0, while version 5 and above pass the
                                    ' device's stored sensor type and scale.
                                    If dv.ZWave_CommandClass_Version < 5 Then
                                        Result = Get_Sensor_Multilevel_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), DoNotQueueCommand, dv.ZWave_CommandClass_Instance, dv.ZWave_CommandClass_Version, 0, 0)
                                    Else
                                        ' Uses New Method of Processing
                                        Result = Get_Sensor_Multilevel_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), DoNotQueueCommand, dv.ZWave_CommandClass_Instance, dv.ZWave_CommandClass_Version, dv.ZWave_SensorType, dv.ZWave_SensorScale)
                                    End If

                                    If WaitForResponse = False Then
                                        Level = -2
                                        Request_Node_Level_Real = -2
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                        End If
                                        Exit Try
                                    Else
                                        unit = ""
                                        ' The reply is decoded into Value with its precision, unit
                                        ' and sensor type; CInt rounds to the nearest integer with
                                        ' ties to even, so 21.6 gives 22 and 22.5 gives 22.
                                        If gZwave.Handle_Sensor_Multilevel_Report(Result, Value, precision, unit, sensortype, Nothing) Then
                                            Request_Node_Level_Real = CInt(Value)
                                            Level = CInt(Value)
                                            Exit Try
                                        Else
                                            ' A reply that Handle_Sensor_Multilevel_Report cannot
                                            ' decode is reported with the same timeout message as
                                            ' a missing reply.
                                            If (gLogZWPollErrors And DoNotQueueCommand) Then
                                                WriteMon("Z-Wave Warning", "No response before timeout to Get Sensor Multilevel Level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                            End If
                                            Request_Node_Level_Real = -3
                                            Level = -3
                                            Exit Select
                                        End If
                                    End If

                                Else
                                    Level = -2
                                    Request_Node_Level_Real = Level
                                    Exit Try
                                End If

                            Case GetNodeLevelType.Switch, GetNodeLevelType.Switch_Multilevel
                                ' Multilevel Switch or Binary switch
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("RNLR: Getting SWITCH MULTILEVEL status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                End If

                                Dim Result() As Byte = Nothing
                                Dim fail As Boolean = False
                                ' The third argument is True for a binary switch and False for a
                                ' multilevel switch, so one getter serves both kinds of device.
                                Result = Get_Switch_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), IIf(NodeLevelType = GetNodeLevelType.Switch_Multilevel, False, True), dv.ZWave_CommandClass_Instance, DoNotQueueCommand)
                                If WaitForResponse = False Then
                                    Level = -2
                                    Request_Node_Level_Real = -2
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If
                                    Exit Try
                                Else
                                    ' A missing reply and a reply of fewer than 3 bytes are both
                                    ' failures; the level otherwise comes from index 2.
                                    If Result Is Nothing Then
                                        fail = True
                                    ElseIf Result.Length < 3 Then
                                        fail = True
                                    End If
                                    If fail Then
                                        If (gLogZWPollErrors And DoNotQueueCommand) Then
                                            WriteMon("Z-Wave Warning", "No response before timeout to Get Switch Multilevel/Switch Binary Level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                        End If
                                        Request_Node_Level_Real = -3
                                        Level = -3
                                        Exit Select
                                    Else
                                        ' For a three-byte reply ending in 99 the level is 99; the
                                        ' return through Exit Try leaves Poll_Failures as it was.
                                        Level = Result(2)
                                        Request_Node_Level_Real = Level
                                        Exit Try
                                    End If
                                End If

                            Case GetNodeLevelType.Meter
                                Dim Result() As Byte = Nothing
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("RNLR: Getting METER status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                End If
                                Dim fail As Boolean
                                Dim MeterType As ZW_Constants.ZW_CLASS_METER_TYPE
                                ' For meters the stored sensor type holds the meter type, and only
                                ' electric, gas and water meters are read.
                                MeterType = dv.ZWave_SensorType
                                Select Case MeterType   ' value of sensor type
                                    Case Is = ZW_Constants.ZW_CLASS_METER_TYPE.ELECTRIC_METER, ZW_Constants.ZW_CLASS_METER_TYPE.GAS_METER, ZW_Constants.ZW_CLASS_METER_TYPE.WATER_METER
                                        ' A sub type of -1 or less sends no request, so Result
                                        ' stays Nothing and, when waiting, the read is reported as
                                        ' -3.
                                        If dv.ZWave_SensorSubType > -1 Then
                                            Result = Get_Meter_V2_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), DoNotQueueCommand, dv.ZWave_SensorSubType, dv.ZWave_CommandClass_Instance)
                                        End If
                                        If WaitForResponse = False Then
                                            Level = -2
                                            Request_Node_Level_Real = -2
                                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                                fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                            End If
                                            Exit Try
                                        End If
                                        fail = False
                                        If Result Is Nothing Then fail = True
                                        ' Meter replies must be at least 4 bytes long to count as
                                        ' an answer.
                                        If Result IsNot Nothing AndAlso Result.Length < 4 Then fail = True
                                        If fail Then
                                            If (gLogZWPollErrors And DoNotQueueCommand) Then
                                                WriteMon("Z-Wave Warning", "No response before timeout to Get Meter for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                            End If
                                            Request_Node_Level_Real = -3
                                            Level = -3
                                            Exit Select
                                        Else
                                            ' A successful meter read always reports level 0, so
                                            ' the meter reading itself is not what this function
                                            ' returns.
                                            Level = 0
                                            Request_Node_Level_Real = Level
                                            Exit Try
                                        End If
                                    ' A meter device with no recognised meter type is reported as
                                    ' -3, and the Select falls through so it counts as a poll
                                    ' failure.
                                    Case Else
                                        WriteMon("Z-Wave Warning", "Device " & DeviceName(dv) & " has no associated meter type for the meter command class - the node may need to be Rescanned by BravoBex.", "")
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("Device " & DeviceName(dv) & " has no associated meter type for the meter command class - the node may need to be Rescanned by BravoBex.")
                                        End If
                                        Request_Node_Level_Real = -3
                                        Level = -3
                                End Select

                            Case GetNodeLevelType.Thermostat
                                ' Thermostats are read through ThermPlug; when it is Nothing this
                                ' case assigns nothing and Level keeps the caller's value.
                                If ThermPlug IsNot Nothing Then
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Getting THERMOSTAT status for Node " & node.ToString)
                                    End If
                                    Dim nT As Integer = ThermPlug.NThermostats

                                    Dim st As HSPI_ZWAVETHERM.Thermostat
                                    Dim i As Integer
                                    ' Thermostat objects are indexed from 1 to NThermostats; an
                                    ' exception fetching one is treated as an empty slot and the
                                    ' loop moves on.
                                    For i = 1 To nT
                                        st = Nothing
                                        Try
                                            st = ThermPlug.StatObj(i)
                                        Catch exx As Exception
                                            st = Nothing
                                        End Try

                                        ' Only a thermostat whose device is on the same node as
                                        ' the request is polled; the first match ends the search.
                                        If (st IsNot Nothing) AndAlso (st.dv IsNot Nothing) AndAlso st.dv.zwave_nodeid = node Then
                                            Try
                                                ' Polling calls use PollNoQueue so the thermostat
                                                ' read does not wait in a queue, matching the
                                                ' meaning of DoNotQueueCommand.
                                                If DoNotQueueCommand Then
                                                    st.PollNoQueue()
                                                Else
                                                    st.Poll()
                                                End If
                                                ' The thermostat temperature is rounded with CInt
                                                ' and returned as the level, so 71.5 gives 72 and
                                                ' 70.5 gives 70.
                                                Level = CInt(st.Temperature)
                                                Request_Node_Level_Real = Level

                                            Catch ex3 As Exception
                                                WriteMon("Error", "Exception polling Z-Wave thermostat at node " & dv.zwave_nodeid.ToString & ": " & ex3.Message, "")
                                                ' After a polling exception the loop ends without
                                                ' setting Level, and control falls through to the
                                                ' failure counting with the caller's value.
                                                Exit For
                                            End Try
                                            ' A successful thermostat poll leaves through Exit
                                            ' Try, so Poll_Failures is left unchanged.
                                            Exit Try
                                        End If
                                    Next
                                End If

                            Case GetNodeLevelType.WindowCover
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("RNLR: Getting WINDOW COVERING status for " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                End If
                                Dim fail As Boolean
                                ' Window coverings are read with Get_BasicWindow_Real for the
                                ' device's instance; the level is the third byte of a reply at
                                ' least 3 bytes long.
                                Dim Result() As Byte = Get_BasicWindow_Real(node, IIf(WaitForResponse, eWaitOrNot.Wait, eWaitOrNot.DoNotWait), dv.ZWave_CommandClass_Instance, DoNotQueueCommand)
                                If WaitForResponse = False Then
                                    Level = -2
                                    Request_Node_Level_Real = -2
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("RNLR: Not waiting for response on " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")")
                                    End If
                                    Exit Try
                                End If
                                fail = False
                                If Result Is Nothing Then fail = True
                                If Result IsNot Nothing AndAlso Result.Length < 3 Then fail = True
                                If fail Then
                                    If (gLogZWPollErrors And DoNotQueueCommand) Then
                                        WriteMon("Z-Wave Warning", "No response before timeout to Get Basic Window Level for " & DeviceName(dv) & " (" & node.ToString & ")", "")
                                    End If
                                    Request_Node_Level_Real = -3
                                    Level = -3
                                    Exit Select
                                Else
                                    Level = Result(2)
                                    Request_Node_Level_Real = Level
                                End If

                            ' Any device type not handled above reports -2 and, through Exit Try,
                            ' is never counted as a poll failure.
                            Case Else
                                Level = -2
                                Request_Node_Level_Real = Level
                                Exit Try
                        End Select
                    End If


                    ' Only reads that reach this point are counted: a level of 0 or more clears
                    ' the device's failure count.
                    If Level >= 0 Then
                        dv.Poll_Failures = 0
                    Else
                        ' When the controller reports it is not getting acknowledgements the
                        ' device is not blamed: its count is cleared and the result becomes -4.
                        If zwave1.NotGettingAcks Then
                            dv.Poll_Failures = 0
                            Level = -4
                        Else
                            ' No response to this level request
                            dv.Poll_Failures += 1
                            ' With gZwavePollFailures of 3, the third failed read in a row
                            ' enqueues level -1 and the count starts again from 0.
                            If dv.Poll_Failures >= gZwavePollFailures Then
                                ' too many response failures
                                WriteMon("Z-Wave Warning", "No response from device when getting level: " & DeviceName(dv) & ", Node: " & node.ToString, "")
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("SET_NEW_LEVEL is called from REQUEST_NODE_LEVEL_REAL for device " & DeviceName(dv) & ", Instance=" & dv.ZWave_CommandClass_Instance.ToString)
                                End If
                                ' A level of -1 is enqueued for the device's command class so the
                                ' device is marked as not answering after repeated failed reads.
                                Set_New_Level_Enqueue(dv, -1, dv.ZWave_CommandClass, Nothing, False, -1, "", -1, False)
                                dv.Poll_Failures = 0
                            End If
                        End If
                    End If

                    ' Copies Level back into the return value so the -4 set above, and any value
                    ' set inside the Select, are both returned.
                    Request_Node_Level_Real = Level

                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                        ' Elapsed time is measured from DEBUG_START_TIME, which was taken before
                        ' gWaitingForResponse was raised.
                        Wait = Now().Subtract(DEBUG_START_TIME)
                        WriteDebugLog("GetNodeLevel for node " & dv.zwave_nodeid.ToString & " (" & dv.location & " " & dv.Name & ") took " & Wait.TotalMilliseconds.ToString & "ms. ", DEBUG_ZWAVE_BIT, False, False, False, False, False)
                    End If
                Catch ex As System.Threading.ThreadAbortException
                Catch ex As Exception
                    ' Thread aborts are caught above without logging; every other exception is
                    ' written to the monitor with the Erl() position and the full exception text.
                    If dv IsNot Nothing Then
                        WriteMon("Warning", "Polling Z-Wave device " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & "): " & ex.Message & " at " & Erl().ToString & " of " & ex.ToString, "")
                    Else
                        WriteMon("Warning", "Polling Z-Wave device: " & ex.Message & " at " & Erl().ToString & " of " & ex.ToString, "")
                    End If
                End Try

                If dv IsNot Nothing Then
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                        fDEBUG_ZW("EXITING RNLR for " & DeviceName(dv) & ", Node " & node.ToString)
                    End If
                Else
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                        fDEBUG_ZW("EXITING RNLR for (Unknown Device), Node " & node.ToString)
                    End If
                End If

                ' Lowered after the Try block so the flag is cleared whether the request
                ' succeeded, failed or raised an exception caught by the Catch clause.
                gWaitingForResponse = False

            End If
        End If

    End Function

#End Region

End Class
