' Builds the HTML control fragment shown for one device on the status page, and the client-side
' scripts that those controls and the page's bulk-operation panels call. GetStatusPage_Control
' picks one control set from the device's type and flag bits: an IR link, a meter or status reset,
' alarm enable, thermostat buttons, or on/off with a dim dropdown. It then adds any custom buttons
' and a named-value dropdown. Each dropdown gets an ID of the form selvalue plus the device ref
' and calls SubmitForm or SubmitFormValue, emitted by GetStatusPage_Scripts, which copy the choice
' into the dimform or dimformvalue forms that must exist on the page. The other emitted scripts
' keep a comma-separated list of checked device refs and show one operation panel at a time.
Imports Scheduler.Classes
Imports System.Text
Imports HS = Scheduler
Imports System
Imports System.Web
Imports System.IO.Directory
Imports System.Math

Partial Module Web_UI_Devices
    ''' <summary>
    ''' Returns the markup for one device's controls. Output comes from three sections in order: one
    ''' branch of the type chain, then custom buttons from HSButtons, then the named-value dropdown
    ''' from dv.values. Each control's form field name (action_on, action_set_temp,
    ''' custom_button=..., selectdim, selectvalue) is what the page handler receives on submit.
    ''' </summary>
    Friend Function GetStatusPage_Control(ByRef dv As DeviceClass) As String
        Dim sb As New System.Text.StringBuilder
        Dim i, x, scriptloopindex As Integer
        Dim theDVPrefs(), sControlString, sScript As String
        sControlString = ""
        sScript = ""

        ' An IR device gets only a Control button, which navigates to irdp with the device ref in
        ' the query string. For ref 42 the target is "irdp?irct_ref=42".
        If dv.dev_type_string = "Infrared Device" Then   'Do this if an IR device so we can go to the control page... no other controls allowed.
            Dim cntlpage As String
            cntlpage = "irdp?irct_ref=" & dv.ref.ToString
            sb.Append("" & vbCrLf)
            sb.Append("<input type=""button"" class=""formstatusbuttonvariable"" value=""Control"" onClick=""location.href='" & cntlpage & "'"" onmouseover=""this.className='formstatusbuttonvariable';"" onmouseout=""this.className='formstatusbuttonvariable';"">")

        ElseIf DeviceIsIO(dv.hc) And dv.iotype = 4 Then
        ElseIf dv.misc And Enums.DeviceMisc.AccumMeterRes And dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.METER) Then
            ' Every branch that renders controls writes the ref_page hidden field. The
            ' custom-button and value-dropdown sections below write it again, so the fragment can
            ' carry it more than once.
            sb.Append(AddHidden("ref_page", "stif") & vbCrLf)
            Call SetDevString(dv.hc, dv.dc, "Reset Accumulated Meter Values", False)
            ' The Reset button is only shown when the device has no named values. Otherwise the
            ' value dropdown at the end of this function supplies the control.
            If dv.values = "" Then
                sb.Append(AddHidden("control_device", dv.ref.ToString) & vbCrLf)
                sb.Append(FormButton("action_on", "Reset", "Reset " & dv.Name & " accumulated values", "", "formstatusbuttonvariable", True, -1) & vbCrLf)
            End If
        ElseIf dv.misc And Enums.DeviceMisc.Non_Dimmable And dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.APPLICATION_STATUS Then
            sb.Append(AddHidden("ref_page", "stif") & vbCrLf)
            Dim sAppStatus As String = Global_Utils.GetDeviceString(dv.hc, dv.dc)
            ' As with the meter branch, a device with named values gets the dropdown below instead
            ' of the Reset button.
            If dv.values = "" Then
                sb.Append(AddHidden("control_device", dv.ref.ToString) & vbCrLf)
                sb.Append(FormButton("action_on", "Reset", "Reset " & dv.Name & " Application Status", "", "formstatusbuttonvariable", True, -1) & vbCrLf)
            End If
        ElseIf dv.misc And Enums.DeviceMisc.Non_Dimmable And dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.ALARM And dv.ZWave_CommandClass_Version > 1 Then
            sb.Append(AddHidden("ref_page", "stif") & vbCrLf)
            Dim sAlarmStatus As String = Global_Utils.GetDeviceString(dv.hc, dv.dc)
            ' Enable and Disable share the control_device hidden field and differ only in the
            ' submitted button name, action_on or action_off.
            If dv.values = "" Then
                sb.Append(AddHidden("control_device", dv.ref.ToString) & vbCrLf)
                sb.Append(FormButton("action_on", "Enable Alarms", "Enable Alarms " & dv.Name, "", "formstatusbuttonvariable", True, -1) & vbCrLf)
                sb.Append(FormButton("action_off", "Disable Alarms", "Disable Alarms " & dv.Name, "", "formstatusbuttonvariable", True, -1) & vbCrLf)
            End If
        Else
            sb.Append(AddHidden("ref_page", "stif") & vbCrLf)
            ' Both bit tests are explicit here. A device flagged as a thermostat gets thermostat
            ' controls only if it does not also carry the AccumMeterRes flag.
            If (dv.misc And Enums.DeviceMisc.Thermostat) = Enums.DeviceMisc.Thermostat And (dv.misc And Enums.DeviceMisc.AccumMeterRes) = 0 Then 'Thermostat specific controls
                sb.Append(AddHidden("control_device", dv.ref.ToString) & vbCrLf)
                ' The setpoint buttons submit together with this temp_value box, so the number
                ' typed there is the setpoint to apply.
                sb.Append(FormTextBox("", "temp_value", "", 4) & vbCrLf)
                ' Devices with a separate cool setpoint get distinct heat and cool buttons. Other
                ' thermostats get a single Set button that posts the same action_set_temp name as
                ' Set Heat.
                If dv.supports_cool_setpoint Then
                    sb.Append(FormButton("action_set_temp", "Set Heat", "Set Heat Setpoint", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                    sb.Append(FormButton("action_set_temp_cool", "Set Cool", "Set Cool Setpoint", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                Else
                    sb.Append(FormButton("action_set_temp", "Set", "Set Setpoint", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                End If
                sb.Append("<br>" & vbCrLf)
                ' Mode and fan buttons carry no value; the action name alone tells the handler
                ' which mode to select.
                sb.Append(FormButton("action_heat", "Heat", "Change mode to Heat", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                sb.Append(FormButton("action_cool", "Cool", "Change mode to Cool", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                sb.Append(FormButton("action_auto", "Auto", "Change mode to Auto", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                sb.Append(FormButton("action_aux", "Aux", "Change mode to Auxilliary or Emergency", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                sb.Append(FormButton("action_mode_off", "Off", "Change mode to Off", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                sb.Append("<br>" & vbCrLf)
                sb.Append(FormButton("action_fanon", "Fan On", "Turn on the Fan", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                sb.Append(FormButton("action_fanauto", "Fan Auto", "Set the fan mode to Auto", "", "formstatusbuttonfixed", True, -1) & vbCrLf)
            ElseIf (dv.misc And Enums.DeviceMisc.Status_Only) = 0 Then
                ' Status-only devices fall through with no controls, and devices with named values
                ' use the dropdown below when it is shown (SortByValue).
                If dv.values = "" OrElse (dv.misc And Enums.DeviceMisc.SortByValue) = 0 Then
                    sb.Append(AddHidden("control_device", dv.ref.ToString) & vbCrLf)
                    sb.Append(FormButton("action_on", "On", "Turn on " & dv.Name, "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                    sb.Append(FormButton("action_off", "Off", "Turn off " & dv.Name, "", "formstatusbuttonfixed", True, -1) & vbCrLf)
                    ' The dim dropdown's ID, selvalue plus the ref, is what SubmitForm looks up.
                    ' Its name selectdim matches the field that script fills in dimform.
                    If dv.can_dim Then
                        sb.Append("<select class=""formdropdown"" name=""selectdim"" ID=""selvalue" & dv.ref.ToString & """ SIZE=""1"" onchange=""SubmitForm('" & dv.ref.ToString & "');"">" & vbCrLf)

                        Dim dimval, remval, dimincrease As Integer
                        ' The current level is rounded to the nearest multiple of 10 so one of the
                        ' 0..100 options can be preselected. For 47: remainder 7, 47-7=40, 7>=5 so
                        ' 50. For 44: 40. For 96: 100.
                        dimval = GetDeviceValue(dv.hc, dv.dc)
                        remval = dimval Mod 10
                        dimval = dimval - remval
                        If remval >= 5 Then
                            dimval = dimval + 10
                        End If
                        ' Eleven options, 0 through 100 in steps of 10. A rounded level outside
                        ' that range leaves no option marked selected.
                        For scriptloopindex = 0 To 100 Step 10
                            If dimval = scriptloopindex Then
                                sb.Append("<option selected value=""" & scriptloopindex.ToString & """>" & scriptloopindex.ToString & "%</option>" & vbCrLf)
                            Else
                                sb.Append("<option value=""" & scriptloopindex.ToString & """>" & scriptloopindex.ToString & "%</option>" & vbCrLf)
                            End If
                        Next scriptloopindex
                        sb.Append("</select>" & vbCrLf)
                    End If
                End If
            End If
        End If

        ' HSButtons holds custom buttons separated by Chr(1). Each entry is split on Chr(2),
        ' taking field 1 as the internal button name and field 2 as the display text.
        If dv.HSButtons <> "" Then
            Dim buttons() As String
            Dim buttname, dispname As String
            Dim i1, i2 As Integer
            Dim blockbutt, hasbreak As Boolean
            blockbutt = False
            hasbreak = True
            ' Empty entries, such as one left by a trailing Chr(1), are skipped by the check
            ' inside the loop.
            buttons = Split(dv.HSButtons, Chr(1))
            sb.Append(AddHidden("ref_page", "stif") & vbCrLf)
            sb.Append("" & vbCrLf)
            hasbreak = True
            For i = 0 To UBound(buttons)
                If buttons(i).ToString <> "" Then
                    buttname = MidString(buttons(i), 1, Chr(2))
                    dispname = MidString(buttons(i), 2, Chr(2))
                    ' A Chr(4) anywhere in the display text marks that a line break follows the
                    ' button. The marker is removed before the text is used.
                    If InStr(dispname, Chr(4)) > 0 Then
                        dispname = Replace(dispname, Chr(4), "")
                        blockbutt = True
                    Else
                        blockbutt = False
                    End If
                    ' Any tag markup taken from the display text is written ahead of the button.
                    ' StripHTML then leaves plain text for the button label and tooltip.
                    sb.Append(ExtractTag(dispname))
                    dispname = HS.StripHTML(dispname, False)

                    ' The field name packs the URL-encoded internal name and the device ref,
                    ' joined by "__". A button named "Open Gate" on device 12 posts
                    ' "custom_button=Open+Gate__12", so the handler can recover both parts.
                    sb.Append(FormButton("custom_button=" & HttpUtility.UrlEncode(buttname, System.Text.Encoding.UTF8) & "__" & dv.ref.ToString, dispname, dispname, "", "formstatusbuttonvariable", True, -1) & vbCrLf)

                    If blockbutt Then sb.Append("<br>" & vbCrLf)
                End If
            Next i
        End If
        'show status....
        If dv.values <> "" And (dv.misc And Enums.DeviceMisc.Status_Only) = 0 Then
            ' Runs whenever a device that is not status-only has named values.
            Dim s, svalue, hvalue, lvalue As String
            Dim sRangeMult As Boolean = False

            Dim iCurrentVal, iHVal, iLVal As Integer
            'dropdown box for user selection of other value
            theDVPrefs = Split(dv.values, Chr(1))
            sb.Append(AddHidden("ref_page", "stif") & vbCrLf)
            sb.Append(AddHidden("control_device", dv.ref.ToString) & vbCrLf)
            sb.Append("<select class=""formdropdown"" style=""width:100%"" ID=""selvalue" & dv.ref.ToString & """ name=""selectvalue"" SIZE=""1"" onchange=""SubmitFormValue('" & dv.ref.ToString & "');"">" & vbCrLf)
            ' When no entry matches the current value, the leading blank option stays shown.
            ' Choosing any real entry then changes the selection and fires onchange.
            sb.Append("<option value=""""></option>" & vbCrLf)
            ' Read once before the loop and compared against every entry to decide which option is
            ' preselected.
            iCurrentVal = GetDeviceValue(dv.hc, dv.dc)

            For x = 0 To UBound(theDVPrefs)
                svalue = MidString(theDVPrefs(x), 1, Chr(2))
                lvalue = MidString(theDVPrefs(x), 2, Chr(2))
                ' Reset per entry, because iLVal and iHVal keep the previous entry's numbers when
                ' this entry has no "...". The flag keeps those stale numbers from being used.
                sRangeMult = False
                If InStr(lvalue, "...") > 0 Then
                    ' For "10...20" the text before "..." gives iLVal 10 and the text after it
                    ' gives iHVal 20. A range only counts when the high end is greater than the
                    ' low end; otherwise the entry falls to the single-value path.
                    iLVal = Val(Trim(Left(lvalue, InStr(lvalue, "...") - 1)))
                    iHVal = Val(Trim(Mid(lvalue, InStr(lvalue, "...") + 3)))
                    If iHVal > iLVal Then sRangeMult = True Else sRangeMult = False
                End If
                ' Labels starting with "~" are left out of the dropdown. So is a label reading
                ' "any value" in any letter case.
                If Mid(svalue, 1, 1) <> "~" Then
                    If svalue.ToLower <> "any value" Then
                        If sRangeMult Then
                            ' A matching range posts the current value itself, so resubmitting
                            ' keeps the level unchanged. Otherwise it posts the low end. For range
                            ' 10...20: current 15 gives a selected option with value 15, and
                            ' current 30 gives value 10.
                            If iCurrentVal >= iLVal And iCurrentVal <= iHVal Then
                                sb.Append("<option selected value=""" & iCurrentVal.ToString & """>" & HttpUtility.HtmlEncode(svalue) & "</option>" & vbCrLf)
                            Else
                                sb.Append("<option value=""" & iLVal.ToString & """>" & HttpUtility.HtmlEncode(svalue) & "</option>" & vbCrLf)
                            End If
                        Else
                            ' Val reads the leading number of the value text, and Val returns 0
                            ' when there is no leading number. Such an entry is therefore
                            ' preselected when the current value is 0.
                            If Val(lvalue) = iCurrentVal Then
                                sb.Append("<option selected value=""" & HttpUtility.HtmlAttributeEncode(lvalue) & """>" & HttpUtility.HtmlEncode(svalue) & "</option>" & vbCrLf)
                            Else
                                sb.Append("<option value=""" & HttpUtility.HtmlAttributeEncode(lvalue) & """>" & HttpUtility.HtmlEncode(svalue) & "</option>" & vbCrLf)
                            End If
                        End If
                    End If
                End If
            Next x
            sb.Append("</select>" & vbCrLf)
        End If
        ' ToString has already produced the result string, so clearing the builder afterwards
        ' leaves the returned text intact.
        GetStatusPage_Control = sb.ToString
        sb.Clear()
    End Function
    ''' <summary>
    ''' Appends the page's shared JavaScript to the caller's builder. The caller must write this
    ''' once on a page that also contains the forms these scripts name: dimform, dimformvalue,
    ''' statform, dvopdvref, chkAllForm, the per-device chkOPForm forms and the opaction panels.
    ''' </summary>
    Private Sub GetStatusPage_Scripts(ByRef st As StringBuilder)
        st.Append("<SCRIPT>" & vbCrLf)
        ' Called by a dim dropdown's onchange with the device ref. It copies the chosen level and
        ' ref into hidden fields of dimform and submits that form, not the form holding the
        ' dropdown.
        st.Append("function SubmitForm(button) {" & vbCrLf)
        st.Append("var dropval=""selvalue""+button;" & vbCrLf)
        st.Append("document.dimform.selectdim.value=document.getElementById(dropval).value;" & vbCrLf)
        st.Append("document.dimform.control_device.value = button;" & vbCrLf)
        ' The bookmark is "bm" plus the ref, for example "bm12" for device 12. This lets the page
        ' return to that device's row after the post.
        st.Append("document.dimform.bookmark.value = ""bm""+button;" & vbCrLf)
        st.Append("document.dimform.IFrameRef.value = button;" & vbCrLf)
        st.Append("document.dimform.submit();" & vbCrLf)
        st.Append("}" & vbCrLf)
        ' Same flow as SubmitForm, but for the named-value dropdown. It fills selectvalue and the
        ' other hidden fields of dimformvalue.
        st.Append("function SubmitFormValue(button) {" & vbCrLf)
        st.Append("var dropval=""selvalue""+button;" & vbCrLf)
        st.Append("document.dimformvalue.selectvalue.value=document.getElementById(dropval).value;" & vbCrLf)
        st.Append("document.dimformvalue.control_device.value = button;" & vbCrLf)
        st.Append("document.dimformvalue.bookmark.value = ""bm""+button;" & vbCrLf)
        st.Append("document.dimformvalue.IFrameRef.value = button;" & vbCrLf)
        st.Append("document.dimformvalue.submit();" & vbCrLf)
        st.Append("}" & vbCrLf)
        st.Append("</SCRIPT>" & vbCrLf)
        st.Append("<script>" & vbCrLf)
        ' Runs when a per-device checkbox changes. Checking appends the box's ref to
        ' statform.devoplinklist, and dvopdvref.dvRef gets only the most recently checked ref.
        st.Append("function buildList(strItem)" & vbCrLf)
        st.Append("{" & vbCrLf)
        st.Append("    intCheck = strItem.checked;" & vbCrLf)
        st.Append("    if (intCheck) {" & vbCrLf)
        st.Append("        strAddValue = strItem.value;" & vbCrLf)
        st.Append("        strValue = document.statform.devoplinklist.value;" & vbCrLf)
        ' An empty list takes the ref alone, so the stored list never starts with a comma. Adding
        ' 7 to "3,12" gives "3,12,7".
        st.Append("        if (strValue.length == 0) {" & vbCrLf)
        st.Append("	        document.statform.devoplinklist.value=strAddValue;" & vbCrLf)
        st.Append("	        document.dvopdvref.dvRef.value=strAddValue;" & vbCrLf)
        st.Append("        } else {" & vbCrLf)
        st.Append("	        document.statform.devoplinklist.value=strValue + ',' + strAddValue;" & vbCrLf)
        st.Append("	        document.dvopdvref.dvRef.value=strAddValue;" & vbCrLf)
        st.Append("        }" & vbCrLf)
        st.Append("    } else {" & vbCrLf)
        ' Unchecking removes the first list entry equal to the ref, together with its comma.
        ' For example, removing "12" from "3,12,7" leaves "3,7".
        st.Append("        strRemValue = strItem.value;" & vbCrLf)
        st.Append("        intRemLen = strRemValue.length" & vbCrLf)
        st.Append("        strValue = document.statform.devoplinklist.value;" & vbCrLf)
        st.Append("        arrList = strValue.split(',');" & vbCrLf)
        st.Append("        for (intLoc1 = 0; intLoc1 < arrList.length; intLoc1++) {" & vbCrLf)
        st.Append("	        if (arrList[intLoc1] == strRemValue) { arrList.splice(intLoc1,1); break; }" & vbCrLf)
        st.Append("        }" & vbCrLf)
        st.Append("        strNewValue = arrList.join(',');" & vbCrLf)
        st.Append("        document.statform.devoplinklist.value = strNewValue" & vbCrLf)
        st.Append("    }" & vbCrLf)
        st.Append("}" & vbCrLf)
        st.Append("</script>" & vbCrLf)
        st.Append("<script>" & vbCrLf)
        ' Hides all eight operation panels.
        st.Append("function closespans()" & vbCrLf)
        st.Append("{" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("}" & vbCrLf)
        st.Append("</script>" & vbCrLf)
        st.Append("<script>" & vbCrLf)
        ' Shows only the panel for the chosen operation and hides the other seven. Except for
        ' DVREF and the blank mode, it first copies the given device list into that panel's form.
        ' A single-space mode hides every panel.
        st.Append("function selOpBox(opMode, devlist)" & vbCrLf)
        st.Append("{" & vbCrLf)
        st.Append("if(opMode=='MOVE') {" & vbCrLf)
        st.Append("    document.dvopmove.devoplinklist.value = devlist;" & vbCrLf)
        st.Append("	opactionmove.style.display='';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        st.Append("if(opMode=='MOVE2') {" & vbCrLf)
        st.Append("    document.dvopmove2.devoplinklist.value = devlist;" & vbCrLf)
        st.Append("	opactionmove2.style.display='';" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        st.Append("if(opMode=='HIDE') {" & vbCrLf)
        st.Append("	document.dvophide.devoplinklist.value = devlist;" & vbCrLf)
        st.Append("	opactionhide.style.display='';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        st.Append("if(opMode=='UNHIDE') {" & vbCrLf)
        st.Append("	document.dvopunhide.devoplinklist.value = devlist;" & vbCrLf)
        st.Append("	opactionunhide.style.display='';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        st.Append("if(opMode=='COPY') {" & vbCrLf)
        st.Append("	document.dvopcopy.devoplinklist.value = devlist;" & vbCrLf)
        st.Append("	opactioncopy.style.display='';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        st.Append("if(opMode=='EXPORT') {" & vbCrLf)
        st.Append("	document.dvopexport.devoplinklist.value = devlist;" & vbCrLf)
        st.Append("	opactionexport.style.display='';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        ' The DVREF panel copies no list; its form instead takes the ref set by buildList in
        ' dvopdvref.dvRef.
        st.Append("if(opMode=='DVREF') {" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        st.Append("if(opMode=='DELETE') {" & vbCrLf)
        st.Append("	document.dvopdelete.devoplinklist.value = devlist;" & vbCrLf)
        st.Append("	opactiondelete.style.display='';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        st.Append("if(opMode==' ') {" & vbCrLf)
        st.Append("	opactiondelete.style.display='none';" & vbCrLf)
        st.Append("	opactionmove2.style.display='none';" & vbCrLf)
        st.Append("	opactionmove.style.display='none';" & vbCrLf)
        st.Append("	opactionhide.style.display='none';" & vbCrLf)
        st.Append("	opactionunhide.style.display='none';" & vbCrLf)
        st.Append("	opactioncopy.style.display='none';" & vbCrLf)
        st.Append("	opactiondvref.style.display='none';" & vbCrLf)
        st.Append("	opactionexport.style.display='none';" & vbCrLf)
        st.Append("	}" & vbCrLf)
        st.Append("}" & vbCrLf)
        st.Append("</script>" & vbCrLf)
        st.Append("<script>" & vbCrLf)
        ' Sets or clears every device checkbox to match the chkALL box. The refs come from
        ' statform.fulldevlist, a comma-separated list of all devices on the page.
        st.Append("function checkemall()" & vbCrLf)
        st.Append("{" & vbCrLf)
        st.Append("    var bCheckAll;" & vbCrLf)
        st.Append("    bCheckAll = document.chkAllForm.chkALL.checked;" & vbCrLf)
        st.Append("    var strFull;" & vbCrLf)
        st.Append("    strFull = document.statform.fulldevlist.value;" & vbCrLf)
        st.Append("    var strEval;" & vbCrLf)
        st.Append("    strArr = strFull.split(',');" & vbCrLf)
        st.Append("   	if(!strArr)" & vbCrLf)
        st.Append("         return;" & vbCrLf)
        st.Append("    for(var i = 0; i < strArr.length; i++)" & vbCrLf)
        st.Append("    {" & vbCrLf)
        ' Builds the checkbox path from the ref; for ref 7 this is document.chkOPForm7.chkOP7.
        ' Each device must therefore have a form and checkbox named that way.
        st.Append("        strEval = 'document.chkOPForm' + strArr[i] + '.chkOP' + strArr[i] + '.checked = bCheckAll;';" & vbCrLf)
        st.Append("        eval(strEval);" & vbCrLf)
        st.Append("        strEval = 'buildList(document.chkOPForm' + strArr[i] + '.chkOP' + strArr[i] + ');';" & vbCrLf)
        ' When checking, each ref is passed to buildList and appended to devoplinklist. When
        ' unchecking, the whole list is emptied on every pass instead of removing refs one by one.
        st.Append("        if(bCheckAll)" & vbCrLf)
        st.Append("            eval(strEval);" & vbCrLf)
        st.Append("        else" & vbCrLf)
        st.Append("            document.statform.devoplinklist.value = '';" & vbCrLf)
        st.Append("    }" & vbCrLf)
        st.Append("}" & vbCrLf)
        st.Append("</script>" & vbCrLf)
    End Sub

End Module
