' Builds HTML forms for editing event actions: a grid of IR buttons for one device, and the input
' controls for a plugin action. ModActionPlugin gets every plugin action as one string, picks the
' action whose name matches, then writes its header through ModActionPlugin_ControlHeader and one
' control per line through ModActionPlugin_ProcessControl. Control characters split the strings:
' Chr(1) between actions, Chr(13) between control lines, Chr(9) between fields, and Chr(2),
' Chr(3), Chr(4) and Chr(5) inside names, lists and pairs. ProcessControl gets the current values,
' their index, the StringBuilder and the same-row flag ByRef, so it must be called once per
' control line, in order. GetActionSetName pulls an action set name out of an action string, or
' from the plugin's own action sets.
Option Strict Off
Option Explicit On

Imports System.Text

Partial Module Web_UI_Events

#Region "UI Web Process Actions"

    ''' <summary>
    ''' Returns a full HTML page with one form of IR buttons for a device. The device is found by
    ''' the "irct_ref" request pair, or else by location and name. Each button is named "index="
    ''' plus the item's 1-based position in CustomStatus.ItemStatus.
    ''' </summary>
    Friend Function ModActionIRControl(ByRef state As StateObject) As String

        Dim strbTemp As New System.Text.StringBuilder
        Dim device_ref As Classes.DeviceClass = Nothing
        Dim i As Short, j As Short, col As Short, row As Short, counter As Short
        Dim html As String
        Dim cols As Short, ct As Short
        Dim ref_location As String = ""
        Dim ref_name As String = ""
        Dim ref As String = ""

        ' A failed device lookup raises no exception here. It only sets Err.Number, which the
        ' check below reads.
        On Error Resume Next

        strbTemp.Append("<html>" & vbCrLf)
        strbTemp.Append("<head>" & vbCrLf)

        'Write Stylesheet
        strbTemp.Append(AppendStyleSheets(state.UserName))

        strbTemp.Append("</head>" & vbCrLf)

        ' The loop does not stop at a match, so when a name appears more than once its last value
        ' is the one kept.
        If state.lPairs > 0 Then
            For i = 0 To (state.lPairs - 1)
                If state.tPair(i).Name = "irct_ref" Then
                    ref = state.tPair(i).Value
                End If
                If state.tPair(i).Name = "irct_location" Then
                    ref_location = state.tPair(i).Value
                End If
                If state.tPair(i).Name = "irct_name" Then
                    ref_name = state.tPair(i).Value
                End If
            Next
        End If

        ' A non-empty ref is looked up under the key "K" plus the ref. Otherwise location and
        ' name, joined by one space, go to GetDeviceRef.
        If ref.Length > 0 Then
            device_ref = DeviceListSL.Item("K" & ref)
        Else
            device_ref = GetDeviceRef(ref_location & " " & ref_name)
        End If

        ' On any earlier error, or when no device is found, the method returns at once. The result
        ' is the head written so far plus the message, with no form and no footer.
        If Err.Number <> 0 Or device_ref Is Nothing Then
            strbTemp.Append("Error finding device, try refreshing your status page")
            ModActionIRControl = strbTemp.ToString()
            Exit Function
        Else
            strbTemp.Append("<b><h3>" & DeviceName(device_ref) & "</h3>")
            strbTemp.Append("<hr noshade>")
        End If
        strbTemp.Append(HTML_StartForm(""))
        ' The device ref travels as a hidden field, and ref_page posts back a URL that reopens
        ' this same device.
        strbTemp.Append(AddHidden("irctref", Trim(Str(device_ref.ref))))

        strbTemp.Append(AddHidden("ref_page", "irct?irct_ref=" & device_ref.ref.ToString))

        strbTemp.Append(HTML_StartTable(0, 0, 0))

        'determine the MAX number of columns for any row
        cols = 1

        ' cols is the highest ir_column among the items, and never less than 1. Every grid row
        ' gets that many cells.
        Dim myItem As ItemStatus
        For Each myItem In device_ref.CustomStatus.ItemStatus
            If myItem.ir_column > cols Then cols = myItem.ir_column
        Next

        'first fill out the header table display
        counter = 1
        ' j is the 1-based position of each item in the list and supplies the button name. counter
        ' starts at 1 and goes up by one for each button placed, so the row loop can tell when
        ' every item has been drawn.
        j = 1

        strbTemp.Append("<tr>")
        For Each myItem In device_ref.CustomStatus.ItemStatus
            ' Items with row 0 or column 0 have no place in the grid. They all go in a first
            ' header row, in list order.
            If (myItem.ir_row = 0) Or (myItem.ir_column = 0) Then
                strbTemp.Append(HTML_StartCell("irbuttoncell", 1, 0, False, 0))
                strbTemp.Append(FormIRButton("index=" & Trim(Str(j)), myItem.label))
                strbTemp.Append("</td>")
                counter += 1
            End If
            j += 1
        Next
        strbTemp.Append("</tr>" & vbCrLf)

        ' Each pass writes one row. Each cell scans the whole item list for items whose ir_row and
        ' ir_column match. The loop ends once counter passes the item count. Example: with 3
        ' items, one in the header and two at row 1 and row 2, counter goes 2, 3, 4, and the loop
        ' stops after row 2.
        row = 1
        Do
            strbTemp.Append("<tr>")
            ct = 1
            For col = 1 To cols
                strbTemp.Append(HTML_StartCell("irbuttoncell", 1, 0, False, 0))
                j = 1
                For Each myItem In device_ref.CustomStatus.ItemStatus
                    ' ct runs with col and is reset to 1 for each row. When two items share one
                    ' cell, both are written into it and both are counted.
                    If myItem.ir_row = row And myItem.ir_column = ct Then
                        If myItem.image <> "" Then
                            ' An item with an image becomes an image input. Its name carries the
                            ' same "index=" value that a text button would use.
                            strbTemp.Append("<input type=""image"" border=""0"" name=""index=" & Trim(Str(j)) & """  src=""" & myItem.image & """>")
                        Else
                            strbTemp.Append(FormIRButton("index=" & Trim(Str(j)), myItem.label))
                        End If
                        counter += 1
                    End If
                    j += 1
                Next
                strbTemp.Append("</td>")
                ct += 1
            Next
            strbTemp.Append("</tr>" & vbCrLf)
            row += 1
            If counter > device_ref.CustomStatus.ItemStatus.Count Then Exit Do
        Loop

        strbTemp.Append("</table>" & vbCrLf)
        strbTemp.Append("</form>" & vbCrLf)
        strbTemp.Append(PageFooter(False))
        ModActionIRControl = strbTemp.ToString()

    End Function

    ''' <summary>
    ''' When actionstr holds Chr(4), the result is Chr(4) plus the trimmed text after the first
    ''' Chr(4) in the first Chr(9) field. Example: "P" &amp; Chr(4) &amp; " Set A" &amp; Chr(9)
    ''' &amp; "x" gives Chr(4) &amp; "Set A". Otherwise the name is the first Chr(9) field from the
    ''' plugin's action sets. The result is "" when there is no plugin name.
    ''' </summary>
    Friend Function GetActionSetName(ByRef actionstr As String, Optional ByVal plugin_name As String = "") As String
        Dim tmp() As String
        Dim tmp2() As String
        Dim actionset As String
        If actionstr Is Nothing Then Return ""
        ' This test comes before the next one, so a blank actionstr with a Nothing plugin_name
        ' returns before plugin_name.Trim is reached.
        If actionstr.Trim = "" And plugin_name Is Nothing Then Return ""
        If actionstr.Trim = "" AndAlso plugin_name.Trim = "" Then Return ""
        If InStr(actionstr, Chr(4)) <> 0 Then
            tmp = Split(actionstr, Chr(9))
            tmp2 = Split(tmp(0), Chr(4))
            If tmp2(1) Is Nothing Then tmp2(1) = ""
            Return Chr(4) & tmp2(1).Trim
        Else
            If plugin_name IsNot Nothing AndAlso plugin_name.Trim <> "" Then
                actionset = gHSPI.GetPluginActions(plugin_name)
                tmp = Split(actionset, Chr(9))
                If tmp(0) Is Nothing Then tmp(0) = ""
                Return tmp(0).Trim
            Else
                Return ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the table rows for the plugin action that matches the event's stored actions or
    ''' new_action_name. The result is "" when the plugin reports no actions.
    ''' </summary>
    Public Function ModActionPlugin(ByVal event_pi_actions As String, ByVal new_action_name As String) As String

        Dim ptparams As Integer
        Dim slParams() As String
        Dim slSplit() As String
        Dim strbTemp As New StringBuilder
        Dim plugin_name As String
        Dim plugin_actions As String
        Dim slAllParms() As String
        Dim sCur() As String
        Dim slEvents() As String
        Dim i As Integer, l As Integer
        Dim action_name As String = ""
        Dim action_param As String = ""
        Dim action_optional_param As String = ""
        Dim bNNLPrev As Boolean
        Dim plugin_action_name As String = ""
        Dim plugin_control_param As Integer
        Dim bDoneThis As Boolean
        Dim bDoIt As Boolean
        Dim events() As String
        Dim all_plugin_actions() As String
        Dim bParmSet As Boolean

        On Error Resume Next

        plugin_action_name = ""
        action_name = ""
        ReDim sCur(0)
        plugin_name = ""

        plugin_actions = gHSPI.GetAllActions(event_pi_actions)
        If plugin_actions.Trim = "" Then Return "" 'no actions to process

        'If the event action was sent, add it to the array for a match list
        If event_pi_actions Is Nothing Then event_pi_actions = ""
        ' Chr(3) splits the stored actions. If any field after the first is non-blank, all fields
        ' are kept as names to match. If not, only the trimmed first field is kept. Example: "X" &
        ' Chr(3) & " " leaves events = {"X"}.
        If event_pi_actions.Contains(Chr(3)) Then
            bDoIt = False
            events = Split(event_pi_actions, Chr(3))
            bDoIt = False
            For l = 1 To UBound(events)
                If events(l) Is Nothing Then events(l) = ""
                If events(l).Trim <> "" Then
                    bDoIt = True
                End If
            Next

            If bDoIt Then
                'Just have action names to match
            Else
                'Have some control pairs, set the action to match
                event_pi_actions = events(0).Trim
                ReDim Preserve events(0)
            End If
        Else
            ReDim events(0)
            events(0) = event_pi_actions.Trim
        End If

        ' The plugin name is the first Chr(2) field of events(0), cut again at Chr(4) when one is
        ' present.
        plugin_name = MidString(events(0), 1, Chr(2))
        If plugin_name.Contains(Chr(4)) Then
            plugin_name = MidString(plugin_name, 1, Chr(4))
        End If


        ' ptparams is passed to ProcessControl as pivalues_index. There, control names use
        ' pivalues_index - 2, so at this start value the first control is named "param=0".
        ptparams = 2

        ' Blank entries, and entries with no Chr(9), are skipped, because field 1 of the first
        ' line holds the action name compared below.
        all_plugin_actions = Split(plugin_actions, Chr(1))
        For i = 0 To UBound(all_plugin_actions)
            If all_plugin_actions(i) Is Nothing Then all_plugin_actions(i) = ""
            If all_plugin_actions(i).Trim = "" Then
                'next one
            Else
                If InStr(all_plugin_actions(i), Chr(9)) = 0 Then 'if this doesn't checks with a 0x9 then its an invalid entry, skip it
                    'next one
                Else
                    slSplit = Split(all_plugin_actions(i), Chr(13)) 'need to convert to comma delimited
                    slEvents = Split(slSplit(0), Chr(9))

                    'If the action_name was passed in via call from web page configuration
                    If (new_action_name <> "") And events(0).Trim = "" Then
                        plugin_action_name = new_action_name
                        'Check for Chr(4) in first line of action set name and extract out the name
                        If plugin_action_name.Contains(Chr(4)) Then
                            Dim temp() As String
                            Dim tmp2() As String
                            temp = Split(plugin_action_name, Chr(2))
                            tmp2 = Split(temp(0), Chr(4))
                            plugin_action_name = tmp2(1)
                        End If
                    Else
                        'Determine actionset desired. If Chr(4) is found, extract name from actions
                        If InStr(events(0), Chr(4)) <> 0 Then
                            Dim temp() As String
                            Dim tmp2() As String
                            temp = Split(events(0), Chr(2))
                            tmp2 = Split(temp(0), Chr(4))
                            plugin_action_name = tmp2(1)
                        Else
                            Dim actionset As String
                            Dim temp() As String
                            actionset = gHSPI.GetPluginActions(plugin_name)
                            temp = Split(actionset, Chr(9))
                            plugin_action_name = temp(0)
                        End If
                    End If

                    bParmSet = False
                    ' A Chr(4) in field 0 of the action's first line sets bParmSet, which is
                    ' passed to the header. Field 0 is then cut back to the part before that
                    ' Chr(4).
                    If slEvents(0).Contains(Chr(4)) Then
                        slEvents(0) = MidString(slEvents(0), 1, Chr(4))
                        bParmSet = True
                    End If

                    If slEvents(1).ToLower = plugin_action_name.ToLower Then
                        slAllParms = Split(all_plugin_actions(i), Chr(13)) 'need to convert to comma delimited
                        'divide all our parameter pairs into the first part of the split array
                        slParams = Split(slAllParms(0), Chr(9))

                        ModActionPlugin_ControlHeader(slParams, action_param, action_optional_param, plugin_control_param, bParmSet, sCur, bDoneThis, events, plugin_name, action_name, strbTemp, ptparams)

                        For l = 0 To UBound(slAllParms)
                            slParams = Split(slAllParms(l), Chr(9))
                            ModActionPlugin_ProcessControl(slParams, sCur, ptparams, strbTemp, bNNLPrev)
                        Next
                    End If
                End If
            End If
        Next

        Return strbTemp.ToString()

    End Function

    ''' <summary>
    ''' Writes one control from a Chr(9)-split line. Field 2 is the control type, field 3 the
    ''' attributes, field 4 the caption, and fields 5 onward the options or the default.
    ''' pivalues(pivalues_index) holds this control's current value. The index and bNNLPrev carry
    ''' over to the next call.
    ''' </summary>
    Friend Sub ModActionPlugin_ProcessControl(ByRef all_plugin_action_control_parameters() As String, ByRef pivalues() As String, ByRef pivalues_index As Integer, ByRef st As StringBuilder, ByRef bNNLPrev As Boolean)

        Dim ctrlAttributes As Integer
        Dim l As Integer, l_orig As Integer, m As Integer
        Dim found As Boolean
        Dim current_pi_plugin_control_parameter As Integer
        Dim ary() As pair
        Dim cParams As CONTROL_PARMS

        On Error Resume Next

        ' An attribute field with "\" has a numeric flag part before the "\", and the whole field
        ' is parsed by ParseAttributes. Example: "4\..." gives ctrlAttributes 4. A plain number
        ' gets the default layout set below.
        If Len(all_plugin_action_control_parameters(3)) > 1 AndAlso InStr(all_plugin_action_control_parameters(3), "\") <> 0 Then
            'First, parse the attributes for the control
            ctrlAttributes = Val(Left(all_plugin_action_control_parameters(3), InStr(all_plugin_action_control_parameters(3), "\") - 1))
            cParams = ParseAttributes(all_plugin_action_control_parameters(3))
        Else
            ctrlAttributes = Val(all_plugin_action_control_parameters(3))
            cParams.caption = ""
            cParams.Multiline = 1
            cParams.NoNewLine = False
            cParams.password = False
            cParams.Sorted = True
            cParams.Visible = True
            cParams.width = -1
            cParams.ListIndex = -1
            cParams.ExpandColumns = 0
        End If

        Select Case all_plugin_action_control_parameters(2)
            'Drop Down Select
            Case 1
                ' Options come from field 5 onward. Each is either "name" & Chr(5) & "value" or
                ' plain text used as both. The selection starts at ListIndex, or 0, and the last
                ' option that matches the current value wins. Example: options "Low"&Chr(5)&"1",
                ' "High"&Chr(5)&"2" with current "2" select index 1.
                l = 0
                If cParams.ListIndex <> -1 Then
                    current_pi_plugin_control_parameter = cParams.ListIndex
                Else
                    current_pi_plugin_control_parameter = 0
                End If
                ReDim ary(UBound(all_plugin_action_control_parameters) - 4)
                For m = 5 To UBound(all_plugin_action_control_parameters)
                    If all_plugin_action_control_parameters(m) Is Nothing Then all_plugin_action_control_parameters(m) = ""
                    If pivalues(pivalues_index) Is Nothing Then pivalues(pivalues_index) = ""

                    If all_plugin_action_control_parameters(m).Contains(Chr(5)) Then
                        Dim pair() As String
                        pair = Split(all_plugin_action_control_parameters(m), Chr(5))
                        ary(l).Name = pair(0)
                        ary(l).Value = pair(1)
                        If pivalues_index <= UBound(pivalues) Then
                            ' A current value that contains Chr(5) is compared by its second
                            ' Chr(5) field, the value part of a stored pair.
                            If pivalues(pivalues_index).Contains(Chr(5)) Then
                                If pair(1) = MidString(pivalues(pivalues_index), 2, Chr(5)) Then
                                    current_pi_plugin_control_parameter = l
                                End If
                            Else
                                If pair(1) = pivalues(pivalues_index) Then
                                    current_pi_plugin_control_parameter = l
                                End If
                            End If
                        End If
                        l += 1
                    Else
                        ary(l).Name = all_plugin_action_control_parameters(m)
                        ary(l).Value = all_plugin_action_control_parameters(m)

                        If pivalues_index <= UBound(pivalues) Then
                            If pivalues(pivalues_index).Contains(Chr(5)) Then
                                If all_plugin_action_control_parameters(m) = MidString(pivalues(pivalues_index), 2, Chr(5)) Then
                                    current_pi_plugin_control_parameter = l
                                End If
                            Else
                                If all_plugin_action_control_parameters(m) = pivalues(pivalues_index) Then
                                    current_pi_plugin_control_parameter = l
                                End If
                            End If
                        End If
                        l += 1
                    End If
                Next

                l_orig = 1

                'If prior control was not a new line, then this control starts in this same cell.
                If bNNLPrev Or cParams.NoNewLine Then
                    If cParams.Visible Then
                        st.Append(FormDropDownEx(all_plugin_action_control_parameters(4), "param=" & Trim(Str(pivalues_index - 2)), ary, UBound(all_plugin_action_control_parameters) - 4, current_pi_plugin_control_parameter, cParams.OnChange, l_orig, bNNLPrev, cParams.NoNewLine, cParams.ExpandColumns))
                    Else
                        ' A hidden control posts the current value back unchanged under the same
                        ' param name.
                        st.Append(AddHidden("param=" & Trim(Str(pivalues_index - 2)), pivalues(pivalues_index)))
                    End If
                Else
                    If cParams.Visible Then
                        st.Append(FormDropDownEx(all_plugin_action_control_parameters(4), "param=" & Trim(Str(pivalues_index - 2)), ary, UBound(all_plugin_action_control_parameters) - 4, current_pi_plugin_control_parameter, cParams.OnChange, l_orig, bNNLPrev, cParams.NoNewLine, cParams.ExpandColumns))
                    Else
                        st.Append(AddHidden("param=" & Trim(Str(pivalues_index - 2)), pivalues(pivalues_index)))
                    End If
                End If

                ' NoNewLine closes only the cell and sets bNNLPrev, so the next control goes in
                ' the same row. Otherwise the row is closed and the flag cleared.
                If cParams.NoNewLine Then
                    bNNLPrev = True
                    st.Append("</td>")
                Else
                    st.Append("</td></tr>" & vbCrLf)
                    bNNLPrev = False
                End If
                ' Each input control takes one slot in pivalues. A caption (type 5) takes none.
                pivalues_index += 1

            Case 3 'Checkbox
                ' In VB a string equals Nothing when it is empty too, so an empty stored value
                ' also counts as a first display. The default is then checked when field 5
                ' contains "on", in any case.
                If pivalues(pivalues_index) = Nothing Then 'if no values, we're on the first display
                    If InStr(LCase(all_plugin_action_control_parameters(5)), "on") > 0 Then
                        found = True
                    Else
                        found = False
                    End If
                Else
                    ' Only a stored value equal to 1 counts as checked.
                    If pivalues(pivalues_index) = 1 Then
                        found = True
                    Else
                        found = False
                    End If
                End If

                ' A browser posts nothing for an unchecked box, so this hidden "default=" field is
                ' always sent for the slot.
                st.Append(AddHidden("default=" & Trim(Str(pivalues_index - 2)), "0"))
                If cParams.Visible Then
                    st.Append(FormCheckBoxEx(all_plugin_action_control_parameters(4), "param=" & Trim(Str(pivalues_index - 2)), "1", found, bNNLPrev, cParams.NoNewLine, cParams.ExpandColumns))
                Else
                    st.Append(AddHidden("param=" & Trim(Str(pivalues_index - 2)), If(found, "1", "0")))
                End If

                If cParams.NoNewLine Then
                    st.Append("</td>")
                    bNNLPrev = True
                Else
                    st.Append("</td></tr>" & vbCrLf)
                    bNNLPrev = False
                End If
                pivalues_index += 1

            Case 2
                Dim ctrlvalue As String
                Dim nCols As Integer
                ctrlvalue = ""
                ctrlvalue = pivalues(pivalues_index)
                ' Attribute bit 1 makes the field read-only. It shows the HTML-encoded value as
                ' text and posts it only as a hidden "default=" field.
                If (ctrlAttributes And 1) <> 0 Then
                    st.Append(all_plugin_action_control_parameters(4) & ": " & System.Net.WebUtility.HtmlEncode(ctrlvalue))
                    st.Append(AddHidden("default=" & Trim(Str(pivalues_index - 2)), ctrlvalue))
                Else
                    ' An empty or Nothing stored value falls back to the default in field 5.
                    If pivalues(pivalues_index) = Nothing Then
                        ctrlvalue = all_plugin_action_control_parameters(5)
                    Else
                        ctrlvalue = pivalues(pivalues_index)
                    End If

                    ' Width -1 means unset, so 64 columns are used.
                    If cParams.width <> -1 Then
                        nCols = cParams.width
                    Else
                        nCols = 64
                    End If

                    If cParams.Visible Then
                        ' Multiline 1 gives a single-line text box, where the password flag
                        ' applies. Any other value goes to FormPlugTextArea as the line count.
                        If cParams.Multiline = 1 Then
                            st.Append(FormTextBoxEx(all_plugin_action_control_parameters(4), "param=" & Trim(Str(pivalues_index - 2)), ctrlvalue, nCols, bNNLPrev, cParams.NoNewLine, cParams.password, cParams.ExpandColumns))
                        Else
                            st.Append(FormPlugTextArea(all_plugin_action_control_parameters(4), "param=" & Trim(Str(pivalues_index - 2)), ctrlvalue, nCols, cParams.Multiline, bNNLPrev, cParams.NoNewLine, cParams.ExpandColumns))
                        End If
                    Else
                        st.Append(AddHidden("param=" & Trim(Str(pivalues_index - 2)), ctrlvalue))
                    End If
                End If

                If cParams.NoNewLine Then
                    st.Append("</td>")
                    bNNLPrev = True
                Else
                    st.Append("</td></tr>" & vbCrLf)
                    bNNLPrev = False
                End If

                pivalues_index += 1
            Case 5
                ' Quotes in the caption are turned into &quot; before it is written as markup.
                all_plugin_action_control_parameters(4) = Replace(all_plugin_action_control_parameters(4), """", "&quot;")

                ' The caption cell spans at least one column.
                If cParams.ExpandColumns < 1 Then cParams.ExpandColumns = 1

                ' Attribute bit 4 first ends the current row and starts a new one, then shows the
                ' caption in bold blue.
                If (ctrlAttributes And 4) <> 0 Then
                    st.Append("</tr>" & vbCrLf & "<tr>" & HTML_StartCell("", cParams.ExpandColumns, 0, False, 0))
                    st.Append("<b><font color=""#0000FF"">" & all_plugin_action_control_parameters(4) & "</font></b>")
                Else
                    st.Append(HTML_StartCell("", cParams.ExpandColumns, 0, False, 0))
                    st.Append(all_plugin_action_control_parameters(4))
                End If

                If cParams.NoNewLine Then
                    bNNLPrev = True
                    st.Append("</td>")
                Else
                    st.Append("</td></tr>" & vbCrLf)
                    bNNLPrev = False
                End If
            Case 4 'Label
                ' A label posts an empty default and takes a slot, but writes no cell and does not
                ' change bNNLPrev.
                st.Append(AddHidden("default=" & Trim(Str(pivalues_index - 2)), ""))
                pivalues_index += 1
        End Select

    End Sub

#End Region

End Module
