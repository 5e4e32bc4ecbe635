' Handles the camera-setup form, the checked-device list, partial refreshes of device cards, and a
' sweep that polls devices and records the results. Camera data is stored in the "Cameras" and
' "Manual Cameras" sections of hspi_HSTouch.ini, and other settings go through SettingsManager.
' Results reach the page in three ways: commands are queued in pageCommands, HTML fragments are
' keyed by div id in divToUpdate, and the poll sweep builds its output in the shared PollHTML
' string. After the manual-camera entries change, LoadCameras is called so the stored state is
' reloaded before the page refresh is requested.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports Scheduler.Web_UI_BootstrapMain
Imports HomeSeerAPI
Imports System.Web
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeerUtil

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Picks the branch from the "action" query value. An action that no branch matches does
    ''' nothing. Any exception in a branch becomes a single warning popup.
    ''' </summary>
    Private Sub SetupCameras(ByRef state As StateObject, querystring As String)
        ' One counter is shared by the "myhscam" and "manualmyhscam_" keys, so the cloud-camera
        ' limit covers built-in and manual cameras together.
        Dim my_cameras As Integer = 0
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim action As String = parts("action")

        Try
            Select Case action
                Case "cancel"
                    pageCommands.Add("REFRESH", "True")
                Case "add_manual_camera"
                    Dim camera_name As String = parts("camera_name")
                    ' A missing parameter compares equal to "" in Visual Basic, so a nameless
                    ' request exits without a refresh.
                    If camera_name = "" Then Exit Select

                    Dim camera_url As String = GetSettingWithFile("", "Manual Cameras", "url_" & camera_name, "", "hspi_HSTouch.ini")
                    If camera_url <> "" Then
                        pageCommands.Add("popwarningmessage", "Cannot add a New camera, a camera named" & camera_name & " already exists")
                        Exit Select
                    End If

                    ' The url is written first, then a new GUID. LoadCameras then reloads the
                    ' section so the camera appears after the refresh.
                    SaveSettingWithFile("Manual Cameras", "url_" & camera_name, "http://", "hspi_HSTouch.ini")
                    Dim newguid As Guid = Guid.NewGuid()
                    SaveSettingWithFile("Manual Cameras", "guid_" & camera_name, newguid.ToString, "hspi_HSTouch.ini")
                    HST_Server.ManualCameraAccess.LoadCameras()
                    pageCommands.Add("REFRESH", "True")
                Case "delete_manual_camera"
                    ' The name arrives hex-encoded in "namehex" and is decoded by DecodeHex. If
                    ' the parameter is absent, nothing is cleared and no refresh is queued.
                    If parts("namehex") Is Nothing = False Then
                        Dim name = DecodeHex(parts("namehex"))

                        ' Deleting clears every per-camera key by writing "". Once url_ is empty,
                        ' the add branch accepts the same name again.
                        SaveSettingWithFile("Manual Cameras", "url_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlstream_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "guid_" & name, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & name, "", "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                        pageCommands.Add("REFRESH", "True")
                    End If
                Case "save_settings"
                    Dim item As String
                    Dim value As String
                    Dim max_cameras As Integer
                    ' With no subscription data the limit is 0, so every cloud selection is saved
                    ' as False and the warning below is shown.
                    If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                        max_cameras = 0
                    Else
                        max_cameras = myhs.MyHSConnection.SubscriptionReturn.Cameras
                    End If

                    ' Every posted key is visited in order, including "action", which matches no
                    ' prefix and falls through to the final SettingsManager branch.
                    For i = 0 To parts.Count - 1
                        item = parts.GetKey(i)
                        ' Each value is trimmed and then URL-decoded on top of the decoding
                        ' ParseQueryString already did.
                        value = HttpUtility.UrlDecode(parts.Item(item).Trim)

                        ' The checks are ordered by prefix. "manualmyhscam_" does not start with
                        ' "myhscam", and "urlstream_" does not start with "url_", so each key
                        ' lands in one branch only.
                        If item.StartsWith("user") Or item.StartsWith("pass") Then
                            SaveSettingWithFile("Cameras", item, value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("myhscam") Then
                            ' A checked box posts "on", which is stored as "True". Example with a
                            ' limit of 2 and three boxes checked: the first two are saved True,
                            ' the third False, and the counter ends at 3, which triggers the
                            ' warning.
                            If value.ToLower = "on" Then value = "True"
                            If value.ToLower = "true" Then
                                my_cameras += 1
                                If my_cameras <= max_cameras Then
                                    SaveSettingWithFile("Cameras", item, value, "hspi_HSTouch.ini")
                                Else
                                    SaveSettingWithFile("Cameras", item, "False", "hspi_HSTouch.ini")
                                End If
                            Else
                                SaveSettingWithFile("Cameras", item, "False", "hspi_HSTouch.ini")
                            End If
                        ElseIf item.StartsWith("url_") Then
                            ' For manual cameras the field name carries the hex-encoded camera
                            ' name after the first "-". That text is decoded so the ini key
                            ' becomes the prefix plus the plain name. A key with no "-" throws
                            ' here and stops the loop.
                            SaveSettingWithFile("Manual Cameras", "url_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlstream_") Then
                            SaveSettingWithFile("Manual Cameras", "urlstream_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlpanrightstart_") Then
                            SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlpanrightstop_") Then
                            SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlpanleftstart_") Then
                            SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlpanleftstop_") Then
                            SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlpanupstart_") Then
                            SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlpanupstop_") Then
                            SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlpandownstart_") Then
                            SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("urlpandownstop_") Then
                            SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                        ElseIf item.StartsWith("manualmyhscam_") Then
                            ' This branch normalises "on" to lower-case "true", whereas the
                            ' built-in camera branch uses "True". Either way the limit check is
                            ' the same.
                            If value.ToLower = "on" Then value = "true"
                            If value.ToLower = "true" Then
                                my_cameras += 1
                                If my_cameras <= max_cameras Then
                                    SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & DecodeHex(item.Split("-")(1)), value, "hspi_HSTouch.ini")
                                Else
                                    SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & DecodeHex(item.Split("-")(1)), "False", "hspi_HSTouch.ini")
                                End If
                            Else
                                SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & DecodeHex(item.Split("-")(1)), "False", "hspi_HSTouch.ini")
                            End If
                        Else
                            ' Any remaining key is stored through SettingsManager. gFoscamDiscover
                            ' and the five resolution, frame-rate and recording keys go to
                            ' hspi_HSTouch.ini, and every other key is saved with an empty file
                            ' argument.
                            If value.ToLower = "on" Then value = "True"
                            Select Case item
                                Case "gFoscamDiscover"
                                    SettingsManager.setVar("Settings", item, value, True, "hspi_HSTouch.ini")
                                    ' Both checks are guarded by Running, so a running Foscam
                                    ' service is not initialised again and a stopped one is not
                                    ' shut down again.
                                    If gFoscamDiscover And Not HST_Server.FoscamAccess.Running Then HST_Server.FoscamAccess.init()
                                    If Not gFoscamDiscover And (HST_Server.FoscamAccess.Running) Then HST_Server.FoscamAccess.Shutdown()
                                Case "hres", "vres", "gFrameRate", "gKeepRecordings", "gUploadRecordings"
                                    SettingsManager.setVar("Settings", item, value, True, "hspi_HSTouch.ini")
                                Case Else
                                    SettingsManager.setVar("Settings", item, value, True, "")
                            End Select
                        End If
                    Next

                    ' The counter goes on past the limit so this message can report it. Cameras
                    ' over the limit were already saved as False.
                    If my_cameras > max_cameras Then
                        pageCommands.Add("popwarningmessage", "You have selected too many cameras For cloud access, your subscription supports up To " & max_cameras.ToString & " cameras. Cameras Not marked For cloud may be viewed locally")
                    End If
                    ' Reloads the manual cameras so the edited URLs take effect before the page
                    ' refreshes.
                    HST_Server.ManualCameraAccess.LoadCameras()
                    pageCommands.Add("REFRESH", "True")
            End Select
        Catch ex As Exception
            ' A failure partway through the loop leaves the earlier keys saved and the later ones
            ' unchanged.
            pageCommands.Add("popwarningmessage", "Error saving camera settings: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces functions.checkedDevices with the comma-separated ids in "checked". If that value
    ''' is empty or missing, the list is not cleared and keeps its previous contents. Entries that
    ''' fail to convert are skipped one by one, so "12,abc,7" stores 12 and 7.
    ''' </summary>
    Private Sub SaveCheckedDevices(parts As NameValueCollection)
        Try
            If StringIsNullOrEmpty(parts("checked")) = False Then
                functions.checkedDevices.Clear()
                For Each id As String In parts("checked").Split(",")
                    Try
                        functions.checkedDevices.Add(Convert.ToInt32(id))
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Queues the HTML for one device card under div ids made from the refs. In List view the list
    ''' template is used for every device type, and the type check is skipped.
    ''' </summary>
    Private Sub UpdateStatusDivs(state As StateObject, rootref As Integer, childref As Integer, viewmode As String)
        Try
            Dim tmphtml As String = ""

            If viewmode = "List" Then
                ' The template is read from disk on every call and is given the root ref as
                ' "ref=<n>".
                tmphtml = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devices_list.html")), "ref=" & rootref.ToString)
                divToUpdate.Add("card_update_" & rootref.ToString, tmphtml)
                Exit Sub
            End If

            ' If the ref has no device, the next line throws. The empty catch then leaves nothing
            ' queued.
            Dim d As Scheduler.Classes.DeviceClass = GetDeviceByRef(rootref)

            ' The converted type decides the fragment: 8 uses the thermostat template, and 10
            ' updates media child parts. Any other type gets the default grid template.
            Dim devTypeInfo As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(d.HSDeviceType)

            'Thermostat
            If devTypeInfo.Type = 8 Then
                tmphtml = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devices_grid_thermostat.html")), "ref=" & rootref.ToString)
                divToUpdate.Add("card_update_" & rootref.ToString, tmphtml)
                Exit Sub
            End If

            'media
            If devTypeInfo.Type = 10 Then
                ' Only the child whose ref equals childref is updated. Subtype 1 sends status
                ' text, 14 a status image, and 4 a volume slider.
                For Each child_ref In d.HSAssociatedDevices
                    If child_ref = childref Then
                        Dim child_dev As Classes.DeviceClass = GetDeviceByRef(child_ref)
                        If child_dev Is Nothing = False Then
                            Dim Cdev_type As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(child_dev.HSDeviceType)
                            If Cdev_type.Type = 32 And Cdev_type.SubType = 1 Then
                                Dim status As String = CAPICode.CAPIGetStatus(child_dev.HSRef).Status

                                ' Long status text is cut to 15 characters plus "...", so a
                                ' 20-character status becomes 18 characters.
                                If status.Length > 15 Then
                                    status = status.Substring(0, 15) & "..."
                                End If
                                divToUpdate.Add("media_status_" & child_ref.ToString, status)
                                Exit For
                            ElseIf Cdev_type.Type = 32 And Cdev_type.SubType = 14 Then
                                divToUpdate.Add("stimgprim_" & child_ref.ToString, functions.status_image(child_ref.ToString, 80))
                            ElseIf Cdev_type.Type = 32 And Cdev_type.SubType = 4 Then
                                tmphtml = "<div Class='mr-1 ml-1 flex-fill' style='width:100%; '>" & vbCrLf
                                ' The slider covers 0–100 in steps of 1 and starts at the child
                                ' device's current value.
                                tmphtml &= "<input type ='range' class='custom-range flex-fill' id='volume_" & child_ref.ToString & "' ref='" & child_ref.ToString & "' ccindex='0' action='control' min='0' max='100' step='1' value='" & child_dev.HSdevValue.ToString & "' />"
                                tmphtml &= "</div>"
                                divToUpdate.Add("media_volume_" & childref.ToString, tmphtml)
                            End If
                        End If
                    End If
                Next
                ' Media cards never receive the whole-card template, only the child fragments
                ' above.
                Exit Sub
            End If

            ' All other device types fall through to the default grid template.
            tmphtml = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devices_grid_default.html")), "ref=" & rootref.ToString)
            divToUpdate.Add("card_update_" & rootref.ToString, tmphtml)

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds PollHTML as a three-column table of feature, poll response and milliseconds,
    ''' covering each root device that matches the current filter and its children.
    ''' </summary>
    Private Sub PollThread()
        Try
            PollHTML = "<div class='row grey lighten-3'>" _
                & "<div class='col poll-text'><b>Device/Feature</b></div>" _
                & "<div class='col poll-text'><b>Response</b></div>" _
                & "<div class='col poll-text'><b>Time MS</b></div>" _
                & "</div>"


            Dim devs As List(Of Global_UtilsHS4.device) = functions.devices(functions.sort_mode_current, True)

            Dim Poll_Watch As New Stopwatch

            For Each dev As Global_UtilsHS4.device In devs
                If dev.filter_match_root Then
                    PollHTML &= "<div class=poll-text><b>" & DeviceName(dev.ref) & "</b></div>"

                    ' Devices below version 4 poll the root itself as well as each child.
                    If dev.version < 4 Then 'assume gen 3 devices do not support multiple features
                        Dim d As Scheduler.Classes.DeviceClass = GetDeviceByRef(dev.ref)
                        If d Is Nothing = False Then
                            ' The stopwatch is restarted before each row. The string parts are
                            ' evaluated left to right, so the time covers the DeviceName lookup
                            ' and the poll before ElapsedMilliseconds is read.
                            Poll_Watch.Reset()
                            Poll_Watch.Start()
                            PollHTML &= "<div class='row'><div class='col poll-text'>" & DeviceName(dev.ref) & "</div><div class='col poll-text'>" & gHSPI.PollPluginDevice(d) & "</div><div class='col poll-text'>" & Poll_Watch.ElapsedMilliseconds.ToString & "</div></div>"
                        End If
                    End If

                    For Each d_featureref In dev.children
                        Dim d As Scheduler.Classes.DeviceClass = GetDeviceByRef(d_featureref.ref)

                        If d Is Nothing = False Then
                            Poll_Watch.Reset()
                            Poll_Watch.Start()
                            PollHTML &= "<div class='row'><div class='col poll-text'>" & DeviceName(d_featureref.ref) & "</div><div class='col poll-text'>" & gHSPI.PollPluginDevice(d) & "</div><div class='col poll-text'>" & Poll_Watch.ElapsedMilliseconds.ToString & "</div></div>"

                        End If
                    Next
                End If
            Next
            ' "Done" is appended on success and after an error, so any reader of PollHTML can tell
            ' the sweep has finished. The error text is HTML-encoded before it is added.
            PollHTML &= "<div class='poll-text'><b>Done</b></div>"
        Catch ex As Exception
            PollHTML &= "<div class='poll-text'><b>Error: " & HttpUtility.HtmlEncode(ex.Message) & "</b></div>"
            PollHTML &= "<div class='poll-text'><b>Done</b></div>"
        End Try

    End Sub


End Class
