' Translates an X10-style command for a house code and one or more device codes into Z-Wave sends.
' Each device code is resolved to a device. Scene-controller buttons and devices with invalid node
' IDs are swapped for their parent node, and nodes that NodeExists rejects are dropped. The
' remaining devices are sorted into BASIC, binary-switch and multilevel-switch lists, with
' matching comma-terminated node-ID strings. The command and the command class of the caller's
' device then decide which Set_*_Real helper receives which list and which level, and the helper
' results fold into one return code. A -1 result logs the failure and, for a single device code,
' pushes and commits a status update.
#If Not _MONO Then
Imports Scheduler.ZWaveComponent
#End If
Imports System.Xml.Serialization
Imports System.Threading.Thread
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Portal
Imports Zensys.ZWave.Xml
Imports Scheduler.Classes
Imports ZWave_Company
Imports ZWave_Utils

Partial Public Class clsZwave
	Inherits System.MarshalByRefObject

#Region "Commands"

    ''' <summary>
    ''' The lists are built from housecode and devicecode, but dv supplies the command class, scene,
    ''' notification and manufacturer tests, so the devices addressed can differ from dv. brightness
    ''' is ByRef, so the rewrites in the 99/100 branch and the 100 branch reach the caller's
    ''' variable. No_Queue is passed unchanged to every send helper.
    ''' </summary>
    Public Sub ExecNow_ZWave(ByRef dv As Scheduler.Classes.DeviceClass, ByRef housecode As String, ByRef devicecode As String, ByRef command As Integer, ByRef brightness As Integer, ByVal No_Queue As Boolean)
        ' Running result: 0 at start, helper results are added to it, and -1 marks a failure that
        ' triggers the error path at the end.
        Dim rtn As Integer
        ' dest collects BASIC-list node IDs, destNLB_INDICATORS the multilevel ones and
        ' destNLB_POWER the binary ones. Each entry ends with a comma, so nodes 5 and 12 give
        ' "5,12,". The three are concatenated for helpers that take a node string instead of a
        ' list.
        Dim dest As String = ""
        Dim destNLB As String = ""
        Dim destNLB_INDICATORS As String = ""
        Dim destNLB_POWER As String = ""
        Dim spl() As String
        Dim j As Integer
        Dim drv As Scheduler.Classes.DeviceClass
        ' Parent device used when drv itself cannot be addressed; it is reset to Nothing before
        ' each lookup so a previous iteration's parent is not reused.
        Dim drv_node As Scheduler.Classes.DeviceClass = Nothing
        Dim i As Integer
        ' Per-class ScenePair lists, each pair holding a device and the node ID to address;
        ' alMember_Final is their union in BASIC, BINARY, MULTILEVEL order.
        Dim alMember_BASIC As New List(Of ScenePair)
        Dim alMember_BINARY As New List(Of ScenePair)
        Dim alMember_MULTILEVEL As New List(Of ScenePair)
        Dim alMember_Final As New List(Of ScenePair)

        ' With Resume Next a failing statement is skipped and execution carries on; the only
        ' statement that reads Err afterwards is in the thermostat setback branch.
        On Error Resume Next
        ' Nothing is sent, logged or updated until the Z-Wave layer reports itself initialized.
        If gZwaveInitialized = False Then Exit Sub


        ' A "+" means several units under the same house code: "3+7" splits into "3" and "7", and
        ' each part is trimmed and looked up with the shared housecode.
        If InStr(devicecode, "+") > 0 Then
            spl = Split(devicecode, "+")
            For j = 0 To UBound(spl)
                ' A code with no device gives Nothing and is skipped without a log, as is a device
                ' whose own or parent node NodeExists rejects.
                drv = Getx10codesDV(x10c_hc(housecode), x10c_dc(spl(j).Trim))
                If drv Is Nothing = False Then
                    ' For buttons and invalid node IDs the ScenePair keeps the child device in dv
                    ' but the parent's node ID in Node, and the parent's ID goes into the node
                    ' string.
                    If IsSceneControllerButton(drv) Or (InvalidNode(drv.zwave_nodeid) = True) Then
                        drv_node = Nothing
                        drv_node = Get_ZWave_Parent(drv)
                        If drv_node Is Nothing = False Then
                            If NodeExists(drv_node.zwave_nodeid) = True Then
                                ' Classification uses the child device's command class, not the
                                ' parent's: SWITCH_BINARY goes to the binary list,
                                ' SWITCH_MULTILEVEL to the multilevel list, anything else to the
                                ' BASIC list.
                                If drv.ZWave_CommandClass = Types.SWITCH_BINARY Then
                                    Dim sp As New ScenePair
                                    sp.dv = drv
                                    sp.Node = drv_node.zwave_nodeid
                                    alMember_BINARY.Add(sp)
                                    destNLB_POWER &= drv_node.zwave_nodeid.ToString & ","
                                Else
                                    If drv.ZWave_CommandClass = Types.SWITCH_MULTILEVEL Then
                                        Dim sp As New ScenePair
                                        sp.dv = drv
                                        sp.Node = drv_node.zwave_nodeid
                                        alMember_MULTILEVEL.Add(sp)
                                        destNLB_INDICATORS &= drv_node.zwave_nodeid.ToString & ","
                                    Else
                                        Dim sp As New ScenePair
                                        sp.dv = drv
                                        sp.Node = drv_node.zwave_nodeid
                                        alMember_BASIC.Add(sp)
                                        dest &= drv_node.zwave_nodeid.ToString & ","
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Direct path: the device's own node ID is used when NodeExists accepts
                        ' it.
                        If NodeExists(drv.zwave_nodeid) = True Then
                            If drv.ZWave_CommandClass = Types.SWITCH_BINARY Then
                                Dim sp As New ScenePair
                                sp.dv = drv
                                sp.Node = drv.zwave_nodeid
                                alMember_BINARY.Add(sp)
                                destNLB_POWER &= drv.zwave_nodeid.ToString & ","
                            Else
                                If drv.ZWave_CommandClass = Types.SWITCH_MULTILEVEL Then
                                    Dim sp As New ScenePair
                                    sp.dv = drv
                                    sp.Node = drv.zwave_nodeid
                                    alMember_MULTILEVEL.Add(sp)
                                    destNLB_INDICATORS &= drv.zwave_nodeid.ToString & ","
                                Else
                                    Dim sp As New ScenePair
                                    sp.dv = drv
                                    sp.Node = drv.zwave_nodeid
                                    alMember_BASIC.Add(sp)
                                    dest &= drv.zwave_nodeid.ToString & ","
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Else
            ' Single device code: the same resolution and classification as the loop above,
            ' applied once.
            drv = Getx10codesDV(x10c_hc(housecode), x10c_dc(devicecode))
            If drv Is Nothing = False Then
                If IsSceneControllerButton(drv) Or (InvalidNode(drv.zwave_nodeid) = True) Then
                    drv_node = Nothing
                    drv_node = Get_ZWave_Parent(drv)
                    If drv_node Is Nothing = False Then
                        If NodeExists(drv_node.zwave_nodeid) = True Then

                            If drv.ZWave_CommandClass = Types.SWITCH_BINARY Then
                                Dim sp As New ScenePair
                                sp.dv = drv
                                sp.Node = drv_node.zwave_nodeid
                                alMember_BINARY.Add(sp)
                                destNLB_POWER &= drv_node.zwave_nodeid.ToString & ","
                            Else
                                If drv.ZWave_CommandClass = Types.SWITCH_MULTILEVEL Then
                                    Dim sp As New ScenePair
                                    sp.dv = drv
                                    sp.Node = drv_node.zwave_nodeid
                                    alMember_MULTILEVEL.Add(sp)
                                    destNLB_INDICATORS &= drv_node.zwave_nodeid.ToString & ","
                                Else
                                    Dim sp As New ScenePair
                                    sp.dv = drv
                                    sp.Node = drv_node.zwave_nodeid
                                    alMember_BASIC.Add(sp)
                                    dest &= drv_node.zwave_nodeid.ToString & ","
                                End If
                            End If

                        End If
                    End If
                Else
                    If NodeExists(drv.zwave_nodeid) = True Then

                        If drv.ZWave_CommandClass = Types.SWITCH_BINARY Then
                            Dim sp As New ScenePair
                            sp.dv = drv
                            sp.Node = drv.zwave_nodeid
                            alMember_BINARY.Add(sp)
                            destNLB_POWER &= drv.zwave_nodeid.ToString & ","
                        Else
                            If drv.ZWave_CommandClass = Types.SWITCH_MULTILEVEL Then
                                Dim sp As New ScenePair
                                sp.dv = drv
                                sp.Node = drv.zwave_nodeid
                                alMember_MULTILEVEL.Add(sp)
                                destNLB_INDICATORS &= drv.zwave_nodeid.ToString & ","
                            Else
                                Dim sp As New ScenePair
                                sp.dv = drv
                                sp.Node = drv.zwave_nodeid
                                alMember_BASIC.Add(sp)
                                dest &= drv.zwave_nodeid.ToString & ","
                            End If
                        End If

                    End If
                End If
            End If
        End If

        ' BASIC members go in first, then BINARY, then MULTILEVEL, and helpers receiving
        ' alMember_Final see them in that order.
        If alMember_BASIC.Count > 0 Then
            For i = 0 To alMember_BASIC.Count - 1
                alMember_Final.Add(alMember_BASIC(i))
            Next
        End If
        If alMember_BINARY.Count > 0 Then
            For i = 0 To alMember_BINARY.Count - 1
                alMember_Final.Add(alMember_BINARY(i))
            Next
        End If
        If alMember_MULTILEVEL.Count > 0 Then
            For i = 0 To alMember_MULTILEVEL.Count - 1
                alMember_Final.Add(alMember_MULTILEVEL(i))
            Next
        End If
        ' No addressable node was found, so the method returns with no send, no log and no status
        ' update.
        If alMember_Final.Count < 1 Then Exit Sub

        'Has the scene device been set to NO BINARY (check if they are the same count)?
        Dim IsAllBasic As Boolean = False
        ' True only when the BASIC count equals the binary count plus the multilevel count. A lone
        ' device always gives 1 vs 0 or 0 vs 1, so this is False for it, while one BASIC plus one
        ' BINARY member gives 1 = 1 + 0, True. When True, the branches below address only the
        ' binary and multilevel lists through their own class helpers and send nothing to the
        ' BASIC list.
        If alMember_BASIC.Count = (alMember_BINARY.Count + alMember_MULTILEVEL.Count) Then IsAllBasic = True

        rtn = 0
        ' Every case folds helper results the same way: a -1 from a helper sets rtn to -1, and any
        ' other value is added to the current rtn.
        Select Case command
            Case X10.VALUE_SET
                If gDebug = True Then fDEBUG_ZW("[[[ In ExecNow handling Value_Set on " & DeviceName(dv) & " using command class " & dv.ZWave_CommandClass.ToString & ", NoQueue=" & No_Queue.ToString & ", NL/NLB=" & dest & "/" & destNLB_POWER & " ]]]")
                ' The choice goes by dv's command class, not by the resolved members, so a group
                ' triggered from a BASIC device follows the BASIC rules even when its members are
                ' switches.
                Select Case dv.ZWave_CommandClass
                    ' NOTIFICATION, and SENSOR_ALARM further down, have empty cases: VALUE_SET
                    ' sends nothing for them and rtn stays 0.
                    Case Types.NOTIFICATION
                    Case Types.BASIC
                        ' 0 and 255 are passed through unchanged as the level.
                        Select Case brightness
                            Case 0, 255
                                If IsAllBasic = True Then
                                    If alMember_BINARY.Count > 0 Then
                                        i = Set_SwitchBinary_Real(brightness, alMember_BINARY, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                    If alMember_MULTILEVEL.Count > 0 Then
                                        i = Set_SwitchMultilevel_Real(brightness, alMember_MULTILEVEL, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                Else
                                    i = Set_Basic_Real(brightness, alMember_Final, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                End If
                            ' 99 and 100 are rewritten to SWITCHED_ON before sending; because
                            ' brightness is ByRef the caller's variable holds SWITCHED_ON
                            ' afterwards too.
                            Case 99, 100 'Special Handling for New Z-Wave 1.0.5+ Set Switch Multilevel to ON
                                brightness = SWITCHED_ON
                                If IsAllBasic = True Then
                                    If alMember_BINARY.Count > 0 Then
                                        i = Set_SwitchBinary_Real(brightness, alMember_BINARY, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                    If alMember_MULTILEVEL.Count > 0 Then
                                        i = Set_SwitchMultilevel_Real(brightness, alMember_MULTILEVEL, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                Else
                                    i = Set_Basic_Real(brightness, alMember_Final, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                End If
                            ' Any other level: binary members only ever get SWITCHED_ON, while
                            ' BASIC and multilevel members get the level as given. In the
                            ' non-IsAllBasic branch all three lists still go through
                            ' Set_Basic_Real, so level 40 sends 40 to BASIC members, SWITCHED_ON
                            ' to binary ones and 40 to multilevel ones.
                            Case Else
                                If IsAllBasic = True Then
                                    If alMember_BINARY.Count > 0 Then
                                        i = Set_SwitchBinary_Real(SWITCHED_ON, alMember_BINARY, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                    If alMember_MULTILEVEL.Count > 0 Then
                                        i = Set_SwitchMultilevel_Real(brightness, alMember_MULTILEVEL, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                Else
                                    If alMember_BASIC.Count > 0 Then
                                        i = Set_Basic_Real(brightness, alMember_BASIC, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                    If alMember_BINARY.Count > 0 Then
                                        i = Set_Basic_Real(SWITCHED_ON, alMember_BINARY, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                    If alMember_MULTILEVEL.Count > 0 Then
                                        i = Set_Basic_Real(brightness, alMember_MULTILEVEL, No_Queue, True)
                                        rtn = IIf(i = -1, -1, rtn + i)
                                    End If
                                End If
                        End Select
                    Case Types.BASIC_WINDOW_COVERING
                        ' Window covering gets a two-way choice: 0 stays 0 and any other level is
                        ' sent as MAX_NODES_IN_GROUP. The target is the combined node string of
                        ' all three lists, in BASIC, multilevel, binary order.
                        i = Set_BasicWindow_Real(IIf(brightness = 0, 0, MAX_NODES_IN_GROUP), dest & destNLB_INDICATORS & destNLB_POWER, No_Queue)
                        rtn = IIf(i = -1, -1, rtn + i)
                    Case Types.LOCK
                        ' Lock and door lock receive the level unchanged plus the same combined
                        ' node string.
                        i = Set_Lock_Real(brightness, dest & destNLB_INDICATORS & destNLB_POWER, No_Queue)
                        rtn = IIf(i = -1, -1, rtn + i)
                    Case Types.DOOR_LOCK
                        i = Set_Door_Lock_Real(brightness, dest & destNLB_INDICATORS & destNLB_POWER, No_Queue)
                        rtn = IIf(i = -1, -1, rtn + i)
                    Case Types.SENSOR_ALARM 'Do not allow sending an ALARM _SET directly from a tile or button press
                    Case Types.CLIMATE_CONTROL_SCHEDULE
                        ' Only manufacturer ID 2 with product type 100 is handled, and other
                        ' CLIMATE_CONTROL_SCHEDULE devices leave rtn at 0. The setback is not sent
                        ' now but queued as a SETBACK_SET item on the parent's wake-up queue.
                        If dv.zwave_MFG_ID = 2 And dv.zwave_MFG_Prod_Type = 100 Then 'Handle special case for the TZ29 Predictive Thermostat that requires a configuration set for each setback command
                            ' Clears Err so the check after Enqueue reflects only errors raised
                            ' inside this block.
                            Err.Clear()

                            Dim tc As New Classes.DeviceClass.zwave_wakeup_queue_item
                            tc.item_type = DeviceClass.zwave_wakeup_queue_item_types.SETBACK_SET
                            tc.setback_enable = brightness 'Set_ZWave_ThermostatModeSet expects a "1" for "Enable" or a "0" for "Disabled"
                            'So, check for a negative "Enable" value...In this case, negative denotes "Setback Disabled" validated after we get our Value Add Setup custom data below
                            If dv.ZWave_Scene_Manual Is Nothing Then dv.ZWave_Scene_Manual = ""
                            ' setback_value comes from dv.ZWave_Scene_Manual, which is first
                            ' turned from Nothing into an empty string.
                            tc.setback_value = dv.ZWave_Scene_Manual

                            ' wakeup_node starts as dv's node and becomes the parent's node when a
                            ' parent exists; it only feeds the log line.
                            Dim wakeup_node As Integer = dv.zwave_nodeid
                            Dim pdv As Scheduler.Classes.DeviceClass = Nothing
                            pdv = Get_ZWave_Parent(dv)
                            If pdv Is Nothing = False Then
                                wakeup_node = pdv.zwave_nodeid
                                ' The parent's queue is created on first use.
                                If pdv.zwave_wakeup_queue Is Nothing Then
                                    pdv.zwave_wakeup_queue = New Queue
                                End If
                            End If
                            If gDebug = True Then WriteMon("Z-Wave", "Queuing command for thermostat since it is not awake, ID: " & wakeup_node.ToString, "")
                            ' The queue belongs to pdv. If Get_ZWave_Parent returned Nothing this
                            ' call raises, Resume Next skips it, and the Err check below turns
                            ' that into rtn = -1.
                            pdv.zwave_wakeup_queue.Enqueue(tc)

                            If Err.Number Then
                                rtn = -1
                            End If
                        End If
                    ' With IsAllBasic, binary members get 0 for level 0 and SWITCHED_ON for any
                    ' other level, while multilevel members get the raw level. Otherwise every
                    ' member gets the raw level through Set_Basic_Real.
                    Case Types.SWITCH_BINARY
                        If IsAllBasic = True Then
                            If alMember_BINARY.Count > 0 Then
                                If brightness = 0 Then
                                    i = Set_SwitchBinary_Real(0, alMember_BINARY, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                Else
                                    i = Set_SwitchBinary_Real(SWITCHED_ON, alMember_BINARY, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                End If
                            End If
                            If alMember_MULTILEVEL.Count > 0 Then
                                i = Set_SwitchMultilevel_Real(brightness, alMember_MULTILEVEL, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                        Else
                            i = Set_Basic_Real(brightness, alMember_Final, No_Queue, True)
                            rtn = IIf(i = -1, -1, rtn + i)
                        End If
                    Case Types.SWITCH_MULTILEVEL 'Use new Z-Wave 1.0.5+ Set SWITCH_MULTILEVEL which takes a 0 - 99 range and 255 = previous state (not the old and its flashing problem)
                        ' Same rules as the SWITCH_BINARY case above.
                        If IsAllBasic = True Then
                            If alMember_BINARY.Count > 0 Then
                                If brightness = 0 Then
                                    i = Set_SwitchBinary_Real(0, alMember_BINARY, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                Else
                                    i = Set_SwitchBinary_Real(SWITCHED_ON, alMember_BINARY, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                End If
                            End If
                            If alMember_MULTILEVEL.Count > 0 Then
                                i = Set_SwitchMultilevel_Real(brightness, alMember_MULTILEVEL, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                        Else
                            i = Set_Basic_Real(brightness, alMember_Final, No_Queue, True)
                            rtn = IIf(i = -1, -1, rtn + i)
                        End If
                    Case Else
                        ' Any other class sends the raw level to every member through
                        ' Set_Basic_Real.
                        i = Set_Basic_Real(brightness, alMember_Final, No_Queue, True)
                        rtn = IIf(i = -1, -1, rtn + i)
                End Select
            Case X10.TURN_ON
                If gDebug = True Then fDEBUG_ZW("[[[ In ExecNow handling UON on " & DeviceName(dv) & " using command class " & dv.ZWave_CommandClass.ToString & ", NoQueue=" & No_Queue.ToString & ", NL/NLB=" & dest & "/" & destNLB_POWER & " ]]]")
                ' TURN_ON compares dv's primary command class with SCENE_CONTROLLER_CONF; a device
                ' of that class that is not a button sends nothing and leaves rtn at 0.
                If dv.ZWave_CommandClass = Types.SCENE_CONTROLLER_CONF Then
                    If IsSceneControllerButton(dv) Then
                        ' The scene call gets the on flag True, the fixed argument 5, rtn and
                        ' No_Queue; a False return marks failure.
                        If ZWave_Utils.Execute_ZWave_Controller_Scene(dv, True, 5, rtn, No_Queue) = False Then rtn = -1
                    End If
                Else
                    If dv Is Nothing = False Then
                        ' The alarm path needs a NOTIFICATION device with class version above 1
                        ' and a sensor type set. The sensor type is narrowed to Byte and sent with
                        ' SWITCHED_ON to the combined node string, then the device string records
                        ' alarms as enabled.
                        If dv.ZWave_CommandClass_Version > 1 And dv.ZWave_SensorType > 0 And dv.ZWave_CommandClass = Types.NOTIFICATION Then
                            Dim ALARM_Sensor_On As Byte = dv.ZWave_SensorType
                            i = Set_Alarm_Real(ALARM_Sensor_On, SWITCHED_ON, dest & destNLB_INDICATORS & destNLB_POWER, No_Queue)
                            rtn = IIf(i = -1, -1, rtn + i)

                            SetDevString(dv.hc, dv.dc, "Alarms Enabled", True)
                        ElseIf dv.ZWave_CommandClass_Version < 1 And dv.ZWave_CommandClass = Types.NOTIFICATION Then
                            rtn = (rtn + 1)
                        Else
                            ' Every list entry appended a node ID to one of the three strings, so
                            ' this test passes whenever any list has members. Each list then
                            ' receives SWITCHED_ON through its own class helper.
                            If dest & destNLB_INDICATORS & destNLB_POWER <> "" Then 'Vp 7775 Fix: 9/7/13
                                If alMember_BINARY.Count > 0 Then
                                    i = Set_SwitchBinary_Real(SWITCHED_ON, alMember_BINARY, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                End If
                                If alMember_MULTILEVEL.Count > 0 Then
                                    i = Set_SwitchMultilevel_Real(SWITCHED_ON, alMember_MULTILEVEL, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                End If
                                If alMember_BASIC.Count > 0 Then
                                    i = Set_Basic_Real(SWITCHED_ON, alMember_BASIC, No_Queue, True)
                                    rtn = IIf(i = -1, -1, rtn + i)
                                End If
                            End If

                            ' Manufacturer ID 2 devices that pass ZWave_CheckClass for
                            ' MULTI_INSTANCE get a level refresh through GetAllLevels without
                            ' waiting, issued after the sends.
                            If dv.zwave_MFG_ID = 2 Then
                                If dv.ZWave_CheckClass(Types.MULTI_INSTANCE) Then
                                    GetAllLevels(dv, eWaitOrNot.DoNotWait, False, False)
                                End If
                            End If
                        End If
                    Else
                        ' When dv is Nothing the same on sends run, without the notification and
                        ' refresh checks.
                        If dest & destNLB_INDICATORS & destNLB_POWER <> "" Then 'Vp 7775 Fix: 9/7/13
                            If alMember_BINARY.Count > 0 Then
                                i = Set_SwitchBinary_Real(SWITCHED_ON, alMember_BINARY, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                            If alMember_MULTILEVEL.Count > 0 Then
                                i = Set_SwitchMultilevel_Real(SWITCHED_ON, alMember_MULTILEVEL, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                            If alMember_BASIC.Count > 0 Then
                                i = Set_Basic_Real(SWITCHED_ON, alMember_BASIC, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                        End If
                    End If
                End If
            Case X10.TURN_OFF 'Handle the button or tile press (everything goes off)
                If gDebug = True Then fDEBUG_ZW("[[[ In ExecNow handling UOFF on " & DeviceName(dv) & " using command class " & dv.ZWave_CommandClass.ToString & ", NoQueue=" & No_Queue.ToString & ", NL/NLB=" & dest & "/" & destNLB_POWER & " ]]]")
                ' Unlike TURN_ON, the scene test here uses ZWave_CheckClass on dv rather than
                ' comparing its primary class, and the scene runs with the on flag False.
                If dv.ZWave_CheckClass(Types.SCENE_CONTROLLER_CONF) Then
                    If IsSceneControllerButton(dv) Then
                        If ZWave_Utils.Execute_ZWave_Controller_Scene(dv, False, 5, rtn, No_Queue) = False Then rtn = -1
                    End If
                Else
                    If dv Is Nothing = False Then
                        ' Mirrors TURN_ON: the alarm call sends 0 for the sensor type and the
                        ' device string records alarms disabled, and a version below 1 again
                        ' counts as success without a send.
                        If dv.ZWave_CommandClass_Version > 1 And dv.ZWave_SensorType > 0 And dv.ZWave_CommandClass = Types.NOTIFICATION Then
                            Dim ALARM_Sensor_On As Byte = dv.ZWave_SensorType
                            i = Set_Alarm_Real(ALARM_Sensor_On, 0, dest & destNLB_INDICATORS & destNLB_POWER, No_Queue)
                            rtn = IIf(i = -1, -1, rtn + i)

                            SetDevString(dv.hc, dv.dc, "Alarms DISABLED", True)
                        ElseIf dv.ZWave_CommandClass_Version < 1 And dv.ZWave_CommandClass = Types.NOTIFICATION Then
                            rtn = (rtn + 1)
                        ElseIf dest & destNLB_INDICATORS & destNLB_POWER <> "" Then 'Vp 7775 Fix: 9/7/13
                            ' Every list is sent 0 through its class helper.
                            If alMember_BINARY.Count > 0 Then
                                i = Set_SwitchBinary_Real(0, alMember_BINARY, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                            If alMember_MULTILEVEL.Count > 0 Then
                                i = Set_SwitchMultilevel_Real(0, alMember_MULTILEVEL, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                            If alMember_BASIC.Count > 0 Then
                                i = Set_Basic_Real(0, alMember_BASIC, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                        End If
                    Else
                        ' When dv is Nothing the same off sends run.
                        If dest & destNLB_INDICATORS & destNLB_POWER <> "" Then 'Vp 7775 Fix: 9/7/13
                            If alMember_BINARY.Count > 0 Then
                                i = Set_SwitchBinary_Real(0, alMember_BINARY, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                            If alMember_MULTILEVEL.Count > 0 Then
                                i = Set_SwitchMultilevel_Real(0, alMember_MULTILEVEL, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                            If alMember_BASIC.Count > 0 Then
                                i = Set_Basic_Real(0, alMember_BASIC, No_Queue, True)
                                rtn = IIf(i = -1, -1, rtn + i)
                            End If
                        End If
                    End If
                End If
            Case X10.BRIGHT, X10.DIM
                If gDebug = True Then fDEBUG_ZW("[[[ In ExecNow handling UBRIGHT/UDIM on " & DeviceName(dv) & " using command class " & dv.ZWave_CommandClass.ToString & ", NoQueue=" & No_Queue.ToString & ", NL/NLB=" & dest & "/" & destNLB_POWER & " ]]]")
                ' A level of 100 becomes SWITCHED_ON_FULL, which routes it to the second branch
                ' below, since it is not below itself.
                If brightness = 100 Then brightness = SWITCHED_ON_FULL 'Per ZWAVE specs (Acrobat)

                ' Below SWITCHED_ON_FULL, binary members are switched off for levels under 1 and
                ' on otherwise, so 0 gives 0 and 40 gives SWITCHED_ON. Multilevel and BASIC
                ' members get the level itself.
                If brightness < SWITCHED_ON_FULL Then
                    If alMember_BINARY.Count > 0 Then
                        If brightness < 1 Then
                            i = Set_SwitchBinary_Real(0, alMember_BINARY, No_Queue, True)
                            rtn = IIf(i = -1, -1, rtn + i)
                        Else
                            i = Set_SwitchBinary_Real(SWITCHED_ON, alMember_BINARY, No_Queue, True)
                            rtn = IIf(i = -1, -1, rtn + i)
                        End If
                    End If
                    If alMember_MULTILEVEL.Count > 0 Then
                        i = Set_SwitchMultilevel_Real(brightness, alMember_MULTILEVEL, No_Queue, True)
                        rtn = IIf(i = -1, -1, rtn + i)
                    End If
                    If alMember_BASIC.Count > 0 Then
                        i = Set_Basic_Real(brightness, alMember_BASIC, No_Queue, True)
                        rtn = IIf(i = -1, -1, rtn + i)
                    End If
                Else
                    ' At or above SWITCHED_ON_FULL, binary members get SWITCHED_ON and the other
                    ' lists get the level unchanged.
                    If alMember_BINARY.Count > 0 Then
                        i = Set_SwitchBinary_Real(SWITCHED_ON, alMember_BINARY, No_Queue, True)
                        rtn = IIf(i = -1, -1, rtn + i)
                    End If
                    If alMember_MULTILEVEL.Count > 0 Then
                        i = Set_SwitchMultilevel_Real(brightness, alMember_MULTILEVEL, No_Queue, True)
                        rtn = IIf(i = -1, -1, rtn + i)
                    End If
                    If alMember_BASIC.Count > 0 Then
                        i = Set_Basic_Real(brightness, alMember_BASIC, No_Queue, True)
                        rtn = IIf(i = -1, -1, rtn + i)
                    End If
                End If
            Case X10.ALL_UNITS_OFF
                If gDebug = True Then fDEBUG_ZW("[[[ In ExecNow handling ALL_UNITS_OFF on " & DeviceName(dv) & " using command class " & dv.ZWave_CommandClass.ToString & ", NoQueue=" & No_Queue.ToString & ", NL/NLB=" & dest & "/" & destNLB_POWER & " ]]]")
                ' All-units-off and all-lights-off send identical commands: 0 to every list
                ' through its class helper.
                If alMember_BINARY.Count > 0 Then
                    i = Set_SwitchBinary_Real(0, alMember_BINARY, No_Queue, True)
                    rtn = IIf(i = -1, -1, rtn + i)
                End If
                If alMember_MULTILEVEL.Count > 0 Then
                    i = Set_SwitchMultilevel_Real(0, alMember_MULTILEVEL, No_Queue, True)
                    rtn = IIf(i = -1, -1, rtn + i)
                End If
                If alMember_BASIC.Count > 0 Then
                    i = Set_Basic_Real(0, alMember_BASIC, No_Queue, True)
                    rtn = IIf(i = -1, -1, rtn + i)
                End If
            Case X10.ALL_LIGHTS_OFF
                If gDebug = True Then fDEBUG_ZW("[[[ In ExecNow handling ALL_LIGHTS_OFF on " & DeviceName(dv) & " using command class " & dv.ZWave_CommandClass.ToString & ", NoQueue=" & No_Queue.ToString & ", NL/NLB=" & dest & "/" & destNLB_POWER & " ]]]")
                If alMember_BINARY.Count > 0 Then
                    i = Set_SwitchBinary_Real(0, alMember_BINARY, No_Queue, True)
                    rtn = IIf(i = -1, -1, rtn + i)
                End If
                If alMember_MULTILEVEL.Count > 0 Then
                    i = Set_SwitchMultilevel_Real(0, alMember_MULTILEVEL, No_Queue, True)
                    rtn = IIf(i = -1, -1, rtn + i)
                End If
                If alMember_BASIC.Count > 0 Then
                    i = Set_Basic_Real(0, alMember_BASIC, No_Queue, True)
                    rtn = IIf(i = -1, -1, rtn + i)
                End If
            Case X10.ALL_LIGHTS_ON
                If gDebug = True Then fDEBUG_ZW("[[[ In ExecNow handling ALL_LIGHTS_ON on " & DeviceName(dv) & " using command class " & dv.ZWave_CommandClass.ToString & ", NoQueue=" & No_Queue.ToString & ", NL/NLB=" & dest & "/" & destNLB_POWER & " ]]]")
                ' All-lights-on leaves binary members untouched and only logs their node string;
                ' multilevel and BASIC members get SWITCHED_ON.
                If alMember_BINARY.Count > 0 Then
                    If gDebug = True Then fDEBUG_ZW("NOT operating SWITCH_BINARY devices in All_LIGHTS_ON command: " & "" & destNLB_POWER)
                End If
                If alMember_MULTILEVEL.Count > 0 Then
                    i = Set_SwitchMultilevel_Real(SWITCHED_ON, alMember_MULTILEVEL, No_Queue, True)
                    rtn = IIf(i = -1, -1, rtn + i)
                End If
                If alMember_BASIC.Count > 0 Then
                    i = Set_Basic_Real(SWITCHED_ON, alMember_BASIC, No_Queue, True)
                    rtn = IIf(i = -1, -1, rtn + i)
                End If

            Case Else
                ' An unsupported command is only logged; rtn stays 0, so the failure path below is
                ' not taken.
                WriteMon("Error", "Unsupported command for Z-Wave devices: " & command.ToString, "")
        End Select
        ' Failure path: the device is looked up again from the original codes so it can be named
        ' in the log. When that lookup gives Nothing, the log falls back to the raw house and
        ' device codes.
        If rtn = -1 Then
            drv = Nothing
            drv = Getx10codesDV(x10c_hc(housecode), x10c_dc(devicecode))
            If drv Is Nothing = False Then
                WriteMon("Error", "Failed sending Z-Wave command to device(s): " & DeviceName(drv) & " (" & housecode & devicecode & ")", "")
                If gDebug = True Then
                    fDEBUG_ZW("Error, failed sending Z-Wave command to device(s): " & DeviceName(drv) & " (" & housecode & devicecode & ")")
                End If
            Else
                WriteMon("Error", "Failed sending Z-Wave command to device(s): " & housecode & " " & devicecode, "")

                If gDebug = True Then
                    fDEBUG_ZW("Error, failed sending Z-Wave command to device(s): " & housecode & " " & devicecode)
                End If
            End If
            ' InStr returns the position of "+", and a nonzero position counts as True;
            ' multi-device commands stop here after logging, with no status change.
            If InStr(1, devicecode, "+") Then Exit Sub
            ' A single device gets its status set through UpdateValueStatusArray with
            ' X10.EXTENDED_CODE and zero values, and CommitDeviceStatusNow is called straight
            ' away, bracketed by the debug markers.
            UpdateValueStatusArray(housecode, devicecode, X10.EXTENDED_CODE, 0, 0, True, True)
            If gDebug Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: START  B >>>>>>>>>>>>>>>")
            CommitDeviceStatusNow()
            If gDebug Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: FINISH B >>>>>>>>>>>>>>>")
        End If
    End Sub

#End Region

End Class
