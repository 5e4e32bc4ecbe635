' Builds the HTML page for editing one event's trigger and writes the edited event back to the
' stored list. ModEditEventTrigger works on the shared working copy gTempEV, copying the stored
' event from EventListSL into it when editing starts. It then renders a dropdown of built-in
' trigger types plus plugin triggers from gHSPI, day boxes, option checkboxes and the fields for
' the chosen type. Each page button posts triggerform with a step name in update_trigger.
' SaveEvent relies on gTempEV having been filled this way: it adds the working copy or copies it
' into the stored event, saves it and refreshes the lists that depend on events.
Imports System.String
Imports System.Text
Imports Scheduler.Classes

Partial Module Web_UI_Events

    ''' <summary>
    ''' Returns the complete trigger-editing page as HTML. lnk carries the event number from its
    ''' fifth character on, plus optional text such as edit=1. The page renders gTempEV rather than
    ''' the stored event, so unsaved changes survive postbacks.
    ''' </summary>
    Friend Function ModEditEventTrigger(ByRef lnk As String, ByRef state As StateObject) As String
        '
        Dim sb As New StringBuilder
        ' Set when gTempEV must be refreshed from the stored event, discarding any unsaved edits.
        Dim event_copy_required As Boolean
        '
        Dim CurrentTriggerType As String
        Dim ok As Boolean
        Dim num_triggers As Integer
        Dim EV As EventClass = Nothing
        Dim i As Integer
        Dim trigger_index As Integer
        Dim UsesInterface As Short
        Dim strInterfaces As String
        Dim TriggerList As String
        Dim xPair As Pair
        Dim triggersOptions() As Pair
        '
        'clear any temporary and selected devices from the interfaces
        Dim last As String = ""
        ' Collects trigger options in display order: built-in types first, then plugin triggers.
        Dim Interfaces As New Queue
        '
        On Error Resume Next
        ' Passed to the page title only when a condition is shown, moving the browser to the
        ' #cdend anchor.
        last = "window.location.href = '#cdend'"
        '
        i = Val(Mid$(lnk, 5))  'get the event number
        '
        If i = 0 Then
        Else
            ' Stored events are keyed as K followed by the number, so event 12 is looked up as
            ' K12.
            EV = EventListSL("K" & i.ToString())
            If EV Is Nothing Then
                ' An unknown number ends the request with a short error page instead of the
                ' editor.
                ModEditEventTrigger = "<html><body><br><i>BravoBex internal error</i><br>Bad Event number, please refresh event list</body></html>" & vbCrLf

                Exit Function

            End If

            ' A fresh copy is made when there is no working copy yet, when it belongs to another
            ' event, or when the link contains edit=1; otherwise the copy from the previous
            ' postback is kept.
            If gTempEV Is Nothing Then
                event_copy_required = True
            Else
                If gTempEV.evref <> EV.evref Then
                    event_copy_required = True
                End If
            End If
            If InStr(lnk, "edit=1") <> 0 Then event_copy_required = True
            If event_copy_required = True Then
                gTempEV = Nothing
                gTempEV = New EventClass
                ' Edits go to this copy, and the stored event changes only in SaveEvent. evref is
                ' reassigned after copying so the copy still points at its source.
                CopyEventClass(gTempEV, EV)
                gTempEV.evref = EV.evref 'restore this
            End If
        End If

        ' With number 0 nothing is looked up, so the page uses whatever working copy already
        ' exists.
        EV = gTempEV
        ok = False
        '
        If EV.ev_abs_time = trigger_type_values.TYPE_CONDITION Or (EV.misc And 128) = 128 Then  'Notes: 128 means there is a condition so only show condition
            ' A blank group shows as (No Group); for example, a blank group with name Porch gives
            ' Event Trigger - (No Group):Porch.
            sb.Append(PageTitle("Event Trigger - " & IIf(Len(Trim(EV.group)) = 0, "(No Group)", EV.group) & ":" & EV.Name, state, "", last, False, False, False, False, False))
        Else
            sb.Append(PageTitle("Event Trigger - " & IIf(Len(Trim(EV.group)) = 0, "(No Group)", EV.group) & ":" & EV.Name, state, "", "", False, False, False, False, False))
        End If
        '
        sb.Append("<SCRIPT>" & vbCrLf)
        ' Each script writes a step name into the hidden update_trigger field and submits
        ' triggerform, telling the post handler which button was pressed: cancel, save and return
        ' to events, go to actions, go to properties, or stay after toggling conditions.
        sb.Append("function SubmitTriggerFormCancel() {" & vbCrLf)
        sb.Append("document.triggerform.update_trigger.value = ""cancelGoToEvents"";" & vbCrLf)
        sb.Append("document.triggerform.submit();" & vbCrLf)
        sb.Append("}" & vbCrLf)
        sb.Append("</SCRIPT>" & vbCrLf)
        sb.Append("<SCRIPT>" & vbCrLf)
        sb.Append("function SubmitTriggerFormEvents() {" & vbCrLf)
        sb.Append("document.triggerform.update_trigger.value = ""updateGoToEvents"";" & vbCrLf)
        sb.Append("document.triggerform.submit();" & vbCrLf)
        sb.Append("}" & vbCrLf)
        sb.Append("</SCRIPT>" & vbCrLf)
        sb.Append("<SCRIPT>" & vbCrLf)
        sb.Append("function SubmitTriggerFormActions() {" & vbCrLf)
        sb.Append("document.triggerform.update_trigger.value = ""updateGoToActions"";" & vbCrLf)
        sb.Append("document.triggerform.submit();" & vbCrLf)
        sb.Append("}" & vbCrLf)
        sb.Append("</SCRIPT>" & vbCrLf)
        sb.Append("<SCRIPT>" & vbCrLf)
        sb.Append("function SubmitTriggerFormProperties() {" & vbCrLf)
        sb.Append("document.triggerform.update_trigger.value = ""updateGoToProperties"";" & vbCrLf)
        sb.Append("document.triggerform.submit();" & vbCrLf)
        sb.Append("}" & vbCrLf)
        sb.Append("</SCRIPT>" & vbCrLf)
        sb.Append("<SCRIPT>" & vbCrLf)
        sb.Append("function SubmitTriggerFormStay() {" & vbCrLf)
        sb.Append("document.triggerform.update_trigger.value = ""apply_conditions_clicked"";" & vbCrLf)
        sb.Append("document.triggerform.submit();" & vbCrLf)
        sb.Append("}" & vbCrLf)
        sb.Append("</SCRIPT>" & vbCrLf)
        sb.Append("<FORM METHOD=""post"" NAME=""triggerform"">")
        sb.Append("<INPUT TYPE=""image"" onClick=""SubmitTriggerFormProperties()"" NAME=""Submit1"" VALUE=""Submit"" SRC=""images\bravobex\button_name_n.gif"">")
        sb.Append("&nbsp;")
        sb.Append("<img src=""images\bravobex\button_trigger_h.gif"" border=""0"">")
        sb.Append("&nbsp;")
        sb.Append("<INPUT TYPE=""image"" onClick=""SubmitTriggerFormActions()"" NAME=""Submit1"" VALUE=""Submit"" SRC=""images\bravobex\button_action_n.gif"">")
        sb.Append("<br>" & vbCrLf & vbCrLf)
        ' eventreference and ref_page let the post handler find the event and the original link;
        ' update_trigger starts empty and is set by the scripts.
        sb.Append(AddHidden("eventreference", i.ToString))
        sb.Append(AddHidden("ref_page", lnk))
        sb.Append(AddHidden("update_trigger", ""))

        ' need to load in the proper enum
        Dim triggerEnum As System.Type = GetType(trigger_type_values)
        Dim triggerNames() As String = [Enum].GetNames(triggerEnum)
        ' num_triggers becomes the highest name index, so the loop visits one index per enum name
        ' and uses each index directly as a trigger value.
        num_triggers = UBound(triggerNames)

        For trigger_index = 0 To num_triggers

            Select Case trigger_index
                ' Index 9, plugin and manual-with-conditions are not listed here. Plugin triggers
                ' are added from gHSPI below, and manual-with-conditions is queued right after
                ' manual so the two sit together.
                Case 9, trigger_type_values.TYPE_PLUGIN, trigger_type_values.TYPE_MANUAL_WCOND
                    'skip over these
                Case trigger_type_values.TYPE_IR_MATCH
                    If gSupportsIRMatch Then
                        xPair.Name = trigger_type_name(trigger_index)
                        xPair.Value = trigger_index
                        Interfaces.Enqueue(xPair)
                    End If
                Case trigger_type_values.TYPE_PHONE_LINE_OFFHOOK
                    ' The phone off-hook trigger needs a phone application with at least one line.
                    If Not gPhoneApp Is Nothing Then
                        If gPhoneApp.NumLines > 0 Then
                            xPair.Name = trigger_type_name(trigger_index)
                            xPair.Value = trigger_index
                            Interfaces.Enqueue(xPair)
                        End If
                    End If
                Case trigger_type_values.TYPE_MANUAL
                    xPair.Name = trigger_type_name(trigger_index)
                    xPair.Value = trigger_index
                    Interfaces.Enqueue(xPair)
                    'dim an extra pair for the "run with conditions" option
                    xPair.Name = trigger_type_name(trigger_type_values.TYPE_MANUAL_WCOND)
                    xPair.Value = trigger_type_values.TYPE_MANUAL_WCOND
                    Interfaces.Enqueue(xPair)
                Case Else
                    xPair.Name = trigger_type_name(trigger_index)
                    xPair.Value = trigger_index
                    Interfaces.Enqueue(xPair)
            End Select
        Next
        '
        Dim xx As Object
        TriggerList = ""
        CurrentTriggerType = ""
        strInterfaces = ""
        ' Plugin triggers come back as one string. Entries are split on Chr(1), each entry's lines
        ' on carriage return, and the first line's fields on tab.
        TriggerList = gHSPI.GetAllTriggers(EV.pi_trigger)

        If TriggerList <> "" Then
            UsesInterface = 2
            Dim Templist 'These are the triggers that this interface can process
            Templist = Strings.Split(TriggerList, Chr(1))
            Dim parts As Object
            For trigger_index = 0 To UBound(Templist)
                'Parse payload
                parts = Strings.Split(Templist(trigger_index), vbCr)
                Dim kk As Integer
                For kk = 0 To UBound(parts)
                    xx = Strings.Split(parts(kk), vbTab, , CompareMethod.Binary)
                    If kk = 0 Then
                        'Trigger Name
                        strInterfaces = xx(0)
                        xPair.Name = xx(1)
                        xPair.Value = xx(1)
                        Interfaces.Enqueue(xPair)
                        CurrentTriggerType = xx(1)
                    End If
                Next
            Next
        End If
        '
        num_triggers = Interfaces.Count
        ReDim triggersOptions(num_triggers - 1)
        '
        For trigger_index = 0 To num_triggers - 1
            ' Dequeue keeps queue order, so option positions match the order built above.
            xPair = Interfaces.Dequeue()
            triggersOptions(trigger_index).Name = xPair.Name
            triggersOptions(trigger_index).Value = xPair.Value
        Next

        '
        Dim ctt As Integer = EV.ev_abs_time
        ' An IR trigger on a system without IR support is shown as manual, an option that is
        ' always queued.
        If ctt = trigger_type_values.TYPE_IR_MATCH And gSupportsIRMatch = False Then ctt = trigger_type_values.TYPE_MANUAL
        '
        If EV.ev_abs_time = trigger_type_values.TYPE_PLUGIN Then
            ' ctt changes from a trigger value to a dropdown position. Plugin options hold names
            ' as values, so a plugin trigger is matched by pi_trig_name, while other types compare
            ' the numeric value. For example, if the third option's value equals ctt, ctt becomes
            ' 2.
            For trigger_index = 0 To num_triggers - 1
                If triggersOptions(trigger_index).Name = EV.pi_trig_name Then
                    ctt = trigger_index
                    Exit For
                End If
            Next
        Else
            For trigger_index = 0 To num_triggers - 1
                If Val(triggersOptions(trigger_index).Value) = ctt Then
                    ctt = trigger_index
                    Exit For
                End If
            Next
        End If

        '
        sb.Append("<FIELDSET style=""WIDTH: 450px""><LEGEND>Select Trigger</LEGEND><blockquote>")
        sb.Append(FormDropDown("Current Trigger Type:", "trigger_type", triggersOptions, num_triggers, ctt, True, False))
        sb.Append("</blockquote></FIELDSET>")
        sb.Append("<br>" & vbCrLf & vbCrLf)
        '
        Dim CanShowDays As Boolean = True 'Only show Days if not doing condition
        'Check for a condition trigger
        If (EV.misc And 128) = 128 Or EV.ev_abs_time = trigger_type_values.TYPE_CONDITION Then
            Dim condList As ArrayList
            If EV.ev_conditions IsNot Nothing Then
                If EV.ev_conditions.Count > 0 Then
                    condList = EV.ev_conditions.Synchronized
                    For Each ecd As EventConditionClass In condList
                        If ecd IsNot Nothing Then
                            ' A type-9 condition hides the day boxes and forces ev_days to 127,
                            ' the sum of all seven day bits, so the event is not limited by day.
                            If ecd.cond_type = 9 Then
                                'Need to eliminate Day check 
                                CanShowDays = False
                                EV.ev_days = 127 'All days when doing conditions

                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        End If
        '

        If CanShowDays Then 'check for not showing days
            'Do not show day selection for these triggers
            If Not EV.ev_abs_time = trigger_type_values.TYPE_MANUAL _
                       And Not EV.ev_abs_time = trigger_type_values.TYPE_POP_MAIL Then
                ' ev_days is a bitmask from Monday=1, doubling up to Sunday=64; for example, 21
                ' (1+4+16) ticks Monday, Wednesday and Friday. Manual and POP mail triggers never
                ' show days.
                sb.Append("<FIELDSET style=""WIDTH: 450px""><LEGEND>Select Days</LEGEND><blockquote>")
                sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Monday) & " ", "mon", "ON", (EV.ev_days And 1) <> 0, False))
                sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Tuesday) & " ", "tue", "ON", (EV.ev_days And 2) <> 0, False))
                sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Wednesday) & " ", "wed", "ON", (EV.ev_days And 4) <> 0, False))
                sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Thursday) & " ", "thur", "ON", (EV.ev_days And 8) <> 0, False))
                sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Friday) & " ", "fri", "ON", (EV.ev_days And 16) <> 0, False))
                sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Saturday) & " ", "sat", "ON", (EV.ev_days And 32) <> 0, False))
                sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Sunday) & " ", "sun", "ON", (EV.ev_days And 64) <> 0, False))
                sb.Append("</blockquote></FIELDSET>")
            End If
        End If
        '
        Dim AC As String = ""
        ' Bit 128 of misc marks that conditions apply to this trigger, and pre-ticks the Apply
        ' Conditions box.
        If (EV.misc And 128) <> 0 Then
            AC = " checked "
        Else
            AC = ""
        End If
        '
        sb.Append( vbCrLf & "<br>" & vbCrLf & vbCrLf)
        ' Ticking Apply Conditions posts at once with apply_conditions_clicked, so the page is
        ' rebuilt with or without the condition editor. Condition and manual triggers do not get
        ' the box.
        If Not EV.ev_abs_time = trigger_type_values.TYPE_CONDITION And Not EV.ev_abs_time = trigger_type_values.TYPE_MANUAL Then sb.Append( "<input class=""formcheckbox"" onClick=""SubmitTriggerFormStay()"" type=""checkbox""" & AC & " name=""apply_cond"" value=""ON"" > Apply Conditions" & vbCrLf)
        If EV.ev_abs_time = trigger_type_values.TYPE_CONDITION Or
            EV.ev_abs_time = trigger_type_values.TYPE_SUNRISE Or
            EV.ev_abs_time = trigger_type_values.TYPE_SUNSET Or
            EV.ev_abs_time = trigger_type_values.TYPE_TIME Then
            sb.Append( "&nbsp;")
            ' Bit 4096 of misc holds the security option, offered only for condition, sunrise,
            ' sunset and time triggers.
            sb.Append(FormCheckBox("Security (randomize time triggers) ", "security", "ON", (EV.misc And 4096) <> 0, False))
        End If

        sb.Append( vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
        '
        '----------------------------------------------------------------
        '
        Select Case EV.ev_abs_time
            Case trigger_type_values.TYPE_TIME
                sb.Append(TriggerFormTime(EV))
            Case trigger_type_values.TYPE_CONDITION
                ' For a condition trigger the form closes before the condition editor, so that
                ' editor's output lies outside triggerform. Every other type closes the form after
                ' its own fields.
                sb.Append("</form>" & vbCrLf)
                sb.Append(TriggerFormCondition(EV, lnk, state))
            Case trigger_type_values.TYPE_IR_MATCH
                sb.Append(TriggerFormIRMatch(EV))
            Case trigger_type_values.TYPE_MANUAL, trigger_type_values.TYPE_MANUAL_WCOND
                'nothing
            Case trigger_type_values.TYPE_PHONE_LINE_OFFHOOK
                sb.Append(TriggerFormPhone(EV))
            Case trigger_type_values.TYPE_PLUGIN
                sb.Append(TriggerFormPlugin(EV, EV.pi_trig_name))
            Case trigger_type_values.TYPE_POP_MAIL
                sb.Append(TriggerFormPOP(EV))
            Case trigger_type_values.TYPE_RECURRING_X0
                sb.Append(TriggerFormRecurring(EV))
            Case trigger_type_values.TYPE_STATUS_CHANGE
                sb.Append(TriggerFormStatusChange(EV))
            Case trigger_type_values.TYPE_SUNRISE
                sb.Append(TriggerFormSunrise(EV))
            Case trigger_type_values.TYPE_SUNSET
                sb.Append(TriggerFormSunset(EV))
            Case trigger_type_values.TYPE_VALUE_CHANGE
                sb.Append(TriggerFormValueChange(EV, lnk))
            Case trigger_type_values.TYPE_X10_DATA
                sb.Append(TriggerFormX10(EV))
        End Select
        '
        If Not EV.ev_abs_time = trigger_type_values.TYPE_CONDITION Then sb.Append("</form>" & vbCrLf)
        'Display and add condition 
        If (EV.misc And 128) And Not EV.ev_abs_time = trigger_type_values.TYPE_CONDITION Then  'Notes: 128 means there is a condition so only show condition
            'Then trigger condition was saved... display it
            sb.Append(TriggerFormCondition(EV, lnk, state))
        End If

        '
        '----------------------------------------------------------------
        '
        sb.Append( "<br>" & vbCrLf & vbCrLf)
        sb.Append(AddHidden("Submit", "Submit Changes"))
        ' These buttons follow the closed form and act only through the scripts, which set
        ' update_trigger and submit triggerform by name.
        sb.Append("<INPUT TYPE=""image"" onClick=""SubmitTriggerFormEvents()"" NAME=""update"" VALUE=""Submit"" SRC=""/images/BravoBex/button_save.gif"">")
        sb.Append("&nbsp;")
        sb.Append("<INPUT TYPE=""image"" onClick=""SubmitTriggerFormCancel()"" NAME=""go2_eventlist"" VALUE=""Submit"" SRC=""/images/BravoBex/button_cancel_bg.gif"">")
        sb.Append(PageFooter(False))
        Interfaces = Nothing
        xPair = Nothing
        ModEditEventTrigger = sb.ToString
        '
    End Function

    ''' <summary>
    ''' Writes gTempEV back as a stored event. page is the original link, and a number of 0 from its
    ''' fifth character on means a new event. Errors are caught and dropped, so a failed save
    ''' returns silently.
    ''' </summary>
    Private Sub SaveEvent(ByVal page As String, ByVal UpdateVR As Boolean)
        '
        Dim EV As EventClass = Nothing
        '
        Try
            EV = EventListSL("K" & gTempEV.evref)
            If EV Is Nothing Then
                If Val(Mid$(page, 5)) = 0 Then 'this is a new event
                    ' A new event is added from the working copy, which then becomes the event
                    ' that is saved.
                    EV_Request( _
                        Global_Enums.EventList_Request.Add_Event, gTempEV)
                    EV = gTempEV
                End If
            Else
                'delete the event from the database
                SaveConfigItem( _
                    Global_Enums.DBSaveWhat.DeleteEvent, Nothing, False, gTempEV.evref)
                ' The stored record is deleted first, and the working copy is then copied into the
                ' stored event with evref reassigned afterwards. The save below writes the record
                ' again.
                CopyEventClass(EV, gTempEV)
                EV.evref = gTempEV.evref
            End If
            Try
                ' An empty conditions list is created so the count check below has an object to
                ' read.
                If EV.ev_conditions Is Nothing Then EV.ev_conditions = New ArrayListSync
                'Check to see if a condition was set as a trigger.  If so, days needs to be set
                If (EV.misc And 128) = 128 Or EV.ev_abs_time = trigger_type_values.TYPE_CONDITION Then 'Check for a Condition trigger
                    ' The type-9 rule from the edit page is applied again to the event being
                    ' saved, so ev_days is 127 whenever such a condition is present.
                    If EV.ev_conditions.Count > 0 Then
                        Dim condList As ArrayList = EV.ev_conditions.Synchronized
                        For Each ecd As EventConditionClass In condList
                            If ecd IsNot Nothing AndAlso ecd.cond_type = 9 Then
                                EV.ev_days = 127 'All days when doing conditions

                                Exit For
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception

            End Try
            ' After saving, dependents are refreshed in order: the config change notice, the phone
            ' app, the event list, the groups list, and voice commands only when UpdateVR is set.
            SaveConfigItem(Global_Enums.DBSaveWhat.Events, EV, False, 0)
            SetConfigChangeEvent(ConfigChangeType.change_event, 0, EV.evref, Classes.Delete_Add_Change.Unknown)
            If Not gPhoneApp Is Nothing Then gPhoneApp.ConfigChange()
            UpdateEventList()
            'Voice triggers are in the event list
            'Changing any voice trigger config requires re-enabling all event voice commands
            SetGroupsList()
            If UpdateVR Then gSpeech.CreateVoiceCommands()
        Catch ex As Exception

        End Try
    End Sub

End Module
