' Starts another event on behalf of the event that owns this action, either by queueing it at once
' or, for delays of a second or more, by handing it to Trigger.DelayTriggerLocal. Handle looks up
' the target and the owner in EventManager and chooses the delayed or the immediate path. On the
' immediate path it may first test the target's conditions through ConditionsHold. BuildUI,
' ProcessPostUI and FormatUI edit and describe the same three fields: the target reference, the
' delay and the conditions flag.
Imports System.Text

Namespace Classes

    ''' <summary>
    ''' Runs another event (run_event_ref), now or after a delay. With a delay a one-off delayed
    ''' event ("... (Delayed Event)", group "Delayed Actions") is added that runs it when the time
    ''' comes (Trigger.DelayTriggerLocal); the Remove Delayed Event action removes those. With
    ''' Check_Conditions the event runs only when the conditions of one of its trigger groups and
    ''' its group's global conditions hold.
    ''' </summary>
    <Serializable()>
    Public Class EvACT_RUN_EVENT
        Inherits EvAct_Common

        Public run_event_ref As Integer
        Public Delay_Time As TimeSpan
        Public Check_Conditions As Boolean

        Public Overrides ReadOnly Property ActionName As String
            Get
                Return "Run Another Event"
            End Get
        End Property

        Public Overrides ReadOnly Property Action_Type As ACTION_TYPE
            Get
                Return ACTION_TYPE.ACTION_RUN_EVENT
            End Get
        End Property

        Protected Overrides Function IsConfigured() As Boolean
            ' Only positive references that still resolve to an event count, so deleting the
            ' target event makes this action unconfigured.
            Return run_event_ref > 0 AndAlso EventManager.GetEvent(run_event_ref) IsNot Nothing
        End Function

        ''' <summary>
        ''' True when one trigger group of ev has all its conditions true at TimeVal (a group with
        ''' no conditions counts) and ev's group conditions hold.
        ''' </summary>
        Private Shared Function ConditionsHold(ByVal ev As EventClass, ByVal TimeVal As Date) As Boolean
            ' Group conditions are tested first; if they fail, no trigger group is looked at.
            If Not Trigger.CheckGlobalConditions(ev, TimeVal) Then Return False
            Dim mains() As EvTrig_BASE = Nothing
            Try
                mains = ev.Triggers.GetAllMains
            Catch ex As Exception
                mains = Nothing
            End Try
            ' A missing list, or one that throws while being read, counts as having no trigger
            ' groups, and the conditions are then taken to hold.
            If mains Is Nothing OrElse mains.Length = 0 Then Return True
            For Each t As EvTrig_BASE In mains
                If t Is Nothing Then Continue For
                ' Trigger groups are alternatives: the first main trigger whose group evaluates
                ' true ends the search with True.
                If Trigger.TriggerEval_REMAINING(TimeVal, ev, t.TriggerGroupID) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Runs (or schedules) the event; False when it does not exist or its conditions do not
        ''' hold.
        ''' </summary>
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer, ByVal Host As String, ByVal TimeVal As Date) As Boolean
            Dim target As EventClass = EventManager.GetEvent(run_event_ref)
            Dim owner As EventClass = EventManager.GetEvent(evRef)
            If target Is Nothing Then
                WriteMon("Error", "Running event: " & If(owner Is Nothing, "", owner.Name) & ".  Event to be run was not found: " & run_event_ref.ToString)
                Return False
            End If
            ' A default Date (Nothing) means the caller gave no time, so the current time is used
            ' for both the condition check and the queue entry.
            If TimeVal = Nothing Then TimeVal = Now
            ' Fractions are dropped: 1.9 seconds gives secs = 1 and takes the delayed path, while
            ' 0.5 seconds gives 0 and the event runs now.
            Dim secs As Integer = CInt(Math.Floor(Delay_Time.TotalSeconds))
            If secs >= 1 Then
                Trigger.DelayTriggerLocal(secs, target)
                ' On the delayed path Check_Conditions is not applied here, and True only means
                ' the delayed event was handed over.
                Return True
            End If
            If Check_Conditions AndAlso Not ConditionsHold(target, TimeVal) Then
                If owner Is Nothing OrElse EvLog(owner) Then WriteMon("Event", "Event execution skipped, the conditions applied were not met: " & EventName(target))
                Return False
            End If
            ' The reason text names the owning event, or reads just "Run by event " when the owner
            ' cannot be found.
            Trigger.EventEnqueue(target, "Run by event " & If(owner Is Nothing, "", owner.Name), TimeVal, Host, Phone_Line, Voice_Command, True)
            Return True
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Dim sb As New StringBuilder
            Try
                sb.Append("Event: " & EventDropList("RunEventRef" & sUnique, run_event_ref, "", 0))
                ' Seconds are shown and days hidden, so the picker edits the hours, minutes and
                ' seconds of Delay_Time.
                Dim p As New clsJQuery.jqTimeSpanPicker("RunEventDelay" & sUnique, "Delay:", "Events", False)
                p.showDays = False
                p.showSeconds = True
                p.defaultTimeSpan = Delay_Time
                p.submitForm = True
                sb.Append(" " & p.Build)
                Dim cb As New clsJQuery.jqCheckBox("RunEventCond" & sUnique, "Only if its conditions are true", "Events", True, True)
                cb.checked = Check_Conditions
                sb.Append(" " & cb.Build)
            Catch ex As Exception
                sb.Append("Error building Run Event UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String
            Dim sb As New StringBuilder
            Try
                Dim f As Dictionary(Of String, String) = PostFields(Data, ActionID)
                Dim s As String = Nothing
                If f.TryGetValue("RunEventRef", s) AndAlso s <> "" Then
                    Dim r As Integer
                    If Integer.TryParse(s, r) Then run_event_ref = r
                End If
                ' A badly formatted delay keeps the old Delay_Time and adds a message, while the
                ' other fields of the same post are still applied.
                If f.TryGetValue("RunEventDelay", s) AndAlso s <> "" Then
                    Dim ts As TimeSpan
                    If TimeSpan.TryParse(s, ts) Then
                        Delay_Time = ts
                    Else
                        sb.Append("Time value of " & s & " is not formatted properly.")
                    End If
                End If
                ' The flag changes only when its field is present in the post.
                If f.TryGetValue("RunEventCond", s) Then Check_Conditions = IsChecked(s)
            Catch ex As Exception
                sb.Append("Error processing Run Event UI post: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function FormatUI() As String
            Dim target As EventClass = EventManager.GetEvent(run_event_ref)
            Dim sb As New StringBuilder("Run event ")
            If target Is Nothing Then
                sb.Append("(not yet set)")
            Else
                sb.Append(If(target.EvGroup Is Nothing, "", target.EvGroup.Group & ": ") & target.Name)
            End If
            ' This uses the same one-second limit as Handle, so a shorter delay is described as
            ' running at once.
            If Delay_Time.TotalSeconds >= 1 Then sb.Append(" after a delay of " & FormatTimeSpan(Delay_Time, True, True, True))
            If Check_Conditions Then sb.Append(" (if its conditions are true)")
            Return sb.ToString
        End Function

    End Class

End Namespace
