' Builds the events page as HTML and applies the posts sent back from it. GetPage reads the query
' string and may expand the event named by ref, creates a first event when there are none, then
' adds the title bar, heading, selector form, grouped content and an empty dialog div.
' postBackProc passes one parsed post to the selector, group and event handlers in that order. The
' event handler collects the events it changed, then either rebuilds all content through
' RefreshAll or replaces only each changed event's block. The Content_ functions nest groups,
' events, triggers and actions as sliding tabs and forms, and the handler decodes their control
' names back to an event, trigger or action.
Option Strict Off
Option Explicit On

Imports System.Collections.Specialized
Imports System.Text
Imports System.Web
Imports Scheduler.Classes

''' <summary>
''' The events page: the page, its postback (selectors, groups, and the events with their
''' triggers and actions), the group and event blocks and their sliding tabs.
''' Ids: EventTabGroup_g (a group), EventsFor_g / ConditionsFor_g / ActionsFor_g (the group's
''' events, conditions, actions), EntireEvent_r (an event), EventTab_r (its header and parts);
''' a trigger's controls end in _r_Gg_Tt, an action's in _r_Aa.
''' </summary>
Partial Friend Class eventsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Page"

    ''' <summary>
    ''' Returns the whole page for the posting user. Me.reset runs first so that each build starts
    ''' from the builder's reset state before any body is added.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Me.reset()
        ' A missing user name becomes an empty string, and that string is passed on to the
        ' grouping, selector and web-user lookups.
        PageUserName = If(state.UserName, "")
        UsesJqAll = True
        ' A null query string is parsed as empty, so the ref branch below is skipped.
        Dim parts As NameValueCollection = HttpUtility.ParseQueryString(If(queryString, ""))
        If parts("ref") IsNot Nothing Then
            ' Val reads only the leading number of ref, so a non-numeric ref becomes 0; when
            ' GetEvent finds no event, nothing is expanded.
            Dim ev As EventClass = EventManager.GetEvent(CInt(Val(parts("ref"))))
            If ev IsNot Nothing Then
                ' UIExpanded makes Content_SingleEvent open this event's tab, and the event's
                ' group reference is stored in TopGroupRef.
                ev.UIExpanded = True
                TopGroupRef = ev.mvarGroupRef
            End If
        End If
        ' When the manager holds no events, one is created before grouping so that the list has
        ' something to show.
        If EventManager.Count() < 1 Then Util_CreateNewEvent()

        ' The events are fetched once as a list of per-group lists, and that one result feeds both
        ' the heading count and the main content.
        Dim cols As List(Of List(Of EventClass)) = EventManager.EventsbyGroup(True, True, PageUserName)
        Dim stb As New StringBuilder
        stb.Append(AddTitleBar("Events", PageUserName, True))
        stb.Append(DivStart("EventPageHeading", "") & Util_GetPage_Heading(Util_GetPage_EventCount(cols)) & DivEnd())
        ' The selectors get their own form, apart from the per-event and per-action forms built
        ' inside the content.
        stb.Append(FormStart("EventSelectorsForm", "EventSelectorsForm", "post", ""))
        stb.Append(DivStart("EventPageSelectors", "class='selectors2'") & GetPage_Selectors() & DivEnd())
        stb.Append(FormEnd())
        stb.Append(DivStart("EventPageContent", "") & GetPage_MainContent(cols, PageUserName) & DivEnd())
        ' The empty dyndialog div is the target that the note case of postBackProc_Event fills and
        ' then opens as a dialog.
        stb.Append(DivStart("dyndialog", "", True, True, "", "", PageName) & DivEnd())
        ' All parts are joined into one body before BuildPage produces the final page text.
        AddBody(stb.ToString)
        Return BuildPage()
    End Function

    ''' <summary>
    ''' The posts of the page: the selectors, the groups (postBackProc_Group) and the events.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        ' PageUserName is set from the posting user because the selector and content builders
        ' called below read it.
        PageUserName = If(state.UserName, "")
        Dim parts As NameValueCollection = HttpUtility.ParseQueryString(If(Data, ""))
        ' Each handler runs in its own Try, so an exception in one is logged through WriteMon and
        ' the remaining handlers still run on the same parsed collection and raw Data.
        Try
            postBackProc_Selectors(parts, Data)
        Catch ex As Exception
            WriteMon("Error", "Events page (selectors): " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
        Try
            postBackProc_Group(state, parts, Data)
        Catch ex As Exception
            WriteMon("Error", "Events page (groups): " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
        Try
            postBackProc_Event(state, parts, Data)
        Catch ex As Exception
            WriteMon("Error", "Events page (events): " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
        ' The base class's result for the same post is returned as the answer.
        Return MyBase.postBackProc(state, Data)
    End Function

    ''' <summary>
    ''' Writes one event to the configuration store. A Nothing event is ignored, so callers can pass
    ''' a lookup result straight in.
    ''' </summary>
    Private Shared Sub SaveEvent(ByVal ev As EventClass)
        If ev Is Nothing Then Exit Sub
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole content and the heading count from a fresh grouping. It is used when an
    ''' event is copied, deleted or moved to another group, because then event blocks appear, vanish
    ''' or change group tabs, and a single-block update cannot do that.
    ''' </summary>
    Private Sub RefreshAll()
        Dim cols As List(Of List(Of EventClass)) = EventManager.EventsbyGroup(True, True, PageUserName)
        divToUpdate.Add("EventPageContent", GetPage_MainContent(cols, PageUserName))
        divToUpdate.Add("EventPageHeading", Util_GetPage_Heading(Util_GetPage_EventCount(cols)))
    End Sub

    ''' <summary>
    ''' The posts of the controls of one event (names end in _evRef, a trigger's also in _Gg_Tt,
    ''' an action's in _Aa): Run, Enable/Disable, EventName, VoiceCommand, EditAll, Delete, Copy,
    ''' the note, group and type reassignment, and adding, choosing, editing, saving and deleting
    ''' triggers and actions. Other fields of a trigger or action go to its ProcessPostUI.
    ''' </summary>
    Private Sub postBackProc_Event(ByRef state As StateObject, ByVal parts As NameValueCollection, ByVal Data As String)
        ' A post with no fields has nothing to apply.
        If parts Is Nothing OrElse parts.Count = 0 Then Exit Sub
        ' Changed events are keyed by reference, so an event touched by several controls in one
        ' post is saved and redrawn only once.
        Dim changed As New Dictionary(Of Integer, EventClass)
        Dim refreshAllNeeded As Boolean = False
        ' Keys of the triggers and actions whose ProcessPostUI has already run in this post. A
        ' form posts many fields, but each trigger or action is handed the whole Data only once.
        Dim trigPosted As New Dictionary(Of String, Boolean)
        ' These are triggers created by a type change in this post. A SubTrig value posted
        ' alongside belongs to the trigger they replaced, so the SubTrig case ignores it for them.
        Dim newTrigs As New List(Of EvTrig_BASE)

        ' the note dialog answer
        If parts("action") = "editnote" AndAlso parts("ref") IsNot Nothing Then
            ' The note dialog posts plain ref and action fields, not coded control names. It is
            ' handled here, and the rest of the post is not examined.
            Dim ev As EventClass = EventManager.GetEvent(CInt(Val(parts("ref"))))
            If ev IsNot Nothing Then
                ev.UserNote = If(parts("notetext"), "")
                SaveEvent(ev)
                ' Only the note icon span of the event is redrawn, not the whole event block.
                divToUpdate.Add("noteimage_" & ev.evRef.ToString, Util_BuildUserNoteSpan(ev))
            End If
            Exit Sub
        End If

        ' Every other key is a control name. Util_Get_Control_Info decodes it into the event
        ' reference, the control name and, for a trigger or action, its part, trigger group and
        ' index.
        For i As Integer = 0 To parts.Count - 1
            Dim key As String = parts.GetKey(i)
            ' Empty keys and the id field are not control names.
            If String.IsNullOrEmpty(key) OrElse key = "id" Then Continue For
            Dim value As String = If(parts(key), "").Trim
            Dim ci As EventWebControlInfo = Util_Get_Control_Info(key)
            ' Keys that do not decode, that name no event (reference below 1), or that carry a
            ' GroupID above 0 are not handled by this method.
            If Not ci.Decoded OrElse ci.EvRef < 1 OrElse ci.GroupID > 0 Then Continue For
            Dim ev As EventClass = EventManager.GetEvent(ci.EvRef)
            If ev Is Nothing Then Continue For
            ' Buttons post the value submit, compared here without case. The button cases act only
            ' on that value, so any other post under the same name does nothing.
            Dim isSubmit As Boolean = value.ToLower = "submit"

            Select Case ci.Name_or_ID
                Case "Run"
                    ' Run fires the event at once and changes nothing on it, so the event is
                    ' neither saved nor redrawn.
                    If isSubmit Then hsiface.TriggerEventByRef(ev.evRef)
                Case "Enable"
                    ' The colon keeps both statements inside the single-line If, so the event is
                    ' marked changed only when the button was submitted.
                    If isSubmit Then ev.Misc_Clear(evMISC.DISABLED) : changed(ev.evRef) = ev
                Case "Disable"
                    If isSubmit Then ev.Misc_Set(evMISC.DISABLED) : changed(ev.evRef) = ev
                Case "EventName"
                    ' An empty name, or the name the event already has, is ignored.
                    If value <> "" AndAlso value <> ev.Name Then
                        Dim old As String = ev.Name
                        Dim newName As String = value
                        ' A name already used by another event is replaced by MakeNameUnique. The
                        ' user is warned below whenever the stored name differs from the typed
                        ' one.
                        If EventManager.GetEvent(newName) IsNot Nothing Then newName = EventManager.MakeNameUnique(newName)
                        ' RenameName is given the old and the new name before the event's own Name
                        ' is changed.
                        EventManager.RenameName(ev.evRef, old, newName)
                        ev.Name = newName
                        changed(ev.evRef) = ev
                        If newName <> value Then pageCommands.Add("popwarningmessage", "An event named " & value & " exists, the event is named " & newName)
                    End If
                Case "VoiceCommand"
                    ev.VoiceCommand = value
                    changed(ev.evRef) = ev
                Case "EditAll"
                    ' Toggles edit-all and keeps the event open, so the switched view of its
                    ' triggers and actions is visible after the redraw.
                    If ev.MiscCheck(evMISC.EDIT_ALL) Then ev.Misc_Clear(evMISC.EDIT_ALL) Else ev.Misc_Set(evMISC.EDIT_ALL)
                    ev.UIExpanded = True
                    changed(ev.evRef) = ev
                Case "note"
                    ' The note button builds a small form in the dyndialog div and opens it as a
                    ' dialog. Its submit returns as action=editnote with the event's ref, which is
                    ' handled at the top of this method.
                    Dim d As New StringBuilder
                    d.Append(FormStart("eventnote", "controlform", "post", ""))
                    d.Append("<input name='ref' value='" & ev.evRef.ToString & "' type='hidden'>")
                    d.Append("<input name='action' value='editnote' type='hidden'>")
                    d.Append(Web_UI_Util.FormTextArea("", "notetext", ev.UserNote, 8, 40, False))
                    d.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Edit Note", "Submit", -1, -1, False, False, False))
                    d.Append(FormEnd())
                    divToUpdate.Add("dyndialog", d.ToString)
                    pageCommands.Add("opendialog", "dyndialog")
                Case "Copy"
                    If isSubmit Then
                        Dim c As EventClass = CopyEvent(ev)
                        If c IsNot Nothing Then
                            c.UIExpanded = True
                            ' The copy has no EntireEvent block on the page yet, so it is added,
                            ' saved and then shown through a full refresh instead of a
                            ' single-block update.
                            EventManager.AddEvent(c)
                            SaveEvent(c)
                            refreshAllNeeded = True
                        Else
                            pageCommands.Add("popwarningmessage", "The event could not be copied.")
                        End If
                    End If
                Case "Delete"
                    ' Continue For moves on to the next posted key, not merely out of the Select.
                    If Not isSubmit Then Continue For
                    ' A Delete that names a trigger (the Trigger part with an index of 0 or above)
                    ' removes only that trigger. Any other Delete removes the whole event.
                    If ci.TrigActGroup = enumTAG.Trigger AndAlso ci.TriggerORActionID >= 0 Then
                        ' The last trigger is kept: with only one trigger, the delete does
                        ' nothing.
                        If ev.Triggers.Count > 1 Then
                            ' A negative trigger group id from the control name is treated as
                            ' group 0.
                            ev.Triggers.RemoveAt(ci.TriggerORActionID, CShort(Math.Max(ci.EventTriggerGroupID, 0)))
                            changed(ev.evRef) = ev
                        End If
                    Else
                        ' The event is deleted from the store before it is dropped from the
                        ' manager. The whole content is then rebuilt, since its block must
                        ' disappear.
                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DeleteEvent, ev, ev.evRef)
                        EventManager.RemoveEvent(ev.evRef)
                        refreshAllNeeded = True
                    End If
                Case "AddTrigger"
                    If isSubmit Then
                        ' A new trigger starts as a time trigger flagged new, with Condition set.
                        ' It is placed in the button's trigger group, one position after the
                        ' button's own trigger. Edit-all is set on the event so the trigger is
                        ' drawn with its controls.
                        Dim tr As New EvTrig_TIME
                        tr.Misc_Set(evTrigMISC.NEW_TRIGGER)
                        tr.TriggerGroupID = CShort(Math.Max(ci.EventTriggerGroupID, 0))
                        tr.Condition = True
                        ' Example: the Add button of trigger 0 in group 1 inserts into group 1 at
                        ' position 1.
                        ev.Triggers.Add(tr, ci.TriggerORActionID + 1)
                        ev.Misc_Set(evMISC.EDIT_ALL)
                        changed(ev.evRef) = ev
                    End If
                Case "Trig"
                    ' Trig is the type list of a trigger. A non-numeric or negative value is
                    ' ignored.
                    Dim tt As Integer
                    If Integer.TryParse(value, tt) AndAlso tt >= 0 Then
                        Dim grp As Short = CShort(Math.Max(ci.EventTriggerGroupID, 0))
                        ' A negative index is read as 0, the first trigger of that group.
                        Dim old As EvTrig_BASE = ev.Triggers.GetOne(Math.Max(ci.TriggerORActionID, 0), grp)
                        ' A trigger is replaced only when the chosen type differs from its current
                        ' one, so reposting the same type keeps its settings.
                        If old Is Nothing OrElse CInt(old.TriggerType) <> tt Then
                            Dim nt As EvTrig_BASE = EventManager.CreateTrigger(CType(tt, TRIGGER_TYPE))
                            If nt IsNot Nothing Then
                                nt.TriggerGroupID = grp
                                nt.evRef = ev.evRef
                                ' New and edit together make the replacement show its controls
                                ' until it is saved.
                                nt.Misc_Set(evTrigMISC.NEW_TRIGGER Or evTrigMISC.EDIT_TRIGGER)
                                If old IsNot Nothing Then
                                    ' The replacement keeps the old trigger's Condition flag and
                                    ' takes the old trigger's index in the same group.
                                    nt.Condition = old.Condition
                                    ev.Triggers.RemoveAt(Math.Max(ci.TriggerORActionID, 0), grp)
                                End If
                                ev.Triggers.Add(nt, Math.Max(ci.TriggerORActionID, 0))
                                newTrigs.Add(nt)
                                changed(ev.evRef) = ev
                            End If
                        End If
                    End If
                Case "SubTrig"
                    ' the kind of the trigger (1 to SubTriggerCount; below 1 none); the kind posted
                    ' with a change of the trigger's type belongs to the trigger it replaced
                    Dim t As EvTrig_BASE = ev.Triggers.GetOne(Math.Max(ci.TriggerORActionID, 0), CShort(Math.Max(ci.EventTriggerGroupID, 0)))
                    ' Val of a non-number is 0, and any value below 1 is stored as -1. For
                    ' example, "3" stores 3, while "" or "0" stores -1.
                    If t IsNot Nothing AndAlso Not newTrigs.Contains(t) Then
                        t.TriggerSubType = If(CInt(Val(value)) < 1, -1, CInt(Val(value)))
                        changed(ev.evRef) = ev
                    End If
                Case "EditTrig", "SaveTrig"
                    ' EditTrig sets the trigger's edit flag. SaveTrig clears its edit and new
                    ' flags and also ends edit-all for the whole event, so afterwards other parts
                    ' stay in edit view only if their own flags or state keep them there.
                    Dim t As EvTrig_BASE = ev.Triggers.GetOne(Math.Max(ci.TriggerORActionID, 0), CShort(Math.Max(ci.EventTriggerGroupID, 0)))
                    If t IsNot Nothing Then
                        If ci.Name_or_ID = "EditTrig" Then
                            t.Misc_Set(evTrigMISC.EDIT_TRIGGER)
                        Else
                            t.Misc_Clear(evTrigMISC.EDIT_TRIGGER)
                            t.Misc_Clear(evTrigMISC.NEW_TRIGGER)
                            ev.Misc_Clear(evMISC.EDIT_ALL)
                        End If
                        changed(ev.evRef) = ev
                    End If
                Case "AddAction"
                    If isSubmit Then
                        ' A new action starts as a device action flagged new. Its order is one
                        ' after the button's action, capped at the current count. Example: the
                        ' button of action 2 gives order 3 with five actions, and order 3 with
                        ' three actions.
                        Dim a As New EvACT_DEVICE
                        a.Misc_Set(evActMISC.NEW_ACTION)
                        a.Action_Order = Math.Min(Math.Max(ci.TriggerORActionID, 0) + 1, ev.Actions.Count)
                        ev.Actions.Add(a)
                        changed(ev.evRef) = ev
                    End If
                Case "DeleteAct"
                    If isSubmit Then
                        ' The action named by the index in the control name is removed, then the
                        ' remaining actions are renumbered.
                        ev.Actions.Remove(ci.TriggerORActionID)
                        ev.Actions.RenumberActions(-1)
                        changed(ev.evRef) = ev
                    End If
                Case "Act"
                    Dim at As Integer
                    ' Act is the type list of an action. A non-numeric or negative value is
                    ' ignored, and an action is replaced only when its type changes.
                    If Integer.TryParse(value, at) AndAlso at >= 0 Then
                        Dim old As EvAct_BASE = ev.Actions.GetOne(ci.TriggerORActionID)
                        If old Is Nothing OrElse CInt(old.Action_Type) <> at Then
                            Dim na As EvAct_BASE = EventManager.CreateAction(CType(at, ACTION_TYPE))
                            If na IsNot Nothing Then
                                na.evRef = ev.evRef
                                na.Misc_Set(evActMISC.EDIT_ACTION)
                                ' The replacement takes the old action's Action_Order, and the old
                                ' action is removed by that order before the new one is added.
                                ' When no action is found, the index from the control name (at
                                ' least 0) becomes the order.
                                If old IsNot Nothing Then
                                    na.Action_Order = old.Action_Order
                                    ev.Actions.Remove(old.Action_Order)
                                Else
                                    na.Action_Order = Math.Max(ci.TriggerORActionID, 0)
                                End If
                                ev.Actions.Add(na)
                                changed(ev.evRef) = ev
                            End If
                        End If
                    End If
                Case "EditAct", "SaveAct"
                    Dim a As EvAct_BASE = ev.Actions.GetOne(ci.TriggerORActionID)
                    If a IsNot Nothing Then
                        ' Unlike SaveTrig, saving an action leaves the event's edit-all flag
                        ' unchanged.
                        If ci.Name_or_ID = "EditAct" Then
                            a.Misc_Set(evActMISC.EDIT_ACTION)
                        Else
                            a.Misc_Clear(evActMISC.EDIT_ACTION)
                            a.Misc_Clear(evActMISC.NEW_ACTION)
                        End If
                        changed(ev.evRef) = ev
                    End If
                Case "GroupReassign"
                    ' "-1-1-1" is the value of the (New Group) item built in
                    ' Content_Group_Reassign_DropList. It switches the control to a name box
                    ' instead of moving the event.
                    If value = "-1-1-1" Then
                        ev.ReassignGroupTextBoxMode = True
                        changed(ev.evRef) = ev
                    Else
                        Dim g As Integer
                        ' Only a group reference above 0 that names an existing group is accepted.
                        If Integer.TryParse(value, g) AndAlso g > 0 AndAlso EventManager.GetEvGroup(g) IsNot Nothing Then
                            ' The old group name is read before SetEvGroup changes the group,
                            ' because EvGroupChangeCheck is given the event together with that old
                            ' name.
                            Dim oldName As String = If(ev.EvGroup Is Nothing, "", ev.EvGroup.Group)
                            ev.SetEvGroup = g
                            EventManager.EvGroupChangeCheck(ev, oldName)
                            ' The target group becomes TopGroupRef, and the whole content is
                            ' rebuilt because the event's block must move to another group's tab.
                            TopGroupRef = g
                            SaveEvent(ev)
                            refreshAllNeeded = True
                        End If
                    End If
                Case "NewGroupName"
                    If value <> "" Then
                        ' An existing group with that name is reused. Otherwise a new group is
                        ' added and saved before the event is moved into it.
                        Dim g As EventGroup = EventManager.GetEvGroup(value)
                        If g Is Nothing Then
                            g = New EventGroup
                            g.Group = value
                            EventManager.AddGroup(g)
                            AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEventGroup, g, g.Ref)
                        End If
                        Dim oldName As String = If(ev.EvGroup Is Nothing, "", ev.EvGroup.Group)
                        ev.SetEvGroup = g.Ref
                        ' Leaving text-box mode brings the group drop-down back on the next draw.
                        ev.ReassignGroupTextBoxMode = False
                        EventManager.EvGroupChangeCheck(ev, oldName)
                        TopGroupRef = g.Ref
                        SaveEvent(ev)
                        refreshAllNeeded = True
                    End If
                Case "TypeReassign"
                    ' The same "-1-1-1" value here comes from the type list and opens the new-type
                    ' name box. Any other value is stored directly as the type.
                    If value = "-1-1-1" Then
                        ev.ReassignTypeTextBoxMode = True
                    Else
                        ev.sType = value
                    End If
                    changed(ev.evRef) = ev
                Case "NewTypeName"
                    ' The typed name becomes the type as is, so an empty box stores an empty type,
                    ' and the drop-down returns on the next draw.
                    ev.sType = value
                    ev.ReassignTypeTextBoxMode = False
                    changed(ev.evRef) = ev
                Case Else
                    ' a field of a trigger's or an action's own controls
                    Dim k As String = ev.evRef.ToString & "|" & ci.TrigActGroup.ToString & "|" & ci.EventTriggerGroupID.ToString & "|" & ci.TriggerORActionID.ToString
                    If trigPosted.ContainsKey(k) Then Continue For
                    trigPosted(k) = True
                    If ci.TrigActGroup = enumTAG.Trigger AndAlso ci.TriggerORActionID >= 0 Then
                        Dim t As EvTrig_BASE = ev.Triggers.GetOne(ci.TriggerORActionID, CShort(Math.Max(ci.EventTriggerGroupID, 0)))
                        If t IsNot Nothing Then
                            ' ProcessPostUI receives the whole raw post and reads its own fields
                            ' from it. The text it returns is kept in UIMessage; for actions, that
                            ' text is drawn encoded in an errormessage div.
                            Dim msg As String = t.ProcessPostUI(Data, ci.TriggerORActionID)
                            t.UIMessage = msg
                            changed(ev.evRef) = ev
                        End If
                    ElseIf ci.TrigActGroup = enumTAG.Action AndAlso ci.TriggerORActionID >= 0 Then
                        Dim a As EvAct_BASE = ev.Actions.GetOne(ci.TriggerORActionID)
                        If a IsNot Nothing Then
                            Dim msg As String = a.ProcessPostUI(Data, ci.TriggerORActionID)
                            a.UIMessage = msg
                            changed(ev.evRef) = ev
                        End If
                    End If
            End Select
        Next

        ' When any control needs a full refresh, all changed events are saved first, so RefreshAll
        ' draws their new state.
        If refreshAllNeeded Then
            For Each ev As EventClass In changed.Values
                SaveEvent(ev)
            Next
            RefreshAll()
            Exit Sub
        End If
        ' Otherwise each changed event is saved and only its EntireEvent block is replaced.
        ' UIExpanded is set after the block is built, so it affects later draws, not this one.
        For Each ev As EventClass In changed.Values
            SaveEvent(ev)
            divToUpdate.Add("EntireEvent_" & ev.evRef.ToString, Content_SingleEvent(ev, False))
            ev.UIExpanded = True
        Next
    End Sub

    ''' <summary>A copy of the event (its triggers and actions too) under a new reference and name.</summary>
    Private Shared Function CopyEvent(ByVal ev As EventClass) As EventClass
        ' The copy is made by serializing the event with BinaryFormatter into memory and reading
        ' it back, which gives a separate object graph with its own triggers and actions. On any
        ' failure, a warning is logged and Nothing is returned, which the Copy case reports to the
        ' user.
        Try
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Using ms As New IO.MemoryStream
                bf.Serialize(ms, ev)
                ' The stream is rewound so that deserializing reads from the start of what was
                ' just written.
                ms.Position = 0
                Dim c As EventClass = CType(bf.Deserialize(ms), EventClass)
                ' The copy gets a fresh reference and a unique name built from the original name
                ' plus " (copy)". The original event is not changed.
                c.evRef = EventManager.GenEvRef
                c.Name = EventManager.MakeNameUnique(ev.Name & " (copy)")
                Return c
            End Using
        Catch ex As Exception
            WriteMon("Warning", "Copying event " & ev.Name & ": " & ex.Message, "", 0, "BravoBex", 0, True)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Selectors and content"

    ''' <summary>The filters of the events list: groups, types and devices, and a reset button.</summary>
    Private Function GetPage_Selectors() As String
        ' The user's saved selection is read here. If it cannot be read, it stays Nothing, and
        ' every list below starts with All chosen.
        Dim sel As clsSelector.clsSelectorData = Nothing
        Try
            sel = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E._Event)
        Catch ex As Exception
            sel = Nothing
        End Try
        Dim s As New StringBuilder

        ' Group names are collected without repeats and sorted without regard to case.
        Dim groups As New List(Of String)
        For Each g As EventGroup In EventManager.GetAllEvGroups()
            If g IsNot Nothing AndAlso Not groups.Contains(g.Group) Then groups.Add(g.Group)
        Next
        groups.Sort(StringComparer.OrdinalIgnoreCase)
        ' Select1 holds the chosen groups, Select2 the chosen types, and Select4 the chosen
        ' devices.
        s.Append(MultiSelect("set_group", "Group", groups, If(sel Is Nothing, Nothing, sel.Select1)))

        Dim types As New List(Of String)
        Dim tl() As Global_Enums.pair = EventManager.TypeList
        If tl IsNot Nothing Then
            For Each p As Global_Enums.pair In tl
                ' A type with no Name uses its Value instead. Empty or repeated names are left
                ' out.
                Dim n As String = If(String.IsNullOrEmpty(p.Name), p.Value, p.Name)
                If Not String.IsNullOrEmpty(n) AndAlso Not types.Contains(n) Then types.Add(n)
            Next
        End If
        s.Append(MultiSelect("set_type", "Type", types, If(sel Is Nothing, Nothing, sel.Select2)))

        Dim devs As New List(Of String)
        ' The device list is read under its SyncRoot lock. Each device is kept as
        ' "reference|location name", so it can be sorted by the shown text and posted by its
        ' reference.
        SyncLock DeviceListSync.SyncRoot
            For Each de As DictionaryEntry In DeviceListSync
                Dim dv As DeviceClass = TryCast(de.Value, DeviceClass)
                If dv IsNot Nothing Then devs.Add(dv.HSRef.ToString & "|" & dv.HSLocation & " " & dv.HSName)
            Next
        End SyncLock
        Dim ms As New clsJQuery.jqMultiSelect("device_filter_0", PageName, True)
        ms.id = "device_filter_0_1"
        ms.label = "Device"
        Dim chosen() As String = If(sel Is Nothing, Nothing, sel.Select4)
        ' All counts as chosen when nothing is saved or when All is among the saved values. In
        ' that case, no single device is shown as chosen.
        Dim all As Boolean = chosen Is Nothing OrElse chosen.Length = 0 OrElse Array.IndexOf(chosen, "All") >= 0
        ms.AddItem("All", "All", all)
        ' Entries sort by the text after the first "|", ignoring case. For example, "12|Hall Lamp"
        ' sorts as "Hall Lamp" and posts 12.
        devs.Sort(Function(a, b) String.Compare(a.Substring(a.IndexOf("|") + 1), b.Substring(b.IndexOf("|") + 1), True))
        For Each d As String In devs
            Dim v As String = d.Substring(0, d.IndexOf("|"))
            ms.AddItem(d.Substring(d.IndexOf("|") + 1), v, Not all AndAlso Array.IndexOf(chosen, v) >= 0)
        Next
        s.Append("<span class='selector'>" & ms.Build & "</span> ")

        ' The reset button posts under event_filter_reset, which is outside the control-name
        ' pattern of this page's event handler.
        Dim reset As New clsJQuery.jqButton("event_filter_reset", "Reset Filters", PageName, False)
        s.Append(reset.Build)
        Return s.ToString
    End Function

    ''' <summary>
    ''' Builds one filter list with All first. An entry is shown as chosen only when All is not, and
    ''' each entry posts its own text as its value.
    ''' </summary>
    Private Function MultiSelect(ByVal name As String, ByVal label As String, ByVal entries As List(Of String), ByVal chosen() As String) As String
        Dim ms As New clsJQuery.jqMultiSelect(name, PageName, True)
        ms.label = label
        Dim all As Boolean = chosen Is Nothing OrElse chosen.Length = 0 OrElse Array.IndexOf(chosen, "All") >= 0
        ms.AddItem("All", "All", all)
        For Each e As String In entries
            ms.AddItem(e, e, Not all AndAlso Array.IndexOf(chosen, e) >= 0)
        Next
        Return "<span class='selector'>" & ms.Build & "</span> "
    End Function

    ''' <summary>
    ''' The event groups that have events passing the filters (all groups when no event does),
    ''' each as a sliding tab with its events, group conditions and group actions.
    ''' </summary>
    Private Function GetPage_MainContent(ByVal cols As List(Of List(Of EventClass)), ByVal UserName As String) As String
        ' Groups are taken in list order, each from the first event in its per-group list that has
        ' a group, without repeats. Empty lists add nothing.
        Dim stb As New StringBuilder
        Dim groups As New List(Of EventGroup)
        If cols IsNot Nothing Then
            For Each l As List(Of EventClass) In cols
                If l Is Nothing OrElse l.Count = 0 Then Continue For
                Dim g As EventGroup = Nothing
                For Each ev As EventClass In l
                    If ev IsNot Nothing AndAlso ev.EvGroup IsNot Nothing Then g = ev.EvGroup : Exit For
                Next
                If g IsNot Nothing AndAlso Not groups.Contains(g) Then groups.Add(g)
            Next
        End If
        ' When no event gives a group, every group is listed, so the group tabs still appear.
        If groups.Count = 0 Then
            For Each g As EventGroup In EventManager.GetAllEvGroups()
                If g IsNot Nothing Then groups.Add(g)
            Next
        End If
        ' The user's advanced action mode is read from the web user data. A missing collection or
        ' any error leaves it off.
        Dim advanced As Boolean = False
        Try
            If WebUserInformation IsNot Nothing Then advanced = WebUserInformation.Data(UserName).ActionModeAdvanced
        Catch ex As Exception
            advanced = False
        End Try

        For Each g As EventGroup In groups
            Dim gid As String = g.Ref.ToString
            ' Closed, the group tab shows its encoded name; open, it shows a name text box. Its
            ' content holds three nested tabs: the events (open at first), then group conditions
            ' and group actions, whose closed labels show their counts.
            Dim tab As New clsJQuery.jqSlidingTab("EventTabGroup_" & gid, PageName, False)
            tab.initiallyOpen = True
            tab.tab.tabName.Unselected = HttpUtility.HtmlEncode(g.Group)
            tab.tab.tabName.Selected = (New clsJQuery.jqTextBox("GroupName_" & gid, "text", g.Group, PageName, 60, True)).Build & AddNBSP(1)

            Dim inner As New StringBuilder
            Dim evTab As New clsJQuery.jqSlidingTab("EventsFor_" & gid, PageName, False)
            evTab.initiallyOpen = True
            evTab.tab.tabName.Unselected = "Events"
            evTab.tab.tabName.Selected = Content_Tab_Selected_Group_Events(g.Group, gid, UserName)
            evTab.tab.AddContent(Content_Group_All_Events(g.Ref, advanced, UserName))
            inner.Append(evTab.Build)

            Dim condTab As New clsJQuery.jqSlidingTab("ConditionsFor_" & gid, PageName, False)
            condTab.tab.tabName.Unselected = "Group Conditions (" & g.GlobalConditions.Count.ToString & ")"
            condTab.tab.tabName.Selected = "Group Conditions:"
            condTab.tab.AddContent(Content_Global_Conditions(g.Ref))
            inner.Append(condTab.Build)

            Dim actTab As New clsJQuery.jqSlidingTab("ActionsFor_" & gid, PageName, False)
            actTab.tab.tabName.Unselected = "Group Actions (" & g.GlobalActions.Count.ToString & ")"
            actTab.tab.tabName.Selected = "Group Actions:"
            actTab.tab.AddContent(Content_Global_Actions(g.Ref, advanced))
            inner.Append(actTab.Build)

            tab.tab.AddContent(inner.ToString)
            stb.Append(tab.Build)
        Next
        Return stb.ToString
    End Function

    ''' <summary>The events of the group, each in its own block (EntireEvent_ref).</summary>
    Private Function Content_Group_All_Events(ByVal GroupRef As Integer, ByVal WebAdvancedMode As Boolean, ByVal User As String) As String
        ' Events are fetched for the group with all types, sorted by name ignoring case, and
        ' filtered by the user's selectors. When matching throws, the empty Catch lets the loop go
        ' on and draw that event.
        Dim stb As New StringBuilder
        Dim evs As List(Of EventClass) = Nothing
        Try
            evs = EventManager.GetEvents(GroupRef, "All Types")
        Catch ex As Exception
            evs = Nothing
        End Try
        ' The "no events" text appears only when the group has no events at all. When the
        ' selectors filter out every event, an empty string is returned.
        If evs Is Nothing OrElse evs.Count = 0 Then Return "<div class='event_none'>No events in this group.</div>"
        evs.Sort(Function(a, b) String.Compare(a.Name, b.Name, True))
        For Each ev As EventClass In evs
            If ev Is Nothing Then Continue For
            Try
                If Not gSelectors.MatchesSelectors(ev, User) Then Continue For
            Catch ex As Exception
            End Try
            stb.Append(DivStart("EntireEvent_" & ev.evRef.ToString, "class='event_entire'"))
            stb.Append(Content_SingleEvent(ev, WebAdvancedMode))
            stb.Append(DivEnd())
        Next
        Return stb.ToString
    End Function

    ''' <summary>
    ''' One event as a sliding tab: closed, its one-line header; open, the name, type, group and
    ''' buttons, then its triggers and its actions.
    ''' </summary>
    Private Shared Function Content_SingleEvent(ByRef ev As EventClass, ByVal WebAdvancedMode As Boolean) As String
        ' The tab starts open when the event is marked expanded, is in edit-all, or has the
        ' reference NewEventRef. Its content is the IF block of triggers followed by the THEN
        ' block of actions.
        If ev Is Nothing Then Return ""
        Dim t As New clsJQuery.jqSlidingTab("EventTab_" & ev.evRef.ToString, "Events", False)
        t.initiallyOpen = ev.UIExpanded OrElse ev.MiscCheck(evMISC.EDIT_ALL) OrElse ev.evRef = NewEventRef
        t.tab.tabName.Unselected = Content_Tab_UnSelected_SingleEvent(ev)
        t.tab.tabName.Selected = Content_Tab_Selected_SingleEvent(ev)
        Dim c As New StringBuilder
        c.Append("<div class='event_triggers'><b>IF</b>" & vbCrLf)
        c.Append(Content_SingleEvent_Triggers(ev))
        c.Append("</div>" & vbCrLf)
        c.Append("<div class='event_actions'><b>THEN</b>" & vbCrLf)
        c.Append(Content_SingleEvent_Actions(ev))
        c.Append("</div>" & vbCrLf)
        t.tab.AddContent(c.ToString)
        Return t.Build
    End Function

    ''' <summary>
    ''' The actions of the event in their order: an action being edited (new, unconfigured, or
    ''' the event in edit-all) shows the choice of action and its controls, the others their text.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Actions(ByVal ev As EventClass) As String
        ' With no actions, or when reading them fails, only an Add Action button is drawn, named
        ' _A0. Through the AddAction case that gives order Min(0 + 1, 0) = 0.
        Dim stb As New StringBuilder
        Dim acts() As EvAct_BASE = Nothing
        Try
            acts = ev.Actions.GetAll
        Catch ex As Exception
            acts = Nothing
        End Try
        If acts Is Nothing OrElse acts.Length = 0 Then
            Dim sUnique As String = "_" & ev.evRef.ToString & "_A0"
            Dim b As New clsJQuery.jqButton("AddAction" & sUnique, "Add Action", "Events", False)
            b.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
            b.toolTip = "Add an action"
            stb.Append(b.Build)
            Return stb.ToString
        End If
        Dim row As Integer = 0
        For Each a As EvAct_BASE In acts
            If a Is Nothing Then Continue For
            ' Each action is stamped with the event's reference before its view is built.
            a.evRef = ev.evRef
            ' The suffix _evRef_Aorder names this action's form and controls, and the page's
            ' control-name decoding reads it back on post. For example, the action of order 2 in
            ' event 15 gives _15_A2.
            Dim sUnique As String = "_" & ev.evRef.ToString & "_A" & a.Action_Order.ToString
            ' An action is drawn for editing when the event is in edit-all, when the action is new
            ' or flagged for edit, or when it is not configured. Otherwise only its text is shown.
            Dim edit As Boolean = ev.MiscCheck(evMISC.EDIT_ALL) OrElse a.MiscCheck(evActMISC.NEW_ACTION) OrElse a.MiscCheck(evActMISC.EDIT_ACTION) OrElse Not a.ActionConfigured
            stb.Append(FormStart("EventActForm" & sUnique, "EAF" & sUnique, "post"))
            stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100))
            ' Rows alternate between two classes by position, counting only the actions that were
            ' drawn.
            stb.Append(Web_UI_Util.HTML_StartRow(If(row Mod 2 = 0, "event_Actions_0", "event_Actions_1")))
            stb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.LEFT, False, 90))
            Try
                If edit Then
                    ' In edit view, the type list named Act plus the suffix sits above the
                    ' action's own controls, and a change in it posts to the Act case.
                    stb.Append(Util_GetFullActionList(a.Action_Type, a, "Act" & sUnique, "DivAction" & sUnique, False).Build & "<br>")
                    stb.Append(a.BuildUI(sUnique))
                Else
                    stb.Append(a.FormatUI)
                End If
                If Not String.IsNullOrEmpty(a.UIMessage) Then stb.Append("<div class='errormessage'>" & HttpUtility.HtmlEncode(a.UIMessage) & "</div>")
            Catch ex As Exception
                ' An action that throws while drawing shows an error line in its place, so the
                ' rest of the event still draws.
                stb.Append("Error showing action: " & HttpUtility.HtmlEncode(ex.Message))
            End Try
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.RIGHT, True))
            ' The end buttons switch between the edit set and the expand set, following the same
            ' edit test as the body.
            stb.Append(Util_Add_Event_End_Buttons(sUnique, "EventActForm" & sUnique, ev.evRef, If(edit, enumEditButtonMode.Edit, enumEditButtonMode.EditTab_Expand),
                                                  False, False, False, True, True, enumAddButtonsType.Action))
            stb.Append("</td></tr></table>" & vbCrLf)
            stb.Append(FormEnd())
            row += 1
        Next
        Return stb.ToString
    End Function

    ''' <summary>The conditions every event of the group must also meet, with add and delete buttons.</summary>
    Private Shared Function Content_Global_Conditions(ByVal GroupRef As Integer) As String
        ' Each group condition's index within its own trigger group is found by identity, because
        ' the controls are named by group and in-group index. The index stays -1 when no match is
        ' found.
        Dim g As EventGroup = EventManager.GetEvGroup(GroupRef)
        If g Is Nothing Then Return ""
        Dim stb As New StringBuilder
        Dim trigs() As EvTrig_BASE = g.GlobalConditions.GetAll
        If trigs IsNot Nothing Then
            For Each t As EvTrig_BASE In trigs
                If t Is Nothing Then Continue For
                Dim grp As Short = t.TriggerGroupID
                Dim idx As Integer = -1
                Dim inGroup() As EvTrig_BASE = Nothing
                For i As Integer = 0 To g.GlobalConditions.CountInGroup(grp) - 1
                    If g.GlobalConditions.GetOne(i, grp) Is t Then idx = i : Exit For
                Next
                ' Example: the condition at index 1 of trigger group 0 in group 4 gives _L4_G0_T1.
                Dim sUnique As String = "_L" & GroupRef.ToString & "_G" & grp.ToString & "_T" & idx.ToString
                stb.Append("<div class='event_global_condition'>")
                Try
                    stb.Append(t.FormatUI)
                Catch ex As Exception
                    stb.Append(HttpUtility.HtmlEncode(t.TriggerName))
                End Try
                Dim del As New clsJQuery.jqButton("DeleteGlobalCond" & sUnique, "", "Events", False)
                del.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                del.toolTip = "Delete this group condition"
                stb.Append(" " & del.Build)
                stb.Append("</div>" & vbCrLf)
            Next
        End If
        ' The add button names group 0 and the last overall index, or 0 when there are no
        ' conditions. For example, three conditions give _T2.
        Dim add As New clsJQuery.jqButton("AddGlobalCondition_L" & GroupRef.ToString & "_G0_T" & Math.Max(g.GlobalConditions.Count - 1, 0).ToString, "", "Events", False)
        add.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
        add.toolTip = "Add a group condition"
        stb.Append(add.Build)
        Return stb.ToString
    End Function

    ''' <summary>The actions every event of the group runs too, with add and delete buttons.</summary>
    Private Shared Function Content_Global_Actions(ByVal GroupRef As Integer, ByVal WebAdvancedMode As Boolean) As String
        Dim g As EventGroup = EventManager.GetEvGroup(GroupRef)
        If g Is Nothing Then Return ""
        Dim stb As New StringBuilder
        Dim acts() As EvAct_BASE = g.GlobalActions.GetAll
        ' last tracks the highest Action_Order drawn, so the add button can name it, or 0 when
        ' there are no actions.
        Dim last As Integer = -1
        If acts IsNot Nothing Then
            For Each a As EvAct_BASE In acts
                If a Is Nothing Then Continue For
                Dim sUnique As String = "_L" & GroupRef.ToString & "_A" & a.Action_Order.ToString
                last = Math.Max(last, a.Action_Order)
                stb.Append("<div class='event_global_action'>")
                Try
                    ' Group actions use the same edit test as event actions, except that there is
                    ' no edit-all check. In edit view the controls sit in their own form together
                    ' with a Save button.
                    If a.MiscCheck(evActMISC.NEW_ACTION) OrElse a.MiscCheck(evActMISC.EDIT_ACTION) OrElse Not a.ActionConfigured Then
                        stb.Append(FormStart("GlobalActForm" & sUnique, "GAF" & sUnique, "post"))
                        stb.Append(Util_GetFullActionList(a.Action_Type, a, "GlobalAct" & sUnique, "DivGlobalAct" & sUnique, False).Build & "<br>")
                        stb.Append(a.BuildUI(sUnique))
                        Dim save As New clsJQuery.jqButton("SaveGlobalAct" & sUnique, "Save", "Events", True)
                        stb.Append(save.Build)
                        stb.Append(FormEnd())
                    Else
                        stb.Append(a.FormatUI)
                        Dim edit As New clsJQuery.jqButton("EditGlobalAct" & sUnique, "Edit", "Events", False)
                        stb.Append(" " & edit.Build)
                    End If
                Catch ex As Exception
                    stb.Append(HttpUtility.HtmlEncode(a.ActionName))
                End Try
                Dim del As New clsJQuery.jqButton("DeleteGlobalAct" & sUnique, "", "Events", False)
                del.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                del.toolTip = "Delete this group action"
                stb.Append(" " & del.Build)
                stb.Append("</div>" & vbCrLf)
            Next
        End If
        Dim add As New clsJQuery.jqButton("AddGlobalAction_L" & GroupRef.ToString & "_A" & Math.Max(last, 0).ToString, "", "Events", False)
        add.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
        add.toolTip = "Add a group action"
        stb.Append(add.Build)
        Return stb.ToString
    End Function

    ''' <summary>The counts shown on the closed conditions and actions tabs of a group.</summary>
    Private Sub UpdateGroupActionsConditionsUnselectedTabStatus(ByVal GroupRef As Integer)
        ' Only the closed-tab labels are replaced with the current counts. Their ids are the tab
        ' ids plus _unsel.
        Dim g As EventGroup = Nothing
        Try
            g = EventManager.GetEvGroup(GroupRef)
        Catch ex As Exception
            g = Nothing
        End Try
        If g Is Nothing Then Exit Sub
        divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_unsel", "Group Conditions (" & g.GlobalConditions.Count.ToString & ")")
        divToUpdate.Add("ActionsFor_" & GroupRef.ToString & "_unsel", "Group Actions (" & g.GlobalActions.Count.ToString & ")")
    End Sub

    ''' <summary>The choice of the event's group ("(New Group)" asks for a name), or the name box.</summary>
    Private Shared Function Content_Group_Reassign_DropList(ByVal ev As EventClass) As String
        ' In text-box mode, a name box replaces the list, and its post goes to the NewGroupName
        ' case. Otherwise groups are listed by name ignoring case, the current group is chosen,
        ' and (New Group) comes last.
        If ev Is Nothing Then Return ""
        If ev.ReassignGroupTextBoxMode Then
            Return (New clsJQuery.jqTextBox("NewGroupName_" & ev.evRef.ToString, "text", "", "Events", 20, True)).Build
        End If
        Dim dl As New clsJQuery.jqDropList("GroupReassign_" & ev.evRef.ToString, "Events", True)
        dl.style = "width: 150px"
        Dim cur As Integer = If(ev.EvGroup Is Nothing, -1, ev.EvGroup.Ref)
        Dim groups As List(Of EventGroup) = EventManager.GetAllEvGroups()
        groups.Sort(Function(a, b) String.Compare(a.Group, b.Group, True))
        For Each g As EventGroup In groups
            If g Is Nothing Then Continue For
            dl.AddItem(g.Group, g.Ref.ToString, g.Ref = cur)
        Next
        dl.AddItem("(New Group)", "-1-1-1", False)
        Return dl.Build
    End Function

    ''' <summary>The choice of the event's type ("(Enter New Type Name)" asks for a name), or the name box.</summary>
    Private Shared Function Content_Group_Type_Reassign_DropList(ByVal ev As EventClass) As String
        ' In text-box mode, a name box prefilled with the current type replaces the type list. Its
        ' post goes to the NewTypeName case.
        If ev Is Nothing Then Return ""
        If ev.ReassignTypeTextBoxMode Then
            Return (New clsJQuery.jqTextBox("NewTypeName_" & ev.evRef.ToString, "text", ev.sType, "Events", 20, True)).Build
        End If
        Return Util_GetTypeListTypeSelected(If(ev.sType, ""), "TypeReassign_" & ev.evRef.ToString, True).Build
    End Function

#End Region

End Class
