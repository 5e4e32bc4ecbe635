Option Strict Off
Option Explicit On
Imports Scheduler.Classes
Imports Zensys.ZWave


Partial Public Class clsZwave
    Inherits MarshalByRefObject


#Region " Colored Scene Controllers for NTFY "

    ''' <summary>
    ''' 255 also means "Device Default" as a ramp rate and "On or Last Level" as a member level.
    ''' </summary>
    ' Const SWITCHED_ON As Integer = 255 ' Z-Wave scene on command  ' declared in clsZwave.vb
    ''' <summary>
    ''' A member level of 99 is reported as "On Full", not as 99%.
    ''' </summary>
    ' Const SWITCHED_ON_FULL As Integer = 99 ' Z-Wave scene on full command  ' declared in clsZwave.vb

    ''' <summary>
    ''' Appends an HTML audit of each button of a multi-button scene controller to bup. It covers
    ''' the saved or manual scene, the scene ID and ramp rate read from the controller, and each
    ''' member node's level. NoQueue is passed to every controller and node query. The method
    ''' returns quietly when bup is Nothing.
    ''' </summary>
    Friend Sub LoadSceneControllerInfo_ForAudit(ByRef dvIN As Scheduler.Classes.DeviceClass, ByRef bup As System.Text.StringBuilder, ByVal NoQueue As Boolean)
        ' try to load the Scene Controller information for Audit (not for Colored Scene Controllers NTFY)

        If bup Is Nothing Then Exit Sub

        Dim devParent As Scheduler.Classes.DeviceClass
        Dim node As Integer
        Dim node_ref As String = ""
        Dim AssociationString As String = ""

        node = dvIN.zwave_nodeid
        devParent = Nothing
        Dim GotAnyButtons As Boolean = False

        ' A multi-button child device is replaced by its parent, which holds the button list and
        ' associations. Any other device is treated as the controller itself.
        If IsSceneControllerButton(dvIN) AndAlso (dvIN.misc And Enums.MiscFlag.ZWaveMultiButton) <> 0 Then
            ' get the parent device for the node id
            devParent = ZWave_Utils.Get_ZWave_Parent(dvIN)
            If devParent Is Nothing Then
                bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "The parent device for this node could not be found.</font>")
                Exit Sub
            End If
        Else
            devParent = dvIN
        End If

        Dim DevicesAR() As DeviceClass = Nothing
        Dim devs() As DeviceClass = Nothing

        Dim k As Integer

        Try


            ' get the number of buttons on it
            If devParent.AssociatedDevices Is Nothing Then devParent.AssociatedDevices = ""
            ' A controller with an empty button list cannot be audited. The message asks for a
            ' re-sync and nothing else is written.
            If devParent.AssociatedDevices.Trim = "" Then
                bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                Exit Sub
            End If
            DevicesAR = Find_Associated_Devices(devParent.zwave_nodeid, devParent)
            If DevicesAR Is Nothing Then
                bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                Exit Sub
            End If
            If DevicesAR.Length < 1 Then
                bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                Exit Sub
            End If

            devs = DevicesAR

            If devs Is Nothing Then
                bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                Exit Sub
            End If
            If devs.Length < 1 Then
                bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                Exit Sub
            End If

            Dim Dev As Scheduler.Classes.DeviceClass

            For k = 0 To devs.Length - 1

                Dev = devs(k)
                If Dev Is Nothing = False Then

                    ' Only devices with the scene controller configuration class and the
                    ' multi-button flag are reported. Other associated devices get just the
                    ' separator line.
                    If Dev.ZWave_CommandClass = CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF AndAlso (Dev.misc And Enums.MiscFlag.ZWaveMultiButton) <> 0 Then

                        ' This is reset for each button, so the "Has No Manual or Saved Scene"
                        ' line reflects only this button.
                        GotAnyButtons = False

                        ' see if this device is configured for a Saved Scene
                        ' first see if it is configured in the controller info for the device
                        If String.IsNullOrEmpty(Dev.ZWave_Scene_Named) Then Dev.ZWave_Scene_Named = ""
                        If Dev.ZWave_Scene_Named.Trim <> "" Then
                            ' see if a number was selected
                            If Dev.ZWave_Scene_Number > 0 And Dev.ZWave_Scene_Number < 256 Then
                                ' see if we can find one in the Saved Scenes Named
                                If Global_Lists.ZWaveScenesSL.Count = 0 Then

                                Else
                                    Dim scn As Scheduler.clsZWScene = Nothing
                                    Try
                                        scn = Global_Utils.GetZWaveScene(Dev.ZWave_Scene_Named)
                                    Catch ex As Exception
                                        scn = Nothing
                                    End Try
                                    ' Lookup failures are caught above and treated like "not
                                    ' found". The button then falls back to the manual-scene path.
                                    If scn Is Nothing = False Then
                                        ' this is a Named scene
                                        Dev.ZWave_Scene_Is_Manual = False
                                        bup.Append(Global_Utils.HTML_StartFont("#000080") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & _
                                            Global_Utils.DeviceName(Dev) & ", button " & Dev.zwave_scene_button.ToString & _
                                            " is configured to use Saved Scene " & Dev.ZWave_Scene_Named & "</font>")
                                        GotAnyButtons = True
                                        DisplaySavedScene_ForAudit(Dev, scn, bup)
                                    Else
                                        ' not configured as a saved scene
                                        Dev.ZWave_Scene_Is_Manual = True
                                    End If
                                End If
                            End If
                        End If

                        ' This flag may just have been set above. A found saved scene clears it,
                        ' so the manual branch is skipped. A named scene that cannot be found sets
                        ' it, so that button is checked as manual.
                        If Dev.ZWave_Scene_Is_Manual Then
                            ' if it is a manual scene then validate that it actually contains something (not just zeros, etc).
                            If Not String.IsNullOrEmpty(Dev.ZWave_Scene_Manual) Then
                                If Dev.ZWave_Scene_Manual.Contains(":") Then
                                    ' This scene should contain the data. We are only looking at the first array member following the scene number
                                    Dim GotSceneData As Boolean = False
                                    ' Only the third ':' field is checked, split on ','. Any
                                    ' non-empty entry counts as scene data. For example, "a:b:,,7"
                                    ' has data and "a:b:,," has none. Fewer than three fields
                                    ' means no data.
                                    Dim mydata() As String = Split(Dev.ZWave_Scene_Manual, ":")
                                    If mydata.Length > 0 Then
                                        For y = 0 To mydata.Length - 1
                                            If mydata(y) Is Nothing Then mydata(y) = "" ' just a precaution
                                        Next
                                        If UBound(mydata) >= 2 Then
                                            Dim scenehex() As String = Split(mydata(2), ",")
                                            If scenehex.Length > 0 Then
                                                For x = 0 To scenehex.Length - 1
                                                    If scenehex(x) Is Nothing Then scenehex(x) = "" ' to catch exception
                                                Next
                                            End If
                                            For x = 0 To UBound(scenehex)
                                                If scenehex(x) <> "" Then
                                                    GotSceneData = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                    If GotSceneData Then
                                        bup.Append(Global_Utils.HTML_StartFont("#000080") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & _
                           Global_Utils.DeviceName(Dev) & ", button " & Dev.zwave_scene_button.ToString & _
                            " is configured for a Manual Scene</font>")
                                        GotAnyButtons = True
                                        DisplayManualScene_ForAudit(Dev, bup)
                                    Else
                                        ' if there is no info in the Manual Scene string, then try the associations. We use the Manual Scene to avoid a network/controller access.
                                        If devParent Is Nothing = False Then
                                            ' This branch is reached only when the manual string
                                            ' holds no usable data. It queries the controller,
                                            ' which is the network access the manual string
                                            ' normally avoids.
                                            If Global_Vars.gZwave.Get_BravoBex_Association(devParent, Dev.zwave_scene_button, NoQueue) Then

                                                bup.Append(Global_Utils.HTML_StartFont("#000080") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & _
                                 Global_Utils.DeviceName(Dev) & ", button " & Dev.zwave_scene_button.ToString & _
                                  " is configured for a Manual Scene</font>")
                                                GotAnyButtons = True
                                                DisplayManualScene_ForAudit(Dev, bup)
                                                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & Global_Utils.HTML_StartFont("#008000") & "BravoBex</font><br>" & vbCrLf & vbCrLf)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' if no button info was found then we have no scene info.
                        If GotAnyButtons = False Then
                            bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & _
                                Global_Utils.DeviceName(Dev) & ", button " & Dev.zwave_scene_button.ToString & _
                                " Has No Manual or Saved Scene in the BravoBex Device.</font><br>" & vbCrLf & vbCrLf)
                        End If

                        bup.Append(Global_Utils.HTML_StartFont("#000080") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & _
                            Global_Utils.DeviceName(Dev) & ", button " & Dev.zwave_scene_button.ToString & " Configuration Data from the Controller:</font>" & vbCrLf)

                        ' ok, we really have to get the data from the controller to see what is really stored there
                        Dim SceneConfig() As Byte = Get_Scene_Config_Real(Dev, Dev.zwave_scene_button, NoQueue)
                        ' A Nothing reply becomes a 1-byte array, so the single length check below
                        ' handles both a missing reply and a short reply.
                        If SceneConfig Is Nothing Then SceneConfig = New Byte(0) {}
                        Dim ssb As String

                        ' A reply shorter than 6 bytes, or none at all, ends the whole method, so
                        ' buttons after this one get no report lines. Bytes 3 (scene ID) and 4
                        ' (ramp rate) are read below.
                        If SceneConfig.Length < 6 Then
                            bup.Append("<br>" & vbCrLf)
                            bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & _
                                Global_Utils.DeviceName(Dev) & ", button " & Dev.zwave_scene_button.ToString & " ACTUAL SCENE INFORMATION COULD NOT BE RETRIEVED.</font><br>" & vbCrLf & vbCrLf)
                            Exit Sub
                        End If
                        ' get the associations for the button

                        ' we currently only support node to node associations FOR COLORS. Note that other associations WILL show up on the normal audit report.
                        AssociationString = Get_Association_String_Real(devParent, Dev.zwave_scene_button, NoQueue)
                        ' "ERROR" is the failure marker from Get_Association_String_Real. Like a
                        ' short scene reply, it ends the method for all remaining buttons.
                        If AssociationString = "ERROR" Then
                            bup.Append("<br>" & vbCrLf)
                            bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & _
                                Global_Utils.DeviceName(Dev) & ", button " & Dev.zwave_scene_button.ToString & " ASSOCIATED NODE INFORMATION COULD NOT BE RETRIEVED.</font><br>" & vbCrLf & vbCrLf)
                            Exit Sub
                        End If

                        ' ok, now that we have the data, get the ramp rate to display
                        ssb = ""
                        ' SceneConfig is a Byte array, so these cases cover every value. 0 is
                        ' instant, 1-127 are seconds, 128-254 are minutes counted from 128, and
                        ' 255 is the device default.
                        Select Case SceneConfig(4) ' the scene ramp rate from the data is the 5th array member
                            Case 0
                                ssb = "Instant"
                            Case 1 To 127
                                ssb = SceneConfig(4).ToString & " Seconds"
                            Case 128 To 254
                                ' Byte minus Integer gives an Integer, so this cannot underflow.
                                ' For example, 128 gives "1 Minutes" and 130 gives "3 Minutes".
                                ssb = CType(SceneConfig(4) - &H7F, String) & " Minutes"
                            Case SWITCHED_ON
                                ssb = "Device Default"
                        End Select


                        bup.Append(" Scene ID " & SceneConfig(3).ToString & ", with a Ramp Rate of " & ssb & _
                                    ", and has these nodes in the scene: <br>" & vbCrLf & vbCrLf)

                        ' now that we have the configuration info, find out what nodes are set and what the settings are
                        Dim NodesFound As String = ""
                        Dim AssociatedAR() As String = Split(AssociationString, ",")
                        Dim GotSceneNodeAssociation As Boolean = False
                        Dim RampRateString As String = ""
                        Dim SceneLevelString As String = ""


                        For i = 0 To UBound(AssociatedAR)
                            ' Empty entries, such as one left by a trailing comma, are skipped.
                            ' They produce no Scene Member line.
                            If AssociatedAR(i) = "" Then
                                node = -1
                                Continue For
                            End If
                            ' Val reads leading digits and returns 0 for text that is not numeric.
                            ' For example, "12x" gives node 12 and "x" gives node 0.
                            node = CInt(Val(AssociatedAR(i)))

                            If NodesFound <> "" Then NodesFound &= ","
                            NodesFound &= AssociatedAR(i) & "-"

                            ' Find the bravobex device assigned to this ZWave node (if any)
                            Dim d As Scheduler.Classes.DeviceClass = ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(node)
                            ' A node with no matching device gets only its reference printed.
                            ' References containing "INVALID" are left uncolored.
                            If d Is Nothing Then
                                node_ref = ""
                                node_ref = ZWave_Utils.Get_ZWave_Node_Reference(node)
                                If node_ref.ToUpper.Contains("INVALID") Then
                                Else
                                    node_ref = Global_Utils.HTML_StartFont("#008000") & node_ref & "</font>"
                                End If
                                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & node_ref & "<br>" & vbCrLf & vbCrLf)
                            Else
                                ' get the reference for what device it is
                                node_ref = ""
                                node_ref = ZWave_Utils.Get_ZWave_Node_Reference(d.zwave_nodeid)
                                ' Only nodes that report scene actuator configuration are asked
                                ' for their level in this scene. Other nodes get a fixed note
                                ' instead.
                                If NodeSupportsClass(d, CommandClasses.Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF) Then
                                    ' This node supports scene actuator configuration
                                    ' see if we can get the Scene Number and info for this node
                                    Dim SceneDeviceConfig() As Byte = Get_SceneDevice_Config_Real(d, SceneConfig(3), NoQueue) ' SceneConfig(3) is the scene number
                                    If SceneDeviceConfig Is Nothing Then
                                        bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & node_ref & "&nbsp;" & _
                                            Global_Utils.HTML_StartFont("#FF0000") & "FAILED to get scene settings.</font><br>" & vbCrLf & vbCrLf)
                                    Else
                                        ' see if it is registered to be activated in this scene
                                        SceneLevelString = ""
                                        ' Byte 3 of the actuator reply is the node's level. 0 is
                                        ' off, 255 is on or last level, and 99 is on full. Any
                                        ' other value is shown as a percent, so 50 becomes "50%"
                                        ' through the HTML entity &#37;.
                                        Select Case SceneDeviceConfig(3)
                                            Case 0
                                                SceneLevelString = "Off"
                                            Case SWITCHED_ON
                                                SceneLevelString = "On or Last Level"
                                            Case SWITCHED_ON_FULL
                                                SceneLevelString = "On Full"
                                            Case Else
                                                SceneLevelString = SceneDeviceConfig(3).ToString & "&#37;"

                                        End Select

                                        bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & Global_Utils.HTML_StartFont("#008000") & _
                                            node_ref & " to " & SceneLevelString & "</font><br>" & vbCrLf & vbCrLf)
                                    End If
                                Else
                                    ' do not need to get scene info for this node
                                    bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & Global_Utils.HTML_StartFont("#008000") & node_ref & " (Non-Scene capable device - cannot retrieve scene level information.)</font><br>" & vbCrLf & vbCrLf)
                                End If
                            End If

                        Next

                    End If
                End If

                ' This separator is appended for every entry, including Nothing entries and
                ' devices that are not multi-button scene buttons.
                bup.Append("<br>" & vbCrLf & vbCrLf)
            Next

        Catch ex As Exception
            ' Any exception ends the report for this controller. The lines already appended stay
            ' in bup, followed by this error.
            bup.Append(Global_Utils.HTML_StartFont("#FF0000") & "Scene Controller Info For Audit error, </font>" & ex.Message & "<br>" & vbCrLf)
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Reads the node's manufacturer data and stores it on dv through SaveManufacID. Failures are
    ''' only logged as warnings, and dv is left unchanged.
    ''' </summary>
    Friend Sub Get_Set_Manufacturer_ID(ByRef dv As Scheduler.Classes.DeviceClass, ByVal NoQueue As Boolean)
        ' Manufacturer specific information
        Dim ret() As Byte

        ' with Serial API version 2 the request is only sent, the reply is not evaluated
        If zwave1.SerialAPIVersion = 2 Then
            Get_Manufacturer_ID_Real(dv.zwave_nodeid, NoQueue)
            Exit Sub
        End If


        ' This node supports manufacturer specific information
        ' see if we can get the information
        ' this device is a node
        ret = Get_Manufacturer_ID_Real(dv.zwave_nodeid, NoQueue)
        ' A Nothing reply and an empty reply produce the same warning.
        If ret Is Nothing Then
            Global_Utils.WriteMon("Z-Wave Warning", "Failed to get manufacturer information from " & Global_Utils.DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")", "")
            Exit Sub

        End If
        ' get the data from the return
        If ret.Length < 1 Then
            Global_Utils.WriteMon("Z-Wave Warning", "Failed to get manufacturer information from " & Global_Utils.DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ")", "")
            Exit Sub
        End If
        ' the reply starts with the manufacturer specific command class (&H72)
        If ret(0) = &H72 Then
            ' got a reply, extract the data
            SaveManufacID(dv, ret)
        End If
    End Sub

    ''' <summary>
    ''' Each ID is a 16-bit big-endian pair, with the high byte first. For example, mf(2)=1 and
    ''' mf(3)=2 give 258. The results are written to dv before the name lookup, so they are kept
    ''' even if the lookup yields nothing.
    ''' </summary>
    Private Sub SaveManufacID(ByRef dv As Scheduler.Classes.DeviceClass, ByRef mf() As Byte)

        Dim tmp As String

        ' REPLY COMMAND CLASS + COMMAND + ManID (2 bytes) + Product Type (2 bytes) + Product ID (2 bytes)
        ' need at least 8 bytes
        dv.zwave_MFG_ID = CType(mf(3) + mf(2) * 256, Integer)
        dv.zwave_MFG_Prod_Type = CType(mf(5) + mf(4) * 256, Integer)
        dv.zwave_MFG_Prod_ID = CType(mf(7) + mf(6) * 256, Integer)

        tmp = MfgIDToString(dv.zwave_MFG_ID)
        If tmp Is Nothing Then tmp = ""
        ' A Nothing or empty manufacturer name is logged as UNKNOWN, never as a blank.
        If tmp = "" Then tmp = "UNKNOWN"

        ' Each ID is logged in both decimal and hex, for example 258=102H.
        Global_Utils.WriteMon("Z-Wave", "Z-Wave manufacturer ID: " & dv.zwave_MFG_ID.ToString & "=" & Hex(dv.zwave_MFG_ID) & "H (" & tmp & "), Type: " & dv.zwave_MFG_Prod_Type.ToString & "=" & Hex(dv.zwave_MFG_Prod_Type) & "H, ID: " & dv.zwave_MFG_Prod_ID.ToString & "=" & Hex(dv.zwave_MFG_Prod_ID) & "H", "")


    End Sub

    ''' <summary>
    ''' Maps a generic device class to display text. Values not listed return "Z-Wave Unknown" plus
    ''' the enum's ToString, which is the member name or the number if no member matches.
    ''' </summary>
    Public Function GetNodeTypeString(ByRef node_type As ZW_Constants.ZW_GENERIC_DEVICE_CLASS) As String

        ' returns a string for what the BravoBex node_type is. This function is somewhat
        ' redundant and simply turns the BravoBex integer into text.

        On Error Resume Next
        Select Case node_type
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_NON_INTEROPERABLE
                Return "Z-Wave Non-Interoperable Device"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SEMI_INTEROPERABLE
                Return "Z-Wave Semi-Interoperable Device"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_REPEATER_SLAVE
                Return "Z-Wave Repeater Slave"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SENSOR_ALARM
                Return "Z-Wave Alarm Sensor"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_TOGGLE
                Return "Z-Wave Toggle Switch"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_ZIP_GATEWAY
                Return "Z-Wave zIP Gateway"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_ZIP_NODE
                Return "Z-Wave zIP Node"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_AV_CONTROL_POINT
                Return "Z-Wave A/V Controller"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_ENTRY_CONTROL
                Return "Z-Wave Door Lock"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER
                Return "Z-Wave Generic Controller"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_METER
                Return "Z-Wave Meter"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_METER_PULSE
                Return "Z-Wave Pulse Meter"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_REMOTE_SWITCH
                Return "Z-Wave Remote Switch"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SENSOR_BINARY
                Return "Z-Wave On/Off Sensor"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SENSOR_MULTILEVEL
                Return "Z-Wave Multilevel Sensor"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SPECIFIC_TYPE_NOT_USED
                Return "Z-Wave Generic Device"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER
                Return "Z-Wave Static Controller"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_BINARY
                Return "Z-Wave On/Off Switch"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_MULTILEVEL
                Return "Z-Wave Dimmer Switch"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT
                Return "Z-Wave Thermostat"
            Case ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_WINDOW_COVERING
                Return "Z-Wave Window Covering"
            Case Else
                Return "Z-Wave Unknown " & node_type.ToString
        End Select
    End Function
    ''' <summary>
    ''' Returns True when the neighbor update was accepted, so the node can be read again later. It
    ''' returns False otherwise.
    ''' </summary>
    Public Function RequestNodeNeighborUpdate(nodeid As Integer) As Boolean

        ' this actually optimizes the node, rebuilds the node's neighbor routes
        Dim ret As ZW_Constants.RNNU_ARR_Returns = ZW_Constants.RNNU_ARR_Returns.Unknown
        ' Any result not listed below, including the initial Unknown, returns False.
        ret = Optimize_Node(nodeid, 0, False, False)

        Select Case ret
            ' All returns except error return True because the command went through so we can attempt to read the node later.
            Case ZW_Constants.RNNU_ARR_Returns.COMMAND_COMPLETE_CONTROLLER_CHANGE, ZW_Constants.RNNU_ARR_Returns.COMMAND_COMPLETE_NO_INFO, _
            ZW_Constants.RNNU_ARR_Returns.COMMAND_COMPLETE_SUC_ID_FAILED, ZW_Constants.RNNU_ARR_Returns.COMMAND_COMPLETE_UPDATE_DONE, _
            ZW_Constants.RNNU_ARR_Returns.COMMAND_COMPLETE_NOT_IDLE
                Return True

                ' all other returns that indicate no command was queued or that an error occurred return False
            Case Else
                Return False
        End Select

    End Function

End Class
