' Handles a post back from the events page for group-level controls: creating and renaming groups,
' adding events to a group, expanding, collapsing or deleting all of a group's events, and editing
' the group's global conditions and global actions. The posted name/value pairs are read in two
' passes. The first pass records intent flags and drag/drop endpoints and handles tab open and
' close. Then either a drag reorder is applied, or a second pass applies each control's change to
' the group named by its decoded group id, with pending adds done after that loop. Every path ends
' at RenderUpdates, which saves and redraws whichever group was last loaded into the shared
' evGroup variable, and sends markup and scripts back through divToUpdate and pageCommands.
Imports System.Collections.Specialized
Imports System.Text
Imports Scheduler.Classes

Partial Class eventsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Parts holds the posted form fields, Data is the raw post string handed unchanged to each
    ''' condition's or action's ProcessPostUI, and state supplies the user name for rebuilding
    ''' sliders. The result is True only when a group's name text actually changed.
    ''' </summary>
    Private Function postBackProc_Group(ByRef state As StateObject, ByRef Parts As NameValueCollection, ByRef Data As String) As Boolean
        Dim group_renamed As Boolean = False
        ' An empty or missing post returns False before any rendering or saving is queued.
        If Parts Is Nothing Then Return False
        If Parts.Count < 1 Then Return False
        Dim ref1 As String = ""
        Dim value As String = ""

        ' Coordinates for deferred adds, filled in by the second pass; -1 means no matching
        ' control was posted.
        Dim group_id_to_add_new_global_cond_to As Integer = -1
        Dim group_id_to_add_new_global_act_to As Integer = -1
        Dim event_trigger_or_action_to_add_new_global_cond_to As Integer = -1
        Dim cond_action_group_to_add_new_global_cond_to As Integer = -1
        ' These last four are captured in the first pass from the NewGlobalCondition control and
        ' are read when a GlobalCond field has no existing trigger to update.
        Dim position_to_add_new_global_cond_to As Integer = -1
        Dim position_to_add_new_global_act_to As Integer = -1
        Dim position_of_event_group_in_group As Integer = -1
        Dim pos_Of_Cond_Action_Group_in_Parent_Cond_Action_Group As Integer = -1

        ' Flags set in the first pass so the second pass knows which button was pressed, whatever
        ' order the keys arrive in.
        Dim group_addglobalcond_checked = False
        Dim group_addglobalact_checked = False
        ' ginfo1 keeps the control reported as dragged and ginfo2 the one reported as dropped;
        ' both condition and action drags share this pair.
        Dim ginfo1, ginfo2 As New EventWebControlInfo
        Dim drag_cond As Boolean = False
        Dim drag_act As Boolean = False
        Dim render_dragged_global_conditions_slider As Boolean = False
        Dim render_dragged_global_actions_slider As Boolean = False
        Dim render_dragged_EventGroup_Slider As Boolean = False
        Dim render_group_name As Boolean = False
        Dim newGlobalCondGroup_checked = False
        Dim group_deleteglobalact_checked = False
        Dim group_deleteglobalcond_checked = False
        ' Reused for every group lookup below; the render block at the end acts on whatever group
        ' was assigned here last.
        Dim evGroup As EventGroup = Nothing
        ' A message returned by ProcessPostUI and the id of the div it is written into; both must
        ' be non-empty for the message to be sent back.
        Dim sGlobalConditionMessages As String = ""
        Dim sGlobalConditionMessagesDivID As String = ""


        If (Not Parts Is Nothing) AndAlso Parts.Count > 0 Then

            ' First pass: only records flags and positions and handles tab open or close; nothing
            ' in the group model changes here.
            For i = 0 To Parts.Count - 1
                ref1 = Parts.GetKey(i)
                value = Parts(ref1).Trim
                ' Keys with no name are skipped.
                If Global_Utils.StringIsNullOrEmpty(ref1) Then Continue For

                Try
                    ' The plain "id" field is not a control key and cannot be decoded.
                    If ref1.Trim = "id" Then Continue For
                    Dim ctrlInfo As EventWebControlInfo = Util_Get_Control_Info(ref1.Trim)

                    ' Keys that Util_Get_Control_Info cannot parse into a control name and ids are
                    ' ignored.
                    If ctrlInfo.Decoded = False Then Continue For
                    Select Case ctrlInfo.Name_or_ID
                        Case "ConditionsFor"

                            If value = "tab_close" Then
                                ' Closing either the conditions or the actions tab records the
                                ' group's unselected tab state through the same helper.
                                UpdateGroupActionsConditionsUnselectedTabStatus(ctrlInfo.EvRef)
                            End If


                        Case "ActionsFor"

                            If value = "tab_close" Then
                                UpdateGroupActionsConditionsUnselectedTabStatus(ctrlInfo.EvRef)
                            End If
                        ' Only marks that an add was requested; where to add is taken from the
                        ' same control in the second pass.
                        Case "AddGlobalCondition"
                            group_addglobalcond_checked = True

                        Case "NewGlobalCondition"
                            newGlobalCondGroup_checked = True
                            ' The control's GroupID goes into position_to_add_new_global_cond_to,
                            ' its TriggerORActionID into position_of_event_group_in_group, and its
                            ' EventTriggerGroupID into the parent condition group; all three must
                            ' be at least 0 for a new condition to be created later.
                            position_to_add_new_global_cond_to = ctrlInfo.GroupID
                            position_of_event_group_in_group = ctrlInfo.TriggerORActionID
                            pos_Of_Cond_Action_Group_in_Parent_Cond_Action_Group = ctrlInfo.EventTriggerGroupID
                        Case "AddGlobalAction"
                            group_addglobalact_checked = True


                        ' A pending delete makes the second pass skip the other edit fields of
                        ' global actions or conditions, so the removed item is not also edited.
                        Case "DeleteGlobalAct"
                            group_deleteglobalact_checked = True
                        Case "DeleteGlobalCond"
                            group_deleteglobalcond_checked = True

                        Case "DivGCondDrag"
                            ' The flag is set by whichever of the two events arrives second, once
                            ' both recorded controls carry a group id above 0.
                            If value.Trim = "dragged" Then
                                ginfo1 = ctrlInfo
                                If ginfo1.GroupID > 0 And ginfo2.GroupID > 0 Then drag_cond = True
                            ElseIf value.Trim = "dropped" Then
                                ginfo2 = ctrlInfo
                                If ginfo1.GroupID > 0 And ginfo2.GroupID > 0 Then drag_cond = True
                            End If
                        Case "DivGActDrag"
                            ' Same pairing as for conditions, but it sets drag_act; the two drag
                            ' kinds share ginfo1 and ginfo2.
                            If value.Trim = "dragged" Then
                                ginfo1 = ctrlInfo
                                If ginfo1.GroupID > 0 And ginfo2.GroupID > 0 Then drag_act = True
                            ElseIf value.Trim = "dropped" Then
                                ginfo2 = ctrlInfo
                                If ginfo1.GroupID > 0 And ginfo2.GroupID > 0 Then drag_act = True
                            End If

                        Case "EventTabGroup"
                            If value = "tab_open" Then

                                ' When a group tab opens, a group whose name still starts with
                                ' "New Group" gets a script that clicks its name field, so the
                                ' user lands in renaming it.
                                Dim groupRendering As EventGroup = Global_Vars2.EventManager.GetEvGroup(ctrlInfo.EvRef)

                                If groupRendering IsNot Nothing AndAlso groupRendering.Group.StartsWith("New Group") Then
                                    pageCommands.Add("executefunction", "$('#" & "GroupName_" & ctrlInfo.EvRef.ToString & "_ID598385').click();")
                                End If
                                ' Queues a refresh of the opened tab's content div.
                                divToUpdate.Add("EventTabGroup" & "_" & ctrlInfo.EvRef.ToString & "_ID598385" & "_content", "hello")
                            End If
                    End Select


                Catch ex As Exception

                End Try
            Next


            ' A completed drag replaces all other processing: only one of the condition drag, the
            ' action drag or the second pass runs.
            If drag_cond Then
                Try
                    evGroup = Global_Vars2.EventManager.GetEvGroup(ginfo1.GroupID)
                Catch ex As Exception
                    evGroup = Nothing
                End Try
                If evGroup Is Nothing = False Then
                    ' A condition moves only within the same group and the same trigger group, and
                    ' only when the positions differ.
                    If ginfo1.GroupID = ginfo2.GroupID AndAlso ginfo1.EventTriggerGroupID = ginfo2.EventTriggerGroupID AndAlso ginfo1.TriggerORActionID <> ginfo2.TriggerORActionID Then
                        Dim Tr As EvTrig_BASE = Nothing

                        Tr = evGroup.GlobalConditions.GetOne(ginfo1.TriggerORActionID, CShort(ginfo1.EventTriggerGroupID))
                        If Tr Is Nothing = False Then
                            evGroup.GlobalConditions.RemoveAt(ginfo1.TriggerORActionID, CShort(ginfo1.EventTriggerGroupID))
                            ' For example, dragging position 1 onto position 3 in trigger group 2
                            ' removes the trigger at (1, 2) and inserts it again at position 3;
                            ' the trigger keeps its own group id.
                            evGroup.GlobalConditions.Add(Tr, ginfo2.TriggerORActionID)
                        End If

                    End If
                    ' Set whenever the group was found, so the group is saved and its slider
                    ' redrawn even if nothing moved.
                    render_dragged_EventGroup_Slider = True


                End If
            ElseIf drag_act Then
                Try
                    evGroup = Global_Vars2.EventManager.GetEvGroup(ginfo1.GroupID)
                Catch ex As Exception
                    evGroup = Nothing
                End Try
                If evGroup Is Nothing = False Then
                    ' Actions only need to share the group; actions carry no trigger group.
                    If ginfo1.GroupID = ginfo2.GroupID AndAlso ginfo1.TriggerORActionID <> ginfo2.TriggerORActionID Then
                        Dim act As EvAct_BASE = Nothing

                        act = evGroup.GlobalActions.GetOne(ginfo1.TriggerORActionID)
                        If act Is Nothing = False Then
                            evGroup.GlobalActions.Remove(ginfo1.TriggerORActionID)
                            ' The action's Action_Order is set to the drop target before it is
                            ' added back, e.g. dropping the action at order 2 onto 5 re-adds it
                            ' with order 5.
                            act.Action_Order = ginfo2.TriggerORActionID
                            evGroup.GlobalActions.Add(act)
                            render_dragged_EventGroup_Slider = True
                            render_dragged_global_actions_slider = True
                        End If

                    End If

                End If
            Else

                ' NOW PROCESS POST DATAS

                For i = 0 To Parts.Count - 1
                    ' Second pass: applies each control's change to the model.
                    ref1 = Parts.GetKey(i)
                    If Global_Utils.StringIsNullOrEmpty(ref1) Then Continue For
                    value = Parts(ref1).Trim
                    ' Unlike the first pass, keys with an empty value are ignored here.
                    If Global_Utils.StringIsNullOrEmpty(value) Then Continue For
                    Try


                        ' This key comes from the hidden field of the confirmation dialog built by
                        ' the DeleteAllEventsIn_ branch.
                        If ref1.StartsWith("Yes_DeleteAll_") Then
                            Dim groupref As Integer = -1
                            Try
                                ' The prefix "Yes_DeleteAll_" is 14 characters; Val reads the
                                ' leading number of the rest, so "Yes_DeleteAll_7" gives 7 and a
                                ' non-numeric tail gives 0.
                                groupref = CInt(Val(ref1.Substring(14).Trim))
                            Catch ex As Exception
                                groupref = -1
                            End Try
                            ' A group reference below 1, such as the -1 written when the dialog
                            ' was built from an unreadable key, deletes nothing.
                            If groupref >= 1 Then
                                Dim eventCol As List(Of EventClass) = Nothing
                                Try
                                    eventCol = Global_Vars2.EventManager.GetEvents(groupref, "All Types")
                                Catch ex As Exception
                                    eventCol = Nothing
                                End Try
                                ' A group with no events returns False at once, leaving the
                                ' remaining keys and the render block unprocessed.
                                If eventCol Is Nothing Then Return False
                                If eventCol.Count < 1 Then Return False

                                ' ok, delete all events here

                                Try
                                    For Each ev As EventClass In eventCol
                                        If ev Is Nothing Then Continue For
                                        ' Each event is deleted from the database first and then
                                        ' from the in-memory manager; a failure stops the loop,
                                        ' and events before it stay deleted.
                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DeleteEvent, ev, ev.evRef)
                                        Global_Vars2.EventManager.RemoveEvent(ev.evRef)
                                    Next
                                Catch ex As Exception

                                End Try

                                ' The whole page body is rebuilt from the current grouping for
                                ' this user.
                                Dim eventCols As List(Of List(Of EventClass)) = Global_Vars2.EventManager.EventsbyGroup(True, True, state.UserName)
                                divToUpdate.Add("EventPageContent", GetPage_MainContent(eventCols, state.UserName))
                            End If

                        End If

                        ' This is a separate If, not part of the ElseIf chain below, so a
                        ' Yes_DeleteAll_ key also falls through to the final Else branch.
                        If ref1.StartsWith("GroupName_") Then

                            If Global_Utils.StringIsNullOrEmpty(Parts(ref1)) = False Then

                                Dim groupref As Integer = -1
                                Try
                                    ' "GroupName_" is 10 characters; Val stops at the first
                                    ' non-numeric character, so "GroupName_12_x" yields group 12.
                                    groupref = CInt(Val(ref1.Substring(10).Trim))
                                Catch ex As Exception
                                    groupref = -1
                                End Try
                                If groupref < 1 Then Continue For
                                Try
                                    evGroup = Global_Vars2.EventManager.GetEvGroup(groupref)
                                Catch ex As Exception
                                    evGroup = Nothing
                                End Try
                                If evGroup IsNot Nothing Then

                                    Try
                                        If evGroup.Group Is Nothing Then evGroup.Group = ""
                                        ' Names are compared after trimming, so a post that only
                                        ' adds spaces does not count as a rename.
                                        If evGroup.Group.Trim <> Parts(ref1).Trim Then
                                            group_renamed = True
                                            ' After RenameGroup the group is fetched again by its
                                            ' reference, so later steps use the object the manager
                                            ' now holds.
                                            Global_Vars2.EventManager.RenameGroup(evGroup.Ref, Parts(ref1).Trim)
                                            Dim gref = evGroup.Ref
                                            evGroup = Nothing

                                            Try
                                                evGroup = Global_Vars2.EventManager.GetEvGroup(gref)
                                            Catch ex As Exception
                                                evGroup = Nothing
                                            End Try

                                            If evGroup IsNot Nothing Then
                                                render_group_name = True
                                                ' Both the unselected and the selected tab headers
                                                ' are refreshed with the new name.
                                                DIV_Refresh_Group_Name_Unselected(evGroup.Ref, Parts(ref1).Trim)
                                                DIV_Refresh_Group_Name_Selected(evGroup.Ref, Parts(ref1).Trim)
                                                ' Jumps straight to rendering; with
                                                ' render_group_name set, the renamed group is saved
                                                ' and its events slider redrawn, and no further keys
                                                ' are read.
                                                GoTo RenderUpdates

                                            End If

                                        End If
                                    Catch ex As Exception
                                        ' On failure the rename is logged and processing moves on
                                        ' to the next key.
                                        Global_Utils.fDEBUG_EVENTS("Error, failed to change and save an event group called " & evGroup.Group & ", exception: " + ex.Message)
                                    End Try


                                End If


                            End If

                        ElseIf ref1 = "AddNewGroup" And value.ToLower.Trim = "submit" Then
                            Try
                                ' Picks the first free name: "New Group" if unused, otherwise "New
                                ' Group 1", "New Group 2" and so on.
                                evGroup = Global_Vars2.EventManager.GetEvGroup("New Group")
                            Catch ex As Exception
                                evGroup = Nothing
                            End Try
                            If evGroup IsNot Nothing Then
                                ' For example, if "New Group" and "New Group 1" exist, the loop
                                ' stops at ni = 2 and creates "New Group 2". The loop ends only
                                ' when a lookup finds no group or throws.
                                Dim ni = 1
                                Do
                                    evGroup = Nothing
                                    Try
                                        evGroup = Global_Vars2.EventManager.GetEvGroup("New Group " & ni.ToString)
                                    Catch ex As Exception
                                        evGroup = Nothing
                                    End Try
                                    If evGroup Is Nothing Then
                                        Exit Do
                                    End If
                                    ni += 1
                                Loop

                                evGroup = New EventGroup
                                evGroup.Group = "New Group " & ni.ToString
                                Global_Vars2.EventManager.AddGroup(evGroup)

                            Else
                                evGroup = New EventGroup
                                evGroup.Group = "New Group"
                                Global_Vars2.EventManager.AddGroup(evGroup)
                            End If

                            Dim ev As EventClass
                            If evGroup Is Nothing = False Then


                                Try
                                    ' TopGroupRef and NewEventRef are set on the page builder so
                                    ' later rendering can find the new group and event.
                                    TopGroupRef = evGroup.Ref
                                    ev = New EventClass
                                    ' Each new group starts with one event that has a fresh
                                    ' reference and a name made unique from "New Event".
                                    ev.evRef = Global_Vars2.EventManager.GenEvRef
                                    ev.SetEvGroup = evGroup.Ref
                                    ev.sType = ""

                                    ev.Name = Global_Vars2.EventManager.MakeNameUnique("New Event")
                                    ' The event starts with EDIT_ALL cleared, and disabled when
                                    ' the global gNewEventDisabled setting is on.
                                    ev.Misc_Clear(evMISC.EDIT_ALL)

                                    If Global_Vars.gNewEventDisabled Then
                                        ev.Misc_Set(evMISC.DISABLED)
                                    End If

                                    ' Its single trigger is a time trigger marked new and not yet
                                    ' configured.
                                    Dim Tr As New EvTrig_TIME
                                    Tr.Misc_Set(evTrigMISC.NEW_TRIGGER)
                                    Tr.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                                    ev.Triggers.Add(Tr, -1)

                                    Global_Vars2.EventManager.AddEvent(ev)
                                    NewEventRef = ev.evRef
                                    ' The event is added to the manager before it is written to
                                    ' the database.
                                    AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
                                    render_dragged_EventGroup_Slider = True

                                    Dim eventCols As List(Of List(Of EventClass)) = Global_Vars2.EventManager.EventsbyGroup(True, True, state.UserName)

                                    divToUpdate.Add("EventPageContent", GetPage_MainContent(eventCols, state.UserName))
                                    ' The page body is rebuilt first, so the script that clicks
                                    ' the new group's name field finds the freshly rendered
                                    ' element.
                                    pageCommands.Add("executefunction", "$('#" & "GroupName_" & evGroup.Ref.ToString & "_ID598385').click();")
                                    ' With render_dragged_EventGroup_Slider set, the jump saves
                                    ' the new group and redraws its events slider; no further keys
                                    ' are read.
                                    GoTo RenderUpdates

                                Catch ex As Exception

                                End Try
                            End If

                        ElseIf value.ToLower.Trim = "submit" And ref1.Trim.StartsWith("CollapseAllEventsIn_") Then
                            ' "CollapseAllEventsIn_" is 20 characters, so "CollapseAllEventsIn_5"
                            ' gives group 5; references below 1 are ignored.
                            Dim grouprefStr = ref1.Trim.Substring(20)
                            Dim groupRef = -1
                            Try
                                groupRef = CInt(Val(grouprefStr))
                            Catch ex As Exception
                                groupRef = -1
                            End Try

                            If groupRef < 1 Then Continue For
                            Util_Collapse_Group_Events_Slider(groupRef, state.UserName)

                        ElseIf value.ToLower.Trim = "submit" And ref1.Trim.StartsWith("ExpandAllEventsIn_") Then
                            ' "ExpandAllEventsIn_" is 18 characters; the number after it is parsed
                            ' the same way as for collapsing.
                            Dim grouprefStr = ref1.Trim.Substring(18)
                            Dim groupRef = -1
                            Try
                                groupRef = CInt(Val(grouprefStr))
                            Catch ex As Exception
                                groupRef = -1
                            End Try

                            If groupRef < 1 Then Continue For

                            Util_Expand_Group_Events_Slider(groupRef, state.UserName)

                        ElseIf value.ToLower.Trim = "submit" And ref1.Trim.StartsWith("DeleteAllEventsIn_") Then
                            ' Deletion is not done here: this branch only shows a confirmation
                            ' dialog, and the real delete happens when the dialog posts back its
                            ' Yes_DeleteAll_ field.
                            Dim grouprefStr = ref1.Trim.Substring(18)
                            Dim groupRef = -1
                            Try
                                groupRef = CInt(Val(grouprefStr))
                            Catch ex As Exception
                                groupRef = -1
                            End Try
                            'delete all event group validate first
                            Dim sbH As New StringBuilder
                            sbH.Append(FormStart("eventdelate", "controlform", "post", ""))
                            sbH.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Delete Events", "Ok", -1, -1, True, False, False))
                            ' The group reference is carried in the hidden field's name, not its
                            ' value; no check is made here, so an unreadable reference becomes -1
                            ' and the later branch ignores it.
                            sbH.Append("<input  name='Yes_DeleteAll_" & groupRef.ToString & "' value='Yes' type='hidden'>")
                            sbH.Append("Do you wish to permanently delete this event group and all events in it?")
                            sbH.Append(FormEnd)

                            divToUpdate.Add("dyndialog", sbH.ToString)
                            ' The dialog markup is placed in the "dyndialog" div before the
                            ' command that opens it.
                            pageCommands.Add("opendialog", "dyndialog")

                        ElseIf value.ToLower.Trim = "submit" And ref1.Trim.StartsWith("AddEventTo_") Then
                            Dim groupRef = -1
                            Try
                                ' "AddEventTo_" is 11 characters; the event is added only to a
                                ' group that already exists.
                                groupRef = CInt(Val(ref1.Trim.Substring(11)))
                            Catch ex As Exception
                                groupRef = -1
                            End Try

                            If groupRef < 1 Then Continue For

                            Try
                                evGroup = Global_Vars2.EventManager.GetEvGroup(groupRef)
                            Catch ex As Exception
                                evGroup = Nothing
                            End Try

                            Dim ev As EventClass
                            If evGroup IsNot Nothing Then


                                Try

                                    ' The new event is built the same way as the one created with
                                    ' a new group: unique name, EDIT_ALL cleared, optionally
                                    ' disabled, one new time trigger.
                                    ev = New EventClass
                                    ev.evRef = Global_Vars2.EventManager.GenEvRef
                                    ev.SetEvGroup = evGroup.Ref
                                    ev.sType = ""
                                    ev.Name = Global_Vars2.EventManager.MakeNameUnique("New Event")
                                    ev.Misc_Clear(evMISC.EDIT_ALL)

                                    If Global_Vars.gNewEventDisabled Then
                                        ev.Misc_Set(evMISC.DISABLED)
                                    End If

                                    Dim Tr As New EvTrig_TIME
                                    Tr.Misc_Set(evTrigMISC.NEW_TRIGGER)
                                    Tr.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                                    ev.Triggers.Add(Tr, -1)


                                    Global_Vars2.EventManager.AddEvent(ev)
                                    NewEventRef = ev.evRef
                                    AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
                                    render_dragged_EventGroup_Slider = True
                                    ' Opens the new event's tab and clicks its name field so the
                                    ' user can rename it at once; the jump then saves the group
                                    ' and redraws its slider.
                                    pageCommands.Add("slidingtabopen", "EventTab_" & ev.evRef.ToString)
                                    pageCommands.Add("executefunction", "$('#" & "EventName_" & ev.evRef.ToString & "_ID598385').click();")
                                    GoTo RenderUpdates

                                Catch ex As Exception

                                End Try
                            End If
                        Else


                            ' Every other key is treated as a control inside a group's sliders and
                            ' needs a decoded name and a group id of at least 1.
                            value = Parts(ref1).Trim
                            If ref1.Trim = "id" Then Continue For
                            Dim ctrlInfo As EventWebControlInfo = Util_Get_Control_Info(ref1.Trim)

                            If ctrlInfo.Decoded = False Then Continue For
                            If ctrlInfo.GroupID < 1 Then Continue For
                            Try
                                ' The group is looked up again for each key, so controls from
                                ' several groups in one post each act on their own group.
                                evGroup = Global_Vars2.EventManager.GetEvGroup(ctrlInfo.GroupID)
                            Catch ex As Exception
                                evGroup = Nothing
                            End Try

                            If evGroup Is Nothing Then Continue For

                            Select Case ctrlInfo.Name_or_ID
                                Case "AdvancedMode"
                                    ' The key, not the value, carries the current mode: a key
                                    ' containing "_true" switches this user to simple mode, one
                                    ' containing "_false" to advanced mode.
                                    If ref1.ToLower.Contains("_true") Then
                                        If Global_Utils.StringIsNullOrEmpty(PageUserName) Then Continue For

                                        If Global_Vars2.WebUserInformation Is Nothing Then Continue For

                                        ' The mode is stored per user under PageUserName, so
                                        ' nothing changes when that name is empty.
                                        Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced = False
                                        DIV_Refresh_Events_Slider_Selected(evGroup.Group, evGroup.Ref)
                                        DIV_Refresh_Group_Events_Slider(evGroup.Ref, state.UserName)
                                    ElseIf ref1.ToLower.Contains("_false") Then
                                        If Global_Utils.StringIsNullOrEmpty(PageUserName) Then Continue For

                                        If Global_Vars2.WebUserInformation Is Nothing Then Continue For

                                        Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced = True
                                        DIV_Refresh_Events_Slider_Selected(evGroup.Group, evGroup.Ref)
                                        DIV_Refresh_Group_Events_Slider(evGroup.Ref, state.UserName)

                                    End If

                                Case "GlobalCondEditAll"

                                    ' Each post of this control flips the group's EditAll setting.
                                    evGroup.EditAll = Not evGroup.EditAll
                                    DIV_Refresh_Global_Conditions_Slider_Selected(evGroup.Ref)

                                Case "AddGlobalCondition"
                                    ' Only the coordinates are recorded; the condition is added
                                    ' after the loop, and only when the first pass also saw
                                    ' AddGlobalCondition.
                                    group_id_to_add_new_global_cond_to = ctrlInfo.GroupID
                                    event_trigger_or_action_to_add_new_global_cond_to = ctrlInfo.TriggerORActionID
                                    cond_action_group_to_add_new_global_cond_to = ctrlInfo.EventTriggerGroupID

                                Case "AddGlobalAction"
                                    ' The new action is inserted after this position once the loop
                                    ' ends.
                                    group_id_to_add_new_global_act_to = ctrlInfo.GroupID
                                    position_to_add_new_global_act_to = ctrlInfo.TriggerORActionID
                                Case "DeleteGlobalAct"
                                    ' Runs only when the first pass saw the delete button; the
                                    ' action is identified by its order number in
                                    ' TriggerORActionID.
                                    If group_deleteglobalact_checked = False Then Continue For
                                    Dim act As EvAct_BASE = Nothing
                                    Try
                                        act = evGroup.GlobalActions.GetOne(ctrlInfo.TriggerORActionID)
                                    Catch ex As Exception
                                        act = Nothing
                                    End Try
                                    If act Is Nothing Then Continue For
                                    evGroup.GlobalActions.Remove(ctrlInfo.TriggerORActionID)

                                    render_dragged_EventGroup_Slider = True
                                    render_dragged_global_actions_slider = True

                                Case "GlobalActTHENNEVER"
                                    ' Skipped while a delete is pending, so a removed action is
                                    ' not also enabled or disabled.
                                    If group_deleteglobalact_checked = True Then Continue For
                                    Dim act As EvAct_BASE = Nothing
                                    Try
                                        act = evGroup.GlobalActions.GetOne(ctrlInfo.TriggerORActionID)
                                    Catch ex As Exception
                                        act = Nothing
                                    End Try
                                    If act Is Nothing Then Continue For
                                    Select Case value.Trim
                                        ' "then" enables the action and "never" disables it; any
                                        ' other value leaves it unchanged but still redraws.
                                        Case "then" : act.Misc_Clear(evActMISC.DISABLED)
                                        Case "never" : act.Misc_Set(evActMISC.DISABLED)
                                    End Select

                                    render_dragged_EventGroup_Slider = True
                                    render_dragged_global_actions_slider = True

                                Case "EditGlobalAct"
                                    Dim act As EvAct_BASE = Nothing
                                    Try
                                        act = evGroup.GlobalActions.GetOne(ctrlInfo.TriggerORActionID)
                                    Catch ex As Exception
                                        act = Nothing
                                    End Try
                                    If act Is Nothing Then Continue For

                                    ' Editing sets EDIT_ACTION and clears NEW_ACTION; saving
                                    ' clears both.
                                    act.Misc_Set(evActMISC.EDIT_ACTION)
                                    act.Misc_Clear(evActMISC.NEW_ACTION)

                                    render_dragged_global_actions_slider = True
                                Case "SaveGlobalAct"
                                    Dim act As EvAct_BASE = Nothing
                                    Try
                                        act = evGroup.GlobalActions.GetOne(ctrlInfo.TriggerORActionID)
                                    Catch ex As Exception
                                        act = Nothing
                                    End Try
                                    If act Is Nothing Then Continue For

                                    act.Misc_Clear(evActMISC.EDIT_ACTION)
                                    act.Misc_Clear(evActMISC.NEW_ACTION)

                                    render_dragged_EventGroup_Slider = True
                                    render_dragged_global_actions_slider = True

                                Case "GlobalAct"

                                    ' The action type selector is ignored while a delete or an add
                                    ' is pending for global actions.
                                    If group_deleteglobalact_checked = True Then Continue For
                                    If group_addglobalact_checked = True Then Continue For

                                    Dim act As EvAct_BASE = Nothing
                                    Try
                                        act = evGroup.GlobalActions.GetOne(ctrlInfo.TriggerORActionID)
                                    Catch ex As Exception
                                        act = Nothing
                                    End Try

                                    Dim lActype = -1
                                    Dim lPaCount = 1
                                    Dim sPlugName = ""
                                    Dim sPlugInstance = ""
                                    Try
                                        ' A value with an underscore has the form
                                        ' "name:instance_count" or "name_count": "x:2_3" gives
                                        ' name "x", instance "2", count 3 and the fixed type code
                                        ' 99. A plain value is read with Val, so "5" gives 5 and
                                        ' text with no leading digits gives 0.
                                        If value.Contains("_") Then
                                            Dim sarray() As String = Split(value, "_")
                                            If sarray(0).Contains(":") Then
                                                sPlugName = Global_Utils.MidString(sarray(0), 1, ":").Trim
                                                sPlugInstance = Global_Utils.MidString(sarray(0), 2, ":").Trim
                                            Else
                                                sPlugName = sarray(0).Trim
                                            End If

                                            lPaCount = Convert.ToInt32(sarray(1))
                                            lActype = CInt(99)
                                        Else
                                            lActype = CInt(Val(value.Trim))
                                        End If

                                    Catch ex As Exception
                                        ' Only a failed conversion, such as "x_y" where "y" is not
                                        ' an integer, produces -2 and skips the key.
                                        lActype = -2
                                    End Try

                                    If lActype < 0 Then Continue For
                                    Dim aType As ACTION_TYPE = CType(lActype, ACTION_TYPE)
                                    Dim bTypeChanged = False
                                    ' A negative TriggerORActionID with no matching action means
                                    ' the empty "new action" selector was used; the action is
                                    ' created with order 0.
                                    If act Is Nothing And ctrlInfo.TriggerORActionID < 0 Then
                                        act = Global_Vars2.EventManager.CreateAction(aType)
                                        If act Is Nothing Then Continue For
                                        act.Action_Order = 0
                                        ' ACTION_GLOBAL_ACTIONS is marked configured at once;
                                        ' every other type starts as new and unconfigured.
                                        If aType <> ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then
                                            act.Misc_Set(evActMISC.NEW_ACTION)
                                            act.Misc_Clear(evActMISC.ACTION_CONFIGURED)
                                        Else
                                            act.Misc_Clear(evActMISC.NEW_ACTION)
                                            act.Misc_Set(evActMISC.ACTION_CONFIGURED)

                                        End If
                                        ' Plugin actions take the parsed name, instance and count,
                                        ' and their info object points at this group's reference.
                                        If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                                            Dim ap As EvACT_PLUGIN = CType(act, EvACT_PLUGIN)
                                            ap.mvarAI.TANumber = lPaCount
                                            ap.mvarPlugName = sPlugName
                                            ap.mvarInstance = sPlugInstance
                                            ap.mvarAI.evRef = evGroup.Ref
                                        End If
                                        evGroup.GlobalActions.Add(act)
                                        render_dragged_EventGroup_Slider = True
                                        render_dragged_global_actions_slider = True
                                        ' Creating an action ends handling of this key.
                                        Continue For
                                    Else
                                        If act Is Nothing Then Continue For
                                        ' The action is treated as changed when the type differs
                                        ' or, for a plugin action, when the posted count differs;
                                        ' a plain numeric value leaves the count at 1.
                                        If act.Action_Type <> aType Then bTypeChanged = True
                                        If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                                            If CType(act, EvACT_PLUGIN).mvarAI.TANumber <> lPaCount Then bTypeChanged = True
                                        End If
                                        If bTypeChanged Then
                                            ' action type was changed by the user
                                            Dim Oldorder As Integer = act.Action_Order
                                            ' A changed type replaces the action with a new one of
                                            ' the chosen type that keeps the old Action_Order, so
                                            ' it stays in the same place in the list.
                                            evGroup.GlobalActions.Remove(ctrlInfo.TriggerORActionID)

                                            act = Global_Vars2.EventManager.CreateAction(aType)
                                            If act IsNot Nothing Then
                                                act.Action_Order = Oldorder
                                                If aType <> ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then
                                                    act.Misc_Set(evActMISC.NEW_ACTION)
                                                    act.Misc_Clear(evActMISC.ACTION_CONFIGURED)
                                                Else
                                                    act.Misc_Clear(evActMISC.NEW_ACTION)
                                                    act.Misc_Set(evActMISC.ACTION_CONFIGURED)

                                                End If
                                                If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                                                    Dim ap As EvACT_PLUGIN = CType(act, EvACT_PLUGIN)
                                                    ap.mvarAI.TANumber = lPaCount
                                                    ap.mvarPlugName = sPlugName
                                                    ap.mvarInstance = sPlugInstance
                                                    ap.mvarAI.evRef = evGroup.Ref
                                                End If

                                                evGroup.GlobalActions.Add(act)

                                            End If
                                            render_dragged_EventGroup_Slider = True
                                            render_dragged_global_actions_slider = True
                                            Continue For
                                        End If
                                        ' Same type: the action's own ProcessPostUI reads the post
                                        ' and may return a message for the user.
                                        act.Misc_Clear(evActMISC.NEW_ACTION)
                                        sGlobalConditionMessages = act.ProcessPostUI(Data, ctrlInfo.TriggerORActionID)
                                        If Global_Utils.StringIsNullOrEmpty(sGlobalConditionMessages) Then sGlobalConditionMessages = ""

                                        render_dragged_global_actions_slider = True
                                        ' The message div id always ends in "_A-1", e.g.
                                        ' "DivGlobalActionMessage_L4_A-1" for group 4.
                                        If Not String.IsNullOrEmpty(sGlobalConditionMessages) Then sGlobalConditionMessagesDivID = "DivGlobalActionMessage_L" & evGroup.Ref.ToString & "_A" & "-1"
                                        render_dragged_global_actions_slider = True
                                        Continue For
                                    End If
                                Case "GlobalCondTrigIFANDIFORIF"
                                    ' The connector selector is ignored while a condition delete
                                    ' is pending.
                                    If group_deleteglobalcond_checked = True Then Continue For

                                    Dim redo_global_conds = False
                                    Select Case value.Trim
                                        ' "if" moves the trigger into trigger group 0 at position
                                        ' 0; a trigger already at group 0, position 0 is left as
                                        ' it is.
                                        Case "if"

                                            Dim tr As EvTrig_BASE = Nothing
                                            If ctrlInfo.EventTriggerGroupID <> 0 Or ctrlInfo.TriggerORActionID <> 0 Then

                                                tr = evGroup.GlobalConditions.GetOne(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))

                                                If tr IsNot Nothing Then
                                                    evGroup.GlobalConditions.RemoveAt(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))
                                                    tr.TriggerGroupID = 0
                                                    evGroup.GlobalConditions.Add(tr, 0)
                                                    redo_global_conds = True

                                                End If
                                            End If
                                        Case "or if"


                                            Dim tr As EvTrig_BASE = Nothing
                                            ' "or if" moves a trigger into a new OR group, the one
                                            ' returned by GetNextEmptyGroup, at position 0 of that
                                            ' group.
                                            If ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID = 0 Then
                                                'change the trigger group id of the first trigger in trigger or action group 0
                                                If evGroup.GlobalConditions.CountInGroup(0) > 1 Then
                                                    tr = evGroup.GlobalConditions.GetOne(0, 0)

                                                    If tr IsNot Nothing Then
                                                        evGroup.GlobalConditions.RemoveAt(0, 0)
                                                        tr.TriggerGroupID = CShort(evGroup.GlobalConditions.GetNextEmptyGroup())
                                                        evGroup.GlobalConditions.Add(tr, 0)
                                                        redo_global_conds = True
                                                    End If

                                                End If

                                            ElseIf ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID <> 0 Then
                                                'trigger group 0: change the group id of trigger or action id
                                                ' then move to an empty group
                                                tr = evGroup.GlobalConditions.GetOne(ctrlInfo.TriggerORActionID, 0)

                                                If tr IsNot Nothing Then
                                                    evGroup.GlobalConditions.RemoveAt(ctrlInfo.TriggerORActionID, 0)
                                                    tr.TriggerGroupID = CShort(evGroup.GlobalConditions.GetNextEmptyGroup())
                                                    evGroup.GlobalConditions.Add(tr, 0)
                                                    redo_global_conds = True
                                                End If

                                            ElseIf ctrlInfo.EventTriggerGroupID <> 0 And ctrlInfo.TriggerORActionID = 0 Then

                                            ElseIf ctrlInfo.EventTriggerGroupID <> 0 And ctrlInfo.TriggerORActionID <> 0 Then
                                                ' Any other trigger is moved the same way into the
                                                ' next empty group, leaving its old group.
                                                tr = evGroup.GlobalConditions.GetOne(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))
                                                If tr IsNot Nothing Then
                                                    evGroup.GlobalConditions.RemoveAt(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))

                                                    tr.TriggerGroupID = CShort(evGroup.GlobalConditions.GetNextEmptyGroup())
                                                    evGroup.GlobalConditions.Add(tr, 0)
                                                    redo_global_conds = True
                                                End If

                                            End If


                                        Case "and if"

                                            Dim tr As EvTrig_BASE = Nothing
                                            ' With "and if" on the first trigger of group 0 and
                                            ' more than one trigger there, it is removed and
                                            ' re-added at position 1, keeping its trigger group.
                                            If ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID = 0 Then
                                                If evGroup.GlobalConditions.CountInGroup(0) > 1 Then
                                                    tr = evGroup.GlobalConditions.GetOne(0, 0)

                                                    If tr IsNot Nothing Then
                                                        evGroup.GlobalConditions.RemoveAt(0, 0)
                                                        evGroup.GlobalConditions.Add(tr, 1)
                                                        redo_global_conds = True
                                                    End If

                                                End If
                                            ElseIf ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID <> 0 Then

                                            ElseIf ctrlInfo.EventTriggerGroupID <> 0 And ctrlInfo.TriggerORActionID = 0 Then
                                                ' The first trigger of a non-zero group with more
                                                ' than one member is moved to position 1 of that
                                                ' group.
                                                If evGroup.GlobalConditions.CountInGroup(CShort(ctrlInfo.EventTriggerGroupID)) > 1 Then
                                                    'this will disconnect from trigger above
                                                    tr = evGroup.GlobalConditions.GetOne(0, CShort(ctrlInfo.EventTriggerGroupID))

                                                    If tr IsNot Nothing Then
                                                        evGroup.GlobalConditions.RemoveAt(0, CShort(ctrlInfo.EventTriggerGroupID))
                                                        evGroup.GlobalConditions.Add(tr, 1)
                                                        redo_global_conds = True
                                                    End If
                                                Else
                                                    ' A lone trigger in a non-zero group is instead
                                                    ' joined to the nearest lower group that still has
                                                    ' triggers, or to group 0.
                                                    tr = evGroup.GlobalConditions.GetOne(0, CShort(ctrlInfo.EventTriggerGroupID))
                                                    If tr IsNot Nothing Then
                                                        evGroup.GlobalConditions.RemoveAt(0, CShort(ctrlInfo.EventTriggerGroupID))
                                                        Dim iGroup = ctrlInfo.EventTriggerGroupID - 1
                                                        Do


                                                            ' After RemoveAt the trigger's own group is empty,
                                                            ' so the scan starts one group lower. For example,
                                                            ' from group 3 with group 2 empty and group 1
                                                            ' non-empty, iGroup ends at 1.
                                                            If evGroup.GlobalConditions.CountInGroup(CShort(iGroup)) > 0 Or iGroup = 0 Then
                                                                Exit Do
                                                            End If
                                                            iGroup -= 1
                                                        Loop
                                                        If iGroup < 0 Then iGroup = 0
                                                        tr.TriggerGroupID = CShort(iGroup)
                                                        ' The trigger is re-added to the chosen group with
                                                        ' position -1.
                                                        evGroup.GlobalConditions.Add(tr, -1)
                                                        redo_global_conds = True
                                                    End If

                                                End If
                                            ElseIf ctrlInfo.EventTriggerGroupID <> 0 And ctrlInfo.TriggerORActionID <> 0 Then

                                            End If

                                    End Select

                                    ' Only an actual move marks the group for saving and redraws
                                    ' the conditions slider.
                                    If redo_global_conds Then
                                        render_dragged_EventGroup_Slider = True
                                        render_dragged_global_conditions_slider = True
                                    End If
                                Case "EditGlobalCond"

                                    Dim tr As EvTrig_BASE = Nothing
                                    Try
                                        ' Conditions are addressed by position (TriggerORActionID)
                                        ' and trigger group (EventTriggerGroupID) together.
                                        tr = evGroup.GlobalConditions.GetOne(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))
                                    Catch ex As Exception
                                        tr = Nothing
                                    End Try

                                    If tr Is Nothing Then
                                        Continue For
                                    End If
                                    ' Editing sets EDIT_TRIGGER and clears NEW_TRIGGER; saving
                                    ' clears both.
                                    tr.Misc_Set(evTrigMISC.EDIT_TRIGGER)
                                    tr.Misc_Clear(evTrigMISC.NEW_TRIGGER)


                                    render_dragged_global_conditions_slider = True
                                Case "SaveGlobalCond"
                                    Dim tr As EvTrig_BASE = Nothing
                                    Try
                                        tr = evGroup.GlobalConditions.GetOne(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))
                                    Catch ex As Exception
                                        tr = Nothing
                                    End Try

                                    If tr Is Nothing Then
                                        Continue For
                                    End If

                                    tr.Misc_Clear(evTrigMISC.NEW_TRIGGER)
                                    tr.Misc_Clear(evTrigMISC.EDIT_TRIGGER)

                                    render_dragged_global_conditions_slider = True
                                Case "GlobalCond"
                                    Dim tr As EvTrig_BASE = Nothing
                                    Try
                                        tr = evGroup.GlobalConditions.GetOne(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))
                                    Catch ex As Exception
                                        tr = Nothing
                                    End Try


                                    ' For a plain numeric value lPaCount keeps its default of 0,
                                    ' unlike actions, where it starts at 1.
                                    Dim lTRtype = -1
                                    Dim lPaCount As Integer
                                    Dim sPlugName = ""
                                    Dim sPlugInstance = ""

                                    Try
                                        ' Parsed like the action selector: "name:instance_count"
                                        ' or "name_count" gives the fixed type code 22, a plain
                                        ' value is read with Val, and only a failed conversion
                                        ' gives -2.
                                        If value.Contains("_") Then
                                            Dim sarray() As String = Split(value, "_")
                                            If sarray(0).Contains(":") Then
                                                sPlugName = Global_Utils.MidString(sarray(0), 1, ":").Trim
                                                sPlugInstance = Global_Utils.MidString(sarray(0), 2, ":").Trim
                                            Else
                                                sPlugName = sarray(0).Trim
                                            End If

                                            lPaCount = Convert.ToInt32(sarray(1))
                                            lTRtype = CInt(22)
                                        Else
                                            lTRtype = CInt(Val(value.Trim))
                                        End If

                                    Catch ex As Exception
                                        lTRtype = -2
                                    End Try
                                    If lTRtype < 0 Then Continue For
                                    If tr Is Nothing Then
                                        ' With no existing trigger, one is created only when the
                                        ' first pass saw NewGlobalCondition and all three captured
                                        ' values are at least 0.
                                        If newGlobalCondGroup_checked = False Then Continue For
                                        If position_to_add_new_global_cond_to < 0 Or position_of_event_group_in_group < 0 Or pos_Of_Cond_Action_Group_in_Parent_Cond_Action_Group < 0 Then Continue For
                                        Dim tType As TRIGGER_TYPE = CType(lTRtype, TRIGGER_TYPE)

                                        tr = Global_Vars2.EventManager.CreateTrigger(tType)
                                        If Not tr Is Nothing Then

                                            tr.Misc_Set(evTrigMISC.NEW_TRIGGER)
                                            tr.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)

                                            ' The new trigger takes its trigger group from the
                                            ' captured EventTriggerGroupID and its place from the
                                            ' captured TriggerORActionID, and starts with no sub
                                            ' type (-1).
                                            tr.TriggerGroupID = CShort(pos_Of_Cond_Action_Group_in_Parent_Cond_Action_Group)

                                            tr.TriggerSubType = -1
                                            ' related items should be set in new trig
                                            If tType = TRIGGER_TYPE.TYPE_PLUGIN Then
                                                Dim tp As EvTrig_PLUGIN = CType(tr, EvTrig_PLUGIN)
                                                tp.mvarPIName = sPlugName
                                                tp.mvarPIInstance = sPlugInstance
                                                tp.mvarTI.TANumber = lPaCount
                                                tp.mvarTI.evRef = evGroup.Ref
                                                Global_Vars2.EventManager.GenEvRef()
                                            End If

                                            evGroup.GlobalConditions.Add(tr, position_of_event_group_in_group)
                                            render_dragged_EventGroup_Slider = True

                                        End If
                                        ' The conditions slider is redrawn even when CreateTrigger
                                        ' returns nothing.
                                        render_dragged_global_conditions_slider = True
                                        Continue For
                                    End If

                                    Dim newTriggerType As TRIGGER_TYPE = CType(lTRtype, TRIGGER_TYPE)
                                    Dim bTypeChanged = False

                                    ' The trigger counts as changed when the type differs or, for
                                    ' a plugin trigger, when the count differs.
                                    If tr.TriggerType <> newTriggerType Then
                                        bTypeChanged = True
                                    End If
                                    If tr.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                                        If CType(tr, EvTrig_PLUGIN).mvarTI.TANumber <> lPaCount Then bTypeChanged = True
                                    End If
                                    If bTypeChanged Then
                                        ' trigger type was changed by the user
                                        evGroup.GlobalConditions.RemoveAt(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))
                                        tr = Global_Vars2.EventManager.CreateTrigger(newTriggerType)
                                        If tr IsNot Nothing Then

                                            tr.Misc_Set(evTrigMISC.NEW_TRIGGER)
                                            tr.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                                            tr.TriggerGroupID = CShort(ctrlInfo.EventTriggerGroupID)
                                            tr.TriggerSubType = -1
                                            'renew related fields in new trig
                                            If tr.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                                                Dim tp As EvTrig_PLUGIN = CType(tr, EvTrig_PLUGIN)
                                                tp.mvarPIName = sPlugName
                                                tp.mvarPIInstance = sPlugInstance
                                                tp.mvarTI.TANumber = lPaCount
                                                tp.mvarTI.evRef = evGroup.Ref

                                            End If

                                            evGroup.GlobalConditions.Add(tr, ctrlInfo.TriggerORActionID)

                                            render_dragged_EventGroup_Slider = True
                                        End If


                                        render_dragged_global_conditions_slider = True
                                        Continue For
                                    End If
                                    ' Same type: only the NEW_TRIGGER flag is cleared, and the
                                    ' detail fields are handled by SubGlobalCond.
                                    tr.Misc_Clear(evTrigMISC.NEW_TRIGGER)
                                    render_dragged_global_conditions_slider = True
                                Case "SubGlobalCond"


                                    ' The sub type field is ignored while an add-condition request
                                    ' is pending.
                                    If group_addglobalcond_checked = True Then Continue For


                                    Dim tr As EvTrig_BASE = Nothing
                                    Try
                                        tr = evGroup.GlobalConditions.GetOne(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))
                                    Catch ex As Exception
                                        tr = Nothing
                                    End Try


                                    Dim nTrigType As Integer

                                    Try
                                        nTrigType = CInt(Val(value.Trim))
                                    Catch ex As Exception
                                        nTrigType = -2
                                    End Try

                                    If tr Is Nothing Then Continue For

                                    ' A sub type below 1, including text that Val reads as 0,
                                    ' clears the sub type to -1 without calling ProcessPostUI.
                                    If nTrigType < 1 Then


                                        tr.TriggerSubType = -1


                                        render_dragged_global_conditions_slider = True
                                        Continue For
                                    End If


                                    Dim nCurrentSubTrigIfGroup = tr.TriggerSubType

                                    tr.TriggerSubType = nTrigType


                                    ' With a sub type set, the trigger's own ProcessPostUI reads
                                    ' the post; the reply "REFRESHACTIONS" is not shown as a
                                    ' message but also triggers a redraw of the actions slider.
                                    sGlobalConditionMessages = tr.ProcessPostUI(Data, ctrlInfo.TriggerORActionID)
                                    If Global_Utils.StringIsNullOrEmpty(sGlobalConditionMessages) Then sGlobalConditionMessages = ""
                                    If sGlobalConditionMessages.Trim = "REFRESHACTIONS" Then
                                        sGlobalConditionMessages = ""

                                        render_dragged_global_actions_slider = True
                                    End If

                                    render_dragged_global_conditions_slider = True


                                    ' The message div is keyed by group, trigger group and
                                    ' position, e.g. group 4, trigger group 1, position 2 gives
                                    ' "DivGlobalConditionMessage_L4_G1_T2".
                                    sGlobalConditionMessagesDivID = "DivGlobalConditionMessage_L" & evGroup.Ref.ToString & "_G" & ctrlInfo.EventTriggerGroupID.ToString & "_T" & ctrlInfo.TriggerORActionID.ToString

                                    Continue For


                                Case "DeleteGlobalCond"

                                    ' A key is skipped only when both ids are negative; the delete
                                    ' then runs only if the first pass saw the delete button.
                                    If ctrlInfo.EventTriggerGroupID < 0 And ctrlInfo.TriggerORActionID < 0 Then Continue For

                                    If group_deleteglobalcond_checked = True Then


                                        Dim tr As EvTrig_BASE = Nothing
                                        Try
                                            tr = evGroup.GlobalConditions.GetOne(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))

                                        Catch ex As Exception
                                            tr = Nothing
                                        End Try
                                        If tr Is Nothing Then Continue For
                                        evGroup.GlobalConditions.RemoveAt(ctrlInfo.TriggerORActionID, CShort(ctrlInfo.EventTriggerGroupID))

                                        render_dragged_EventGroup_Slider = True
                                        render_dragged_global_conditions_slider = True
                                        Continue For
                                    End If


                            End Select


                        End If ' if submit after slider

                    Catch ex As Exception
                        ' An exception in one key is written to the monitor log with the exception
                        ' message, and the loop continues with the next key.
                        Global_Utils.WriteMon("Error", "Exception in post processing (Group, " & Erl().ToString & ") of the Events page: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    End Try

                Next

                ' The pending condition add runs only when both the first-pass flag and a group id
                ' from the second pass are present.
                If group_addglobalcond_checked = True AndAlso group_id_to_add_new_global_cond_to > 0 Then
                    Try
                        evGroup = Global_Vars2.EventManager.GetEvGroup(group_id_to_add_new_global_cond_to)
                    Catch ex As Exception
                        evGroup = Nothing
                    End Try
                    If evGroup Is Nothing = False Then
                        ' Negative coordinates are clamped to 0, so a request without ids adds to
                        ' trigger group 0 at position 1.
                        If cond_action_group_to_add_new_global_cond_to < 0 Then cond_action_group_to_add_new_global_cond_to = 0
                        If event_trigger_or_action_to_add_new_global_cond_to < 0 Then event_trigger_or_action_to_add_new_global_cond_to = 0
                        Dim ltr As New EvTrig_TIME
                        ltr.TriggerGroupID = CShort(cond_action_group_to_add_new_global_cond_to)
                        ltr.Misc_Set(evTrigMISC.NEW_TRIGGER)
                        ' The new time trigger goes one place after the clicked one, e.g. clicking
                        ' add on position 2 of trigger group 1 inserts at position 3 of group 1.
                        evGroup.GlobalConditions.Add(ltr, event_trigger_or_action_to_add_new_global_cond_to + 1)
                        render_dragged_EventGroup_Slider = True
                        render_dragged_global_conditions_slider = True
                    End If
                End If
                If group_addglobalact_checked = True AndAlso group_id_to_add_new_global_act_to > 0 Then
                    Try
                        evGroup = Global_Vars2.EventManager.GetEvGroup(group_id_to_add_new_global_act_to)
                    Catch ex As Exception
                        evGroup = Nothing
                    End Try
                    If evGroup Is Nothing = False Then
                        Dim nAct As New EvACT_DEVICE
                        ' The new device action gets an order one past the clicked position, so a
                        ' position of -1 gives order 0.
                        nAct.Action_Order = position_to_add_new_global_act_to + 1
                        nAct.Misc_Set(evActMISC.NEW_ACTION)
                        evGroup.GlobalActions.Add(nAct)
                        render_dragged_EventGroup_Slider = True
                        render_dragged_global_actions_slider = True
                    End If
                End If

            End If ' drag_cond or act

        End If

' Every path, including the GoTo jumps, ends here; the save and the redraws act on whatever group
' evGroup holds at this point.
RenderUpdates:
        If (render_group_name Or render_dragged_EventGroup_Slider) AndAlso evGroup IsNot Nothing Then

            ' The group is written to the database only when a rename, a move, an add or a
            ' structural change marked it.
            AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEventGroup, evGroup, evGroup.Ref)

            If render_group_name Or render_dragged_EventGroup_Slider Then
                DIV_Refresh_Group_Events_Slider(evGroup.Ref, state.UserName)
            End If


        End If
        If render_dragged_global_conditions_slider AndAlso evGroup IsNot Nothing Then
            ' The conditions and actions sliders are redrawn independently, so one post can
            ' refresh both.
            DIV_Refresh_Global_Conditions_Slider(evGroup.Ref)

        End If
        If render_dragged_global_actions_slider AndAlso evGroup IsNot Nothing Then
            DIV_Refresh_Global_Actions_Slider(evGroup.Ref)
        End If

        ' A message is sent only when both the text and its target div id were set, so a cleared
        ' "REFRESHACTIONS" reply shows nothing.
        If Not String.IsNullOrEmpty(sGlobalConditionMessages) AndAlso Not String.IsNullOrEmpty(sGlobalConditionMessagesDivID) Then
            divToUpdate.Add(sGlobalConditionMessagesDivID, sGlobalConditionMessages)

        End If

        ' True only when the rename branch changed the name text.
        Return group_renamed
    End Function

End Class
