Option Explicit On

Imports System.Text.RegularExpressions
Imports Scheduler.Classes

Partial Module VR_Utilities

    ''' <summary>
    ''' The event group of the one-shot events that voice commands schedule; VoiceCommandDeviceCancel
    ''' looks for them there.
    ''' </summary>
    Private Const DELAYED_VOICE_GROUP As String = "Delayed Voice Actions"

    ''' <summary>
    ''' Returns the event named by the first "evref:N" word of the command (the recognised phrase
    ''' carries it in place of the event's name), or Nothing with a logged warning when N is not
    ''' positive or no event has it. A command without "evref:" returns Nothing.
    ''' </summary>
    Public Function VoiceCommandGetEvent(VCommand As String, id As Integer, phrase As String) As EventClass
        Dim varWords() As String
        Dim eventNum As Integer
        Dim ev As EventClass = Nothing

        If VCommand Is Nothing Then Return Nothing
        varWords = Split(VCommand, " ")
        Try
            For a As Integer = 0 To UBound(varWords)
                If varWords(a) IsNot Nothing AndAlso varWords(a).Trim.ToLower.StartsWith("evref:") Then
                    Try
                        eventNum = Convert.ToInt32(Val(Replace(varWords(a).Trim.ToLower, "evref:", "").Trim))
                    Catch ex As Exception
                        eventNum = 0
                    End Try
                    If eventNum < 1 Then
                        WriteMon("Warning", "Did not find event reference in voice command """ & VCommand & """", "", 0, "BravoBex", 0, True)
                        Return Nothing
                    End If
                    Try
                        ev = EventManager.GetEvent(eventNum)
                    Catch ex As Exception
                        ev = Nothing
                    End Try
                    If ev Is Nothing Then
                        WriteMon("Warning", "Event reference " & eventNum.ToString & " did not find event in voice command """ & VCommand & """", "", 0, "BravoBex", 0, True)
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Processing event voice command event reference: " & ex.Message, "", 0, "BravoBex", 0, True)
            ev = Nothing
        End Try
        Return ev
    End Function

    ''' <summary>
    ''' The name of the event that a timed event command names, for the spoken reply; "" when the
    ''' command names no event.
    ''' </summary>
    Public Function VoiceCommandGetTimeEventName(VCommand As String, id As Integer, phrase As String) As String
        Dim ev As EventClass = VoiceCommandGetEvent(VCommand, id, phrase)
        If ev Is Nothing Then Return ""
        Return ev.Name
    End Function

    ''' <summary>
    ''' True when the phrase is one that the voice command of an event's trigger describes. The
    ''' command is written in the voice command form: "(a|b)" one of the words, "[a b]" or "?a"
    ''' words that may be left out, "*" and "+" after a word for "any number" and "one or more" of it;
    ''' "|" outside brackets separates whole commands. On a match the phrase gets " EVREF:" and the
    ''' event's reference added, which is how the later steps find the event.
    ''' </summary>
    Friend Function MatchedVRPhrase(ByVal VoiceCommand As String, ByRef phrase As String, ByVal evRef As Integer) As Boolean
        If VoiceCommand Is Nothing OrElse phrase Is Nothing Then Return False
        If VoiceCommand.Trim = "" OrElse phrase.Trim = "" Then Return False
        Dim sPattern As String = VoiceCommandToRegex(VoiceCommand.ToLower)
        If sPattern = "" Then Return False
        ' Each word of the pattern ends in a space, so the phrase gets one after its last word.
        Dim sPhrase As String = Regex.Replace(phrase.ToLower.Trim, "\s+", " ") & " "
        Try
            If Not Regex.IsMatch(sPhrase, "^(?:" & sPattern & ")$") Then Return False
        Catch ex As Exception
            WriteMon("Warning", "Voice command """ & VoiceCommand & """ cannot be matched: " & ex.Message, "", 0, "BravoBex", 0, True)
            Return False
        End Try
        phrase = phrase.Trim & " EVREF:" & evRef.ToString
        Return True
    End Function

    ''' <summary>
    ''' The voice command as a regular expression over space-separated lower-case words.
    ''' </summary>
    Private Function VoiceCommandToRegex(ByVal vcmd As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim word As New System.Text.StringBuilder
        Dim depth As New Stack(Of Char)
        Dim c As Char
        Dim optWord As Boolean = False

        ' Every word is written as "word " so that spaces between words need no special handling.
        Dim flush = Sub()
                        If word.Length = 0 Then Exit Sub
                        Dim w As String = word.ToString
                        word.Clear()
                        Dim rep As String = ""
                        If w.EndsWith("*") Then
                            rep = "*"
                        ElseIf w.EndsWith("+") Then
                            rep = "+"
                        End If
                        w = w.TrimEnd("*"c, "+"c).TrimStart("+"c, "-"c)
                        If w = "" Then Exit Sub
                        Dim part As String = "(?:" & Regex.Escape(w) & " )"
                        If rep <> "" Then
                            part &= rep
                        ElseIf optWord Then
                            part &= "?"
                        End If
                        optWord = False
                        sb.Append(part)
                    End Sub

        For i As Integer = 0 To vcmd.Length - 1
            c = vcmd(i)
            Select Case c
                Case " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf
                    flush()
                Case "?"c
                    flush()
                    optWord = True
                Case "("c
                    flush()
                    depth.Push(")"c)
                    sb.Append("(?:")
                Case "["c
                    flush()
                    depth.Push("]"c)
                    sb.Append("(?:")
                Case ")"c, "]"c
                    flush()
                    If depth.Count = 0 OrElse depth.Peek <> c Then Return ""
                    depth.Pop()
                    sb.Append(If(c = "]"c, ")?", ")"))
                Case "|"c
                    flush()
                    sb.Append("|")
                Case Else
                    If Char.IsLetterOrDigit(c) OrElse c = "'"c OrElse c = "*"c OrElse c = "+"c OrElse c = "-"c OrElse c = "."c OrElse c = ":"c Then
                        word.Append(c)
                    Else
                        flush()
                    End If
            End Select
        Next
        flush()
        If depth.Count <> 0 Then Return ""
        Return "(?:" & sb.ToString & ")"
    End Function

    ''' <summary>
    ''' Schedules the device to be set to the control with this label at the given time: a one-shot
    ''' event in the "Delayed Voice Actions" group, removed after it runs. Returns the new event's
    ''' name for the log, or "" when nothing could be scheduled.
    ''' </summary>
    Public Function CreateDelayedVoiceDeviceAction(ByVal dv As DeviceClass, ByVal atTime As Date, ByVal ControlLabel As String) As String
        If dv Is Nothing Then Return ""
        If ControlLabel Is Nothing OrElse ControlLabel.Trim = "" Then
            WriteMon("Warning", "No control to schedule for " & DeviceName(dv, False) & " at " & atTime.ToString, "", 0, "BravoBex", 0, True)
            Return ""
        End If
        Try
            Dim ev As EventClass = NewDelayedVoiceEvent(atTime)
            Dim act As New EvACT_DEVICE
            Dim da As New EvACT_DEVICE.clsDevAction
            da.dvRef = dv.HSRef
            da.ControlLabel = ControlLabel
            act.DVAdd(da)
            act.evRef = ev.evRef
            act.Action_Order = 0
            ev.Actions.Add(act)
            Return AddDelayedVoiceEvent(ev, DeviceName(dv, False) & " " & ControlLabel & " (Delayed Voice Action)")
        Catch ex As Exception
            WriteMon("Error", "Scheduling a voice command for " & DeviceName(dv, False) & ": " & ex.Message, "", 0, "BravoBex", 0, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Schedules the event with this reference to run at the given time (a one-shot event that
    ''' runs it). Returns the new event's name, or "" when the event is not found.
    ''' </summary>
    Public Function CreateDelayedVoiceEventAction(ByVal atTime As Date, ByVal evRef As Integer) As String
        Dim evToRun As EventClass = Nothing
        Try
            evToRun = EventManager.GetEvent(evRef)
        Catch ex As Exception
            evToRun = Nothing
        End Try
        If evToRun Is Nothing Then
            WriteMon("Warning", "Voice command: no event with reference " & evRef.ToString & " to schedule", "", 0, "BravoBex", 0, True)
            Return ""
        End If
        Try
            Dim ev As EventClass = NewDelayedVoiceEvent(atTime)
            Dim act As New EvACT_RUN_EVENT
            act.run_event_ref = evToRun.evRef
            act.evRef = ev.evRef
            act.Action_Order = 0
            ev.Actions.Add(act)
            Return AddDelayedVoiceEvent(ev, evToRun.Name & " (Delayed Voice Action)")
        Catch ex As Exception
            WriteMon("Error", "Scheduling event " & evToRun.Name & " by voice command: " & ex.Message, "", 0, "BravoBex", 0, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Schedules a reminder: at the given time the text is spoken, or for a reminder person of the
    ''' e-mail kind sent to their address, or spoken on their speaker client or phone line. Without a
    ''' person it is spoken on the default speakers. Returns the new event's name.
    ''' </summary>
    Public Function CreateDelayedVoiceRemindAction(ByVal atTime As Date, ByVal ReminderText As String, ByVal Person As Reminder_People) As String
        If ReminderText Is Nothing Then ReminderText = ""
        Try
            Dim ev As EventClass = NewDelayedVoiceEvent(atTime)
            Dim sName As String = "Reminder"
            If Person IsNot Nothing AndAlso Person.Type = Reminder_Type.Email Then
                Dim act As New EvACT_SEND_EMAIL
                act.email_to = Person.Dest_Info
                act.email_subject = "Reminder"
                act.email_body = ReminderText
                act.evRef = ev.evRef
                act.Action_Order = 0
                ev.Actions.Add(act)
                sName = "Reminder for " & Person.Label
            Else
                Dim act As New EvACT_SPEAK
                act.speak_string = ReminderText
                act.speak_to_phone = False
                If Person IsNot Nothing Then
                    If Person.Type = Reminder_Type.Phone Then
                        act.speak_to_phone = True
                    Else
                        act.AddDestination(Person.Dest_Info)
                    End If
                    sName = "Reminder for " & Person.Label
                End If
                act.evRef = ev.evRef
                act.Action_Order = 0
                ev.Actions.Add(act)
            End If
            Return AddDelayedVoiceEvent(ev, sName & " (Delayed Voice Action)")
        Catch ex As Exception
            WriteMon("Error", "Scheduling a reminder by voice command: " & ex.Message, "", 0, "BravoBex", 0, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A new one-shot event that triggers at the given time: a time trigger, and for another day a
    ''' date condition as well; flagged as a delayed action that is deleted after it runs.
    ''' </summary>
    Private Function NewDelayedVoiceEvent(ByVal atTime As Date) As EventClass
        Dim ev As New EventClass
        ev.evRef = EventManager.GenEvRef()
        If ev.Actions Is Nothing Then ev.Actions = New clsActionsInEvent(ev.evRef)

        Dim trig As New EvTrig_TIME
        trig.TriggerSubType = TRIGGER_TIME_Types.tt_Time
        trig.ev_time = atTime
        ev.Triggers.Add(trig, 0)
        If atTime.Date <> Now.Date Then
            Dim DayTrigger As EvTrig_DATE_DAY = EventManager.CreateTrigger(TRIGGER_TYPE.TYPE_DATE_DAY)
            DayTrigger.TriggerSubType = 1
            DayTrigger.Condition = True
            DayTrigger.AddSingleDate(atTime.Date)
            ev.Triggers.Add(DayTrigger, 1)
        End If

        ev.Misc_Set(evMISC.DEL_AFTER_TRIG)
        ev.Misc_Set(evMISC.DELAYED_ACTION)
        If gCatchingUp Then ev.Misc_Set(evMISC.INCLUDE_PF)
        Return ev
    End Function

    ''' <summary>
    ''' Puts the event in the delayed voice group under a unique form of the name, adds and saves
    ''' it; returns the name it got.
    ''' </summary>
    Private Function AddDelayedVoiceEvent(ByVal ev As EventClass, ByVal sName As String) As String
        Dim grp As EventGroup = Nothing
        Try
            grp = EventManager.GetEvGroup(DELAYED_VOICE_GROUP)
        Catch ex As Exception
            grp = Nothing
        End Try
        If grp Is Nothing Then
            grp = New EventGroup
            grp.Group = DELAYED_VOICE_GROUP
            grp.Ref = EventManager.GetUniqueEvGroupID
            Try
                EventManager.AddGroup(grp)
            Catch ex As Exception
            End Try
        End If
        ev.SetEvGroup = grp.Ref
        ev.Name = EventManager.MakeNameUnique(sName)
        EventManager.AddEvent(ev)
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEvents, ev, 0)
        SetConfigChangeEvent(ConfigChangeType.change_event, EventManager.Count, ev.evRef, Classes.Delete_Add_Change.Add, "Event Added")
        Return ev.Name
    End Function

End Module
