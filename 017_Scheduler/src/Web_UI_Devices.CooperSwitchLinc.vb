' Renders device configuration pages and handles one device-management post for the web UI.
' ModDevice_ZWave_Cooper appends table rows to a caller-supplied StringBuilder. For each
' configuration parameter that applies to the device's product type, it reads the value and pairs
' it with a Set button and a dropdown, while the shared iTR field alternates row styling across
' sections. SwitchLincConfig builds a complete standalone page of two forms, whose hidden ref_page
' fields lead back to the same page. OKToPassNVPair filters posted field names against a fixed
' exclusion list, and HandleZWHOPost turns a posted remove_node_ button into a failed-node removal
' and reports the outcome through shared global status.
#Region "Imports"
Imports Scheduler.Classes
Imports System.Text
Imports System.Math

#End Region
Partial Module Web_UI_Devices

#Region "Device Options"
    ''' <summary>
    ''' Each section below runs only for the product types in its condition and follows one pattern:
    ''' read a configuration parameter into current_parm_val, write a description row, then write a
    ''' row with a Set button and a dropdown. The dropdown is emitted only when the read succeeded.
    ''' When Rube is True no device is queried, so every dropdown is left out. current_parm_val is
    ''' ByRef, so the caller ends up holding the last value read or adjusted here.
    ''' </summary>
    Public Sub ModDevice_ZWave_Cooper(ByRef dv As DeviceClass, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, Optional ByVal Rube As Boolean = False)
        Dim LedLoop As Integer
        Dim LEDS() As pair
        Dim isset As Boolean


        If dv.zwave_MFG_Prod_Type = 17481 Or dv.zwave_MFG_Prod_Type = 21324 Or dv.zwave_MFG_Prod_Type = 21330 Or dv.zwave_MFG_Prod_Type = 17473 Then

            If Rube Then
                isset = False
            Else
                ' Returns whether the read succeeded and fills current_parm_val with parameter 1,
                ' the off delay. isset is overwritten by each later section, so the failure check
                ' at the end sees only the last section that ran.
                isset = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
            End If
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("When the switch is pressed for more then 2 seconds, a delay off is activated. Use this setting to adjust the off delay. The default is 10 seconds.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR), 1))
            st.Append(FormButton("set_off_delay_1A", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ' The list holds 256 entries whose index equals their value, so the parameter value is
            ' passed straight through as the selected index; for example a stored 10 selects the
            ' entry labelled 10.
            ReDim LEDS(255)
            For LedLoop = 0 To 255
                LEDS(LedLoop).Name = LedLoop.ToString
                LEDS(LedLoop).Value = LedLoop.ToString
            Next
            If isset Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormDropDown("Off Delay in seconds:", "off_delay_1A", LEDS, 256, current_parm_val))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            ' Flips iTR between 0 and 1 so the next section gets the alternate row class from
            ' trclass.
            iTR = iTR Xor 1
        End If

        '// hsdimmer panic mode
        '// hsrelay panic mode
        '// hsswitch panic mode
        '// hsdin panic mode
        If dv.zwave_MFG_Prod_Type = 17481 Or dv.zwave_MFG_Prod_Type = 17473 Or dv.zwave_MFG_Prod_Type = 21324 Or dv.zwave_MFG_Prod_Type = 21332 Or dv.zwave_MFG_Prod_Type = 21060 Then
            If Rube Then
                isset = False
            Else
                ' Parameter 6 holds the panic mode setting.
                isset = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 6, current_parm_val, False)
            End If
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("Set whether panic mode is enabled or disabled for this device.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR), 1))
            st.Append(FormButton("set_panic_enable_1A", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ReDim LEDS(1)
            LEDS(0).Name = "Disabled"
            LEDS(0).Value = CType(0, String)
            LEDS(1).Name = "Enabled"
            LEDS(1).Value = CType(1, String)
            If isset Then
                current_parm_val = CITB(current_parm_val)
                ' Any nonzero value counts as enabled because the list has only two entries; a
                ' stored 5 becomes 1, so index 1, Enabled, is selected.
                If current_parm_val > 0 Then current_parm_val = 1
                st.Append(FormDropDown("Panic Mode:", "panic_enable_1A", LEDS, 2, current_parm_val, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If

        '// hsdimmer panic on time
        '// hsrelay panic on  time
        '// hsswitch panic on  time
        '// hsdin panic on  time

        If dv.zwave_MFG_Prod_Type = 17481 Or dv.zwave_MFG_Prod_Type = 21324 Or dv.zwave_MFG_Prod_Type = 21332 Or dv.zwave_MFG_Prod_Type = 21060 Then

            If Rube Then
                isset = False
            Else
                ' Parameter 2 is the panic on time; this section and the off-time section after it
                ' share one product-type condition.
                isset = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 2, current_parm_val, False)
            End If
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("Set the ON time for this device when panic mode is enabled.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR), 1))
            st.Append(FormButton("set_on_time_1A", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ReDim LEDS(255)
            For LedLoop = 0 To 255
                LEDS(LedLoop).Name = LedLoop.ToString
                LEDS(LedLoop).Value = LedLoop.ToString
            Next
            ' Entry 0 keeps its value of 0 and only gets a text label, so a stored 0 still selects
            ' it by index.
            LEDS(0).Name = "Off Continously"
            If isset Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormDropDown("On Time in seconds:", "on_time_1A", LEDS, 256, current_parm_val))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1


            '// hsdimmer panic off time
            '// hsrelay panic off  time
            '// hsswitch panic off  time
            '// hsdin panic off  time
            If Rube Then
                isset = False
            Else
                ' Parameter 3 is the panic off time, rendered the same way as the on time, with
                ' entry 0 relabelled.
                isset = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 3, current_parm_val, False)
            End If
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("Set the OFF time for this device when panic mode is enabled.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR), 1))
            st.Append(FormButton("set_off_time_1A", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ReDim LEDS(255)
            For LedLoop = 0 To 255
                LEDS(LedLoop).Name = LedLoop.ToString
                LEDS(LedLoop).Value = LedLoop.ToString
            Next

            LEDS(0).Name = "On Continously"
            If isset Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormDropDown("Off Time in seconds:", "off_time_1A", LEDS, 256, current_parm_val))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1


        End If

        '// hsdimmer ramp rate
        If dv.zwave_MFG_Prod_Type = 17481 Or dv.zwave_MFG_Prod_Type = 17473 Then
            If Rube Then
                isset = False
            Else
                ' Parameter 7 is the dimming ramp rate, offered only for two product types.
                isset = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 7, current_parm_val, False)
            End If
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("Set dimming ramp rate in seconds.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR), 1))
            st.Append(FormButton("set_ramp_rate_1A", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ReDim LEDS(255)
            For LedLoop = 0 To 255
                LEDS(LedLoop).Name = LedLoop.ToString
                LEDS(LedLoop).Value = LedLoop.ToString
            Next
            If isset Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormDropDown("Dimming ramp rate in seconds:", "ramp_rate_1A", LEDS, 256, current_parm_val))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

            '//hsdin power on level


        End If


        ' Parameter 5, the power-on state, is shown for every product type except 21330.
        If dv.zwave_MFG_Prod_Type <> 21330 Then
            If Rube Then
                isset = False
            Else
                isset = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 5, current_parm_val, False)
            End If
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("Set if the switch turns ON the load when it powers on, turns OFF the load, restores the load to the last state.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR), 1))
            st.Append(FormButton("set_power_on_level_1A", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ' The option values run from 1 to 3 while the list indexes run from 0 to 2, so the
            ' selected index is the value minus one; a stored 3 selects index 2, Last State.
            ReDim LEDS(2)
            LEDS(0).Name = "Off"
            LEDS(0).Value = CType(1, String)
            LEDS(1).Name = "On"
            LEDS(1).Value = CType(2, String)
            LEDS(2).Name = "Last State"
            LEDS(2).Value = CType(3, String)
            If isset Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormDropDown("Power on state:", "power_on_level_1A", LEDS, 3, current_parm_val - 1))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

        End If
        ' Shows the failure notice when the last parameter read failed or when the caller reports
        ' a post error. Because Rube forces isset to False, the notice also appears whenever Rube
        ' is True.
        If isset = False Or post_error Then
            st.Append("<tr>")
            st.Append(HTML_StartCell("", 4))
            st.Append("<font color=""#FF0000"">The command failed to be sent.</font>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Holds a device reference number and a key string, starting at 0 and an empty key.
    ''' </summary>
    Private Class RDC
        Public dvRef As Integer
        Public key As String
        Public Sub New()
            dvRef = 0
            key = ""
        End Sub
    End Class

    ''' <summary>
    ''' Groups three strings: a value together with its status text and graphic.
    ''' </summary>
    Private Structure triple
        Dim Value As String
        Dim Status As String
        Dim Graphic As String
    End Structure

    ''' <summary>
    ''' Returns True when a posted name may be passed on. It returns False for a missing or blank
    ''' name and for any name in the exclusion list built below.
    ''' </summary>
    Private Function OKToPassNVPair(ByRef n As String) As Boolean
        Dim s As String = ""
        Dim skipNames As String = ""
        Dim sb As New System.Text.StringBuilder()
        If n Is Nothing Then Return False
        If Len(n.Trim) = 0 Then Return False
        ' Each name is wrapped in braces so the later search matches whole names only; for example
        ' devloc does not match inside devloc2.
        sb.Append("{cancel.x}")
        sb.Append("{addkey}")
        sb.Append("{ircommand}")
        sb.Append("{irzone}")
        sb.Append("{sel_type}")
        sb.Append("{del_device.x}")
        sb.Append("{remove_association}")
        sb.Append("{set_association}")
        sb.Append("{group_number}")
        sb.Append("{include_pf}")
        sb.Append("{ZWNode}")
        sb.Append("{zpollvalue}")
        sb.Append("{zremoteinterface}")

        sb.Append("{voice_command}")
        sb.Append("{voice_confirm}")

        sb.Append("{hsm100_query}")
        sb.Append("{no_logging}")
        sb.Append("{hide_device}")
        sb.Append("{devname}")
        sb.Append("{devloc}")
        sb.Append("{devloc2}")
        sb.Append("{sel_loc}")
        sb.Append("{sel_loc2}")
        sb.Append("{devtype}")
        sb.Append("{no_dim}")
        sb.Append("{dim_sup}")
        sb.Append("{statreq}")
        sb.Append("{switchlinc}")
        sb.Append("{status_only}")
        sb.Append("{thermport}")
        sb.Append("{housecode}")
        sb.Append("{unitcode}")
        sb.Append("{input_type}")
        sb.Append("{sel_type}")
        sb.Append("{editdevice.x}")

        sb.Append("{keydel}")
        sb.Append("{keylabel}")
        sb.Append("{keycommand}")
        sb.Append("{ir_row}")
        sb.Append("{ir_column}")
        sb.Append("{ir_image}")
        s = n
        ' A trimmed name of at least six characters that begins with one of these prefixes is
        ' reduced to the prefix, so numbered fields such as keylabel12 match the keylabel entry.
        ' Left$ returns the whole string when it is shorter than the requested length, so a
        ' six-character name simply fails the longer checks.
        If Len(n.Trim) > 5 Then
            If Left$(n.Trim.ToLower, 6) = "keydel" Then
                s = "keydel"
            ElseIf Left$(n.Trim.ToLower, 8) = "keylabel" Then
                s = "keylabel"
            ElseIf Left$(n.Trim.ToLower, 10) = "keycommand" Then
                s = "keycommand"
            ElseIf Left$(n.Trim.ToLower, 6) = "ir_row" Then
                s = "ir_row"
            ElseIf Left$(n.Trim.ToLower, 9) = "ir_column" Then
                s = "ir_column"
            ElseIf Left$(n.Trim.ToLower, 8) = "ir_image" Then
                s = "ir_image"

            End If
        End If
        skipNames = sb.ToString
        ' Both sides are upper-cased, so the match ignores case. For example Set_Level is not
        ' listed and returns True, while KeyDel4 reduces to keydel and returns False.
        If InStr(skipNames.ToUpper, "{" & s.Trim.ToUpper & "}") = 0 Then
            Return True
        Else
            Return False
        End If

    End Function
#End Region


    '=====================================================
    'This is the device options/config page for SwichLinc
    '=====================================================
    Friend Function SwitchLincConfig(ByRef state As StateObject, ByVal devnum As Integer) As String
        Dim st As New StringBuilder
        Dim dv As DeviceClass = Nothing
        ' With On Error Resume Next, a failing call continues at the next statement; if the lookup
        ' fails, dv stays Nothing and the invalid-device page is returned.
        On Error Resume Next
        Err.Clear()
        ' SwitchLinc devices are keyed in DeviceListSL by K followed by the device number, for
        ' example K42.
        dv = DeviceListSL.Item("K" & devnum.ToString)
        If dv Is Nothing Then
            st.Append(PageTitle("SwitchLinc Options", state))
            st.Append("<br>Invalid device")
            st.Append(PageFooter(False))
            Return st.ToString
        End If
        st.Append(PageTitle("SwitchLinc Options: Device " & dv.Name, state))
        st.Append("<br><br>")
        st.Append(HTML_StartForm(""))
        st.Append(HTML_StartTable())
        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1))
        st.Append(FormButton("set_level", "Set"))
        st.Append("</td>")
        st.Append(HTML_StartCell("", 1))
        ' The first form edits the on level, prefilled from dv.sldim.
        st.Append(FormTextBox("&nbsp;On Level in %:", "on_level", CStr(dv.sldim), 6))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        ' ref_page carries this page's address with the device number so the post can return here.
        st.Append(AddHidden("ref_page", "swlo?hsdevicenumber=" & devnum.ToString))
        st.Append("</form>" & vbCrLf)
        st.Append(HTML_StartForm(""))
        st.Append(HTML_StartTable())
        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1))
        st.Append(FormButton("set_ramp", "Set"))
        st.Append("</td>")
        st.Append(HTML_StartCell("", 1))
        st.Append("&nbsp;")
        ' The array has 33 elements, but only indexes 0 to 31 are filled and FormDropDown is told
        ' there are 32. Each label is a ramp time in seconds, and each value is a code from 1 to
        ' 32, one greater than its index.
        Dim LEDS(32) As pair
        LEDS(0).Name = ".1"
        LEDS(0).Value = CType(1, String)
        LEDS(1).Name = ".2"
        LEDS(1).Value = CType(2, String)
        LEDS(2).Name = ".3"
        LEDS(2).Value = CType(3, String)
        LEDS(3).Name = ".5"
        LEDS(3).Value = CType(4, String)
        LEDS(4).Name = "2"
        LEDS(4).Value = CType(5, String)
        LEDS(5).Name = "4.5"
        LEDS(5).Value = CType(6, String)
        LEDS(6).Name = "6.5"
        LEDS(6).Value = CType(7, String)
        LEDS(7).Name = "8.5"
        LEDS(7).Value = CType(8, String)
        LEDS(8).Name = "19"
        LEDS(8).Value = CType(9, String)
        LEDS(9).Name = "21.5"
        LEDS(9).Value = CType(10, String)
        LEDS(10).Name = "23.3"
        LEDS(10).Value = CType(11, String)
        LEDS(11).Name = "26"
        LEDS(11).Value = CType(12, String)
        LEDS(12).Name = "28"
        LEDS(12).Value = CType(13, String)
        LEDS(13).Name = "30"
        LEDS(13).Value = CType(14, String)
        LEDS(14).Name = "32"
        LEDS(14).Value = CType(15, String)
        LEDS(15).Name = "34"
        LEDS(15).Value = CType(16, String)
        LEDS(16).Name = "38.5"
        LEDS(16).Value = CType(17, String)
        LEDS(17).Name = "43"
        LEDS(17).Value = CType(18, String)
        LEDS(18).Name = "47"
        LEDS(18).Value = CType(19, String)
        LEDS(19).Name = "60"
        LEDS(19).Value = CType(20, String)
        LEDS(20).Name = "90"
        LEDS(20).Value = CType(21, String)
        LEDS(21).Name = "120"
        LEDS(21).Value = CType(22, String)
        LEDS(22).Name = "150"
        LEDS(22).Value = CType(23, String)
        LEDS(23).Name = "180"
        LEDS(23).Value = CType(24, String)
        LEDS(24).Name = "210"
        LEDS(24).Value = CType(25, String)
        LEDS(25).Name = "240"
        LEDS(25).Value = CType(26, String)
        LEDS(26).Name = "270"
        LEDS(26).Value = CType(27, String)
        LEDS(27).Name = "300"
        LEDS(27).Value = CType(28, String)
        LEDS(28).Name = "360"
        LEDS(28).Value = CType(29, String)
        LEDS(29).Name = "420"
        LEDS(29).Value = CType(30, String)
        LEDS(30).Name = "480"
        LEDS(30).Value = CType(31, String)
        LEDS(31).Name = "540"
        LEDS(31).Value = CType(32, String)

        ' The selected index is always 0, so the list opens at .1 regardless of the device's
        ' current ramp rate.
        st.Append(FormDropDown("Ramp Rate in seconds:", "ramp_rate", LEDS, 32, 0))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append("</table>" & vbCrLf)
        st.Append(AddHidden("ref_page", "swlo?hsdevicenumber=" & devnum.ToString))
        st.Append("<br>" & vbCrLf)
        ' The Back button belongs to the ramp-rate form and is posted with it.
        st.Append(FormButton("Back", "Back", "Go back to device properties"))
        st.Append("</form>" & vbCrLf)
        st.Append(PageFooter(False))
        Return st.ToString
    End Function


    ''' <summary>
    ''' Handles a post from the Z-Wave node page. It finds the first remove_node_ field with a
    ''' positive node number, attempts to remove that node as failed, and returns the status text,
    ''' which is also kept in gZwaveNodeRemovalStatus.
    ''' </summary>
    Friend Function HandleZWHOPost(ByRef state As StateObject) As String
        Dim loop1 As Integer
        Dim Lnum As Integer = -1
        Try
            For loop1 = 0 To state.lPairs - 1
                If state.tPair(loop1).Name.ToLower.StartsWith("remove_node_") Then
                    ' Reset before parsing, so a field with no usable number leaves the removal
                    ' number at 0.
                    gZwaveNodeRemovalNumber = 0
                    Try
                        ' The node number follows the 12-character prefix, so Mid$ from position
                        ' 13 of remove_node_14 gives 14. Val yields 0 for non-numeric text, and a
                        ' number too large for Integer fails the conversion and becomes -1; both
                        ' cases skip the removal and the loop moves on.
                        Lnum = CType(Val(Mid$(state.tPair(loop1).Name, 13)), Integer)
                    Catch ex As Exception
                        Lnum = -1
                    End Try
                    If Lnum > 0 Then
                        gZwaveNodeRemovalNumber = Lnum
                        gZwaveNodeRemovalStatus = ""
                        Dim status3 As ZwaveAPI.Enum_RemoveFailedNodeResult = -1
                        Dim TmpZW As ZwaveAPI = Nothing
                        ' Looks up the interface that owns this node; Nothing means no usable
                        ' interface was found.
                        TmpZW = ZWave_Utils.GetInterfaceZWAPI(Lnum)
                        If TmpZW Is Nothing Then
                            fDEBUG_ZW("In HandleZWHOPost, failed to find a Z-Wave interface for node " & Lnum.ToString)
                            gZwaveNodeRemovalStatus = "Failed, the Z-Wave interface is inoperable."

                        Else

                            ' this will flush out FAILED node condition.
                            TmpZW.COMMAND_CLASS_NO_OPERATION(Lnum, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK)
                            ' Pauses after the no-op before asking the controller to remove the
                            ' node.
                            Wait(2)
                            status3 = TmpZW.FUNC_ID_ZW_REMOVE_FAILED_NODE_ID(Lnum)
                            ' Controller info is requested through gZwave after every removal
                            ' attempt, whatever the result.
                            gZwave.GetControllerInfoQueued()
                            ' Each result code is turned into the status text shown to the user;
                            ' unlisted codes are reported by name.
                            Select Case status3
                                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REMOVE_FAILED_NODE_FAILED_NODE_NOT_REMOVED
                                    'the node send you this response if you attempt to
                                    'remove the controller or if you attempt to remove
                                    'a node that did not have the failed node flag set
                                    gZwaveNodeRemovalStatus = "Failed, node may still exist"
                                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REMOVE_FAILED_NODE_FAILED_NODE_REMOVED
                                    gZwaveNodeRemovalStatus = "Completed Successfully"
                                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REMOVE_FAILED_NODE_FAILED_NODE_NOT_FOUND
                                    gZwaveNodeRemovalStatus = "Failed, node is communicating properly, not removed."
                                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REMOVE_FAILED_NODE_PROGRESS__RECEIVED_NODERMV_PENDING
                                    gZwaveNodeRemovalStatus = "Node Replacement - Ready For New Node"
                                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REMOVE_FAILED_NODE_PROGRESS__RECEIVED_NODERMV_DONE
                                    gZwaveNodeRemovalStatus = "Node Replacement Finished"
                                Case ZwaveAPI.Enum_RemoveFailedNodeResult.REMOVE_FAILED_NODE_PROGRESS__RECEIVED_NODERMV_FAILED
                                    gZwaveNodeRemovalStatus = "Node Replacement Failed"
                                Case Else
                                    gZwaveNodeRemovalStatus = "Unknown status received: " & status3.ToString
                            End Select
                        End If
                        ' Only the first remove_node_ field with a positive number is handled.
                        Exit For
                    End If
                End If
            Next loop1
        Catch ex As Exception

        End Try
        ' Any exception is swallowed. If no field matched, the status is left unchanged from the
        ' previous call, so the caller may receive an earlier result.
        Return gZwaveNodeRemovalStatus
    End Function

End Module
