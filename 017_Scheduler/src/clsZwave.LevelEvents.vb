' Handles Z-Wave level reports and polling for scheduler devices. A reported level goes through
' NodeChangeEvent_SetLevel, which records the event and queues the new level, except that
' multi-instance devices with manufacturer ID 64 are fully re-polled instead. Start/stop
' level-change notifications from one dimmer model are timed in NodeChangeEvent_LevelChange,
' turned into an estimated level, and sent down the same set path. GetAllLevels resolves a device
' to the node ID to poll and its associated devices, then hands each one to GetAllLevels_Process,
' which picks the get routine for its command class. Wake-up notifications are time-stamped and
' put on zwWakeUpQ.
Imports Scheduler.Classes
Imports System.Runtime.InteropServices

Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses

Partial Public Class clsZwave
    Inherits MarshalByRefObject

    'SWITCH_MULTILEVEL, BASIC, AND BINARY SWITCH COMMAND CLASS (certain methods will not be applied)
    Sub NodeChangeEvent_SetLevel(ByRef dv As DeviceClass, ByVal NodeID As Integer, ByVal level_or_duration As Integer, Optional ByVal Set_or_Report As Integer = -1)
        If (gDebug And debug.Z_Wave) = debug.Z_Wave Then
        End If
        If (gDebug And debug.Z_Wave) = debug.Z_Wave Then
        End If

        ' Any level report counts as a sign of life, so the poll failure counter is cleared first,
        ' including on the early-return path below.
        dv.Poll_Failures = 0
        ' Multi-instance devices with manufacturer ID 64 are not set from the reported value:
        ' every instance is re-read without waiting, and the Exit Sub skips the event and the
        ' enqueue below. Devices with that ID but without MULTI_INSTANCE fall through to the
        ' normal path.
        If dv.zwave_MFG_ID = 64 Then
            'IN case it missed the report (not sure if /controller delay, a busy network, or midified config file caused it).
            If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_INSTANCE) Then
                gZwave.GetAllLevels(dv, eWaitOrNot.DoNotWait, False, False)

                Exit Sub
            End If
        End If

        ' The event is recorded for the device reference before the level is queued.
        SetZwaveEvent(dv.ref, level_or_duration)

        If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("SET_NEW_LEVEL (2) called from NodeChangeEvent_SetLevel handling " & DeviceName(dv))
        ' The level is queued tagged with the BASIC command class whatever class reported it, and
        ' level_or_duration passes through unchanged.
        Set_New_Level_Enqueue(dv, level_or_duration, Zensys.ZWave.CommandClasses.Types.BASIC, Nothing, True, -1, "", -1, False)
        Exit Sub

    End Sub
    ''' <summary>
    ''' Turns a start/stop level-change pair into a level. The start records time, direction and
    ''' starting level on the node, and the stop measures the elapsed time and maps it to a level,
    ''' taking a full 100-point ramp as 3.5 seconds. Only the first Z-Wave device in the list with
    ''' this node ID is handled, because of the Exit Sub after the Select.
    ''' </summary>
    Sub NodeChangeEvent_LevelChange(ByVal NodeID As Integer, ByVal StartChange As Boolean, _
            ByVal Decrease As Boolean, ByVal Device_Level As Boolean, ByVal Start_Level As Integer, ByVal Command_Class As Zensys.ZWave.CommandClasses.Types)
        Dim FoundDV As DeviceClass = Nothing
        Dim found As clsDeviceEnumeration = Nothing
        found = DV_Request(DeviceList_Request.Get_Enumerator, "")
        If (gDebug And debug.Z_Wave) = debug.Z_Wave Then
            fDEBUG_ZW("Z-Wave Node LEVEL Change, ID: " & NodeID.ToString & " Decrease: " & Decrease.ToString & " command_class: " & Command_Class)
        End If
        ' Level changes reported under LOCK, binary switch or BASIC are ignored outright, so only
        ' the multilevel case below can do any work.
        If Command_Class = Zensys.ZWave.CommandClasses.Types.LOCK Or Command_Class = Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY_V1 Or Command_Class = Zensys.ZWave.CommandClasses.Types.BASIC Then Exit Sub
        Try
            If NodeID > 0 Then
                If DeviceListSL.Count = 0 Then Exit Sub
                Do Until found.Finished
                    FoundDV = found.GetNext
                    If FoundDV Is Nothing Then Continue Do
                    ' Empty slots, devices not flagged as Z-Wave, devices on other nodes and nodes
                    ' that InvalidNode rejects are all skipped.
                    If (FoundDV.misc And Enums.DeviceMisc1.ZWaveDevice) = 0 Then Continue Do
                    If FoundDV.zwave_nodeid <> NodeID Then Continue Do
                    If InvalidNode(NodeID) Then Continue Do
                    Select Case Command_Class
                        Case Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL_V1
                            ' Only this manufacturer/product-type pair is timed. Any other device
                            ' on this node reaches the Exit Sub with no change.
                            If FoundDV.zwave_MFG_ID = 26 And FoundDV.zwave_MFG_Prod_Type = 21314 Then
                                If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE"))
                                If StartChange Then
                                    ' A Date compared with Nothing is compared with its default
                                    ' value, so a default LevelChangeStart means no start is
                                    ' pending. A new start within 3000 ms of a pending one is
                                    ' ignored and keeps the first start's time and direction,
                                    ' while a pending start older than that is overwritten.
                                    If gZwave.zwave1.ZWNodes(NodeID).LevelChangeStart <> Nothing Then
                                        Dim duration As TimeSpan = Now.Subtract(gZwave.zwave1.ZWNodes(NodeID).LevelChangeStart)
                                        If duration.TotalMilliseconds < 3000 Then Exit Select
                                    End If
                                    '......................................................................................
                                    'Start
                                    '......................................................................................
                                    gZwave.zwave1.ZWNodes(NodeID).LevelChangeStart = Now
                                    gZwave.zwave1.ZWNodes(NodeID).LevelChangeDecrease = Decrease
                                    If Device_Level Then
                                        ' -1 marks the start level as unknown, which makes the
                                        ' stop branch work from the device's current value
                                        ' instead.
                                        gZwave.zwave1.ZWNodes(NodeID).LevelChangeStartLevel = -1
                                    Else
                                        gZwave.zwave1.ZWNodes(NodeID).LevelChangeStartLevel = Start_Level
                                    End If
                                    Exit Select
                                Else
                                    'Stop
                                    '......................................................................................
                                    If gZwave.zwave1.ZWNodes(NodeID).LevelChangeStart = Nothing Then Exit Select
                                    ' A stop with no pending start, whether the default value or
                                    ' MaxValue, is ignored.
                                    If gZwave.zwave1.ZWNodes(NodeID).LevelChangeStart = Date.MaxValue Then Exit Select
                                    Dim duration As TimeSpan = Now.Subtract(gZwave.zwave1.ZWNodes(NodeID).LevelChangeStart)
                                    If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": Time=" & duration.TotalMilliseconds.ToString)

                                    ' Clearing the start here means a repeated stop is ignored and
                                    ' the next start is always accepted.
                                    gZwave.zwave1.ZWNodes(NodeID).LevelChangeStart = Nothing
                                    ' Anything longer than 3.5 seconds is treated as a full ramp:
                                    ' a decrease lands on 1 and an increase on SWITCHED_ON_FULL.
                                    If duration.TotalSeconds > 3.5 Then
                                        If gZwave.zwave1.ZWNodes(NodeID).LevelChangeDecrease Then
                                            If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=1 (Hard)")
                                            NodeChangeEvent_SetLevel(FoundDV, NodeID, 1)
                                        Else
                                            If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=99 (Hard)")
                                            NodeChangeEvent_SetLevel(FoundDV, NodeID, SWITCHED_ON_FULL)
                                        End If
                                    Else
                                        Dim lvl As Integer
                                        ' Elapsed time is scaled so that 3500 ms equals 100
                                        ' points, and the Double result becomes an Integer on
                                        ' assignment. For example, 1750 ms gives 50 and 700 ms
                                        ' gives 20.
                                        lvl = (duration.TotalMilliseconds / 3500) * 100
                                        lvl = System.Math.Round(lvl, 0)
                                        If gZwave.zwave1.ZWNodes(NodeID).LevelChangeStartLevel < 0 Then
                                            Dim CurLevel As Integer
                                            Try
                                                ' If the device value cannot be read, 50 is used as
                                                ' the assumed current level.
                                                CurLevel = GetDeviceValue(FoundDV.hc, FoundDV.dc)
                                            Catch Ex As Exception
                                                CurLevel = 50
                                            End Try
                                            '......................................................................................
                                            'Start Level undefined, try approximating from the device's last known level
                                            '...................................................................
                                            If gZwave.zwave1.ZWNodes(NodeID).LevelChangeDecrease Then
                                                ' Example: a current level of 80 and a 1750 ms
                                                ' decrease give 80 - 50 = 30. A current level of 30
                                                ' gives -20, which is clamped to 1. An increase from
                                                ' 80 gives 130, which is clamped to
                                                ' SWITCHED_ON_FULL.
                                                lvl = CurLevel - lvl
                                                If lvl < 1 Then lvl = 1
                                            Else
                                                lvl = CurLevel + lvl
                                                If lvl > SWITCHED_ON_FULL Then lvl = SWITCHED_ON_FULL
                                            End If
                                            If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=" & lvl.ToString & " (Device=" & CurLevel.ToString & ")")
                                            NodeChangeEvent_SetLevel(FoundDV, NodeID, lvl)

                                        Else
                                            '......................................................................................
                                            'Start Level Defined by Device
                                            '...................................................................
                                            If gZwave.zwave1.ZWNodes(NodeID).LevelChangeDecrease Then
                                                ' The arithmetic is the same but starts from the
                                                ' level stored at the start notification. For
                                                ' example, a start level of 40 and a 1050 ms
                                                ' increase give 40 + 30 = 70.
                                                lvl = gZwave.zwave1.ZWNodes(NodeID).LevelChangeStartLevel - lvl
                                                If lvl < 1 Then lvl = 1
                                            Else
                                                lvl = gZwave.zwave1.ZWNodes(NodeID).LevelChangeStartLevel + lvl
                                                If lvl > SWITCHED_ON_FULL Then lvl = SWITCHED_ON_FULL
                                            End If
                                            If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("SWITCH MULTILEVEL LEVEL " & IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=" & lvl.ToString & " (Start=" & gZwave.zwave1.ZWNodes(NodeID).LevelChangeStartLevel.ToString & ")")
                                            NodeChangeEvent_SetLevel(FoundDV, NodeID, lvl)
                                        End If


                                    End If
                                End If
                            End If

                    End Select
                    ' The method leaves after the first matching device, whether or not that
                    ' device was handled.
                    Exit Sub
                Loop
            End If

        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' A thread abort is caught above without a log entry, while any other error is
            ' reported here and not rethrown.
            WriteMon("Error", "Z-Wave Node LevelChange experienced an error: " & ex.Message, "")
        End Try

    End Sub

    ''' <summary>
    ''' Stores the node ID with the time the notification arrived and queues it on zwWakeUpQ. The
    ''' node itself is not contacted here.
    ''' </summary>
    Public Sub WakeUpNotification_Queued(ByVal nodeid As Integer)
        Dim wuo As New WakeUp_Object
        wuo.NodeID = nodeid
        wuo.DateTime = Now
        Me.zwWakeUpQ.Enqueue(wuo)
    End Sub

#Region "Process Events from Web (sets) and Devices (reports)"
    ''' <summary>
    ''' Polls a device and its related devices. It resolves the node ID to poll, finds the devices
    ''' associated with it, and sends each one to GetAllLevels_Process with its own command class
    ''' and instance. eWait and no_queue pass through unchanged, and SkipHSM100Motion only affects
    ''' motion children of an HSM100.
    ''' </summary>
    Public Sub GetAllLevels(ByRef dv As DeviceClass, ByVal eWait As eWaitOrNot, Optional ByVal no_queue As Boolean = False, Optional ByVal SkipHSM100Motion As Boolean = False)
        If dv Is Nothing Then Exit Sub

        Dim ChildDev() As DeviceClass
        Dim Parent As DeviceClass = Nothing
        Dim ParentNodeID As Integer
        Dim isHSM100 As Boolean = False
        Try
            'Get the parent device (or current device)
            If (dv.misc And Enums.DeviceMisc1.POWER_MANAGEMENT) Or InvalidNode(dv.zwave_nodeid) Then
                Try
                    Parent = Get_ZWave_Parent(dv)
                Catch Ex As Exception
                    Parent = Nothing
                End Try
                If Parent IsNot Nothing Then ParentNodeID = Parent.zwave_nodeid
            Else
                ParentNodeID = dv.zwave_nodeid
            End If
            ' Without a usable node ID nothing is polled, and only a warning is logged.
            If InvalidNode(ParentNodeID) Then
                WriteMon("Warning", "Could not poll " & DeviceName(dv) & " as the parent Node ID could not be determined.", "")
                Exit Sub
            End If
        Catch Ex As Exception
            WriteMon("Error", "In GetAllLevels for " & DeviceName(dv) & ", Exception getting parent and/or Node ID: " & Ex.Message, "")
            Exit Sub
        End Try

        'Begin Exclusions
        If IsHSM101(dv) Then Exit Sub
        ' isHSM100 matters only together with SkipHSM100Motion in the child loop below.
        isHSM100 = (clsZwave.IsHSM100(dv) Or (IsHSM101(dv)))
        'End Exclusions

        Try


            Try
                ' Children are looked up from the parent device when one was found, and otherwise
                ' from dv itself.
                ChildDev = Find_Associated_Devices(ParentNodeID, IIf(Parent IsNot Nothing, Parent, dv))
            Catch Ex As Exception
                WriteMon("Error", "Exception in Get All Levels while retrieving child devices: " & Ex.Message, "")
                ChildDev = Nothing
            End Try

            ' A missing or empty child list is only logged in debug mode, and it sends dv down the
            ' single-device branch below.
            If ChildDev Is Nothing Then
                If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("Get_All_Levels called for " & DeviceName(dv) & ", but no child devices were found.")
            Else
                If ChildDev.Length < 1 Then
                    If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("Get_All_Levels called for " & DeviceName(dv) & ", but no child devices were found.")
                End If

            End If
        Catch Ex As Exception
            WriteMon("Error", "In GetAllLevels for " & DeviceName(dv) & ", Exception getting child devices: " & Ex.Message, "")
            Exit Sub
        End Try

        Dim CurrentChildDev As DeviceClass = Nothing
        If ChildDev IsNot Nothing AndAlso ChildDev.Length > 0 Then

            'do via root and children
            If ChildDev.Length > 0 Then
                Try
                    ' An exception for one child ends the whole method, so later children and the
                    ' root step are skipped.
                    For Each CurrentChildDev In ChildDev
                        If CurrentChildDev IsNot Nothing Then


                            ' Only children flagged POWER_MANAGEMENT whose command class passes
                            ' Valid_Device_Command_Class are polled, and other children are passed
                            ' over.
                            If ((CurrentChildDev.misc And Enums.DeviceMisc1.POWER_MANAGEMENT) <> 0) Then


                                'poll ALL child devices
                                If ZWave_Devices.Valid_Device_Command_Class(CurrentChildDev.ZWave_CommandClass) Then
                                    ' With SkipHSM100Motion set on an HSM100, motion children are
                                    ' not polled, whether they are identified by sensor type or by
                                    ' the SENSOR_BINARY_V1 class.
                                    If isHSM100 And SkipHSM100Motion And (CurrentChildDev.ZWave_SensorType = Enums.VGM.SENSOR_BINARY_MOTION_2 Or CurrentChildDev.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY_V1) Then
                                        'HSM100, VGM240 Don't process motion reports nor Poll.. but the HSM100 will send a report on report timeout
                                        If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("NOT Getting level for command class " & CurrentChildDev.ZWave_CommandClass.ToString & ", on Node " & ParentNodeID.ToString & " (" & DeviceName(CurrentChildDev) & "), Inst=" & CurrentChildDev.ZWave_CommandClass_Instance.ToString & " due to HSM100 exclusion.")
                                        If (gDebug And debug.Z_Wave) = debug.Z_Wave Then
                                        End If
                                    Else
                                        If (gDebug And debug.Z_Wave) = debug.Z_Wave Then fDEBUG_ZW("Getting level for command class " & CurrentChildDev.ZWave_CommandClass.ToString & ", on Node " & ParentNodeID.ToString & " (" & DeviceName(CurrentChildDev) & "), Inst=" & CurrentChildDev.ZWave_CommandClass_Instance.ToString)
                                        GetAllLevels_Process(ParentNodeID, eWait, CurrentChildDev.ZWave_CommandClass, CurrentChildDev.ZWave_CommandClass_Instance, CurrentChildDev, no_queue)
                                    End If


                                End If ' Zwave_Device_Command_CLass valid

                            End If

                        End If 'currentchild <> nothing
                    Next
                Catch Ex As Exception
                    WriteMon("Error", "In GetAllLevels for " & DeviceName(dv) & ", Exception getting level for child " & IIf(CurrentChildDev IsNot Nothing, DeviceName(CurrentChildDev), "") & ": " & Ex.Message, "")
                    Exit Sub
                End Try
            End If
        Else
            'do the same device only 
            Try
                ' This runs when the child lookup returned Nothing or an empty array, so dv is
                ' polled alone.
                If ZWave_Devices.Valid_Device_Command_Class(dv.ZWave_CommandClass) Then
                    GetAllLevels_Process(ParentNodeID, eWait, dv.ZWave_CommandClass, dv.ZWave_CommandClass_Instance, dv, no_queue)
                End If

            Catch Ex As Exception
                WriteMon("Error", "In GetAllLevels for " & DeviceName(dv) & ", Exception getting level for same device: " & Ex.Message, "")
                Exit Sub
            End Try
        End If

        'in any case, also do the root device
        If ZWave_Devices.Valid_Device_Command_Class(dv.ZWave_CommandClass) Then
            ' After either branch, dv is polled again itself when its command class is thermostat
            ' mode, setpoint or setback. No other class gets this root step.
            Select Case dv.ZWave_CommandClass
                Case Zensys.ZWave.CommandClasses.Types.THERMOSTAT_MODE, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETPOINT, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETBACK
                    Try
                        GetAllLevels_Process(ParentNodeID, eWait, dv.ZWave_CommandClass, dv.ZWave_CommandClass_Instance, dv, no_queue)
                    Catch Ex As Exception
                        WriteMon("Error", "In GetAllLevels (ROOT) for " & DeviceName(dv) & ", Exception getting level for same device: " & Ex.Message, "")
                        Exit Sub
                    End Try

            End Select
        End If

    End Sub
    ''' <summary>
    ''' Polls one device for one command class. When dv is not supplied, it is looked up by node,
    ''' class and instance, and because dv is ByRef the found device is written back to the caller's
    ''' variable. If no device is found, the method returns without polling.
    ''' </summary>
    Public Sub GetAllLevels_Process(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, ByVal ccType As Zensys.ZWave.CommandClasses.Types, Optional ByVal Instance As Integer = -1, Optional ByRef dv As DeviceClass = Nothing, Optional ByVal no_queue As Boolean = False)
        Dim WhatWereDoing As String
        ' WhatWereDoing tracks the current step for the outer Catch, which logs that text but not
        ' the exception message.
        WhatWereDoing = "Finding " & NodeID.ToString & " child device of class " & ccType.ToString
        Try
            If dv Is Nothing Then
                Try
                    dv = Find_Associated_Device_by_ccType(NodeID, ccType, Instance, -1, -1)
                Catch Ex As Exception
                    dv = Nothing
                End Try

            End If
            If dv Is Nothing Then Exit Sub
            WhatWereDoing = "Getting: " & ccType.ToString
            Select Case ccType
                Case Zensys.ZWave.CommandClasses.Types.ALARM
                    If dv IsNot Nothing Then
                        ' For manufacturer &H3B, the decoded product code decides: only the two
                        ' keypad codes get the four alarm-type gets below, and other products with
                        ' that ID get nothing. Other manufacturers use the V2 alarm get, and only
                        ' when the sensor type is above zero.
                        If dv.zwave_MFG_ID = &H3B Then
                            Dim Key_Product As String = ""
                            Key_Product = ZWave_Devices.Schlage_Decode(dv, ZWave_Devices.Schlage_Decode_Enum.Product)
                            If Not String.IsNullOrEmpty(Key_Product) Then
                                If (Key_Product.Trim = "cKPD" Or Key_Product.Trim = "cKPL") Then
                                    Get_Set_Alarm_V1(dv, &H90, no_queue, Nothing) 'keypad--all keys--do not report door state changes on these sets.
                                    Get_Set_Alarm_V1(dv, &H30, no_queue, Nothing) 'home security--intrusion
                                    Get_Set_Alarm_V1(dv, &H60, no_queue, Nothing)
                                    Get_Set_Alarm_V1(dv, 112, no_queue, Nothing)
                                End If
                            End If
                        ElseIf dv.ZWave_SensorType > 0 Then
                            ' The device's sensor type is passed as both alarm arguments.
                            Get_Set_Alarm_V2(dv, dv.ZWave_SensorType, dv.ZWave_SensorType, no_queue, Nothing)
                        End If
                    End If

                Case Zensys.ZWave.CommandClasses.Types.BATTERY
                    Get_Set_Battery_Level(dv, eWait, no_queue, Nothing)

                Case Zensys.ZWave.CommandClasses.Types.BASIC_Window_Covering
                    Get_Set_BasicWindow(dv, eWait, no_queue, Nothing)

                Case Zensys.ZWave.CommandClasses.Types.CLIMATE_CONTROL_SCHEDULE
                    Get_Set_Climate_Control_Schedule_Override(dv, no_queue)
                Case Zensys.ZWave.CommandClasses.Types.DOOR_LOCK
                    Get_Set_Door_Lock(dv, eWait, no_queue, Nothing)
                Case Zensys.ZWave.CommandClasses.Types.LOCK
                    Get_Set_Lock(dv, eWait, no_queue, Nothing)

                Case Zensys.ZWave.CommandClasses.Types.METER
                    Get_Set_Meter(dv, eWait, no_queue, Nothing)

                Case Zensys.ZWave.CommandClasses.Types.METER_PULSE
                    Get_Set_Meter_Pulse(dv, eWait, no_queue, Nothing)

                ' MTP_WINDOW_COVERING and SIMPLE_AV_CONTROL have empty cases, so those classes
                ' poll nothing.
                Case Zensys.ZWave.CommandClasses.Types.MTP_WINDOW_COVERING
                Case Zensys.ZWave.CommandClasses.Types.SENSOR_ALARM
                    Get_Set_SensorAlarm(dv, dv.ZWave_SensorType, no_queue, Nothing)

                Case Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY_V1
                    Get_Set_SensorBinary(dv, eWait, no_queue, Nothing)

                Case Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL
                    Get_Set_SensorMultilevel(dv, eWait, no_queue, Nothing)

                Case Zensys.ZWave.CommandClasses.Types.SIMPLE_AV_CONTROL
                ' Binary and multilevel switches share one get routine.
                Case Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY_V1, Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL_V1
                    Get_Set_Switch(dv, eWait, no_queue, Nothing)
                Case Zensys.ZWave.CommandClasses.Types.THERMOSTAT_MODE, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETPOINT, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETBACK
                    ' Thermostat classes are polled through ThermPlug rather than directly.
                    ' Thermostats are scanned from 1 to NThermostats, and the first whose device
                    ' has this node ID is polled, queued or not according to no_queue.
                    If ThermPlug IsNot Nothing Then
                        Dim nThermostats As Integer
                        nThermostats = ThermPlug.NThermostats()
                        Dim thermnum As Integer
                        For thermnum = 1 To nThermostats
                            Dim objStat As HSPI_ZWAVETHERM.Thermostat = Nothing
                            Try
                                ' A thermostat that cannot be fetched is skipped.
                                objStat = ThermPlug.StatObj(thermnum)
                            Catch Ex As Exception
                                objStat = Nothing
                            End Try
                            If objStat IsNot Nothing AndAlso objStat.dv IsNot Nothing Then
                                If objStat.dv.zwave_nodeid = NodeID Then
                                    Try
                                        If no_queue Then
                                            objStat.PollNoQueue()
                                        Else
                                            objStat.Poll()
                                        End If
                                        ' Exit For runs only after a successful poll. If polling
                                        ' throws, the error is logged and the scan goes on to the
                                        ' next thermostat with the same node ID check.
                                        Exit For
                                    Catch Ex As Exception
                                        WriteMon("Error", "Exception polling Z-Wave thermostat at node " & (dv.zwave_nodeid).ToString & ": " & Ex.Message, "")
                                    End Try
                                End If
                            End If
                        Next
                    End If

            End Select
        Catch Ex As Exception
            WriteMon("Error", "Exception in Getting Level (Process), Status=" & WhatWereDoing, "")
        End Try
    End Sub
#End Region

End Class
