' Implements a scheduler event action that cancels pending delayed device actions: when run, it
' deletes the delayed-action events that control any of the selected devices. The selection is a
' list of device reference numbers in Devices. BuildUI renders one drop list per selected device
' plus a blank one for adding a device, with DeviceListFiltered building each list. ProcessPostUI
' reads the posted drop-list values back into Devices, using the "_dvRef" suffix in each control
' name to know which device that list showed before. FormatUI gives the read-only summary, and
' Handle finds the matching events and removes them from the database and from the event manager.
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports Scheduler.Classes.EVENT_DATA_CLASSES
Imports Scheduler.EventWebControls
Imports Scheduler.AlvoTra

Namespace Classes

    <Serializable()>
    Public Class EvACT_REM_DEL_DEVICE
        Implements EvAct_BASE

#Region " Variables "
        Dim mvarevref As Integer                  ' Unique Ref ID of the owning event
        Dim mvaraction_order As Integer           ' property for doing actions in a certain order - determined by the UI
        Dim mvarTriggerGroupID As Int16               ' the Trigger Group ID to which this action belongs
#End Region

        ''' <summary>
        ''' Reference numbers of the selected devices. It may be Nothing, for example when nothing
        ''' has been selected yet, so BuildUI, ProcessPostUI and DeviceListFiltered create an empty
        ''' list before using it. ProcessPostUI adds a ref only when it is not already present.
        ''' </summary>
        Private Devices As List(Of Integer)

        ''' <summary>
        ''' Gets or replaces the selection list itself, so changes made by a caller through the
        ''' returned list change this action's selection too.
        ''' </summary>
        Public Property selected_devices As List(Of Integer)
            Get
                Return Devices
            End Get
            Set(ByVal value As List(Of Integer))
                Devices = value
            End Set
        End Property

        Dim mvarActionAdvanced As Boolean

        Private mvarMessage As String = ""
        ''' <summary>
        ''' Excluded from JSON. The getter and setter both turn Nothing into an empty string, so
        ''' callers never receive Nothing.
        ''' </summary>
        <JsonIgnore()>
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

        Public work_device As Integer

#Region "Action Interface implementations"

        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                Return "Cancel a Delayed Device Action"
            End Get
        End Property

        ''' <summary>
        ''' Tests bits of the flag word. The result is True when any bit in CheckMisc is also set in
        ''' mvar_aMisc. For example, with stored bits 0101 and a check mask of 0100, the AND gives
        ''' 0100, which is nonzero, so the result is True.
        ''' </summary>
        Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            Return CBool(mvar_aMisc And CheckMisc)
        End Function

        ''' <summary>
        ''' Turns on the bits in Misc and leaves the other stored bits unchanged.
        ''' </summary>
        Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        ''' <summary>
        ''' Turns off only the bits in Misc: AND NOT clears each bit that is set in the mask.
        ''' </summary>
        Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And Not (Misc)
        End Sub

        ''' <summary>
        ''' Bit flags that back Misc, MiscCheck, Misc_Set and Misc_Clear. ActionConfigured also
        ''' writes the ACTION_CONFIGURED bit here each time it is read.
        ''' </summary>
        Dim mvar_aMisc As UInt32
        Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInt32)
                mvar_aMisc = Value
            End Set
        End Property

        Public Property evRef() As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarevref
            End Get
            Set(ByVal Value As Integer)
                mvarevref = Value
            End Set
        End Property

        ''' <summary>
        ''' With IgnoreAndPopulate, an order of 0 is left out when writing JSON, and a missing value
        ''' is filled with 0 when reading.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal value As Integer)
                mvaraction_order = value
            End Set
        End Property

        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
            End Get
        End Property

        ''' <summary>
        ''' The getter always returns True and the setter discards its value, so this action always
        ''' reports advanced mode.
        ''' </summary>
        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode

            Get
                Return True
            End Get

            Set(value As Boolean)
            End Set

        End Property

#End Region

        ''' <summary>
        ''' Scans the selection in order and returns True on the first equal ref. It returns False
        ''' for a Nothing list, an empty list or no match.
        ''' </summary>
        Public Function ReferencesDevice(ByVal dvRef As Integer) As Boolean
            If Devices Is Nothing Then
                Return False
            ElseIf Devices.Count < 1 Then
                Return False
            Else
                For Each i As Integer In Devices
                    If (i = dvRef) Then Return True
                Next
            End If
            Return False
        End Function
        ''' <summary>
        ''' Configured means at least one ref is in the list, whatever its value. Reading this
        ''' property also sets or clears the ACTION_CONFIGURED bit in Misc to match, so the flag is
        ''' only current after a read.
        ''' </summary>
        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim retval As Boolean = False
                If Not Devices Is Nothing Then
                    If Devices.Count > 0 Then retval = True
                End If
                If retval Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return retval
            End Get
        End Property

#Region "HTML for UI"

        ''' <summary>
        ''' Builds the edit HTML. Each selected device that still exists gets its own drop list, in
        ''' name order, with that device preselected. A final blank list lets the user add one more
        ''' device. On an exception, the error text is returned as the HTML.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New StringBuilder
            Dim d As DeviceClass = Nothing
            Dim key_list As New SortedList
            Dim key As String = ""
            Dim dbl As clsJQuery.jqDropList
            Dim i As Integer
            Dim count As Integer
            ' Refs already given a drop list. Each later list excludes them, so a device is not
            ' offered twice across the rendered lists.
            Dim DevRefs As New List(Of Integer)
            Try

                dbl = Nothing

                count = 0 'count of select lists

                ' Creates the list so that Devices.Count below and DeviceListFiltered can use it
                ' without a Nothing check.
                If Devices Is Nothing Then Devices = New List(Of Integer)

                If Devices.Count > 0 Then

                    For Each i In Devices
                        ' Refs below 1 are skipped here and in FormatUI and Handle.
                        If i >= 1 Then
                            Try
                                d = Nothing
                                ' Devices are looked up by "K" followed by the ref. A failed
                                ' lookup is treated the same as a device that no longer exists.
                                d = Global_Lists.DeviceListSync.Item("K" & i.ToString)
                            Catch ex As Exception
                                d = Nothing
                            End Try
                            If d Is Nothing Then
                                ' A missing device still gets a sort key, ending in its ref, but
                                ' its value is Nothing. The render loop below skips such entries,
                                ' so a deleted device gets no drop list. It stays in Devices until
                                ' the user changes the selection.
                                key = "______________" & i.ToString
                            Else
                                key = DeviceName(d, False) & " _" & i.ToString
                            End If
                            ' The SortedList orders entries by key, which starts with the device
                            ' name, so the lists appear alphabetically. Each key ends with the
                            ' ref, so distinct refs give distinct keys.
                            key_list.Add(key, d)
                        End If
                    Next
                End If
                If Not key_list Is Nothing AndAlso key_list.Count > 0 Then
                    ' count numbers the lists 1, 2, 3 and so on. The number becomes part of each
                    ' control name, which keeps the names unique on the page.
                    For i = 0 To key_list.Count - 1
                        d = key_list.GetByIndex(i)
                        If Not d Is Nothing Then
                            count += 1
                            ' DevRefs is passed before the current ref is added. The current
                            ' device is therefore not excluded from its own list and can be shown
                            ' as the selected item.
                            dbl = DeviceListFiltered(sUnique, count, d.HSRef, True, DevRefs)
                            DevRefs.Add(d.HSRef)
                            If Not dbl Is Nothing Then
                                If Not dbl.items Is Nothing Then
                                    ' More than one item is required because the first item is
                                    ' always the blank entry. A list holding only the blank entry
                                    ' is not rendered.
                                    If dbl.items.Count > 1 Then
                                        stb.Append(dbl.Build)
                                    End If
                                End If
                            End If

                            stb.Append("<br>" & vbCrLf)
                        End If
                    Next
                    ' Count 0 with no required ref produces the blank "add another device" list,
                    ' named without a "_dvRef" suffix. The devices already shown are excluded from
                    ' it.
                    dbl = DeviceListFiltered(sUnique, 0, 0, False, DevRefs)
                    If Not dbl Is Nothing Then
                        If Not dbl.items Is Nothing Then
                            If dbl.items.Count > 1 Then
                                stb.Append(dbl.Build)
                            End If
                        End If
                    End If
                Else
                    ' With no usable selection, only the blank add list is shown. Here one item is
                    ' enough to render it.
                    dbl = DeviceListFiltered(sUnique, 0, 0, False, DevRefs)
                    If Not dbl Is Nothing Then
                        If Not dbl.items Is Nothing Then
                            If dbl.items.Count > 0 Then
                                stb.Append(dbl.Build)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Applies posted form data to Devices and returns an empty string, or the exception text
        ''' on failure. Only fields whose decoded control info carries this ActionID and the name
        ''' "ActionDeviceList" are used. A field named with "_dvRef" followed by a ref replaces that
        ''' old device with the chosen one. Choosing the blank entry removes the old device. A field
        ''' without the suffix can only add a device.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI

            Dim parts As Collections.Specialized.NameValueCollection
            Dim key As String, value As String
            Dim stb As New Text.StringBuilder
            Dim eInfo As eventsPageBuilder.EventWebControlInfo
            Dim dvRef As Integer
            Dim rDVRef As Integer

            Dim rList As New SortedList

            ' An empty post changes nothing and returns an empty string.
            If StringIsNullOrEmpty(Data) Then Return ""

            Try

                ' The data is a URL-encoded query string of control name and value pairs.
                parts = HttpUtility.ParseQueryString(Data)
                If parts Is Nothing Then Return ""
                If parts.Count < 1 Then
                    Return ""
                Else
                    'parts contains all of the name value pairs contained in the IN string
                    For i As Integer = 0 To parts.Count - 1
                        key = parts.GetKey(i)
                        value = parts.Item(key).Trim
                        If Not StringIsNullOrEmpty(key) Then
                            ' The "id" field carries no selection and is ignored.
                            If key.Trim = "id" Then Continue For

                            eInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)

                            ' Fields that cannot be decoded, or that belong to another trigger or
                            ' action on the same page, are skipped.
                            If eInfo.Decoded Then
                                If eInfo.TriggerORActionID = ActionID Then
                                    Select Case eInfo.Name_or_ID

                                        Case "ActionDeviceList"
                                            Try
                                                ' Val reads the leading digits, so "63" gives 63. An
                                                ' empty value gives 0, and the blank entry's "-1"
                                                ' gives -1. Both of these fall into the removal
                                                ' branch below.
                                                dvRef = CInt(Val(value.Trim))
                                            Catch ex As Exception
                                                dvRef = -1
                                            End Try
                                            If dvRef > 0 Then
                                                If Devices Is Nothing Then Devices = New List(Of Integer)
                                                ' The suffix tells which device this list showed
                                                ' when it was built. For example, key
                                                ' "..._xxx2_dvRef57" with value "63" removes 57 and
                                                ' then adds 63.
                                                If key.Contains("_dvRef") Then
                                                    Dim oldRef As Integer = -1
                                                    Try
                                                        ' Adding 6 skips the six characters of "_dvRef", so
                                                        ' only the old ref text is read.
                                                        oldRef = CInt(Val(key.Substring(key.IndexOf("_dvRef") + 6).Trim))
                                                    Catch ex As Exception
                                                        oldRef = -1
                                                    End Try
                                                    ' The old ref is removed only when it differs from
                                                    ' the new one. Posting an unchanged list therefore
                                                    ' leaves its device in place.
                                                    If oldRef > 0 AndAlso oldRef <> dvRef Then Devices.Remove(oldRef)
                                                End If
                                                ' The Contains check prevents duplicates when two
                                                ' lists post the same device.
                                                If Not (Devices.Contains(dvRef)) Then
                                                    Devices.Add(dvRef)
                                                End If
                                            Else
                                                'see if the dvRef is embedded in the key
                                                If key.Contains("_dvRef") Then
                                                    Dim str_rDVRef As String = ""
                                                    str_rDVRef = key.Substring(key.IndexOf("_dvRef") + 6)
                                                    If IsNumeric((str_rDVRef.Trim)) Then
                                                        Try
                                                            rDVRef = CInt(Val(str_rDVRef.Trim))
                                                        Catch ex As Exception
                                                            rDVRef = -1
                                                        End Try

                                                        If rDVRef > 0 Then
                                                            Try
                                                                rList.Add("K" & rDVRef.ToString, rDVRef)
                                                            Catch ex As Exception
                                                            End Try
                                                            ' Removal uses the ref from the control name, so a
                                                            ' cleared list drops the device it was showing.
                                                            If Devices.Contains(rDVRef) Then
                                                                Devices.Remove(rDVRef)
                                                            End If
                                                        End If 'rdvref > 0

                                                    End If 'is numeric
                                                End If 'dvref embedded 

                                            End If

                                    End Select

                                End If

                            End If
                        End If
                    Next

                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in Remove Delayed Device Actions/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Remove Delayed Device Actions/Process Post UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function


#End Region

        ''' <summary>
        ''' Returns exactly the same text as FormatUI.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        ''' <summary>
        ''' Builds the read-only summary: a label followed by one line per selected ref of 1 or
        ''' more. Existing devices show their name. Refs whose device cannot be found are shown in
        ''' error style as no longer existing.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New StringBuilder
            Dim done_one As Boolean = False
            Dim count As Integer = 0
            Dim d As DeviceClass = Nothing
            Try
                stb.Append("Remove Delayed Device Actions for: ")
                If Not Devices Is Nothing Then
                    If Devices.Count > 0 Then
                        For Each i In Devices
                            If i >= 1 Then
                                d = Nothing
                                Try
                                    d = Global_Lists.DeviceListSync.Item("K" & i.ToString)
                                Catch ex As Exception
                                    d = Nothing
                                End Try
                                ' Every entry after the first starts on a new line, with
                                ' AddNBSP(60) output after the line break.
                                If done_one Then
                                    stb.Append("<br>" & vbCrLf & AddNBSP(60))
                                Else
                                    done_one = True
                                End If
                                If d Is Nothing Then
                                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "-- Device " & i.ToString & " no longer exists in the system. --" & "</font>")
                                Else
                                    ' count counts only devices that were found, while done_one
                                    ' records that at least one ref was written.
                                    count += 1
                                    stb.Append(HTML_Font("", "", "event_Txt_Selection") & DeviceName(d, False) & "</font>")
                                End If
                            End If
                        Next
                        ' Both conditions hold only when every stored ref is below 1. In that case
                        ' nothing was written, so the empty-selection text is shown.
                        If count = 0 And done_one = False Then
                            stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Devices Selected)" & "</font>")
                        End If
                    Else
                        stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Devices Selected)" & "</font>")
                    End If
                Else
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Devices Selected)" & "</font>")
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in Remove Delayed Device Actions/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Remove Delayed Device Actions/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

#Region "Helper Functions"

        ''' <summary>
        ''' Builds one drop list named from sUnique and Count, with "_dvRef" and dvRef appended when
        ''' dvRef is positive. The list holds a blank item with value -1 and then the enumerated
        ''' devices in name order. Devices in Exclude are left out, and so are devices already in
        ''' Devices, except dvRef itself, which is preselected. It returns Nothing for an empty
        ''' sUnique, and also when dvRef_Required is True and dvRef was not among the listed
        ''' devices. On an exception or an empty enumeration, it returns the list as built so far.
        ''' </summary>
        Public Function DeviceListFiltered(ByVal sUnique As String, ByVal Count As Integer, ByVal dvRef As Integer, ByVal dvRef_Required As Boolean, ByVal Exclude As List(Of Integer)) As clsJQuery.jqDropList
            If StringIsNullOrEmpty(sUnique) Then Return Nothing
            Dim d As DeviceClass = Nothing
            Dim dbl As clsJQuery.jqDropList = Nothing
            Dim d_list As New SortedList
            Dim i As Integer
            Dim myRef As Integer
            Dim did_req As Boolean = False
            Dim dev_enum As clsDeviceEnumeration

            ' ProcessPostUI reads the ref back from this suffix to know which device the list
            ' replaced.
            If dvRef > 0 Then
                dbl = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & _
                                           "_xxx" & Count.ToString & "_dvRef" & dvRef.ToString, _
                                           "Events", True)
            Else
                dbl = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString, _
                                               "Events", True)
            End If

            If Devices Is Nothing Then Devices = New List(Of Integer)

            Try

                dev_enum = DV_Request(DeviceList_Request.Get_Enumerator, "")
                If dev_enum Is Nothing Then Return dbl

                While Not dev_enum.Finished
                    d = dev_enum.GetNext
                    If Not d Is Nothing Then
                        ' Exclude is used without a Nothing check, so callers pass a list. BuildUI
                        ' always passes DevRefs.
                        If Not Exclude.Contains(d.HSRef) Then
                            ' The sort key is the name plus the ref, so two devices that share a
                            ' name still get separate entries. The order still follows the name.
                            d_list.Add(DeviceName(d, False) & " " & d.HSRef.ToString, d)
                        End If
                    End If
                End While

                If d_list Is Nothing Then Return dbl
                If d_list.Count < 1 Then Return dbl

                ' The blank entry is selected only on the add list, where dvRef is 0 or less. On a
                ' device's own list, that device is selected instead.
                dbl.AddItem(" ", "-1", IIf(dvRef > 0, False, True))
                did_req = False
                For i = 0 To d_list.Count - 1
                    d = d_list.GetByIndex(i)
                    If Not d Is Nothing Then
                        myRef = d.HSRef
                        If myRef = dvRef Then
                            did_req = True
                            dbl.AddItem(DeviceName(d, False), myRef.ToString, True)
                        Else
                            If Not Devices Is Nothing Then
                                If Not Devices.Contains(myRef) Then
                                    dbl.AddItem(DeviceName(d, False), myRef.ToString, False)
                                End If
                            End If
                        End If
                    End If
                Next
                ' If the required device was not enumerated, for example because it was excluded,
                ' no list is returned. BuildUI then writes only a line break for it.
                If Not did_req And dvRef_Required Then
                    Return Nothing
                Else
                    Return dbl
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception generating a list of devices for the event action remove delayed device action page: " & ex.Message, "", 0, "HomeSeer", 0, True)
                fDEBUG_EVENTS("Exception generating a list of devices for the event action remove delayed device action page: " & ex.Message)
                Return dbl
            End Try

        End Function

#End Region

#Region " Handle Action "

        ''' <summary>
        ''' Runs the action. For each selected device that still exists, it scans all events for
        ''' delayed-action events that control that device, then deletes each such event once. It
        ''' returns False only when no devices are selected. Otherwise it returns True, even if no
        ''' event was found or a deletion failed.
        ''' </summary>
        Function Handle() As Boolean

            Dim EV As EventClass = Nothing
            Dim tmpEvents As New List(Of EventClass)
            Dim EvList As List(Of EventClass)
            Dim dv As DeviceClass = Nothing
            Dim use_this_device As Boolean = False
            Dim global_action As Boolean = False

            Dim evRef As Integer
            Dim idx As Integer

            If Devices Is Nothing Then
                WriteMon("Error", "No Devices configured for remove delayed device action", "", 0, "HomeSeer", 0, True)
                Return False
            ElseIf Devices.Count < 1 Then
                WriteMon("Error", "No Devices configured for remove delayed device action", "", 0, "HomeSeer", 0, True)
                Return False
            End If

            ' Each selected ref is handled on its own. A missing device or an error for one ref is
            ' logged, and the loop moves on to the next ref.
            For Each idx In Devices 'this is a loop of devices selected

                If idx >= 1 Then

                    Try
                        dv = Global_Lists.DeviceListSync.Item("K" & idx.ToString)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If dv Is Nothing Then
                        WriteMon("Error", "Device not found in remove delayed device action. Ref=" & idx.ToString, "", 0, "HomeSeer", 0, True)
                        Continue For
                    End If

                    Try

                        ' Fetches every event in every group and type. The list is fetched again
                        ' for each selected device.
                        EvList = Global_Vars2.EventManager.GetEvents("All Groups", "All Types")

                        If Not EvList Is Nothing Then
                            If EvList.Count > 0 Then

                                For Each EV In EvList

                                    Try
                                        If EV Is Nothing Then Continue For

                                        ' An event is a candidate only when its
                                        ' delete-after-trigger flag is set and its name, in lower
                                        ' case, contains "delayed action)". Other events are never
                                        ' removed, even when they control the device.
                                        If EV.MiscCheck(evMISC.DEL_AFTER_TRIG) = True Then

                                            If EV.Name Is Nothing Then EV.Name = ""
                                            If EV.Name.ToLower.Contains("delayed action)") Then

                                                If EV.Actions Is Nothing Then Continue For
                                                If EV.EvGroup Is Nothing Then Continue For
                                                ' A group with no global actions gets an empty
                                                ' collection. This lets the count check below add
                                                ' the two counts without a Nothing error. The
                                                ' assignment stays on the group.
                                                If EV.EvGroup.GlobalActions Is Nothing Then EV.EvGroup.GlobalActions = New clsActionsInEvent(-1)
                                                ' Events that have no actions of either kind cannot
                                                ' control a device and are skipped.
                                                If (EV.EvGroup.GlobalActions.Count + EV.Actions.Count) < 1 Then Continue For

                                                'now step through the actions
                                                use_this_device = False
                                                ' Both flags are reset for each event, so a match or
                                                ' a global-actions marker found in one event does
                                                ' not carry over to the next.
                                                global_action = False
                                                ' Scans the event's own actions. A device action
                                                ' that includes this device's ref marks the event
                                                ' for deletion and ends the scan early. Any
                                                ' global-actions entry is noted, so the group's
                                                ' global actions can be checked afterwards.
                                                For Each a As EvAct_BASE In EV.GetEventActions

                                                    Try
                                                        If a Is Nothing Then Continue For

                                                        If a.Action_Type = ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then global_action = True

                                                        If a.Action_Type = ACTION_TYPE.ACTION_DEVICE Then
                                                            'this event contains a device action, see if it is for this device (by ref)
                                                            If DirectCast(a, EvACT_DEVICE).DVRefsContain(dv.HSRef) Then
                                                                'yes it is for this device
                                                                If Not tmpEvents.Contains(EV) Then tmpEvents.Add(EV)
                                                                use_this_device = True
                                                                Exit For
                                                            End If 'device is in this action (dvRefsContain)
                                                        End If 'action type is device
                                                    Catch exInner2 As Exception
                                                        fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 2-A: " & exInner2.Message)
                                                    End Try

                                                Next 'a - action loop

                                                'global actions
                                                If global_action And Not (use_this_device) Then
                                                    If EV.GetEventGlobalActions IsNot Nothing Then
                                                        If EV.GetEventGlobalActions.Count > 0 Then
                                                            For Each a As EvAct_BASE In EV.GetEventGlobalActions
                                                                Try
                                                                    If a Is Nothing Then Continue For
                                                                    If a.Action_Type = ACTION_TYPE.ACTION_DEVICE Then
                                                                        'this event contains a device action, see if it is for this device (by ref)
                                                                        If DirectCast(a, EvACT_DEVICE).DVRefsContain(dv.HSRef) Then
                                                                            'yes it is for this device
                                                                            If Not tmpEvents.Contains(EV) Then tmpEvents.Add(EV)
                                                                            ' This exits only the global-action loop. The event
                                                                            ' scan continues with the next event.
                                                                            Exit For
                                                                        End If 'device is in this action (dvRefsContain)
                                                                    End If 'action type is device
                                                                Catch exInner2 As Exception
                                                                    fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 2-B: " & exInner2.Message)
                                                                End Try
                                                            Next 'a global action loop - this global action loop only hits if this event has global actions configured for it
                                                        End If
                                                    End If
                                                End If

                                            End If 'EV.Name contains the delayed action marker
                                        End If 'delete after trigger option is on

                                    Catch ex_inner1 As Exception
                                        fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 1: " & ex_inner1.Message)
                                    End Try

                                Next 'ev - outer loop (all events in filtered group)

                            End If 'EvList.Count > 0
                        End If 'evlist is nothing = false

                    Catch ex As Exception
                        WriteMon("Error", "Exception in remove delayed device action while processing device reference ID=" & idx.ToString & ", Ex=" & ex.Message, "", 0, "HomeSeer", 0, True)
                        Continue For
                    End Try

                End If

            Next 'idx - devices selected for remove loop

            ' Deletion runs only after every device and event has been scanned, so the event list
            ' being iterated is not changed during the scans.
            If Not tmpEvents Is Nothing Then
                If tmpEvents.Count > 0 Then
                    For Each EV In tmpEvents
                        If EV Is Nothing Then Continue For
                        Try
                            evRef = EV.evRef
                            ' The removal is logged only when EvLog allows it for this event. The
                            ' deletion itself happens either way.
                            If EvLog(EV) Then
                                WriteMon("Event", "Remove Delayed Device Action Removed event: " & EventName(EV), "", 0, "HomeSeer", 0, True)
                            End If
                            ' The event is deleted from the database first and then from the event
                            ' manager, by the ref read above. A failure is only logged for
                            ' debugging, and the remaining events are still processed.
                            Database_Utils.DoDBConfigItem(DBDoWhat.DeleteEvent, Nothing, evRef)
                            Global_Vars2.EventManager.RemoveEvent(evRef)
                        Catch ex As Exception
                            fDEBUG_EVENTS("Handle of Remove Delayed Device Action - exception removing action: " & ex.Message)
                        End Try

                    Next
                End If
            End If

            Return True

        End Function

#End Region

    End Class

End Namespace
