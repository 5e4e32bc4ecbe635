' Builds HTML fragments for the events web page: the trigger list of one event, and the header
' block of an event-group tab. Content_SingleEvent_Triggers walks every trigger group and each
' trigger in it. It wraps each trigger in jQuery drag/drop divs and a form, then hands the row
' markup to Content_SingleEvent_Triggers_SingleTriggerRow. The row function picks edit or display
' mode from the trigger's misc flags and writes the IF / AND IF / OR IF label, the trigger pickers
' or formatted text, end buttons and an optional edit row. Rendering changes the trigger objects
' in place: it sets evRef and Condition, clears NEW_TRIGGER and empties UIMessage. Exceptions in
' the trigger functions are caught and turned into text in the returned HTML.
Imports System.Text
Imports Scheduler.Classes
Imports HomeSeerAPI
Partial Class eventsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder
#Region "Events Page Functions"
#Region "Event Triggers"
    ''' <summary>
    ''' Returns "" when the event is Nothing or has no trigger groups. If an exception escapes the
    ''' loops, the HTML built so far is still returned, followed by the error text.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Triggers(ByRef ev As EventClass) As String
        If ev Is Nothing Then Return ""
        Dim stb As New StringBuilder
        Try
            If ev.Triggers Is Nothing Then
                ' Attaches an empty trigger collection to the event so that GroupCount can be read
                ' below. This changes the event itself, not just the output.
                ev.Triggers = New clsTriggersInEvent(ev.evRef)
            End If
            Dim oTrig As EvTrig_BASE
            Dim iGrp As Integer
            Dim iNumInGroup As Short
            Dim iTrig As Integer
            Dim sUnique As String = ""
            Dim TrigGroupCount As Integer
            TrigGroupCount = ev.Triggers.GroupCount
            If TrigGroupCount = 0 Then Return ""
            Dim bLastInGroup As Boolean
            Dim bGroupedTriggers As Boolean
            ' When EDIT_ALL is set, this value is passed as ForceEdit, so every row of the event
            ' renders in edit mode.
            bGroupedTriggers = ev.MiscCheck(evMISC.EDIT_ALL)


            For iGrp = 0 To TrigGroupCount - 1
                iNumInGroup = CShort(ev.Triggers.CountInGroup(CShort(iGrp)))
                ' A group that reports zero triggers is still visited once with index 0. If GetOne
                ' then returns Nothing or throws, that slot is skipped.
                If iNumInGroup = 0 Then iNumInGroup = 1
                For iTrig = 0 To iNumInGroup - 1
                    Try
                        ' An exception from GetOne is treated as a missing trigger, so one bad
                        ' slot does not stop the other triggers from rendering.
                        oTrig = ev.Triggers.GetOne(iTrig, CShort(iGrp))
                    Catch ex As Exception
                        oTrig = Nothing
                    End Try
                    If oTrig Is Nothing Then Continue For
                    'rendering of the dragging/droping onto html has to be done in this class.
                    oTrig.evRef = ev.evRef
                    ' Example: event 42, group 1, trigger 2 gives "_42_G1_T2". Every div, form and
                    ' control ID in the row carries this suffix, which keeps them distinct across
                    ' groups and events on the same page.
                    sUnique = "_" & ev.evRef.ToString & "_G" & iGrp.ToString & "_T" & iTrig.ToString
                    'build drop zone for current trigger. This is the zone in a div that the mouse pointer must be pointing at for dropping to occur

                    If (iTrig > 0) And (Not (iTrig = (iNumInGroup - 1))) Then
                        stb.Append(clsJQuery.DivStart("DivTrigDragAccept" & sUnique, "DivTrigDragClass", False, True, ".DivTrigDragClass", "", "Events"))
                        stb.Append(clsJQuery.DivEnd)
                    End If

                    'build draggable item
                    stb.Append(clsJQuery.DivStart("DivTrigDrag" & sUnique, "DivTrigDragClass", IIf(iTrig = 0, False, True), IIf(iTrig = 0, False, True), ".DivTrigDragClass", "", "Events"))
                    'make the FORM and TABLE
                    stb.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("EventTrigForm" & sUnique, "ETF" & sUnique, "post") & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartTable() & vbCrLf)

                    ' Only the last trigger of its group gets True, and it is passed down to the
                    ' row's end buttons.
                    bLastInGroup = IIf(iTrig = iNumInGroup - 1, True, False)

                    stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("DivTrigger" & sUnique, "") & vbCrLf)
                    ' bGroupedTriggers arrives as the row's ForceEdit argument.
                    stb.Append(Content_SingleEvent_Triggers_SingleTriggerRow(ev, oTrig, sUnique, iTrig, iGrp, bLastInGroup, bGroupedTriggers))
                    stb.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd & vbCrLf)
                    ' Closing tags run in the reverse of opening order: the inner DivTrigger div,
                    ' the table, the form, then the outer draggable div.
                    stb.Append("</table>" & vbCrLf & vbCrLf)
                    stb.append(PageBuilderAndMenu.clsPageBuilder.FormEnd & vbCrLf)
                    stb.Append(clsJQuery.DivEnd)

                Next
            Next
        Catch ex As Exception
            If ev IsNot Nothing Then
                ' The same message goes to the monitor log and is appended after the partial HTML,
                ' so the failure is visible on the page as well.
                Global_Utils.WriteMon("Error", "Exception rendering triggers for event " & Global_Utils.EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
                stb.Append("<br>" & vbCrLf & "Exception rendering triggers for event " & Global_Utils.EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
            Else
                Global_Utils.WriteMon("Error", "Exception rendering triggers for event because it is potentially 'Nothing': " & ex.Message)
                stb.Append("<br>" & vbCrLf & "Exception rendering triggers for event because it is potentially 'Nothing': " & ex.Message)
            End If
        End Try

        Return stb.ToString
    End Function
    ''' <summary>
    ''' Returns an error sentence instead of throwing when the event or the unique suffix is
    ''' missing. Output is an optional OR spacer row, an optional one-shot message row, the main row
    ''' (connector, trigger, buttons), then an optional edit-UI row.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Triggers_SingleTriggerRow(ByRef ev As EventClass,
                                                                      ByRef Trig As EvTrig_BASE,
                                                                      ByRef sUnique As String,
                                                                      ByRef iTrig As Integer,
                                                                      ByRef TrigGroup As Integer,
                                                                      ByVal LastOne As Boolean,
                                                                      Optional ByVal ForceEdit As Boolean = False) As String
        If ev Is Nothing Then Return "Error rendering trigger row (Group=" & TrigGroup.ToString & ", TrigIndex=" & _
            iTrig.ToString & "): The event reference passed is NOTHING."
        If Global_Utils.StringIsNullOrEmpty(sUnique) Then Return "Error rendering trigger row (Group=" & TrigGroup.ToString & ", TrigIndex=" & _
            iTrig.ToString & "): The unique ID string is NOTHING."

        Dim stb As New StringBuilder
        Dim bEditMode As Boolean = False
        Dim bTriggerUIComplete As Boolean = False
        Dim sRowType$
        ' Row styles alternate by index within a group, for example iTrig 3 gives
        ' "event_Triggers_1". Numbering restarts at 0 in each group.
        sRowType = IIf(iTrig Mod 2 = 0, "event_Triggers_0", "event_Triggers_1")
        Try
            ' In forced edit, a configured trigger still flagged NEW loses that flag. It is then
            ' drawn through the edit branch further down, not the new-trigger branch.
            If ForceEdit Then
                'force edit mode 
                bEditMode = True
                'if the trigger is configured, then we know that we are just starting the editing,
                '   otherwise, for a new uninitialized trigger this will just clear things.
                If Trig IsNot Nothing Then
                    If Trig.TriggerConfigured AndAlso Trig.Misc(evTrigMISC.NEW_TRIGGER) Then
                        Trig.Misc_Clear(evTrigMISC.NEW_TRIGGER)
                    End If
                End If
            Else
                ' Without forced edit, the row edits when the trigger is unconfigured, has
                ' EDIT_TRIGGER, or still has NEW_TRIGGER. NEW is cleared first on configured
                ' triggers, so only unconfigured ones can keep it. A Nothing trigger always edits.
                If Not Trig Is Nothing Then
                    'clause below is intended to clear new flag if it has been accidentally set for a configured (or unconfigured)
                    'NOTE: Originally written to handle condition where trigger was copied from another event.
                    Dim bIsEditing As Boolean = Trig.Misc(evTrigMISC.EDIT_TRIGGER)
                    If Trig.TriggerConfigured Then
                        If Trig.Misc(evTrigMISC.NEW_TRIGGER) = True Then Trig.Misc_Clear(evTrigMISC.NEW_TRIGGER)
                    Else
                        bEditMode = True
                    End If

                    If bIsEditing Then
                        bEditMode = True
                    End If
                    If Trig.Misc(evTrigMISC.NEW_TRIGGER) = True Then
                        bEditMode = True
                    End If
                Else
                    bEditMode = True
                End If
            End If
            Dim AndOr As enumAndOr = Nothing

            ' The connector follows position. Group 0, index 0 gives IF. Index 0 of any later
            ' group gives OR IF, for example group 2, index 0. Every other index gives AND IF, for
            ' example group 0, index 3.
            If (iTrig = 0) And (TrigGroup = 0) Then
                AndOr = enumAndOr._If
            ElseIf iTrig = 0 Then
                AndOr = enumAndOr._Or
            Else
                AndOr = enumAndOr._And
            End If

            ' Index 0 of groups after the first gets a blank spacer row ahead of its OR IF,
            ' separating it from the previous group.
            If AndOr = enumAndOr._Or Then 'add a line before each new OR IF sentence, this only happens in a group

                stb.Append(Web_UI_Util.HTML_StartRow(sRowType) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("event_CondThen_Width_Or_Spacer", 20, HTML_Align.NONE, True, 6) & vbCrLf)
                stb.Append(Web_UI_Util.AddNBSP(1))
                stb.Append("</td>" & vbCrLf)

                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            If Not (Trig Is Nothing) Then
                ' The message is shown once and then reset to "", so it does not appear again on
                ' the next render.
                If Not String.IsNullOrEmpty(Trig.UIMessage.Trim) Then
                    stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("event_Message", 20, , True) & vbCrLf)
                    stb.Append(Trig.UIMessage)
                    Trig.UIMessage = ""
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                End If
            End If


            stb.Append(Web_UI_Util.HTML_StartRow(sRowType) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("event_CondThen_Width", 1, HTML_Align.NONE, True) & vbCrLf)
            ' The drop list is always built, but it is only written out in the editing branch
            ' below.
            Dim AndIf As New clsJQuery.jqDropList("TrigIFANDIFORIF" & sUnique, "Events", True)
            If AndOr = enumAndOr._And Then
                stb.Append(Web_UI_Util.AddNBSP(3) & vbCrLf)
            End If

            ' An edited row other than the very first one gets an AND IF / OR IF selector,
            ' preselected to the current connector. The first trigger of the event always shows
            ' plain text.
            If (bEditMode = True) And ((iTrig > 0) Or (TrigGroup > 0)) Then
                AndIf.AddItem("AND IF", "and if", IIf(AndOr = enumAndOr._And, True, False))
                AndIf.AddItem("OR IF", "or if", IIf(AndOr = enumAndOr._Or, True, False))
                stb.Append(AndIf.Build())
            Else
                Select Case AndOr
                    Case enumAndOr._And
                        stb.Append("AND IF" & vbCrLf)
                    Case enumAndOr._If
                        stb.Append("IF" & vbCrLf)
                    Case enumAndOr._Or
                        stb.Append("OR IF" & vbCrLf)
                    Case enumAndOr._Undefined
                        stb.Append("(Error)" & vbCrLf)
                End Select
            End If


            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("event_if_then_text", 16, , False) & vbCrLf)

            If Not Trig Is Nothing Then

                ' Condition is recomputed on every render from position alone. AND rows are
                ' conditions; the first row of each group is not. Moving a trigger between
                ' positions therefore changes it.
                If AndOr = enumAndOr._And Then
                    Trig.Condition = True
                Else
                    Trig.Condition = False
                End If


                ' If the sub-trigger list is Nothing, the cell shows "Error." and the rest of the
                ' row is still built.
                Dim tSubNames() As structTNUI = Util_SubTriggerNames(Trig, IIf((AndOr = enumAndOr._And), True, False), True)

                If tSubNames Is Nothing Then
                    stb.Append("Error.")

                ElseIf Trig.Misc(evTrigMISC.NEW_TRIGGER) Then
                    'If the list of sub trigger options returns > 1, then populate a drop list and show it.
                    If (AndOr = enumAndOr._And) And (Trig.TriggerType = TRIGGER_TYPE.TYPE_MANUAL) Then
                        'But the type shouldn't be manual if the type was not explicitly solicited. 
                        'We've seen this type of policy before where functions somethimes default to a specific
                        'value.  In these situations, it's better to explicitly require the passing of a
                        'value to the function rather than using a default.  In that way, the programmer is
                        'forced to think about what the default should be based on the receiving function's
                        'needs, something that is often overlooked when a default exists.
                        stb.Append(Util_GetFullTriggerList(CShort(-1), Trig, "Trig" & sUnique, "DivTrigger" & sUnique, AndOr = enumAndOr._And, True).Build())
                    Else
                        stb.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, AndOr = enumAndOr._And, True).Build())
                    End If


                    ' The sub-type selector is added only when there is more than one sub-trigger
                    ' name to choose from.
                    If tSubNames.Count > 1 Then
                        stb.Append(Util_SubTNUI_To_DropList(tSubNames, "SubTrig" & sUnique, Trig, Trig.TriggerSubType, "DivTrigger" & sUnique).Build())
                    End If
                ElseIf bEditMode Then
                    'Editing a rendered trigger
                    If tSubNames.Count > 1 Then
                        ' With several sub-types, the type list is repeated only while no sub-type
                        ' has been chosen (negative value). The sub-type list is always shown in
                        ' that case.
                        If (Trig.TriggerSubType < 0) Then
                            stb.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, AndOr = enumAndOr._And, True).Build())
                        End If
                        stb.Append(Util_SubTNUI_To_DropList(tSubNames, "SubTrig" & sUnique, Trig, Trig.TriggerSubType, "DivTrigger" & sUnique).Build())
                    Else
                        stb.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, AndOr = enumAndOr._And, True).Build())
                    End If
                Else
                    ' In display mode the trigger formats itself. Setting bTriggerUIComplete keeps
                    ' the extra edit row from being added below.
                    stb.Append(Trig.FormatUI())
                    bTriggerUIComplete = True
                End If
            Else
                ' No trigger object exists here, so the full list is built starting from the
                ' manual type.
                stb.Append(Util_GetFullTriggerList(TRIGGER_TYPE.TYPE_MANUAL, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, AndOr = enumAndOr._And, True).Build())
            End If

            stb.Append("</td>" & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartCell("", 3, HTML_Align.RIGHT, True) & vbCrLf)
            ' CInt(True) is -1 and CInt(False) is 0 in VB, so the button mode enum gets -1 in edit
            ' mode and 0 otherwise. The flag after the three Falses is True only when the event
            ' holds two or more triggers in total.
            stb.Append(Util_Add_Event_End_Buttons(sUnique, "EventTrigForm" & sUnique, ev.evRef, CType(CInt(bEditMode), enumEditButtonMode), False, False, False, IIf(ev.Triggers.Count < 2, False, True), LastOne, enumAddButtonsType.Trigger))
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)


            'EventTriggerEditBox edit controls
            '   Note: Only design for maybe 2 additional rows below, ideally only two: one for parameters, and maybe one for the config button. 

            Dim sUIText$ = "" 'this is a possible content of additional controls to create the trigger edit screen.
            ' The extra row needs an existing trigger that FormatUI did not already render and
            ' that is new or in edit mode. If BuildUI returns empty text, no row is added.
            If (Not Trig Is Nothing) AndAlso _
                ((Not bTriggerUIComplete) AndAlso ((Trig.Misc(evTrigMISC.NEW_TRIGGER) Or bEditMode))) Then
                sUIText = Trig.BuildUI(sUnique)

                If Not Global_Utils.StringIsNullOrEmpty(sUIText) Then
                    stb.Append(Web_UI_Util.HTML_StartRow(sRowType) & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.RIGHT, True) & vbCrLf)
                    stb.Append(Web_UI_Util.AddNBSP(1) & vbCrLf)
                    stb.Append("</td>" & vbCrLf)

                    stb.Append(Web_UI_Util.HTML_StartCell("", 19, HTML_Align.LEFT, False) & vbCrLf)
                    stb.Append(sUIText)
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                End If
            End If

            Return stb.ToString

        Catch ex As Exception
            ' Any exception discards the partly built row, and only the message is returned in its
            ' place.
            Return "Exception rendering Trigger Row: " & ex.Message
        End Try

    End Function
#End Region 'Event Triggers

    ''' <summary>
    ''' The ID uses the flag as passed, before any inversion. For example ("AdvancedMode_L", True,
    ''' "7", False) gives "AdvancedMode_L7_True".
    ''' </summary>
    Public Shared Function AddAdvancedButton(id$, bAdvanced As Boolean, sGroupID$, bFromActions As Boolean) As String
        Dim ButtonAdvanced As clsJQuery.jqButton = Nothing
        ButtonAdvanced = New clsJQuery.jqButton(id & sGroupID & "_" & bAdvanced.ToString, , "Events", False)

        ' When called from actions, the flag is flipped. An advanced user gets the basic image
        ' with the "Standard" tooltip, and a basic user gets the advanced image with the "Click to
        ' Enable" tooltip.
        If bFromActions Then bAdvanced = Not bAdvanced
        If bAdvanced = True Then
            ButtonAdvanced.imagePathNormal = "\images\HomeSeer\ui\advanced.png"
            If bFromActions Then
                ButtonAdvanced.toolTip = "Advanced Options are Available, Click to Enable"
            Else
                ButtonAdvanced.toolTip = "Advanced Editing Mode is Enabled"
            End If
        Else
            ButtonAdvanced.imagePathNormal = "\images\HomeSeer\ui\basic.png"
            ButtonAdvanced.toolTip = "Standard Editing Mode is Enabled"
        End If
        Return ButtonAdvanced.Build()
    End Function
#Region "Tabbed Content, Events in Group"
    ''' <summary>
    ''' Returns error text for a Nothing or blank user name. Otherwise it builds a two-row table: a
    ''' row of buttons with spacing cells, and a solid-line separator row.
    ''' </summary>
    Private Shared Function Content_Tab_Selected_Group_Events(ByRef sGroup As String, ByRef sGroupID As String, ByVal UName As String) As String

        If UName Is Nothing Then Return "Error, user name is nothing."
        If String.IsNullOrEmpty(UName.Trim) Then Return "Error, user name is an empty value."

        Dim stb As New StringBuilder
        Dim jButton As clsJQuery.jqButton = Nothing


        stb.Append(Web_UI_Util.HTML_StartTable() & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        'TEXT at the left of the row
        stb.Append(Web_UI_Util.HTML_StartCell("", 3, , True) & vbCrLf)
        stb.Append("Events:")
        stb.Append(Web_UI_Util.AddNBSP(4) & vbCrLf)
        'button for adding an event, part of the first EVENTs subheading
        jButton = New clsJQuery.jqButton("AddEventTo_" & sGroupID, , "Events", False)
        jButton.toolTip = "Add an event to the group"
        jButton.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
        stb.Append(jButton.Build & vbCrLf)

        'Button for expanding/contracting ALL of the events in this group.
        'Only show the expand all option if the group is totally collapsed
        Dim bShowCollapseAll As Boolean = False
        Dim eGrp As EventGroup = Nothing
        Dim evs As List(Of EventClass)
        Try
            ' The group is looked up by name first. Exceptions count as not found, and the numeric
            ' ID is then tried.
            eGrp = Global_Vars2.EventManager.GetEvGroup(sGroup) 'first try by name of event group
        Catch ex As Exception
            eGrp = Nothing
        End Try
        If (eGrp Is Nothing) Then
            Try
                ' Val reads the leading number of the ID, for example "12abc" gives 12. An ID with
                ' no leading digits gives 0.
                eGrp = Global_Vars2.EventManager.GetEvGroup(CInt(Val(sGroupID.Trim)))
            Catch ex As Exception
                eGrp = Nothing
            End Try
        End If

        ' Collapse is offered as soon as one event in the group is expanded. An unknown group, a
        ' Nothing list or an empty list leads to Expand.
        If Not eGrp Is Nothing Then
            evs = Global_Vars2.EventManager.GetEvents(eGrp.Ref, "All Types")
            If Not evs Is Nothing Then
                If evs.Count > 0 Then
                    For Each oEv As EventClass In evs
                        If oEv Is Nothing Then Continue For
                        If oEv.UIExpanded Then
                            bShowCollapseAll = True
                            Exit For
                        End If
                    Next
                End If
            End If
        Else
            bShowCollapseAll = False
        End If
        If bShowCollapseAll Then
            'provide a collapse option now
            jButton = New clsJQuery.jqButton("CollapseAllEventsIn_" & sGroupID, , "Events", False)
            jButton.imagePathNormal = "\images\HomeSeer\ui\Collapse.png"
            jButton.toolTip = "Collapse all of the events in this event group."
        Else
            'provide an expand option now
            jButton = New clsJQuery.jqButton("ExpandAllEventsIn_" & sGroupID, , "Events", False)
            jButton.imagePathNormal = "\images\HomeSeer\ui\Expand.png"
            jButton.toolTip = "Expand all of the events in this event group."

        End If
        stb.Append(jButton.Build & vbCrLf)

        Dim bAdvanced As Boolean = False
        ' The shared user information store is created on first use so that the lookup below has
        ' an object to read from.
        If Global_Vars2.WebUserInformation Is Nothing Then
            Global_Vars2.WebUserInformation = New Global_Vars2.clsWebUserInformation
        End If
        If Not Global_Utils.StringIsNullOrEmpty(UName) Then
            Try
                ' Any exception from the per-user lookup leaves the advanced flag at False.
                bAdvanced = Global_Vars2.WebUserInformation.Data(UName).ActionModeAdvanced
            Catch ex As Exception
                bAdvanced = False
            End Try
        End If

        ' Passing False for bFromActions means the image shows the user's mode directly, with no
        ' inversion.
        stb.Append(AddAdvancedButton("AdvancedMode_L", bAdvanced, sGroupID, False))

        jButton = New clsJQuery.jqButton("DeleteAllEventsIn_" & sGroupID, , "Events", False)
        jButton.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
        jButton.toolTip = "Delete this event group and all events in it."
        stb.Append(jButton.Build)

        stb.Append("</td>" & vbCrLf)
        ' This middle cell holds only spacing, built from alternating non-breaking spaces and
        ' plain spaces.
        stb.Append(Web_UI_Util.HTML_StartCell("", 14, HTML_Align.RIGHT) & vbCrLf)
        stb.Append(Web_UI_Util.AddNBSP(4) & vbCrLf)
        stb.Append("  ")
        stb.Append(Web_UI_Util.AddNBSP(4) & vbCrLf)
        stb.Append("  ")
        stb.Append(Web_UI_Util.AddNBSP(4) & vbCrLf)
        stb.Append("  ")
        stb.Append(Web_UI_Util.AddNBSP(4) & vbCrLf)
        stb.Append("  ")
        stb.Append("</td>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartCell("", 3, HTML_Align.LEFT, True) & vbCrLf)
        stb.Append(Web_UI_Util.AddNBSP(8))
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)

        ' The second row is a separator styled as "SolidLine", with a small-font filler cell at
        ' its right end.
        stb.Append(Web_UI_Util.HTML_StartRow("SolidLine_RowHeight"))
        stb.Append(Web_UI_Util.HTML_StartCell("SolidLine", 17))
        stb.Append(Web_UI_Util.AddNBSP(2))
        stb.Append("  ")
        stb.Append(Web_UI_Util.AddNBSP(2))
        stb.Append("  ")
        stb.Append(Web_UI_Util.AddNBSP(2))
        stb.Append("  ")
        stb.Append(Web_UI_Util.AddNBSP(2))
        stb.Append("  ")
        stb.Append("</td>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartCell("SolidLine", 3))
        stb.Append(Web_UI_Util.AddNBSP(2))
        stb.Append("  ")
        stb.Append(Web_UI_Util.AddNBSP(2))
        stb.Append("  ")
        stb.Append("</td>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.RIGHT, , , "font-size: xx-small;"))
        stb.Append(Web_UI_Util.AddNBSP(2))
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)




        stb.Append("</table>" & vbCrLf & vbCrLf)

        Return stb.ToString
    End Function


#End Region 'Tabbed Content, Events in Group
#End Region 'Events Page Functions

End Class
