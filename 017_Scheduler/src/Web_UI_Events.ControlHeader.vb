' Builds the top of the configuration page for a plugin action: an encoded "plugin-action" title,
' any validation message, and an open form with hidden fields. The plugin and action names come
' from trv, where Chr(4) may split the plugin name from a suffix. A saved action string is reused
' only if its leading plugin and action names match.
Partial Module Web_UI_Events

    Friend Sub ModActionPlugin_ControlHeader(ByRef trv() As String, ByRef plugin_name As String, ByRef action_name As String, ByRef action_index As Integer, ByRef save_action_name As Boolean, ByRef pivalues() As String, ByRef found As Boolean, ByRef event_pi_single_action() As String, ByRef val_pi_name As String, ByRef pi_action_name As String, ByRef st As Text.StringBuilder, ByRef pivalues_index As Integer)
        Dim sValidateError As String : sValidateError = ""
        On Error Resume Next
        plugin_name = trv(0)
        action_name = trv(1)
        ' For example, "Lights" & Chr(4) & "On" gives index 7, so Mid keeps the first 6
        ' characters, "Lights".
        action_index = InStr(1, plugin_name, Chr(4))
        If action_index <> 0 Then
            plugin_name = Mid(plugin_name, 1, action_index - 1)
            save_action_name = True
        Else
            save_action_name = False
        End If
        st.Append(System.Net.WebUtility.HtmlEncode(plugin_name) & "<i>-" & System.Net.WebUtility.HtmlEncode(action_name) & "</i><br><br>")

        ' pivalues stays this blank 201-entry array unless a matching saved action replaces it
        ' through Split.
        ReDim pivalues(200)
        found = False
        ' The saved string's first Chr(2) field holds the plugin name, optionally followed by
        ' Chr(4) and an action name.
        val_pi_name = MidString(event_pi_single_action(0), 1, Chr(2))
        action_index = InStr(1, val_pi_name, Chr(4))
        If action_index <> 0 Then
            pi_action_name = Mid(val_pi_name, action_index + 1)
            val_pi_name = Mid(val_pi_name, 1, action_index - 1)
        Else
            pi_action_name = ""
        End If
        If val_pi_name = plugin_name Then
            If save_action_name Then
                ' When trv carried an action suffix, the saved values are reused only if the
                ' action also matches.
                If pi_action_name = action_name Then
                    pivalues = Split(event_pi_single_action(0), Chr(2))
                    found = True
                End If
            Else
                pivalues = Split(event_pi_single_action(0), Chr(2))
                found = True
            End If
        End If

        pivalues_index = 2

        ' if this is an event, getting the html to display for config IS IMPORTANT
        ' So we have to test that this plugin returned some HTML to display
        If found Then
            ' The plugin validates its own saved string, or an empty one when nothing matched.
            sValidateError = gHSPI.ValidateActionUI(plugin_name, event_pi_single_action(0))
        Else
            sValidateError = gHSPI.ValidateActionUI(plugin_name, "")
        End If
        If sValidateError <> "" Then
            ' UCase makes the status check case-insensitive, and a nonzero InStr position counts
            ' as True.
            If InStr(1, UCase(sValidateError), "VALIDATEACTIONUI RETURN STATUS:") Then
                ' this is just the status of the process, that is not an error, so if found this phrase, don't go any further.
            Else
                st.Append("<br>" & vbCrLf & (HTML_StartFont("#FF0000") & "<b>") & sValidateError & "</b></font><br>" & vbCrLf)
            End If

        End If


        st.Append(HTML_StartForm(""))
        st.Append(AddHidden("plugin_name", plugin_name))
        ' The action name is posted only when the plugin name carried a Chr(4) suffix.
        If save_action_name Then st.Append(AddHidden("action_name", action_name))
    End Sub

End Module
