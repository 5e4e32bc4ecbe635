' Helpers for the events page builder. They create a default event, open every event of a group in
' the page's sliders, and unpack control IDs into references. They also build the drop lists for
' actions, triggers and event types, render the page heading, and count events. One helper decides
' whether a group holds nothing worth keeping. Util_CreateNewEvent leaves its results in the two
' shared fields, and Util_Expand_Group_Events_Slider queues page commands and refreshes the
' group's slider. Most lookups are wrapped so that an exception is treated the same as "not
' found".
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.AccessControl
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Web

Imports Scheduler.Classes
Imports HomeSeerAPI

Imports System.Text.RegularExpressions

Partial Friend Class eventsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder


    ''' <summary>
    ''' Reference of the last event made by Util_CreateNewEvent; it is shared by every instance and
    ''' is set only after the event is added.
    ''' </summary>
    Friend Shared NewEventRef As Integer
    ''' <summary>
    ''' Reference of the group that got the last new event; it is set before AddEvent, so it can
    ''' change even when the add fails and NewEventRef does not.
    ''' </summary>
    Friend Shared TopGroupRef As Integer

    ''' <summary>
    ''' Builds an event named "New Event" in the group "New Group" with one time trigger flagged as
    ''' new and unconfigured, then registers it. Any exception is swallowed, which leaves
    ''' NewEventRef at its earlier value.
    ''' </summary>
    Private Sub Util_CreateNewEvent()

        Dim EV As EventClass
        Try

            EV = New EventClass
            EV.evRef = EventManager.GenEvRef
            EV.Name = "New Event"

            Dim EVG As EventGroup = Nothing
            ' A lookup that throws is treated like a missing group, so a fresh "New Group" is
            ' created and added.
            Try
                EVG = EventManager.GetEvGroup("New Group")
            Catch ex As Exception
                EVG = Nothing
            End Try
            If EVG Is Nothing Then
                EVG = New EventGroup
                EVG.Group = "New Group"
                EventManager.AddGroup(EVG)
            End If
            EV.SetEvGroup = EVG.Ref
            TopGroupRef = EVG.Ref

            EV.sType = ""
            ' Clears the EDIT_ALL misc flags before the optional DISABLED flag is set.
            EV.Misc_Clear(evMISC.EDIT_ALL)

            If gNewEventDisabled Then
                EV.Misc_Set(evMISC.DISABLED)
            End If

            ' The trigger collection is keyed to the event's reference and is only created when
            ' the event has none.
            If EV.Triggers Is Nothing Then
                EV.Triggers = New clsTriggersInEvent(EV.evRef)
            End If
            Dim PEV As New EvTrig_TIME
            ' The placeholder trigger is flagged NEW_TRIGGER and not TRIGGER_CONFIGURED, so it is
            ' marked as still needing setup.
            PEV.Misc_Set(evTrigMISC.NEW_TRIGGER)
            PEV.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            EV.Triggers.Add(PEV)

            ' The event is registered only once its group, flags and trigger are in place;
            ' NewEventRef follows only if this call does not throw.
            EventManager.AddEvent(EV)
            NewEventRef = EV.evRef
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marks every event of the group as expanded and queues one "slidingtabopen" command per
    ''' event, then refreshes the group's slider. Group references below 1 are ignored.
    ''' </summary>
    Private Sub Util_Expand_Group_Events_Slider(ByVal GroupRef As Integer, ByVal UserName As String)

        If GroupRef < 1 Then Exit Sub

        If UserName Is Nothing Then
            UserName = ""
        End If

        Dim TOTEV As List(Of EventClass)
        Try
            ' Uses the "All Types" filter; an exception or an empty result ends the routine with
            ' nothing queued.
            TOTEV = EventManager.GetEvents(GroupRef, "All Types")
        Catch ex As Exception
            TOTEV = Nothing
        End Try

        If TOTEV Is Nothing Then Exit Sub
        If TOTEV.Count < 1 Then Exit Sub

        Try
            For Each EV As EventClass In TOTEV
                If EV IsNot Nothing Then
                    EV.UIExpanded = True

                    ' The tab ID is "EventTab_" plus the event reference, e.g. event 42 gives
                    ' "EventTab_42".
                    pageCommands.Add("slidingtabopen", "EventTab_" & EV.evRef.ToString)
                End If
            Next

            Dim EVG As EventGroup = Nothing
            Try
                ' The group is looked up again by reference, and the slider is refreshed only when
                ' it is found; an exception in the loop stops expansion part way, silently.
                EVG = EventManager.GetEvGroup(GroupRef)
            Catch ex As Exception
                EVG = Nothing
            End Try
            If EVG IsNot Nothing Then
                DIV_Refresh_Events_Slider_Selected(EVG.Group, EVG.Ref)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Breaks information about a control passed down by the UI.
    ''' </summary>
    ''' <param name="sIN">The control name (ID) passed back by the web server.</param>
    ''' <returns>Structure with the decoded information.  SHOULD NOT RETURN NOTHING!</returns>
    ''' <remarks>Handles the decoding/unpacking of extended information coded in the Control name.</remarks>
    Friend Shared Function Util_Get_Control_Info(ByVal sIN As String) As EventWebControlInfo

        ' Every field starts at a "not set" value (-1, "", Unknown, Decoded False); the
        ' empty-input and no-underscore exits return these unchanged.
        Dim x As EventWebControlInfo = Nothing
        x.EventTriggerGroupID = -1
        x.GroupID = -1
        x.EvRef = -1
        x.Name_or_ID = ""
        x.TriggerORActionID = -1
        x.Decoded = False
        x.Additional = ""
        x.TrigActGroup = enumTAG.Unknown

        If StringIsNullOrEmpty(sIN) Then
            Return x
        End If

        ' -blank, do nothing:
        ' NO underbar...probably nothign there...

        If Not sIN.Contains("_") Then
            ' A name with no underscore is returned undecoded, even though it carries a usable ID.
            Return x
        End If

        Dim sAB() As String
        Dim sTemp As String

        ' Splitting on "_" yields empty segments for doubled or trailing underscores; the loop
        ' skips those.
        sAB = sIN.Split("_"c)
        If sAB Is Nothing Then
            Return x
        End If
        If sAB.Length < 1 Then
            Return x
        End If

        If sAB.Length = 1 Then
            'Has no underbar, just return the ID
            x.Name_or_ID = sAB(0).Trim
            x.Decoded = True
            Return x
        End If

        Dim i As Integer

        ' Segment 0 is the name; each later segment is sorted by its first letter
        ' (case-sensitive): G, L, T, A, Z, P, a plain number, or other text. For example
        ' "Del_12_G3_T5" gives name "Del", EvRef 12, EventTriggerGroupID 3, TriggerORActionID 5,
        ' tag Trigger, Decoded True.
        For i = 0 To sAB.Length - 1

            If StringIsNullOrEmpty(sAB(i)) Then
                Continue For
            End If

            If i = 0 Then
                x.Name_or_ID = sAB(0).Trim
                Continue For
            End If

            ' The literal segment "ID" is skipped so it is not stored in Additional.
            If sAB(i).Trim = "ID" Then
                Continue For
            End If

            ' Prefix tests come before the numeric and text cases, so a word like "Text" is taken
            ' by the T branch and, having no numeric tail, changes nothing and never reaches
            ' Additional.
            If sAB(i).Trim.StartsWith("G") Then
                sTemp = sAB(i).Substring(1).Trim
                ' The field is only set when the rest after the letter is numeric; otherwise the
                ' segment is dropped. When several prefixed segments appear, the last one decides
                ' TrigActGroup.
                If IsNumeric(sTemp) Then
                    x.EventTriggerGroupID = Convert.ToInt32(Val(sTemp))
                    x.TrigActGroup = enumTAG.Trigger
                End If
                Continue For
            End If

            If sAB(i).Trim.StartsWith("L") Then
                sTemp = sAB(i).Substring(1).Trim
                If IsNumeric(sTemp) Then
                    x.GroupID = Convert.ToInt32(Val(sTemp))
                    x.TrigActGroup = enumTAG.Group
                End If
                Continue For
            End If

            ' T and A both write TriggerORActionID and differ only in the tag they set.
            If sAB(i).Trim.StartsWith("T") Then
                sTemp = sAB(i).Substring(1).Trim
                If IsNumeric(sTemp) Then
                    x.TriggerORActionID = Convert.ToInt32(Val(sTemp))
                    x.TrigActGroup = enumTAG.Trigger
                End If
                Continue For
            End If

            If sAB(i).Trim.StartsWith("A") Then
                sTemp = sAB(i).Substring(1).Trim
                If IsNumeric(sTemp) Then
                    x.TriggerORActionID = Convert.ToInt32(Val(sTemp))
                    x.TrigActGroup = enumTAG.Action
                End If
                Continue For
            End If

            If sAB(i).Trim.StartsWith("Z") Then
                Continue For
            End If

            If sAB(i).Trim.StartsWith("P") Then
                Continue For
            End If

            ' A bare number is the event reference; if several appear, the last one wins.
            If IsNumeric(sAB(i).Trim) Then
                x.EvRef = Convert.ToInt32(Val(sAB(i).Trim))
                Continue For
            Else
                ' Unrecognised text segments are joined back with "_", e.g. "Box_12_foo_bar" gives
                ' Additional "foo_bar".
                If String.IsNullOrEmpty(x.Additional) Then
                    x.Additional = sAB(i).Trim
                Else
                    x.Additional &= "_" & sAB(i).Trim
                End If
            End If
            'E/O For
        Next

        ' Decoded is set whenever the split had more than one part, even if only the name was
        ' filled.
        x.Decoded = True
        Return x
    End Function

    ''' <summary>
    ''' Builds an "Events References" page for a device. The device is resolved in order: query
    ''' pairs first, then parsing the raw string, then gDVRef. Devices are looked up in DeviceListSL
    ''' under the key "K" plus the reference.
    ''' </summary>
    Friend Shared Function Util_GetDeviceReferenceEvents(ByRef confPage As Web_Server.confPageBuilder, ByRef state As StateObject, ByVal strdvRef As String) As String

        Dim sb As clsString
        Dim TempS As String = ""
        Dim DVR As DeviceClass = Nothing
        Dim iLoop As Short
        Dim iCount As Integer
        Dim EVRef As Integer
        Dim IsOK As Boolean = False

        ' With On Error Resume Next, a failing statement is skipped and the next one runs, so a
        ' bad pair or lookup does not abort the page.
        On Error Resume Next

        Util_GetDeviceReferenceEvents = ""
        ' Search For dvRef= Sub-String (case insensitive)
        ' Return Mid$ string from dvRef= to next Ampersand if present
        ' else return Mid$ string from dvRef= to end of string.

        'build up the string builder
        sb = New clsString
        If state.tPair Is Nothing Then
        Else

            'serach for the dvRef
            iCount = state.tPair.Length
            If iCount > 0 Then
                For iLoop = 0 To iCount - 1
                    'dvRef=
                    If state.tPair(iLoop).Name = "dvRef" Then
                        ' Val reads the leading number, so "57abc" gives 57; values of 0 or less
                        ' skip the device lookup.
                        EVRef = CInt(Val(state.tPair(iLoop).Value.Trim))
                        If EVRef > 0 Then
                            DVR = DirectCast(DeviceListSL(("K" & EVRef.ToString)), DeviceClass)
                            If DVR IsNot Nothing Then gSelectedGroupWeb = "(Device Reference)"
                        End If
                    ElseIf state.tPair(iLoop).Name = "group" Then
                        ' A "group" pair sets the selected web group directly, and a device found
                        ' later can replace it with "(Device Reference)".
                        gSelectedGroupWeb = state.tPair(iLoop).Value
                        IsOK = True
                    End If
                Next iLoop
            End If
        End If

        If DVR Is Nothing Then  'try the two-pass method
            If InStr(strdvRef.ToUpper, "DVREF") > 0 Then
                ' Skips six characters from the match, i.e. "dvRef" plus the following character,
                ' so "x?dvRef=57&y=1" gives "57&y=1" and then "57" after the cut at "&".
                TempS = Mid(strdvRef, InStr(strdvRef.ToUpper, "DVREF") + 6)
                If InStr(TempS, "&") = 0 Then
                    strdvRef = TempS.Trim
                Else
                    'Loop To & or end of sub-string
                    strdvRef = Left(TempS, InStr(TempS, "&") - 1)
                End If
                If IsNumeric(strdvRef) Then
                    If Val(strdvRef) > 0 Then
                        DVR = DirectCast(DeviceListSL(("K" & strdvRef)), DeviceClass)

                        If DVR IsNot Nothing Then
                            gSelectedGroupWeb = "(Device Reference)"
                        End If
                    End If
                End If
            End If
        End If

        ' The global device reference is the last fallback when neither the pairs nor the string
        ' yield a device.
        If DVR Is Nothing Then
            If gDVRef IsNot Nothing Then
                DVR = gDVRef
            End If
        End If

        sb.Add(confPage.AddTitleBar("Events References", state.UserName, False))

        ' The body depends only on whether a device was resolved.
        If DVR Is Nothing Then
            sb.Add("<p><b>The device reference ID passed to this page was invalid.</b></p>")
        Else
            sb.Add("Call to GetDeviceReferenceEvents has not been updated to go to the new Events page yet!")
        End If

        confPage.AddBody(sb.value)
        ' The result is returned by assigning to the function name; the full page HTML comes from
        ' confPage.
        Util_GetDeviceReferenceEvents = confPage.BuildPage

    End Function

    ''' <summary>
    ''' Lists every action type's entries in one drop list. Global actions are left out unless
    ''' requested, and plug-in entries get values of the form "plugin:instance_sub". If no entry
    ''' matches the current action, a "(Choose an Action)" item with value -1 is put first and
    ''' selected.
    ''' </summary>
    Private Shared Function Util_GetFullActionList(ByVal Act As ACTION_TYPE, ByRef Action As EvAct_BASE, ByVal sName As String, ByVal DivUpdateOnChange As String, ByVal IncludeGlobalAction As Boolean) As clsJQuery.jqDropList

        If StringIsNullOrEmpty(sName) Then sName = "GetActionList"

        Dim DDL As New clsJQuery.jqDropList(sName, "Events", True)

        Dim newPair As Pair
        Dim selected As Boolean = False
        Dim ACTS As Boolean = [Enum].IsDefined(GetType(ACTION_TYPE), Act)
        Dim AL As New List(Of Pair)
        Dim SubActs() As structANUI
        Dim PEA As EvACT_PLUGIN = Nothing
        Dim FoundOne As Boolean = False
        For Each Trig As ACTION_TYPE In System.Enum.GetValues(GetType(ACTION_TYPE))

            If Trig <> ACTION_TYPE.ACTION_PLUGIN Then
                ' For non-plug-in types, FoundOne depends only on Act, even if that type
                ' contributes no entries.
                If Trig = Act Then FoundOne = True
                selected = False
                If Trig = Act Then selected = True

                If Trig = ACTION_TYPE.ACTION_GLOBAL_ACTIONS And IncludeGlobalAction = False Then
                    'don't add it
                Else

                    SubActs = Util_ActionNameUIStart(Trig)
                    If SubActs IsNot Nothing Then
                        If SubActs.Count >= 1 Then
                            For Each ANUI As structANUI In SubActs

                                If ANUI.Text Is Nothing Then Continue For
                                If String.IsNullOrEmpty(ANUI.Text.Trim) Then Continue For
                                ' The value is each entry's own Action number, and all entries of
                                ' the chosen type are flagged selected.
                                DDL.AddItem(ANUI.Text, Convert.ToInt32(ANUI.Action), selected)
                            Next
                        End If
                    End If
                End If
            Else

                ' Plug-in entries are selected one by one by comparing them with the current
                ' action rather than Act.
                SubActs = Util_ActionNameUIStart(Trig)
                If SubActs IsNot Nothing Then
                    If SubActs.Count >= 1 Then
                        For Each ANUI As structANUI In SubActs

                            selected = False
                            If ANUI.Text Is Nothing Then Continue For
                            If String.IsNullOrEmpty(ANUI.Text.Trim) Then Continue For
                            If ANUI.PlugInInst Is Nothing Then ANUI.PlugInInst = ""
                            If ANUI.PlugIn Is Nothing Then ANUI.PlugIn = ""
                            If Action IsNot Nothing Then
                                If Action.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                                    PEA = Nothing
                                    Try
                                        PEA = DirectCast(Action, EvACT_PLUGIN)
                                    Catch ex As Exception
                                        PEA = Nothing
                                    End Try
                                    If PEA IsNot Nothing Then
                                        If ANUI.PlugInInst Is Nothing Then ANUI.PlugInInst = ""
                                        If ANUI.PlugIn Is Nothing Then ANUI.PlugIn = ""
                                        ' Plug-in name and instance match case-insensitively,
                                        ' ignoring spaces at either end, and the sub-action number
                                        ' must be equal. For example, a plug-in "MyPlug", instance
                                        ' "", number 2 selects the entry valued "MyPlug:_2".
                                        If PEA.pi_Name.Trim.ToLower = ANUI.PlugIn.Trim.ToLower Then
                                            If PEA.pi_Instance.Trim.ToLower = ANUI.PlugInInst.Trim.ToLower Then

                                                If PEA.mvarAI.TANumber = ANUI.Action_Sub Then
                                                    FoundOne = True
                                                    selected = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            DDL.AddItem(ANUI.Text, ANUI.PlugIn.Trim & ":" & ANUI.PlugInInst.Trim & "_" & ANUI.Action_Sub.ToString, selected)
                        Next
                    End If
                End If
            End If
        Next

        If Not FoundOne Then
            newPair = New Pair
            newPair.Name = ("(Choose an Action)")
            newPair.Value = "-1"
            ' The placeholder goes in at index 0 after all items are added, so the selected index
            ' is set to it explicitly.
            DDL.items.Insert(0, newPair)
            DDL.selectedItemIndex = 0
        End If

        Return DDL
    End Function

    ''' <summary>
    ''' Lists every trigger type's entries, filtered by Util_TriggerNameUIStart using ConditionsOnly
    ''' and AllowGlobalCond. The current type eTT (or plug-in trigger) is marked selected.
    ''' </summary>
    Private Shared Function Util_GetFullTriggerList(ByVal eTT As TRIGGER_TYPE, ByRef Trig As EvTrig_BASE, ByVal sName As String, _
                                                       ByVal DivUpdateOnChange As String, ByVal ConditionsOnly As Boolean, ByVal AllowGlobalCond As Boolean) As clsJQuery.jqDropList

        If StringIsNullOrEmpty(sName) Then sName = "GetTriggerList"

        Dim DDL As New clsJQuery.jqDropList(sName, "Events", True)
        DDL.id = "ID_" & sName

        ' create our list of valid trigger types

        Dim selected As Boolean = False
        Dim AddThisOne As Boolean = False
        ' AddThisOne decides whether eTT may be matched: global conditions only when allowed,
        ' otherwise any defined enum value.
        If eTT = TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS Then
            If AllowGlobalCond Then
                AddThisOne = True
            Else
                AddThisOne = False
            End If
        Else
            If [Enum].IsDefined(GetType(TRIGGER_TYPE), eTT) Then
                AddThisOne = True
            Else
                AddThisOne = False
            End If
        End If

        Dim AL As New List(Of Pair)
        Dim newPair As Pair

        ' An undefined eTT gets an unselected placeholder first; values below -1 read "(Choose a
        ' Condition)", e.g. -2, while -1 or higher reads "(Choose a Trigger or Condition)".
        If Not [Enum].IsDefined(GetType(TRIGGER_TYPE), eTT) Then
            Dim GoodNum As Integer = Convert.ToInt32(eTT)

            newPair = New Pair
            If GoodNum < -1 Then
                newPair.Name = ("(Choose a Condition)")
            Else
                newPair.Name = ("(Choose a Trigger or Condition)")
            End If
            newPair.Value = "-1"
            AL.Add(newPair)
            DDL.AddItem(newPair.Name, newPair.Value, False)
        End If

        Dim TrigInfo() As structTNUI
        For Each Trig1 As TRIGGER_TYPE In System.Enum.GetValues(GetType(TRIGGER_TYPE))
            TrigInfo = Util_TriggerNameUIStart(Trig1, ConditionsOnly, AllowGlobalCond)
            If TrigInfo IsNot Nothing Then
                If TrigInfo.Length >= 1 Then
                    For Each TNUI As structTNUI In TrigInfo
                        selected = False

                        If TNUI.Text Is Nothing Then Continue For
                        If String.IsNullOrEmpty(TNUI.Text.Trim) Then Continue For
                        newPair = New Pair
                        newPair.Name = TNUI.Text
                        If Not StringIsNullOrEmpty(newPair.Name) Then
                            If TNUI.Trigger = TRIGGER_TYPE.TYPE_PLUGIN Then
                                If TNUI.PlugIn Is Nothing Then TNUI.PlugIn = ""
                                If TNUI.PlugInInst Is Nothing Then TNUI.PlugInInst = ""
                                ' Plug-in entries are valued "plugin:instance_trigger"; all others
                                ' use the trigger type's integer value.
                                newPair.Value = TNUI.PlugIn.Trim & ":" & TNUI.PlugInInst.Trim & "_" & TNUI.Plug_Trigger.ToString
                            Else
                                newPair.Value = System.Convert.ToInt32(TNUI.Trigger).ToString
                            End If

                            If AddThisOne Then
                                ' Non-plug-in types match on type. Plug-in triggers match the
                                ' entry text against the current trigger's name for its TANumber,
                                ' case-insensitively, so the match is by display text, not by
                                ' value.
                                If eTT <> TRIGGER_TYPE.TYPE_PLUGIN Then
                                    If eTT = TNUI.Trigger Then
                                        selected = True
                                    End If
                                Else
                                    If Trig IsNot Nothing Then
                                        If Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                                            Dim PEV As EvTrig_PLUGIN = DirectCast(Trig, EvTrig_PLUGIN)
                                            If PEV.PlugTriggerName(PEV.mvarTI.TANumber).Trim.ToLower = newPair.Name.Trim.ToLower Then
                                                selected = True
                                            End If
                                        End If
                                    End If
                                End If
                            Else

                                ' When eTT cannot be matched, any entry whose trigger type is -1
                                ' is flagged selected instead.
                                If Convert.ToInt32(TNUI.Trigger) = -1 Then
                                    selected = True
                                End If
                            End If

                            DDL.AddItem(newPair.Name, newPair.Value, selected)
                        End If
                    Next

                End If
            End If
        Next

        Return DDL
    End Function

    ''' <summary>
    ''' Sums the sizes of the inner lists and skips missing ones, e.g. lists of 3, Nothing and 5
    ''' give 8.
    ''' </summary>
    Private Function Util_GetPage_EventCount(ByRef colEV As List(Of List(Of EventClass))) As Integer
        If colEV Is Nothing Then Return 0
        If colEV.Count < 1 Then Return 0

        Dim iTotMatch As Integer = 0
        For Each GROUP As List(Of EventClass) In colEV
            If GROUP IsNot Nothing Then
                iTotMatch += GROUP.Count
            End If
        Next

        Return iTotMatch

    End Function

    ''' <summary>
    ''' Renders the heading row with the "Event Groups" title and an add-group button. A filter note
    ''' appears whenever TotMatch differs from the total, e.g. "Filtered, showing 8 of 20 Events.".
    ''' </summary>
    Private Function Util_GetPage_Heading(ByVal TotMatch As Integer) As String
        Dim SB As New StringBuilder

        Try
            SB.Append(HTML_StartTable(0, 0, -1, "", "full_width_table", HTML_TableAlign.NONE, -1, -1) & vbCrLf)
            SB.Append(HTML_StartRow("", "", HTML_Align.NONE, "", HTML_VertAlign.NONE) & vbCrLf)

            SB.Append(HTML_StartCell("tableheader", 8, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, "") & vbCrLf)
            If TotMatch = EventManager.Count Then
                SB.Append("Event Groups</font>" & vbCrLf)
            Else
                SB.Append("Event Groups</font>" & vbCrLf)
                SB.Append(AddNBSP(1))
                SB.Append(HTML_Font("", "", "HSFontB") & "Filtered, showing " & TotMatch.ToString & " of " & EventManager.Count().ToString & " Events.</font>" & vbCrLf)
            End If

            SB.Append(AddNBSP(4) & vbCrLf)


            Dim jqBTN As clsJQuery.jqButton


            jqBTN = New clsJQuery.jqButton("AddNewGroup", "", "Events", False)
            jqBTN.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
            jqBTN.toolTip = "Add a new group."
            SB.Append(jqBTN.Build)

            SB.Append("</td>" & vbCrLf)

            SB.Append("</tr>" & vbCrLf & vbCrLf)

            SB.Append("</table>" & vbCrLf & vbCrLf)

            Return SB.ToString
        Catch ex As Exception
            ' On failure the error text is returned in place of the heading markup.
            Return "Exception generating the content heading for the events page: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Builds the event type drop list at 150px wide. It starts with a blank entry and, when
    ''' MakeNew is set, an "(Enter New Type Name)" entry valued "-1-1-1". The entries from
    ''' EventManager.TypeList follow.
    ''' </summary>
    Private Shared Function Util_GetTypeListTypeSelected(ByVal sType As String, ByVal sName As String, ByVal MakeNew As Boolean) As clsJQuery.jqDropList

        If StringIsNullOrEmpty(sName) Then sName = "TypeListERROR"

        Dim DDL As New clsJQuery.jqDropList(sName, "Events", True)

        DDL.style = "width: 150px"

        ' The blank entry is added flagged selected; a type matching sType is flagged as well.
        DDL.AddItem("", "", True)
        If MakeNew Then DDL.AddItem("(Enter New Type Name)", "-1-1-1", False)

        Dim TL() As Pair

        Dim selected As Boolean = False

        TL = EventManager.TypeList
        ' A missing or empty type list returns just the leading entries.
        If TL Is Nothing Then Return DDL
        If TL.Count < 1 Then Return DDL

        For Each Pair As Pair In TL
            If String.IsNullOrEmpty(Pair.Name) And String.IsNullOrEmpty(Pair.Value) Then Continue For

            ' A pair missing its name or value takes the other one, so both text and value are
            ' always filled.
            If String.IsNullOrEmpty(Pair.Name) Then Pair.Name = Pair.Value
            If String.IsNullOrEmpty(Pair.Value) Then Pair.Value = Pair.Name

            selected = False
            ' The match uses the name, trimmed and case-insensitive, not the value.
            If sType.Trim.ToLower = Pair.Name.Trim.ToLower Then
                selected = True
            End If

            DDL.AddItem(Pair.Name, Pair.Value, selected)

        Next

        Return DDL
    End Function

    ''' <summary>
    ''' Look at a group and decide if it should be removed to save space.
    ''' </summary>
    ''' <param name="EVG">Grouup object to consider.</param>
    ''' <returns>Whether we should remove the group.</returns>
    ''' <remarks>Will not remove groups that have global actions, global conditions or events.</remarks>
    Private Shared Function Util_NukeTheGroup(ByRef EVG As Classes.EventGroup) As Boolean
        ' A missing group counts as removable.
        If EVG Is Nothing Then Return True

        Dim NukeIt As Boolean = True
        If EVG.GlobalActions IsNot Nothing Then
            If EVG.GlobalActions.Count > 0 Then NukeIt = False
        End If
        If EVG.GlobalConditions IsNot Nothing Then
            If EVG.GlobalConditions.Count > 0 Then NukeIt = False
        End If

        ' Events are only counted when the group has no global actions or conditions.
        If NukeIt = True Then
            ' check if it has events

            Dim orderedList As List(Of EventClass) = Nothing
            ' A group with no name is given a single space on the passed object, a side effect the
            ' caller keeps.
            If EVG.Group Is Nothing Then EVG.Group = " "

            ' This lookup has no Try, so an exception from GetEvents reaches the caller, unlike
            ' the other group lookups here.
            orderedList = EventManager.GetEvents(EVG.Ref, "All Types")
            If orderedList IsNot Nothing Then
                If orderedList.Count > 0 Then NukeIt = False
            End If
        End If

        Return NukeIt
    End Function


End Class
