' Runs and programs Z-Wave scenes for the scheduler, and supplies node lookups, value decoding and
' a neighbour rating. Saved scenes are records in Global_Lists.ZWaveScenesSL. Manual scenes are a
' "SceneID:RampRate:Node-Level-Delay-Flag,..." string on a button device. Both are split into
' members that support scene actuator configuration, which share one Scene Activate command sent
' to a comma-separated node list, and plain devices, which get per-node Basic or switch commands.
' Programming a manual scene writes it into the controller, its scene-capable members and the
' button's association group, and waits between back-to-back programming of the same controller.
' Devices are found by "K"+ref in the global device list or by enumerating for a node ID, and
' command interfaces are chosen from each node's RemoteInterface in the main interface's node
' table.
Option Strict Off
Option Explicit On

Imports System.Threading


#Region " ZWave_Utils Module"

''' <summary>
''' Option Strict Off above lets Val results, Double powers and Integer-valued bit tests such as "If
''' (x And 128)" be used as Integer and Boolean without casts; a non-zero And result counts as True.
''' </summary>
Module ZWave_Utils

#Region "Executing Z-Wave Controller Scenes"

    ''' <summary>
    ''' One target of a scene command: node ID, level to send and the device record it came from.
    ''' Lists of these are passed to the gZwave Set_Basic_Real, Set_SwitchBinary_Real and
    ''' Set_SwitchMultilevel_Real methods. The code below wraps a single pair in its own list
    ''' whenever each node needs its own level.
    ''' </summary>
    Friend Structure ScenePair
        ''' <summary>
        ''' Level for this node; left at 0 for scene-capable members in the controller-scene path,
        ''' since those nodes are driven by the scene number instead.
        ''' </summary>
        Dim Level As Integer
        Dim Node As Integer
        ''' <summary>
        ''' Device record the node came from; left as Nothing for manual-scene entries, which carry
        ''' only the node and level parsed from text.
        ''' </summary>
        Dim dv As Scheduler.Classes.DeviceClass
    End Structure

    ''' <summary>
    ''' Runs a saved scene record directly. Each member's device is sorted into scene-capable nodes,
    ''' thermostats and plain devices. On activation, scene-capable nodes share one Scene Activate,
    ''' plain devices get their stored level per node, and thermostats get mode, setpoint and fan
    ''' mode. Deactivation sends level 0 and leaves thermostats alone. Returns False when the record
    ''' is empty, has no usable scene ID, or the summed status of the gZwave calls is negative.
    ''' </summary>
    Public Function Execute_ZWave_Saved_Scene(ByRef Scene As clsZWScene, ByVal Activate As Boolean, ByRef SEND_OPTIONS As Long, ByVal No_Queue As Boolean) As Boolean

        ' A record that is Nothing, has a null member array or has an empty member array ends the
        ' call with False before any command is sent.
        If Scene Is Nothing Then Return False
        If Scene.AllSceneData_Array Is Nothing Then Return False
        If Scene.AllSceneData_Array.Length < 1 Then Return False


        'device, level -- Activate
        'device          -- De-Activate
        Dim sceneData As clsZWSceneData = Nothing
        Dim dv As Classes.DeviceClass = Nothing

        Dim z_Level_Nodes As New List(Of ScenePair)
        Dim SW_Level_Nodes As New List(Of ScenePair)
        Dim MS_Level_Nodes As New List(Of ScenePair)
        Dim Dev_Level_Nodes As New List(Of ScenePair)
        Dim Dev_NodesSB As String = ""

        Dim Dev_Level_SW_Nodes As New List(Of ScenePair)
        Dim Dev_Level_MS_Nodes As New List(Of ScenePair)

        Dim ThermScenes As New List(Of clsZWSceneData)

        ' Running sum of the status values returned by each gZwave command. Only its sign is used
        ' at the end, where a total below zero makes the call return False.
        Dim dstat As Integer = 0

        Dim SceneNum As Integer

        ' AspireScene is tried before HomeScene here, and each is used only if it is in 1..255.
        ' Get_Controller_SceneNumber and the controller-scene path check them in the opposite
        ' order, and they allocate a new ID instead of failing. Example: AspireScene 0 and
        ' HomeScene 12 give scene 12; both 0 logs a warning and returns False.
        If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then
            SceneNum = Scene.AspireScene
        ElseIf Scene.HomeScene > 0 And Scene.HomeScene < 256 Then
            SceneNum = Scene.HomeScene
        Else
            Global_Utils.WriteMon("Warning", "Could not execute saved scene " & Scene.SceneName & ", Could not resolve Aspire or Home Scene ID Number.", "")
            Return False
        End If

        'save All scene data devices into the above lists
        For I_Scenedata = 0 To Scene.AllSceneData_Array.Length - 1

            sceneData = Scene.AllSceneData_Array(I_Scenedata)
            If sceneData Is Nothing Then Continue For

            ' The device list is keyed by "K" plus the device ref. A missing key throws and the
            ' exception is swallowed, so members whose device no longer exists are skipped without
            ' a message.
            dv = Nothing
            Try
                dv = Global_Lists.DeviceListSL("K" & sceneData.dvRef.ToString)
            Catch : End Try
            If dv Is Nothing Then Continue For

            ' Members that support Scene Actuator Configuration are driven by scene number, and
            ' their node IDs build the comma list for Scene Activate (nodes 4 and 9 give "4,9").
            ' Each one is also filed by switch type, so deactivation can use the matching switch
            ' command.
            If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF) Then '0x2C

                If String.IsNullOrEmpty(Dev_NodesSB) Then
                    Dev_NodesSB = dv.zwave_nodeid.ToString
                Else
                    Dev_NodesSB = Dev_NodesSB & "," & dv.zwave_nodeid.ToString
                End If


                Dim NodeLevel As New ScenePair
                NodeLevel.Level = sceneData.Level
                NodeLevel.Node = dv.zwave_nodeid
                NodeLevel.dv = dv

                Try
                    z_Level_Nodes.Add(NodeLevel)
                Catch : End Try
                ' Binary is tested first, so a node reporting both switch classes goes only into
                ' the binary list. A node with neither class is only in z_Level_Nodes, which makes
                ' deactivation fall back to Basic for the whole group.
                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY) Then ' 0x25
                    Try
                        SW_Level_Nodes.Add(NodeLevel)
                    Catch : End Try
                ElseIf dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then '0x26
                    Try
                        MS_Level_Nodes.Add(NodeLevel)
                    Catch : End Try
                End If

            ElseIf dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Or dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT Then
                'A Scene has been saved for a ThermType device

                If Not gZwave.IsDanfossRadiator(dv) Then
                    ' Thermostats are kept as raw scene data rather than ScenePairs, because their
                    ' mode, setpoint and fan mode are applied later through ThermPlug. Devices
                    ' matched by the gZwave radiator check are left out entirely.
                    ThermScenes.Add(sceneData)
                End If

            Else

                ' Every other device is a plain member that gets its own stored level. The
                ' binary/multilevel split below decides whether a type-specific switch command or
                ' Basic is used.
                Dim NodeLevel As New ScenePair
                NodeLevel.Level = sceneData.Level
                NodeLevel.Node = dv.zwave_nodeid
                NodeLevel.dv = dv

                Try
                    Dev_Level_Nodes.Add(NodeLevel)
                Catch : End Try
                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY) Then ' 0x25
                    Try
                        Dev_Level_SW_Nodes.Add(NodeLevel)
                    Catch : End Try
                ElseIf dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then '0x26
                    Try
                        Dev_Level_MS_Nodes.Add(NodeLevel)
                    Catch : End Try
                End If

            End If

        Next

        If z_Level_Nodes.Count > 0 Then

            If Activate Then

                ' The level in this debug line comes from the last scene-data entry read by the
                ' loop, not from each node; Set_Scene_Activate itself takes no level argument.
                Global_Utils.fDEBUG_ZW("Activating SAVED scene " & SceneNum.ToString & " on nodes " & Dev_NodesSB & " to Level " & If(sceneData Is Nothing, "?", sceneData.Level.ToString) & " at Ramp Rate " & Scene.RampRate.ToString)
                ' One Scene Activate covers all scene-capable nodes at the record's ramp rate. Its
                ' status is added to dstat like every other command.
                dstat += gZwave.Set_Scene_Activate(Dev_NodesSB, SceneNum, Scene.RampRate, No_Queue)

            Else

                Global_Utils.fDEBUG_ZW("DE-Activating SAVED scene " & SceneNum.ToString & " on nodes " & Dev_NodesSB)

                'De-Activate scene
                If z_Level_Nodes.Count = SW_Level_Nodes.Count + MS_Level_Nodes.Count Then
                    ' Switch-specific "off" commands are used only when every scene-capable node
                    ' is binary or multilevel. Example: 3 nodes, 2 binary and 1 multilevel,
                    ' satisfy 3 = 2 + 1, so two switch commands are sent. If even one node has
                    ' neither class, Basic level 0 goes to the whole list instead.
                    dstat += gZwave.Set_SwitchBinary_Real(0, SW_Level_Nodes, No_Queue, True)
                    dstat += gZwave.Set_SwitchMultilevel_Real(0, MS_Level_Nodes, No_Queue, True)
                Else
                    dstat += gZwave.Set_Basic_Real(0, z_Level_Nodes, No_Queue, True)
                End If
            End If
        End If

        ' now send a command to any devices we need to set to individual levels

        If Dev_Level_Nodes IsNot Nothing Then
            If Dev_Level_Nodes.Count > 0 Then
                ' The same all-or-nothing test applies to plain devices. If each one is binary or
                ' multilevel, the switch classes are used; otherwise the Basic path in the else
                ' branch handles the whole group.
                If Dev_Level_Nodes.Count = Dev_Level_SW_Nodes.Count + Dev_Level_MS_Nodes.Count Then
                    If Activate Then
                        For Each Z_Node In Dev_Level_Nodes
                            Try
                                Global_Utils.fDEBUG_ZW("Activating SAVED scene " & SceneNum.ToString & " on non-Scene device node " & Z_Node.Node.ToString & " to Level " & Z_Node.Level.ToString)
                                ' Each node gets its own single-element list because levels differ
                                ' per node, while each setter call takes one level for its whole
                                ' list.
                                Dim zp_tmp As New List(Of ScenePair)
                                zp_tmp.Add(Z_Node)
                                If Z_Node.dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then ' 0x26
                                    dstat += gZwave.Set_SwitchMultilevel_Real(Z_Node.Level, zp_tmp, No_Queue, True)
                                Else
                                    dstat += gZwave.Set_SwitchBinary_Real(Z_Node.Level, zp_tmp, No_Queue, True)
                                End If
                            Catch : End Try

                        Next

                    Else
                        ' The node list in this log line is Dev_NodesSB, which holds only the
                        ' scene-capable node IDs collected above, not these plain devices.
                        Global_Utils.fDEBUG_ZW("DE-Activating SAVED scene (non-Scene devices) " & SceneNum.ToString & " on nodes " & Dev_NodesSB)

                        ' Level 0 goes to the binary and multilevel lists in two calls, one per
                        ' switch class, and both statuses are added to dstat.
                        dstat += gZwave.Set_SwitchBinary_Real(0, Dev_Level_SW_Nodes, No_Queue, True)
                        dstat += gZwave.Set_SwitchMultilevel_Real(0, Dev_Level_MS_Nodes, No_Queue, True)

                    End If

                Else

                    ' legacy code
                    If Activate Then
                        For Each Z_Node In Dev_Level_Nodes
                            Try
                                Global_Utils.fDEBUG_ZW("Activating SAVED scene " & SceneNum.ToString & " on non-Scene device node " & Z_Node.Node.ToString & " to Level " & Z_Node.Level.ToString)
                                Dim zp_tmp As New List(Of ScenePair)
                                zp_tmp.Add(Z_Node)
                                ' Basic Set carries each node's stored level. It is used for every
                                ' plain member here, because at least one member lacks both switch
                                ' classes.
                                dstat += gZwave.Set_Basic_Real(Z_Node.Level, zp_tmp, No_Queue, True)
                            Catch : End Try

                        Next

                    Else
                        Global_Utils.fDEBUG_ZW("DE-Activating SAVED scene " & SceneNum.ToString)
                        dstat += gZwave.Set_Basic_Real(0, Dev_Level_Nodes, No_Queue, True)
                    End If


                End If

            End If
        End If

        'handle any Z-Wave Thermostat devices
        If Activate Then
            ' Thermostat settings are applied only on activation and only when the thermostat
            ' plug-in object exists; deactivating a scene leaves thermostats in their current
            ' state.
            If Not Global_Vars.ThermPlug Is Nothing Then
                If Not ThermScenes Is Nothing Then
                    If ThermScenes.Count >= 1 Then
                        For Each sceneData In ThermScenes
                            If sceneData IsNot Nothing AndAlso sceneData.ThermScene IsNot Nothing Then
                                ' GetThermByAddress maps the saved Z-Wave node ID to ThermPlug's
                                ' thermostat index. A value of 0 or less means no match, and that
                                ' member is skipped.
                                Dim Therm As Integer = Global_Vars.ThermPlug.GetThermByAddress(sceneData.ThermScene.ZWNodeID)
                                If Therm > 0 Then
                                    'Set the saved scene values to the device - mode, fan mode, setpoint
                                    Dim Stat As Scheduler.HSPI_ZWAVETHERM.Thermostat = Nothing
                                    Try
                                        'Get ref to the stat object for this device
                                        Stat = Global_Vars.ThermPlug.StatObj(Therm)
                                    Catch ex As Exception
                                        Stat = Nothing
                                    End Try
                                    If Not Stat Is Nothing Then
                                        ' The mode is applied only when the stored value is a
                                        ' member of ZW_Therm_Modes. The setpoint is nested under
                                        ' this test, so an undefined mode also suppresses the
                                        ' setpoint.
                                        If [Enum].IsDefined(GetType(ZwaveAPI.ZW_Therm_Modes), sceneData.ThermScene.ThermMode) Then
                                            Global_Utils.fDEBUG_ZW("Scene activation is setting the thermostat mode to " & CType(sceneData.ThermScene.ThermMode, [Enum]).ToString)
                                            Global_Vars.ThermPlug.HS_CmdSetZWaveMode(Therm, sceneData.ThermScene.ThermMode, No_Queue, 1)
                                            Dim DoSetPoint As Boolean = False
                                            ' The setpoint is range-checked against ThermPlug's
                                            ' absolute limits in the thermostat's own scale:
                                            ' Celsius limits when Stat.Scale is C, Fahrenheit
                                            ' limits otherwise. Example: a saved 72 on a Celsius
                                            ' thermostat is sent only if 72 lies between
                                            ' gAbsMinTempC and gAbsMaxTempC. Values out of range
                                            ' are logged and not sent.
                                            If Stat.Scale = Scheduler.HSPI_ZWAVETHERM.Thermostat.TS.C Then
                                                If sceneData.ThermScene.ThermSetpoint >= Global_Vars.ThermPlug.gAbsMinTempC And sceneData.ThermScene.ThermSetpoint <= Global_Vars.ThermPlug.gAbsMaxTempC Then
                                                    DoSetPoint = True
                                                End If
                                            Else
                                                If sceneData.ThermScene.ThermSetpoint >= Global_Vars.ThermPlug.gAbsMinTempF And sceneData.ThermScene.ThermSetpoint <= Global_Vars.ThermPlug.gAbsMaxTempF Then
                                                    DoSetPoint = True
                                                End If
                                            End If

                                            If DoSetPoint Then
                                                Global_Utils.fDEBUG_ZW("Scene activation is setting the thermostat setpoint to " & sceneData.ThermScene.ThermSetpoint.ToString)
                                                Global_Vars.ThermPlug.HS_CmdSetSetPoint(Therm, sceneData.ThermScene.ThermSetpoint, sceneData.ThermScene.ThermMode, No_Queue)
                                            Else
                                                Global_Utils.fDEBUG_ZW("Scene activation is NOT setting the thermostat setpoint to " & sceneData.ThermScene.ThermSetpoint.ToString & " because it is outside the allowed ranges.")
                                            End If

                                        End If
                                    Else
                                        Global_Utils.fDEBUG_ZW("Scene activation is NOT setting the thermostat setpoint to " & sceneData.ThermScene.ThermSetpoint.ToString & " because the thermostat object could not be found.")
                                    End If
                                    ' The fan mode sits outside the Stat check. It is still sent
                                    ' when the thermostat object lookup failed, as long as the
                                    ' stored value is a defined ZW_Therm_Fan_Modes member.
                                    If [Enum].IsDefined(GetType(ZwaveAPI.ZW_Therm_Fan_Modes), sceneData.ThermScene.ThermFanMode) Then
                                        Global_Utils.fDEBUG_ZW("Scene activation is setting the thermostat fan mode to " & CType(sceneData.ThermScene.ThermFanMode, [Enum]).ToString)
                                        Global_Vars.ThermPlug.HS_CmdSetFan(Therm, sceneData.ThermScene.ThermFanMode, No_Queue, 1)
                                    End If

                                End If
                            End If
                        Next

                    End If
                End If
            End If
        End If

        ' Because statuses are summed, a negative result can be offset by positive ones; only a
        ' total below zero gives False.
        If dstat < 0 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Reads and updates the indicator value of an LED scene controller, where bits 0 to 4
    ''' correspond to buttons 1 to 5. With QueryOnly it reports whether the calling button's bit is
    ''' set. Otherwise it sets or clears that bit and writes the whole value back. Returns False for
    ''' devices rejected by the clsZwave LED-controller check, for an unresolvable node, for an
    ''' unreadable indicator, and on any exception.
    ''' </summary>
    Public Function Set_Cooper_LEDs(ByRef dv As Classes.DeviceClass, ByRef Activate As Boolean, ByVal QueryOnly As Boolean, ByVal DoNotQueueCommand As Boolean) As Boolean

        Try
            If clsZwave.IsCooperSceneController(dv) Then

                'This is a Cooper Switch 5 Scene Controller - we control the LEDs when scenes are activate/deactivated

                Dim NodeID As Integer = 0
                ' A button device takes its node ID from its parent, found through
                ' AssociatedDevices. If the parent cannot be found, NodeID stays 0 and goes to the
                ' InvalidNode test below.
                If (clsZwave.IsSceneControllerButton(dv)) Then
                    Dim parent As Classes.DeviceClass = Nothing
                    Try
                        parent = (ZWave_Utils.Get_ZWave_Parent(dv))
                    Catch ex As Exception
                        parent = Nothing
                    End Try
                    If Not parent Is Nothing Then
                        NodeID = parent.zwave_nodeid
                    End If
                Else
                    NodeID = dv.zwave_nodeid
                End If

                If ZW_Constants.InvalidNode(NodeID) Then
                    Return False
                End If

                'getting the Indicator will pop us out with an error if we try to send a command 
                'that will end up being queued - in that case, we will not be able to get the current state of the
                'indicator
                Dim Indicator As Integer = gZwave.Get_Indicator_Real(NodeID, clsZwave.eWaitOrNot.Wait, DoNotQueueCommand)
                ' A negative value means the indicator could not be read. Without the current
                ' value, the read-modify-write below could clear other buttons' bits, so nothing
                ' is written.
                If Indicator < 0 Then
                    Global_Utils.WriteMon("Warning", "LED Indicator action for " & Global_Utils.DeviceName(dv) & " could not be completed because the current state of the indicator could not be determined.", "")
                    Return False
                End If

                If QueryOnly Then
                    'return the current state of the button
                    Try
                        ' Button n tests bit n-1; button 3 tests 2^2 = 4. Example: an indicator of
                        ' &H05 reports True for buttons 1 and 3 and False for the others.
                        If (Indicator And (2 ^ (dv.zwave_scene_button - 1))) Then

                            'bit is set

                            Return True
                        Else
                            Return False
                        End If
                    Catch : Return False : End Try
                Else
                    If Activate Then
                        'setting the led
                        Select Case (dv.zwave_scene_button - 1)
                            Case 0
                                ' Only buttons 1 to 5 have a case; any other button number leaves
                                ' Indicator as it was read, and that value is still written back.
                                ' Example: indicator &H05 with button 2 becomes &H05 Or &H02 =
                                ' &H07.
                                Indicator = (Indicator Or (&H1))
                            Case 1
                                Indicator = (Indicator Or (&H2))
                            Case 2
                                Indicator = (Indicator Or (&H4))
                            Case 3
                                Indicator = (Indicator Or (&H8))
                            Case 4
                                Indicator = (Indicator Or (&H10))
                        End Select
                    Else
                        'clearing the led
                        Select Case (dv.zwave_scene_button - 1)
                            Case 0
                                ' Each mask is all ones except the button's bit. Example: clearing
                                ' button 3 turns &H07 into &H07 And &HFFFFFFFB = &H03.
                                Indicator = (Indicator And (&HFFFFFFFE))
                            Case 1
                                Indicator = (Indicator And (&HFFFFFFFD))
                            Case 2
                                Indicator = (Indicator And (&HFFFFFFFB))
                            Case 3
                                Indicator = (Indicator And (&HFFFFFFF7))
                            Case 4
                                Indicator = (Indicator And (&HFFFFFFEF))
                        End Select

                    End If

                    ' The method returns True after this call whatever the write returns.
                    gZwave.Set_Indicator_Real(NodeID, Indicator, DoNotQueueCommand)

                End If

            Else
                Global_Utils.WriteMon("Error", "Set Cooper LEDs called for non qualified device: " & Global_Utils.DeviceName(dv), "")
                Return False
            End If

        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Setting Cooper LEDs (" & Activate.ToString & ") for " & Global_Utils.DeviceName(dv) & " : " & ex.Message, "")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns the scene number a controller button would fire, or -1. A saved scene (not manual,
    ''' with a name and a positive ZWave_Scene_Number) yields its HomeScene or AspireScene ID. When
    ''' neither is in 1..255, a new free ID is stored and persisted as a side effect. Otherwise the
    ''' first field of the manual scene string is returned, provided the string has at least three
    ''' colon-separated fields.
    ''' </summary>
    Public Function Get_Controller_SceneNumber(ByRef dv As Classes.DeviceClass) As Integer

        If dv Is Nothing Then Return -1

        ' Null strings are replaced on the device record itself, so the Trim and Contains calls
        ' below never meet Nothing.
        If dv.ZWave_Scene_Manual Is Nothing Then dv.ZWave_Scene_Manual = ""
        If dv.ZWave_Scene_Named Is Nothing Then dv.ZWave_Scene_Named = ""

        'Check if this is a saved scene
        Try
            ' "0:0:" is treated as no manual scene. Once it is blanked, the Contains(":") test in
            ' the manual section fails and -1 is returned.
            If dv.ZWave_Scene_Manual.Trim = "0:0:" Then dv.ZWave_Scene_Manual = ""
            If Not dv.ZWave_Scene_Is_Manual Then
                'not a manual scene

                If dv.ZWave_Scene_Named.Trim <> "" And dv.ZWave_Scene_Number > 0 Then

                    'This is a saved scene

                    Dim sceneR As clsZWScene = Nothing
                    Dim sceneD As clsZWSceneData = Nothing
                    Try
                        sceneR = CType(Global_Lists.ZWaveScenesSL.Item(dv.ZWave_Scene_Named.Trim), clsZWScene)
                    Catch ex As Exception
                        sceneR = Nothing
                    End Try
                    If Not sceneR Is Nothing Then
                        ' A saved scene with no members falls through to manual-scene parsing
                        ' instead of returning, so the button can still resolve to its manual
                        ' scene ID.
                        If sceneR.AllSceneData_Array Is Nothing Then GoTo Manual_Scene
                        If sceneR.AllSceneData_Array.Length < 1 Then GoTo Manual_Scene
                        Dim SceneNum As Integer = -1
                        If sceneR.HomeScene > 0 And sceneR.HomeScene < 256 Then
                            SceneNum = sceneR.HomeScene
                        ElseIf sceneR.AspireScene > 0 And sceneR.AspireScene < 256 Then
                            SceneNum = sceneR.AspireScene
                        Else
                            ' When neither stored ID is in range, a free ID is allocated, written
                            ' into HomeScene and saved, so later calls return the same number. The
                            ' 1..255 check below catches an allocated value outside that range.
                            sceneR.HomeScene = Global_Utils.FindFreeSceneID()
                            SceneNum = sceneR.HomeScene
                            Global_Utils.SaveConfigItem(DBSaveWhat.ZWScenes, sceneR, False, 0)
                        End If

                        'check if the scene id is invalid
                        If SceneNum < 1 Or SceneNum > 255 Then
                            Global_Utils.WriteMon("Error", "Could not activate saved scene " & sceneR.SceneName & ", the Scene ID is invalid.", "")
                            Return -1
                        End If

                        Return SceneNum

                    End If

                End If

            End If
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Getting scene number for " & Global_Utils.DeviceName(dv) & " : " & ex.Message, "")
            Return -1
        End Try

Manual_Scene:

        'Check if this is a manual scene

        Try
            If Not dv.ZWave_Scene_Manual.Contains(":") Then Return -1

            'The first bit of data for a manual scene is the scene ID - so just send it through, and set duration and level to 0
            'we will program the node that is the manual scene member with this data

            Dim SceneData() As String = Split(dv.ZWave_Scene_Manual, ":")

            'This is a manual scene - the data is SceneID:RampRate:Nodes
            If UBound(SceneData) >= 2 Then

                ' Val reads the leading number and yields 0 for non-numeric text. So
                ' "12:5:4-99-0-0" returns 12, while "x:5:4-99-0-0" returns 0 rather than -1.
                Dim SceneID As Integer = Val(SceneData(0))

                Return SceneID

            End If

        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Getting scene ID for manual Z-Wave scene for " & Global_Utils.DeviceName(dv) & " (" & Erl().ToString & "): " & ex.Message, "")
            Return -1
        End Try

        Return -1

    End Function

    ''' <summary>
    ''' Runs the scene attached to a controller button device. A saved scene named on the device is
    ''' tried first and returns True if any member was handled. Otherwise control falls to the
    ''' manual scene string, whose members are parsed from text and may also create delayed one-time
    ''' events. The caller's dstat is overwritten by the Scene Activate call and by each
    ''' deactivation call, while per-node activation results are added to it.
    ''' </summary>
    Public Function Execute_ZWave_Controller_Scene(ByRef dv As Classes.DeviceClass, ByVal Activate As Boolean,
                                             ByRef SEND_OPTIONS As Long, ByRef dstat As Integer, ByVal No_Queue As Boolean) As Boolean

        If dv Is Nothing Then Return False

        ' All_Level_Nodes collects every member regardless of kind. In the manual path it is the
        ' list that receives Basic level 0 on deactivation.
        Dim All_Level_Nodes As New List(Of ScenePair)
        Dim Z_Level_Nodes As New List(Of ScenePair)
        Dim SW_Level_Nodes As New List(Of ScenePair)
        Dim MS_Level_Nodes As New List(Of ScenePair)

        Dim Z_NodesSB As String = ""
        Dim NonZ_NodesSB As String = ""

        ' Set whenever a member is handled. On the saved-scene path it decides between returning
        ' and falling through to the manual scene. On the manual path it only decides whether to
        ' return early, since both outcomes there return True.
        Dim ExecutedSavedScene As Boolean = False

        Dim Dev_Level_Nodes As New List(Of ScenePair)
        Dim Dev_Level_SW_Nodes As New List(Of ScenePair)
        Dim Dev_Level_MS_Nodes As New List(Of ScenePair)

        If dv.ZWave_Scene_Manual Is Nothing Then dv.ZWave_Scene_Manual = ""
        If dv.ZWave_Scene_Named Is Nothing Then dv.ZWave_Scene_Named = ""

        Global_Utils.fDEBUG_ZW("Controller Scene: Start")

        'Check if this is a saved scene
        Try
            ' The same "0:0:" normalisation as in Get_Controller_SceneNumber, so such a string
            ' counts as no manual scene.
            If dv.ZWave_Scene_Manual.Trim = "0:0:" Then dv.ZWave_Scene_Manual = ""
            If Not dv.ZWave_Scene_Is_Manual Then
                'not a manual scene

                Global_Utils.fDEBUG_ZW("Controller Scene: Not Manual")

                If dv.ZWave_Scene_Named.Trim <> "" And dv.ZWave_Scene_Number > 0 Then

                    'This is a saved scene

                    Dim sceneR As clsZWScene = Nothing
                    Dim sceneD As clsZWSceneData = Nothing
                    Try
                        sceneR = CType(Global_Lists.ZWaveScenesSL.Item(dv.ZWave_Scene_Named.Trim), clsZWScene)
                    Catch ex As Exception
                        sceneR = Nothing
                    End Try
                    If Not sceneR Is Nothing Then
                        Global_Utils.fDEBUG_ZW("Controller Scene: Valid Scene")

                        ' A saved scene without members jumps straight to the manual section. An
                        ' unknown scene name skips this block and reaches that section as well.
                        If sceneR.AllSceneData_Array Is Nothing Then GoTo Manual_Scene
                        If sceneR.AllSceneData_Array.Length < 1 Then GoTo Manual_Scene

                        Dim SceneNum As Integer = -1
                        ' HomeScene is preferred over AspireScene here, the reverse of
                        ' Execute_ZWave_Saved_Scene. A missing ID is allocated and persisted just
                        ' as in Get_Controller_SceneNumber.
                        If sceneR.HomeScene > 0 And sceneR.HomeScene < 256 Then
                            SceneNum = sceneR.HomeScene
                        ElseIf sceneR.AspireScene > 0 And sceneR.AspireScene < 256 Then
                            SceneNum = sceneR.AspireScene
                        Else
                            sceneR.HomeScene = Global_Utils.FindFreeSceneID()
                            SceneNum = sceneR.HomeScene
                            Global_Utils.SaveConfigItem(DBSaveWhat.ZWScenes, sceneR, False, 0)
                        End If

                        'check if the scene id is invalid
                        If SceneNum < 1 Or SceneNum > 255 Then
                            Global_Utils.WriteMon("Error", "Could not activate saved scene " & sceneR.SceneName & ", the Scene ID is invalid.", "")
                            Return False
                        End If

                        Dim dev As Classes.DeviceClass = Nothing

                        For I_Scenedata = 0 To sceneR.AllSceneData_Array.Length - 1

                            sceneD = sceneR.AllSceneData_Array(I_Scenedata)
                            If sceneD Is Nothing Then Continue For

                            dev = Nothing
                            Try
                                dev = Global_Lists.DeviceListSL("K" & sceneD.dvRef.ToString)
                            Catch ex As Exception
                                dev = Nothing
                            End Try
                            If dev Is Nothing Then Continue For

                            ' Scene-capable members keep Level 0 in their ScenePair because they
                            ' are driven by SceneNum. Multilevel is tested before binary here, the
                            ' reverse of the order in Execute_ZWave_Saved_Scene.
                            If dev.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF) Then '&H2C

                                If String.IsNullOrEmpty(Z_NodesSB) Then
                                    Z_NodesSB = dev.zwave_nodeid.ToString
                                Else
                                    Z_NodesSB = Z_NodesSB & "," & dev.zwave_nodeid.ToString
                                End If

                                Dim NodeLevel As New ScenePair
                                NodeLevel.dv = dev
                                NodeLevel.Node = dev.zwave_nodeid
                                All_Level_Nodes.Add(NodeLevel)
                                Z_Level_Nodes.Add(NodeLevel)
                                If dev.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then '&H26
                                    MS_Level_Nodes.Add(NodeLevel)
                                ElseIf dev.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY) Then '&H25
                                    SW_Level_Nodes.Add(NodeLevel)
                                End If

                                ExecutedSavedScene = True

                            Else

                                ' Non-scene members carry their saved level and are also added to
                                ' All_Level_Nodes. ExecutedSavedScene becomes True as soon as any
                                ' member resolves to a device.
                                If String.IsNullOrEmpty(NonZ_NodesSB) Then
                                    NonZ_NodesSB = dev.zwave_nodeid.ToString
                                Else
                                    NonZ_NodesSB = NonZ_NodesSB & "," & dev.zwave_nodeid.ToString
                                End If

                                Dim NodeLevel As New ScenePair
                                NodeLevel.Node = dev.zwave_nodeid
                                NodeLevel.Level = sceneD.Level
                                NodeLevel.dv = dev
                                Dev_Level_Nodes.Add(NodeLevel)
                                If dev.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then '&H26
                                    Dev_Level_MS_Nodes.Add(NodeLevel)
                                ElseIf dev.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY) Then '&H25
                                    Dev_Level_SW_Nodes.Add(NodeLevel)
                                End If
                                All_Level_Nodes.Add(NodeLevel)

                                ExecutedSavedScene = True

                            End If

                        Next

                        If Z_Level_Nodes.Count > 0 Then
                            If Activate Then
                                ' The level in this log line comes from the last scene-data entry
                                ' examined, not from a particular node.
                                Global_Utils.fDEBUG_ZW("Activating CONTROLLER SAVED scene " & SceneNum.ToString & " on nodes " & Z_NodesSB & " to Level " & If(sceneD Is Nothing, "?", sceneD.Level.ToString) & " at Ramp Rate " & sceneR.RampRate.ToString)
                                ' This is an assignment, not an addition: the caller's dstat is
                                ' replaced by the Scene Activate status before the per-node
                                ' results are added below.
                                dstat = gZwave.Set_Scene_Activate(Z_NodesSB, SceneNum, sceneR.RampRate, No_Queue)
                                ExecutedSavedScene = True
                            End If
                        End If

                        If Not Dev_Level_Nodes Is Nothing Then

                            If Dev_Level_Nodes.Count > 0 Then

                                ' current code
                                If Activate Then

                                    ' Per-node switch commands are used only when every plain
                                    ' member is binary or multilevel; otherwise each node gets a
                                    ' Basic Set with its own level. Deactivation is handled
                                    ' further down for all members together.
                                    If Dev_Level_Nodes.Count = Dev_Level_SW_Nodes.Count + Dev_Level_MS_Nodes.Count Then

                                        For Each Z_Node In Dev_Level_Nodes
                                            Try
                                                Global_Utils.fDEBUG_ZW("Activating CONTROLLER SAVED scene " & SceneNum.ToString & " on non-Scene device node " & Z_Node.Node.ToString & " to Level " & Z_Node.Level.ToString)
                                                Dim zp_tmp As New List(Of ScenePair)
                                                zp_tmp.Add(Z_Node)
                                                If Z_Node.dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then ' 0x26
                                                    dstat += gZwave.Set_SwitchMultilevel_Real(Z_Node.Level, zp_tmp, No_Queue, True)
                                                Else
                                                    dstat += gZwave.Set_SwitchBinary_Real(Z_Node.Level, zp_tmp, No_Queue, True)
                                                End If
                                                ExecutedSavedScene = True
                                            Catch : End Try
                                        Next

                                    Else
                                        For Each Z_Node In Dev_Level_Nodes
                                            Try
                                                Global_Utils.fDEBUG_ZW("Activating CONTROLLER SAVED scene " & SceneNum.ToString & " on non-Scene device node " & Z_Node.Node.ToString & " to Level " & Z_Node.Level.ToString)
                                                Dim zp_tmp As New List(Of ScenePair)
                                                zp_tmp.Add(Z_Node)
                                                dstat += gZwave.Set_Basic_Real(Z_Node.Level, zp_tmp, No_Queue, True)
                                                ExecutedSavedScene = True
                                            Catch : End Try
                                        Next
                                    End If

                                End If

                            End If
                        End If

                        ' Deactivation sends level 0 to scene-capable and plain members
                        ' separately. Each group uses switch commands when every member is binary
                        ' or multilevel, and Basic otherwise. Each call overwrites dstat, so the
                        ' last command sent decides what the caller sees.
                        If Not Activate Then 'deactivating the scene
                            If All_Level_Nodes.Count > 0 Then
                                Global_Utils.fDEBUG_ZW("De-Activating CONTROLLER SAVED scene " & SceneNum.ToString & " on nodes " & Z_NodesSB)
                                'send the command to all of the scene members
                                If Z_Level_Nodes.Count > 0 Then
                                    'De-Activate scene
                                    If Z_Level_Nodes.Count = SW_Level_Nodes.Count + MS_Level_Nodes.Count Then
                                        If SW_Level_Nodes.Count > 0 Then dstat = gZwave.Set_SwitchBinary_Real(0, SW_Level_Nodes, No_Queue, True)
                                        If MS_Level_Nodes.Count > 0 Then dstat = gZwave.Set_SwitchMultilevel_Real(0, MS_Level_Nodes, No_Queue, True)
                                    Else
                                        dstat = gZwave.Set_Basic_Real(0, Z_Level_Nodes, No_Queue, True)
                                    End If
                                End If
                                If Dev_Level_Nodes.Count > 0 Then
                                    'De-Activate scene
                                    If Dev_Level_Nodes.Count = Dev_Level_SW_Nodes.Count + Dev_Level_MS_Nodes.Count Then
                                        If Dev_Level_SW_Nodes.Count > 0 Then dstat = gZwave.Set_SwitchBinary_Real(0, Dev_Level_SW_Nodes, No_Queue, True)
                                        If Dev_Level_MS_Nodes.Count > 0 Then dstat = gZwave.Set_SwitchMultilevel_Real(0, Dev_Level_MS_Nodes, No_Queue, True)
                                    Else
                                        dstat = gZwave.Set_Basic_Real(0, Dev_Level_Nodes, No_Queue, True)
                                    End If
                                End If
                                ExecutedSavedScene = True
                            End If
                        End If

                        'handle any cooper switches
                        If clsZwave.IsCooperSceneController(dv) Then Set_Cooper_LEDs(dv, Activate, False, No_Queue)

                        ' Returns only if a member was handled. A saved scene whose members all
                        ' failed to resolve continues into the manual section below.
                        If ExecutedSavedScene Then Return True

                    End If

                End If

            End If
        Catch ex As Exception
            ' Exit Function returns the Boolean default, False; the manual section is not tried
            ' after an exception here.
            Global_Utils.WriteMon("Error", "Executing saved Z-Wave scene for " & Global_Utils.DeviceName(dv) & " : " & ex.Message, "")
            Exit Function
        End Try

Manual_Scene:

        Global_Utils.fDEBUG_ZW("Controller Scene: Manual")

        ' The flag is reset so that only manual members decide the early return below.
        ExecutedSavedScene = False

        Try

            ' No ":" means there is no manual scene, which counts as success here.
            ' Get_Controller_SceneNumber returns -1 in the same case.
            If Not dv.ZWave_Scene_Manual.Contains(":") Then Return True

            All_Level_Nodes.Clear()
            Dev_Level_Nodes.Clear()
            Z_Level_Nodes.Clear()


            Z_NodesSB = ""
            NonZ_NodesSB = ""


            'If this is a manual scene, the data is SceneID:RampRate:SceneDeviceList
            'The first bit of data for a manual scene is the scene ID - so just send it through, and set duration and level to 0
            'we will program the node that is the manual scene member with this data

            Dim SceneData() As String = Split(dv.ZWave_Scene_Manual, ":")

            'This is a manual scene - the data is SceneID:RampRate:Nodes
            If UBound(SceneData) >= 2 Then

                ' Field 0 is the scene ID and field 1 the ramp rate for Scene Activate; field 2 is
                ' the comma-separated device list, each entry "Node-Level-Delay-Flag". Example:
                ' "5:2:12-99-0-1,14-0-0-0,20-255-30-0" gives scene 5 and ramp 2. Node 12 is set
                ' directly to 99, node 14 is activated by scene 5, and node 20 is switched on by
                ' an event 30 seconds later.
                Dim SceneID As Integer = Val(SceneData(0))
                Dim Duration As Integer = Val(SceneData(1))

                'Need to separate the Scene Config from the devices included in the scene
                Dim SceneDevices() As String = Split(SceneData(2), ",")

                If SceneDevices Is Nothing Then
                ElseIf SceneDevices.Length >= 1 Then
                    For I = 0 To UBound(SceneDevices)
                        If SceneDevices(I) Is Nothing Then Continue For
                        If SceneDevices(I).Trim = "" Then Continue For
                        Dim SceneDevice() As String = Split(SceneDevices(I), "-")
                        ' Entries with fewer than four dash-separated fields are ignored here,
                        ' while the programming code accepts entries with three.
                        If SceneDevice.Length < 4 Then Continue For

                        ' Immediate entries (delay "0") for nodes other than the local interface
                        ' are handled now. An immediate entry naming the local interface's own
                        ' node matches neither branch and is skipped. Within the branch, scene ID
                        ' 0 or a flag of "1" makes the entry a direct-level member; any other flag
                        ' puts it on the scene-number list. With scene ID 0, no Scene Activate is
                        ' ever sent.
                        If (CInt(Val(SceneDevice(0))) <> gZwave.zwave1.NodeID) And (SceneDevice(2).Trim = "0") Then
                            'This is an immediate (don't wait) action
                            'this is stored in the XML file as "SceneNode-SceneLevel-0-1"

                            If (SceneDevice(3).Trim = "1") Or (SceneID = 0) Then

                                'SceneDevice(3) = "1" means that we are to set the level of the device
                                'Multilevel devices are fine, but one sets the level of a binary device (like lamplinc) blows them out

                                'SceneDevice(3) = "0" means that the device is activated by the Scene ID
                                'this shouldn't happen but we've seen some strange XML files

                                If String.IsNullOrEmpty(NonZ_NodesSB) Then
                                    NonZ_NodesSB = SceneDevice(0).Trim
                                Else
                                    NonZ_NodesSB = NonZ_NodesSB & "," & SceneDevice(0).Trim
                                End If

                                ' Direct-level entries hold only a node and a level, and dv stays
                                ' Nothing. That is why the activation loop below uses Basic Set
                                ' for them rather than a class-specific switch command.
                                Dim NonZ_Node As New ScenePair
                                Try
                                    NonZ_Node.Node = Val(SceneDevice(0).Trim)
                                Catch ex As Exception
                                    NonZ_Node.Node = 0
                                End Try

                                ' The level is parsed only for a positive node ID. An entry whose
                                ' node field is not numeric keeps node 0 and level 0, yet is still
                                ' added to both lists when it reaches this branch.
                                If NonZ_Node.Node > 0 Then
                                    Try
                                        NonZ_Node.Level = Val(SceneDevice(1).Trim)
                                    Catch ex As Exception
                                        NonZ_Node.Level = 99
                                    End Try
                                End If

                                Dev_Level_Nodes.Add(NonZ_Node)

                                'Must also add it to All_Level_Nodes so that the Scene is properly handled during deactivate

                                All_Level_Nodes.Add(NonZ_Node)
                                ExecutedSavedScene = True
                            Else
                                'add this device to the Scene node list, it is activated by the Scene ID
                                If String.IsNullOrEmpty(Z_NodesSB) Then
                                    Z_NodesSB = SceneDevice(0).Trim
                                Else
                                    Z_NodesSB = Z_NodesSB & "," & SceneDevice(0).Trim
                                End If

                                ' Scene-driven entries get no level. On deactivation they receive
                                ' Basic 0 through All_Level_Nodes together with the direct-level
                                ' entries.
                                Dim NonZ_Node As New ScenePair
                                Try
                                    NonZ_Node.Node = Val(SceneDevice(0).Trim)
                                Catch
                                End Try

                                Z_Level_Nodes.Add(NonZ_Node)
                                'Must also add it to All_Level_Nodes so that the Scene is properly handled during deactivate
                                All_Level_Nodes.Add(NonZ_Node)
                                ExecutedSavedScene = True

                            End If

                        ElseIf SceneDevice(2).Trim <> "0" Then 'check for a delay

                            ' A delayed entry needs a device record for its node, because the
                            ' resulting event acts on a device ref. Entries whose node has no
                            ' record are dropped.
                            Dim dvT As Classes.DeviceClass = Nothing
                            Try
                                dvT = Find_First_Device_Using_ZWave_NodeID(Val(SceneDevice(0)))
                            Catch ex As Exception
                                dvT = Nothing
                            End Try
                            If Not dvT Is Nothing Then

                                'create a delayed, one time event
                                Dim EventDLY As New ZWaveEvent ' added to the event engine by Add (ZWave_Events.vb)
                                Dim actD As New Scheduler.Classes.EventActionClass
                                EventDLY.evref = GenEvRef()
                                EventDLY.actions = New Collection
                                EventDLY.ev_abs_time = Scheduler.Classes.trigger_type_values.TYPE_TIME
                                EventDLY.ev_days = 127
                                ' The event is a one-time time trigger at now plus the delay in
                                ' seconds. Example: a delay of 30 at 14:00:00 sets ev_time to
                                ' 14:00:30 in long-time format and ev_date to today's short date.
                                Dim tt As DateTime = DateAdd(DateInterval.Second, CInt(Val(SceneDevice(2))), Now)
                                EventDLY.ev_time = Format(tt, "T")
                                EventDLY.ev_date = FormatDateTime(tt, DateFormat.ShortDate)
                                EventDLY.misc = 16
                                EventDLY.misc2 = 16
                                If gCatchingUp Then EventDLY.misc2 = EventDLY.misc2 Or 128
                                actD.device_refs = dvT.ref.ToString
                                ' On activation, level "255" becomes device command 2, and any
                                ' other level becomes command 4 with an absolute dim value ("40"
                                ' dims to 40). On deactivation, command 3 is used for every
                                ' delayed entry, so deactivating also schedules a delayed event.
                                If Activate Then
                                    If SceneDevice(1).Trim = "255" Then
                                        actD.device_command = 2 'DVC_ON)
                                    Else
                                        actD.device_command = 4 'DVC_DIM
                                        actD.device_dimto = Scheduler.Classes.device_dimto_value.DIMTO_ABSOLUTE
                                        actD.device_dimval = Val(SceneDevice(1).Trim)
                                    End If
                                Else
                                    actD.device_command = 3
                                End If
                                actD.action_type = Scheduler.Classes.action_type_value.ACTION_DEVICE
                                actD.evref = EventDLY.evref
                                actD.action_order = 1
                                EventDLY.actions.Add(actD)
                                EventDLY.group = "Delayed Actions"
                                ' The name is passed through MakeNameUnique, so repeated
                                ' activations each create their own event named after the device.
                                EventDLY.Name = MakeNameUnique(dvT.Name & " (delayed action)")
                                Global_Utils.fDEBUG_ZW("Activating CONTROLLER MANUAL scene " & SceneID.ToString & " resulting in a DELAYED DEVICE ACTION being created for " & Global_Utils.DeviceName(dvT))
                                EventDLY.ev_conditions = New ArrayListSync
                                EventDLY.Add()
                                SaveConfigItem(DBSaveWhat.Events, EventDLY, False, 0)
                                ExecutedSavedScene = True

                            End If

                        End If

                    Next
                End If

                ' When no entry joined the scene list, dstat is reset to 0, so the caller sees
                ' only the per-node results added below.
                If Z_Level_Nodes.Count > 0 Then
                    Try
                        If Activate Then
                            Global_Utils.fDEBUG_ZW("Activating CONTROLLER MANUAL scene " & SceneID.ToString & " on nodes " & Z_NodesSB & " at Ramp Rate " & Duration.ToString)
                            ' The manual scene's own ramp rate is used, and the target nodes are
                            ' the text IDs taken straight from the scene string.
                            dstat = gZwave.Set_Scene_Activate(Z_NodesSB, SceneID, Duration, No_Queue)
                            ExecutedSavedScene = True
                        End If
                    Catch ex As Exception
                        Global_Utils.WriteMon("Error", "Executing manual Z-Wave scene (dstat=" & dstat.ToString & ") for " & Global_Utils.DeviceName(dv) & " : " & ex.Message, "")
                        Return False
                    End Try
                Else
                    dstat = 0
                End If

                If Not Dev_Level_Nodes Is Nothing Then
                    If Dev_Level_Nodes.Count > 0 Then
                        ' current code
                        For Each Z_Node In Dev_Level_Nodes
                            Try
                                ' On activation only, each direct-level entry gets its own Basic
                                ' Set with its parsed level, and the result is added to dstat.
                                If Activate Then
                                    Global_Utils.fDEBUG_ZW("Activating CONTROLLER MANUAL scene " & SceneID.ToString & " on non-Scene device node " & Z_Node.Node.ToString & " to Level " & Z_Node.Level.ToString)
                                    Dim zp_tmp As New List(Of ScenePair)
                                    zp_tmp.Add(Z_Node)
                                    dstat += gZwave.Set_Basic_Real(Z_Node.Level, zp_tmp, No_Queue, True)
                                    ExecutedSavedScene = True
                                End If
                            Catch : End Try
                        Next
                    End If
                End If

                If Not Activate Then 'deactivating the scene
                    If All_Level_Nodes.Count > 0 Then
                        ' One Basic level 0 goes to every immediate manual member, scene-driven
                        ' and direct alike. Delayed entries were already turned into scheduled
                        ' events above.
                        Global_Utils.fDEBUG_ZW("De-Activating CONTROLLER MANUAL scene " & SceneID.ToString & " on nodes " & Z_NodesSB & NonZ_NodesSB)
                        'send the command to all of the scene members
                        dstat = gZwave.Set_Basic_Real(0, All_Level_Nodes, No_Queue, True)
                        ExecutedSavedScene = True
                    End If
                End If

                'handle any cooper switches
                If clsZwave.IsCooperSceneController(dv) Then Set_Cooper_LEDs(dv, Activate, False, No_Queue)

                If ExecutedSavedScene Then Return True

            End If

        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Executing manual Z-Wave scene for " & Global_Utils.DeviceName(dv) & " (" & Erl().ToString & "): " & ex.Message, "")
            Return False
        End Try

        ' Reached when the manual string had fewer than three fields or yielded no handled
        ' entries; both count as success.
        Return True

    End Function

#End Region

#Region "Programming Z-Wave Controller Scenes"

    ''' <summary>
    ''' Adds the interface that receives button presses to the parent controller's association group
    ''' numbered by the button. The target is the local interface's node, unless the parent has a
    ''' zwave_remote_id; then the remote's node is used and its friendly name is looked up for the
    ''' log. Does nothing when gNoHSZWave is set or either device is Nothing.
    ''' </summary>
    Public Sub Add_BravoBex_To_Scene(ByRef dvButton As Classes.DeviceClass, ByRef dvParent As Classes.DeviceClass)

        If gNoHSZWave Then Exit Sub

        If dvButton Is Nothing Then Exit Sub
        If dvParent Is Nothing Then Exit Sub

        Dim Result As String = ""
        Dim TargetNode As Integer = gZwave.zwave1.NodeID
        Dim RemoteName As String = ""

        If dvParent.zwave_remote_id > 0 Then
            TargetNode = dvParent.zwave_remote_id
            Try
                Dim bFound As Boolean = False
                Dim ZWDev As ZwaveAPI
                For Each ZWDev In gZwaveRemoteCol
                    ' Remote objects with no friendly name get one written back ("Remote Interface
                    ' " plus gRemoteIFID), which later name displays also see.
                    If ZWDev.gFriendlyName Is Nothing Then ZWDev.gFriendlyName = ""
                    If ZWDev.gFriendlyName.Trim = "" Then ZWDev.gFriendlyName = "Remote Interface " & ZWDev.gRemoteIFID.ToString
                    If ZWDev.NodeID = dvParent.zwave_remote_id Then
                        bFound = True
                        RemoteName = ZWDev.gFriendlyName
                        Exit For
                    End If
                Next
                ' When no remote has that node ID, the log names it "Unknown=" plus the ID, but
                ' the association toward that node is still attempted.
                If Not bFound Then RemoteName = "Unknown=" & dvParent.zwave_remote_id.ToString
            Catch ex As Exception
            End Try
        End If

        If dvParent.zwave_remote_id > 0 Then
            WriteMon("Z-Wave", "Setting association for device " & DeviceName(dvButton) & ", Button " & dvButton.zwave_scene_button.ToString & ", to BravoBex interface: " & RemoteName, "")
        Else
            WriteMon("Z-Wave", "Setting association for device " & DeviceName(dvButton) & ", Button " & dvButton.zwave_scene_button.ToString & ", to BravoBex.", "")
        End If

        Result = ""
        Try
            ' The button number doubles as the association group ID on the parent node. Success is
            ' recognised only by the exact text "Association set successfully". Any other reply,
            ' including the empty one left after an exception, is logged as an error.
            Result = gZwave.Set_Association_Add_SingleNode_Real(dvParent.zwave_nodeid, TargetNode, dvButton.zwave_scene_button, False)
            fDEBUG_ZW("ADDING ASSOCIATION FROM " & dvParent.zwave_nodeid.ToString & " TO " & TargetNode.ToString & " FOR BUTTON " & dvButton.zwave_scene_button.ToString)
        Catch ex As Exception
            WriteMon("Warning", "Exception programming manual Z-Wave scene - adding BravoBex to " & DeviceName(dvButton) & " failed: " & ex.Message & ", Result=" & Result, "")
        End Try

        If Result.Trim <> "Association set successfully" Then WriteMon("Error", "Associating scene button to BravoBex failed (2) - result is: " & Result, "")

    End Sub

    ''' <summary>
    ''' Writes a button's manual scene into the network. It clears the button's association group
    ''' and stores the scene ID and ramp rate in the controller for that button. It then associates
    ''' the receiving interface, programs the level into each scene-capable member and associates
    ''' each immediate member. Returns False when the device is not a scene button with a single
    ''' parent, the parent is not Z-Wave, the scene is saved rather than manual, the string is
    ''' malformed, or the controller rejects the scene. Failures on individual members are only
    ''' logged.
    ''' </summary>
    Public Function Program_Manual_ZWave_Scene(ByRef dv As Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        Dim dvParent As Classes.DeviceClass = Nothing

        If clsZwave.IsSceneControllerButton(dv) And dv.zwave_scene_button > 0 Then
            If dv.AssociatedDevices Is Nothing Then dv.AssociatedDevices = ""
            ' The parent controller is the single device ref in AssociatedDevices. A value
            ' containing a comma is not resolved here, so such a button fails with the "parent not
            ' found" warning.
            If dv.AssociatedDevices.Trim <> "" And Not dv.AssociatedDevices.Contains(",") Then
                Try
                    dvParent = Global_Lists.DeviceListSL("K" & dv.AssociatedDevices.Trim)
                Catch ex As Exception
                    dvParent = Nothing
                End Try
            End If
            If dvParent Is Nothing Then
                WriteMon("Z-Wave Warning", "Could not find the parent controller device for button device " & DeviceName(dv) & " - please try optimizing and rescanning the root device to resolve this problem.", "")
                Return False
            End If
        Else
            WriteMon("Z-Wave Warning", "Device " & DeviceName(dv) & " is not a Z-Wave Scene Controller Button Device.", "")
            Return False
        End If

        ' A parent without the ZWAVE misc bit makes the call return False without any log message.
        If Not ((dvParent.misc And dvMISC.ZWAVE) = dvMISC.ZWAVE) Then Return False

        Dim Result As String = ""

        ' A button set up for a saved scene is left untouched; only the debug log records why
        ' nothing was programmed.
        If Not dv.ZWave_Scene_Is_Manual Then
            fDEBUG_ZW("Programming manual scene for " & DeviceName(dv) & " (" & dvParent.zwave_nodeid.ToString & ") failed - it is currently configured to be a Saved Scene.")
            Return False
        End If

        If Not dvParent Is Nothing Then
            ' Back-to-back programming of the same controller waits, pumping ZWave_DoEvents every
            ' 20 ms, until more than 7 seconds have passed since that controller was last
            ' programmed. The globals are then updated so the next call measures from now. A
            ' different controller is programmed at once.
            If dvParent.zwave_nodeid = gLastControllerSceneProg_ID Then
                WriteMon("Z-Wave", "Waiting for " & DeviceName(dvParent) & " to complete saving of previous scene programming command...", "")
                Do
                    ZWave_DoEvents()
                    Thread.Sleep(20)
                Loop Until Math.Abs(Now.Subtract(gLastControllerSceneProg_Date).TotalSeconds) > 7
            End If
            gLastControllerSceneProg_ID = dvParent.zwave_nodeid
            gLastControllerSceneProg_Date = Now
        End If

        Try
            fDEBUG_ZW("Removing all associations for " & DeviceName(dv) & " (" & dvParent.zwave_nodeid.ToString & ")")
            ' Removing everything from the button's group first means the associations added below
            ' replace what was there rather than extend it. A failure here aborts before any new
            ' programming.
            gZwave.Set_Association_Remove_Real_Queued(dvParent.zwave_nodeid, dv.zwave_scene_button, 255)
        Catch ex As Exception
            WriteMon("Error", "Exception programming manual Z-Wave scene for " & DeviceName(dv) & " (Removing All Assoc) : " & ex.Message, "")
            Return False
        End Try

        If dv.ZWave_Scene_Manual Is Nothing Then dv.ZWave_Scene_Manual = ""
        If Not dv.ZWave_Scene_Manual.Contains(":") Then
            WriteMon("Warning", "Cannot program manual Z-Wave scene for " & DeviceName(dv) & ": Scene information is missing.", "")
            Return False
        End If

        'the data is SceneID:RampRate:SceneDeviceList
        Dim SceneData() As String = Split(dv.ZWave_Scene_Manual, ":")
        ' Two fields are enough to program the controller; the device list in field 2 is optional
        ' and read only when present.
        If SceneData.Length < 2 Then
            WriteMon("Warning", "Cannot program manual Z-Wave scene for " & DeviceName(dv) & ": Scene information is missing.", "")
            Return False
        End If

        Dim SceneID As Integer
        Dim Duration As Integer

        Try
            SceneID = Val(SceneData(0))
            Duration = Val(SceneData(1))

            ' Scene number 0 means on/off only. The controller is given no scene, and the button's
            ' group is associated with the local interface node alone; success is judged by the
            ' exact reply text.
            If SceneID = 0 Then
                WriteMon("Z-Wave", "Manual Z-Wave Scene will not be programmed to the devices - Scene Number of ""On/Off Only"" was indicated.", "")
                WriteMon("Z-Wave", "Setting association for device " & DeviceName(dv) & ", Button " & dv.zwave_scene_button.ToString & ", to BravoBex.", "")
                Result = ""
                Try
                    Result = gZwave.Set_Association_Add_SingleNode_Real(dvParent.zwave_nodeid, gZwave.zwave1.NodeID, dv.zwave_scene_button, False)
                Catch ex As Exception
                    WriteMon("Warning", "Exception programming manual Z-Wave scene - adding BravoBex to " & DeviceName(dv) & " failed: " & ex.Message & ", Result=" & Result, "")
                End Try
                If Result.Trim <> "Association set successfully" Then
                    WriteMon("Error", "Associating scene button to BravoBex failed - result is: " & Result, "")
                    Return False
                End If
                Return True
            End If

            fDEBUG_ZW("Programming the scene controller: " & DeviceName(dv) & " with Scene " & SceneID.ToString & ", Duration " & Duration.ToString & " for button " & dv.zwave_scene_button.ToString)
            Result = ""
            Try
                ' The controller stores the scene ID and ramp rate for this button. Any non-empty
                ' reply, including the "ERROR: Exception" text built when the call throws, is
                ' treated as failure.
                Result = gZwave.Set_Scene_Config_in_Controller(dvParent.zwave_nodeid, SceneID, Duration, dv.zwave_scene_button)
            Catch ex As Exception
                Result = "ERROR: Exception " & ex.Message
            End Try
            If Result.Trim <> "" Then
                WriteMon("Error", "Programming scene in the controller failed: " & Result, "")
                Return False
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception programming manual Z-Wave scene for " & DeviceName(dv) & " (Scene_Button): " & ex.Message, "")
            Return False
        End Try

        Try
            ' This runs after the controller accepted the scene, so the interface is associated
            ' even when there are no scene devices; errors here are ignored.
            If Not gNoHSZWave Then Add_BravoBex_To_Scene(dv, dvParent)
        Catch ex As Exception
        End Try

        ' "5:2:" produces an empty third field. Programming then ends successfully with a warning,
        ' once the controller and interface have been set.
        If SceneData.Length = 3 Then
            If SceneData(2) Is Nothing Then SceneData(2) = ""
            If SceneData(2).Trim = "" Then
                WriteMon("Warning", "Programming manual Z-Wave scene for " & DeviceName(dv) & ": There are no scene devices.", "")
                Return True
            End If
        End If

        'program the scene into the scene capable devices
        SceneID = -1
        ' The first pass programs every member that supports Scene Actuator Configuration with the
        ' scene ID, ramp rate and the member's own level, whatever its delay. Errors are logged as
        ' warnings and do not stop the loop.
        If UBound(SceneData) >= 2 Then
            If SceneData(2) Is Nothing Then SceneData(2) = ""
            If SceneData(2).Trim <> "" Then
                SceneID = Val(SceneData(0))
                Duration = Val(SceneData(1))
                Dim SceneDevices() As String = Split(SceneData(2), ",")
                For I = 0 To UBound(SceneDevices)
                    Dim SceneDevice() As String = Split(SceneDevices(I), "-")
                    Dim dvT As Classes.DeviceClass = Nothing
                    Try
                        dvT = Find_First_Device_Using_ZWave_NodeID(Val(SceneDevice(0)))
                    Catch ex As Exception
                        dvT = Nothing
                    End Try
                    If Not dvT Is Nothing Then
                        If gZwave.NodeSupportsClass(dvT, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF) Then
                            Try
                                Dim Level As Integer = Val(SceneDevice(1))
                                Dim SetResult As String = Set_ZWave_Scene_to_Device(dvT, SceneID, Duration, Level)
                                ' Set_ZWave_Scene_to_Device reports failure as text starting with
                                ' "ERROR", so only those results are logged.
                                If Not String.IsNullOrEmpty(SetResult) AndAlso SetResult.Trim.StartsWith("ERROR") Then
                                    WriteMon("Warning", "Error manual Z-Wave scene - adding " & DeviceName(dvT) & " to scene for " & DeviceName(dv) & " returned: " & SetResult, "")
                                End If
                            Catch ex As Exception
                                WriteMon("Warning", "Error manual Z-Wave scene - adding " & DeviceName(dvT) & " to scene for " & DeviceName(dv) & " caused: " & ex.Message, "")
                            End Try
                        End If
                    End If
                Next
            End If
        End If

        'associate the immediate devices with the button
        If UBound(SceneData) >= 2 Then
            If SceneData(2) Is Nothing Then SceneData(2) = ""
            If SceneData(2).Trim <> "" Then
                Dim SceneDevices() As String = Split(SceneData(2), ",")
                For I = 0 To UBound(SceneDevices)
                    Dim SceneDevice() As String = Split(SceneDevices(I), "-")
                    ' The second pass handles only entries whose delay is exactly "0" (untrimmed).
                    ' Entries with a delay are left to the delayed events created at run time, and
                    ' entries shorter than three fields are skipped.
                    If SceneDevice.Length < 3 Then Continue For
                    If SceneDevice(2) = "0" Then
                        Dim dvT As Classes.DeviceClass = Nothing
                        Try
                            dvT = Find_First_Device_Using_ZWave_NodeID(Val(SceneDevice(0)))
                        Catch ex As Exception
                            dvT = Nothing
                        End Try
                        If Not dvT Is Nothing Then
                            WriteMon("Z-Wave", "Setting association for device " & DeviceName(dv) & " to " & DeviceName(dvT), "")
                            Try
                                ' The member's node is added to the button's association group on
                                ' the parent; the result string of this call is not examined.
                                gZwave.Set_Association_Add_SingleNode_Real(dvParent.zwave_nodeid, dvT.zwave_nodeid, dv.zwave_scene_button, False)
                            Catch ex As Exception
                                WriteMon("Error", "Exception programming manual Z-Wave scene - adding association from " & DeviceName(dvT) & " to " & DeviceName(dv) & " caused exception: " & ex.Message, "")
                            End Try
                            Dim SetLevel As Integer
                            ' When the fourth field is missing, the index throws and the exception
                            ' is swallowed. SetLevel stays 0, so no configuration value is
                            ' written.
                            Try
                                SetLevel = Val(SceneDevice(3))
                            Catch ex As Exception
                            End Try
                            ' For LED scene controllers accepted by clsZwave, a flag of "1" passes
                            ' the member's level to Set_Configuration on the parent along with the
                            ' button number. Example: entry "7-60-0-1" on button 2 sends 60 with
                            ' 2.
                            If clsZwave.IsCooperSceneController(dv) And SetLevel = 1 Then
                                Try
                                    gZwave.Set_Configuration(dvParent.zwave_nodeid, dv.zwave_scene_button, Val(SceneDevice(1)), False, 0)
                                Catch ex As Exception
                                    WriteMon("Warning", "Exception programming manual Z-Wave scene - adding non-scene device (Node " & SceneDevice(1) & ") to " & DeviceName(dv) & " failed: " & ex.Message, "")
                                End Try
                            End If
                        Else
                            ' When no device exists for the node and the node is this controller,
                            ' the association is added here only under gNoHSZWave. Otherwise
                            ' Add_BravoBex_To_Scene was already called above.
                            If Val(SceneDevice(0)) = gZwave.zwave1.NodeID And gNoHSZWave Then
                                WriteMon("Z-Wave", "Setting association for device " & DeviceName(dv) & ", Button " & dv.zwave_scene_button.ToString & ", to BravoBex.", "")
                                Try
                                    gZwave.Set_Association_Add_SingleNode_Real(dvParent.zwave_nodeid, gZwave.zwave1.NodeID, dv.zwave_scene_button, False)
                                Catch ex As Exception
                                    WriteMon("Warning", "Exception programming manual Z-Wave scene - adding BravoBex to " & DeviceName(dv) & " failed: " & ex.Message, "")
                                End Try
                            End If
                        End If
                    Else
                        fDEBUG_ZW("Not programming scene, a delay was specified: " & SceneDevices(I))
                    End If
                Next
            End If
        End If

        ' Returns True even when individual members failed to program or associate; those failures
        ' are only logged.
        Return True

    End Function

    ''' <summary>
    ''' Programs one device to respond to a scene ID with a level and ramp rate. Returns the device
    ''' call's result text, or "ERROR". It rejects IDs outside 1..255, devices without the ZWAVE
    ''' misc bit, devices lacking the Scene Activation class, and any exception. Its callers check
    ''' Scene Actuator Configuration first, so in practice both classes are required.
    ''' </summary>
    Friend Function Set_ZWave_Scene_to_Device(ByRef dv As Classes.DeviceClass, ByVal SceneID As Integer, ByVal Duration As Integer, ByVal Level As Integer) As String

        If dv Is Nothing Then Return "ERROR"
        If SceneID < 1 Or SceneID > 255 Then Return "ERROR"

        Dim Result As String = "ERROR"

        If (dv.misc And dvMISC.ZWAVE) <> 0 Then
            If gZwave.NodeSupportsClass(dv, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTIVATION) Then
                WriteMon("Z-Wave", "Programming " & DeviceName(dv) & " for scene " & SceneID.ToString & ", Level " & Level.ToString, "")
                Try
                    Result = gZwave.Set_Scene_Config_in_Device(dv, SceneID, Duration, Level)
                    fDEBUG_ZW("PROGRAMMING " & DeviceName(dv) & " FOR SCENE " & SceneID.ToString)
                Catch ex As Exception
                    Return "ERROR"
                End Try
                Return Result
            End If
        End If

        Return "ERROR"

    End Function

#End Region

#Region "Device Actions"

    ''' <summary>
    ''' Resolves a child device's parent from AssociatedDevices, which must hold a single device
    ''' ref. A value such as "123," is rewritten to "123" on the device and resolved again through
    ''' recursion. Empty values, values with several refs and unknown refs give Nothing.
    ''' </summary>
    Public Function Get_ZWave_Parent(ByRef dv As Classes.DeviceClass) As Classes.DeviceClass

        If dv.AssociatedDevices Is Nothing Then dv.AssociatedDevices = ""

        If dv.AssociatedDevices.Trim <> "" And Not dv.AssociatedDevices.Contains(",") Then
            Try
                Get_ZWave_Parent = CType(Global_Lists.DeviceListSL("K" & dv.AssociatedDevices.Trim), Classes.DeviceClass)
            Catch ex As Exception
                Return Nothing
            End Try
            Exit Function
        ElseIf dv.AssociatedDevices.Trim = "" Then
            Return Nothing
        Else
            Dim Devs() As String
            Try
                Devs = Split(dv.AssociatedDevices, ",")
            Catch ex As Exception
                Devs = Nothing
            End Try
            If Devs Is Nothing Then Return Nothing
            If Devs.Length < 1 Then Return Nothing
            If Devs(1) Is Nothing Then Devs(1) = ""
            ' Only the exact two-element form with an empty second entry is repaired; "123,456" or
            ' "123,," return Nothing with the value unchanged.
            If Devs(1).Trim = "" And Devs.Length = 2 Then
                dv.AssociatedDevices = Devs(0).Trim
                Return Get_ZWave_Parent(dv)
            End If
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Parses a button's manual scene string into Scene_Device_Member records, one per member that
    ''' resolves to a device supporting Scene Actuator Configuration. Each record gets the scene ID,
    ''' ramp rate, level, delay and SceneCapable, which is False only for a flag of "1". Returns
    ''' Nothing for non-button devices, for strings without ":" or without a device list, and when
    ''' no member qualifies.
    ''' </summary>
    Public Function Get_Manual_ZWave_Scene_Members(ByRef dv As Classes.DeviceClass) As ZwaveAPI.Scene_Device_Member()

        If dv Is Nothing Then Return Nothing
        If Not clsZwave.IsSceneControllerButton(dv) Then Return Nothing

        Dim members As New List(Of ZwaveAPI.Scene_Device_Member)

        If dv.ZWave_Scene_Manual Is Nothing Then dv.ZWave_Scene_Manual = ""
        If Not dv.ZWave_Scene_Manual.Contains(":") Then Return Nothing

        'If this is a manual scene, the data is SceneID:RampRate:SceneDeviceList
        'The first bit of data for a manual scene is the scene ID - so just send it through, and set duration and level to 0
        'we will program the node that is the manual scene member with this data

        Dim SceneData() As String = Split(dv.ZWave_Scene_Manual, ":")

        Dim SceneID As Integer
        Dim Duration As Integer

        Try
            SceneID = Val(SceneData(0))
            Duration = Val(SceneData(1))
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception getting manual Z-Wave scene members for " & Global_Utils.DeviceName(dv) & " : " & ex.Message, "")
            Return Nothing
        End Try

        ' The scene ID and ramp rate are re-read only when a device list exists; otherwise the
        ' method returns Nothing.
        SceneID = -1
        If UBound(SceneData) >= 2 Then
            SceneID = Val(SceneData(0))
            Duration = Val(SceneData(1))
            'Need to separate the Scene Config from the devices included in the scene
            Dim SceneDevices() As String = Split(SceneData(2), ",")
            For I = 0 To UBound(SceneDevices)
                Dim SceneDevice() As String = Split(SceneDevices(I), "-")
                Dim dvT As Classes.DeviceClass = Nothing
                Try
                    dvT = Find_First_Device_Using_ZWave_NodeID(Val(SceneDevice(0)))
                Catch ex As Exception
                    dvT = Nothing
                End Try
                If Not dvT Is Nothing Then
                    ' Only members supporting Scene Actuator Configuration are reported. Other
                    ' devices named in the string, such as direct-level or delayed-only members,
                    ' are left out.
                    If gZwave.NodeSupportsClass(dvT, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF) Then
                        Dim level As Integer
                        Try
                            level = Val(SceneDevice(1))
                            Dim newmember As New ZwaveAPI.Scene_Device_Member
                            newmember.NodeID = dvT.zwave_nodeid
                            newmember.SceneID = SceneID
                            newmember.RampRate = Duration
                            newmember.Level = level
                            ' Example: entry "9-75" sets SceneCapable True and leaves Delay as
                            ' constructed, while "9-75-10-1" sets Delay 10 and SceneCapable False.
                            ' An empty delay or flag field is read as "0".
                            If SceneDevice.Length > 2 Then
                                If SceneDevice(2) Is Nothing Then SceneDevice(2) = "0"
                                If SceneDevice(2).Trim = "" Then SceneDevice(2) = "0"
                                newmember.Delay = Val(SceneDevice(2).Trim)
                            End If
                            If SceneDevice.Length > 3 Then
                                If SceneDevice(3) Is Nothing Then SceneDevice(3) = "0"
                                If SceneDevice(3).Trim = "" Then SceneDevice(3) = "0"
                                If SceneDevice(3).Trim = "1" Then
                                    newmember.SceneCapable = False
                                Else
                                    newmember.SceneCapable = True
                                End If
                            Else
                                newmember.SceneCapable = True
                            End If
                            members.Add(newmember)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next

            ' An empty result is returned as Nothing, never as a zero-length array.
            If members.Count = 0 Then
                Return Nothing
            Else
                Return members.ToArray
            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Walks the device list enumerator and returns the first Z-Wave device with the given node ID.
    ''' Returns Nothing when none matches or the enumeration throws. Several device records can
    ''' carry the same node ID, so which one comes back depends on enumeration order.
    ''' </summary>
    Public Function Find_First_Device_Using_ZWave_NodeID(ByVal nodeid As Integer) As Classes.DeviceClass

        Try

            Dim devEnum As clsDeviceEnumeration = DirectCast(DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, ""), clsDeviceEnumeration)
            Do Until devEnum.Finished
                Dim dv As Classes.DeviceClass = devEnum.GetNext
                If dv Is Nothing Then Continue Do
                ' Only devices with the ZWAVE misc bit are considered, so a non-Z-Wave device
                ' whose zwave_nodeid happens to match is ignored.
                If (dv.misc And dvMISC.ZWAVE) <> 0 Then
                    'you can send zwave commands to this device
                    If dv.zwave_nodeid = nodeid Then
                        Return dv
                    End If
                End If
            Loop

        Catch ex As Exception
            WriteMon("Error", "FindDeviceForZwaveNodeId: " & ex.Message, "")

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns every Z-Wave device with the node ID: an empty array when none match, and Nothing
    ''' only when the enumeration throws. Callers must handle both the empty and the Nothing case.
    ''' </summary>
    Public Function Find_Devices_Using_ZWave_NodeID(ByVal nodeid As Integer) As Classes.DeviceClass()

        Dim genericDevices As New List(Of Classes.DeviceClass)

        Try

            Dim devEnum As clsDeviceEnumeration = DirectCast(DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, ""), clsDeviceEnumeration)
            Do Until devEnum.Finished
                Dim dv As Classes.DeviceClass = devEnum.GetNext
                If dv Is Nothing Then Continue Do
                If (dv.misc And dvMISC.ZWAVE) <> 0 Then
                    'you can send zwave commands to this device
                    If dv.zwave_nodeid = nodeid Then
                        genericDevices.Add(dv)
                    End If
                End If
            Loop

            Return genericDevices.ToArray

        Catch ex As Exception
            WriteMon("Error", "FindDeviceForZwaveNodeId: " & ex.Message, "")
        End Try

        Return Nothing

    End Function

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Decodes a big-endian two's-complement integer of 1, 2 or 4 bytes into a Double, with no
    ''' scaling or precision applied. Size selects the width, and a Size above the data length logs
    ''' a warning and returns 0. Any other Size uses the actual array length instead, giving 0 for
    ''' lengths other than 1, 2 or 4. Null or empty data and exceptions also give 0, so a real 0
    ''' cannot be told apart from a failure.
    ''' </summary>
    Friend Function ZWave_Bytes_to_Value(ByRef DataIn() As Byte, ByVal Size As Short) As Double

        If DataIn Is Nothing Then Return 0
        If DataIn.Length < 1 Then Return 0
        If Size > 0 And Size > DataIn.Length Then
            WriteMon("Warning", "In converting Z-Wave data bytes to a value, Size is reported as " & Size.ToString & ", but length is " & DataIn.Length.ToString & " and is=" & ZwaveAPI.Debug_Frame(DataIn), "")
            Return 0
        End If
        ' A Size of 0 or less is only logged to debug output; decoding then follows the array
        ' length in the Case Else branch.
        If Size < 1 Then
            fDEBUG_ZW("In converting Z-Wave data bytes to a value, Size is reported as " & Size.ToString & ", actual length is " & DataIn.Length.ToString & " and is=" & ZwaveAPI.Debug_Frame(DataIn))
        End If

        Try

            Dim CV, B As Double
            Dim V1 As Byte
            Dim V2 As UInt16
            Dim V4 As UInt32
            Dim V1S As Byte
            Dim V2S As UInt16
            Dim V4S As UInt32

            Select Case Size
                ' A set high bit means negative, and the magnitude is 256 minus the byte: &HFF
                ' gives -1 and &H80 gives -128, while &H7F stays 127.
                Case 1
                    If (DataIn(0) And 128) Then
                        V1S = (256 - DataIn(0))
                        CV = V1S * -1
                    Else
                        CV = DataIn(0)
                    End If
                Case 2
                    ' Two bytes are read high byte first: {&H01, &H2C} gives 300. For {&HFF, &H38}
                    ' the raw value is 65336, and 65536 - 65336 = 200, giving -200.
                    If (DataIn(0) And 128) Then
                        B = DataIn(0)
                        V2S = (B << 8) + (DataIn(1))
                        V2S = 65536 - V2S
                        CV = V2S * -1
                    Else
                        B = DataIn(0)
                        CV = (B << 8) + (DataIn(1))
                    End If
                Case 4
                    ' The bytes are shifted through the Double B, so each shift is done on a wider
                    ' integer rather than a Byte. Example: {&HFF,&HFF,&HFF,&HFE} is 4294967294,
                    ' and 4294967296 minus that gives -2.
                    If (DataIn(0) And 128) Then
                        B = DataIn(0)
                        V4S = (B << 24)
                        B = DataIn(1)
                        V4S += (B << 16)
                        B = DataIn(2)
                        V4S += (B << 8)
                        V4S += DataIn(3)
                        V4S = 4294967296 - V4S
                        CV = V4S * -1
                    Else
                        B = DataIn(0)
                        CV = (B << 24)
                        B = DataIn(1)
                        CV += (B << 16)
                        B = DataIn(2)
                        CV += (B << 8)
                        CV += (DataIn(3))
                    End If
                ' Without a usable Size the width comes from the array itself. A 3-byte array
                ' reaches no case and decodes to 0 without a warning.
                Case Else
                    Select Case (DataIn.Length)
                        Case 1
                            If (DataIn(0) And 128) Then
                                V1 = (256 - DataIn(0))
                                CV = V1 * -1
                            Else
                                CV = DataIn(0)
                            End If
                        Case 2
                            If (DataIn(0) And 128) Then
                                B = DataIn(0)
                                V2 = (B << 8) + (DataIn(1))
                                V2 = 65536 - V2
                                CV = V2 * -1
                            Else
                                B = DataIn(0)
                                CV = (B << 8) + (DataIn(1))
                            End If
                        Case 4
                            If (DataIn(0) And 128) Then
                                B = DataIn(0)
                                V4 = (B << 24)
                                B = DataIn(1)
                                V4 += (B << 16)
                                B = DataIn(2)
                                V4 += (B << 8)
                                V4 += DataIn(3)
                                V4 = 4294967296 - V4
                                CV = V4 * -1
                            Else
                                B = DataIn(0)
                                CV = (B << 24)
                                B = DataIn(1)
                                CV += (B << 16)
                                B = DataIn(2)
                                CV += (B << 8)
                                CV += (DataIn(3))
                            End If
                    End Select

            End Select

            Return CV

        Catch ex As Exception
            fDEBUG_ZW("ERROR in ZWave_Bytes_to_Value: " & ex.Message)
            WriteMon("Z-Wave Warning", "An exception converting Z-Wave data into a value was handled - Z-Wave data (e.g. temperature, watts, etc.) for a node may be incorrect.", "")
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Builds a display label for a node: the device name plus "(Node n)" when a device record
    ''' exists, or a fixed label for the local interface's own node. When a remote owns the node ID,
    ''' its friendly name is used, or "Remote Interface Node n". Otherwise the label is red HTML
    ''' text marking the node as invalid or missing. Invalid node numbers and exceptions return
    ''' plain text instead of throwing.
    ''' </summary>
    Friend Function Get_ZWave_Node_Reference(ByVal iNode As Int32) As String

        If ZW_Constants.InvalidNode(iNode) Then Return "INVALID NODE"

        Dim sName As String = ""

        Dim HSdev As Classes.DeviceClass = Nothing
        Dim ZWDev As ZwaveAPI = Nothing

        Try

            HSdev = Nothing
            Try
                HSdev = Find_First_Device_Using_ZWave_NodeID(iNode)
            Catch ex As Exception
                HSdev = Nothing
            End Try

            If HSdev Is Nothing Then

                sName = ""

                'no real device, check the zwave object
                If gZwave.zwave1.NodeID = iNode Then
                    sName = "BravoBex" & " (Node " & iNode.ToString & ")"
                Else

                    'let's check all of our remotes, too
                    For Each ZWDev In gZwaveRemoteCol

                        ' The first remote whose own NodeID matches supplies the name, and the
                        ' loop stops there.
                        If ZWDev.NodeID = iNode Then
                            sName = ZWDev.gFriendlyName
                            If String.IsNullOrEmpty(sName) Then
                                sName = "Remote Interface Node " & ZWDev.NodeID.ToString
                            End If
                            Exit For
                        End If

                    Next

                End If

                'no real device, and no Remote dongle
                If String.IsNullOrEmpty(sName) Then
                    Dim fClr As String = "#FF0000"
                    sName = HTML_StartFont(fClr) & "INVALID/MISSING NODE " & iNode.ToString & "</font>"
                End If

            Else
                sName = DeviceName(HSdev) & " (Node " & iNode.ToString & ")"
            End If

        Catch ex As Exception
            sName = "Exception retrieving node " & iNode & " reference: " & ex.Message
        End Try

        Return sName

    End Function

    ''' <summary>
    ''' Chooses the interface object that sends commands to a node. A RemoteInterface of 0 in the
    ''' main interface's node table selects the main interface. Any other value must match the
    ''' NodeID of an initialized remote in gZwaveRemoteCol; otherwise the problem is logged and
    ''' Nothing is returned. Nothing also comes back for invalid nodes and exceptions.
    ''' </summary>
    Friend Function GetInterfaceZWAPI(ByVal NodeID As Integer) As ZwaveAPI

        If ZW_Constants.InvalidNode(NodeID) Then Return Nothing

        Dim ZWDev As ZwaveAPI = Nothing
        Try
            'first, check if it is assigned to the special Remote Interface to send commands for Z-Wave Plus devices
            Dim Remoteid As Integer = gZwave.zwave1.ZWNodes(NodeID).RemoteInterface
            If (Remoteid <> 0) Then
                'this node is assigned to an alternate Remote Interface
                For Each ZWDev In gZwaveRemoteCol
                    If ZWDev IsNot Nothing Then
                        If ZWDev.Initialized Then
                            If ZWDev.NodeID = Remoteid Then
                                'This is the interface to be used for commands
                                Return ZWDev
                            End If
                        End If
                    End If
                Next
            Else
                'send the commands over the main interface for this device
                Return gZwave.zwave1
            End If
            'if we get this far, the node is assigned to a remote interface, but the remote interface is unknown/not initialized
            WriteMon("Error", "Node ID " & NodeID.ToString & " is set to use the interface with Node ID " & Remoteid.ToString & " but that interface is not available. Check the remote interface setting for this node", "")
            Return Nothing

        Catch ex As Exception
            WriteMon("Error", "Exception finding Z-Wave interface for node " & NodeID.ToString & ": " & ex.Message, "")
            fDEBUG_ZW("Exception finding Z-Wave interface for node " & NodeID.ToString & ": " & ex.Message)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Counts the nodes that share the given node's remote interface, the node itself included.
    ''' Returns -1 for an invalid node, for a node on the main interface (RemoteInterface 0), for a
    ''' remote that is missing or not initialized, and on exceptions. Neighbor_Count_Rating treats
    ''' -1 as a cue to use the main interface's node count.
    ''' </summary>
    Friend Function GetInterfaceZWAPICount(ByVal NodeID As Integer) As Integer

        If ZW_Constants.InvalidNode(NodeID) Then Return -1

        Dim bFoundRemote As Boolean = False
        Dim Remote As ZwaveAPI = Nothing

        Try
            Dim Remoteid As Integer = gZwave.zwave1.ZWNodes(NodeID).RemoteInterface
            If (Remoteid <> 0) Then
                For Each Remote In gZwaveRemoteCol
                    If Remote IsNot Nothing AndAlso Remote.Initialized Then
                        If Remote.NodeID = Remoteid Then
                            'We found our Remote Interface
                            bFoundRemote = True
                            Exit For
                        End If
                    End If
                Next
            End If

            If Not bFoundRemote Then
                Return -1
            End If

            'it is possible to have more than 1 Remote as mesh networks are supported.
            ' this code will return the count of the number of nodes supported by this remote
            Dim iCount As Integer = 0
            ' Indices start at 1, so entry 0 of ZWNodes is never counted. Example: nodes 5, 6 and
            ' 9 all with RemoteInterface 3 give a count of 3 for any of them.
            For x = 1 To gZwave.zwave1.ZWNodes.Length - 1
                If gZwave.zwave1.ZWNodes(x).RemoteInterface = Remoteid Then
                    'Add to the count of the number of Nodes supported by this controller and
                    'return it
                    iCount += 1
                End If
            Next

            Return iCount

        Catch ex As Exception
            Return -1 ' something is wrong

        End Try

    End Function


#End Region

#Region "zWave Specific Reports"

    ''' <summary>
    ''' Rates how well connected a node is from ZWave_GRI_Bytes, read here as one bit per node.
    ''' Count receives the number of set bits, excluding the node's own, and the rating compares
    ''' that with the number of nodes on the same interface. Returns Unknown for missing data, fewer
    ''' than 29 bytes, an uninitialized network, no known nodes or an exception. Count is left
    ''' unchanged by the early returns.
    ''' </summary>
    Public Function Neighbor_Count_Rating(ByRef dv As Classes.DeviceClass, ByRef Count As Integer) As Global_Enums.ZWave_Neighbor_Rating

        If dv Is Nothing Then Return Global_Enums.ZWave_Neighbor_Rating.Unknown
        If dv.ZWave_GRI_Bytes Is Nothing Then Return Global_Enums.ZWave_Neighbor_Rating.Unknown
        If dv.ZWave_GRI_Bytes.Length < 29 Then Return Global_Enums.ZWave_Neighbor_Rating.Unknown
        If Not gZwaveInitialized Then Return Global_Enums.ZWave_Neighbor_Rating.Unknown

        Dim CtrlNode As Integer = 0
        Dim NodeCount As Integer = 0
        Dim ThisRoot As Integer = 0
        ' A node on a remote interface is measured against that remote's node count; every other
        ' node falls back to the main interface's NodeCount.
        Dim NodesKnown As Integer = GetInterfaceZWAPICount(dv.zwave_nodeid)
        If (NodesKnown = -1) Then
            NodesKnown = gZwave.zwave1.NodeCount 'default
        End If
        If NodesKnown < 1 Then Return Global_Enums.ZWave_Neighbor_Rating.Unknown
        Dim Percent As Double = 0
        Try
            ' 29 bytes of 8 bits cover nodes 1 to 232, with node = byte*8 + bit + 1: bit 0 of byte
            ' 0 is node 1, and bit 2 of byte 1 is node 11. The node's own bit is skipped, so it
            ' never counts itself.
            For X = 0 To 28
                For Y = 0 To 7
                    ThisRoot = (X * 8) + (Y + 1)
                    If ThisRoot <> dv.zwave_nodeid Then
                        Select Case Y
                            Case 0
                                If (dv.ZWave_GRI_Bytes(X) And 1) Then
                                    NodeCount += 1
                                End If
                            Case 1
                                If (dv.ZWave_GRI_Bytes(X) And 2) Then
                                    NodeCount += 1
                                End If
                            Case 2
                                If (dv.ZWave_GRI_Bytes(X) And 4) Then
                                    NodeCount += 1
                                End If
                            Case 3
                                If (dv.ZWave_GRI_Bytes(X) And 8) Then
                                    NodeCount += 1
                                End If
                            Case 4
                                If (dv.ZWave_GRI_Bytes(X) And 16) Then
                                    NodeCount += 1
                                End If
                            Case 5
                                If (dv.ZWave_GRI_Bytes(X) And 32) Then
                                    NodeCount += 1
                                End If
                            Case 6
                                If (dv.ZWave_GRI_Bytes(X) And 64) Then
                                    NodeCount += 1
                                End If
                            Case 7
                                If (dv.ZWave_GRI_Bytes(X) And 128) Then
                                    NodeCount += 1
                                End If
                        End Select
                    End If
                Next
            Next
            Count = NodeCount
            ' No neighbours is Poor. Otherwise the share of known nodes, capped at 1, is Poor
            ' below 0.2 (unless there are 10 or more neighbours), Acceptable below 0.45, and
            ' Excellent at or above 0.45. Examples: 6 of 40 is 0.15, Poor; 12 of 80 is 0.15 but
            ' has at least 10 neighbours, Acceptable; 15 of 40 is 0.375, Acceptable; 20 of 40 is
            ' 0.5, Excellent.
            If NodeCount < 1 Then Return Global_Enums.ZWave_Neighbor_Rating.Poor
            If NodeCount > NodesKnown Then
                Percent = 1
            Else
                Percent = (NodeCount / NodesKnown)
            End If
            Select Case Percent
                Case Is < 0.2
                    If NodeCount >= 10 Then
                        Return Global_Enums.ZWave_Neighbor_Rating.Acceptable
                    End If
                    Return Global_Enums.ZWave_Neighbor_Rating.Poor
                Case Is < 0.45 : Return Global_Enums.ZWave_Neighbor_Rating.Acceptable
                Case Else : Return Global_Enums.ZWave_Neighbor_Rating.Excellent
            End Select
        Catch ex As Exception
            WriteMon("Error", "Exception calculating node neighbor rating for " & DeviceName(dv) & ": " & ex.Message, "")
        End Try
        Return Global_Enums.ZWave_Neighbor_Rating.Unknown

    End Function

#End Region

End Module
#End Region
