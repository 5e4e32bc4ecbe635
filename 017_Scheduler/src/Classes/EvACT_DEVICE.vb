' Stores and runs an event action that sets one or more devices to a chosen command and can also
' set each device's string, optionally after a delay. Per-device settings live as clsDevAction
' objects in the devices OrderedDictionary under the key "K" plus the device ref. BuildUI renders
' editing controls whose IDs embed a unique suffix, a counter and "_dvRef" plus the ref.
' ProcessPostUI decodes the posted values by those IDs and rebuilds devices from scratch. FormatUI
' and FormatUIBS render read-only summaries, and Handle executes the action. Handle runs
' immediately for delays under 3000 ms and otherwise schedules a one-shot follow-up event.
Option Strict Off
Option Explicit On
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports System.Text
Imports Scheduler.Util
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Implements EvAct_BASE for the device-control action type. It is marked Serializable so it can be
''' stored with its event; the JSON attributes on some members shape how it is written by
''' Newtonsoft.Json.
''' </summary>
<Serializable()> Public Class EvACT_DEVICE
    Implements EvAct_BASE
    ''' <summary>
    ''' Ref of the event that owns this action; Handle passes it to EventManager.GetEvent and
    ''' returns False when no event is found.
    ''' </summary>
    Private mvarevref As Int32

    ''' <summary>
    ''' Position of this action within its event, exposed through Action_Order.
    ''' </summary>
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit set of evActMISC flags, read and changed only through MiscCheck, Misc_Set, Misc_Clear
    ''' and the Misc property.
    ''' </summary>
    Private mvar_aMisc As UInt32
    ''' <summary>
    ''' Backing field for UIMessage, kept non-null by the property.
    ''' </summary>
    Private mvarMessage As String = ""
    Private mvarActionAdvanced As Boolean

    ''' <summary>
    ''' Ordered map from "K" &amp; dvRef to clsDevAction; insertion order is the order the UI lists
    ''' devices and Handle processes them. OptionalField lets older binary streams without this
    ''' field deserialize, leaving it Nothing, which is why most methods recreate it when missing.
    ''' Entries are cast inside Try blocks, so a value that is not a clsDevAction is skipped rather
    ''' than failing the whole method.
    ''' </summary>
    <Runtime.Serialization.OptionalField(VersionAdded:=2)>
    Public devices As New Collections.Specialized.OrderedDictionary
    <JsonIgnore()>
    Public work_device As Int32
    ''' <summary>
    ''' Wait before the controls run. Zero means immediate; Handle waits inline below 3000 ms and
    ''' schedules a separate event at 3000 ms or more. ProcessPostUI replaces it only when
    ''' TimeSpan.TryParse succeeds.
    ''' </summary>
    Public delay As New TimeSpan(0)

    <JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' A deserialized object may carry Nothing here, so the getter repairs the field before
            ' returning it and callers never see Nothing.
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            ' Nothing is stored as "" so the getter and setter agree that the message is never
            ' null.
            If value Is Nothing Then
                mvarMessage = ""
                Exit Property
            End If
            mvarMessage = value
        End Set
    End Property

    ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Control a Device"
        End Get
    End Property
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' Tests for any overlap of bits: with mvar_aMisc = 5 and CheckMisc = 4, the And yields 4,
        ' which is nonzero, so the result is True. Option Strict Off lets the integer result be
        ' used as the condition.
        If (mvar_aMisc And CheckMisc) Then MiscCheck = True Else MiscCheck = False
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or turns on the given bits and leaves every other bit as it was.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not turns off only the given bits; for example, 7 with Misc 2 becomes 5.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub
    ''' <summary>
    ''' Replaces or returns the whole bit set at once, unlike Misc_Set and Misc_Clear.
    ''' </summary>
    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc

        End Get
        Set(ByVal Value As UInt32)
            mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Int32 Implements EvAct_BASE.evRef
        Get

            evRef = mvarevref
        End Get
        Set(ByVal Value As Int32)

            mvarevref = Value
        End Set
    End Property
    ''' <summary>
    ''' With DefaultValue(0) and IgnoreAndPopulate, Json.NET omits the property when it is 0 and
    ''' sets it to 0 when it is missing on read.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get

            Action_Order = mvaraction_order
        End Get
        Set(ByVal Value As Integer)

            mvaraction_order = Value
        End Set
    End Property
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get

            Action_Type = ACTION_TYPE.ACTION_DEVICE
        End Get
    End Property

    ''' <summary>
    ''' Always reports True and ignores writes. Because of this, BuildUI always shows the 'clear'
    ''' hint and the string textbox, and never adds the advanced-mode button.
    ''' </summary>
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(value As Boolean)
            ' Property always advanced mode
            Exit Property
        End Set
    End Property
    ''' <summary>
    ''' True only when devices has at least one entry and every non-null entry has a ref of 1 or
    ''' more, a device that DeviceExists confirms, and a non-empty ControlLabel. Reading it also
    ''' syncs the ACTION_CONFIGURED misc bit, so MiscCheck reflects the last evaluation.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim dvact As clsDevAction = Nothing
            Dim bConfigured As Boolean = True

            ' A missing or empty dictionary counts as not configured, and the first failing entry
            ' stops the scan.
            If Not devices Is Nothing AndAlso devices.Count > 0 Then
                For iTel As Int32 = 0 To devices.Count - 1
                    dvact = CType(devices.Item(iTel), clsDevAction)
                    If Not dvact Is Nothing Then
                        ' A dvRef below 1 (the default is -1) means no device was ever chosen for
                        ' this entry.
                        If dvact.dvRef < 1 Then
                            bConfigured = False
                            Exit For

                        Else
                            If Not DeviceExists(dvact.dvRef) Then
                                bConfigured = False
                                Exit For
                            Else
                                ' An entry with only a device string and no command label still
                                ' counts as unconfigured. For example, dvString "hello" with
                                ' ControlLabel "" makes the property False.
                                If StringIsNullOrEmpty(dvact.ControlLabel) Then
                                    bConfigured = False
                                    Exit For
                                End If
                            End If
                        End If

                    End If

                Next iTel
            Else
                bConfigured = False
            End If

            ' The misc flag is written on every read, so callers that only check
            ' MiscCheck(ACTION_CONFIGURED) see a stale value until this property is evaluated
            ' again.
            If bConfigured Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            ActionConfigured = bConfigured
        End Get

    End Property


    ''' <summary>
    ''' Builds the HTML editor for this action: one device dropdown plus a command control and a
    ''' string textbox per stored device, then an "add device" dropdown and the delay picker. The
    ''' control IDs carry sUnique, a running count and "_dvRef" plus the ref; ProcessPostUI relies
    ''' on that layout to map posted values back to devices.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI

        Dim ColorPicker As Boolean
        Dim sb As New StringBuilder
        Dim tempdev As DeviceClass = Nothing
        Dim DA As clsDevAction = Nothing
        ' Working copy of the entries in their stored order. The key is the display name plus the
        ' ref, so two devices with the same name still get distinct keys.
        Dim reverse_order As New Collections.Specialized.OrderedDictionary
        Dim sName As String = ""
        ' Refs already rendered are collected here. Each later dropdown and the final "add"
        ' dropdown leave these out, so a device cannot be picked twice.
        Dim exclude As New List(Of Integer)

        Try
            Dim oDev As clsJQuery.jqDropList = Nothing
            Dim count As Int32 = 0

            ' Recreated here because an older serialized action may have left devices as Nothing.
            If devices Is Nothing Then devices = New Collections.Specialized.OrderedDictionary

            If devices.Count > 0 Then
                For iTel As Int32 = 0 To devices.Count - 1
                    DA = Nothing
                    Try
                        DA = CType(devices.Item(iTel), clsDevAction)
                    Catch ex As Exception   '          Protect against legacy action.( event_action previous to this format: Integer.)
                        DA = Nothing
                    End Try

                    If Not DA Is Nothing Then
                        If DA.dvRef >= 1 Then
                            Try
                                tempdev = Nothing
                                ' DeviceListSync is keyed "K" & ref. A missing device either
                                ' throws or yields Nothing, and both cases are treated as not
                                ' found.
                                tempdev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                            Catch ex As Exception
                                tempdev = Nothing
                            End Try
                            If tempdev Is Nothing Then
                                ' Placeholder name for a device that is no longer present; the ref
                                ' keeps the key unique.
                                sName = "______________" & DA.dvRef.ToString
                            Else
                                sName = DeviceName(tempdev) & " _" & DA.dvRef.ToString
                            End If
                            reverse_order.Add(sName, DA)
                        End If
                    End If
                Next
            End If
            ' With stored devices, each one gets a row; without any, only the "add device"
            ' dropdown is shown.
            If Not reverse_order Is Nothing AndAlso reverse_order.Count > 0 Then
                If ActionAdvancedMode Then
                    sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                    sb.Append("Use 'clear' in the Set Display field to CLEAR the current device string setting.<br>" & vbCrLf & vbCrLf)
                    sb.Append("</font>" & vbCrLf)
                End If
                ' count advances once per rendered device, numbering the controls 1, 2, 3 and so
                ' on. The ref in the "_dvRef" suffix, not count, is what ProcessPostUI uses to
                ' match values.
                For iTel As Int32 = 0 To reverse_order.Count - 1
                    DA = Nothing
                    Try
                        DA = CType(reverse_order.Item(iTel), clsDevAction)
                    Catch ex As Exception   '          Protect against legacy action.( event_action previous to this format: Integer.)
                        DA = Nothing
                    End Try

                    If Not DA Is Nothing Then
                        If DA.dvRef >= 1 Then
                            count += 1
                            ' dvRef_Required True makes DeviceListFiltered return Nothing when
                            ' this device is not itself in the list, for example when it no longer
                            ' has controls. The ref is added to exclude only after the call;
                            ' adding it first would remove the device from its own dropdown and
                            ' the call would always return Nothing.
                            oDev = DeviceListFiltered(sUnique, count, DA.dvRef, True, exclude)
                            exclude.Add(DA.dvRef)

                            ' Only a usable device dropdown leads to a command control; otherwise
                            ' the else branch explains why the device cannot be edited.
                            If Not oDev Is Nothing AndAlso Not oDev.items Is Nothing AndAlso oDev.items.Count > 0 Then
                                sb.Append(oDev.Build())
                                sb.Append(" ")
                                oDev = Nothing
                                tempdev = Nothing
                                Try
                                    tempdev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                                Catch ex As Exception
                                    tempdev = Nothing
                                End Try
                                ColorPicker = False
                                Dim controls As List(Of CAPI.CAPIControl), FirstControl As CAPI.CAPIControl = Nothing
                                ' The first control returned with True decides whether the device
                                ' is edited with a color picker instead of a command list.
                                controls = CAPICode.CAPIGetAllControls(tempdev, True)
                                If Not controls Is Nothing Then
                                    FirstControl = controls(0)
                                    If Not FirstControl Is Nothing Then
                                        If FirstControl.ControlType = CAPIControlType.Color_Picker Then
                                            ' A stored ControlValue of 0 or more is shown as the
                                            ' current color; the default -10000 falls back to
                                            ' &H303030. For example, 16711680 is formatted with
                                            ' "X6" as "FF0000".
                                            Dim intColorValue As Integer = If(DA.ControlValue >= 0, Convert.ToInt32(DA.ControlValue), &H303030)
                                            ' The "_ccp" marker in the ID is what ProcessPostUI
                                            ' looks for in ctrl_info.Additional to treat the
                                            ' posted value as a hex color.
                                            Dim editor As New clsJQuery.jqColorPicker("ActionCommandList" & sUnique & "_ccp" & count.ToString & "_dvRef" & tempdev.HSRef.ToString, "Events", 8, intColorValue.ToString("X6"))
                                            editor.submitForm = True
                                            sb.Append(editor.Build)
                                            ColorPicker = True
                                        End If
                                    End If

                                End If
                                ' Non-color devices get a dropdown of command labels with the
                                ' stored ControlLabel preselected.
                                If Not ColorPicker Then
                                    oDev = CommandListFiltered(sUnique, count, DA.dvRef, DA.ControlLabel)
                                    If Not oDev Is Nothing AndAlso Not oDev.items Is Nothing AndAlso oDev.items.Count > 0 Then
                                        sb.Append(oDev.Build())
                                    Else
                                        ' CommandListFiltered returns an empty list when the
                                        ' device is missing or has no controls.
                                        sb.Append("(No Control Options)")
                                    End If
                                End If

                            Else
                                tempdev = Nothing
                                Try
                                    tempdev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                                Catch ex As Exception
                                    tempdev = Nothing
                                End Try
                                If Not tempdev Is Nothing Then
                                    ' The device exists but has no device dropdown, so it is
                                    ' reported as unable to take the stored command.
                                    sb.Append(DeviceName(tempdev) & " does not support the selected command." & vbCrLf)
                                Else
                                    sb.Append("Device with ref=" & DA.dvRef.ToString & " is no longer in the system. " & vbCrLf)
                                End If
                            End If
                            ' Always shown, since ActionAdvancedMode is fixed to True. The
                            ' "_dvRef" suffix lets ProcessPostUI attach the posted string to the
                            ' right entry.
                            If ActionAdvancedMode Then
                                sb.Append("<br>Set Device String to:")
                                Dim jTextBox As New clsJQuery.jqTextBox("ActionStringSet" & sUnique & "_ccc" & count.ToString & "_dvRef" & DA.dvRef.ToString, "text", DA.dvString, "Events", 40, True)
                                sb.Append(jTextBox.Build)
                            End If
                            sb.Append("<br>" & vbCrLf)
                        End If
                    End If

                Next iTel
                ' The trailing dropdown for adding one more device passes count 0 and no ref, and
                ' excludes every device already shown. More than one item is required because the
                ' first item is always the blank placeholder, so the dropdown appears only when at
                ' least one real device remains.
                oDev = DeviceListFiltered(sUnique, 0, 0, False, exclude)
                If Not oDev Is Nothing AndAlso Not oDev.items Is Nothing AndAlso oDev.items.Count > 1 Then
                    sb.Append(oDev.Build())
                End If

            Else
                ' With no stored devices, the same "add" dropdown is the only device control on
                ' the page.
                oDev = DeviceListFiltered(sUnique, 0, 0, False, exclude)
                If Not oDev Is Nothing AndAlso Not oDev.items Is Nothing AndAlso oDev.items.Count > 0 Then
                    sb.Append(oDev.Build())
                End If
            End If
            ' Its ID "DeviceActionDelay" & sUnique is matched by ProcessPostUI, which parses the
            ' posted value with TimeSpan.TryParse.
            Dim DelayPicker As New clsJQuery.jqTimeSpanPicker("DeviceActionDelay" & sUnique, "After Waiting:", "Events", False)
            DelayPicker.defaultTimeSpan = delay
            DelayPicker.showDays = True
            DelayPicker.showSeconds = True
            DelayPicker.submitForm = True
            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append(DelayPicker.Build())
            sb.Append("<br>" & vbCrLf)

            ' Never true while ActionAdvancedMode always returns True, so the advanced button is
            ' not added.
            If Not ActionAdvancedMode Then
                sb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
            End If

        Catch ex As Exception
            ' Errors are logged and also written into the returned HTML, so the page shows the
            ' message instead of the editor.
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message)
            sb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try

        Return sb.ToString

    End Function
    ''' <summary>
    ''' Applies a posted form to this action. Keys are decoded by
    ''' eventsPageBuilder.Util_Get_Control_Info, and only those whose TriggerORActionID equals
    ''' ActionID are used. Entries are collected in reverse_order in the order they are posted, and
    ''' then devices is cleared and refilled from them, so any device not named in the post is
    ''' dropped. Returns "" on success or the error text.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        Dim stb As New StringBuilder
        Dim parts As Collections.Specialized.NameValueCollection
        Dim key As String, value As String
        Dim ctrl_info As eventsPageBuilder.EventWebControlInfo
        Dim reverse_order As New Collections.Specialized.OrderedDictionary
        ' Refs the user chose to remove during this post. Command and string keys for these refs
        ' that arrive later in the same post are ignored.
        Dim remove_devices As New Collections.SortedList
        Dim DA As clsDevAction = Nothing
        Dim delay_success As Boolean

        ' Empty data returns early and leaves devices and delay untouched.
        If StringIsNullOrEmpty(Data) Then Return ""

        Try
            ' ParseQueryString URL-decodes the data and keeps keys in the order they first appear,
            ' which is the order the loop handles them.
            parts = System.Web.HttpUtility.ParseQueryString(Data)
            If Not parts Is Nothing AndAlso parts.Count > 0 Then
                For iTel As Integer = 0 To parts.Count - 1
                    key = parts.GetKey(iTel)
                    value = parts.Item(key).Trim
                    If StringIsNullOrEmpty(key) Then Continue For
                    ' The "id" field carries no action setting and is skipped.
                    If key.Trim = "id" Then Continue For
                    ctrl_info = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                    ' Keys for other actions on the same page are ignored.
                    If ctrl_info.Decoded AndAlso ctrl_info.TriggerORActionID = ActionID Then
                        Select Case ctrl_info.Name_or_ID
                            ' The posted value is the chosen device ref. A positive value adds the
                            ' device; the placeholder "-1" and the "(Remove this Device)" value -2
                            ' fall to the removal branch.
                            Case "ActionDeviceList"
                                Dim work_ref As Int32
                                Try
                                    ' Val reads the leading number and returns 0 for text that is
                                    ' not numeric, so "42" gives 42 and "abc" gives 0, which is
                                    ' handled as "no device".
                                    work_ref = CInt(Val(value.Trim))
                                Catch ex As Exception
                                    work_ref = -1
                                End Try

                                If work_ref > 0 Then
                                    ' The first posting of a ref wins and keeps its position;
                                    ' later postings of the same ref are skipped.
                                    If reverse_order.Contains("K" & work_ref.ToString) Then Continue For
                                    ' The new entry has only its ref. Its command and string must
                                    ' come from later keys in the same post, since the old entry
                                    ' is discarded when devices is rebuilt.
                                    DA = New clsDevAction
                                    DA.dvRef = work_ref
                                    reverse_order.Add("K" & work_ref.ToString, DA)   ' dvref
                                Else
                                    ' A non-positive value on an existing row removes that row's
                                    ' device. The ref comes from the key text after "_dvRef",
                                    ' which is 6 characters long, so "..._xxx2_dvRef57" with value
                                    ' -2 removes ref 57. Choosing a different device in a row does
                                    ' not come here: the new ref is added above and the old one
                                    ' simply is not carried over.
                                    If key.Contains("_dvRef") Then
                                        Dim sr As String = ""
                                        sr = key.Substring(key.IndexOf("_dvRef") + 6)
                                        If Not IsNumeric(sr.Trim) Then Continue For

                                        Try
                                            work_ref = CInt(Val(sr.Trim))
                                        Catch ex As Exception
                                            work_ref = -1
                                        End Try
                                        If work_ref <= 0 Then Continue For

                                        DA = Nothing

                                        Try
                                            ' SortedList.Add throws when the key is already
                                            ' present; the swallowed exception only means the ref
                                            ' was already marked.
                                            remove_devices.Add("K" & work_ref.ToString, work_ref)
                                        Catch ex As Exception

                                        End Try
                                        ' Removes the ref from both the pending list and devices;
                                        ' devices is cleared later anyway, so the pending list is
                                        ' what matters.
                                        If reverse_order.Contains("K" & work_ref.ToString) Then
                                            reverse_order.Remove("K" & work_ref.ToString)
                                            If Not devices Is Nothing Then
                                                If devices.Contains("K" & work_ref.ToString) Then
                                                    devices.Remove("K" & work_ref.ToString)
                                                End If
                                            End If
                                        Else
                                            If Not devices Is Nothing Then
                                                If devices.Contains("K" & work_ref.ToString) Then
                                                    devices.Remove("K" & work_ref.ToString)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            ' A command is applied only to a ref that is already in reverse_order.
                            ' The device key must therefore come before its command key in the
                            ' post, or the command is dropped.
                            Case "ActionCommandList"
                                'command
                                If key.Contains("_dvRef") Then
                                    Dim sr As String = ""
                                    sr = key.Substring(key.IndexOf("_dvRef") + 6)
                                    If Not IsNumeric(sr.Trim) Then Continue For
                                    Dim work_ref As Integer = 0
                                    Try
                                        work_ref = CInt(Val(sr.Trim))
                                    Catch ex As Exception
                                        work_ref = -1
                                    End Try
                                    If work_ref <= 0 Then Continue For
                                    DA = Nothing
                                    If remove_devices.ContainsKey("K" & work_ref.ToString) Then Continue For
                                    If reverse_order.Contains("K" & work_ref.ToString) Then
                                        DA = CType(reverse_order.Item("K" & work_ref.ToString), clsDevAction)
                                        ' Color-picker values may contain commas, so only the part
                                        ' before the first comma is passed to HexToDec. The fixed
                                        ' label "Custom Color" is what FormatUI and FormatUIBS
                                        ' check for before drawing a swatch.
                                        If ctrl_info.Additional.Contains("ccp") Then
                                            DA.ControlValue = HexToDec(value.Split(","c)(0))
                                            DA.ControlLabel = "Custom Color"
                                        Else
                                            ' Ordinary commands store only the label. ControlValue
                                            ' stays at -10000 on a new entry, which makes Handle
                                            ' look up the control by label at run time.
                                            DA.ControlLabel = value
                                        End If

                                    End If

                                End If
                            ' Sets or clears the device string for the ref. When the ref is not
                            ' yet pending, a bare entry is created, and a later ActionDeviceList
                            ' key for the same ref is then skipped at the duplicate check, so the
                            ' string is kept.
                            Case "ActionStringSet"
                                'string display
                                If key.Contains("_dvRef") Then
                                    Dim sr As String = ""
                                    sr = key.Substring(key.IndexOf("_dvRef") + 6)
                                    If Not IsNumeric(sr.Trim) Then Continue For
                                    Dim work_ref As Integer = 0
                                    Try
                                        work_ref = CInt(Val(sr.Trim))
                                    Catch ex As Exception
                                        work_ref = -1
                                    End Try
                                    If work_ref <= 0 Then Continue For
                                    DA = Nothing
                                    If remove_devices.ContainsKey("K" & work_ref.ToString) Then Continue For
                                    If reverse_order.Contains("K" & work_ref.ToString) Then
                                        DA = CType(reverse_order.Item("K" & work_ref.ToString), clsDevAction)
                                        DA.dvString = value
                                    Else
                                        ' too early to add it to my reverse order list. Device was empty. 
                                        DA = New clsDevAction
                                        ' This entry has no command label until a command key
                                        ' arrives, so ActionConfigured reports False if none does.
                                        DA.dvRef = work_ref
                                        DA.dvString = value
                                        reverse_order.Add("K" & work_ref.ToString, DA)   ' dvref
                                    End If


                                End If
                            Case "DeviceActionDelay"
                                Dim ts_temp As TimeSpan
                                ts_temp = Me.delay
                                ' TryParse writes straight into the delay field and sets it to
                                ' zero on failure, so the previous value is saved first and
                                ' restored when parsing fails.
                                delay_success = TimeSpan.TryParse(value.Trim, delay)
                                If Not delay_success Then Me.delay = ts_temp
                        End Select

                    End If
                Next
            End If
            ' Rebuilding happens only after the whole loop succeeds; an exception earlier jumps to
            ' the Catch and leaves the previous devices in place.
            If devices IsNot Nothing Then
                devices.Clear()
            Else
                devices = New Collections.Specialized.OrderedDictionary
            End If

            If Not reverse_order Is Nothing AndAlso reverse_order.Count > 0 Then
                For iTel As Int32 = 0 To reverse_order.Count - 1
                    DA = CType(reverse_order.Item(iTel), clsDevAction)
                    ' The duplicate guard keeps the "K" & ref keys unique in devices.
                    If Not DA Is Nothing AndAlso Not devices.Contains("K" & DA.dvRef.ToString) Then devices.Add("K" & DA.dvRef.ToString, DA)
                Next
            End If


        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message)
            ' The error text is returned to the caller instead of "", which is how a failed post
            ' is reported.
            stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Renders a read-only summary using div elements with 'row' and 'col' classes. It lists each
    ''' device with its command, an optional color swatch and an optional string, followed by the
    ''' delay when it is positive. It produces nothing when devices is missing or empty, and errors
    ''' are only logged.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS

        Dim sb As New StringBuilder
        Dim tempdev As DeviceClass = Nothing
        Dim DA As clsDevAction = Nothing
        Dim sName As String = ""
        ' Built in the same stored order as devices, keyed by name and ref.
        Dim rev_order As New Collections.Specialized.OrderedDictionary

        Try
            If Not devices Is Nothing AndAlso devices.Count > 0 Then
                For iTel As Int32 = 0 To devices.Count - 1
                    DA = Nothing
                    Try
                        DA = CType(devices.Item(iTel), clsDevAction)
                    Catch ex As Exception   '          Protect against legacy action.( event_action previous to this format: Integer.)
                        DA = Nothing
                    End Try

                    If Not DA Is Nothing Then
                        tempdev = Nothing
                        Try
                            tempdev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            tempdev = Nothing
                        End Try
                        If tempdev Is Nothing Then
                            sName = "___________" & DA.dvRef.ToString
                        Else
                            sName = DeviceName(tempdev, True) & " _____" & DA.dvRef.ToString
                        End If
                        Try
                            ' A key collision makes Add throw, and the swallowed exception leaves
                            ' that entry out of the summary.
                            rev_order.Add(sName, DA)
                        Catch ex As Exception

                        End Try

                    End If
                Next
                If Not rev_order Is Nothing AndAlso rev_order.Count > 0 Then
                    sb.Append("<div class='row'>")
                    sb.Append("<div class='col'>")
                    ' The singular or plural wording follows devices.Count, which can include
                    ' entries later skipped as non-device values.
                    If devices.Count > 1 Then
                        sb.Append("Set Devices:")
                    Else
                        sb.Append("Set Device:")
                    End If
                    sb.Append("</div></div>")
                    For iTel As Int32 = 0 To rev_order.Count - 1
                        sb.Append("<div class='row'>")
                        sb.Append("<div class='col'>")
                        DA = Nothing
                        Try
                            DA = CType(rev_order.Item(iTel), clsDevAction)
                        Catch ex As Exception   '          Protect against legacy action.( event_action previous to this format: Integer.)
                            DA = Nothing
                        End Try

                        If Not DA Is Nothing Then
                            ' Entries without a real ref (below 1) add no device text to the
                            ' summary.
                            If DA.dvRef >= 1 Then
                                Try
                                    tempdev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                                Catch ex As Exception
                                    tempdev = Nothing
                                End Try
                                If tempdev Is Nothing Then
                                    sName = "(Device not found: Ref=" & DA.dvRef.ToString & ")"
                                    sb.Append(sName)
                                Else
                                    sName = DeviceName(tempdev, True)
                                    sb.Append(sName)
                                End If
                                sb.Append(" to ")
                                sb.Append(System.Web.HttpUtility.HtmlEncode(DA.ControlLabel) & vbCrLf)
                                ' "Custom Color" entries get a 16-pixel swatch. ControlValue is
                                ' formatted as six hex digits and split into byte pairs: 16744448
                                ' becomes "FF8000", so R=255, G=128 and B=0. nG is declared as
                                ' String, and Option Strict Off converts the integer into it.
                                If DA.ControlLabel = "Custom Color" Then
                                    ' HEX is FFFFFF only. No need for ROYGBIV information.
                                    Dim nColorValue As Integer = Convert.ToInt32(DA.ControlValue)
                                    Dim sHEX As String = nColorValue.ToString("X6")

                                    Dim nR As Integer = Convert.ToInt32(sHEX.Substring(0, 2), 16)
                                    Dim nG As String = Convert.ToInt32(sHEX.Substring(2, 2), 16)
                                    Dim nB As Integer = Convert.ToInt32(sHEX.Substring(4, 2), 16)
                                    sb.Append("<img style='width:16px; height:16px; background-color: rgb(" & nR.ToString & "," & nG.ToString & "," & nB.ToString & ");' src='/images/HomeSeer/ui/20-x-20_trans.png'>")
                                End If
                                ' The string clause appears only when a non-blank device string is
                                ' stored; it is HTML-encoded like the command label.
                                If Not StringIsNullOrEmpty(DA.dvString) Then
                                    sb.Append(" and set the string to ")
                                    sb.Append(System.Web.HttpUtility.HtmlEncode(DA.dvString))
                                End If
                                sb.Append("</div></div>")

                            End If
                        End If

                    Next iTel
                    ' A zero delay adds no delay row.
                    If delay.TotalSeconds > 0 Then
                        sb.Append("<div class='row'>")
                        sb.Append("<div class='col'>")
                        sb.Append("after a delay of ")
                        sb.Append(FormatTimeSpan(delay, True, True, True) & vbCrLf)
                        sb.Append("</div></div>")

                    End If

                Else
                    ' Reached when devices has entries but none could be read as clsDevAction.
                    sb.Append("<div class='row'>")
                    sb.Append("<div class='col'>")
                    sb.Append("(No Devices Selected)")
                    sb.Append("</div></div>")
                End If
            End If
        Catch ex As Exception
            ' Unlike FormatUI, the error is only logged and whatever HTML was built so far is
            ' returned.
            WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message)

        End Try

        FormatUIBS = sb.ToString

    End Function


    ''' <summary>
    ''' Renders the same summary as FormatUIBS, but as an HTML table with font classes. The first
    ''' row carries the "Set Device(s)" label cell, each later device row starts with an empty cell,
    ''' and a final row shows the delay when it is positive.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI

        Dim sb As New StringBuilder
        Dim tempdev As DeviceClass = Nothing
        Dim DA As clsDevAction = Nothing
        Dim sName As String = ""
        Dim rev_order As New Collections.Specialized.OrderedDictionary

        Try
            If Not devices Is Nothing AndAlso devices.Count > 0 Then
                For iTel As Int32 = 0 To devices.Count - 1
                    DA = Nothing
                    Try
                        DA = CType(devices.Item(iTel), clsDevAction)
                    Catch ex As Exception   '          Protect against legacy action.( event_action previous to this format: Integer.)
                        DA = Nothing
                    End Try

                    If Not DA Is Nothing Then
                        tempdev = Nothing
                        Try
                            tempdev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            tempdev = Nothing
                        End Try
                        If tempdev Is Nothing Then
                            sName = "___________" & DA.dvRef.ToString
                        Else
                            ' DeviceName is called without the second argument used in FormatUIBS,
                            ' so the two summaries may show names differently.
                            sName = DeviceName(tempdev) & " _____" & DA.dvRef.ToString
                        End If
                        Try
                            rev_order.Add(sName, DA)
                        Catch ex As Exception

                        End Try

                    End If
                Next
                If Not rev_order Is Nothing AndAlso rev_order.Count > 0 Then
                    sb.Append(Web_UI_Util.HTML_StartTable())

                    sb.Append(Web_UI_Util.HTML_StartRow())
                    sb.Append(Web_UI_Util.HTML_StartCell("set_devices"))
                    sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                    If devices.Count > 1 Then
                        sb.Append("Set Devices ")
                    Else
                        sb.Append("Set Device ")
                    End If
                    sb.Append(vbCrLf & "</font>" & vbCrLf)
                    sb.Append("</td>")
                    For iTel As Int32 = 0 To rev_order.Count - 1
                        ' Rows after the first get an empty leading cell so their device cells
                        ' line up under the label row.
                        If iTel > 0 Then
                            sb.Append(Web_UI_Util.HTML_StartRow())
                            sb.Append(Web_UI_Util.HTML_StartCell())
                            sb.Append("</td>")
                        End If

                        sb.Append(Web_UI_Util.HTML_StartCell("set_devices"))

                        DA = Nothing
                        Try
                            DA = CType(rev_order.Item(iTel), clsDevAction)
                        Catch ex As Exception   '          Protect against legacy action.( event_action previous to this format: Integer.)
                            DA = Nothing
                        End Try

                        If Not DA Is Nothing Then
                            If DA.dvRef >= 1 Then
                                Try
                                    tempdev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                                Catch ex As Exception
                                    tempdev = Nothing
                                End Try
                                If tempdev Is Nothing Then
                                    sName = "(Device not found: Ref=" & DA.dvRef.ToString & ")"
                                    sb.Append(sName & vbCrLf)
                                Else
                                    sName = DeviceName(tempdev)
                                    sb.Append(sName & vbCrLf)
                                End If
                                sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                                sb.Append("to </font>" & vbCrLf)
                                sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & vbCrLf)
                                sb.Append(System.Web.HttpUtility.HtmlEncode(DA.ControlLabel) & vbCrLf)
                                sb.Append("</font>" & vbCrLf)
                                ' Same swatch as FormatUIBS: for example, ControlValue 255 gives
                                ' "0000FF", so the color is rgb(0,0,255).
                                If DA.ControlLabel = "Custom Color" Then
                                    Dim nColorValue As Integer = Convert.ToInt32(DA.ControlValue)
                                    Dim sHEX As String = nColorValue.ToString("X6")
                                    Dim nR As Integer = Convert.ToInt32(sHEX.Substring(0, 2), 16)
                                    Dim nG As String = Convert.ToInt32(sHEX.Substring(2, 2), 16)
                                    Dim nB As Integer = Convert.ToInt32(sHEX.Substring(4, 2), 16)
                                    sb.Append("<img style='width:16px; height:16px; background-color: rgb(" & nR.ToString & "," & nG.ToString & "," & nB.ToString & ");' src='/images/HomeSeer/ui/20-x-20_trans.png'>")
                                End If
                                ' Device strings are HTML-encoded before output; blank strings
                                ' produce no clause.
                                If Not StringIsNullOrEmpty(DA.dvString) Then

                                    sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                                    sb.Append(" and set the string to ")
                                    sb.Append(vbCrLf & "</font>" & vbCrLf)
                                    sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_String") & vbCrLf)
                                    sb.Append(System.Web.HttpUtility.HtmlEncode(DA.dvString))
                                    sb.Append(vbCrLf & "</font>" & vbCrLf)
                                End If
                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)

                            End If
                        End If

                    Next iTel
                    ' The delay row is added only for a positive delay and uses the same
                    ' FormatTimeSpan call as FormatUIBS.
                    If delay.TotalSeconds > 0 Then
                        sb.Append(Web_UI_Util.HTML_StartRow)
                        sb.Append(Web_UI_Util.HTML_StartCell("set_devices"))

                        sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                        sb.Append("after a delay of</font>" & vbCrLf)
                        sb.Append("</td>")
                        sb.Append(Web_UI_Util.HTML_StartCell("set_devices"))
                        sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & vbCrLf)
                        sb.Append(FormatTimeSpan(delay, True, True, True) & vbCrLf)
                        sb.Append("</font>" & vbCrLf)
                        sb.Append("</td>")
                        sb.Append("</tr>" & vbCrLf)

                    End If
                    sb.Append("</table>" & vbCrLf)
                Else
                    ' Shown when entries exist but none could be read as clsDevAction.
                    sb.Append("(No Devices Selected)")
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message)
            ' The error is both logged and appended, so the summary shows it inline.
            sb.Append("<br>" & vbCrLf & "Exception in (Action Name)/Format UI: " & ex.Message & "<br>" & vbCrLf)

        End Try

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a device dropdown listing every enumerated device that has controls and is not in
    ''' Exclude, sorted by name. The ID is "ActionDeviceList" &amp; sUnique &amp; "_xxx" &amp;
    ''' Count, plus "_dvRef" &amp; dvRef when dvRef is positive. Returns Nothing when sUnique is
    ''' empty, when no device item is added, or when dvRef_Required is set and dvRef is not among
    ''' the listed devices.
    ''' </summary>
    Public Function DeviceListFiltered(sUnique As String, Count As Int32, dvRef As Int32, dvRef_Required As Boolean, Exclude As List(Of Integer)) As clsJQuery.jqDropList
        If StringIsNullOrEmpty(sUnique) Then Return Nothing
        Dim DDL As clsJQuery.jqDropList = Nothing
        If dvRef > 0 Then
            DDL = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString & "_dvRef" & dvRef.ToString, "Events", True)
        Else
            DDL = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString, "Events", True)
        End If
        ' Fixed width so dropdowns of different lengths line up on the page.
        DDL.style = "width: 300px"

        Dim tempDev As DeviceClass = Nothing
        Dim dev_sort As New SortedList
        Dim denum As clsDeviceEnumeration = Nothing
        If devices Is Nothing Then devices = New Collections.Specialized.OrderedDictionary
        Dim controls As List(Of CAPI.CAPIControl)
        Dim bFoundSelected As Boolean = False

        Try
            ' A missing enumerator returns the dropdown with no items; callers check the item
            ' count before using it.
            denum = DV_Request(DeviceList_Request.Get_Enumerator)
            If denum Is Nothing Then
                Return DDL
            End If
            Do While Not denum.Finished
                tempDev = denum.GetNext
                If tempDev Is Nothing Then Continue Do
                ' Exclude is read without a null check; callers in BuildUI always pass a list.
                If Exclude.Contains(tempDev.HSRef) Then Continue Do
                controls = CAPICode.CAPIGetAllControls(tempDev, True)
                ' Devices without any control, by the True form of CAPIGetAllControls, are never
                ' offered.
                If controls Is Nothing OrElse controls.Count < 1 Then Continue Do
                If tempDev.HSRef = dvRef Then bFoundSelected = True
                ' The SortedList key is the name plus " " plus the ref, so same-named devices stay
                ' distinct. String order puts "Porch 12" before "Porch 7".
                dev_sort.Add(DeviceName(tempDev) & " " & tempDev.HSRef.ToString, tempDev)
            Loop

            If dev_sort Is Nothing Then
                Return DDL
            ElseIf dev_sort.Count < 1 Then
                Return DDL
            End If
            ' The first item is a selected blank "-1" when no stored device is chosen. Otherwise
            ' it is "(Remove this Device)" with value -2, which ProcessPostUI treats as removal.
            If Not bFoundSelected Then
                DDL.AddItem(" ", "-1", True)
            Else
                DDL.AddItem("(Remove this Device)", -2, False)
            End If
            ' The flag is recomputed during the listing pass, because dvRef_Required checks
            ' whether the selected device was actually added.
            bFoundSelected = False
            Dim oneFound As Boolean = False
            For iTel As Int32 = 0 To dev_sort.Count - 1
                tempDev = dev_sort.GetByIndex(iTel)
                If Not tempDev Is Nothing Then
                    ' The row's own device is always listed and selected, even though it is also
                    ' in devices.
                    If tempDev.HSRef = dvRef Then
                        bFoundSelected = True
                        DDL.AddItem(DeviceName(tempDev), tempDev.HSRef.ToString, True)
                        oneFound = True
                    Else
                        If Not devices Is Nothing Then
                            ' Devices already used in other rows of this action are left out of
                            ' this dropdown.
                            If Not devices.Contains("K" & tempDev.HSRef.ToString) Then
                                DDL.AddItem(DeviceName(tempDev), tempDev.HSRef.ToString, False)
                                oneFound = True
                            End If
                        End If
                    End If
                End If
            Next iTel
            ' A required selection that did not make it into the list returns Nothing, and BuildUI
            ' then explains that the device cannot take the command.
            If Not bFoundSelected And dvRef_Required Then
                Return Nothing
            End If

            ' A list holding only the placeholder item is not returned.
            If Not oneFound Then Return Nothing

            Return DDL
        Catch ex As Exception
            WriteMon("Error", "Exception generating a list of devices for the event action page: " & ex.Message)
            fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
            ' On error the dropdown built so far is returned, possibly with no items.
            Return DDL

        End Try
    End Function

    ''' <summary>
    ''' Builds a dropdown of the device's command labels, led by a selected blank item. The label
    ''' matching Control_Label, compared after trimming and ignoring case, is also marked selected;
    ''' for example, a stored "On " matches a control labelled "on". Returns the dropdown with no
    ''' items when the ref is not positive, the device is missing or it has no controls.
    ''' </summary>
    Public Function CommandListFiltered(sUnique As String, Count As Integer, dvRef As Integer, Control_Label As String) As clsJQuery.jqDropList
        If StringIsNullOrEmpty(sUnique) Then Return Nothing
        Dim DDL As clsJQuery.jqDropList = New clsJQuery.jqDropList("ActionCommandList" & sUnique & "_ccc" & Count.ToString & "_dvRef" & dvRef.ToString, "Events", True)

        ' Guarantees a non-null string for the Trim and ToLower comparison below.
        If StringIsNullOrEmpty(Control_Label) Then Control_Label = ""

        Dim tempDev As DeviceClass = Nothing
        Dim controls As List(Of CAPI.CAPIControl)
        Dim one_control As CAPI.CAPIControl = Nothing

        Try
            If dvRef > 0 Then
                tempDev = Nothing
                Try
                    tempDev = CType(DeviceListSync.Item("K" & dvRef.ToString), DeviceClass)
                Catch ex As Exception
                    tempDev = Nothing
                End Try
                If Not tempDev Is Nothing Then
                    ' The False form of CAPIGetAllControls is used here, while color detection in
                    ' BuildUI uses the True form.
                    controls = CAPICode.CAPIGetAllControls(tempDev, False)
                    If controls Is Nothing Then
                        Return DDL
                    ElseIf controls.Count < 1 Then
                        Return DDL
                    End If
                    DDL.AddItem(" ", " ", True)
                    For Each one_control In controls
                        If Not StringIsNullOrEmpty(one_control.Label) Then
                            If one_control.Label.Trim.ToLower = Control_Label.Trim.ToLower Then
                                ' The item value is the trimmed label, and ProcessPostUI stores
                                ' that posted value as ControlLabel.
                                DDL.AddItem(one_control.Label, one_control.Label.Trim, True)
                            Else
                                DDL.AddItem(one_control.Label, one_control.Label.Trim, False)
                            End If
                        End If
                    Next
                End If
            End If

            Return DDL
        Catch ex As Exception
            WriteMon("Error", "Exception generating a list of device commands (" & dvRef.ToString & ") for the event action page: " & ex.Message)
            fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
            Return DDL

        End Try
    End Function

    ''' <summary>
    ''' Lists what the stored entry for dvRef can do. A color-picker device yields a single
    ''' ControlAction with the stored color as "#RRGGBB"; any other device yields one ControlAction
    ''' per labelled control, carrying its status text. Returns an empty list when the ref is not
    ''' stored, the device is missing or an error occurs.
    ''' </summary>
    Public Function controlsbyref(ByVal dvRef As Integer) As List(Of ControlAction)
        Dim ret As New List(Of ControlAction)
        Dim tempDev As DeviceClass = Nothing
        Dim controls As List(Of CAPI.CAPIControl)
        Dim one_control As CAPI.CAPIControl = Nothing
        ' The OrderedDictionary key lookup returns Nothing for an absent key, so an unknown ref
        ' leads straight to the empty result.
        Dim DA As clsDevAction = CType(devices.Item("K" & dvRef.ToString), clsDevAction)
        If DA Is Nothing Then Return ret
        Try
            If dvRef > 0 Then
                tempDev = Nothing
                Try
                    tempDev = CType(DeviceListSync.Item("K" & dvRef.ToString), DeviceClass)
                Catch ex As Exception
                    tempDev = Nothing
                End Try
                If Not tempDev Is Nothing Then
                    'If no color chooser, see if there is a status control.
                    controls = CAPICode.CAPIGetAllControls(tempDev, True)
                    Dim bIsColorPicker As Boolean = False
                    If Not controls Is Nothing AndAlso controls.Count > 0 Then
                        one_control = controls(0)
                        If Not one_control Is Nothing Then
                            If one_control.ControlType = CAPIControlType.Color_Picker Then
                                ' A negative ControlValue, including the default -10000, falls
                                ' back to "#303030". Otherwise, for example, 65280 becomes
                                ' "#00FF00".
                                Dim sHexColor As String = "#303030"
                                If DA.ControlValue >= 0 Then
                                    Dim iColorValue As Integer = Convert.ToInt32(DA.ControlValue)
                                    sHexColor = "#" & iColorValue.ToString("X6")
                                End If

                                ' The label holds the hex color, while the value is the control's
                                ' own ControlValue rather than the stored color.
                                ret.Add(New ControlAction(sHexColor, CInt(one_control.ControlType), one_control.ControlValue))
                                bIsColorPicker = True
                            End If
                        End If

                    End If
                    If Not bIsColorPicker Then

                        ' Non-color devices are listed with the False form of CAPIGetAllControls,
                        ' matching CommandListFiltered.
                        controls = CAPICode.CAPIGetAllControls(tempDev, False)
                        If controls Is Nothing Then
                            Return ret
                        ElseIf controls.Count < 1 Then
                            Return ret
                        End If
                        Dim status_string = ""
                        For Each one_control In controls
                            If Not StringIsNullOrEmpty(one_control.Label) Then
                                ' Devices of Version 4 or later take the status label from their
                                ' converted modern feature. Older devices use their VSPairs text
                                ' and fall back to the control label when that text is empty.
                                If tempDev.Version >= 4 Then
                                    Dim df = Scheduler.Util.Devices.Converters.ToModernFeature(tempDev)
                                    status_string = df.StatusControls(one_control.ControlValue).GetLabelForValue(one_control.ControlValue, df.AdditionalStatusData.ToArray())
                                Else
                                    status_string = tempDev.VSPairs.GetStringControl(one_control.ControlValue, tempDev.HSScaleText, tempDev.HSAdditionalDisplayData)
                                    If status_string = "" Then
                                        ' try the label...
                                        status_string = one_control.Label
                                    End If
                                End If

                                ' One entry is added per control that has a label; unlabelled
                                ' controls are skipped.
                                ret.Add(New ControlAction(status_string, CInt(one_control.ControlType), one_control.ControlValue))
                            End If
                        Next
                    End If

                End If
            End If

            Return ret
        Catch ex As Exception
            WriteMon("Error", "Exception generating a list of device commands (" & dvRef.ToString & ") for the event action page: " & ex.Message)
            fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
            Return ret

        End Try

    End Function


    ''' <summary>
    ''' Replaces the entry at index with DVA, keyed by its ref, keeping its position. Entries that
    ''' are Nothing or have no real ref are ignored, and any exception, such as an index past the
    ''' end, is swallowed.
    ''' </summary>
    Friend Sub DVInsert(index As Integer, ByRef DVA As clsDevAction)
        Try
            If DVA Is Nothing Then Exit Sub
            If DVA.dvRef < 1 Then Exit Sub
            If devices Is Nothing Then devices = New Collections.Specialized.OrderedDictionary
            devices.RemoveAt(index)
            devices.Insert(index, "K" & DVA.dvRef.ToString, DVA)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends DVA unless it is Nothing, has a ref below 1, or its ref is already present, so the
    ''' first entry for a ref is kept.
    ''' </summary>
    Friend Sub DVAdd(ByRef DVA As clsDevAction)
        If DVA Is Nothing Then Exit Sub
        If DVA.dvRef < 1 Then Exit Sub

        If devices Is Nothing Then devices = New Collections.Specialized.OrderedDictionary
        If devices.Contains("K" & DVA.dvRef.ToString) Then Exit Sub

        devices.Add("K" & DVA.dvRef.ToString, DVA)

    End Sub

    ''' <summary>
    ''' Returns True whether or not the ref was present; False means the removal threw, for example
    ''' when devices is Nothing.
    ''' </summary>
    Friend Function DVRemove(dvref As Int32) As Boolean
        Try
            If devices.Contains("K" & dvref.ToString) Then devices.Remove("K" & dvref.ToString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same "K" &amp; ref key format as every other accessor of devices.
    ''' </summary>
    Friend Function DVRefsContain(dvref As Int32) As Boolean
        Return devices.Contains("K" & dvref.ToString)
    End Function

    ''' <summary>
    ''' Returns the entries in stored order as a new array, leaving out Nothing values. The array
    ''' holds the same clsDevAction objects that devices holds.
    ''' </summary>
    Public Function DVGetAll() As clsDevAction()
        Dim temp As New List(Of clsDevAction)
        If devices Is Nothing Then Return temp.ToArray
        If devices.Count < 1 Then Return temp.ToArray

        Dim DA As clsDevAction = Nothing

        For iTel As Int32 = 0 To devices.Count - 1
            DA = CType(devices.Item(iTel), clsDevAction)
            If Not DA Is Nothing Then temp.Add(DA)
        Next iTel

        Return temp.ToArray

    End Function
    ''' <summary>
    ''' Runs the action for the event named by evRef. It returns False when that event cannot be
    ''' found or an error occurs, and True otherwise, including when there are no devices. A delay
    ''' of 3000 ms or more creates and saves a one-shot follow-up event instead of controlling
    ''' anything now.
    ''' </summary>
    Public Function Handle(ByRef voice_command As String, ByVal Phone_Line As Integer, ByRef host As String) As Boolean
        Dim EvAct_new As EvACT_DEVICE = Nothing
        Dim dev As DeviceClass = Nothing
        Dim csEvent As EventClass = Nothing
        Dim h As DateTime
        Dim eventTime As EvTrig_TIME
        Dim DA As clsDevAction = Nothing
        Dim bControlColor As Boolean = False
        Try
            csEvent = EventManager.GetEvent(evRef)
        Catch ex As Exception
            csEvent = Nothing
        End Try
        If csEvent Is Nothing Then
            Return False
        ElseIf devices Is Nothing Then
            Return True
        ElseIf devices.Count < 1 Then
            Return True
        End If
        Try

            ' TotalMilliseconds above 2999 means a 3.0 s delay is scheduled, while 2.5 s is waited
            ' out inline by the else branch.
            If delay.TotalMilliseconds > 2999 Then
                Dim EvNew As New EventClass
                ' The new action keeps the default zero delay, so when the follow-up event fires,
                ' its Handle takes the immediate branch.
                EvAct_new = New EvACT_DEVICE

                EvNew.evRef = EventManager.GenEvRef()

                If EvNew.Actions Is Nothing Then EvNew.Actions = New clsActionsInEvent(EvNew.evRef)
                'Create the trigger
                eventTime = New EvTrig_TIME
                eventTime.TriggerSubType = 1

                ' The fire time is the current time plus the delay. For example, 23:00 plus 2
                ' hours gives 01:00 on the next date, which triggers the extra date condition
                ' below.
                h = Now.Add(delay)
                eventTime.ev_time = h
                Dim bTrigger As Boolean = eventTime.TriggerConfigured
                ' The follow-up event is marked to be deleted after it triggers. It also inherits
                ' the no-log flag from this event, so logging suppression carries over to the
                ' delayed controls.
                EvNew.Misc_Set(evMISC.DEL_AFTER_TRIG)
                If csEvent.MiscCheck(evMISC.EVNO_LOG) Then EvNew.Misc_Set(evMISC.EVNO_LOG)

                EvNew.Misc_Set(evMISC.DELAYED_ACTION)
                If gCatchingUp Then EvNew.Misc_Set(evMISC.INCLUDE_PF)

                ' Only entries whose device currently exists are copied, and DVAdd also skips refs
                ' below 1 and duplicates. The same clsDevAction objects are added, so the two
                ' actions share these entries.
                For iTel As Int32 = 0 To devices.Count - 1
                    DA = Nothing
                    Try
                        DA = CType(devices.Item(iTel), clsDevAction)

                    Catch ex As Exception   '          Protect against legacy action.( event_action previous to this format: Integer.)
                        DA = Nothing
                    End Try

                    If Not DA Is Nothing Then
                        dev = Nothing
                        Try
                            dev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            dev = Nothing
                        End Try
                        If Not dev Is Nothing Then
                            EvAct_new.DVAdd(DA)
                        End If
                    End If
                Next iTel
                ' Pointing the new action at EvNew lets its Handle find its owning event when it
                ' runs.
                EvAct_new.evRef = EvNew.evRef
                EvAct_new.Action_Order = 0
                EvNew.Triggers.Add(eventTime, 0)

                ' When the fire time falls on a different calendar date, a single-date condition
                ' trigger is added so the time trigger does not match on today's date.
                If h.Date <> Now.Date Then
                    Dim DayTrigger As EvTrig_DATE_DAY = EventManager.CreateTrigger(TRIGGER_TYPE.TYPE_DATE_DAY)
                    With DayTrigger
                        .TriggerSubType = 1
                        .Condition = True
                        .AddSingleDate(h.Date)
                    End With

                    EvNew.Triggers.Add(DayTrigger, 1)
                End If
                EvNew.Actions.Add(EvAct_new)

                Dim EvGroup As EventGroup = Nothing
                Try
                    ' Follow-up events are filed under the "Delayed Actions" group, which is
                    ' created when missing. Lookup and creation errors are swallowed.
                    EvGroup = EventManager.GetEvGroup("Delayed Actions")
                Catch
                    EvGroup = Nothing
                End Try
                If EvGroup Is Nothing Then
                    ' create the new group
                    EvGroup = New EventGroup
                    EvGroup.Group = "Delayed Actions"
                    Try
                        EventManager.AddGroup(EvGroup)
                    Catch

                    End Try
                End If
                If Not EvGroup Is Nothing Then EvNew.SetEvGroup = EvGroup.Ref
                If Not EventManager Is Nothing Then
                    EventManager.EvGroupChangeCheck(EvNew, "")
                End If
                ' The follow-up event is named after dev, which holds the device looked up last in
                ' the loop above, or after this event when that device was not found.
                EvNew.Name = EventManager.MakeNameUnique(If(dev IsNot Nothing, dev.HSName, csEvent.Name) & " (Delayed Action)")

                'Add the event to the list
                EventManager.AddEvent(EvNew)
                ' The new event is added to EventManager and then saved, so it exists and is
                ' stored before its trigger time.
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEvents, EvNew, 0)
            Else
                ' Delays from 1 to 2999 ms block the calling thread here before any device is
                ' controlled.
                If delay.TotalMilliseconds > 0 Then waitms(delay.TotalMilliseconds)
                ' Controls are collected for every device and sent in one ControlDevice call;
                ' string changes are applied afterwards in a separate pass.
                Dim controls_for_control As New List(Of CAPI.CAPIControl)
                Dim dvsForStringSet As New List(Of clsDevAction)
                If devices Is Nothing Then Return True
                If devices.Count < 1 Then Return True

                For iTel As Int32 = 0 To devices.Count - 1
                    DA = Nothing
                    Try
                        DA = CType(devices.Item(iTel), clsDevAction)

                    Catch ex As Exception   '          Protect against legacy action.( event_action previous to this format: Integer.)
                        DA = Nothing
                    End Try

                    If Not DA Is Nothing Then
                        dev = Nothing
                        Try
                            dev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            dev = Nothing
                        End Try
                        If Not dev Is Nothing Then
                            Dim controls As List(Of CAPI.CAPIControl) = Nothing
                            ' When the first control of the True list is a color picker, that list
                            ' is kept. Otherwise the False list is fetched and used. An empty or
                            ' Nothing first list is kept as it is and produces no control.
                            controls = CAPICode.CAPIGetAllControls(dev, True)
                            Dim bColorChooser = False
                            bControlColor = False
                            If controls IsNot Nothing AndAlso controls.Count > 0 Then
                                If controls(0).ControlType = CAPIControlType.Color_Picker Then
                                    bColorChooser = True
                                Else
                                    controls = CAPICode.CAPIGetAllControls(dev, False)
                                End If
                            End If

                            If Not controls Is Nothing AndAlso controls.Count > 0 Then
                                ' The stored value is matched only when ControlValue is above
                                ' -10000, which ProcessPostUI sets only for colors, and
                                ' LegacyCheck still holds its default -5. Otherwise the match is
                                ' made by label.
                                If DA.ControlValue > -10000 And DA.LegacyCheck = -5 Then

                                    ' Now there is also a control value. Try to use the control value for the control.

                                    For Each one_control As CAPI.CAPIControl In controls
                                        ' For a color device, the first control is taken and the
                                        ' loop exits. When that control is the picker, its
                                        ' ControlString is set to the stored color as six hex
                                        ' digits, so 255 becomes "0000FF".
                                        If bColorChooser Then
                                            If one_control.ControlType = CAPIControlType.Color_Picker Then
                                                Dim iHexColor As Integer = Convert.ToInt32(DA.ControlValue)
                                                one_control.ControlString = iHexColor.ToString("X6")
                                            End If
                                            controls_for_control.Add(one_control)
                                            bControlColor = True
                                            Exit For

                                        End If
                                    Next
                                    ' For a non-color device, the first control whose ControlValue
                                    ' equals the stored value is used.
                                    If Not bControlColor Then
                                        For Each one_control As CAPI.CAPIControl In controls
                                            If one_control.ControlValue = DA.ControlValue Then
                                                controls_for_control.Add(one_control)
                                                bControlColor = True
                                                Exit For

                                            End If
                                        Next
                                    End If
                                Else
                                    ' Label matching takes the first control whose status label
                                    ' equals the trimmed ControlLabel, ignoring case. Version 4
                                    ' devices use the modern feature's label for the value; others
                                    ' use the trimmed control label. When nothing matches, the
                                    ' device is not controlled, but its string may still be set.
                                    For Each one_control As CAPI.CAPIControl In controls
                                        If one_control Is Nothing Then Continue For
                                        If String.IsNullOrEmpty(one_control.Label) OrElse String.IsNullOrEmpty(one_control.Label.Trim) Then Continue For
                                        Dim status_string As String = ""
                                        If dev.Version >= 4.0 Then
                                            Dim df = Scheduler.Util.Devices.Converters.ToModernFeature(dev)
                                            status_string = df.StatusControls(one_control.ControlValue).GetLabelForValue(one_control.ControlValue, df.AdditionalStatusData.ToArray())
                                        Else
                                            status_string = one_control.Label.Trim
                                        End If
                                        If status_string.ToLower = DA.ControlLabel.Trim.ToLower Then
                                            controls_for_control.Add(one_control)
                                            Exit For
                                        End If
                                    Next
                                End If

                            End If

                            ' String changes are queued whether or not a control matched.
                            If Not StringIsNullOrEmpty(DA.dvString) Then
                                dvsForStringSet.Add(DA)
                            End If
                        End If
                    End If
                Next
                Try
                    ' The logging argument is False when the event carries EVNO_LOG. In the error
                    ' message, dev refers to whichever device the loop looked up last.
                    If Not controls_for_control Is Nothing AndAlso controls_for_control.Count > 0 Then Exec.ControlDevice(CObj(controls_for_control), CBool(IIf(csEvent.MiscCheck(evMISC.EVNO_LOG), False, True)))
                Catch ex As Exception
                    WriteMon("Error", "Exception controlling device " & DeviceName(dev) & " from device action in event " & EventName(csEvent) & " (ControlDevice). Exception=" & ex.Message)
                End Try


                If Not dvsForStringSet Is Nothing AndAlso dvsForStringSet.Count > 0 Then
                    For Each DA In dvsForStringSet
                        If DA Is Nothing Then Continue For
                        dev = Nothing
                        Try
                            dev = CType(DeviceListSync.Item("K" & DA.dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            dev = Nothing
                        End Try
                        If Not dev Is Nothing Then
                            ' "clear" in any case, with surrounding spaces trimmed, empties the
                            ' device string, as the BuildUI hint describes. Any other text is
                            ' written as stored.
                            If DA.dvString.Trim.ToUpper = "CLEAR" Then
                                SetDevString(dev, "", True)
                            Else
                                SetDevString(dev, DA.dvString, True)
                            End If

                        End If
                    Next
                End If
            End If
            ' Scheduling or running the controls both report success here; errors from
            ' ControlDevice are logged above and do not change the result.
            Return True
        Catch ex As Exception
            ' Exceptions outside the ControlDevice call end the run, are logged with the event
            ' name, and return False.
            WriteMon("Error", "Event " & csEvent.Name & " action to control a device failed: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Result item of controlsbyref: a display label (a "#RRGGBB" color or a status text), the
    ''' control type cast to an integer, and the control's value.
    ''' </summary>
    Public Class ControlAction
        Public label As String = ""
        Public value As Double
        Public control_type As Integer
        Public Sub New(s_control_string As String, i_control_type As Integer, d_control_value As Double)
            label = s_control_string
            control_type = i_control_type
            value = d_control_value
        End Sub
    End Class

    ''' <summary>
    ''' Settings for one device in this action: the device ref, the command label, an optional
    ''' numeric control value (used for colors) and an optional device string. It is Serializable so
    ''' it is stored inside the devices dictionary of the action.
    ''' </summary>
    <Serializable()>
    Public Class clsDevAction
        ''' <summary>
        ''' -1 means no device chosen; every check in the action treats a ref below 1 as unset.
        ''' </summary>
        Public dvRef As Integer = -1
        Dim mvarString As String = ""
        ''' <summary>
        ''' Handle takes its value-matching path only while this still equals -5.
        ''' </summary>
        Public LegacyCheck As Double = -5.0R
        Dim mvarCLabel As String = ""
        ''' <summary>
        ''' -10000 means "no stored value". Handle requires a value strictly above it, and BuildUI
        ''' and controlsbyref treat any negative value as no color.
        ''' </summary>
        Dim mvarCValue As Double = -10000.0R

        ''' <summary>
        ''' DefaultValue with IgnoreAndPopulate makes Json.NET omit an empty string and restore ""
        ''' when the property is absent.
        ''' </summary>
        <System.ComponentModel.DefaultValue("")>
        <JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property dvString As String
            Get
                ' Whitespace-only text reads back as "", so blank strings never produce a "set the
                ' string" clause or a string change in Handle.
                If String.IsNullOrEmpty(mvarString) Then Return ""
                If String.IsNullOrEmpty(mvarString.Trim) Then Return ""
                Return mvarString
            End Get
            Set(value As String)
                ' Nothing, "" and whitespace are all stored as "". Other text is kept untrimmed,
                ' so " hi " is stored as it is, and Handle trims only for its 'clear' test.
                If String.IsNullOrEmpty(value) Then
                    mvarString = ""
                    Exit Property
                End If
                If String.IsNullOrEmpty(value.Trim) Then
                    mvarString = ""
                    Exit Property
                End If
                mvarString = value

            End Set
        End Property

        ''' <summary>
        ''' Specifies the label for a command control which can be used to look up the actual control value at run time.
        ''' The control value can change depending on model number or other features.
        ''' </summary>
        ''' <value>DDL label of device control for this action (if applicable)</value>
        Public Property ControlLabel As String
            Get
                ' Never returns Nothing, which ActionConfigured and Handle's case-insensitive
                ' label match depend on.
                If String.IsNullOrEmpty(mvarCLabel) Then Return ""
                If String.IsNullOrEmpty(mvarCLabel.Trim) Then Return ""
                Return mvarCLabel
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    mvarCLabel = ""
                    Exit Property
                End If
                If String.IsNullOrEmpty(value.Trim) Then
                    mvarCLabel = ""
                    Exit Property
                End If
                ' The label is stored untrimmed; comparisons in CommandListFiltered and Handle
                ' trim both sides.
                mvarCLabel = value

            End Set
        End Property


        ''' <summary>
        ''' No range check is applied. The -10000 default and negative values act as "unset" for the
        ''' readers described at mvarCValue.
        ''' </summary>
        Public Property ControlValue As Double
            Get
                ControlValue = mvarCValue
            End Get
            Set(ByVal Value As Double)
                mvarCValue = Value
            End Set
        End Property

    End Class

End Class

End Namespace
