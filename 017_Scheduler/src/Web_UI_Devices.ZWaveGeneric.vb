' Builds HTML table rows for a device configuration web page by appending markup to a
' caller-supplied StringBuilder. One routine writes a fixed reference table of a
' temperature/humidity sensor's configuration parameters, with their ranges and defaults. The
' other renders a generic form for reading and writing any numbered Z-Wave configuration
' parameter. It keeps the last node and parameter in the shared globals gLastGenericNode and
' gLastGenericParmNumber, reads that parameter's current value back from the device, and fills a
' dropdown and a value box from the result. The form uses the fields set_GENERIC, parm_GENERIC and
' value_GENERIC; the caller passes a failed send in through post_error, and the shared row-style
' index iTR is flipped once the form is written.
Imports System.Web
Imports Scheduler.Classes

Partial Module Web_UI_Devices

    ''' <summary>
    ''' Writes static text only and reads no device state, so the numbers shown are documentation
    ''' rather than the sensor's current settings; each data row follows the header's order of
    ''' parameter number, description, value range and unit/default.
    ''' </summary>
    Public Sub ModDevice_ZWave_HomeManageables_ST814_2(ByRef st As Text.StringBuilder)
        st.Append("<tr>" & HTML_StartCell("", 4, 0, False, 0) & vbCrLf)
        st.Append("The Home Manageables temp/humidity sensor will update the temperature and humidity readings")
        st.Append(" when the sensor wakes up according to the wake-up interval.  If you wish to use the Auto Report")
        st.Append(" features instead by setting values for them here, please change your wake-up interval to a much")
        st.Append(" longer period of time or the combination of the wake-up interval and the Auto Reports will most")
        st.Append(" likely result in significantly reduced battery life.<br>" & vbCrLf & vbCrLf)
        st.Append("</td></tr>" & vbCrLf & vbCrLf)
        st.Append("<tr>")
        st.Append(HTML_StartCell("tablecolumn", 1, 0, False, 0) & vbCrLf)
        st.Append("Parameter")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecolumn", 1, 0, False, 0) & vbCrLf)
        st.Append("Description")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecolumn", 1, 0, False, 0) & vbCrLf)
        st.Append("Value Range")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("tablecolumn", 1, 0, False, 0) & vbCrLf)
        st.Append("Unit/Default")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        ' Parameters 1 through 8 follow, one row each, built the same way as the header row so the
        ' four cells line up under the four column titles.
        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("1")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("BASIC SET level - the value that" & " an associated device is set to when the sensor sends a BASIC SET command (Association Group 2).")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("0 to 99, 0 to Disable")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("% Brightness (Dimmer Level) Default=99")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("2")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Temperature Trigger ON Value")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("-20 to 50 or 99, 99 to Clear")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Degrees, Default Setting/Factory=30/99")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("3")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Temperature Trigger OFF Value")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("-20 to 50 or 99, 99 to Clear")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Degrees, Default Setting/Factory=20/99")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("4")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Humidity Trigger ON Value")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("20 to 90 or 99, 99 to Clear")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Percent Humidity, Default Setting/Factory=50/99")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("5")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Humidity Trigger OFF Value")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("20 to 90 or 99, 99 to Clear")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Percent Humidity, Default Setting/Factory=40/99")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("6")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Auto Report Time Interval (Time interval to automatically report temperature and humidity values.)")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("1 to 1439, 0 to Disable")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        ' The upper bound of 1439 minutes is one minute short of a full day (24 × 60 = 1440).
        st.Append("Minutes, Default Setting/Factory=0/0")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("7")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Auto Report Temperature Change (Value of temperature change to cause a temperature report to be sent.)")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("1 to 70 or 0, 0 to Disable")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Degrees, Default Setting/Factory=0/0")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append("<tr>")
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("8")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Auto Report Humidity Change (Value of humidity percent change to cause a humidity report to be sent.)")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("5 to 70 or 0, 0 to Disable")
        st.Append("</td>" & vbCrLf)
        st.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
        st.Append("Percent Humidity, Default Setting/Factory=0/0")
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

    End Sub

    ''' <summary>
    ''' Renders the generic parameter form for one node. When a parameter is remembered it is read
    ''' from the device and the value is written back to the caller through current_parm_val.
    ''' Setting Rube skips the device read, so a selected parameter then shows "ERROR" in the value
    ''' box. For example, with gLastGenericParmNumber = 12 on the same node, parameter 12 is read
    ''' and the dropdown is positioned at entry 13.
    ''' </summary>
    Public Sub ModDevice_ZWave_GENERIC(ByRef dv As Classes.DeviceClass, ByRef st As Text.StringBuilder,
 ByRef current_parm_val As Integer, ByRef post_error As Boolean, Optional ByVal Rube As Boolean = False)
        'Status for a passed failed read by the web_ui code on device page
        Dim read_status As Boolean = True
        ' A change of node resets the remembered parameter to -1, so a parameter number chosen for
        ' one node is never read from another, and the form falls back to "(No Setting)".
        If Not (dv.zwave_nodeid = gLastGenericNode) Then
            gLastGenericNode = dv.zwave_nodeid
            gLastGenericParmNumber = -1
        End If

        ' Triggers a read on the device if they are set
        If (gLastGenericParmNumber >= 0 And gLastGenericParmNumber <= 255) Then
            If Not Rube Then
                ' The Boolean result says whether the read succeeded, and the value itself arrives
                ' through the ByRef current_parm_val.
                read_status = gZwave.Get_Configuration_Value(dv.zwave_nodeid, gLastGenericParmNumber, current_parm_val, False)
            Else
                ' With Rube set, no device read happens and the read is treated as failed.
                read_status = False
            End If
        Else
            read_status = False
        End If

        ' params(256) declares 257 entries, indices 0 to 256. Entry 0 is the "(No Setting)" choice
        ' with value -1, and entry i stands for parameter i - 1, so entry 1 is "0" and entry 256
        ' is "255"; each entry's name and value are the same string.
        Dim params(256) As pair
        params(0).Name = "(No Setting)"
        params(0).Value = "-1"
        Dim i As Integer
        For i = 1 To 256
            params(i).Name = (i - 1).ToString()
            params(i).Value = (i - 1).ToString()
        Next

        st.Append("<tr>")
        ' Every row of this form uses trclass(iTR), and iTR changes only at the end, so the whole
        ' form shares one row class.
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("Use this to program any configuration parameters that BravoBex does not already support for this device.")
        st.Append("<br>Use with caution as setting improper values, or setting improper parameter locations, can cause unexpected behavior in the device.")
        st.Append(HTML_StartFont("#FF0000") & "<br><b>Use at your OWN risk.</b></font>")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_GENERIC", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3, 2, False, 0))
        st.Append("Parameter&nbsp;Number:")
        ' param_number is the dropdown position, not the parameter number: it is offset by one
        ' because of the "(No Setting)" entry, so parameter 0 maps to position 1 and no parameter
        ' maps to 0.
        Dim param_number As Integer = 0
        If (gLastGenericParmNumber >= 0 And gLastGenericParmNumber <= 255) Then
            param_number = gLastGenericParmNumber + 1
        Else
            param_number = 0
        End If
        ' params.Length (257) is passed as the entry count, and param_number as the position to
        ' select.
        st.Append(FormDropDown("", "parm_GENERIC", params, params.Length, param_number, True, False))

        st.Append("    Configuration&nbsp;Value:")
        ' With no parameter selected the value box is left blank. Otherwise it shows the value
        ' read back, or "ERROR" when the read failed or was skipped.
        If param_number = 0 Then
            st.Append(FormTextBox("", "value_GENERIC", "", 6))
        Else
            st.Append(FormTextBox("", "value_GENERIC", IIf(read_status, current_parm_val.ToString, "ERROR"), 6))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        ' The message depends on whether the node reports the WAKE_UP command class; only for such
        ' nodes does it add that a set may be queued until the node wakes.
        If post_error Then
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))

            If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.WAKE_UP) Then
                st.Append("<font color=""#FF0000"">The command failed to be sent, the node might not be awake. If you set the value, the command may be queued and will be sent when the node wakes up.</font>")
            Else
                st.Append("<font color=""#FF0000"">The command failed to be sent, the node might not be awake.</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If 'post_error
        ' XOR with 1 flips the lowest bit of iTR, so the next section written with trclass(iTR)
        ' gets the alternate row class.
        iTR = iTR Xor 1
    End Sub

End Module
