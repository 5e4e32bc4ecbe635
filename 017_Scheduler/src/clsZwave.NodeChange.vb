Imports Scheduler.Classes
Imports System.Threading

Imports Zensys
Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Command
Imports Zensys.ZWave.CommandClasses


Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Listener"

    ''' <summary>
    ''' Routes one node change report to the device it concerns, or to that device's parent. A
    ''' NodeID of 0 or below, or an empty device list, does nothing. Every exception is caught. A
    ''' ThreadAbortException goes unlogged, though the runtime still re-raises it after the catch.
    ''' All other exceptions are written to the monitor. Each fDEBUG_ZW trace is gated on the
    ''' Z-Wave bit of gDebug.
    ''' </summary>
    Private Sub NodeChangeEvent_Real(ByVal NodeID As Integer, ByVal Level_or_Duration As Integer, ByVal Scene_ID As Integer, ByVal Command_Class As Zensys.ZWave.CommandClasses.Types, ByVal InterfaceNode As Integer, ByVal PayLoad() As Byte)

        Dim d As DeviceClass = Nothing
        Dim p As DeviceClass = Nothing

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW("Z-Wave --------------------------------------------------------------------------------------------------------------------------------------------------------------")
        End If
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW("Z-Wave Node Change from interface node " & InterfaceNode.ToString & ", Source Node: " & NodeID.ToString & " Level: " & Level_or_Duration.ToString & " command_class: " & Command_Class.ToString & ", SceneID/SubClassID: " & Scene_ID.ToString)
        End If
        Try

            ' With NodeID 0 or less only the exit trace runs.
            If NodeID > 0 Then

                'if there are no device in Device List Then exit
                If DeviceListSL.Count = 0 Then GoTo NodeChangeEvent_Exit

                ' Go find the device
                If Not Command_Class = CommandClasses.Types.MULTI_INSTANCE_CHANNEL Then 'not using multi instance or multi channel
                    ' in the case of Philio PST02A, the first device will report Panic (Alarm) the second device will report a Sensor Alarm
                    ' Keeping in mind that we would like to group all CC together for a single node, and allow multiple nodes to respond to a Sensor Alarm group
                    ' In the following code we will find the first device using OUR zwave node ID AND the CC type reporting.

                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                        fDEBUG_ZW("Z-Wave Node Change PROCESSING NON MULTI-INSTANCE/CHANNEL")
                    End If
                    d = Find_Associated_Device_by_ccType(NodeID, Command_Class, -1, -1, -1)
                    ' if no device handles a Basic report, look for the node's Sensor Binary device
                    If d Is Nothing And Command_Class = CommandClasses.Types.BASIC Then
                        d = Find_Associated_Device_by_ccType(NodeID, CommandClasses.Types.SENSOR_BINARY, -1, -1, -1)
                    End If
                    If Not (d Is Nothing) Then
                        ' On this path the parent is only recorded. d stays the child that matched
                        ' the reporting class, even when a parent is found.
                        p = Nothing
                        Try
                            p = Get_ZWave_Parent(d) 'get the device's parent
                        Catch exP As Exception
                            p = Nothing
                        End Try
                    End If
                Else
                    'Most or all multi instance or multi channel devices have only one instance or channel
                    'Only these devices can beVirtual devices
                    'In this case we can uae a more basic search for our device
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                        fDEBUG_ZW("Z-Wave Node Change LOOKING FOR ASSOCIATED DEVICE")
                    End If
                    ' This path takes the node's first device regardless of class. The
                    ' encapsulated class is resolved later from the payload.
                    d = Find_First_Device_Using_ZWave_NodeID(NodeID)
                    If Not (d Is Nothing) Then
                        ' When the flag is set and a parent resolves, the parent replaces d, so
                        ' all handling below targets the parent device.
                        If (d.misc And dvMISC.ZWAVE_CHILD) Then ' virtual device, find the parent
                            p = Nothing
                            Try
                                p = Get_ZWave_Parent(d) 'get the device's parent
                            Catch exP As Exception
                                p = Nothing
                            End Try
                            If Not (p Is Nothing) Then d = p
                        End If
                    End If

                End If

                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW("Z-Wave Node Change PARENT=" & IIf(p Is Nothing, "(Nothing)", DeviceName(p)) & ", CHILD=" & IIf(d Is Nothing, "(Nothing)", DeviceName(d)))
                End If

                '908MHz devices also listed but not associated with any devices
                If d Is Nothing Then
                    ' Past this block d is never Nothing: it is either set to a device or the
                    ' event ends.
                    If p Is Nothing Then
                        'source node was not a modeled device, or was not yet associated with any devices or a multi-channel or multi-instance device
                        'In this case we will give one device a chance to be associated.
                        'Generally, the find_associated devices will create a device for an unassociated device node.
                        'This exception is for multi instance devices which are typically not assocaited with any modeled instance
                        Try
                            ' A second lookup by node id alone, ignoring the class. Whatever it
                            ' finds is used as d for the class handling below.
                            d = Find_First_Device_Using_ZWave_NodeID(NodeID)
                        Catch exo As Exception
                            d = Nothing
                        End Try

                        If Not d Is Nothing Then 'we have a device
                            ' A device that checks both of these classes is left alone, and the
                            ' event ends without updating anything.
                            If d.ZWave_CheckClass(CommandClasses.Types.THERMOSTAT_MODE) And d.ZWave_CheckClass(CommandClasses.Types.THERMOSTAT_SETBACK) Then
                                GoTo NodeChangeEvent_Exit
                            End If
                        End If

                        ' if no associated device and no parent, we have no device that we are linked to that would want to see this value. 
                        If d Is Nothing Then
                            ' The error is only logged for nodes IsListener reports true for;
                            ' other nodes end quietly.
                            If gZwave.IsListener(NodeID) Then
                                WriteMon("Error", "NodeChange event called for node " & NodeID.ToString & ", and no Parent/Child devices could be found for class " & Command_Class.ToString, "")
                            End If
                            GoTo NodeChangeEvent_Exit
                        End If
                    Else
                        d = p
                    End If

                End If

                ' Now go set appropriately
                Select Case Command_Class

                    ' Setpoint and mode reports go to the node's thermostat object (Set_New_Level_Real).
                    Case CommandClasses.Types.THERMOSTAT_SETPOINT, CommandClasses.Types.THERMOSTAT_MODE
                        'Thermostat Setpoint Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: " & Command_Class.ToString)
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)


                    Case CommandClasses.Types.ALARM
                        'Alarm Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: ALARM")
                        End If
                        ' if it has an additional payload, pass the sub command class within the Scene_ID
                        If PayLoad.Length > 7 Then
                            ' The incoming Scene_ID is never forwarded for alarms. The slot gets
                            ' byte 6 when there are eight or more bytes, and -1 otherwise.
                            Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", PayLoad(6), False) 'Scene_ID may have bee overloaded with sub-command class information
                        Else
                            Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)
                        End If

                    Case CommandClasses.Types.APPLICATION_STATUS
                        'Application Status Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: APPLICATION STATUS")
                        End If

                        If Not d Is Nothing Then
                            If IsCooperSceneController(d) Then
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Application Status for Cooper Controller - Exiting NodeChangeEvent")
                                End If
                                ' Exit Sub bypasses NodeChangeEvent_Exit, so the exit trace lines
                                ' are not written for this case.
                                Exit Sub
                            End If
                        End If
                        ' This is the only simple case that forwards the device's own instance
                        ' instead of -1.
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, d.ZWave_CommandClass_Instance, "", -1, False)

                    Case CommandClasses.Types.METER_PULSE
                        'Meter Pulse Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: METER PULSE")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)


                    Case CommandClasses.Types.CLIMATE_CONTROL_SCHEDULE
                        'Climate Control Schedule Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: CLIMATE CONTROL SCHEDULE")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)

                    Case CommandClasses.Types.SWITCH_BINARY
                        'Switch Binary Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SWITCH BINARY")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)

                    Case CommandClasses.Types.SWITCH_MULTILEVEL
                        'Switch Multi Level Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SWITCH MULTILEVEL")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)

                    Case CommandClasses.Types.DOOR_LOCK
                        'Door Lock Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then

                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: DOOR LOCK")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)

                    Case CommandClasses.Types.LOCK
                        'Door Lock Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then

                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: LOCK")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)

                    Case CommandClasses.Types.METER
                        'Meter Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: METER")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)

                    ' Window covering reports are traced only; no level is set.
                    Case CommandClasses.Types.MTP_WINDOW_COVERING
                        'Window Covering Class

                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: MTP WINDOW COVERING")
                        End If

                    Case CommandClasses.Types.SENSOR_ALARM
                        'Sensor Alarm Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR ALARM")
                        End If

                        If Not PayLoad Is Nothing Then
                            If PayLoad.Length > 2 Then
                                ' Only reports with byte 1 equal to 2 and at least five bytes
                                ' update the device. The level comes from byte 4, and byte 3 goes
                                ' in the Scene_ID slot. Level_or_Duration is not used here.
                                If PayLoad(1) = &H2 Then
                                    'if this is a sensor alarm report
                                    '13 83 6F 20 01
                                    If PayLoad.Length > 4 Then
                                        Set_New_Level_Enqueue(d, PayLoad(4), Command_Class, PayLoad, True, -1, "", PayLoad(3), False)
                                    End If
                                End If
                            End If
                        End If


                    Case CommandClasses.Types.SENSOR_BINARY
                        'Sensor Binary Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR BINARY")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)

                    Case CommandClasses.Types.SENSOR_MULTILEVEL
                        'Sensor MultiLevel Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR MULTILEVEL - CHECKING PAYLOAD")
                        End If
                        'look at the payload to decode the openzwave report
                        If Not PayLoad Is Nothing Then
                            If PayLoad.Length > 2 Then
                                ' Only a 31 05 payload gets through. The level still comes from
                                ' Level_or_Duration, not from the payload bytes.
                                If PayLoad(0) = &H31 Then
                                    If PayLoad(1) = &H5 Then
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR MULTILEVEL - PAYLOAD VALID")
                                        End If
                                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)
                                    End If
                                End If
                            End If
                        End If

                    Case CommandClasses.Types.MULTI_INSTANCE_CHANNEL
                        'Mutli instance Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: MULTI INSTANCE")
                        End If

                        'Now, since the polling of devices uses different class information we have to look at both the Multi-Instance device
                        'and the actual device itself.


                        ' now use SNL for this nodes multi instance child
                        If Not PayLoad Is Nothing Then
                            ' Both encapsulation branches read at least bytes 0 to 3, so payloads
                            ' of four bytes or fewer end handling here.
                            If PayLoad.Length > 4 Then 'commandclass.report for multi-instance
                            Else 'if not commandclass.report then no change caused by this
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Z-Wave Node Change for " & DeviceName(d) & " or node " & NodeID.ToString & ", for Multi-Instance.  Payload is empty or short.")
                                End If
                                Exit Select
                            End If
                        Else 'if not Payload() then no change caused by this
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                fDEBUG_ZW("Z-Wave Node Change for " & DeviceName(d) & " or node " & NodeID.ToString & ", for Multi-Instance.  Payload is empty or short.")
                            End If
                            Exit Select
                        End If

                        ' Only a 60 06 message is checked. The node's first device decides, or its
                        ' parent when that device lacks the ZWAVE misc flag. A failed lookup
                        ' leaves doesWantSoh False and the message stays multi-instance.
                        Dim doesWantSoh As Boolean = False

                        'if this is the soh and the parent is an 2Gig node then do not record alarm as soh
                        If PayLoad(0) = &H60 And PayLoad(1) = &H6 Then
                            Dim pd As DeviceClass = Nothing
                            Try
                                pd = Find_First_Device_Using_ZWave_NodeID(NodeID)
                            Catch pexp As Exception
                                pd = Nothing
                            End Try
                            If Not pd Is Nothing Then
                                If pd.MISC_Check(Global_Enums.dvMISC.ZWAVE) Then
                                    If Is2GigCT100(pd) Then
                                        doesWantSoh = True
                                    End If
                                Else
                                    Dim pp As DeviceClass = Nothing
                                    Try
                                        pp = Get_ZWave_Parent(pd)
                                    Catch pexp As Exception
                                        pp = Nothing
                                    End Try
                                    If Not pp Is Nothing Then
                                        If Is2GigCT100(pp) Then
                                            doesWantSoh = True
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' Arrays are references, so this rewrite of byte 1 also changes the
                        ' caller's PayLoad. It sends a 2Gig CT100 multi-instance message down the
                        ' multi-channel branch below instead of the multi-instance one.
                        If doesWantSoh Then PayLoad(1) = &HD
                        'MULTI_INSTANCE ENCAP
                        '06 04 31 04 05 01 00
                        If PayLoad(0) = &H60 And PayLoad(1) = &H6 Then

                            ' VB array bounds are inclusive, so pl holds PayLoad.Length - 3 bytes:
                            ' everything from byte 3 on. Example: 60 06 02 26 03 19 gives inst =
                            ' 2, inner class 0x26, pl = 26 03 19 and level = byte 5 = 0x19 (25).
                            Dim pl(PayLoad.Length - 4) As Byte
                            Array.Copy(PayLoad, 3, pl, 0, pl.Length)
                            Dim inst As Integer = PayLoad(2)
                            Dim cd As DeviceClass = Nothing
                            Try
                                cd = Find_Associated_Device_by_ccType(NodeID, PayLoad(3), inst, -1, -1)
                            Catch mi_exp As Exception
                                cd = Nothing
                            End Try
                            If cd Is Nothing Then
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Z-Wave Node Change for " & DeviceName(d) & ", Node " & NodeID.ToString & ", Multi-Instance class=" & Hex(PayLoad(3)) & ", Inst=" & inst.ToString & ", but the child device was not found.")
                                End If

                                Exit Select
                            End If
                            Dim this_p As Integer
                            ' The level is the byte after the inner class and command. With six
                            ' bytes or fewer there is no such byte, so the caller's
                            ' Level_or_Duration is used.
                            If PayLoad.Length > 5 Then this_p = PayLoad(5) Else this_p = Level_or_Duration
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: MULTI INSTANCE - Calling SNL for " & DeviceName(cd))
                            End If
                            ' The inner class from byte 3 and the unwrapped payload are passed, so
                            ' the child device sees a plain report for its own class and instance.
                            Set_New_Level_Enqueue(cd, this_p, PayLoad(3), pl, True, inst, "", -1, False)

                        ElseIf PayLoad(0) = &H60 And PayLoad(1) = &HD Then
                            ' Same idea, except includes endpoint (sub instance). We are supporting only instances for now
                            ' 60 0d 04 84 32 03 06 30 03 ff 
                            ' F1F2F3F4F5F6F7F8
                            ' F3 = Endpoint
                            ' F4 = CC Report
                            ' F5 + F6F7 - Payload
                            ' F8 - Tail

                            Dim pl(PayLoad.Length - 6) As Byte
                            ' pl holds PayLoad.Length - 5 bytes: bytes 4 through the
                            ' second-to-last. Byte 3 and the final tail byte are dropped. For the
                            ' example above, pl = 32 03 06 30 03.
                            Array.Copy(PayLoad, 4, pl, 0, pl.Length)
                            ' The high bit of byte 2 is masked off; in the example, 04 gives
                            ' instance 4.
                            Dim inst As Integer = PayLoad(2) And &H7F
                            Dim cc As CommandClasses.Types = pl(0)
                            Dim cd As DeviceClass = Nothing
                            Try
                                cd = Find_Associated_Device_by_ccType(NodeID, pl(0), inst, -1, -1)
                            Catch mi_exp As Exception
                                cd = Nothing
                            End Try
                            If cd Is Nothing Then
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Z-Wave Node Change for " & DeviceName(d) & ", Node " & NodeID.ToString & ", Multi-Channel class=" & Hex(PayLoad(4)) & ", Inst=" & inst.ToString & ", but the child device was not found.")
                                End If

                                Exit Select
                            End If
                            Dim this_p As Integer
                            ' In the example this is byte 6, 0x06. Shorter payloads fall back to
                            ' Level_or_Duration.
                            If PayLoad.Length > 6 Then this_p = PayLoad(6) Else this_p = Level_or_Duration
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: MULTI CHANNEL - Calling SNL for " & DeviceName(cd))
                            End If
                            ' The inner class pl(0), not MULTI_INSTANCE_CHANNEL, is passed on with
                            ' the unwrapped payload.
                            Set_New_Level_Enqueue(cd, this_p, pl(0), pl, True, inst, "", -1, False)
                        Else
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                fDEBUG_ZW("Z-Wave Node Change for " & DeviceName(d) & ", Node " & NodeID.ToString & ", Multi-Instance payload unknown: " & Hex(PayLoad(0)) & "-" & Hex(PayLoad(1)))
                            End If
                        End If

                    Case CommandClasses.Types.SCENE_ACTUATOR_CONF
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SCENE ACTUATOR CONF")
                        End If
                        ' The device's own class and instance are used, not SCENE_ACTUATOR_CONF.
                        Set_New_Level_Enqueue(d, Level_or_Duration, d.ZWave_CommandClass, PayLoad, True, d.ZWave_CommandClass_Instance, "", -1, False)

                    Case CommandClasses.Types.HAIL
                        'Hail Class  (if value is -1 then this is simply a hail, otherwise a real value
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            ' Only the -1 form acts. A HAIL carrying a real level changes nothing.
                            fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: HAIL")
                        End If
                        ' Level_or_Duration = -1 indicates that this is simply a hail for device status notification, and 
                        ' not an actual level change event from a triggered device type (most likely a controller)
                        If Level_or_Duration = -1 Then
                            'test for multiple zwave dev types that do not respond to the REQUEST_STATUS class -
                            'generating multiple status calls when they send out Hail commands has the potential of locking
                            'up the zwave driver queue
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                fDEBUG_ZW("Node change received HAIL from " & NodeID.ToString & ", " & DeviceName(d))
                            End If
                            ' d may be a parent, so its own node id is tested rather than NodeID.
                            ' Ids outside 1 to 255 are never checked against IgnoreHAIL and get no
                            ' status request.
                            Dim cNodeId As Integer = d.zwave_nodeid
                            If cNodeId > 0 And cNodeId < 256 Then
                                If Not IgnoreHAIL(cNodeId) Then
                                    If IsCooperSceneController(d) Or IsLevitonWallController(d) Or IsACTSceneController(d) Then 'These devices do not respond to the REQUEST_STATUS class
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("HAIL Ignored from node " & NodeID.ToString & ", device is a controller (" & DeviceName(d) & ")")
                                        End If
                                    Else
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("Received HAIL from " & NodeID.ToString & ", requesting status.")
                                        End If
                                        Request_Node_Level(d, True)
                                    End If
                                End If
                            End If
                        End If


                    Case CommandClasses.Types.BATTERY
                        'Battery Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: BATTERY")
                        End If
                        Set_New_Level_Enqueue(d, Level_or_Duration, Command_Class, PayLoad, True, -1, "", -1, False)

                    Case CommandClasses.Types.SCENE_ACTIVATION
                        'Scene Activation Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: SCENE ACTIVATION")
                        End If
                        Dim processScene = False
                        ' A Leviton wall controller repeating the last matched scene ID is
                        ' skipped. LastSceneSet is only written when a scene matches below.
                        If IsLevitonWallController(d) Then
                            If Not (Scene_ID = LastSceneSet) Then
                                processScene = True
                            End If
                        Else
                            processScene = True
                        End If
                        If processScene Then
                            WriteMon("Z-Wave Update", "BravoBex received a Scene Activation for scene ID " & Scene_ID.ToString & " from node " & NodeID.ToString, "")
                            Dim da() As DeviceClass = Nothing
                            Try
                                ' A lookup failure is treated as no devices, so the activation
                                ' only leaves the monitor entry.
                                da = Find_Associated_Devices(NodeID, Nothing)
                            Catch scn_exc As Exception
                                da = Nothing
                            End Try
                            Dim l As Integer
                            If Not (da Is Nothing) Then
                                If da.Length > 0 Then
                                    ' The loop reuses d, so after this point d no longer holds the
                                    ' reporting device.
                                    For Each d In da
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                            fDEBUG_ZW("Checking device " & DeviceName(d) & " for matching Scene IDs to scene: " & Scene_ID.ToString)
                                        End If
                                        ' Only devices supporting SCENE_CONTROLLER_CONF take part;
                                        ' all others are left unchanged.
                                        If NodeSupportsClass(d, CommandClasses.Types.SCENE_CONTROLLER_CONF) Then
                                            'NOTE: Manual scenes store the activation levels with the scene and DO NOT have automatic level reports
                                            ' to automatic zwave scenes for setting levels, which would require a RequestLevel() call 0 which is not supported
                                            Dim sss As clsZWScene = Nothing
                                            ' The empty string is stored back on the device, not
                                            ' just used locally.
                                            If d.ZWave_Scene_Manual Is Nothing Then d.ZWave_Scene_Manual = "" 'protection
                                            Dim s As Integer
                                            Dim ss() As String = Split(d.ZWave_Scene_Manual, ":")

                                            s = 0
                                            If d.ZWave_Scene_Is_Manual Then
                                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                                    fDEBUG_ZW("Checking manual scene for matching scene: " & Scene_ID.ToString & " manual scene data=" & d.ZWave_Scene_Manual)
                                                End If
                                                'First find the scene number
                                                If ss.Length > 0 Then 'That is first array element has the scene number
                                                    If ss(0) Is Nothing Then ss(0) = ""
                                                    ' Val stops at the first non-numeric character and
                                                    ' gives 0 when there is none. For example "12x"
                                                    ' gives 12 and "" gives 0. A result of 0 means no
                                                    ' scene, and the device is skipped.
                                                    s = Val(ss(0))
                                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                                        fDEBUG_ZW("Scene ID from manual scene is " & s)
                                                    End If
                                                End If
                                            Else
                                                Try
                                                    sss = GetZWaveScene(d.ZWave_Scene_Named)
                                                Catch exnZWScene As Exception
                                                    sss = Nothing
                                                End Try
                                                If Not sss Is Nothing Then
                                                    ' A stored scene number takes priority over
                                                    ' AspireScene. If neither is above 0, or the named
                                                    ' scene is not found, s stays 0.
                                                    If d.ZWave_Scene_Number > 0 Then
                                                        s = d.ZWave_Scene_Number
                                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                                            fDEBUG_ZW("Scene ID from saved scene (" & d.ZWave_Scene_Named & ") is " & s)
                                                        End If
                                                    ElseIf sss.AspireScene > 0 Then
                                                        s = sss.AspireScene
                                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                                            fDEBUG_ZW("Scene ID from Aspire Remote Controller scene (" & d.ZWave_Scene_Named & ") is " & s)
                                                        End If
                                                    End If
                                                End If
                                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                                    fDEBUG_ZW("Checking saved scene for matching scene: " & Scene_ID.ToString & " saved scene number=" & s.ToString)
                                                End If
                                            End If

                                            ' s = 0 means the device has no scene, so it is
                                            ' neither turned on nor off.
                                            If s > 0 Then 'We have a scene number
                                                If s = Scene_ID Then 'This matches an activated scene
                                                    'Set_New_Level might not be called with this, so we need to remember for Leviton wall controller
                                                    LastSceneSet = Scene_ID
                                                    LastSceneLevel = SWITCHED_ON
                                                    Set_New_Level_Enqueue(d, SWITCHED_ON, d.ZWave_CommandClass, PayLoad, True, d.ZWave_CommandClass_Instance, "", -1, False)
                                                    'set it to on
                                                    If (d.ZWave_Scene_Is_Manual And UBound(ss) >= 2) Then
                                                        ' Field 2 of the manual scene data is a comma list
                                                        ' of node-level-delay entries. Without it, only the
                                                        ' immediate ON above happens.
                                                        Dim s1() As String = Split(ss(2), ",")
                                                        For l = 0 To UBound(s1)
                                                            If Not s1(l) = "" Then
                                                                ' Each non-empty entry must have at least three
                                                                ' dash-separated fields: node, level, delay. Entries
                                                                ' with delay "0" are skipped here, and a node with
                                                                ' no device gets no event. Example: 12-255-30
                                                                ' schedules an action for node 12's first device
                                                                ' with level 255, 30 seconds from now.
                                                                Dim s2() As String = Split(s1(l), "-")
                                                                'the level is s2(1) - delay is s2(2)
                                                                If Not s2(2) = "0" Then
                                                                    'Build delayed action for long delay
                                                                    Dim d2 As DeviceClass = Find_First_Device_Using_ZWave_NodeID(Val(s2(0)))
                                                                    If Not d2 Is Nothing Then
                                                                        Dim eTemp As New ZWaveEvent ' added to the event engine by Add (ZWave_Events.vb)
                                                                        Dim aTemp As New EventActionClass
                                                                        eTemp.evref = GenEvRef()
                                                                        eTemp.actions = New Collection
                                                                        eTemp.ev_abs_time = trigger_type_values.TYPE_TIME
                                                                        eTemp.ev_days = &H7F

                                                                        ' The delay is in seconds from now. Time and date
                                                                        ' both come from startTime, so a delay past midnight
                                                                        ' lands on the next date. For example, 90 at
                                                                        ' 23:59:00 gives 00:00:30 on the following day.
                                                                        Dim startTime As Date = DateAdd(DateInterval.Second, Val(s2(2)), Now)
                                                                        eTemp.ev_time = Format(startTime, "T")
                                                                        eTemp.ev_date = FormatDateTime(startTime, DateFormat.ShortDate)
                                                                        eTemp.misc = 16
                                                                        eTemp.misc2 = 16
                                                                        ' The extra misc2 bit is set only while gCatchingUp
                                                                        ' is true.
                                                                        If (gCatchingUp) Then
                                                                            eTemp.misc2 = eTemp.misc2 Or 128
                                                                        End If
                                                                        aTemp.device_refs = d2.ref
                                                                        ' Level 255 uses device_command 2 with no dim value.
                                                                        ' Any other level uses command 4 with an absolute
                                                                        ' dim to Val of the level field.
                                                                        If s2(1) = 255 Then
                                                                            aTemp.device_command = 2
                                                                        Else
                                                                            aTemp.device_command = 4
                                                                            aTemp.device_dimto = device_dimto_value.DIMTO_ABSOLUTE
                                                                            aTemp.device_dimval = Val(s2(1))
                                                                        End If
                                                                        aTemp.action_type = action_type_value.ACTION_DEVICE
                                                                        aTemp.evref = eTemp.evref
                                                                        aTemp.action_order = 1
                                                                        eTemp.actions.Add(aTemp)
                                                                        eTemp.group = "Delayed Actions"
                                                                        eTemp.Name = MakeNameUnique(d2.Name & " (delayed action)")
                                                                        eTemp.ev_conditions = New ArrayListSync
                                                                        eTemp.Add()
                                                                        SaveConfigItem(Global_Enums.DBSaveWhat.Events, eTemp, False, 0)
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                Else
                                                    ' A device in a non-matching scene is only sent
                                                    ' level 0 when GetDeviceStatus returns 2. This is
                                                    ' the only call here with the last argument True.
                                                    If GetDeviceStatus(d.hc, d.dc) = 2 Then
                                                        'turn it off
                                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                                            fDEBUG_ZW("Calling SET_NEW_LEVEL from NodeChangeEvent for SCENE ON")
                                                        End If
                                                        Set_New_Level_Enqueue(d, 0, d.ZWave_CommandClass, PayLoad, True, d.ZWave_CommandClass_Instance, "", -1, True)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If

                    Case CommandClasses.Types.BASIC
                        'Basic Class
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC")
                        End If

                        'Keeping this special handling for UTEC switch for now
                        'General Purpose wall controller - sends lots of events, if the number of events goes above a threshold, tell it to go quiet
                        'For now basic to change HS device level...
                        If d.zwave_MFG_ID = &H5 And d.zwave_MFG_Prod_Type > &H4840 Then
                            ' For these devices only the node level is requested. The siren check
                            ' and the level-request reply below are skipped.
                            Request_Node_Level(d, True)
                        Else
                            ' The siren refresh runs first and does not replace the level handling
                            ' below; both happen.
                            If d.misc And dvMISC.ZWAVE Then
                                If d.zwave_MFG_ID = &H1E Then 'This is an Aeon siren
                                    If d.zwave_MFG_Prod_Type = &H2 And (d.zwave_MFG_Prod_ID = &H1 Or d.zwave_MFG_Prod_ID = &H2) Then
                                        If d.ZWave_SensorSubType = SWITCHED_ON_FULL Then
                                            GetAllLevels(d, eWaitOrNot.Wait, False, True)
                                        End If
                                    End If
                                End If
                            End If

                            ' Per the trace, level 2 with Scene_ID 2 is treated as the device
                            ' asking for its level. The reply goes to NodeID, the source node, not
                            ' to d's node id. And binds tighter than Or, so the test below is four
                            ' alternative manufacturer/product matches.
                            If Level_or_Duration = 2 And Scene_ID = 2 Then
                                'Just request the level of some devices when one of these devices wants to change levels
                                ' Either no response to a level request, or too many messages to respond to a basic set change message
                                If d.zwave_MFG_ID = &H1A And d.zwave_MFG_Prod_Type = &H5342 Or _
                                    d.zwave_MFG_ID = &H7A And d.zwave_MFG_Prod_Type = &H2 And d.zwave_MFG_Prod_ID = &H1 Or _
                                    d.zwave_MFG_ID = &H7A And d.zwave_MFG_Prod_Type = &H1 And d.zwave_MFG_Prod_ID = &H2 Or _
                                    d.zwave_MFG_ID = &H7A And d.zwave_MFG_Prod_Type = &H1 And d.zwave_MFG_Prod_ID = &H4 Then

                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - DEVICE REQUESTING LEVEL")
                                    End If

                                    Dim l As Integer

                                    'this is an aeon siren or gp wall wontroller
                                    l = GetDeviceValue(d.hc, d.dc)
                                    Dim msg2() As Byte
                                    ReDim msg2(2)
                                    msg2(0) = &H20
                                    msg2(1) = &H3
                                    ' Any stored value of 1 or more, including partial levels, is
                                    ' reported as SWITCHED_ON; anything below 1 is reported as 0.
                                    If l < 1 Then
                                        msg2(2) = 0
                                    Else
                                        msg2(2) = SWITCHED_ON
                                    End If
                                    SendRawBytes(NodeID, msg2, msg2.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                                Else
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - DEVICE REQUESTING LEVEL (RESPOND ON)")
                                    End If
                                    'We are repsonding with ON to whatever level the device is at. this is used on the Aeon motion device in our lab
                                    Dim msg() As Byte
                                    ' Every other device gets SWITCHED_ON whatever its stored
                                    ' level.
                                    ReDim msg(2)
                                    msg(0) = &H20
                                    msg(1) = &H3
                                    msg(2) = SWITCHED_ON
                                    SendRawBytes(NodeID, msg, msg.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                                End If

                            Else
                                ' Only Scene_ID 1 or 3 is forwarded to NodeChangeEvent_SetLevel;
                                ' any other value becomes -1.
                                If Scene_ID = 1 Or Scene_ID = 3 Then
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - BASIC REPORT WITH SCENE_id")
                                    End If
                                    NodeChangeEvent_SetLevel(d, NodeID, Level_or_Duration, Scene_ID)

                                Else 'write something to the log
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - BASIC REPORT")
                                    End If
                                    NodeChangeEvent_SetLevel(d, NodeID, Level_or_Duration, -1)
                                End If

                            End If
                        End If

                    Case Else
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                            fDEBUG_ZW("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - FALL THROUGH CALL")
                        End If
                        ' Classes without their own case go straight to NodeChangeEvent_SetLevel
                        ' with no scene ID.
                        NodeChangeEvent_SetLevel(d, NodeID, Level_or_Duration, -1)
                End Select

            End If

        Catch ex As ThreadAbortException

            ' silently close for thread aborts

        Catch exi As Exception
            ' Errors are logged and swallowed, and the exit trace below still runs.
            WriteMon("Error", "Z-Wave Node Level Change experienced an error(" & Erl.ToString & "): " & exi.Message, "")

        End Try

' Reached by the GoTo exits, by normal completion and after either catch. The Exit Sub in the
' APPLICATION_STATUS case is the one path that skips it.
NodeChangeEvent_Exit:


        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW("Z-Wave Node Change EXIT")
        End If


        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW("Z-Wave --------------------------------------------------------------------------------------------------------------------------------------------------------------")
        End If

    End Sub


#End Region

End Class
