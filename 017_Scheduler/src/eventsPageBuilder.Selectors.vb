' Applies the events page's filter posts to the current user's event selector and provides helpers
' that build parts of that page. postBackProc_Selectors gets the user's selector from gSelectors,
' creating and saving one if none exists. It then applies either a reset or the posted multiselect
' values to Select1, Select2 and Select4, and saves it back through gSelectors. When anything
' changed, it queues refreshed HTML for the selector bar, the event list and the heading in
' divToUpdate. The other helpers build the button row that ends an event or event part, list
' action names for a dropdown, add a group or type to the saved selector, and collapse every event
' slider in a group.
Option Strict On
Option Explicit On
Imports System.Text
Imports HomeSeerAPI

Partial Friend Class eventsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Makes two passes over the posted fields. The first pass only notes a reset and turns
    ''' device_filter_0_ checkbox posts into client-side jQuery commands. The second pass, which
    ''' runs only when no reset was posted, stores the .close values from the multiselects. Parts is
    ''' ByRef but is never reassigned here.
    ''' </summary>
    Private Sub postBackProc_Selectors(ByRef Parts As Collections.Specialized.NameValueCollection, ByRef Data As String)

        ' This sub handles the selector posts from the Receive Post sub.

        If (Parts Is Nothing) OrElse (Parts.Count < 1) Then Exit Sub

        Dim parameter As String = ""
        Dim value As String = ""
        Dim selector As clsSelector.clsSelectorData = Nothing
        Dim ChangesMade As Boolean = False
        Dim RefreshEvents As Boolean = False

        Try

            ' An exception from GetSelector is handled the same way as a missing selector, so the
            ' code below always falls through to creating a fresh one.
            selector = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E._Event)

        Catch ex As Exception
            selector = Nothing
        End Try
        If selector Is Nothing Then
            ' The new selector is saved at once, so it is stored for this user even if the post
            ' changes nothing.
            selector = New clsSelector.clsSelectorData(PageUserName)
            If selector Is Nothing Then Exit Sub
            gSelectors.Save(selector, clsSelector.D_or_E._Event)
        End If

        For i As Integer = 0 To Parts.Count - 1
            ' Fields are read by key after getting the key by index; for a repeated key, the
            ' NameValueCollection indexer returns all of its values joined by commas.
            parameter = Parts.GetKey(i)
            value = Parts(parameter).Trim
            If value Is Nothing Then value = ""
            If StringIsNullOrEmpty(parameter) Then Continue For

            ' A reset only sets ChangesMade. Because that flag selects which branch runs after
            ' this loop, any .close fields posted in the same request are not applied.
            If (parameter.Trim.ToLower() = "event_filter_reset") Then
                ChangesMade = True
            End If

            If parameter.Trim.ToLower.StartsWith("device_filter_0_") Then
                'This is a device filter.
                'this hidden element is created to handle the update of the device check boxes of this filter
                'The multiselect sends each check box selection as an individual check box.  The check box for 
                ' 'All' has a value of 'All'  so if we identify this, we can handle it by setting the UI but we don't 
                'need to send info to the backend here.
                Dim checkbox As String = parameter.Substring(16)
                ' Only checked posts queue commands; any other value falls through to Continue
                ' For. Checking All clears every box, marks only the All option selected and
                ' redraws the widget. Checking any other box removes the selection from All and
                ' redraws. Nothing is saved to the selector here; the stored value comes from the
                ' device_filter_0.close post.
                If (value = "checked") Then
                    If (checkbox = "All") Then
                        Me.pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('uncheckAll');")
                        Me.pageCommands.Add("executefunction", "$(""#ms_device_filter_0_1 option[value='All']"").attr('selected', 'selected');")
                        Me.pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('refresh');")
                    Else
                        Me.pageCommands.Add("executefunction", "$(""#ms_device_filter_0_1 option[value='All']"").removeAttr('selected');")
                        Me.pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('refresh');")
                    End If
                End If
                Continue For

            End If

        Next

        ' On reset, the same one-element {"All"} array is assigned to Select1, Select2 and
        ' Select4, while Select3 is left untouched. Setting RefreshEvents rebuilds the page below.
        If ChangesMade Then
            If selector IsNot Nothing Then
                ' Handle the filter reset option. 
                Dim allSelection As String() = New String() {"All"}
                selector.Select1 = allSelection
                selector.Select2 = allSelection
                selector.Select4 = allSelection
                gSelectors.Save(selector, clsSelector.D_or_E._Event)
                RefreshEvents = True
            End If

        Else        ' deal with multi-selects
            For i As Integer = 0 To Parts.Count - 1
                parameter = Parts.GetKey(i)
                value = Parts(parameter).Trim
                If value Is Nothing Then value = ""
                If StringIsNullOrEmpty(parameter) Then Continue For

                ' A single value is trimmed and stored as a one-item array. A value such as
                ' "Lights|Heat" is split into {"Lights","Heat"}, and the split items are stored as
                ' posted.
                If parameter.Trim.ToLower() = "set_group.close" Then		' this sets the group filter
                    If selector IsNot Nothing Then
                        If value.Contains("|") = False Then
                            selector.Select1 = New String() {value.Trim}
                        Else
                            Dim array() As String = Split(value, "|")
                            selector.Select1 = array
                        End If
                        gSelectors.Save(selector, clsSelector.D_or_E._Event)
                        RefreshEvents = True
                    End If
                ElseIf parameter.Trim.ToLower() = "set_type.close" Then		' this sets the type filter
                    If selector IsNot Nothing Then
                        If value.Contains("|") = False Then
                            selector.Select2 = New String() {value.Trim}
                        Else
                            Dim array() As String = Split(value, "|")
                            selector.Select2 = array
                        End If
                        gSelectors.Save(selector, clsSelector.D_or_E._Event)
                        RefreshEvents = True
                    End If
                ElseIf parameter.Trim.ToLower() = "device_filter_0.close" Then  'Multi select - Device Trigger Filter -					
                    If selector IsNot Nothing Then
                        If value.Contains("|") = False Then
                            selector.Select4 = New String() {value.Trim}
                        Else
                            Dim array() As String = Split(value, "|")
                            If array IsNot Nothing AndAlso array.Count > 1 Then
                                Dim aList As New List(Of String)
                                Dim bHasAll As Boolean = False
                                For Each Item As String In array
                                    If Item IsNot Nothing Then
                                        If (Item.Trim.ToLower() = "all") Then
                                            bHasAll = True
                                        Else
                                            aList.Add(Item)
                                        End If
                                    End If
                                Next
                                If bHasAll Then aList.Insert(0, "All")
                                array = aList.ToArray
                            End If
                            selector.Select4 = array
                        End If
                        gSelectors.Save(selector, clsSelector.D_or_E._Event)
                        RefreshEvents = True
                    End If
                End If

            Next
        End If
        ' Each refresh step has its own Try, so a failure while building the selector bar does not
        ' stop the content and heading from being rebuilt. A failed step only leaves its div out
        ' of the update.
        If RefreshEvents Then
            Try
                Me.divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
            Catch ex As Exception

            End Try
            ' Util_CreateNewEvent is called when EventManager reports no events, before the
            ' grouped event list is fetched for the page.
            If EventManager.Count() < 1 Then Util_CreateNewEvent()

            Try
                Dim EventsByGroup As List(Of List(Of Classes.EventClass)) = Nothing
                EventsByGroup = EventManager.EventsbyGroup(True, True, PageUserName)
                Me.divToUpdate.Add("EventPageContent", GetPage_MainContent(EventsByGroup, PageUserName) + vbCrLf)
                ' The heading's count comes from the same grouped list that built the content, so
                ' both parts reflect one snapshot of the events.
                Dim ecount As Integer = Util_GetPage_EventCount(EventsByGroup)
                Me.divToUpdate.Add("EventPageHeading", Util_GetPage_Heading(ecount) + vbCrLf)

            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Creates a throwaway action of the requested type through EventManager.CreateAction to learn
    ''' its type and name. A plugin action type yields one entry per named action of each plugin
    ''' holder that has an interface, followed by the HSTouch actions. Any other type yields a
    ''' single entry with Action_Sub 0. Returns Nothing when EventManager or the created action is
    ''' Nothing, and an empty array when gHSPI or its IOobjs is Nothing.
    ''' </summary>
    Public Shared Function Util_ActionNameUIStart(action_type As Scheduler.Classes.ACTION_TYPE) As structANUI()

        If EventManager Is Nothing Then Return Nothing
        Dim myAction As Scheduler.Classes.EvAct_BASE = EventManager.CreateAction(action_type)
        If myAction Is Nothing Then Return Nothing

        Dim names As New List(Of structANUI)

        If (myAction.Action_Type = Classes.ACTION_TYPE.ACTION_PLUGIN) Then

            ' all plugin names
            If gHSPI Is Nothing Then Return names.ToArray
            Dim pluginCount As Integer = 0
            If gHSPI.IOobjs Is Nothing Then Return names.ToArray
            Dim myholder As AbstractPluginHolder = Nothing
            For key As Integer = 0 To gHSPI.IOobjs.Count - 1

                myholder = gHSPI.IOobjs.Values(key)
                If myholder Is Nothing Then Continue For
                ' Holders that report no interface are skipped before any action count or name is
                ' requested from them.
                If myholder.HasNoInterface() Then Continue For

                pluginCount += 1

                Try
                    ' Action numbers are 1-based: an ActionCount of 3 produces entries with
                    ' Action_Sub 1, 2 and 3, each tagged with the holder's plugin and instance
                    ' names.
                    If myholder.ActionCount() < 1 Then Continue For

                    Try
                        For j As Integer = 1 To myholder.ActionCount
                            Dim onename As New structANUI
                            Try
                                onename.Text = myholder.ActionName(j)
                                onename.PlugIn = myholder.PluginName
                                onename.PlugInInst = myholder.InstanceName
                                onename.Action = Classes.ACTION_TYPE.ACTION_PLUGIN
                                onename.Action_Sub = j

                            Catch ex As Exception
                                ' A failed name lookup blanks the text so the check below drops
                                ' that entry. Names that are empty or only whitespace are dropped
                                ' the same way. An exception from ActionCount itself skips the
                                ' rest of that holder through the outer Try.
                                onename.Text = Nothing
                            End Try
                            If Not onename.Text Is Nothing AndAlso Not String.IsNullOrEmpty(onename.Text.Trim) Then
                                names.Add(onename)
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            Next

            ' add HSTouch stuff
            If gHSTouchPlug IsNot Nothing Then
                ' HSTouch actions are numbered from 1 like plugin actions and carry the fixed
                ' plugin name "HSTouch Server" with an empty instance name.
                If gHSTouchPlug.ActionCount >= 1 Then
                    Try
                        For j As Integer = 1 To gHSTouchPlug.ActionCount
                            Dim onename As New structANUI
                            Try
                                onename.Text = gHSTouchPlug.ActionName(j)
                                onename.PlugIn = "HSTouch Server"
                                onename.PlugInInst = ""
                                onename.Action = Classes.ACTION_TYPE.ACTION_PLUGIN
                                onename.Action_Sub = j

                            Catch ex As Exception
                                onename.Text = Nothing
                            End Try
                            If Not onename.Text Is Nothing AndAlso Not String.IsNullOrEmpty(onename.Text.Trim) Then
                                names.Add(onename)
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                End If
            End If
        Else
            ' PlugInInst is not assigned for a non-plugin action, so it keeps the structure's
            ' default value.
            Dim onename As New structANUI
            onename.Action = myAction.Action_Type
            onename.Action_Sub = 0
            onename.PlugIn = ""
            onename.Text = myAction.ActionName
            names.Add(onename)
        End If

        Return names.ToArray

    End Function
    ''' <summary>
    ''' Closes the open div with DivEnd, then appends five buttons in a fixed order: run,
    ''' enable/disable, edit/save, delete, and add/copy. Any slot that is not wanted gets a dummy
    ''' button with the transparent 20x20 image, so the output always has five buttons. Returns ""
    ''' when sUnique or FormToPost is empty or evRef is below 1. The run and enable/disable ids use
    ''' evRef, as in "Run_12", while the other ids use sUnique.
    ''' </summary>
    Private Shared Function Util_Add_Event_End_Buttons(sUnique As String, FormToPost As String, evRef As Integer, Edit As enumEditButtonMode, Run As Boolean, Enabled As Boolean, EventDisabled As Boolean,
                                                 Delete As Boolean, Add As Boolean, AddType As enumAddButtonsType, Optional Copy As Boolean = False) As String

        If StringIsNullOrEmpty(sUnique) Then Return ""
        If StringIsNullOrEmpty(FormToPost) Then Return ""
        If evRef < 1 Then Return ""

        Dim jq_button As clsJQuery.jqButton
        Dim result As New StringBuilder
        Dim addname As String = ""

        result.Append(DivEnd())

        If Run Then
            jq_button = New clsJQuery.jqButton("Run_" & evRef.ToString, "Run", "Events", True)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\run-event.png"
            jq_button.imagePathPressed = "\images\HomeSeer\ui\run-event-pressed.png"
            jq_button.toolTip = "Run the event actions. Note that the event trigger is ignored."
        Else
            jq_button = New clsJQuery.jqButton("RunDummy" & sUnique, "", "Events", False)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        End If
        result.Append(jq_button.Build() + vbCrLf)

        If Enabled Then
            ' EventDisabled picks both the id prefix and the image. A disabled event gets
            ' "Enable_" plus evRef with the Disable image, and an enabled event gets "Disable_"
            ' plus evRef with the check image.
            If EventDisabled Then
                jq_button = New clsJQuery.jqButton("Enable_" & evRef.ToString, "", "Events", True)
                jq_button.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
                jq_button.toolTip = "Event is currently disabled, click to enable."
            Else
                jq_button = New clsJQuery.jqButton("Disable_" & evRef.ToString, "", "Events", True)
                jq_button.imagePathNormal = "\images\HomeSeer\ui\Enable-Check.png"
                jq_button.toolTip = "Event is enabled, click to disable."
            End If
        Else
            jq_button = New clsJQuery.jqButton("EnableDummy" & sUnique, "", "Events", False)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        End If
        result.Append(jq_button.Build() + vbCrLf)


        ' NoButton gives a dummy button. The two EditTop modes share one id, "GlobalCondEditAll"
        ' plus sUnique for global conditions and "EditAll_" plus sUnique for every other AddType,
        ' and differ only in the Expand or Collapse image and the tooltip.
        If Edit = enumEditButtonMode.NoButton Then
            jq_button = New clsJQuery.jqButton("EditDummy" & sUnique, "", "Events", False)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        ElseIf Edit = enumEditButtonMode.EditTop_Expand Then
            Select Case AddType
                Case enumAddButtonsType.GlobalConditions

                    addname = "GlobalCondEditAll" & sUnique
                Case Else
                    addname = "EditAll_" & sUnique

            End Select
            jq_button = New clsJQuery.jqButton(addname, "Edit", "Events", False)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\Expand.png"
            Select Case AddType
                Case enumAddButtonsType.GlobalConditions
                    jq_button.toolTip = "Edit all Group Conditions"
                Case Else
                    jq_button.toolTip = "Edit all parts of this event."

            End Select

        ElseIf Edit = enumEditButtonMode.EditTop_Collapse Then
            Select Case AddType
                Case enumAddButtonsType.GlobalConditions

                    addname = "GlobalCondEditAll" & sUnique
                Case Else
                    addname = "EditAll_" & sUnique
            End Select
            jq_button = New clsJQuery.jqButton(addname, "Edit", "Events", False)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\Collapse.png"
            Select Case AddType
                Case enumAddButtonsType.GlobalConditions

                    jq_button.toolTip = "Collapse all Group Conditions which are configured."
                Case Else
                    jq_button.toolTip = "Collapse all Event parts which are configured."
            End Select

        Else
            ' EditTab_Expand gives an Edit button with a per-type id. Every other remaining mode
            ' gives a Save button with the Collapse image. For example, with AddType Action and
            ' sUnique "x", the ids are "EditAct_x" and "SaveAct_x", while Events uses "EditAll_x"
            ' in both cases.
            If Edit = enumEditButtonMode.EditTab_Expand Then
                Select Case AddType
                    Case enumAddButtonsType.Events

                        addname = "EditAll_" & sUnique
                    Case enumAddButtonsType.Action

                        addname = "EditAct_" & sUnique
                    Case enumAddButtonsType.Trigger

                        addname = "EditTrig_" & sUnique
                    Case enumAddButtonsType.GlobalActions

                        addname = "EditGlobalAct_" & sUnique
                    Case enumAddButtonsType.GlobalConditions
                        addname = "EditGlobalCond_" & sUnique
                End Select
                jq_button = New clsJQuery.jqButton(addname, "Edit", "Events", False)
                jq_button.imagePathNormal = "\images\HomeSeer\ui\Expand.png"
                Select Case AddType
                    Case enumAddButtonsType.Events

                        jq_button.toolTip = "Make changes to this event."
                    Case enumAddButtonsType.Action

                        jq_button.toolTip = "Make changes to this event action."
                    Case enumAddButtonsType.Trigger

                        jq_button.toolTip = "Make changes to this trigger or condition."
                    Case enumAddButtonsType.GlobalActions

                        jq_button.toolTip = "Make changes to this global action."
                    Case enumAddButtonsType.GlobalConditions

                        jq_button.toolTip = "Make changes to this global condition."
                End Select
            Else
                Select Case AddType
                    Case enumAddButtonsType.Events

                        addname = "EditAll_" & sUnique
                    Case enumAddButtonsType.Action

                        addname = "SaveAct_" & sUnique
                    Case enumAddButtonsType.Trigger

                        addname = "SaveTrig_" & sUnique
                    Case enumAddButtonsType.GlobalActions

                        addname = "SaveGlobalAct_" & sUnique
                    Case enumAddButtonsType.GlobalConditions
                        addname = "SaveGlobalCond_" & sUnique
                End Select
                jq_button = New clsJQuery.jqButton(addname, "Save", "Events", False)
                jq_button.imagePathNormal = "\images\HomeSeer\ui\Collapse.png"
                Select Case AddType
                    Case enumAddButtonsType.Events

                        jq_button.toolTip = "Collapse this event if it is configured properly."
                    Case enumAddButtonsType.Action

                        jq_button.toolTip = "Collapse this action if it is configured properly."
                    Case enumAddButtonsType.Trigger

                        jq_button.toolTip = "Collapse this trigger or condition if it is configured properly."
                    Case enumAddButtonsType.GlobalActions

                        jq_button.toolTip = "Collapse this global action if it is configured properly."
                    Case enumAddButtonsType.GlobalConditions
                        jq_button.toolTip = "Collapse this global condition if it is configured properly."
                End Select
            End If
        End If
        result.Append(jq_button.Build() + vbCrLf)


        ' Delete ids have no underscore. Events and Trigger both use "Delete" plus sUnique, so
        ' only the tooltip differs between those two types.
        If Delete Then
            Select Case AddType
                Case enumAddButtonsType.Events

                    addname = "Delete" & sUnique
                Case enumAddButtonsType.Action

                    addname = "DeleteAct" & sUnique
                Case enumAddButtonsType.Trigger

                    addname = "Delete" & sUnique
                Case enumAddButtonsType.GlobalActions

                    addname = "DeleteGlobalAct" & sUnique
                Case enumAddButtonsType.GlobalConditions

                    addname = "DeleteGlobalCond" & sUnique
            End Select
            jq_button = New clsJQuery.jqButton(addname, "", "Events", True)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
            Select Case AddType
                Case enumAddButtonsType.Events

                    jq_button.toolTip = "Delete this event."
                Case enumAddButtonsType.Action

                    jq_button.toolTip = "Delete this action."
                Case enumAddButtonsType.Trigger

                    jq_button.toolTip = "Delete this trigger."
                Case enumAddButtonsType.GlobalActions

                    jq_button.toolTip = "Delete this global action."
                Case enumAddButtonsType.GlobalConditions

                    jq_button.toolTip = "Delete this global condition."
            End Select
        Else
            jq_button = New clsJQuery.jqButton("DeleteDummy" & sUnique, "", "Events", False)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        End If
        result.Append(jq_button.Build() + vbCrLf)


        ' Add takes precedence over Copy: the copy button with id "Copy" plus sUnique is built
        ' only when Add is False. Events and Trigger both get the id "AddTrigger" plus sUnique.
        If Add Then
            Select Case AddType
                Case enumAddButtonsType.Events

                    addname = "AddTrigger" & sUnique
                Case enumAddButtonsType.Action

                    addname = "AddAction" & sUnique
                Case enumAddButtonsType.Trigger

                    addname = "AddTrigger" & sUnique
                Case enumAddButtonsType.GlobalActions

                    addname = "AddGlobalAction" & sUnique
                Case enumAddButtonsType.GlobalConditions

                    addname = "AddGlobalCondition" & sUnique
            End Select
            jq_button = New clsJQuery.jqButton(addname, "", "Events", True)
            jq_button.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
            Select Case AddType
                Case enumAddButtonsType.Events

                    jq_button.toolTip = "Add an event."
                Case enumAddButtonsType.Action

                    jq_button.toolTip = "Add an action."
                Case enumAddButtonsType.Trigger

                    jq_button.toolTip = "Add a trigger or condition."
                Case enumAddButtonsType.GlobalActions

                    jq_button.toolTip = "Add a global action."
                Case enumAddButtonsType.GlobalConditions

                    jq_button.toolTip = "Add a global condition."
            End Select

        Else

            If Copy Then

                jq_button = New clsJQuery.jqButton("Copy" & sUnique, "", "Events", True)
                jq_button.imagePathNormal = "\images\HomeSeer\ui\duplicate.png"
                jq_button.toolTip = "Copy this Event."
            Else
                jq_button = New clsJQuery.jqButton("AddDummy" & sUnique, "", "Events", False)
                jq_button.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
            End If

        End If

        result.Append(jq_button.Build() + vbCrLf)

        Return result.ToString

    End Function

    ''' <summary>
    ''' Adds a group to Select1 of the user's event selector through Select1AddIfMissing and saves
    ''' it, so the group appears in the Events tab filter. A selector is created when none can be
    ''' read. A group name that is blank after trimming is recorded as "Null", and Nothing is
    ''' ignored.
    ''' </summary>
    Private Sub Util_AddToGroupSelector(sGroup As String)

        If sGroup Is Nothing Then Exit Sub
        sGroup = sGroup.Trim

        'Setup the filter so the new group on the EVENTS tab will be available.
        Dim selector As clsSelector.clsSelectorData = Nothing

        Try
            selector = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E._Event)
        Catch ex As Exception
            selector = Nothing
        End Try
        If selector Is Nothing Then
            selector = New clsSelector.clsSelectorData(PageUserName)
            If selector Is Nothing Then Exit Sub
        End If

        ' colSelect1 is created before the add call when it is Nothing.
        If selector.colSelect1 Is Nothing Then
            selector.colSelect1 = New List(Of String)
        End If
        If sGroup.Trim = "" Then			' this was changed to a Null group 
            selector.Select1AddIfMissing("Null")
            gSelectors.Save(selector, clsSelector.D_or_E._Event)
        Else
            selector.Select1AddIfMissing(sGroup)
            gSelectors.Save(selector, clsSelector.D_or_E._Event)
        End If

    End Sub
    ''' <summary>
    ''' Works like Util_AddToGroupSelector but adds to Select2 through Select2AddIfMissing. Unlike a
    ''' group, a type that is Nothing or blank after trimming exits before the selector is touched.
    ''' </summary>
    Private Sub Util_AddToTypeSelector(sType As String)

        If sType Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(sType.Trim) Then Exit Sub
        sType = sType.Trim


        'Setup the filter so the new type on the EVENTS tab will be available.
        Dim selector As clsSelector.clsSelectorData = Nothing

        Try
            selector = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E._Event)
        Catch ex As Exception
            selector = Nothing
        End Try
        If selector Is Nothing Then
            selector = New clsSelector.clsSelectorData(PageUserName)
            If selector Is Nothing Then Exit Sub
        End If

        ' colSelect2 is created before the add call when it is Nothing.
        If selector.colSelect2 Is Nothing Then
            selector.colSelect2 = New List(Of String)
        End If
        If sType.Trim = "" Then			' this was changed to a Null type 
            selector.Select2AddIfMissing("Null")
            gSelectors.Save(selector, clsSelector.D_or_E._Event)
        Else
            selector.Select2AddIfMissing(sType)
            gSelectors.Save(selector, clsSelector.D_or_E._Event)
        End If

    End Sub

    ''' <summary>
    ''' Returns the display text chosen from an action-name list. Entries with text become
    ''' Name/Value pairs whose Value is the integer of Action. A SelIndex of 0 or more is matched
    ''' against that Action value, not against a position, and returns the first matching name. A
    ''' negative SelIndex returns the second pair's name. With no match, the first pair's name is
    ''' returned. For example, with Actions {3,5}, a SelIndex of 5 gives the second name, 9 gives
    ''' the first, and -1 gives the second.
    ''' </summary>
    Private Shared Function Util_ANUI_To_String(ByRef ANUI() As structANUI, SelIndex As Integer) As String

        If ANUI Is Nothing Then Return ""
        If ANUI.Count < 1 Then Return ""

        Dim Found As Boolean = False
        Dim SelExists As Boolean = False

        If SelIndex >= 0 Then
            SelExists = True
        End If

        Dim pairList As New List(Of Pair)
        Dim OnePair As Pair
        ' Plugin entries all share the ACTION_PLUGIN value, so a SelIndex match on that value
        ' returns the first plugin action's name.
        For Each item As structANUI In ANUI
            If Not StringIsNullOrEmpty(item.Text) Then
                OnePair = New Pair
                OnePair.Name = item.Text.Trim
                OnePair.Value = Convert.ToInt32(item.Action).ToString
                pairList.Add(OnePair)
            End If
        Next

        Dim loopcount As Integer = 0
        For Each checkPair As Pair In pairList
            Found = False
            If SelExists Then
                ' we know which one we look for
                If Convert.ToInt32(checkPair.Value) = SelIndex Then
                    Found = True
                End If
            Else
                If loopcount = 1 Then
                    Found = True
                End If
            End If
            If Found Then
                Return checkPair.Name
            End If
            loopcount += 1
        Next
        Return pairList.Item(0).Name


    End Function

    ''' <summary>
    ''' Builds a note button with the id "note_" plus evRef. Its tooltip is the note text, and its
    ''' image is the filled icon when the note has text or the plain icon otherwise. A Nothing
    ''' UserNote is replaced with "" on the event itself, so the event is modified as a side effect.
    ''' </summary>
    Private Overloads Shared Function Util_BuildUserNoteSpan(ByRef ev As Classes.EventClass) As String

        Dim sb As New Text.StringBuilder
        Dim Note As New clsJQuery.jqButton("note_" & ev.evRef.ToString, "", "Events", False)
        If ev.UserNote Is Nothing Then ev.UserNote = ""
        If String.IsNullOrEmpty(ev.UserNote.Trim) Then
            Note.imagePathNormal = "images/HomeSeer/ui/note.gif"
        Else
            Note.imagePathNormal = "images/HomeSeer/ui/note-filled.gif"
        End If
        Note.toolTip = ev.UserNote
        sb.Append(Note.Build)
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Exits when GroupRef is below 1 or the group has no events. Otherwise it closes each event's
    ''' sliding tab, clears its UIExpanded flag, and then refreshes the group's slider with the
    ''' group name and ref from GetEvGroup.
    ''' </summary>
    Private Sub Util_Collapse_Group_Events_Slider(GroupRef As Integer, UserName As String)

        ' this takes all the events in the group for the user and collapses them.
        ' the value for commands MUST be lower case. 

        If GroupRef < 1 Then Exit Sub
        If UserName Is Nothing Then UserName = ""

        Dim events As List(Of Classes.EventClass)
        Try
            events = EventManager.GetEvents(GroupRef, "All Types")
        Catch ex As Exception
            events = Nothing
        End Try
        If events Is Nothing OrElse events.Count < 1 Then Exit Sub

        Dim grev As Scheduler.Classes.EventGroup = Nothing

        Try
            For Each ev As Classes.EventClass In events
                If ev Is Nothing Then Continue For
                ' The command value is "EventTab_" plus the event ref, so evRef 42 closes
                ' "EventTab_42". Clearing UIExpanded keeps the stored state in line with the
                ' closed tab.
                Me.pageCommands.Add("slidingtabclose", "EventTab_" & ev.evRef.ToString)
                ev.UIExpanded = False
            Next
            grev = Nothing
            ' A failed GetEvGroup only skips the slider refresh; the tabs have already been closed
            ' by then.
            Try
                grev = EventManager.GetEvGroup(GroupRef)
            Catch
                grev = Nothing
            End Try
            If grev IsNot Nothing Then
                DIV_Refresh_Events_Slider_Selected(grev.Group, grev.Ref)
            End If


        Catch ex As Exception

        End Try


    End Sub

End Class
