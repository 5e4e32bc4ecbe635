' Shared helpers that look up events and event groups through Global_Vars2.EventManager by
' reference number and hand back parts of them in forms a UI layer can use directly: flags,
' "checked" strings, span-wrapped text, NameValue lists and split timespans. Every method except
' speaker_clients wraps its lookups in Try/Catch and turns any failure into a default (False,
' Nothing, an empty string or an empty list), so a missing event, group or trigger never raises.
' Triggers and group conditions are addressed by an index plus a group index converted with
' CShort, and several methods take a flag that picks between an event's Triggers and a group's
' GlobalConditions. The class keeps no state of its own, but trig_if_edit, gcond_if_edit and
' trigger_set_condition change the trigger they look up.
Imports Scheduler.Classes
Partial Module Global_UtilsHS4

    Partial Public NotInheritable Class functions

        ''' <summary>
        ''' A missing event makes the chained MiscCheck call throw, and the Catch returns False, so
        ''' an unknown reference reads as disabled rather than enabled.
        ''' </summary>
        Public Shared Function event_enabled(ByVal evref As Integer) As Boolean
            Try
                Return Not Global_Vars2.EventManager.GetEvent(evref).MiscCheck(evMISC.DISABLED)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Bracketed because Event is a VB keyword. Returns whatever GetEvent returns, and Nothing
        ''' when that call throws.
        ''' </summary>
        Public Shared Function [event](ByVal ref As Integer) As EventClass
            Dim ev As EventClass = Nothing
            Try
                ev = Global_Vars2.EventManager.GetEvent(ref)
            Catch ex As Exception
            End Try
            Return ev
        End Function

        ''' <summary>
        ''' The reference arrives as text. Non-numeric input makes Convert.ToInt32 throw, which is
        ''' logged to the console and gives "". The bit is cast to evMISC without a range check, and
        ''' a set flag yields "checked", ready to drop into a checkbox attribute.
        ''' </summary>
        Public Shared Function event_misc(ByVal ref As String, ByVal bit As Integer) As String
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(Convert.ToInt32(ref))
                If ev IsNot Nothing AndAlso ev.MiscCheck(CType(bit, evMISC)) Then
                    Return "checked"
                End If
                Return ""
            Catch ex As Exception
                Console.WriteLine("Error in event_misc: " & ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Collects each group's Group text in the order GetAllEvGroups returns them. The list is
        ''' created before the Try, so a failure part way through returns the names gathered so far,
        ''' and the result is never Nothing.
        ''' </summary>
        Public Shared Function event_groups() As List(Of String)
            Dim groups As New List(Of String)
            Try
                Dim all_groups As List(Of EventGroup)
                all_groups = Global_Vars2.EventManager.GetAllEvGroups()
                For Each grp As EventGroup In all_groups
                    groups.Add(grp.Group)
                Next
            Catch ex As Exception
            End Try
            Return groups
        End Function

        ''' <summary>
        ''' Returns Nothing both when GetEvGroup returns Nothing and when it throws.
        ''' </summary>
        Public Shared Function event_group(ByVal groupref As Integer) As EventGroup
            Dim grp As EventGroup = Nothing
            Try
                grp = Global_Vars2.EventManager.GetEvGroup(groupref)
            Catch ex As Exception
            End Try
            Return grp
        End Function

        ''' <summary>
        ''' Returns Nothing rather than an empty array when the event is missing, so callers must
        ''' test for Nothing before using the result.
        ''' </summary>
        Public Shared Function event_actions(ByVal ref As Integer) As EvAct_BASE()
            Try
                Dim ev As EventClass = Nothing
                ev = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Return ev.Actions.GetAll()
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' A missing group makes the chained GlobalActions access throw, and the Catch returns
        ''' Nothing. global_actions_in_use relies on this path.
        ''' </summary>
        Public Shared Function group_actions(ByVal ref As Integer) As EvAct_BASE()
            Try
                Return Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetAll()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same shape as event_triggers, but it reads the group's GlobalConditions collection.
        ''' </summary>
        Public Shared Function group_conditions(ByVal ref As Integer) As EvTrig_BASE()
            Try
                Dim grp As EventGroup = Global_Vars2.EventManager.GetEvGroup(ref)
                If grp IsNot Nothing Then
                    Return grp.GlobalConditions.GetAll()
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Shared Function event_triggers(ByVal ref As Integer) As EvTrig_BASE()
            Try
                Dim ev As EventClass = Nothing
                ev = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Return ev.Triggers.GetAll()
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Any exception from Global_Utils.FormatDate is swallowed and gives an empty string.
        ''' </summary>
        Public Shared Function format_date(ByVal dt As Date) As String
            Try
                Return Global_Utils.FormatDate(dt, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Scans all actions for one whose Action_Order equals order rather than using GetOne. If
        ''' several share an order, the first one in GetAll order is formatted. No match gives "".
        ''' </summary>
        Public Shared Function event_action_format(ByVal ref As Integer, ByVal order As Integer) As String
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    For Each act As EvAct_BASE In ev.Actions.GetAll()
                        If act.Action_Order = order Then
                            Return act.FormatUIBS()
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Unlike event_action_format, this looks the action up with GetOne(order) instead of
        ''' scanning Action_Order. A null anywhere in the chain throws and ends in "".
        ''' </summary>
        Public Shared Function group_action_format(ByVal ref As Integer, ByVal order As Integer) As String
            Try
                Return Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(order).FormatUIBS()
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' CShort throws OverflowException for a groupindex outside -32768..32767, and that is
        ''' caught as "". If GetOne returns Nothing, the FormatUI call throws and also yields ""
        ''' rather than an empty span.
        ''' </summary>
        Public Shared Function gcond_format(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As String
            Try
                Dim grp As EventGroup = Global_Vars2.EventManager.GetEvGroup(ref)
                If grp IsNot Nothing Then
                    Dim trig As EvTrig_BASE = grp.GlobalConditions.GetOne(index, CShort(groupindex))
                    Return "<span>" & trig.FormatUI() & "</span>"
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Mirrors gcond_format for an event's own triggers, with the same overflow and null
        ''' outcomes.
        ''' </summary>
        Public Shared Function event_trigger_format(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As String
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupindex))
                    Return "<span>" & trig.FormatUI() & "</span>"
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' True only when some event in the group (fetched with the "All Types" filter) has a
        ''' TYPE_GLOBAL_CONDITIONS trigger and group_conditions_trigs_in_group(GroupRef, 0) is above
        ''' zero.
        ''' </summary>
        Public Shared Function global_conditions_in_use(ByVal GroupRef As Integer) As Boolean
            Try
                Dim events As List(Of EventClass) = Nothing
                events = Global_Vars2.EventManager.GetEvents(GroupRef, "All Types")
                For Each ev As EventClass In events
                    For Each trig As EvTrig_BASE In ev.Triggers.GetAll()
                        ' The count check does not depend on ev or trig, so it just gates the
                        ' result once any event uses a global-conditions trigger. AndAlso keeps it
                        ' from running for other trigger types.
                        If trig IsNot Nothing AndAlso trig.TriggerType = TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS AndAlso group_conditions_trigs_in_group(GroupRef, 0) > 0 Then
                            Return True
                        End If
                    Next
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stops at the first ACTION_GLOBAL_ACTIONS action found in any event of the group, and its
        ''' answer rests only on whether the group has global actions.
        ''' </summary>
        Public Shared Function global_actions_in_use(ByVal GroupRef As Integer) As Boolean
            Try
                Dim events As List(Of EventClass) = Nothing
                events = Global_Vars2.EventManager.GetEvents(GroupRef, "All Types")
                For Each ev As EventClass In events
                    For Each act As EvAct_BASE In ev.Actions.GetAll()
                        If act IsNot Nothing AndAlso act.Action_Type = ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then
                            ' If group_actions returns Nothing, the Count() extension throws, and
                            ' the outer Catch returns False.
                            If group_actions(GroupRef).Count() > 0 Then
                                Return True
                            End If
                            ' Returns False at the first global-actions reference when the group
                            ' has none, so later events are never examined.
                            Return False
                        End If
                    Next
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Not read-only. It can set Condition on a plugin trigger and set EDIT_TRIGGER on any
        ''' unconfigured trigger, then reports whether EDIT_TRIGGER is set. Calling it for an
        ''' unconfigured trigger therefore always returns True and leaves the flag on.
        ''' </summary>
        Public Shared Function trig_if_edit(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As Boolean
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupindex))
                    If trig IsNot Nothing Then
                        ' Applies only for an index above zero. The inner Try lets a failing
                        ' Condition setter pass without skipping the edit-flag checks below.
                        If index > 0 AndAlso trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                            Try
                                trig.Condition = True
                            Catch ex As Exception
                            End Try
                        End If
                        ' Forcing edit mode here means an unconfigured trigger is always reported
                        ' as editable, even if its flag was clear.
                        If Not trig.TriggerConfigured Then
                            trig.Misc_Set(evTrigMISC.EDIT_TRIGGER)
                        End If
                        If trig.Misc(evTrigMISC.EDIT_TRIGGER) Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Same edit-flag logic as trig_if_edit, applied to a group condition, without the plugin
        ''' Condition step.
        ''' </summary>
        Public Shared Function gcond_if_edit(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As Boolean
            Try
                Dim grp As EventGroup = Global_Vars2.EventManager.GetEvGroup(ref)
                If grp IsNot Nothing Then
                    Dim trig As EvTrig_BASE = grp.GlobalConditions.GetOne(index, CShort(groupindex))
                    If trig IsNot Nothing Then
                        If Not trig.TriggerConfigured Then
                            trig.Misc_Set(evTrigMISC.EDIT_TRIGGER)
                        End If
                        If trig.Misc(evTrigMISC.EDIT_TRIGGER) Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        Public Shared Function is_trig_jui_plugin(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As Boolean
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupindex))
                    ' AndAlso short-circuits, so DirectCast to EvTrig_PLUGIN only runs once
                    ' TriggerType is TYPE_PLUGIN. A failed cast would be caught and give False.
                    If trig IsNot Nothing AndAlso trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN AndAlso DirectCast(trig, EvTrig_PLUGIN).IsJUIPlugin() Then
                        Return True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Actions are addressed by a single index, unlike triggers, which also need a group index.
        ''' </summary>
        Public Shared Function is_act_jui_plugin(ByVal ref As Integer, ByVal index As Integer) As Boolean
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim act As EvAct_BASE = ev.Actions.GetOne(index)
                    If act IsNot Nothing AndAlso act.Action_Type = ACTION_TYPE.ACTION_PLUGIN AndAlso DirectCast(act, EvACT_PLUGIN).IsJUIPlugin() Then
                        Return True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' A missing group makes the chained GetOne call throw, which returns False.
        ''' </summary>
        Public Shared Function is_group_act_jui_plugin(ByVal ref As Integer, ByVal index As Integer) As Boolean
            Try
                Dim act As EvAct_BASE = Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                If act IsNot Nothing AndAlso act.Action_Type = ACTION_TYPE.ACTION_PLUGIN AndAlso DirectCast(act, EvACT_PLUGIN).IsJUIPlugin() Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Parses and formats with the current culture's rules. "t" is the short time pattern, so a
        ''' value at 14:05 gives "14:05" or "2:05 PM" depending on culture. Unparseable text returns
        ''' Nothing rather than "". A null string converts to DateTime.MinValue and so gives
        ''' midnight's short time.
        ''' </summary>
        Public Shared Function to_time(ByVal date_time As String) As String
            Dim time_text As String = Nothing
            Try
                time_text = Convert.ToDateTime(date_time).ToString("t")
            Catch ex As Exception
            End Try
            Return time_text
        End Function

        ''' <summary>
        ''' No Try here, so exceptions from GetSpeakerClientList reach the caller.
        ''' </summary>
        Public Shared Function speaker_clients() As List(Of clsSpeakerClientInfo)
            Return Global_Utils.GetSpeakerClientList()
        End Function

        ''' <summary>
        ''' grpcond picks a group condition or an event trigger. A trigger that is not
        ''' EvTrig_DATE_DAY makes DirectCast throw, giving False. Days 1 to 7 each test one bit of
        ''' the GetDOW mask, bit value 2^(day-1). The codes 8, 9 and 10 test combinations, and any
        ''' other day returns False.
        ''' </summary>
        Public Shared Function trigger_day_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal day As Integer, ByVal grpcond As Boolean) As Boolean
            Try
                Dim trig As EvTrig_DATE_DAY
                If grpcond Then
                    trig = DirectCast(Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CShort(groupid)), EvTrig_DATE_DAY)
                Else
                    trig = DirectCast(Global_Vars2.EventManager.GetEvent(ref).Triggers.GetOne(index, CShort(groupid)), EvTrig_DATE_DAY)
                End If
                If trig IsNot Nothing Then
                    Dim dow As Integer = trig.GetDOW()
                    Select Case day
                        ' Example: dow = 65 (64 + 1) makes day 7 and day 1 True and days 2 to 6
                        ' False.
                        Case 7
                            If (dow And 64) <> 0 Then Return True
                        Case 6
                            If (dow And 32) <> 0 Then Return True
                        Case 5
                            If (dow And 16) <> 0 Then Return True
                        Case 4
                            If (dow And 8) <> 0 Then Return True
                        Case 3
                            If (dow And 4) <> 0 Then Return True
                        Case 2
                            If (dow And 2) <> 0 Then Return True
                        Case 1
                            If (dow And 1) <> 0 Then Return True
                        ' Code 9 needs exactly all seven bits set (127).
                        Case 9
                            If dow = 127 Then Return True
                        ' Code 8 needs exactly the low five bits and nothing else: dow = 31
                        ' passes, but 95 (31 + 64) fails because the comparison is for equality.
                        Case 8
                            If dow = 31 Then Return True
                        ' Code 10 needs both the 64 and 32 bits and ignores the others, so 96 and
                        ' 127 both pass.
                        Case 10
                            If (dow And 64) = 64 And (dow And 32) = 32 Then Return True
                    End Select
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' The inner Try already catches everything, so the outer one never sees an exception. Any
        ''' failure or a missing trigger returns a new empty list, never Nothing.
        ''' </summary>
        Public Shared Function trigger_get_dates(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As List(Of String)
            Try
                Try
                    Dim trig As EvTrig_DATE_DAY
                    If grpcond Then
                        trig = DirectCast(Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CShort(groupid)), EvTrig_DATE_DAY)
                    Else
                        trig = DirectCast(Global_Vars2.EventManager.GetEvent(ref).Triggers.GetOne(index, CShort(groupid)), EvTrig_DATE_DAY)
                    End If
                    If trig IsNot Nothing Then
                        ' Returns the list from GetDates as it is, without wrapping or copying it
                        ' here.
                        Return trig.GetDates()
                    End If
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Writes the given Boolean into the trigger's Condition. A missing event or trigger, or an
        ''' overflowing groupid, leaves nothing changed and reports nothing.
        ''' </summary>
        Public Shared Sub trigger_set_condition(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal condition As Boolean)
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupid))
                    If trig IsNot Nothing Then
                        If condition Then
                            trig.Condition = True
                        Else
                            trig.Condition = False
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Hands the stored trigger, its type, "NAME", iscondition and True to GetFullTriggerList.
        ''' When the event or trigger is missing, an empty list comes back.
        ''' </summary>
        Public Shared Function trigger_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal iscondition As Boolean) As List(Of NameValue)
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupid))
                    If trig IsNot Nothing Then
                        Return GetFullTriggerList(trig.TriggerType, trig, "NAME", iscondition, True)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return New List(Of NameValue)
        End Function

        Public Shared Function condition_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As List(Of NameValue)
            Try
                Dim trig As EvTrig_BASE = Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CShort(groupindex))
                ' With no condition at that slot, -1 is cast to TRIGGER_TYPE so the list can still
                ' be built without reading from Nothing.
                Dim trig_type As TRIGGER_TYPE = If(trig Is Nothing, CType(-1, TRIGGER_TYPE), trig.TriggerType)
                ' Unlike trigger_list, this passes Nothing as the trigger and fixes the flags to
                ' True and False.
                Return GetFullTriggerList(trig_type, Nothing, "NAME", True, False)
            Catch ex As Exception
                Return New List(Of NameValue)
            End Try
        End Function

        ''' <summary>
        ''' The list is built before the Try, so an exception mid-loop returns the entries already
        ''' added.
        ''' </summary>
        Public Shared Function sub_trigger_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal isgroupcond As Boolean) As List(Of NameValue)
            Dim list As New List(Of NameValue)
            Try
                Dim trig As EvTrig_BASE
                If isgroupcond Then
                    trig = Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CShort(groupid))
                Else
                    trig = Global_Vars2.EventManager.GetEvent(ref).Triggers.GetOne(index, CShort(groupid))
                End If
                If trig IsNot Nothing Then
                    If trig.SubTriggerCount > 0 Then
                        ' Sub-trigger numbers are 1-based, and each entry's Value is its number as
                        ' text.
                        For i As Integer = 1 To trig.SubTriggerCount
                            Dim sub_name As String = trig.SubTriggerName(i)
                            ' Blank names are skipped, so the Values can have gaps: a count of 3
                            ' with name 2 blank gives Values "1" and "3".
                            If sub_name <> "" Then
                                Dim nv As New NameValue
                                nv.Name = sub_name
                                nv.Value = CStr(i)
                                ' Marks the entry whose number equals the trigger's current
                                ' TriggerSubType so the UI can pre-select it.
                                If i = trig.TriggerSubType Then
                                    nv.Selected = True
                                End If
                                list.Add(nv)
                            End If
                        Next
                    End If
                    Return list
                End If
            Catch ex As Exception
            End Try
            Return list
        End Function

        Public Shared Function trigger_format_device_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As String
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupid))
                    If trig IsNot Nothing Then
                        ' DirectCast throws for a trigger of another type instead of yielding
                        ' Nothing. The Catch turns that into "".
                        Dim dv_trig As EvTrig_DEVICE_VALUE = DirectCast(trig, EvTrig_DEVICE_VALUE)
                        If dv_trig IsNot Nothing Then
                            Return dv_trig.DeviceTimeSpanFormatted()
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Function trigger_format_recurring_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As String
            Try
                Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupid))
                    If trig IsNot Nothing Then
                        ' Same as the device version: a non-recurring trigger makes the cast
                        ' throw, and the result is "".
                        Dim rec_trig As EvTrig_RECURRING = DirectCast(trig, EvTrig_RECURRING)
                        If rec_trig IsNot Nothing Then
                            Return rec_trig.RecurringimeSpanFormatted()
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' values is created before the Try, so on any failure it is returned with whatever
        ''' defaults timespanvalues gives its fields. GetDeviceTimeSpan is called once per
        ''' component.
        ''' </summary>
        Public Shared Function trigger_device_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As timespanvalues
            Dim values As New timespanvalues
            Try
                Dim trig As EvTrig_BASE
                If grpcond Then
                    trig = Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CShort(groupid))
                Else
                    trig = Global_Vars2.EventManager.GetEvent(ref).Triggers.GetOne(index, CShort(groupid))
                End If
                If trig IsNot Nothing Then
                    Dim dv_trig As EvTrig_DEVICE_VALUE = DirectCast(trig, EvTrig_DEVICE_VALUE)
                    If dv_trig IsNot Nothing Then
                        ' TimeSpan components split the span instead of totalling it. 1 day 2 h 3
                        ' min 4 s gives days 1, hours 2 (0–23), minutes 3 and seconds 4, and
                        ' milliseconds are dropped.
                        values.days = dv_trig.GetDeviceTimeSpan().Days
                        values.hours = dv_trig.GetDeviceTimeSpan().Hours
                        values.minutes = dv_trig.GetDeviceTimeSpan().Minutes
                        values.seconds = dv_trig.GetDeviceTimeSpan().Seconds
                    End If
                End If
            Catch ex As Exception
            End Try
            Return values
        End Function

        ''' <summary>
        ''' Mirrors trigger_device_timespan for a recurring interval. For example, 90 minutes gives
        ''' hours 1 and minutes 30.
        ''' </summary>
        Public Shared Function trigger_recurring_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As timespanvalues
            Dim values As New timespanvalues
            Try
                Dim trig As EvTrig_BASE
                If grpcond Then
                    trig = Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CShort(groupid))
                Else
                    trig = Global_Vars2.EventManager.GetEvent(ref).Triggers.GetOne(index, CShort(groupid))
                End If
                If trig IsNot Nothing Then
                    Dim rec_trig As EvTrig_RECURRING = DirectCast(trig, EvTrig_RECURRING)
                    If rec_trig IsNot Nothing Then
                        values.days = rec_trig.GetRecurringInterval().Days
                        values.hours = rec_trig.GetRecurringInterval().Hours
                        values.minutes = rec_trig.GetRecurringInterval().Minutes
                        values.seconds = rec_trig.GetRecurringInterval().Seconds
                    End If
                End If
            Catch ex As Exception
            End Try
            Return values
        End Function

        ''' <summary>
        ''' Returns the layout from BuildValueSelectionUI, passing allow_any through. A missing
        ''' trigger, a missing event or group, or a trigger that is not a device-value trigger all
        ''' end in Nothing.
        ''' </summary>
        Public Shared Function trigger_build_value_ui(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal allow_any As Boolean, ByVal grpcond As Boolean) As EvTrig_DEVICE_VALUE.ui_layout
            Try
                Dim trig As EvTrig_BASE
                If grpcond Then
                    trig = Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CShort(groupid))
                Else
                    trig = Global_Vars2.EventManager.GetEvent(ref).Triggers.GetOne(index, CShort(groupid))
                End If
                If trig IsNot Nothing Then
                    Dim dv_trig As EvTrig_DEVICE_VALUE = DirectCast(trig, EvTrig_DEVICE_VALUE)
                    If dv_trig IsNot Nothing Then
                        Return dv_trig.BuildValueSelectionUI(allow_any)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

    End Class

End Module
