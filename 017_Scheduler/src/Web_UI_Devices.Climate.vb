' Builds the HTML table rows of device setup pages for Z-Wave climate devices, with one routine
' per device kind. The three LS861 routines query the sensor's configuration parameters through
' gZwave one after another. For each parameter they append a description row, a Set button, a
' drop-down preselected from the returned value, and a red error row when the query failed or the
' caller passes post_error. The climate control routine does not query the device; it reads the
' setback level from the device's ZWave_Scene_Manual text and lists the usable setback states.
' Every routine appends to the caller's StringBuilder and flips the module-level iTR after each
' section, so successive sections alternate row classes.
#Region "Imports"

Imports System
Imports System.Text
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.HttpUtility

Imports Scheduler.Classes
Imports Scheduler.ScheduleProcessing
Imports Scheduler.Web_UI_Data
Imports Scheduler.Web_UI_Calendar
Imports Scheduler.Web_UI_Bookings
Imports Scheduler.Web_UI
Imports System.Threading.Thread
Imports System.Reflection


#End Region

Partial Module Web_UI_Devices

#Region "Device Mods"

    ''' <summary>
    ''' Renders three sections for LS861 temperature parameters 1, 2 and 3: report delta, scale, and
    ''' send at wake-up. current_parm_val is ByRef, so after return the caller holds the value from
    ''' the last query (parameter 3). That value has been passed through CITB only when that query
    ''' succeeded. When Rube is true no parameter is queried, no section shows a drop-down, and each
    ''' section gets the error row.
    ''' </summary>
    Public Sub ModDevice_ZWave_LS861_Temp(ByRef dv As DeviceClass, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, Optional Rube As Boolean = False)

        ' Reused by each section; False hides that section's drop-down and forces its error row.
        Dim config_ok As Boolean

        Dim temp_int32, pi As Integer

        'Get current values
        If Rube Then
            config_ok = False
        Else
            ' Reads parameter 1 into current_parm_val; the returned flag tells whether the sensor
            ' answered.
            config_ok = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
        End If

        'at top of screen show any error
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("The sensor will send an update when there is a change of temperature greater than the delta level configured here.")
        st.Append("<br>Note: Press the button in the center of the sensor before issuing any commands. This wakes up the sensor so that it can receive commands. If the sensor is not awake, the command will be queued and sent when the sensor wakes up.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_861_delta", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")

        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))


        ' 49 entries, indexes 0 to 48, hold the delta values 2 through 50.
        Dim vc_options(48) As Global_Enums.pair

        Dim i As Integer

        For i = 0 To 48
            ' Index i shows and posts i + 2, so index 0 is "2" and index 48 is "50".
            vc_options(i).Name = (CInt(i + 2)).ToString
            vc_options(i).Value = (CInt(i + 2)).ToString
        Next

        ' CITB runs before the success test here, so the value is converted even when the read
        ' failed.
        current_parm_val = CITB(current_parm_val)

        If config_ok Then
            Try
                ' Maps the stored delta back to its list index with the same offset of 2. For
                ' example, a stored 5 selects index 3, whose value is "5"; stored values below 2
                ' fall back to the first entry.
                pi = current_parm_val - 2
                If pi < 0 Then pi = 0
            Catch ex As Exception
                pi = 0
            End Try
            ' Without a successful read the cell stays empty, so the delta can only be chosen
            ' after the sensor has answered.
            st.Append(FormDropDown("Temperature Report Delta:", "861_delta_value", vc_options, vc_options.Length, pi, False, False))
        End If
        st.Append("</td>")

        st.Append("</tr>" & vbCrLf)

        'at bottom of screen show any error sending to the user
        If config_ok = False Or post_error Then
            ' Shown when the read failed or the caller flags post_error. If both happen, only the
            ' queued-command message appears because post_error is tested first.
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            If post_error Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button in the center of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        ' Flips between 0 and 1 so the next section's rows use the other trclass entry.
        iTR = iTR Xor 1

        'Temperature Format
        If Rube Then
            config_ok = False
        Else
            ' Parameter 2 holds the temperature scale; the same current_parm_val is overwritten.
            config_ok = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 2, current_parm_val, False)
        End If

        'at top of screen show any error
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("Choose whether the sensor reports temperatures using the Celsius or Fahrenheit scale.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_861_scale", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")

        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))

        ' ReDim without Preserve replaces the 49 delta entries with two fresh ones.
        ReDim vc_options(1)
        vc_options(0).Name = "Celsius"
        vc_options(0).Value = "0"
        vc_options(1).Name = "Fahrenheit"
        ' Fahrenheit posts 99 rather than 1, and on reading any stored value of 1 or more counts
        ' as Fahrenheit.
        vc_options(1).Value = "99"

        If config_ok Then
            current_parm_val = CITB(current_parm_val)
            ' For example, a stored 0 selects Celsius, while 1 or 99 selects Fahrenheit.
            If current_parm_val < 1 Then
                pi = 0
            Else
                pi = 1
            End If
            st.Append(FormDropDown("Scale:", "861_scale_value", vc_options, vc_options.Length, pi, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        'at bottom of screen show any error sending to the user
        If config_ok = False Or post_error Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            If post_error Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button in the center of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        ' Each of the three sections flips iTR once, so a page built from this routine alone ends
        ' on the opposite row class.
        iTR = iTR Xor 1

        'Wakeup Send
        If Rube Then
            config_ok = False
        Else
            ' Parameter 3 is the send-at-wake-up flag and is the value left in current_parm_val
            ' for the caller.
            config_ok = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 3, current_parm_val, False)
        End If

        'at top of screen show any error
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("The sensor can be configured to send the current temperature when it wakes up, in addition to when the delta value is exceeded.")
        st.Append("&nbsp; Enable or Disable sending the temperature when it wakes-up here.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_861_wakeup_send", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")

        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))

        ReDim vc_options(1)
        vc_options(0).Name = "Disabled"
        vc_options(0).Value = "0"
        vc_options(1).Name = "Enabled"
        vc_options(1).Value = "99"

        If config_ok Then
            current_parm_val = CITB(current_parm_val)
            ' This tests for exactly 0, unlike the scale section's test for below 1, so any
            ' non-zero value shows Enabled.
            If current_parm_val = 0 Then
                pi = 0
            Else
                pi = 1
            End If
            st.Append(FormDropDown("Send Temp at Wake-Up:", "861_wakeup_send", vc_options, vc_options.Length, pi, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        'at bottom of screen show any error sending to the user
        If config_ok = False Or post_error Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            If post_error Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button in the center of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        iTR = iTR Xor 1

    End Sub

    ''' <summary>
    ''' Uses the same layout as the temperature routine, but with two sections: the humidity delta
    ''' from parameter 1 and send at wake-up from parameter 2. The delta button posts under the same
    ''' set_861_delta name the temperature page uses. The wake-up button is named
    ''' set_861_wakeup_send_2. As in the other routines, the caller gets back the last queried value
    ''' through current_parm_val.
    ''' </summary>
    Public Sub ModDevice_ZWave_LS861_Humidity(ByRef dv As DeviceClass, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, Optional Rube As Boolean = False)

        Dim config_ok As Boolean

        Dim temp_int32, pi As Integer

        'Get current values
        If Rube Then
            config_ok = False
        Else
            config_ok = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
        End If

        'at top of screen show any error
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("The sensor will send an update when there is a change of humidity greater than the delta level configured here.")
        st.Append("<br>Note: Press the button in the center of the sensor before issuing any commands. This wakes up the sensor so that it can receive commands. If the sensor is not awake, the command will be queued and sent when the sensor wakes up.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_861_delta", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")

        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))


        ' Nine entries cover the deltas 2% through 10%.
        Dim vc_options(8) As Global_Enums.pair

        Dim i As Integer

        For i = 0 To 8
            ' Only the display text carries the percent sign; the posted value is the bare number.
            vc_options(i).Name = (CInt(i + 2)).ToString & "%"
            vc_options(i).Value = (CInt(i + 2)).ToString
        Next

        current_parm_val = CITB(current_parm_val)

        If config_ok Then
            Try
                ' For example, a stored 4 selects index 2, labeled "4%".
                pi = current_parm_val - 2
                If pi < 0 Then pi = 0
            Catch ex As Exception
                pi = 0
            End Try
            ' The field name 861_delta_value matches the temperature page, so the posted value has
            ' the same form for both.
            st.Append(FormDropDown("Humidity Report Delta:", "861_delta_value", vc_options, vc_options.Length, pi, False, False))
        End If
        st.Append("</td>")

        st.Append("</tr>" & vbCrLf)

        'at bottom of screen show any error sending to the user
        If config_ok = False Or post_error Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            If post_error Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button in the center of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        iTR = iTR Xor 1

        'Wakeup Send
        If Rube Then
            config_ok = False
        Else
            ' Parameter 2 on this page is the wake-up flag, not a scale as on the temperature
            ' page.
            config_ok = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 2, current_parm_val, False)
        End If

        'at top of screen show any error
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("The sensor can be configured to send the current humidity level when it wakes up, in addition to when the delta value is exceeded.")
        st.Append("&nbsp; Enable or Disable sending the humidity when it wakes-up here.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_861_wakeup_send_2", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")

        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))

        ' Two entries replace the nine delta entries.
        ReDim vc_options(1)
        vc_options(0).Name = "Disabled"
        vc_options(0).Value = "0"
        vc_options(1).Name = "Enabled"
        vc_options(1).Value = "99"

        ' Here CITB runs whether or not the read succeeded, and the converted value reaches the
        ' caller through the ByRef parameter.
        current_parm_val = CITB(current_parm_val)
        If config_ok Then
            ' Anything below 1 counts as Disabled, so 0 selects index 0 and 99 selects index 1.
            If current_parm_val < 1 Then
                pi = 0
            Else
                pi = 1
            End If
            ' The field name 861_wakeup_send is shared with the temperature page; only the button
            ' name differs.
            st.Append(FormDropDown("Send Humidity at Wake-Up:", "861_wakeup_send", vc_options, vc_options.Length, pi, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        'at bottom of screen show any error sending to the user
        If config_ok = False Or post_error Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            If post_error Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button in the center of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        iTR = iTR Xor 1

    End Sub

    ''' <summary>
    ''' Uses the same two-section layout as the humidity routine, for the dial reading: the value
    ''' delta from parameter 1 and send at wake-up from parameter 2. It posts under the same field
    ''' and button names as the humidity routine.
    ''' </summary>
    Public Sub ModDevice_ZWave_LS861_VariControl(ByRef dv As DeviceClass, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, Optional Rube As Boolean = False)

        Dim config_ok As Boolean

        Dim temp_int32, pi As Integer

        'Get current values
        If Rube Then
            config_ok = False
        Else
            config_ok = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
        End If

        'at top of screen show any error
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("The sensor will send an update when there is a change of the dial greater than the delta level configured here.")
        st.Append("<br>Note: Press the button in the center of the sensor before issuing any commands. This wakes up the sensor so that it can receive commands. If the sensor is not awake, the command will be queued and sent when the sensor wakes up.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_861_delta", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")

        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))


        Dim vc_options(8) As Global_Enums.pair

        Dim i As Integer

        For i = 0 To 8
            ' The deltas run from 2% to 10%, with the same index mapping as the humidity list.
            vc_options(i).Name = (CInt(i + 2)).ToString & "%"
            vc_options(i).Value = (CInt(i + 2)).ToString
        Next

        current_parm_val = CITB(current_parm_val)

        If config_ok Then
            Try
                ' For example, a stored 10 selects the last entry, index 8.
                pi = current_parm_val - 2
                If pi < 0 Then pi = 0
            Catch ex As Exception
                pi = 0
            End Try
            st.Append(FormDropDown("Value Report Delta:", "861_delta_value", vc_options, vc_options.Length, pi, False, False))
        End If
        st.Append("</td>")

        st.Append("</tr>" & vbCrLf)

        'at bottom of screen show any error sending to the user
        If config_ok = False Or post_error Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            If post_error Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button in the center of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        iTR = iTR Xor 1

        'Wakeup Send
        If Rube Then
            config_ok = False
        Else
            ' Parameter 2 is the wake-up flag; the value read here is what the caller gets back.
            config_ok = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 2, current_parm_val, False)
        End If

        'at top of screen show any error
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("The sensor can be configured to send the current value level when it wakes up, in addition to when the delta value is exceeded.")
        st.Append("&nbsp; Enable or Disable sending the value when it wakes-up here.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_861_wakeup_send_2", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")

        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))

        ReDim vc_options(1)
        vc_options(0).Name = "Disabled"
        vc_options(0).Value = "0"
        vc_options(1).Name = "Enabled"
        vc_options(1).Value = "99"

        current_parm_val = CITB(current_parm_val)
        If config_ok Then
            ' Below 1 shows Disabled; any positive value shows Enabled.
            If current_parm_val < 1 Then
                pi = 0
            Else
                pi = 1
            End If
            st.Append(FormDropDown("Send Value at Wake-Up:", "861_wakeup_send", vc_options, vc_options.Length, pi, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        'at bottom of screen show any error sending to the user
        If config_ok = False Or post_error Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            If post_error Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
            Else
                st.Append("<font color=""#FF0000"">No response from the sensor, try pressing the button in the center of the sensor to wake it up.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        iTR = iTR Xor 1

    End Sub

    ''' <summary>
    ''' Renders one section for choosing the climate control setback state. It does not query the
    ''' device: the current level comes from dv.ZWave_Scene_Manual read as a hex byte. The drop-down
    ''' lists only the states that ZW_Constants does not name as reserved, unused or unknown, and it
    ''' posts each state as hex.
    ''' </summary>
    Public Sub ModDevice_ZWave_Climate_Control(ByRef dv As DeviceClass, ByRef st As StringBuilder, ByRef post_error As Boolean, Optional Rube As Boolean = False)

        'To convert this code to control other devices, the Get/Set Lamp command will need to be changed and the proper response byte number will need to be used when calling Get_Command.

        Dim current_parm_val As Byte

        ' With Rube set, the stored level is ignored and index 0 of the filtered list is
        ' preselected.
        If Rube Then
            current_parm_val = 0
        Else
            'see if this scene is on or off
            If String.IsNullOrEmpty(dv.ZWave_Scene_Manual) Then
                current_parm_val = 0
            Else
                ' One or two hex digits fit a byte, so "1A" parses to 26. Longer text, or text
                ' that isn't hex, falls back to 0.
                If dv.ZWave_Scene_Manual.Length <= 2 Then
                    Try
                        current_parm_val = Byte.Parse(dv.ZWave_Scene_Manual, Globalization.NumberStyles.HexNumber)
                    Catch ex As Exception
                        current_parm_val = 0
                    End Try
                Else
                    current_parm_val = 0
                End If
            End If
        End If

        'at top of screen show any error
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("The climate control device will be set back to the level specified here.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_cc_setback", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")

        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))

        ' Sized for all 256 byte values; the kept entries are packed at the front and the rest is
        ' trimmed afterwards.
        Dim vc_options(255) As Global_Enums.pair

        ' idx counts the kept entries and is also the next free slot.
        Dim idx As Integer = 0
        Dim pi As Integer = 0

        Dim n As Integer
        Dim temp_string As String

        'populate list to choose from
        For n = 0 To 255I
            ' Each state is written at idx before it is filtered, so a dropped state's slot is
            ' overwritten by the next state.
            vc_options(idx).Name = ZW_Constants.Get_Climate_Control_Setback_State(CByte(n))
            ' The posted value is hex without a leading zero, so 26 becomes "1A" and 5 becomes
            ' "5". This matches the text form parsed from ZWave_Scene_Manual above.
            vc_options(idx).Value = Hex(CByte(n))

            'do not populate list with invalid values
            temp_string = vc_options(idx).Name.Trim
            ' The Reserved branch is empty and leaves the If just as the Continue For branches do.
            ' All three names therefore leave idx unchanged and are dropped from the list.
            If (temp_string = "Reserved State Value") Then
            ElseIf (temp_string = "Unused State Value") Then
                Continue For
            ElseIf (temp_string = "Unknown - Error") Then
                Continue For
            Else
                ' pi records the position in the filtered list, not the byte. For example, if two
                ' states below the stored value were dropped, a stored 10 lands at index 8. If the
                ' stored state itself is dropped, pi stays 0.
                If n = current_parm_val Then pi = idx
                idx += 1
            End If
        Next

        ' Trims the array to the idx kept entries, so FormDropDown receives exactly the listed
        ' states and a matching length.
        ReDim Preserve vc_options(idx - 1)

        ' Unlike the LS861 sections, this drop-down is always shown and no error row follows,
        ' since nothing is read from the device.
        st.Append(FormDropDown("Setback Setting (When Activated):", "set_cc_value", vc_options, vc_options.Length, pi, False, False))
        st.Append("</td>")

        st.Append("</tr>" & vbCrLf)
        ' Flips the row class once for this single section.
        iTR = iTR Xor 1

    End Sub

#End Region


End Module
