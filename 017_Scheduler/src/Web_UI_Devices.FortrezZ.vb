' Builds the HTML table rows for the configuration page of a Z-Wave device and handles two kinds
' of device: a FortrezZ siren, and a valve identified by product type 531. Each section reads the
' device's current setting with gZwave.Get_Configuration_Value into current_parm_val. It then
' appends a description row, a Set button and an input control to the shared StringBuilder st. The
' module-level iTR is toggled between 0 and 1 after each row group, so trclass(iTR) alternates the
' row styling. When Rube is True, no device is queried and every section renders as failed.
' DidConfig is set True only when one of the two device branches runs.
Imports Scheduler.Classes
Imports System.Text

Partial Module Web_UI_Devices

    '*************************************************************************************************
    'ModDevice_ZWave_*
    '      
    ' Notes: here is where you add custom code to modify the settings of a Z-Wave device when the 
    '        user hits the CONFIGURE button on your device's management page.
    '         
    '*************************************************************************************************


#Region "FortrezZ"

    ''' <summary>
    ''' current_parm_val is ByRef and is overwritten by each configuration read, so the caller sees
    ''' the last value read. A True post_error from the caller adds the red no-response row even
    ''' when the read succeeds.
    ''' </summary>
    Public Sub ModDevice_ZWave_FortrezZ(ByRef dv As DeviceClass, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, Optional ByVal Rube As Boolean = False)
        'this function gets called one time for each group of parameters listed in the listconfig file for the device being edited (dv).

        If clsZwave.IsFortrezZSiren(dv) Then
            DidConfig = True
            Dim success As Boolean
            If Rube Then
                success = False
            Else
                ' Reads configuration parameter 1, the siren delay. A False result means the siren
                ' did not answer, and the delay text box is then left out.
                success = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
            End If
            st.Append("<tr>")
            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            st.Append("This setting sets/changes the delay time before an active siren or strobe can be turned off again.")
            st.Append(" This prevents a quick open/close of a monitored device from producing too short of a siren to be heard.")
            st.Append(" If this is enabled and an early attempt to silence the siren is made, a busy indication will be reflected in the Application Status device.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 1, 0, False, 0))
            st.Append(Global_Utils.FormButton("set_ssa1_mode", "Set", "", "", "formbutton", True, -1))
            st.Append("</td>")
            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 3, 0, False, 0))
            If success Then
                ' A negative reading is shown as 0, so -1 displays "0". The text box is sized 2.
                If current_parm_val < 0 Then current_parm_val = 0
                st.Append(Global_Utils.FormTextBox("Delay:", "ssa1_mode", current_parm_val.ToString, 2))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' Uses Or, so either a failed read or an error from the caller's post shows the
            ' warning.
            If (success = False) Or post_error Then
                st.Append("<tr>")
                st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                st.Append("<font color=""#FF0000"">No response from the siren.  Please make sure the siren is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
            ' Flips iTR 0↔1 so the next row group gets the other trclass entry.
            iTR = iTR Xor 1
        ElseIf dv.zwave_MFG_Prod_Type = 531 Then
            DidConfig = True
            st.Append("<tr>")
            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            st.Append("This setting sends an ALARM SET command to the valve, which will tell the valve to send unsolicited alarm status")
            st.Append(" messages to BravoBex.  The alarm messages that can be received by the valve are for power drop/drift, or power")
            st.Append(" restoration.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 1, 0, False, 0))
            st.Append(Global_Utils.FormButton("set_valve_alarm", "Set", "", "", "formbutton", True, -1))
            st.Append("</td>")
            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 3, 0, False, 0))
            st.Append("Click the SET button to the left to send the Alarm Set command.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

            Dim success As Boolean
            If Rube Then
                success = False
            Else
                ' Parameter 0 holds the valve's operating mode. The mode drop-down appears only if
                ' this read succeeds.
                success = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 0, current_parm_val, False)
            End If

            st.Append("<tr>")
            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            st.Append("This setting changes the operating mode of the valve.  In Water Alarm mode, the valve will not automatically re-open")
            st.Append(" even after the condition that caused it to be closed is cleared.  In Water Level mode, the valve will re-open AFTER")
            st.Append(" a pre-configured amount of time (see below if you are in Water Level mode), AFTER it receives a command to close.")
            st.Append("<br>" & vbCrLf)
            st.Append("Water Level mode example: The valve is commanded closed, and is configured to open after 1 hour.  Using a controller")
            st.Append(" or BravoBex, you send a command to open the valve after one hour.  One hour after that (total two hours) the valve will open.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 1, 0, False, 0))
            st.Append(Global_Utils.FormButton("set_valve_mode", "Set", "", "", "formbutton", True, -1))
            st.Append("</td>")
            st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 3, 0, False, 0))

            ' The mode values are 0 for Water Alarm and 255 for Water Level. The selected item is
            ' picked by index rather than by these values.
            Dim values(1) As pair
            values(0).Name = "Water Alarm"
            values(0).Value = "0"
            values(1).Name = "Water Level"
            values(1).Value = "255"

            If success Then
                current_parm_val = CITB(current_parm_val)
                ' Any non-zero result selects index 1 (Water Level), and only 0 selects Water
                ' Alarm.
                st.Append(Global_Utils.FormDropDown("Mode:", "valve_mode", values, values.Length, CInt(IIf(current_parm_val = 0, 0, 1)), False, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            If (success = False) Or post_error Then
                st.Append("<tr>")
                st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                st.Append("<font color=""#FF0000"">No response from the valve.  Please make sure the valve is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            iTR = iTR Xor 1

            ' The time-out controls appear only when the mode read succeeded, Rube is off and the
            ' value equals exactly 255. Other non-zero modes show Water Level in the drop-down but
            ' get no time-out section.
            If Not Rube And success And current_parm_val = 255 Then
                ' Replaces current_parm_val with parameter 1, the time-out, so after this call the
                ' caller sees the time-out rather than the mode.
                success = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
                If Not success Then
                    st.Append("<tr>")
                    st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                    st.Append("<font color=""#FF0000"">No response from the valve.  Please make sure the valve is powered and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                Else
                    st.Append("<tr>")
                    st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                    st.Append("For Water Level mode, please choose the valve time-out option for the valve to return")
                    st.Append(" to an open position after receiving the open command.")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)

                    st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                    st.Append(Global_Utils.FormButton("set_valve_time", "Set", "", "", "formbutton", True, -1))
                    st.Append("</td>")
                    st.Append(Global_Utils.HTML_StartCell(trclass(iTR), 3, 0, False, 0))
                    st.Append("Use the selectors below to choose the Days, Hours, Minutes for the time-out.<br>" & vbCrLf)

                    ' The parameter is read as a number of minutes. For example, 1530 gives 1 day,
                    ' 1 hour and 30 minutes, which selects 1, 1 and 30 in the three drop-downs
                    ' below.
                    Dim tspan As New System.TimeSpan(0, current_parm_val, 0)

                    ' Days run 0–22, with each item's name and value equal to its index. The
                    ' selected index is therefore the day count, capped at 22; 40 days, for
                    ' example, shows as 22.
                    Dim days(22) As pair
                    Dim ii As Integer
                    For ii = 0 To 22
                        days(ii).Name = ii.ToString
                        days(ii).Value = ii.ToString
                    Next ii

                    st.Append(Global_Utils.FormDropDown("", "valve_delay_days", days, days.Length, CInt(IIf(tspan.Days < 23, tspan.Days, 22)), False, False))

                    Dim hours(23) As pair
                    Dim jj As Integer
                    For jj = 0 To 23
                        hours(jj).Name = jj.ToString
                        hours(jj).Value = jj.ToString
                    Next jj
                    ' Hours run 0–23 with matching indexes, so tspan.Hours selects its own entry.
                    st.Append(Global_Utils.FormDropDown("", "valve_delay_hours", hours, hours.Length, CInt(IIf(tspan.Hours < 24, tspan.Hours, 23)), False, False))

                    Dim minutes(59) As pair
                    Dim kk As Integer
                    For kk = 0 To 59
                        minutes(kk).Name = kk.ToString
                        minutes(kk).Value = kk.ToString
                    Next kk
                    ' Minutes run 0–59, and tspan.Minutes is used directly as the index, the same
                    ' way as days and hours.
                    st.Append(Global_Utils.FormDropDown("", "valve_delay_minutes", minutes, minutes.Length, CInt(IIf(tspan.Minutes < 60, tspan.Minutes, 59)), False, False))


                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)

                    ' The toggle happens only when the time-out section was drawn successfully.
                    ' The failure row above leaves iTR unchanged.
                    iTR = iTR Xor 1
                End If
            End If
        End If

    End Sub

#End Region

End Module
