' Builds the rows of the lock configuration form and appends them to the caller's StringBuilder;
' ModDevice_Zwave passes its lev as current_parm_val and its handled flag as DidConfig, then wraps
' the output in a form with a hidden ref_page. Each section follows the same steps. It reads one
' configuration parameter from the node through gZwave.Get_Configuration_Value, writes a
' four-column description row, then writes a row with a Set button and a drop-down preselected
' from the reading, and adds a warning row when the read failed or post_error is set.
' current_parm_val and item_list are reused as scratch by every section, so each section must do
' its own read and ReDim before using them. iTR is flipped after each section that is emitted, so
' neighbouring sections alternate between the two trclass row styles.
Imports System.Web
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports Scheduler.Classes

Partial Module Web_UI_Devices

    '*******************************************************************************************
    'ModDevice_ZWave_Yale() Configuration for Yale Locks.
    '*******************************************************************************************
    Sub ModDevice_ZWave_Yale(ByRef dv As DeviceClass, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, Optional ByVal Rube As Boolean = False)
        ' pv starts False and is set only by lock reads, which are all skipped when Rube is True.
        ' In that mode each section shows only its text and Set button, with no drop-down and no
        ' warning row. current_parm_val is ByRef, so the caller gets back the last value handled
        ' here.
        Dim pv As Boolean

        '*******************************************************************************************
        'Operating Mode
        '*******************************************************************************************
        If Not Rube Then pv = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 8, current_parm_val, False)
        ' Set before and regardless of the read result, so it reports that a section was written,
        ' not that the lock answered.
        DidConfig = True
        st.Append("<tr>")
        ' This description cell spans all four columns. The next row splits those columns into a
        ' one-column cell for the Set button and a three-column cell for the drop-down, and every
        ' section keeps this shape.
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("This setting determines the operating mode for the lock.")
        ' The red font opened here is closed by the literal </font> on the next line, so these two
        ' appends must stay together.
        st.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000"))
        st.Append("Be advised that changing this setting can result in you being unable to enter")
        st.Append(" the home without the door key.</font><br>" & vbCrLf)
        st.Append(AddNBSP(5) & "Vacation Mode: ALL USER codes are disabled.<br>" & vbCrLf)
        st.Append(AddNBSP(5) & "Privacy Mode: ALL codes are disabled and Z-Wave lock/unlock is disabled.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        ' In every section, the button name is set_ followed by the drop-down's field name, for
        ' example set_yale_operating and yale_operating.
        st.Append(FormButton("set_yale_operating", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))
        Dim item_list() As Global_Enums.pair, idx As Integer
        ' ReDim gives indexes 0 to 2, so three entries. Each later section ReDims the same array,
        ' which discards the entries written here.
        ReDim item_list(2)
        ' Value holds the number that is posted for the option. Here the list order matches those
        ' numbers, so a reading of 1 is also index 1.
        item_list(0).Name = "Normal Mode" : item_list(0).Value = "0"
        item_list(1).Name = "Vacation Mode" : item_list(1).Value = "1"
        item_list(2).Name = "Privacy Mode" : item_list(2).Value = "2"
        ' idx is taken from the raw reading before CITB runs below, so that conversion does not
        ' change the selection. Readings outside 0 to 2 fall back to Normal Mode.
        idx = current_parm_val
        If idx < 0 Then idx = 0
        If idx > 2 Then idx = 0
        ' When the read fails the cell is still opened and closed, which keeps the table shape;
        ' only the drop-down is left out.
        If pv Then
            current_parm_val = CITB(current_parm_val)
            ' The count passed is item_list.Length, so the drop-down always covers the array
            ' exactly as sized by the last ReDim.
            st.Append(FormDropDown("Operating Mode:", "yale_operating", item_list, item_list.Length, idx, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        If Not Rube Then
            ' While post_error is set, this warning appears under every section, even when the
            ' read itself succeeded.
            If Not pv OrElse post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If
        ' iTR is not local, so the style of the first section depends on whatever rows were
        ' emitted before this method ran. The flip here hands the other style to the next section.
        iTR = iTR Xor 1

        '*******************************************************************************************
        'Audio Mode.
        '*******************************************************************************************
        DidConfig = True

        ' Parameter 1 holds the audio setting. In Rube mode pv stays False and current_parm_val
        ' keeps the value left by the previous section, so the idx computed below is never shown.
        If Not Rube Then pv = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 1, current_parm_val, False)
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("This setting sets the audio mode for the lock.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_yale_audio", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))
        ' Product types 1 and 2 use a three-level scale from 1 to 3. For example, a reading of 2
        ' selects index 1, Low.
        If dv.zwave_MFG_Prod_Type = 1 Or dv.zwave_MFG_Prod_Type = 2 Then
            ReDim item_list(2)
            item_list(0).Name = "Silent" : item_list(0).Value = "1"
            item_list(1).Name = "Low" : item_list(1).Value = "2"
            item_list(2).Name = "High" : item_list(2).Value = "3"
            ' This is an offset of one, so readings 1, 2 and 3 become indexes 0, 1 and 2, and a
            ' reading of 0 is clamped to Silent.
            idx = current_parm_val - 1
            If idx < 0 Then idx = 0
            If idx > 2 Then idx = 0
        Else
            ' On is listed first and carries value 3. Any reading other than 1, including a failed
            ' one, shows On.
            ReDim item_list(1)
            item_list(0).Name = "On" : item_list(0).Value = "3"
            item_list(1).Name = "Off" : item_list(1).Value = "1"
            Select Case current_parm_val
                Case 1 : idx = 1
                Case 3 : idx = 0
                Case Else : idx = 0
            End Select
        End If
        If pv Then
            ' The conversion happens after idx was chosen, so it affects only the value handed
            ' back to the caller.
            current_parm_val = CITB(current_parm_val)
            st.Append(FormDropDown("Audio Mode:", "yale_audio", item_list, item_list.Length, idx, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If Not Rube Then
            If Not pv OrElse post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If
        iTR = iTR Xor 1

        '*******************************************************************************************
        'Language
        '*******************************************************************************************
        If dv.zwave_MFG_Prod_Type = 1 Or dv.zwave_MFG_Prod_Type = 2 Then
            If Not Rube Then
                ' Parameter 5 holds the language. When the read succeeds, the value is converted
                ' here, and idx below is computed from that converted value.
                pv = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 5, current_parm_val, False)
                If pv Then current_parm_val = CITB(current_parm_val)
            End If
            ' DidConfig is set only inside this branch, but earlier sections have already set it.
            DidConfig = True
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            st.Append("This setting selects the language for the lock.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
            st.Append(FormButton("set_yale_lang", "Set", "", "", "formbutton", True, -1))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))
            ReDim item_list(2)
            item_list(0).Name = "English" : item_list(0).Value = "1"
            item_list(1).Name = "French" : item_list(1).Value = "2"
            item_list(2).Name = "Spanish" : item_list(2).Value = "3"
            ' English is value 1 at index 0, so a converted reading of 3 selects Spanish at index
            ' 2.
            idx = current_parm_val - 1
            If idx < 0 Then idx = 0
            If idx > 2 Then idx = 0
            If pv Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormDropDown("Mode:", "yale_lang", item_list, item_list.Length, idx, False, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If Not Rube Then
                If Not pv OrElse post_error Then
                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                    st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If
            End If
            iTR = iTR Xor 1
        End If

        '*******************************************************************************************
        'Auto Re-lock
        '*******************************************************************************************
        If Not Rube Then
            ' Parameter 2 holds the auto re-lock flag. The next section reads the same parameter
            ' again.
            pv = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 2, current_parm_val, False)
        End If
        ' Here the reading is converted before idx is chosen, unlike the operating mode and audio
        ' sections.
        If pv Then current_parm_val = CITB(current_parm_val)
        ' DidConfig is set whether or not the read succeeded.
        DidConfig = True

        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("This setting enables or disables the 'Auto Re-lock' feature.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_yale_autolock", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))
        ReDim item_list(1)
        item_list(0).Name = "OFF" : item_list(0).Value = "0"
        item_list(1).Name = "ON" : item_list(1).Value = "255"
        ' Any reading from 1 to 255 counts as ON, and ON is written back as 255. Negative or
        ' larger readings show OFF.
        Select Case current_parm_val
            Case 0 : idx = 0
            Case 1 To 255 : idx = 1
            Case Else : idx = 0
        End Select
        If pv Then
            current_parm_val = CITB(current_parm_val)
            st.Append(FormDropDown("Mode:", "yale_autolock", item_list, item_list.Length, idx, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If Not Rube Then
            If Not pv OrElse post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If
        iTR = iTR Xor 1

        '*******************************************************************************************
        'Auto Re-lock Time.
        '*******************************************************************************************
        Dim get_config As Boolean = False
        If Not Rube Then
            ' The flag is read again here, not taken from the previous section, so this decision
            ' rests on a fresh reply from the lock.
            pv = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 2, current_parm_val, False)
            If pv Then current_parm_val = CITB(current_parm_val)
            ' The time section appears only when the read succeeded and the converted flag is
            ' above 0. A failed read or an OFF flag drops the section, including its warning row
            ' and its iTR flip.
            If pv And current_parm_val > 0 Then get_config = True
        End If
        If get_config Then
            ' current_parm_val now holds the delay, replacing the re-lock flag read just above.
            If Not Rube Then pv = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 3, current_parm_val, False)
            DidConfig = True
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
            st.Append("This setting determines the amount of time after the lock is unlocked, until")
            st.Append(" the automatic re-lock feture will cause the door to be re-locked.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append("<tr>")
            st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
            st.Append(FormButton("set_yale_autolocktime", "Set", "", "", "formbutton", True, -1))
            st.Append("</td>")
            st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))
            Dim ts As TimeSpan
            ' Indexes 0 to 250 give 251 entries, one for each delay from 5 to 255 seconds.
            ReDim item_list(250)
            ' Entries start at 5 seconds, so entry i holds i + 5. For example, 90 lands at index
            ' 85 and is shown as "1 Minutes, 30 Seconds", while 255 is shown as "4 Minutes, 15
            ' Seconds". TimeSpan(0, 0, x) takes hours, minutes and seconds.
            For x As Integer = 5 To 255
                ' Delays under a minute are labelled in seconds only. From 60 upward the label is
                ' split into minutes and seconds, while Value always stays the plain number of
                ' seconds.
                If x < 60 Then
                    item_list(x - 5).Name = x.ToString & " Seconds"
                    item_list(x - 5).Value = x.ToString
                Else
                    ts = New TimeSpan(0, 0, x)
                    item_list(x - 5).Name = ts.Minutes.ToString & " Minutes, " & ts.Seconds.ToString & " Seconds"
                    item_list(x - 5).Value = x.ToString
                End If
            Next
            ' Readings below 5, or past the end of the list, select the first entry, 5 Seconds.
            idx = current_parm_val - 5
            If idx < 0 Then idx = 0
            ' An index above 250 means a reading above 255, which also falls back to 5 Seconds.
            If idx > 250 Then idx = 0
            If pv Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormDropDown("Mode:", "yale_autolocktime", item_list, item_list.Length, idx, False, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If Not Rube Then
                If Not pv OrElse post_error Then
                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                    st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                End If
            End If
            iTR = iTR Xor 1
        End If

        '*******************************************************************************************
        'Wrong Code Attempts before disable.
        '*******************************************************************************************
        If Not Rube Then pv = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 4, current_parm_val, False)
        DidConfig = True
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("This setting determines how many times a wrong code can be entered on the")
        st.Append(" keypad before the lock will send a TAMPER ALARM and will go into its")
        st.Append(" shutdown mode where the lock will be disabled for a period of time.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_yale_wrongcode", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))
        ' Seven entries, for values 1 to 7, each at index value minus 1.
        ReDim item_list(6)
        item_list(0).Name = "Once" : item_list(0).Value = "1"
        item_list(1).Name = "Twice" : item_list(1).Value = "2"
        item_list(2).Name = "Three Times" : item_list(2).Value = "3"
        item_list(3).Name = "Four Times" : item_list(3).Value = "4"
        item_list(4).Name = "Five Times" : item_list(4).Value = "5"
        item_list(5).Name = "Six Times" : item_list(5).Value = "6"
        item_list(6).Name = "Seven Times" : item_list(6).Value = "7"
        ' Readings outside 1 to 7 select Once.
        idx = current_parm_val - 1
        If idx < 0 Then idx = 0
        If idx > 6 Then idx = 0
        If pv Then
            current_parm_val = CITB(current_parm_val)
            st.Append(FormDropDown("Mode:", "yale_wrongcode", item_list, item_list.Length, idx, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If Not Rube Then
            If Not pv OrElse post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If
        iTR = iTR Xor 1

        '*******************************************************************************************
        'Shutdown Time
        '*******************************************************************************************
        If Not Rube Then pv = gZwave.Get_Configuration_Value(dv.zwave_nodeid, 7, current_parm_val, False)
        DidConfig = True
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
        st.Append("This setting determines the amount of time after the wrong code limit has been reached, until")
        st.Append(" the shutdown period ends and the lock will resume normal operation.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append("<tr>")
        st.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        st.Append(FormButton("set_yale_shutdowntime", "Set", "", "", "formbutton", True, -1))
        st.Append("</td>")
        st.Append(HTML_StartCell(trclass(iTR), 3, 0, False, 0))
        Dim ts2 As TimeSpan
        ' Indexes 0 to 254 give 255 entries, for 1 to 255 seconds.
        ReDim item_list(254)
        ' Entry i holds i + 1 seconds. For example, 120 lands at index 119 and is shown as "2
        ' Minutes, 0 Seconds".
        For x As Integer = 1 To 255
            ' Labelling works as in the re-lock time list. For example, 45 is shown as "45
            ' Seconds" and 75 as "1 Minutes, 15 Seconds".
            If x < 60 Then
                item_list(x - 1).Name = x.ToString & " Seconds"
                item_list(x - 1).Value = x.ToString
            Else
                ts2 = New TimeSpan(0, 0, x)
                item_list(x - 1).Name = ts2.Minutes.ToString & " Minutes, " & ts2.Seconds.ToString & " Seconds"
                item_list(x - 1).Value = x.ToString
            End If
        Next
        ' A reading of 0 or less selects the first entry, 1 Seconds.
        idx = current_parm_val - 1
        If idx < 0 Then idx = 0
        ' A reading above 255 also falls back to index 0.
        If idx > 254 Then idx = 0
        If pv Then
            current_parm_val = CITB(current_parm_val)
            st.Append(FormDropDown("Mode:", "yale_shutdowntime", item_list, item_list.Length, idx, False, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        If Not Rube Then
            If Not pv OrElse post_error Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4, 0, False, 0))
                st.Append("<font color=""#FF0000"">No response from the lock.  Please make sure the lock is powered, communicating and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If
        ' This last flip leaves iTR set for whatever rows the caller appends after this method
        ' returns.
        iTR = iTR Xor 1
    End Sub

End Module
