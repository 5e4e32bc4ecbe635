' Appends HTML table rows to st that let a user view and set Z-Wave configuration parameters for
' three device families, chosen by dv's manufacturer product type and ID: a three-clamp energy
' meter, a set of switching energy devices, and a motion and environment sensor. For each setting
' it reads the parameter with gZwave.Get_Configuration_Value. It then writes a description row, a
' row holding a submit button and an input control, and a red no-response row when the read fails
' or post_error is set. Row styling alternates through the shared iTR flag, which is toggled once
' after each setting. When Rube is True no device is queried, so every setting shows its
' description and button with no input, plus the no-response row.
Option Strict Off
Option Explicit On

Imports System.Text
Imports Scheduler.Classes

Partial Module Web_UI_Devices


    ''' <summary>
    ''' All parameters are ByRef, so the caller sees their final values. current_parm_val ends
    ''' holding the last value read, which may have been clamped to 0. DidConfig is set True only
    ''' when one of the three product checks matches. For any other device nothing is appended, and
    ''' DidConfig and current_parm_val are left unchanged.
    ''' </summary>
    Public Sub ModDevice_ZWave_AeonLabs(ByRef dv As DeviceClass, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, Optional ByVal Rube As Boolean = False)

        ' Decides whether the current setting's input control is rendered. It comes from the read
        ' result for settings that have a stored value, is forced True for reset-only settings,
        ' and is forced False whenever Rube is set.
        Dim PresentAsORB As Boolean
        ' Position of the preselected option in ddvals, chosen from the value read off the device.
        Dim ddindex As Integer
        ' Dropdown option list. It is rebuilt with ReDim for each dropdown, so every list replaces
        ' the previous one and its Length is passed as the option count.
        Dim ddvals() As Global_Enums.pair

        ' Label text for the motion timeout, such as "45 seconds" or "9 minutes".
        Dim s2 As String
        ' Timeout shown in that label. It holds raw seconds for values under 256 and whole
        ' minutes, rounded up, otherwise.
        Dim Mins As Integer
        ' Loop variable over parameter numbers. Parameters 101 to 103 and 111 to 113 map to
        ' association groups 1 to 3 by subtracting 100 or 110.
        Dim parm As Integer
               
        ' VB's And evaluates both sides without short-circuiting. That is harmless here because
        ' both sides are plain field comparisons.
        If dv.zwave_MFG_Prod_Type = &H2 And dv.zwave_MFG_Prod_ID = &H9 Then
            'This is the Aeon Labs HomeEnergy device
            DidConfig = True

            ' With Rube set the device is never asked, so the voltage dropdown is suppressed and
            ' the no-response row always follows.
            If Rube Then
                PresentAsORB = False
            Else
                ' Parameter 1 holds the system voltage. The call's Boolean result becomes
                ' PresentAsORB, and current_parm_val is then read below as that parameter's value.
                PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
            End If

            st.Append("<tr>")
            ' The description cell is opened with 4, which matches the one-wide button cell plus
            ' the 3 passed for the control cell in the next row.
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("This setting determines the voltage being used in the electrical system.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR)))
            st.Append(FormButton("set_aeonhme_volt", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))

            ' Three options are listed. The "Unknown" entry is the one selected when the stored
            ' value is neither 120 nor 240.
            ReDim ddvals(2)
            ddvals(0).Name = "120 Volts"
            ddvals(0).Value = "120"
            ddvals(1).Name = "240 Volts"
            ddvals(1).Value = "240"
            ddvals(2).Name = "Unknown"
            ddvals(2).Value = "120"

            If PresentAsORB Then
                ' A negative reading is treated as having no usable value: it is written back as 0
                ' and "Unknown" is selected. For example, 240 selects index 1, and 230 falls to
                ' Case Else and selects index 2.
                If current_parm_val < 0 Then
                    current_parm_val = 0
                    ddindex = 2
                Else
                    Select Case current_parm_val
                        Case 120
                            ddindex = 0
                        Case 240
                            ddindex = 1
                        Case Else
                            ddindex = 2
                    End Select
                End If
                
                ' The dropdown appears only after a successful read. Otherwise the control cell is
                ' closed empty, and the row below explains why.
                st.Append(FormDropDown("Voltage:", "aeonhme_volt", ddvals, ddvals.Length, ddindex, False, False))
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            'Display the fact that we got no response from the device
            'during the AZPCD call
            If Not PresentAsORB Or post_error Then
                ' post_error alone is enough to show this row, even when the read succeeded and
                ' the dropdown was rendered above.
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("<font color=""#FF0000"">" & _
                          "No response from the device.  Please make sure the " & _
                          "device is powered and operating properly." & _
                          "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            ' Flips iTR between two values so the next setting's rows use the other row class. iTR
            ' is not local, so its value comes in from the caller and the final flip carries out
            ' to later rows.
            iTR = iTR Xor 1
            
            ' The group reset has no stored value to read, so no device call is made. The error
            ' row then appears only for Rube or post_error.
            If Rube Then
                PresentAsORB = False
            Else
                PresentAsORB = True
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("This will reset which reports are sent on all association groups to their default of not sending reports.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR)))
            ' The same button name is emitted again in the second energy branch, so both device
            ' families post the same reset request.
            st.Append(FormButton("set_aeonhme_resetgroups", "Reset"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            st.Append("&nbsp;")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            'Display the fact that we got no response from the device
            'during the AZPCD call
            If Not PresentAsORB Or post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("<font color=""#FF0000"">" & _
                          "No response from the device.  Please make sure the " & _
                          "device is powered and operating properly." & _
                          "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            iTR = iTR Xor 1

            ' Each pass covers one association group. For example, parm 102 gives group 2, button
            ' "set_aeonhme_group_2" and checkbox names starting "AS2_".
            For parm = 101 To 103
                If Rube Then
                    PresentAsORB = False
                Else
                    ' Each iteration reads its own parameter into current_parm_val, overwriting
                    ' the previous group's value. The checkboxes below therefore reflect only this
                    ' group.
                    PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, parm, current_parm_val, False) 'do a zZZZAZPCD otherwise the table won't show the right configuration values
                End If

                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("This setting denotes which data values are sent to the devices in group " & (parm - 100).ToString & ".")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(HTML_StartCell(trclass(iTR)))
                st.Append(FormButton("set_aeonhme_group_" & (parm - 100).ToString, "Set"))
                st.Append("</td>")
                st.Append(HTML_StartCell(trclass(iTR), 3))

                ' The parameter is a bit mask with one checkbox per bit, and each checkbox's value
                ' string is its own bit. For example, a value of 2053 (2048 + 4 + 1) checks "Meter
                ' (kWh) Clamp 1", "Meter (W) Total" and "Battery Level". Bits 16 to 128 have no
                ' checkbox here.
                If PresentAsORB Then
                    ' IIf returns Object. Option Strict Off lets that result pass where a Boolean
                    ' checked flag is expected.
                    st.Append(FormCheckBox("Meter (kWh) Clamp 3", "AS" & (parm - 100).ToString & "_kW_3", "8192", IIf((current_parm_val And 8192) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Meter (kWh) Clamp 2", "AS" & (parm - 100).ToString & "_kW_2", "4096", IIf((current_parm_val And 4096) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Meter (kWh) Clamp 1", "AS" & (parm - 100).ToString & "_kW_1", "2048", IIf((current_parm_val And 2048) <> 0, True, False), False) & vbCrLf)
                    ' The blank lines group the boxes visually: kWh per clamp, W per clamp, totals
                    ' and sensor, then battery.
                    st.Append("<br>" & vbCrLf & vbCrLf)
                    st.Append(FormCheckBox("Meter (W) Clamp 3", "AS" & (parm - 100).ToString & "_W_3", "1024", IIf((current_parm_val And 1024) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Meter (W) Clamp 2", "AS" & (parm - 100).ToString & "_W_2", "512", IIf((current_parm_val And 512) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Meter (W) Clamp 1", "AS" & (parm - 100).ToString & "_W_1", "256", IIf((current_parm_val And 256) <> 0, True, False), False) & vbCrLf)
                    st.Append("<br>" & vbCrLf & vbCrLf)
                    st.Append(FormCheckBox("Meter (kWh) Total", "AS" & (parm - 100).ToString & "_kW_T", "8", IIf((current_parm_val And 8) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Meter (W) Total", "AS" & (parm - 100).ToString & "_W_T", "4", IIf((current_parm_val And 4) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Sensor (W)", "AS" & (parm - 100).ToString & "_S", "2", IIf((current_parm_val And 2) <> 0, True, False), False) & vbCrLf)
                    st.Append("<br>" & vbCrLf & vbCrLf)
                    st.Append(FormCheckBox("Battery Level", "AS" & (parm - 100).ToString & "_BATT", "1", IIf((current_parm_val And 1) <> 0, True, False), False) & vbCrLf)
                Else
                    st.Append(AddNBSP(1))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                'Display the fact that we got no response from the device
                'during the AZPCD call
                If Not PresentAsORB Or post_error Then
                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 4))
                    st.Append("<font color=""#FF0000"">" & _
                              "No response from the device.  Please make sure the " & _
                              "device is powered and operating properly." & _
                              "</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                iTR = iTR Xor 1
            Next parm

            ' Like the group reset, this reset shows no stored value, so it is treated as present
            ' unless Rube is set.
            If Rube Then
                PresentAsORB = False
            Else
                PresentAsORB = True
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("This will reset the time interval for sending reports automatically to the default value of 12 minutes (720 seconds).")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR)))
            ' This reset only posts a button, with no value field; the 720-second default is named
            ' only in the description text.
            st.Append(FormButton("set_aeonhme_resettime", "Reset"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            st.Append("&nbsp;")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            'Display the fact that we got no response from the device
            'during the AZPCD call
            If Not PresentAsORB Or post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("<font color=""#FF0000"">" & _
                          "No response from the device.  Please make sure the " & _
                          "device is powered and operating properly." & _
                          "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            iTR = iTR Xor 1

            ' Parameters 111 to 113 hold the automatic report interval for groups 1 to 3. For
            ' example, 113 gives the field "aeonhme_time_3".
            For parm = 111 To 113
                If Rube Then
                    PresentAsORB = False
                Else
                    ' Each pass re-reads current_parm_val for its own group before the text box is
                    ' filled.
                    PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, parm, current_parm_val, False) 'do a zZZZAZPCD otherwise the table won't show the right configuration values
                End If

                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("This setting determines how often the data is automatically sent to the devices in group " & (parm - 110).ToString & ".")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(HTML_StartCell(trclass(iTR)))
                st.Append(FormButton("set_aeonhme_time_" & (parm - 110).ToString, "Set"))
                st.Append("</td>")
                st.Append(HTML_StartCell(trclass(iTR), 3))

                If PresentAsORB Then
                    ' A negative reading is displayed as 0. Apart from this, no range is checked;
                    ' the number read is shown as it is.
                    If current_parm_val < 0 Then
                        current_parm_val = 0
                    End If

                    ' The text box is prefilled with the value in seconds, exactly as read after
                    ' the clamp.
                    st.Append(FormTextBox("Automatic report rate (seconds):", "aeonhme_time_" & (parm - 110).ToString, current_parm_val.ToString, 3))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                'Display the fact that we got no response from the device
                'during the AZPCD call
                If Not PresentAsORB Or post_error Then
                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 4, 0))
                    st.Append("<font color=""#FF0000"">" & _
                              "No response from the device.  Please make sure the " & _
                              "device is powered and operating properly." & _
                              "</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                iTR = iTR Xor 1
            Next parm
        ElseIf dv.zwave_MFG_Prod_Type = &H3 And (dv.zwave_MFG_Prod_ID = &H6 Or dv.zwave_MFG_Prod_ID = &H12 Or dv.zwave_MFG_Prod_ID = &H13) Then
            'This is the Aeon Labs Z-Wave Smart Energy devices
            DidConfig = True

            ' The product ID test above is wrapped in parentheses because And binds tighter than
            ' Or in VB. Without them, IDs &H12 and &H13 would match under any product type.
            If Rube Then
                PresentAsORB = False
            Else
                ' Parameter 80 holds the automatic notification setting for switch status changes.
                PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 80, current_parm_val, False)
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("This setting determines whether automatic notifications of switch status changes will take place.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR)))
            st.Append(FormButton("set_aeonsew_notify", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))

            'put together the notification dropdown options 
            ReDim ddvals(1)
            ' Only two options are offered: Disabled posts 0 and Enabled posts 2.
            ddvals(0).Name = "Disabled"
            ddvals(0).Value = "0"
            ddvals(1).Name = "Enabled"
            ddvals(1).Value = "2"

            If PresentAsORB Then
                ' A negative reading is stored back as 0 and shows Disabled.
                If current_parm_val < 0 Then
                    current_parm_val = 0
                    ddindex = 0
                Else
                    'translate current_parm_val to index index.
                    Select Case current_parm_val
                        ' Values 0 and 1 both show Disabled, 2 shows Enabled, and any other value
                        ' falls back to Disabled. For example, a stored 1 is displayed as
                        ' Disabled.
                        Case 0, 1
                            ddindex = 0
                        Case 2
                            ddindex = 1
                        Case Else
                            ddindex = 0
                    End Select
                End If

                ' The field name "aeonsew_notify" is unique to this branch, unlike the group and
                ' interval fields below, which share names with the first branch.
                st.Append(FormDropDown("Notification:", "aeonsew_notify", ddvals, ddvals.Length, ddindex, False, False))
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            'Display the fact that we got no response from the device
            'during the AZPCD call
            If Not PresentAsORB Or post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("<font color=""#FF0000"">" & _
                          "No response from the device.  Please make sure the " & _
                          "device is powered and operating properly." & _
                          "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            iTR = iTR Xor 1

            ' Same reset-only handling as in the first branch: no device read is made.
            If Rube Then
                PresentAsORB = False
            Else
                PresentAsORB = True
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("This will reset which reports are sent on all association groups to their default of not sending reports.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR)))
            ' This reuses the first branch's reset button name, so both families post the same
            ' request.
            st.Append(FormButton("set_aeonhme_resetgroups", "Reset"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))
            st.Append("&nbsp;")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            'Display the fact that we got no response from the device
            'during the AZPCD call
            If Not PresentAsORB Or post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("<font color=""#FF0000"">" & _
                          "No response from the device.  Please make sure the " & _
                          "device is powered and operating properly." & _
                          "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            iTR = iTR Xor 1

            ' The loop has the same group mapping as in the first branch, but this family exposes
            ' only three bits of the mask.
            For parm = 101 To 103
                If Rube Then
                    PresentAsORB = False
                Else
                    ' The value is re-read per group, so each row's checkboxes come from that
                    ' group's parameter.
                    PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, parm, current_parm_val, False) 'do a zZZZAZPCD otherwise the table won't show the right configuration values
                End If

                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("This setting denotes which data values are sent to the devices in group " & (parm - 100).ToString & ".")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(HTML_StartCell(trclass(iTR)))
                st.Append(FormButton("set_aeonhme_group_" & (parm - 100).ToString, "Set"))
                st.Append("</td>")
                st.Append(HTML_StartCell(trclass(iTR), 3))

                If PresentAsORB Then
                    ' Bits 8, 4 and 2 map to kWh, W and sensor W. For example, a value of 12
                    ' checks the first two boxes. The checkbox names match the total and sensor
                    ' boxes of the first branch.
                    st.Append(FormCheckBox("Meter (kWh)", "AS" & (parm - 100).ToString & "_kW_T", "8", IIf((current_parm_val And 8) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Meter (W)", "AS" & (parm - 100).ToString & "_W_T", "4", IIf((current_parm_val And 4) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Sensor (W)", "AS" & (parm - 100).ToString & "_S", "2", IIf((current_parm_val And 2) <> 0, True, False), False) & vbCrLf)
                Else
                    st.Append(AddNBSP(1))
                End If

                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                'Display the fact that we got no response from the device
                'during the AZPCD call
                If Not PresentAsORB Or post_error Then
                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 4))
                    st.Append("<font color=""#FF0000"">" & _
                              "No response from the device.  Please make sure the " & _
                              "device is powered and operating properly." & _
                              "</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                iTR = iTR Xor 1
            Next parm

            ' The interval rows come after the group data rows in this branch and use the same
            ' field names as the first branch.
            For parm = 111 To 113
                If Rube Then
                    PresentAsORB = False
                Else
                    ' A failed read here hides only this group's text box; the other groups are
                    ' read and shown independently.
                    PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, parm, current_parm_val, False) 'do a zZZZAZPCD otherwise the table won't show the right configuration values
                End If

                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("This setting determines how often the data is automatically sent to the devices in group " & (parm - 110).ToString & ".")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(HTML_StartCell(trclass(iTR)))
                st.Append(FormButton("set_aeonhme_time_" & (parm - 110).ToString, "Set"))
                st.Append("</td>")
                st.Append(HTML_StartCell(trclass(iTR), 3))

                If PresentAsORB Then
                    ' A negative reading is shown as 0 seconds in the text box.
                    If current_parm_val < 0 Then
                        current_parm_val = 0
                    End If

                    st.Append(FormTextBox("Automatic report rate (seconds):", "aeonhme_time_" & (parm - 110).ToString, current_parm_val.ToString, 3))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                'Display the fact that we got no response from the device
                'during the AZPCD call
                If Not PresentAsORB Or post_error Then
                    st.Append("<tr>")
                    ' This error cell passes an extra 0 compared with most other error rows; the
                    ' interval rows in all three branches do the same.
                    st.Append(HTML_StartCell(trclass(iTR), 4, 0))
                    st.Append("<font color=""#FF0000"">" & _
                              "No response from the device.  Please make sure the " & _
                              "device is powered and operating properly." & _
                              "</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                ' The toggle after the last interval row leaves iTR set for whatever rows the
                ' caller appends next.
                iTR = iTR Xor 1
            Next parm
        ElseIf dv.zwave_MFG_Prod_Type = &H2 And dv.zwave_MFG_Prod_ID = &H5 Then
            'This is the Aeon Labs Multi-Sensor
            DidConfig = True
            ' The multi-sensor is read through the same parameter call, using parameter numbers of
            ' its own for motion.
            If Rube Then
                PresentAsORB = False
            Else
                ' Parameter 4 holds whether the motion detector is enabled.
                PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 4, current_parm_val, False)
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("This setting determines whether the motion detector is enabled or disabled.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR)))
            st.Append(FormButton("set_aeonms_sensor", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))

            'put together the Enable/Disable Motion Sensor dropdown options (index of each option must be the same as the param value it sets!)
            ReDim ddvals(1)
            ' Disabled posts 0 and Enabled posts 1. This lets ddindex equal the stored value for
            ' the two known cases.
            ddvals(0).Name = "Disabled"
            ddvals(0).Value = "0"
            ddvals(1).Name = "Enabled"
            ddvals(1).Value = "1"

            If PresentAsORB Then
                ' The value goes through CITB before the range check and mapping, so the checks
                ' below apply to CITB's result.
                current_parm_val = CITB(current_parm_val)
                If current_parm_val < 0 Then
                    current_parm_val = 0
                    ddindex = 0
                Else
                    'translate current_parm_val to index index.
                    Select Case current_parm_val
                        ' 0 selects Disabled and 1 selects Enabled. Any other non-negative value,
                        ' and any negative value after it is clamped to 0, selects Disabled.
                        Case 0
                            ddindex = 0
                        Case 1
                            ddindex = 1
                        Case Else
                            ddindex = 0
                    End Select
                End If

                st.Append(FormDropDown("Motion Sensor:", "aeonms_sensor", ddvals, ddvals.Length, ddindex, False, False))
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            'Display the fact that we got no response from the device
            'during the AZPCD call
            If Not PresentAsORB Or post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("<font color=""#FF0000"">" & _
                          "No response from the device.  Please make sure the " & _
                          "device is powered and operating properly." & _
                          "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            iTR = iTR Xor 1

            If Rube Then
                PresentAsORB = False
            Else
                ' Parameter 3 holds the time after motion before the no-motion signal is sent, in
                ' seconds.
                PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 3, current_parm_val, False)
            End If

            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4))
            st.Append("This setting determines how long after motion is detected before the no-motion (Off) signal is sent.")
            ' This help text describes the rounding that the label computed below reproduces.
            st.Append("<br>" & vbCrLf & "Values over 255 will be rounded UP to the nearest minute.  e.g. 500 = 8.33 minutes, which will result in 9 minutes.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell(trclass(iTR)))
            st.Append(FormButton("set_aeonms_time", "Set"))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3))

            If PresentAsORB Then
                ' A negative reading is clamped to 0 before the label is built, so it shows as "0
                ' seconds".
                If current_parm_val < 0 Then
                    current_parm_val = 0
                End If

                s2 = ""

                ' Values under 256 are labeled in seconds. Larger values are labeled in minutes,
                ' rounded up. For example, 255 gives "255 seconds", 300 gives 5 minutes, and 500
                ' gives 500 \ 60 = 8 plus 1 = 9 minutes.
                If current_parm_val < 256 Then
                    Mins = current_parm_val
                    s2 = Mins.ToString & " seconds"
                Else
                    If current_parm_val Mod 60 = 0 Then
                        ' The / operator yields a Double. Option Strict Off converts it to Integer
                        ' implicitly, and the result is exact because the remainder is zero.
                        Mins = current_parm_val / 60
                    Else
                        ' Integer division truncates, so adding 1 rounds any partial minute up.
                        Mins = (current_parm_val \ 60) + 1
                    End If

                    s2 = Mins.ToString & " minutes"
                End If

                ' The text box holds the raw seconds, while the label shows the rounded form in
                ' s2. Editing the box therefore edits seconds, not minutes.
                st.Append(FormTextBox("Motion timeout (seconds): (Current Value = " & s2 & ")", "aeonms_time", current_parm_val.ToString, 3))
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            'Display the fact that we got no response from the device
            'during the AZPCD call
            If Not PresentAsORB Or post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("<font color=""#FF0000"">" & _
                          "No response from the device.  Please make sure the " & _
                          "device is powered and operating properly." & _
                          "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            iTR = iTR Xor 1

            ' In this branch the interval rows for groups 1 to 3 come before the group data rows.
            For parm = 111 To 113
                If Rube Then
                    PresentAsORB = False
                Else
                    PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, parm, current_parm_val, False) 'do a zZZZAZPCD otherwise the table won't show the right configuration values
                End If

                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("This setting determines how often the data is automatically sent to the devices in group " & (parm - 110).ToString & ".")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(HTML_StartCell(trclass(iTR)))
                st.Append(FormButton("set_aeonhme_time_" & (parm - 110).ToString, "Set"))
                st.Append("</td>")
                st.Append(HTML_StartCell(trclass(iTR), 3))

                If PresentAsORB Then
                    If current_parm_val < 0 Then
                        current_parm_val = 0
                    End If

                    ' The 240-second battery minimum is only stated in the label; nothing here
                    ' checks the value against it.
                    st.Append(FormTextBox("Automatic report rate (seconds)(min 240 when on batteries):", "aeonhme_time_" & (parm - 110).ToString, current_parm_val.ToString, 3))
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                'Display the fact that we got no response from the device
                'during the AZPCD call
                If Not PresentAsORB Or post_error Then
                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 4, 0))
                    st.Append("<font color=""#FF0000"">" & _
                              "No response from the device.  Please make sure the " & _
                              "device is powered and operating properly." & _
                              "</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                iTR = iTR Xor 1
            Next parm

            ' Group data rows for the sensor use the same button names as the energy branches, but
            ' offer a different set of bits.
            For parm = 101 To 103
                If Rube Then
                    PresentAsORB = False
                Else
                    ' Each group's mask is read separately, so one group's failure does not hide
                    ' the other groups' checkboxes.
                    PresentAsORB = gZwave.Get_Configuration_Value(dv.zwave_nodeid, parm, current_parm_val, False) 'do a zZZZAZPCD otherwise the table won't show the right configuration values
                End If

                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append("This setting denotes which data values are sent to the devices in group " & (parm - 100).ToString & ".")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(HTML_StartCell(trclass(iTR)))
                st.Append(FormButton("set_aeonhme_group_" & (parm - 100).ToString, "Set"))
                st.Append("</td>")
                st.Append(HTML_StartCell(trclass(iTR), 3))

                If PresentAsORB Then
                    ' Bits 128, 64, 32 and 1 select luminance, humidity, temperature and battery.
                    ' For example, a value of 97 (64 + 32 + 1) checks humidity, temperature and
                    ' battery. All four boxes share the name "AS<group>_" and differ only in their
                    ' value strings.
                    st.Append(FormCheckBox("Luminance (Lux)", "AS" & (parm - 100).ToString & "_", "128", IIf((current_parm_val And 128) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Humidity (%)", "AS" & (parm - 100).ToString & "_", "64", IIf((current_parm_val And 64) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Temperature (F/C)", "AS" & (parm - 100).ToString & "_", "32", IIf((current_parm_val And 32) <> 0, True, False), False) & vbCrLf)
                    st.Append(FormCheckBox("Battery (%)", "AS" & (parm - 100).ToString & "_", "1", IIf((current_parm_val And 1) <> 0, True, False), False) & vbCrLf)
                Else
                    st.Append(AddNBSP(1))
                End If

                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                'Display the fact that we got no response from the device
                'during the AZPCD call
                If Not PresentAsORB Or post_error Then
                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 4))
                    st.Append("<font color=""#FF0000"">" & _
                              "No response from the device.  Please make sure the " & _
                              "device is powered and operating properly." & _
                              "</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If

                ' This final flip leaves iTR ready for the caller's next row, consistent with
                ' every other setting block.
                iTR = iTR Xor 1
            Next parm
        End If
    End Sub

End Module
