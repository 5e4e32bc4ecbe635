Option Strict Off
Option Explicit On

Imports Scheduler.Classes

''' <summary>
''' An event as the Z-Wave code describes it: a time event (ev_abs_time TYPE_TIME at ev_time, on
''' the date ev_date or on the days ev_days, bit 1 Monday ... 64 Sunday), its group and name, the
''' misc flags (misc 16 delete after it ran, 32 disabled; misc2 16 delayed action, 128 run after a
''' power failure) and its actions (EventActionClass). The delayed device actions of scene
''' controller buttons and the events of a handheld remote are made this way; Add puts the event
''' into the event engine (EventManager) with a time trigger, a day condition and a device action
''' per device action, and saves it. Made from an event of the engine (New(ev)), it shows that
''' event the same way (for sending the events to a remote).
''' </summary>
Public Class ZWaveEvent

    Public evref As Integer
    Public Name As String = ""
    Public group As String = ""
    Public actions As New Collection
    Public ev_abs_time As Integer = trigger_type_values.TYPE_TIME
    Public ev_days As Integer = 127
    Public ev_time As Date
    Public ev_date As String = ""
    Public misc As Integer
    Public misc2 As Integer
    ''' <summary>
    ''' The conditions of the event; the engine's conditions are triggers, so this is not used.
    ''' </summary>
    Public ev_conditions As Object
    ''' <summary>
    ''' The engine's event this one was made from or added as; Nothing before Add.
    ''' </summary>
    Public Source As EventClass

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The Z-Wave view of an event of the engine: its time trigger, day condition, flags, group
    ''' and device actions.
    ''' </summary>
    Public Sub New(ByVal ev As EventClass)
        Source = ev
        If ev Is Nothing Then Exit Sub
        evref = ev.evRef
        Name = If(ev.Name, "")
        If ev.EvGroup IsNot Nothing Then group = If(ev.EvGroup.Group, "")
        If ev.MiscCheck(evMISC.DISABLED) Then misc = misc Or 32
        If ev.MiscCheck(evMISC.DEL_AFTER_TRIG) Then misc = misc Or 16
        If ev.MiscCheck(evMISC.DELAYED_ACTION) Then misc2 = misc2 Or 16
        If ev.MiscCheck(evMISC.INCLUDE_PF) Then misc2 = misc2 Or 128
        ev_abs_time = -1
        For Each t As EvTrig_BASE In ev.Triggers.GetAll
            If TypeOf t Is EvTrig_TIME Then
                ev_abs_time = trigger_type_values.TYPE_TIME
                ev_time = CType(t, EvTrig_TIME).ev_time
            ElseIf TypeOf t Is EvTrig_DATE_DAY Then
                Dim d As EvTrig_DATE_DAY = CType(t, EvTrig_DATE_DAY)
                If d.TriggerSubType = 4 AndAlso d.GetDOW > 0 Then ev_days = d.GetDOW
                If d.TriggerSubType = 1 AndAlso d.GetDates.Count > 0 Then ev_date = d.GetDates(0)
            End If
        Next
        For Each a As EvAct_BASE In ev.GetEventActions
            Dim da As EvACT_DEVICE = TryCast(a, EvACT_DEVICE)
            If da Is Nothing Then Continue For
            For Each entry As DictionaryEntry In da.devices
                Dim dva As EvACT_DEVICE.clsDevAction = TryCast(entry.Value, EvACT_DEVICE.clsDevAction)
                If dva Is Nothing Then Continue For
                Dim act As New EventActionClass
                act.action_type = action_type_value.ACTION_DEVICE
                act.evref = evref
                act.action_order = actions.Count + 1
                act.device_refs = dva.dvRef.ToString
                Select Case dva.ControlValue
                    Case 0 : act.device_command = 3
                    Case 255 : act.device_command = 2
                    Case Else
                        act.device_command = 4
                        act.device_dimto = device_dimto_value.DIMTO_ABSOLUTE
                        act.device_dimval = CInt(dva.ControlValue)
                End Select
                actions.Add(act)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Puts the event into the event engine and saves it: a time trigger at ev_time (on ev_date,
    ''' or today), the date or the days as a condition, the flags, the group (made when missing)
    ''' and a device action per device of each device action (on 255, off 0, or the dim level).
    ''' Actions of other kinds have no counterpart in the engine and are left out (logged).
    ''' Returns the engine's event.
    ''' </summary>
    Public Function Add() As EventClass
        Dim ev As New EventClass
        ev.evRef = If(evref > 0, evref, EventManager.GenEvRef())
        evref = ev.evRef
        If ev.Actions Is Nothing Then ev.Actions = New clsActionsInEvent(ev.evRef)

        Dim at As Date = Date.Today
        If Not String.IsNullOrEmpty(ev_date) AndAlso IsDate(ev_date) Then at = CDate(ev_date).Date
        at = at.Add(ev_time.TimeOfDay)
        If ev_abs_time = trigger_type_values.TYPE_TIME Then
            Dim t As New EvTrig_TIME
            t.TriggerSubType = 1
            t.ev_time = at
            ev.Triggers.Add(t, 0)
            Dim day As EvTrig_DATE_DAY = Nothing
            If Not String.IsNullOrEmpty(ev_date) Then
                day = CType(EventManager.CreateTrigger(TRIGGER_TYPE.TYPE_DATE_DAY), EvTrig_DATE_DAY)
                day.TriggerSubType = 1
                day.AddSingleDate(at.Date)
            ElseIf ev_days > 0 AndAlso (ev_days And Global_Enums.HSDAY.All_Days) <> Global_Enums.HSDAY.All_Days Then
                day = CType(EventManager.CreateTrigger(TRIGGER_TYPE.TYPE_DATE_DAY), EvTrig_DATE_DAY)
                day.TriggerSubType = 4
                day.SetDOW(ev_days)
            End If
            If day IsNot Nothing Then
                day.Condition = True
                ev.Triggers.Add(day, 1)
            End If
        End If

        If (misc And 32) <> 0 Then ev.Misc_Set(evMISC.DISABLED)
        If (misc And 16) <> 0 Then ev.Misc_Set(evMISC.DEL_AFTER_TRIG)
        If (misc2 And 16) <> 0 Then ev.Misc_Set(evMISC.DELAYED_ACTION)
        If (misc2 And 128) <> 0 Then ev.Misc_Set(evMISC.INCLUDE_PF)

        Dim order As Integer = 0
        For Each o As Object In actions
            Dim act As EventActionClass = TryCast(o, EventActionClass)
            If act Is Nothing Then Continue For
            If act.action_type <> action_type_value.ACTION_DEVICE Then
                WriteMon("Z-Wave Warning", "Event " & Name & ": its " & act.action_type.ToString & " action has no counterpart in the event engine and is left out.", "")
                Continue For
            End If
            Dim level As Double
            Select Case act.device_command
                Case 2 : level = 255
                Case 3 : level = 0
                Case Else : level = act.device_dimval
            End Select
            Dim da As New EvACT_DEVICE
            For Each r As String In If(act.device_refs, "").Split(","c)
                Dim dvRef As Integer
                If Not Integer.TryParse(r.Trim, dvRef) OrElse GetDeviceByRef(dvRef) Is Nothing Then Continue For
                Dim dva As New EvACT_DEVICE.clsDevAction
                dva.dvRef = dvRef
                dva.ControlValue = level
                da.DVAdd(dva)
            Next
            da.evRef = ev.evRef
            da.Action_Order = order
            order += 1
            ev.Actions.Add(da)
        Next

        If Not String.IsNullOrEmpty(group) Then
            Dim g As EventGroup = Nothing
            Try
                g = EventManager.GetEvGroup(group)
            Catch ex As Exception
                g = Nothing
            End Try
            If g Is Nothing Then
                g = New EventGroup
                g.Group = group
                Try
                    EventManager.AddGroup(g)
                Catch ex As Exception
                End Try
            End If
            ev.SetEvGroup = g.Ref
            EventManager.EvGroupChangeCheck(ev, "")
        End If
        ev.Name = If(String.IsNullOrEmpty(Name), EventManager.MakeNameUnique(""), Name)

        EventManager.AddEvent(ev)
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEvents, ev, 0)
        Source = ev
        Return ev
    End Function

End Class
