' Builds the HTML table rows for the configuration pages of three Z-Wave devices, appending them
' to a StringBuilder that the caller passes in. Each method reads configuration parameters from
' the node with gZwave.Get_Configuration_Value and keeps the Boolean it returns in gFirst. It then
' writes a description row, a Set button, and a text box or dropdown preset from the value read. A
' red warning row follows when a read failed or post_error is set, and Rube skips every read so
' that this failure path is taken. All three methods flip the shared iTR with Xor 1, which
' alternates the index passed to trclass, so the order of calls changes the row shading.
Imports Scheduler.Classes

Partial Module Web_UI_Devices

    ''' <summary>
    ''' Draws rows only for product type 1, id 1. Any other device leaves st untouched. Parameters
    ''' are read into the ByRef current_parm_val, so the caller sees the last value read.
    ''' </summary>
    Public Sub ModDevice_ZWave_Chromatic(ByRef dv As DeviceClass, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal lnk As String, Optional ByVal Rube As Boolean = False)
        ' Both comparisons must hold. Any other type and id pair skips the whole body, so neither
        ' st nor iTR changes.
        If dv.zwave_MFG_Prod_Type = 1 And dv.zwave_MFG_Prod_ID = 1 Then
            Dim gFirst As Boolean

            ' Rube skips talking to the sensor. gFirst is forced False, so the no-response warning
            ' is shown.
            If Rube = True Then
                gFirst = False
            Else
                ' Parameter 6 backs the off-delay box below. Later reads are combined into this
                ' gFirst, so it starts the chain.
                gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 6, current_parm_val, False)
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            ' This note row sits outside any form, so it posts nothing.
            st.Append("<br>Note: To set or get any parameters on this page press the tamper switch inside the detector 3 times quickly. This keeps the sensor awake for a few seconds.")
            st.Append("<br><br>")
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)

            '  *******PIR turn off delay *********

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("The sensor will send an OFF command when it stops detecting motion. You can adjust the delay with this parameter. The delay is in seconds. Larger delays will increase the time that the detector thinks there is motion.")
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
            ' Every setting gets its own form that wraps its Set button, its input and a hidden
            ' ref_page. The form is closed at the end of that setting's block.
            st.Append(HTML_StartForm())
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 1))
            ' The button and text box names are what the form posts, so code that handles the post
            ' has to use these exact strings.
            st.Append(FormButton("set_retrigger_delay_1_1", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ' The 5-3600 range appears only in the label. Nothing here checks the value, and the
            ' box is filled from current_parm_val without looking at gFirst.
            st.Append(FormTextBox("Off Delay in seconds (5-3600):", "on-off_duration", CStr(current_parm_val), 3))
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
            ' Mid is 1-based, so this drops the first character of lnk, e.g. "/abc" gives "abc".
            ' Each form posts on its own, so each carries its own copy.
            st.Append(AddHidden("ref_page", Mid(lnk, 2)))
            st.Append("</form>" + vbNewLine)

            ' The call sits to the left of AndAlso, so it still runs after an earlier failure.
            ' With gFirst on the left, a failed parameter 6 read would short-circuit and skip this
            ' read. gFirst ends True only if every read succeeded and Rube is False.
            If Rube = True Then
                gFirst = False
            Else
                ' Parameter 5 backs the light level threshold box below.
                gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 5, current_parm_val, False) AndAlso gFirst
            End If
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("The sensor can detect the light level and disable reporting motion if the level it above a particular threshold.")
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
            st.Append(HTML_StartForm())
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 1))
            ' Like the other sections, this pairs a Set button with a named input inside its own
            ' form.
            st.Append(FormButton("set_light_level_threshold", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            st.Append(FormTextBox("Light Level Threshold (1-100%):", "light_level_threshold", CStr(current_parm_val), 3))
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
            st.Append(AddHidden("ref_page", Mid(lnk, 2)))
            st.Append("</form>" + vbNewLine)
            '*******PIR light threshold****
            If Rube = True Then
                gFirst = False
            Else
                ' Parameter 3 backs the sensitivity box below.
                gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 3, current_parm_val, False) AndAlso gFirst
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("The sensor PIR sensitivity can be adjusted, lower values reduce the sensitivity.")
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
            st.Append(HTML_StartForm())
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 1))
            st.Append(FormButton("set_pir_sensitivity", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ' The box is again filled from current_parm_val, which at this point holds whatever
            ' the parameter 3 read left in it.
            st.Append(FormTextBox("PIR (motion detection) Sensitivity (1-10):", "pir_sensitivity", CStr(current_parm_val), 3))
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
            st.Append(AddHidden("ref_page", Mid(lnk, 2)))
            st.Append("</form>" + vbNewLine)
            '*****PIR sensitivity****

            If gFirst = False Or post_error = True Then
                ' One warning row covers all three reads. This method only ever clears DidConfig
                ' and never sets it True.
                DidConfig = False
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                ' When post_error is set together with a failed read, only the post_error text is
                ' shown, because it is tested first.
                If post_error = True Then
                    st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up.</font>")
                Else
                    st.Append("<font color=""#FF0000"">No response from the sensor to get the current value, you can set a new value and it will be queued for sending when the sensor wakes up.</font>")
                End If
                st.Append("</td>")
                st.Append("</tr>" + vbNewLine)
            End If
            ' The single toggle at the end means every row this method writes shares one shade.
            iTR = iTR Xor 1
        End If
    End Sub

    ''' <summary>
    ''' Draws rows only for product type 257, id 1. DidConfig becomes True after a successful read
    ''' and is cleared again if the read failed or post_error is set.
    ''' </summary>
    Public Sub ModDevice_ZWave_Hawking(ByRef dv As DeviceClass, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, Optional ByVal Rube As Boolean = False)

        If dv.zwave_MFG_Prod_Type = 257 And dv.zwave_MFG_Prod_ID = 1 Then

            Dim i As Integer
            Dim gFirst As Boolean
            Dim View_Parms() As pair

            If Rube = True Then
                gFirst = False
            Else
                ' Parameter 1 backs the activation-state dropdown. Its success alone decides
                ' gFirst, because this method makes no other read.
                gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("Set if the switch turns ON the load when it powers on, DIMs the load when it powers on, turns OFF the load, or restores the load to the last state.")
            st.Append("<br>" & HTML_StartFont("#FF0000") & "Note:&nbsp;</font>'Last State' is only supported with some devices.  If your associated device does not support last state, it will be turned fully ON instead.")
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)

            st.Append(HTML_StartCell(trclass(iTR), 1))
            ' The button name and the dropdown name power_on_level_3C are the field names the form
            ' posts.
            st.Append(FormButton("set_power_on_level_3C", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))

            ' 102 entries: four fixed choices plus Dim 1%-98%.
            ReDim View_Parms(0 To 101)
            ' Index 0, Unknown, is what the dropdown selects when the read failed or the value
            ' fits no range.
            View_Parms(0).Name = "Unknown" : View_Parms(0).Value = "-1"
            View_Parms(1).Name = "Off" : View_Parms(1).Value = "0"
            View_Parms(2).Name = "On" : View_Parms(2).Value = "99"
            ' Last State is offered as 127, although values 100 through 127 are all shown as it
            ' when read.
            View_Parms(3).Name = "Last State" : View_Parms(3).Value = "127"

            ' i = 1 fills index 4 with "Dim 1%" and value "1", and i = 98 fills index 101, the
            ' last slot of the array.
            For i = 1 To 98
                View_Parms(i + 3).Name = "Dim " & i.ToString & "%"
                View_Parms(i + 3).Value = i.ToString
            Next

            ' Stays 0, Unknown, when the read failed.
            Dim display_index As Integer = 0
            If gFirst = True Then
                DidConfig = True
                ' The mapping below runs on the value returned by CITB, not on the raw read.
                current_parm_val = CITB(current_parm_val)
                ' The tests are separate Ifs over ranges that don't overlap (0, 99, 100-127 and
                ' 1-98), so at most one of them sets display_index. For example, 0 gives 1 (Off),
                ' 99 gives 2 (On) and 120 gives 3 (Last State).
                If current_parm_val = 0 Then display_index = 1 'off
                If current_parm_val = 99 Then display_index = 2 'on
                ' Every value from 100 through 127 is shown as Last State. A value outside all the
                ' ranges tested leaves display_index at 0, Unknown.
                If current_parm_val >= 100 And current_parm_val <= 127 Then display_index = 3 'last state
                ' Dim levels sit three slots after their value, e.g. a stored 40 selects index 43,
                ' "Dim 40%". 99 means On here, so dim stops at 98.
                If current_parm_val >= 1 And current_parm_val <= 98 Then display_index = current_parm_val + 3 'dim
            End If

            ' View_Parms.Length is 102 here, so every entry built above is offered.
            st.Append(FormDropDown("Device Activation State:", "power_on_level_3C", View_Parms, View_Parms.Length, display_index))
            ' display_index is 1 only after a successful read of 0, so this green note appears
            ' only when the device reported Off.
            If display_index = 1 Then st.Append("<br>" & HTML_StartFont("#008000") & "The Hawking motion detector does not report 'last state' configuration values properly - a value of 'off' may in fact be 'last state'.")

            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)

            ' Checked after DidConfig may have been set True at 159, so a failed read or a
            ' post_error still leaves DidConfig False on return.
            If gFirst = False Or post_error = True Then
                DidConfig = False
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                If post_error = True Then
                    st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up.</font>")
                Else
                    st.Append("<font color=""#FF0000"">No response from the sensor to get the current value, you can set a new value and it will be queued for sending when the sensor wakes up.</font>")
                End If
                st.Append("</td>")
                st.Append("</tr>" + vbNewLine)
            End If
            ' One toggle for the whole method, as in the Chromatic block.
            iTR = iTR Xor 1
        End If
    End Sub


    ''' <summary>
    ''' Draws its sections for any device passed in, with no product check. Sections read parameters
    ''' 2 (off delay), 3 (LED), 1 (sensitivity), 6 (power-on) and 5 (sleep). Each section ends with
    ''' its own warning row and iTR toggle.
    ''' </summary>
    Public Sub ModDevice_ZWave_HSM100(ByRef dv As DeviceClass, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, Optional ByVal Rube As Boolean = False)
        Dim gFirst As Boolean
        Dim i As Integer

        ' Shared by the power-on and sleep sections and not reset between them.
        Dim index As Integer = 0

        Dim View_Parms() As pair

        If Rube = True Then
            gFirst = False
        Else
            ' Parameter 2 backs the off-delay dropdown. Its value is in minutes, unlike the
            ' seconds used by the Chromatic sensor.
            gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 2, current_parm_val, False)
        End If

        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4))
        st.Append("The sensor will send an OFF command when it stops detecting motion. You can adjust the delay with this parameter. The delay is in minutes. Larger delays will increase the time that the detector thinks there is motion.")
        st.Append("<br>Note: Press the button on the side of the sensor before issuing any commands. This keeps the sensor awake for 10 minutes. If the sensor is not awake, the command will be queued and sent when the sensor wakes up.")
        st.Append("</td>")
        st.Append("</tr>" + vbNewLine)

        '  *******PIR turn off delay *********

        st.Append(HTML_StartCell(trclass(iTR), 1))
        ' The Set button is drawn even when the read failed, so a new value can still be posted
        ' and queued.
        st.Append(FormButton("set_off_delay_1E", "Set"))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3))

        ' Entry i holds value i, so the stored value is passed straight in as the selected index.
        ' That lines up only for values 0-255.
        ReDim View_Parms(0 To 255)
        For i = 0 To 255
            View_Parms(i).Name = i.ToString
            View_Parms(i).Value = i.ToString
        Next

        ' When the read fails no dropdown is drawn, only the Set button.
        If gFirst = True Then
            current_parm_val = CITB(current_parm_val)
            ' The count 256 matches the 0-255 array. For example, a stored 30 selects index 30,
            ' whose text is "30".
            st.Append(FormDropDown("Off Delay in minutes:", "off_delay", View_Parms, 256, current_parm_val))
        End If

        st.Append("</td>")
        st.Append("</tr>" + vbNewLine)
        ' Each section has its own warning row. The post_error text here adds the note about up to
        ' 4 hours, and the read-failure text asks the user to wake the sensor.
        If gFirst = False Or post_error = True Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button on the side of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
        End If
        ' Toggled once per section, so all rows of a section share one shade.
        iTR = iTR Xor 1

        '*********PIR LED Blink on motion ********
        If Rube = True Then
            gFirst = False
        Else
            ' Parameter 3 backs the LED enable dropdown.
            gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 3, current_parm_val, False)
        End If
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4))
        st.Append("The sensor LED may be disabled or enabled so it blinks when motion is detected.")
        st.Append("</td>")
        st.Append("</tr>" + vbNewLine)
        st.Append(HTML_StartCell(trclass(iTR), 1))
        st.Append(FormButton("set_led_enable_1E", "Set"))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3))

        ReDim View_Parms(0 To 1)
        ' For example, 255 selects index 0 (LED On), while 0 or 128 select index 1 (LED Off).
        View_Parms(0).Name = "LED On" : View_Parms(0).Value = 255
        View_Parms(1).Name = "LED Off" : View_Parms(1).Value = 0

        ' Converted before the success check, so display_index is worked out even after a failed
        ' read. Only 255 maps to LED On; every other value maps to LED Off.
        current_parm_val = CITB(current_parm_val)
        Dim display_index As Integer
        If current_parm_val = 255 Then display_index = 0 Else display_index = 1
        If gFirst = True Then
            ' The dropdown is still gated on gFirst, so the display_index worked out after a
            ' failed read is never shown.
            st.Append(FormDropDown("Led Enable:", "led_enable_1E", View_Parms, 2, display_index))
        End If

        st.Append("</td>")
        st.Append("</tr>" + vbNewLine)
        If gFirst = False Or post_error = True Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button on the side of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
        End If
        iTR = iTR Xor 1
        '******PIR LED Blink on motion *****

        If Rube = True Then
            gFirst = False
        Else
            ' Parameter 1 backs the sensitivity dropdown.
            gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
        End If
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4))
        st.Append("The sensor's sensitivity to motion can be adjusted with this parameter. The default is 200, higher values increase sensitivity.")
        st.Append("</td>")
        st.Append("</tr>" + vbNewLine)
        st.Append(HTML_StartCell(trclass(iTR), 1))
        st.Append(FormButton("set_trigger_sensitivity_1E", "Set"))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3))

        ' ReDim without Preserve builds a new array. It is needed here because the LED section
        ' left View_Parms with only two entries.
        ReDim View_Parms(0 To 255)
        For i = 0 To 255
            View_Parms(i).Name = i.ToString
            View_Parms(i).Value = i.ToString
        Next

        If gFirst = True Then
            current_parm_val = CITB(current_parm_val)
            ' As in the off-delay section, the converted value is used directly as the selected
            ' index, with 256 entries offered.
            st.Append(FormDropDown("Sensitivity:", "trigger_sensitivity_1E", View_Parms, 256, current_parm_val))
        End If

        st.Append("</td>")
        st.Append("</tr>" + vbNewLine)
        If gFirst = False Or post_error = True Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button on the side of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
        End If
        iTR = iTR Xor 1
        '******PIR sensitivity****

        If String.IsNullOrEmpty(dv.ZWave_Node_Version) Then  'new devices may not have this set yet
            ' A Nothing version string would make the Contains call below throw, so it is replaced
            ' with an empty string first. That empty string never matches the firmware text, so
            ' the power-on section is drawn.
            dv.ZWave_Node_Version = ""
        End If

        'As of the v1.5 firmware (found in 2.9.1/1.1.1) the zwave side switch setting for poweron default on is always ON
        If dv.ZWave_Node_Version.Contains("Lib: 2.9 App: 1.1") Then 'Lib: 2.9 App: 1.1 is v1.5 firmware
        Else
            ' show the option to allow configurtion of the poweron setting

            '*********  PIR Power ON level***************
            If Rube = True Then
                gFirst = False
            Else
                ' Parameter 6 is read and its section drawn only when the version text does not
                ' match, so on matching firmware this block adds no rows and no iTR toggle.
                gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 6, current_parm_val, False)
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("Set if the switch turns ON the load when it powers on, DIMs the load when it powers on, or turns OFF the load.")
            st.Append("<br>" & HTML_StartFont("#FF0000") & "Note 1:&nbsp;</font>Changing this value to OFF will yield unexpected results with the BravoBex Motion/No-Motion device status.")
            st.Append("<br>" & HTML_StartFont("#FF0000") & "Note 2:&nbsp;Setting this parameter is only supported in firmware version 1.5 or greater for the HSM100.</font>")
            st.Append("<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;This setting is only recommended to be changed from it's default of ON if the motion detector is directly controlling a device rather than being used as a signal to BravoBex.")
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
            st.Append(HTML_StartCell(trclass(iTR), 1))
            ' The names power_on_level_1E and set_power_on_level_1E are what this form posts.
            st.Append(FormButton("set_power_on_level_1E", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            ' 102 entries: three fixed choices plus Dim 1%-99%.
            ReDim View_Parms(0 To 101)
            View_Parms(0).Name = "Unknown" : View_Parms(0).Value = "-1"
            View_Parms(1).Name = "Off" : View_Parms(1).Value = "0"
            ' On is stored here as 255, not the 99 that the Hawking device uses.
            View_Parms(2).Name = "On" : View_Parms(2).Value = "255"

            ' i = 1 fills index 3 with "Dim 1%", and i = 99 fills index 101, the last slot.
            For i = 1 To 99
                View_Parms(i + 2).Name = "Dim " & i.ToString & "%"
                View_Parms(i + 2).Value = i.ToString
            Next

            If gFirst = True Then
                current_parm_val = CITB(current_parm_val)
                ' index starts at 0 and nothing before this section changes it, so a value that
                ' fits no test, such as a negative one, selects Unknown. For example, 0 gives 1
                ' (Off), 255 gives 2 (On) and 150 gives 2 (On).
                If current_parm_val = 0 Then index = 1
                If current_parm_val = 255 Then index = 2
                ' Values 100-254 are shown as On, the same as 255.
                If current_parm_val >= 100 And current_parm_val <= 254 Then index = 2
                ' Here dim levels sit two slots after their value, e.g. 50 selects index 52. They
                ' run 1-99 because On is 255.
                If current_parm_val >= 1 And current_parm_val <= 99 Then index = current_parm_val + 2
                ' The dropdown appears only after a successful read, and it uses all 102 entries.
                st.Append(FormDropDown("Device Activation State:", "power_on_level_1E", View_Parms, View_Parms.Length, index))
            End If

            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
            ' This section's read-failure text matches the Chromatic and Hawking wording rather
            ' than the wake-button wording used in the other HSM100 sections.
            If gFirst = False Or post_error = True Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                If post_error = True Then
                    st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up.</font>")
                Else
                    st.Append("<font color=""#FF0000"">No response from the sensor to get the current value, you can set a new value and it will be queued for sending when the sensor wakes up.</font>")
                End If
                st.Append("</td>")
                st.Append("</tr>" + vbNewLine)
            End If
            ' This toggle happens only when the power-on section was drawn, so the firmware check
            ' shifts the shading of the sleep section that follows.
            iTR = iTR Xor 1
            '******* PIR Power ON level *********
        End If

        If Rube = True Then
            gFirst = False
        Else
            ' Parameter 5 backs the sleep-state dropdown. It is read and drawn for every firmware
            ' version.
            gFirst = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 5, current_parm_val, False)
        End If
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4))
        st.Append("The sensor can be configured for always-on operation, for use when the sensor is powered by an external power supply.")
        st.Append("<br>If the sensor is configured to always be on and it is powered by batteries, battery life will only be a couple of days.")
        st.Append("<br>When configured for always-on operation, the sensor participates in Z-Wave network routing and can report status more frequently.")
        st.Append("</td>")
        st.Append("</tr>" + vbNewLine)
        st.Append(HTML_StartCell(trclass(iTR), 1))
        st.Append(FormButton("set_no_sleep_1E", "Set"))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3))
        ' -1 stands for Unknown, matching the value 405 tests for.
        ReDim View_Parms(0 To 2)
        View_Parms(0).Name = "(Unknown)" : View_Parms(0).Value = "-1"
        View_Parms(1).Name = "Sleeps (Normal)" : View_Parms(1).Value = "0"
        ' No-Sleep is offered as 100, which is the value a Set posts for always-on operation.
        View_Parms(2).Name = "No-Sleep (Always On)" : View_Parms(2).Value = "100"

        If gFirst = True Then
            current_parm_val = CITB(current_parm_val)
            ' For example, 0 gives 1 (Sleeps), and both 100 and 25 give 2 (No-Sleep). A value
            ' below -1 matches none of these tests, so index keeps whatever the power-on section
            ' left.
            If current_parm_val = -1 Then index = 0
            If current_parm_val = 0 Then index = 1
            ' Any positive value counts as No-Sleep, not only 100.
            If current_parm_val > 0 Then index = 2
            ' The count 3 matches the three entries built above.
            st.Append(FormDropDown("Sleep State:", "no_sleep_value_1E", View_Parms, 3, index))
        End If
        st.Append("</td>")
        st.Append("</tr>" + vbNewLine)
        ' With Rube set, gFirst is False in every section, so the HSM100 page shows only Set
        ' buttons and warning rows, with no dropdowns.
        If gFirst = False Or post_error = True Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button on the side of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" + vbNewLine)
        End If
        ' The last toggle leaves iTR ready for whatever rows the caller appends next.
        iTR = iTR Xor 1
    End Sub


End Module
