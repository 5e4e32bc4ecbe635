Imports Scheduler.Classes

''' <summary>
''' The dispatcher of the event engine: runs an action (EvAct_BASE) through its class's own Handle.
''' The older dispatcher for EventActionClass actions is in EventAction.vb.
''' </summary>
Partial Module EventAction

    ''' <summary>
    ''' Runs one action of an event (EventHandlerObject.EventProcess calls it for each action in
    ''' order) by calling the action class's own Handle with what that class takes: the voice
    ''' command, phone line and host it came from, or the time of the event. A disabled action is
    ''' skipped unless RunDisabled is set. A Handle that returns False is only traced; an exception
    ''' goes back to the caller, which stops the event's remaining actions. CalledFrom, UName and
    ''' URights say who asked (the event, a user of the pages) and are traced only.
    ''' </summary>
    Public Sub EventActionExec(ByRef ev As EventClass, ByVal act As EvAct_BASE, ByVal host As String, ByVal ref_time As DateTime, ByVal voice_command As String,
                               ByVal CalledFrom As String, ByVal UName As String, ByVal Phone_Line As Integer, ByVal URights As Integer, ByVal RunDisabled As Boolean)
        If act Is Nothing Then Exit Sub
        If act.MiscCheck(evActMISC.DISABLED) AndAlso Not RunDisabled Then Exit Sub
        If host Is Nothing Then host = ""
        If voice_command Is Nothing Then voice_command = ""
        If ref_time = Nothing Then ref_time = Now
        Dim done As Boolean = True
        Select Case act.Action_Type
            Case ACTION_TYPE.ACTION_DEVICE
                done = CType(act, EvACT_DEVICE).Handle(voice_command, Phone_Line, host)
            Case ACTION_TYPE.ACTION_RUN_EVENT
                done = CType(act, EvACT_RUN_EVENT).Handle(voice_command, Phone_Line, host, ref_time)
            Case ACTION_TYPE.ACTION_SPEAK
                done = CType(act, EvACT_SPEAK).Handle(Phone_Line)
            Case ACTION_TYPE.ACTION_WAVE_FILE
                done = CType(act, EvACT_PLAYAUDIOFILE).Handle(Phone_Line)
            Case ACTION_TYPE.ACTION_SCRIPT
                done = CType(act, EvACT_SCRIPT).Handle(voice_command, Phone_Line, host)
            Case ACTION_TYPE.ACTION_SEND_EMAIL
                done = CType(act, EvACT_SEND_EMAIL).Handle()
            Case ACTION_TYPE.ACTION_WAIT
                done = CType(act, EvACT_WAIT).Handle()
            Case ACTION_TYPE.ACTION_CANCEL_EVENT
                done = CType(act, EvACT_CANCEL_EVENT).Handle()
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
                done = CType(act, EvACT_REM_DEL_DEVICE).Handle()
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_EV
                done = CType(act, EvACT_REM_DEL_EVENT).Handle()
            Case ACTION_TYPE.ACTION_LAUNCH_APP
                done = CType(act, EvACT_LAUNCH).Handle()
            Case ACTION_TYPE.ACTION_PHONE
                done = CType(act, EvACT_PHONE).Handle(voice_command, Phone_Line)
            Case ACTION_TYPE.ACTION_TIMER
                done = CType(act, EvACT_TIMER).Handle(ref_time)
            Case ACTION_TYPE.ACTION_COUNTER
                done = CType(act, EvACT_COUNTER).Handle()
            Case ACTION_TYPE.ACTION_CHANGE_AUDIO
                done = CType(act, EvACT_CHANGE_AUDIO).Handle()
            Case ACTION_TYPE.ACTION_EMAIL_COMMAND
                done = CType(act, EvACT_eMail_COMMAND).Handle()
            Case ACTION_TYPE.ACTION_RECORD_VIDEO
                done = CType(act, EvACT_RECORD_VIDEO).Handle()
            Case ACTION_TYPE.ACTION_PLUGIN
                done = CType(act, EvACT_PLUGIN).Handle(voice_command, Phone_Line)
            Case ACTION_TYPE.ACTION_GLOBAL_ACTIONS
                ' The actions of the event's group, in their order.
                If ev IsNot Nothing AndAlso ev.EvGroup IsNot Nothing AndAlso ev.EvGroup.GlobalActions IsNot Nothing Then
                    For Each ga As EvAct_BASE In ev.EvGroup.GlobalActions.GetAll
                        If ga Is Nothing OrElse ga.Action_Type = ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then Continue For
                        EventActionExec(ev, ga, host, ref_time, voice_command, CalledFrom, UName, Phone_Line, URights, RunDisabled)
                    Next
                End If
            Case Else
                done = False
        End Select
        If Not done AndAlso (gDebug And DebugFlags.dbTrig) <> 0 Then
            fDEBUG_EVENTS("Action " & act.Action_Type.ToString & " of event " & If(ev Is Nothing, "", ev.Name) & " did not complete (" & CalledFrom & ", " & UName & ")")
        End If
    End Sub

End Module
