' Static lookup helpers for the scheduler's trigger and action pages. Each one finds one trigger
' or action and returns a single setting, a name/value list or generated markup. The lookup uses
' either an event's own Triggers/Actions or, when grpcond/grpact is True, the global
' conditions/actions of the event group with that ref. Each public helper catches its exceptions
' and returns a neutral default (Nothing, False, 0, "" or an empty or placeholder list), so a
' missing event, a bad index or a wrong item type never reaches the caller. GetFullTriggerList
' calls Util_TriggerNameUIStart once per TRIGGER_TYPE value to build the trigger/condition
' dropdown.
Imports System.Runtime.InteropServices
Imports System.Diagnostics.CodeAnalysis
Imports Scheduler.clsJSONDataHelper
Imports System.Collections.Concurrent
Imports Scheduler.clsDeviceReference
Imports Scheduler.Classes
Imports Scriban
Imports Newtonsoft.Json
Imports HomeSeerAPI

Partial Module Global_UtilsHS4
    Partial Public NotInheritable Class functions


#Region "Counter Trigger Functions"

        ''' <summary>
        ''' Returns the counter name of a counter trigger, or Nothing. If the item at (index,
        ''' groupid) is some other trigger type, the implicit narrowing assignment to r throws, and
        ''' the Catch turns that into Nothing as well.
        ''' </summary>
        Public Shared Function trigger_counter_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As String
            Dim t As Classes.EvTrig_BASE = Nothing
            Try
                Dim r As EvTrig_COUNTER = Nothing
                If grpcond Then
                    ' A ref with no matching group (or event, below) throws a
                    ' NullReferenceException when GetOne is called on it; the Catch handles this
                    ' instead of a null test.
                    t = EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, groupid)
                Else
                    t = EventManager.GetEvent(ref).Triggers.GetOne(index, groupid)
                End If
                If t Is Nothing Then Return Nothing
                r = t
                If r Is Nothing Then Return Nothing
                Return r.mvarCounterName
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Event triggers only; there is no group-condition variant. Return Nothing from a Double
        ''' function yields 0, so a missing event, a missing trigger and an exception all give 0.
        ''' </summary>
        Public Shared Function trigger_counter_value(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As Double
            Try
                Dim e As EventClass = EventManager.GetEvent(ref)
                If e Is Nothing Then Return Nothing
                ' groupid is narrowed with CShort, so a value outside the Short range throws
                ' OverflowException and the function returns 0.
                Dim t As Classes.EvTrig_BASE = e.Triggers.GetOne(index, CShort(groupid))
                If t Is Nothing Then Return Nothing
                Dim L As EvTrig_COUNTER = t
                If L Is Nothing Then Return Nothing
                Return L.Value_Trigger
            Catch ex As Exception
                Return 0
            End Try
        End Function

#End Region
#Region "Timer Trigger Functions"

        ''' <summary>
        ''' Same lookup as trigger_counter_selected, but narrows to a timer trigger and returns its
        ''' TimerName.
        ''' </summary>
        Public Shared Function trigger_timer_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As String
            Dim t As Classes.EvTrig_BASE = Nothing
            Try
                Dim r As EvTrig_TIMER = Nothing
                If grpcond Then
                    t = EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, groupid)
                Else
                    t = EventManager.GetEvent(ref).Triggers.GetOne(index, groupid)
                End If
                If t Is Nothing Then Return Nothing
                r = t
                If r Is Nothing Then Return Nothing
                Return r.TimerName
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Fills a freshly constructed timespanvalues from the timer's interval. On any failure it
        ''' returns that same object with whatever defaults its constructor sets, never Nothing.
        ''' </summary>
        Public Shared Function trigger_timer_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As timespanvalues
            Dim t As Classes.EvTrig_BASE = Nothing
            Dim p As New timespanvalues()
            Try
                If grpcond Then
                    t = EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, groupid)
                Else
                    t = EventManager.GetEvent(ref).Triggers.GetOne(index, groupid)
                End If
                If t Is Nothing Then Return p
                Dim r As EvTrig_TIMER = t
                If r Is Nothing Then Return p
                ' GetTimerTimespan is called once per field, so the four parts are read from four
                ' separate calls. Days, Hours, Minutes and Seconds are copied one field each.
                p.days = r.GetTimerTimespan.Days
                p.hours = r.GetTimerTimespan.Hours
                p.minutes = r.GetTimerTimespan.Minutes
                p.seconds = r.GetTimerTimespan.Seconds
                Return p
            Catch ex As Exception
                Return p
            End Try
        End Function

#End Region
#Region "Voice Recognition Trigger Functions"

        ''' <summary>
        ''' Reports whether the voice-recognition trigger lists the speaker client given by host and
        ''' instance. The match is done by IsSpeakerSelected; every failure path answers False.
        ''' </summary>
        Public Shared Function trigger_vr_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpcond As Boolean) As Boolean
            Dim t As Classes.EvTrig_BASE = Nothing
            Try
                Dim r As Classes.EvTrig_VOICE_REC = Nothing
                If grpcond Then
                    t = EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, groupid)
                Else
                    t = EventManager.GetEvent(ref).Triggers.GetOne(index, groupid)
                End If
                If t Is Nothing Then Return False
                r = t
                If r Is Nothing Then
                    Return False
                Else
                    Return r.IsSpeakerSelected(speaker_host, speaker_instance)
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Event triggers only. Unlike the other lookups it checks the event for Nothing
        ''' explicitly, and each miss returns "" rather than Nothing, so the caller can show the
        ''' phrase as text with no null check.
        ''' </summary>
        Public Shared Function trigger_vr_phrase(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As String
            Dim t As Classes.EvTrig_BASE = Nothing
            Try
                Dim r As EvTrig_VOICE_REC = Nothing
                Dim evt As EventClass = EventManager.GetEvent(ref)
                If evt Is Nothing Then Return ""
                t = evt.Triggers.GetOne(index, groupid)
                If t Is Nothing Then Return ""
                r = t
                If r Is Nothing Then
                    Return ""
                Else
                    Return r.VoiceCommand
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the trigger's VRConfirm flag; a missing group, event or trigger, or a non-voice
        ''' trigger, gives False.
        ''' </summary>
        Public Shared Function trigger_vr_confirm(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As Boolean
            Dim t As Classes.EvTrig_BASE = Nothing
            Try
                Dim r As EvTrig_VOICE_REC = Nothing
                If grpcond Then
                    t = EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, groupid)
                Else
                    t = EventManager.GetEvent(ref).Triggers.GetOne(index, groupid)
                End If
                If t Is Nothing Then Return False
                r = t
                If r Is Nothing Then
                    Return False
                Else
                    Return r.VRConfirm
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Asks the trigger to render its own editor. It passes a suffix that keeps the controls of
        ''' different triggers apart on one page.
        ''' </summary>
        Public Shared Function trigger_build_ui(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As String
            Try
                Dim t As Classes.EvTrig_BASE = Nothing
                If grpcond Then
                    ' CShort narrows the group id here as well, so an id beyond the Short range
                    ' ends in the Catch and an empty string.
                    t = EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CShort(groupid))
                Else
                    t = EventManager.GetEvent(ref).Triggers.GetOne(index, CShort(groupid))
                End If
                If t Is Nothing Then Return ""
                ' Suffix format: with evRef 12, TriggerGroupID 3 and index 0 the trigger receives
                ' "_12_G3_T0". The event ref and group come from the trigger object, while the
                ' position comes from the index argument.
                Return t.BuildUI("_" & t.evRef.ToString & "_G" & t.TriggerGroupID.ToString & "_T" & index.ToString)
            Catch ex As Exception
            End Try
            Return ""
        End Function


        ''' <summary>
        ''' Builds the dropdown entries of every trigger or condition type, marking the one that
        ''' matches eTT (and, for plugins, Trig) as selected. An eTT outside the enum means nothing
        ''' is chosen yet, and a "-1" placeholder entry is put first.
        ''' </summary>
        Private Shared Function GetFullTriggerList(ByVal eTT As Classes.TRIGGER_TYPE, ByRef Trig As EvTrig_BASE, ByVal sName As String, ByVal ConditionsOnly As Boolean, ByVal AllowGlobalCond As Boolean) As List(Of NameValue)
            ' sName is only given a default here and is not read again below.
            If StringIsNullOrEmpty(sName) Then sName = "GetTriggerList"
            Dim FoundDefG As Boolean = False
            Dim ShowOnlyConds As Boolean = False
            ' ShowOnlyConds decides how the selection is made further down. For the
            ' global-conditions type it follows AllowGlobalCond. Any other defined type sets it
            ' True, and an undefined eTT sets it False.
            If eTT = TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS Then
                If AllowGlobalCond Then
                    ShowOnlyConds = True
                Else
                    ShowOnlyConds = False
                End If
            ElseIf System.Enum.IsDefined(GetType(TRIGGER_TYPE), eTT) Then
                ShowOnlyConds = True
            Else
                ShowOnlyConds = False
            End If
            Dim L As New List(Of NameValue)
            ' The placeholder text depends on the sign of the undefined value: a negative eTT
            ' gives "(Choose a Condition)", and zero or above gives "(Choose a Trigger or
            ' Condition)". In both cases the value is "-1".
            If Not System.Enum.IsDefined(GetType(TRIGGER_TYPE), eTT) Then
                Dim [iN] As Integer = Convert.ToInt32(eTT)
                Dim nvv As New NameValue
                If [iN] < 0 Then
                    nvv.Name = "(Choose a Condition)"
                Else
                    nvv.Name = "(Choose a Trigger or Condition)"
                End If
                nvv.Value = "-1"
                L.Add(nvv)
            End If
            ' Each enum value is handed to Util_TriggerNameUIStart. It can return an empty array,
            ' one entry for a built-in type, or many entries for the plugin type.
            For Each it As Integer In System.Enum.GetValues(GetType(TRIGGER_TYPE))
                Dim E() As structTNUI = Util_TriggerNameUIStart(it, ConditionsOnly, AllowGlobalCond)
                If Not E Is Nothing Then
                    If E.Length < 1 Then Continue For
                    For Each E1 As structTNUI In E
                        FoundDefG = False
                        If E1.Text Is Nothing OrElse String.IsNullOrEmpty(E1.Text.Trim) Then Continue For
                        Dim ae As New NameValue()
                        ae.Name = E1.Text
                        Dim ShowIt As Boolean = False
                        If StringIsNullOrEmpty(ae.Name) Then Continue For
                        If E1.Trigger = TRIGGER_TYPE.TYPE_PLUGIN Then
                            If E1.PlugIn Is Nothing Then E1.PlugIn = ""
                            If E1.PlugInInst Is Nothing Then E1.PlugInInst = ""
                            ' A plugin entry's value joins plugin id, instance and trigger number.
                            ' Plugin "P", an empty instance and trigger 2 give "P::_2" minus
                            ' nothing extra, i.e. "P:" & "" & "_2" = "P:_2". Built-in types use
                            ' their numeric enum value instead.
                            ae.Value = E1.PlugIn.Trim & ":" & E1.PlugInInst.Trim & "_" & E1.Plug_Trigger.ToString
                        Else
                            Dim [iN] As Integer = Convert.ToInt32(E1.Trigger)
                            ae.Value = [iN].ToString
                        End If
                        If ShowOnlyConds Then
                            ' For a built-in eTT, the entry whose type equals eTT is selected. For
                            ' the plugin type the comparison is by name: Trig must itself be a
                            ' plugin trigger. Its trigger name, looked up by mvarTI.TANumber, must
                            ' equal the entry text after trimming and lowercasing both.
                            If eTT <> TRIGGER_TYPE.TYPE_PLUGIN Then
                                If eTT = E1.Trigger Then FoundDefG = True
                            Else
                                If Not Trig Is Nothing AndAlso Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                                    Dim Trig1 As EvTrig_PLUGIN = Trig
                                    If Trig1.PlugTriggerName(Trig1.mvarTI.TANumber).Trim.ToLower = ae.Name.Trim.ToLower Then
                                        FoundDefG = True
                                    End If
                                End If
                            End If
                            ShowIt = True
                        Else
                            ' Without ShowOnlyConds, an entry is selected only when its type value
                            ' is -1.
                            If Convert.ToInt32(E1.Trigger) = (-1) Then
                                FoundDefG = True
                                ShowIt = True
                            End If
                        End If
                        If FoundDefG Then ae.Selected = True
                        ' Every entry with non-blank text is added whether or not it was selected;
                        ' ShowIt does not affect the list.
                        L.Add(ae)
                    Next
                End If
            Next
            Return L
        End Function

        ''' <summary>
        ''' Lists the dropdown entries for one trigger type. It creates a sample trigger of that
        ''' type so it can ask for its name and whether it can act as a trigger or a condition. It
        ''' returns an empty array for an undefined type, for global conditions when GlobalCond is
        ''' False, or when creation fails.
        ''' </summary>
        Private Shared Function Util_TriggerNameUIStart(ByVal TT As TRIGGER_TYPE, ByVal ConditionsOnly As Boolean, ByVal GlobalCond As Boolean) As structTNUI()
            Dim EvTrig As EvTrig_BASE = Nothing
            Dim lst As New List(Of structTNUI)
            If Not System.Enum.IsDefined(GetType(TRIGGER_TYPE), TT) Then Return lst.ToArray
            If TT = TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS And Not GlobalCond Then Return lst.ToArray
            Try
                EvTrig = EventManager.CreateTrigger(TT)
            Catch ex As Exception
                EvTrig = Nothing
            End Try
            If EvTrig Is Nothing Then Return lst.ToArray
            ' The plugin type expands to one entry per trigger that each loaded plugin interface
            ' offers. That is why it returns its own list here and skips the single-entry path at
            ' the end.
            If TT = TRIGGER_TYPE.TYPE_PLUGIN Then
                If gHSPI Is Nothing Then Return lst.ToArray
                Dim x As Integer = 0
                If gHSPI.IOobjs Is Nothing Then Return lst.ToArray
                If gHSPI.IOobjs.Count < 1 Then Return lst.ToArray
                Dim hcp As AbstractPluginHolder = Nothing
                For I As Integer = 0 To gHSPI.IOobjs.Count - 1
                    hcp = gHSPI.IOobjs.Values(I)
                    If hcp Is Nothing Then Continue For
                    ' Holders that are Nothing or have no interface are skipped before any of
                    ' their trigger members are read.
                    If hcp.HasNoInterface Then Continue For
                    x += 1
                    Try
                        ' When listing triggers, plugins with no triggers are skipped entirely.
                        ' When listing conditions they are still scanned, because HasConditions is
                        ' asked per trigger number below.
                        If Not ConditionsOnly AndAlso Not hcp.HasTriggers Then Continue For
                        Try
                            ' Plugin trigger numbers start at 1 and run to TriggerCount inclusive.
                            ' The inner Try means an exception from TriggerCount or HasConditions
                            ' ends the scan of this plugin only, and the next plugin is still
                            ' read.
                            For C As Integer = 1 To hcp.TriggerCount
                                If ConditionsOnly AndAlso Not hcp.HasConditions(C) Then Continue For
                                Dim E1 As New structTNUI
                                Try
                                    E1.Text = hcp.TriggerName(C)
                                    ' The plugin is identified by PluginId when it is not empty,
                                    ' and otherwise by PluginName. This text becomes the part
                                    ' before the colon in GetFullTriggerList's value.
                                    If hcp.PluginId <> "" Then
                                        E1.PlugIn = hcp.PluginId
                                    Else
                                        E1.PlugIn = hcp.PluginName
                                    End If
                                    ' A Nothing instance name is replaced with "" on the holder
                                    ' itself, not just on the entry.
                                    If hcp.InstanceName Is Nothing Then hcp.InstanceName = ""
                                    E1.PlugInInst = hcp.InstanceName
                                    E1.Trigger = Convert.ToInt32(TT)
                                    E1.Plug_Trigger = C
                                    E1.SubTrigger = 0
                                Catch ex As Exception
                                    ' An exception while reading one trigger's details clears the
                                    ' text, and the check below then drops that entry only.
                                    E1.Text = Nothing
                                End Try
                                If E1.Text Is Nothing OrElse String.IsNullOrEmpty(E1.Text.Trim) Then Continue For
                                lst.Add(E1)
                            Next
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try
                Next
                Return lst.ToArray
            End If
            If ConditionsOnly Then
                ' For built-in types the sample trigger decides membership: HasConditions(Nothing)
                ' when conditions are wanted, HasTriggers otherwise. A type that fails the test
                ' contributes no entry.
                If Not EvTrig.HasConditions(Nothing) Then Return lst.ToArray
            Else
                If Not EvTrig.HasTriggers Then Return lst.ToArray
            End If
            Dim E As New structTNUI
            E.Text = EvTrig.TriggerName
            E.Trigger = Convert.ToInt32(TT)
            E.SubTrigger = 0
            lst.Add(E)
            Return lst.ToArray
        End Function

#Region "Action Then Functions"

        ''' <summary>
        ''' True when the action at array position index is flagged for editing or is not yet
        ''' configured, which tells the page to show it in edit mode. Return Nothing from a Boolean
        ''' yields False. An index past the end throws and also ends in False.
        ''' </summary>
        Public Shared Function action_then_edit(ByVal ref As Integer, ByVal index As Integer) As Boolean
            Try
                Dim e As EventClass = EventManager.GetEvent(ref)
                If e Is Nothing Then Return Nothing
                Dim actlist As EvAct_BASE() = e.Actions.GetAll
                If actlist.Count > 0 Then
                    ' Or evaluates both sides, so MiscCheck and ActionConfigured are both read
                    ' even when the first is True.
                    Return actlist(index).MiscCheck(evActMISC.EDIT_ACTION) Or Not actlist(index).ActionConfigured
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Group version of action_then_edit. It looks the action up with GetOne(index) rather than
        ''' by array position, and a missing group or action ends in the Catch and False.
        ''' </summary>
        Public Shared Function group_action_then_edit(ByVal ref As Integer, ByVal index As Integer) As Boolean
            Try
                Dim e As Classes.EvAct_BASE = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Return e.MiscCheck(evActMISC.EDIT_ACTION) Or Not e.ActionConfigured
            Catch ex As Exception
            End Try
            Return False
        End Function

#End Region
#Region "Action List Functions"

        ''' <summary>
        ''' Builds the action-type dropdown for the event's action at array position index. The
        ''' action's own type is passed so it can be marked. With no actions at all it passes -1 and
        ''' Nothing, so the list is built with no current action.
        ''' </summary>
        Public Shared Function action_list(ByVal ref As Integer, ByVal index As Integer) As List(Of NameValue)
            Try
                Dim e As EventClass = EventManager.GetEvent(ref)
                If e Is Nothing Then Return New List(Of NameValue)
                Dim actlist As EvAct_BASE() = e.Actions.GetAll
                If actlist.Count > 0 Then
                    Dim eba As EvAct_BASE = actlist(index)
                    ' ActionAdvancedMode is set on the action object before the list is built, so
                    ' this call changes that action's state as well as reading it.
                    eba.ActionAdvancedMode = True
                    ' The final True marks the list as being for an event; group_action_list
                    ' passes False.
                    Return GetFullActionList(eba.Action_Type, eba, True)
                Else
                    Dim EBE As EvAct_BASE = Nothing
                    Return GetFullActionList(-1, EBE, True)
                End If
            Catch ex As Exception
            End Try
            Return New List(Of NameValue)
        End Function

        ''' <summary>
        ''' Group version of action_list. It does not set ActionAdvancedMode, and it passes False as
        ''' the last argument of GetFullActionList.
        ''' </summary>
        Public Shared Function group_action_list(ByVal ref As Integer, ByVal index As Integer) As List(Of NameValue)
            Try
                Dim evg As EventGroup = EventManager.GetEvGroup(ref)
                If evg Is Nothing Then Return New List(Of NameValue)
                Dim actlist As EvAct_BASE() = evg.GlobalActions.GetAll
                If actlist.Count > 0 Then
                    Dim eba As EvAct_BASE = actlist(index)
                    Return GetFullActionList(eba.Action_Type, eba, False)
                Else
                    Dim EBE As EvAct_BASE = Nothing
                    Return GetFullActionList(-1, EBE, False)
                End If
            Catch ex As Exception

            End Try
            Return New List(Of NameValue)
        End Function

#End Region
#Region "Actions SPEAK & PLAY AUDIO Functions"

        ''' <summary>
        ''' Reports whether a speak action targets the speaker client given by host and instance. A
        ''' non-speak action throws on the narrowing assignment and ends in False.
        ''' </summary>
        Public Shared Function action_speak_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpact As Boolean) As Boolean
            Dim t As EvAct_BASE = Nothing
            Try
                If grpact Then
                    t = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    t = EventManager.GetEvent(ref).Actions.GetOne(index)
                End If
                If t Is Nothing Then Return False
                Dim r As EvACT_SPEAK = t
                If r Is Nothing Then
                    ' Return Nothing in a Boolean function yields False, the same as the other
                    ' miss paths.
                    Return Nothing
                Else
                    Return r.IsSpeakerSelected(speaker_host, speaker_instance)
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns the speak action's SCList as the action exposes it. Misses return a new empty
        ''' list, so callers can loop over the result without a null check.
        ''' </summary>
        Public Shared Function action_speak_selected_speaker_clients(ByVal ref As Integer, ByVal index As Integer, ByVal grpact As Boolean) As List(Of clsSpeakerClientInfo)
            Dim t As EvAct_BASE = Nothing
            Try
                If grpact Then
                    t = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    t = EventManager.GetEvent(ref).Actions.GetOne(index)
                End If
                If t Is Nothing Then Return New List(Of clsSpeakerClientInfo)

                Dim r As EvACT_SPEAK = t
                If r Is Nothing Then Return New List(Of clsSpeakerClientInfo)

                Return r.SCList
            Catch ex As Exception
            End Try
            Return New List(Of clsSpeakerClientInfo)
        End Function

        ''' <summary>
        ''' Here t is declared as the play-audio type, so the narrowing happens in the assignment
        ''' itself. Any other action type throws and gives False.
        ''' </summary>
        Public Shared Function action_audio_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpact As Boolean) As Boolean
            Dim t As EvACT_PLAYAUDIOFILE = Nothing
            Try
                If grpact Then
                    t = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    t = EventManager.GetEvent(ref).Actions.GetOne(index)
                End If
                If t Is Nothing Then Return False
                Return t.IsSpeakerSelected(speaker_host, speaker_instance)
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Returns the play-audio action's SCList, or a new empty list when the action is missing,
        ''' of another type, or the lookup throws.
        ''' </summary>
        Public Shared Function action_audio_speaker_selected_list(ByVal ref As Integer, ByVal index As Integer, ByVal grpact As Boolean) As List(Of clsSpeakerClientInfo)
            Dim t As EvACT_PLAYAUDIOFILE = Nothing
            Try
                If grpact Then
                    t = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    t = EventManager.GetEvent(ref).Actions.GetOne(index)
                End If
                If t Is Nothing Then Return New List(Of clsSpeakerClientInfo)

                Return t.SCList
            Catch ex As Exception
            End Try
            Return New List(Of clsSpeakerClientInfo)
        End Function


#End Region
#Region "Actions CHANGE AUDIO Functions"

        ''' <summary>
        ''' Same lookup for a change-audio action. The answer comes from the action's default
        ''' member, called with host and instance.
        ''' </summary>
        Public Shared Function action_changeaudio_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpact As Boolean) As Boolean
            Dim t As EvACT_CHANGE_AUDIO = Nothing
            Try
                If grpact Then
                    t = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    t = EventManager.GetEvent(ref).Actions.GetOne(index)
                End If
                If t Is Nothing Then Return False
                Return t(speaker_host, speaker_instance)
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns the change-audio action's SCList, or a new empty list on any miss.
        ''' </summary>
        Public Shared Function action_changeaudio_speaker_selected_list(ByVal ref As Integer, ByVal index As Integer, ByVal grpact As Boolean) As List(Of clsSpeakerClientInfo)
            Dim t As EvACT_CHANGE_AUDIO = Nothing
            Try
                If grpact Then
                    t = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    t = EventManager.GetEvent(ref).Actions.GetOne(index)
                End If
                If t Is Nothing Then Return New List(Of clsSpeakerClientInfo)

                Return t.SCList
            Catch ex As Exception
            End Try
            Return New List(Of clsSpeakerClientInfo)
        End Function

#End Region
#Region "Action DEVICE Functions"

        ''' <summary>
        ''' Returns the control choices the device action keeps for device dvref. evref selects the
        ''' event or group and action_order selects the action. The result always holds at least one
        ''' element: a single ControlAction("missing", 0, 0) stands in when nothing is found.
        ''' </summary>
        Public Shared Function controls_by_ref(ByVal evref As Integer, ByVal dvref As Integer, ByVal action_order As Integer, ByVal grpact As Boolean) As List(Of Classes.EvACT_DEVICE.ControlAction)
            Dim it As New List(Of Classes.EvACT_DEVICE.ControlAction)
            ' The fallback list is built before the Try, so it is returned both for a missing
            ' action and for any exception. If controlsbyref returns Nothing, lst.Count throws and
            ' ends here too.
            Dim it2 As New Classes.EvACT_DEVICE.ControlAction("missing", 0, 0)
            it.Add(it2)
            Try
                Dim t As EvACT_DEVICE = Nothing
                If grpact Then
                    t = EventManager.GetEvGroup(evref).GlobalActions.GetOne(action_order)
                Else
                    t = EventManager.GetEvent(evref).Actions.GetOne(action_order)
                End If
                If t Is Nothing Then Return it
                Dim lst As List(Of EvACT_DEVICE.ControlAction) = t.controlsbyref(dvref)
                ' An empty result from controlsbyref is replaced by a new one-element "missing"
                ' list. The caller therefore never has to handle an empty list.
                If lst.Count = 0 Then
                    lst = New List(Of EvACT_DEVICE.ControlAction)
                    Dim it3 As New EvACT_DEVICE.ControlAction("missing", 0, 0)
                    lst.Add(it3)
                End If
                Return lst
            Catch ex As Exception
            End Try
            Return it
        End Function

#End Region

        ''' <summary>
        ''' Renders the action's own editor with a suffix that keeps its controls apart on the page.
        ''' Evref 12 with Action_Order 2 gives "_12_A2". The order comes from the action object, not
        ''' from the index argument, unlike trigger_build_ui.
        ''' </summary>
        Public Shared Function action_build_ui(ByVal ref As Integer, ByVal index As Integer, ByVal grpact As Boolean) As String
            Try
                Dim t As EvAct_BASE = Nothing
                If grpact Then
                    t = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    t = EventManager.GetEvent(ref).Actions.GetOne(index)
                End If
                If t Is Nothing Then Return ""
                Return t.BuildUI("_" & t.evRef.ToString & "_A" & t.Action_Order.ToString)
            Catch ex As Exception
            End Try
            Return ""
        End Function

    End Class


End Module
