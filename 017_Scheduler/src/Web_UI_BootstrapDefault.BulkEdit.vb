' Handles form posts from the bulk device-edit page. It keeps a selection of device refs in
' checkedDevices and bulk_all_checked, and these carry over between posts. Checkbox actions only
' change that selection. Bulk actions read it and apply one operation to every selected device:
' copy, delete, category or user-access changes, toggling bits in each device's Misc flags, or
' changing a location. Before any bulk action runs, the posted fields go to SaveCheckedDevices,
' and nothing happens if the selection is then empty. Most modifying cases log through WriteMon,
' save with DoDBConfigItem and raise SetConfigChangeEvent, and a REFRESH page command is queued at
' the end.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports Scheduler.clsQueue
Imports Scheduler.Enums
Imports Scheduler.JsonVB13
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.PageBuilderAndMenu.clsPageBuilder
Imports Scheduler.Global_UtilsHS4
Imports Scheduler.Global_UtilsHS4.functions
Imports Scheduler.AlvoTra.Database_Utils


Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder


#Region "Bulk Edit page"


#Region "BulkEditPost"
    ''' <summary>
    ''' parts holds the posted form fields: "action" chooses the operation and "id" names the
    ''' clicked checkbox. The selection lives outside this method, so checkbox posts build it up
    ''' step by step and a later bulk post acts on whatever it holds.
    ''' </summary>
    Private Sub BulkEditPost(ByVal state As StateObject, ByVal parts As NameValueCollection)
        Dim currentPage As String = parts("action")
        Dim dv As DeviceClass
        Dim sess As Integer
        Try
            ' If the session cookie is missing or not numeric, the exception is swallowed and sess
            ' stays 0, so check_all then reads the device list of session 0.
            sess = Convert.ToInt32(gWebServer.GetCookieByName(state, "session"))
        Catch ex As Exception
        End Try
        If parts("action") IsNot Nothing Then
            Select Case currentPage
                ' check_all replaces the selection with the devices this session is currently
                ' displaying, not every device in the system. It returns before the REFRESH
                ' command is queued.
                Case "check_all"
                    checkedDevices.Clear()
                    For Each d As device In SessionsList(sess).Devices    'get the list of displayed devices

                        checkedDevices.Add(d.primary_ref.ToString)
                    Next
                    Return
                ' clear_all empties the selection and returns without a refresh. bulk_all_checked
                ' is left as it was.
                Case "clear_all"
                    checkedDevices.Clear()
                    Return
            End Select

            ' Single checkbox clicks skip this step. Every other action first passes the posted
            ' fields to SaveCheckedDevices, and if the selection is empty afterwards the handler
            ' returns with no change and no refresh.
            If Not ((currentPage = "check_one") Or (currentPage = "uncheck_one")) Then
                SaveCheckedDevices(parts)
                If checkedDevices.Count = 0 Then     ' returns here
                    Return
                End If
            End If

            ' Second dispatch: either edits the selection for one checkbox or runs the chosen bulk
            ' operation over checkedDevices.
            Select Case currentPage
            Case "uncheck_one"
                Try
                    ' A post without an id changes nothing, though the refresh below is still
                    ' queued.
                    If parts("id") IsNot Nothing Then
                        If parts("id") = "chk_all" Then 'clicked on check all checkbox at top, and it became unchecked
                            checkedDevices.Clear()
                            bulk_all_checked = False
                        Else
                            ' Substring(4) drops the first four characters of the checkbox id, so
                            ' an id such as chk_57 gives device ref 57. A non-numeric remainder
                            ' throws and is swallowed by the surrounding Try.
                            dv = GetDeviceByRef(Convert.ToInt32(parts("id").Substring(4)))
                            If (dv IsNot Nothing) Then
                                ' Unchecking a root also unchecks every device associated with it,
                                ' so a parent and its children leave the selection together. A
                                ' child or standalone device removes only itself.
                                If (dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root) Then
                                    checkedDevices.Remove(dv.HSRef)
                                    If (dv.HSAssociatedDevices IsNot Nothing) AndAlso (dv.HSAssociatedDevices.Count > 0) Then
                                        For Each i As Integer In dv.HSAssociatedDevices
                                            checkedDevices.Remove(i)
                                        Next
                                    End If
                                Else
                                    checkedDevices.Remove(dv.HSRef)
                                End If
                            End If
                            If bulk_all_checked = True Then
                                    bulk_all_checked = False  'now at least one device is deselected, so not all of them are anymore.. we need to set this to false so that the responsehandler does not set it back to checked in pagebuilder
                                End If
                        End If
                    End If
                Catch ex As Exception
                End Try

            Case "check_one"
                    Try
                        If parts("id") IsNot Nothing Then
                            ' The checkbox at the top selects every device in DeviceListSync,
                            ' including those not displayed. That is why bulk_all_checked becomes
                            ' True here, while any single click sets it back to False.
                            If parts("id") = "chk_all" Then 'clicked on check all checkbox at top, and it became checked
                                checkedDevices.Clear()
                                bulk_all_checked = True
                                Dim lock_dict As IDictionaryEnumerator = DeviceListSync.GetEnumerator
                                Do While lock_dict.MoveNext()
                                    Dim entry As DictionaryEntry = lock_dict.Current
                                    dv = entry.Value
                                    If (dv Is Nothing = False) Then
                                        Try
                                            ' Each add has its own Try, so one failing entry is
                                            ' skipped and the rest of the list is still added.
                                            checkedDevices.Add(dv.HSRef)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Loop
                            Else
                                ' Uses the same id parsing as uncheck_one, for example chk_57
                                ' gives ref 57.
                                dv = GetDeviceByRef(Convert.ToInt32(parts("id").Substring(4)))
                                If (dv IsNot Nothing) Then
                                    bulk_all_checked = False  'not all of the devices are displayed, so they can not all be checked
                                    ' Checking a root selects the root and all of its associated
                                    ' children. Any other device selects only itself.
                                    If (dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root) Then
                                        checkedDevices.Add(dv.HSRef)
                                        If (dv.HSAssociatedDevices IsNot Nothing) AndAlso (dv.HSAssociatedDevices.Count > 0) Then
                                            For Each i As Integer In dv.HSAssociatedDevices
                                                checkedDevices.Add(i)
                                            Next
                                        End If
                                    Else
                                        checkedDevices.Add(dv.HSRef)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                ' Copies each selected root or standalone device. A root brings along those of its
                ' children that are also selected. A selected child whose root is not selected is
                ' copied as an extra child of the original root.
                Case "bulk_copy"
                    Try
                        For Each dvstring As String In checkedDevices
                            If dvstring IsNot Nothing Then
                                dv = GetDeviceByRef((Convert.ToInt32(dvstring)))
                                If (dv IsNot Nothing) Then
                                    If (dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root) Or (dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Standalone) Then
                                        Dim ref As Integer
                                        ' Logs one monitor line for each source device before its
                                        ' copy is built.
                                        WriteMon("MultiDevice Copy", "Source: " + DeviceName(dv, False) + ", Destination location: Copy", "", 0, "HomeSeer", 0, True)
                                        Dim src_dv As New DeviceClass
                                        ' CopyDeviceClass fills src_dv from dv. The copy then gets
                                        ' a fresh ref from GenDevRef and has " Copy" added to both
                                        ' locations and the name, so a device Lamp in Kitchen
                                        ' becomes Lamp Copy in Kitchen Copy. The interface is
                                        ' blanked and the associations are cleared so the copy
                                        ' does not claim the original's children.
                                        CopyDeviceClass(src_dv, dv) 'get object
                                        src_dv.HSRef = GenDevRef()
                                        src_dv.HSLocation += " Copy"
                                        src_dv.HSLocation2 += " Copy"
                                        src_dv.HSName += " Copy"
                                        src_dv.HSInterface() = ""
                                        src_dv.HSAssociatedDevice_ClearAll()
                                        ' The copy is added to the device list and saved before
                                        ' the change event is raised, so listeners of the event
                                        ' can already find it.
                                        DV_Request(DeviceList_Request.Add_Device, src_dv)
                                        DoDBConfigItem(DBDoWhat.SaveDevice, src_dv, 0)
                                        SetConfigChangeEvent(ConfigChangeType.change_device, 0, src_dv.HSRef, Delete_Add_Change.Add, "Device Added")
                                        If src_dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root = True Then
                                            ' Only children that are themselves in checkedDevices
                                            ' are copied. Unselected children of a copied root are
                                            ' not carried over.
                                            For Each ref In dv.HSAssociatedDevices
                                                If checkedDevices.Contains(ref) Then
                                                    Dim src_dv2 As New DeviceClass
                                                    Dim root_dv As DeviceClass = GetDeviceByRef(ref)
                                                    If (root_dv IsNot Nothing) Then

                                                        CopyDeviceClass(src_dv2, root_dv) 'get object
                                                        src_dv2.HSRef = GenDevRef()
                                                        src_dv2.HSLocation += " Copy"
                                                        src_dv2.HSLocation2 += " Copy"
                                                        src_dv2.HSName += " Copy"
                                                        src_dv2.HSInterface() = ""
                                                        ' Each child copy is forced to Child and linked in
                                                        ' both directions. The new child lists the new root,
                                                        ' and the new root lists the new child.
                                                        src_dv2.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child
                                                        src_dv2.HSAssociatedDevice_ClearAll()
                                                        src_dv2.HSAssociatedDevice_Add(src_dv.HSRef)
                                                        src_dv.HSAssociatedDevice_Add(src_dv2.HSRef)
                                                        DV_Request(DeviceList_Request.Add_Device, src_dv2)
                                                        DoDBConfigItem(DBDoWhat.SaveDevice, src_dv2, 0)
                                                        SetConfigChangeEvent(ConfigChangeType.change_device, 0, src_dv2.HSRef, Delete_Add_Change.Add, "Device Added")
                                                    End If
                                                End If
                                            Next
                                            ' The new root is saved a second time because children
                                            ' were linked to it after its first save. Without
                                            ' this, the stored root record would not list the new
                                            ' children.
                                            DoDBConfigItem(DBDoWhat.SaveDevice, src_dv, 0)
                                        End If
                                    ElseIf dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child = True Then
                                        ' A child is skipped only if it has exactly one
                                        ' association and that root is also selected, because the
                                        ' root's copy already covers it. A child with several
                                        ' associations is always copied here.
                                        If (dv.HSAssociatedDevices IsNot Nothing) AndAlso (dv.HSAssociatedDevices.Count = 1) Then
                                            If checkedDevices.Contains(dv.HSAssociatedDevices(0)) = True Then 'associated root device is selected, so don't copy (it will be copied when copy is done for root device)
                                                Continue For
                                            End If
                                        End If

                                        WriteMon("MultiDevice Copy", "Source: " + DeviceName(dv, False) + ", Destination location: Copy", "", 0, "HomeSeer", 0, True)
                                        Dim src_dv2 As New DeviceClass
                                        ' For a lone child, only the name gets " Copy". The
                                        ' locations stay the same, and the copied association list
                                        ' is kept, so HSAssociatedDevices(0) still points at the
                                        ' original root.
                                        CopyDeviceClass(src_dv2, dv) 'get object
                                        src_dv2.HSRef = GenDevRef()
                                        src_dv2.HSName += " Copy"
                                        src_dv2.HSInterface() = ""
                                        Dim root_dv As DeviceClass = GetDeviceByRef(src_dv2.HSAssociatedDevices(0))
                                        If root_dv IsNot Nothing Then
                                            ' The new child is placed after the root's existing
                                            ' children. A root that has 3 children gives the copy
                                            ' display index 4, and the copy is then appended to
                                            ' the root's list.
                                            src_dv2.DisplayIndex = root_dv.HSAssociatedDevices.Count + 1
                                            root_dv.HSAssociatedDevice_Add(src_dv2.HSRef)
                                        End If
                                            ' The copy is added and saved even if the root lookup
                                            ' failed. In that case it just has no display index
                                            ' and is not added to the root's list.
                                            DV_Request(DeviceList_Request.Add_Device, src_dv2)
                                            DoDBConfigItem(DBDoWhat.SaveDevice, src_dv2, 0)
                                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, src_dv2.HSRef, Delete_Add_Change.Add, "Device Added")
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ' The Try wraps the whole loop, so an exception ends the copy. Devices
                        ' after the failing one are not copied, and only the message goes to the
                        ' console.
                        Console.WriteLine("Error copying device: " + ex.Message)
                    End Try

                    Exit Select


                Case "bulk_add_category"
                    Try
                        ' Collects category names from posted checkbox fields. A key starting with
                        ' bulk_category_ whose value is "on" gives the rest of the key, so
                        ' bulk_category_Lights=on adds "Lights".
                        Dim foundkeys As New ArrayList
                        Dim categories_to_add As New List(Of String)
                        Dim i As Int32
                        For i = 0 To parts.Count - 1 'go through all selected drop down box settings
                            Dim strKey As String = parts.GetKey(i)
                            If strKey Is Nothing Then
                                Continue For
                            End If

                            Dim strValue As String = parts(strKey).Trim
                            If strKey.StartsWith("bulk_category_") And strValue.ToLower = "on" Then
                                categories_to_add.Add(strKey.Substring(14))
                            End If
                        Next

                        If categories_to_add.Count > 0 Then
                            For Each dvstring As String In checkedDevices
                                ' DeviceListSync is keyed by "K" plus the ref, so ref 57 is looked
                                ' up as "K57". Refs with no entry are skipped.
                                dv = DeviceListSync.Item("K" & dvstring)
                                If dv IsNot Nothing Then
                                    For Each tmpstr As String In categories_to_add
                                        ' An empty name, from a key that is exactly the prefix, is
                                        ' not applied.
                                        If tmpstr <> "" Then
                                            gCategories.AddCategoryToDevice(dv.HSRef, tmpstr)
                                        End If
                                    Next
                                End If
                            Next
                        End If

                    Catch ex As Exception
                    End Try

                    Exit Select

                ' Same scan with the 21-character prefix bulk_category_remove_, so
                ' bulk_category_remove_Lights=on selects "Lights" for removal from every selected
                ' device.
                Case "bulk_remove_category"
                    Try
                        Dim foundkeys As New ArrayList
                        Dim categories_to_remove As New List(Of String)
                        Dim i As Int32
                        For i = 0 To parts.Count - 1 'go through all selected drop down box settings
                            Dim strKey As String = parts.GetKey(i)
                            If strKey Is Nothing Then
                                Continue For
                            End If

                            Dim strValue As String = parts(strKey).Trim
                            If strKey.StartsWith("bulk_category_remove_") And strValue.ToLower = "on" Then
                                categories_to_remove.Add(strKey.Substring(21))
                            End If
                        Next

                        If categories_to_remove.Count > 0 Then
                            For Each dvstring As String In checkedDevices
                                dv = DeviceListSync.Item("K" & dvstring)
                                If dv IsNot Nothing Then
                                    For Each tmpstr As String In categories_to_remove
                                        If tmpstr <> "" Then
                                            gCategories.AddCategoryToDevice(dv.HSRef, tmpstr)
                                            gCategories.RemoveCategoryFromDevice(dv.HSRef, tmpstr)
                                        End If
                                    Next
                                End If
                            Next
                        End If

                    Catch ex As Exception
                    End Try

                ' Builds a pipe-delimited user list from the posted user_ keys and writes it to
                ' every selected device.
                Case "bulk_set_user_access"
                    If (checkedDevices.Count = 0) Then
                        pageCommands.Add("popwarningmessage", "No devices selected!")
                        Exit Sub
                    End If

                    Try
                        Dim foundkeys As New ArrayList
                        Dim user_access As String = ""

                        Dim i As Int32
                        For i = 0 To parts.Count - 1 'go through all selected drop down box settings
                            Dim strKey As String = parts.GetKey(i)
                            If strKey Is Nothing Then
                                Continue For
                            End If

                            Dim strValue As String = parts(strKey).Trim

                            ' The user_ prefix is stripped, so user_admin contributes "admin".
                            If (strKey.StartsWith("user_")) Then
                                'user_domain_username
                                foundkeys.Add(strKey.Substring(5))
                            End If

                            ' Once "Any" appears, the list is reset to "Any" alone. The check runs
                            ' after every key, so later users are dropped again. For example,
                            ' user_admin, user_Any and user_guest end as just "Any".
                            If foundkeys.Contains("Any") Then ' if any is in user string, then just make it any and don't set other keys
                                foundkeys.Clear()
                                foundkeys.Add("Any")
                            End If

                        Next

                        ' Without Any, user_admin and user_guest join to "admin|guest". The result
                        ' replaces each device's existing access string instead of merging with
                        ' it, and if no user keys were posted, no device is changed.
                        user_access = String.Join("|", foundkeys.ToArray) 'finished building pipe delimited list of user access rights to apply
                        If user_access <> "" Then
                            For Each dvstring As String In checkedDevices
                                dv = DeviceListSync.Item("K" & dvstring)
                                If dv IsNot Nothing Then
                                    dv.HSUserAccess = user_access
                                    DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                                    SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device User Access Changed")
                                End If
                            Next
                        End If

                    Catch ex As Exception
                    End Try

                ' Deletes each selected device through hsiface. A root has all of its associated
                ' children deleted before the root itself.
                Case "bulk_delete"
                    Try
                        Dim i As Integer = 0
                        Dim isVoice As Boolean = False

                        For Each devstr As String In checkedDevices
                            If devstr Is Nothing Then
                                Continue For
                            End If
                            dv = DeviceListSync.Item("K" & devstr)

                            If dv IsNot Nothing Then
                                ' Records whether any deleted device had bit 512 set, the bit the
                                ' voice cases test, so voice commands can be rebuilt once the loop
                                ' ends.
                                If (dv.Misc And 512UI) = 512UI Then isVoice = True

                                If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                    For Each ref As Integer In dv.HSAssociatedDevices
                                        hsiface.DeleteDevice(Convert.ToInt32(ref))

                                    Next
                                End If
                                hsiface.DeleteDevice(dv.HSRef)
                                i = i + 1
                            End If
                        Next

                        ' The voice command rebuild runs once for the whole batch, not once per
                        ' device.
                        If isVoice Then gSpeech.CreateVoiceCommands()

                    Catch ex As Exception
                    End Try

                    Exit Select

                ' Only devices with bit 512 clear are changed. Devices that already have it are
                ' neither logged nor saved.
                Case "bulk_enable_voice"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing Then
                            If (dv.Misc And 512UI) = 0 Then
                                WriteMon("MultiDevice Enable Local Voice Control", "Device: " + DeviceName(dv, False) + " is enabled.", "", 0, "HomeSeer", 0, True)
                                dv.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                                DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                                SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Local Voice Enabled")
                            End If
                        End If
                    Next

                    Exit Select

                ' Applies to every selected device without checking its current flags. It sets
                ' this case's discovery bit and AUTO_VOICE_COMMAND together, as the existing
                ' comment requires.
                Case "bulk_enable_amazon_access"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing Then
                            WriteMon("MultiDevice Enable Amazon Alexa Discovery", "Device: " + DeviceName(dv, False) + " is enabled.", "", 0, "HomeSeer", 0, True)
                            dv.MISC_Set(Nothing, CType(8388608, HomeSeerAPI.Enums.dvMISC))
                            dv.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND) 'must also enable voice control
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Amazon Alexa Discovery Enabled")
                        End If
                    Next

                    Exit Select

                ' Clears only the discovery bit this case's enable counterpart sets. Local voice
                ' control is left as it is.
                Case "bulk_disable_amazon_access"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing Then
                            WriteMon("MultiDevice Disable Amazon Alexa Discovery", "Device: " + DeviceName(dv, False) + " is disabled.", "", 0, "HomeSeer", 0, True)
                            dv.MISC_Clear(Nothing, CType(8388608, HomeSeerAPI.Enums.dvMISC))
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Amazon Alexa Discovery Disabled")
                        End If
                    Next

                    Exit Select

                ' Like the Amazon case, this sets its discovery bit together with
                ' AUTO_VOICE_COMMAND on every selected device, whatever their current flags.
                Case "bulk_enable_google_access"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing Then
                            WriteMon("MultiDevice Enable Google Home Discovery", "Device: " + DeviceName(dv, False) + " is enabled.", "", 0, "HomeSeer", 0, True)
                            dv.MISC_Set(Nothing, CType(4194304, HomeSeerAPI.Enums.dvMISC))
                            dv.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND) 'must also enable voice control
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Google Home Discovery Enabled")
                        End If
                    Next

                Case "bulk_disable_google_access"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing Then
                            WriteMon("MultiDevice Disable Google Home Discovery", "Device: " + DeviceName(dv, False) + " is disabled.", "", 0, "HomeSeer", 0, True)
                            ' And Not 4194304UI clears just that bit and keeps the others, so a
                            ' Misc of 4194816 (4194304 + 512) becomes 512.
                            dv.Misc = dv.Misc And Not 4194304UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Google Home Discovery Disabled")
                        End If
                    Next


                ' Only devices with bit 512 set are changed. For them, local voice and both
                ' discovery bits are cleared together so no discovery flag is left on without
                ' voice.
                Case "bulk_disable_voice"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing Then
                            If (dv.Misc And 512UI) > 0 Then
                                WriteMon("MultiDevice Disable Local Voice Control (disables Google/Amazon discovery also)", "Device: " + DeviceName(dv, False) + " is disable.", "", 0, "HomeSeer", 0, True)
                                dv.MISC_Clear(Nothing, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                                dv.MISC_Clear(Nothing, CType(4194304, HomeSeerAPI.Enums.dvMISC)) 'must also disable Google discovery if Local voice control is disable
                                dv.MISC_Clear(Nothing, CType(8388608, HomeSeerAPI.Enums.dvMISC)) 'must also disable Amazon discovery if Local voice control is disable
                                DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                                SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Local Voice Disabled (disables Google/Amazon discovery also)")
                            End If
                        End If
                    Next


                ' Sets bit 2097152 only where it is clear, so a Misc of 32 becomes 2097184.
                ' Devices already hidden from mobile are not logged or saved again.
                Case "bulk_hide_from_mobile"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 2097152UI) = 0 Then
                            WriteMon("MultiDevice Hide from Mobile", "Device: " + DeviceName(dv, False) + " is being hidden from mobile views.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc Or 2097152UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "HIDE MOBILE")
                        End If
                    Next


                    Exit Select


                ' Clears bit 2097152 only where it is set, so 2097184 returns to 32.
                Case "bulk_show_in_mobile"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 2097152UI) > 0 Then
                            WriteMon("MultiDevice Show in Mobile", "Device: " + DeviceName(dv, False) + " is being shown in mobile views.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc And Not 2097152UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "SHOW MOBILE")
                        End If
                    Next

                    Exit Select

                ' Sets bit 32 only on devices that do not have it yet, so every log line and save
                ' matches a real change.
                Case "bulk_hide"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 32UI) = 0 Then
                            WriteMon("MultiDevice Hide", "Device: " + DeviceName(dv, False) + " is being hidden.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc Or 32UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Hidden")
                        End If
                    Next

                    Exit Select

                ' Clears bit 32 where it is set, so a Misc of 40 (32 + 8) becomes 8 and the other
                ' bits survive.
                Case "bulk_unhide"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 32UI) > 0 Then
                            WriteMon("MultiDevice UnHide", "Device: " + DeviceName(dv, False) + " is being unhidden.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc And Not 32UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Unhidden")
                        End If
                    Next

                    Exit Select

                ' Clearing bit 8 on devices that have it gives the logging-enabled state named in
                ' the change event.
                Case "bulk_disable_nolog"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 8UI) > 0 Then
                            WriteMon("MultiDevice Disable No Log", "Device: " + DeviceName(dv, False) + " is being set to log.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc And Not 8UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Logging Enabled")
                        End If
                    Next

                    Exit Select

                ' Setting bit 8 where it is clear gives the logging-disabled state. A Misc of 0
                ' becomes 8.
                Case "bulk_enable_nolog"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 8UI) = 0 Then
                            WriteMon("MultiDevice Enable No Log", "Device: " + DeviceName(dv, False) + " is being set to not log.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc Or 8UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Logging Disabled")
                        End If
                    Next

                    Exit Select

                ' Clears bit 128 only on devices that have it, for example 160 (128 + 32) becomes
                ' 32.
                Case "bulk_disable_powerfail"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 128UI) > 0 Then
                            WriteMon("MultiDevice Disable Powerfail", "Device: " + DeviceName(dv, False) + " is being excluded from powerfail.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc And Not 128UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Logging Enabled")
                        End If
                    Next

                    Exit Select

                ' Sets bit 128 only on devices that lack it, so 32 becomes 160.
                Case "bulk_enable_powerfail"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 128UI) = 0 Then
                            WriteMon("MultiDevice Enable Powerfail", "Device: " + DeviceName(dv, False) + " is included in powerfail.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc Or 128UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Logging Disabled")
                        End If
                    Next

                    Exit Select

                ' Clears bit 4096 where it is set, the state the change event names "Updates on
                ' Change or Set".
                Case "bulk_disable_last_change_update"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 4096UI) > 0 Then
                            WriteMon("MultiDevice Disable Powerfail", "Device: " + DeviceName(dv, False) + " last change updates on change or set.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc And Not 4096UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Updates on Change or Set")
                        End If
                    Next

                    Exit Select

                ' Sets bit 4096 where it is clear, the state the change event names "Updates on
                ' Status Change Only".
                Case "bulk_enable_last_change_update"
                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing AndAlso (dv.Misc And 4096UI) = 0 Then
                            WriteMon("MultiDevice Enable Powerfail", "Device: " + DeviceName(dv, False) + " last change updates on status change only.", "", 0, "HomeSeer", 0, True)
                            dv.Misc = dv.Misc Or 4096UI
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Updates on Status Change Only")
                        End If
                    Next

                    Exit Select

                ' Moves every selected device to the posted first location. If newloc1 is missing,
                ' the select is left and only the refresh is queued. An empty string is accepted
                ' and written as the new location.
                Case "bulk_change_loc1"
                    Dim voiceneeded As Boolean = False

                    If parts("newloc1") Is Nothing Then Exit Select

                    Dim strNewLocation As String = parts("newloc1")

                    For Each devstr As String In checkedDevices
                        dv = DeviceListSync.Item("K" & devstr)

                        If dv IsNot Nothing Then
                            WriteMon("MultiDevice Move", "Old " & gLocLabel & ": " & dv.HSLocation & ", New " & gLocLabel & ": " & strNewLocation & ", Device name is: " & dv.HSName, "", 0, "HomeSeer", 0, True)
                            dv.HSLocation = strNewLocation

                            ' Any moved device with bit 512 set leads to a single voice command
                            ' rebuild after the loop.
                            If (dv.Misc And 512UI) = 512UI Then voiceneeded = True
                            DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)

                        End If
                    Next

                    If (voiceneeded) Then gSpeech.CreateVoiceCommands()

                ' Same as the first-location move, but writes HSLocation2 and is skipped entirely
                ' when newloc2 is not posted.
                Case "bulk_change_loc2"

                    If parts("newloc2") IsNot Nothing Then
                        Dim voiceneeded As Boolean = False

                        Dim strNewLocation As String = parts("newloc2")

                        For Each devstr As String In checkedDevices
                            dv = DeviceListSync.Item("K" & devstr)

                            If dv IsNot Nothing Then
                                WriteMon("MultiDevice Move", "Old " & gLocLabel2 & ": " & dv.HSLocation2 & ", New " & gLocLabel2 & ": " & strNewLocation & ", Device name is: " & dv.HSName, "", 0, "HomeSeer", 0, True)
                                dv.HSLocation2 = strNewLocation
                                If (dv.Misc And 512UI) = 512UI Then voiceneeded = True
                                DoDBConfigItem(DBDoWhat.SaveDevice, dv, 0)
                            End If
                        Next

                        If (voiceneeded) Then gSpeech.CreateVoiceCommands()
                    End If

                ' An unrecognised action returns without queuing a refresh.
                Case Else
                    Return

            End Select
            ' Queued after every recognised action that did not return early, including checkbox
            ' clicks and bulk actions that changed no device.
            pageCommands.Add("REFRESH", "TRUE") 'REFRESH THE PAGE SO UNSELECT ALL CHECKBOX UNCHECKS BUTTON
            End If
    End Sub
#End Region

#End Region


End Class
