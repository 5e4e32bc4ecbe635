' Handles form posts from the devices web page and answers them by adding entries to pageCommands
' (navigate, refresh, warning) or divToUpdate. DevicesPost parses the query string and always
' passes it to BulkEditPost first. It then branches on the "action" value to change filter lists
' kept on functions, per-session flags in functions.SessionsList, view settings stored through
' setVar, create a virtual device, drain a session's change queue into status updates, or send a
' control command. ResetDevicePriorityTemp rebuilds one session device's temporary
' display-priority list from its saved list.
#Region "Imports"
Imports System.Collections.Specialized
Imports HomeSeerAPI
Imports System.Threading
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
#End Region

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Most branches swallow their own exceptions, so a bad post usually produces no page command
    ''' rather than an error. The control branch is the exception: its failures force a page
    ''' refresh.
    ''' </summary>
    Private Sub DevicesPost(ByRef state As StateObject, ByVal querystring As String)

        Dim devaction As String
        Dim Parts As NameValueCollection = Nothing
        Dim SessionNo As Integer
        Dim ref As Integer

        ' If the session cookie is missing or not numeric, the exception is swallowed and
        ' SessionNo stays 0. Session-based branches then look up entry 0: the bulk-edit branches
        ' swallow the failed lookup, and update_status checks ContainsKey first.
        Try
            SessionNo = Convert.ToInt32(gWebServer.GetCookieByName(state, "session"))
        Catch ex As Exception

        End Try


        ' ParseQueryString decodes the URL-encoded pairs, and a key that is absent reads back as
        ' Nothing. Many branches below depend on that Nothing to decide what was sent.
        Parts = System.Web.HttpUtility.ParseQueryString(querystring)

        Dim search_data As String
        If Parts("type") = "submit" Then

            devaction = Parts("action")
            search_data = Parts("search_data")
        End If
        ' ref stays 0 when no "ref" key is posted. The simple value-control path tests for 0 to
        ' skip control entirely.
        If Parts("ref") IsNot Nothing Then
            ref = Convert.ToInt32(Parts("ref"))
        End If

        ' Runs for every post, before the action switch, with the whole parsed collection, so
        ' bulk-edit fields are handled whatever the action is.
        BulkEditPost(state, Parts)

        ' this will hold the device ref, update ref, and the action or value sent from the control.
        Select Case Parts("action")

            Case "pollback"
                pageCommands.Add("newpage", "/devices.html")

            ' Sends the current PollHTML text into the poll_result element without reloading the
            ' page.
            Case "pollupdate"
                Try
                    divToUpdate.Add("poll_result", PollHTML)
                Catch ex As Exception

                End Try
            ' Aborts any poll thread still held in pollth before starting a new one, so at most
            ' one thread started here is tracked. Errors from Abort are ignored.
            Case "poll"

                If pollth IsNot Nothing Then
                    Try
                        pollth.Abort()
                    Catch ex As Exception

                    End Try
                End If

                pollth = New Threading.Thread(AddressOf PollThread)
                pollth.Start()


                pageCommands.Add("newpage", "/deviceutility")

            ' A non-numeric value throws inside the Try, so the sort mode is left unchanged and no
            ' refresh is sent.
            Case "select_sort"
                Try
                    If Not StringIsNullOrEmpty(Parts("value")) Then
                        functions.sort_mode_current = Convert.ToInt32(Parts("value"))
                        pageCommands.Add("REFRESH", "True")
                    End If
                Catch ex As Exception

                End Try

            ' Empties all four filter lists together, so the next refresh lists devices with no
            ' filtering.
            Case "clear_filter"
                ' clears the filter select list

                Try
                    functions.selected_filter.Clear()
                    functions.selected_location.Clear()
                    functions.selected_location2.Clear()
                    functions.selected_category.Clear()

                    pageCommands.Add("REFRESH", "True")
                Catch ex As Exception

                End Try

            Case "enable_bulk_edit"
                ' the user wants to enable the select multiple devices for bulk edits
                Try
                    ' The flag is stored on this user's session entry, unlike the filter lists,
                    ' which sit directly on functions.
                    functions.SessionsList(SessionNo).bulk_edit_enabled = True
                Catch ex As Exception

                End Try

                pageCommands.Add("REFRESH", "True")

            Case "disable_bulk_edit"
                ' the user wants to disable the ability to edit multiple devices now
                Try

                    ' Clearing checkedDevices here means no selection is left over if bulk edit is
                    ' turned on again later.
                    functions.SessionsList(SessionNo).bulk_edit_enabled = False
                    functions.checkedDevices.Clear()
                Catch ex As Exception

                End Try
                pageCommands.Add("REFRESH", "True")

            Case "hide_marked"
                ' The last three arguments are passed the same way as in the other setVar calls in
                ' this method.
                setVar("Settings", "gHideDevices", True, True, "")

                pageCommands.Add("REFRESH", "True")

            Case "show_marked"
                setVar("Settings", "gHideDevices", False, True, "")
                pageCommands.Add("REFRESH", "True")

            ' Matches the action and does nothing, so the post returns without any page command.
            Case "reset_devprop_tabs"

            Case "new_device"
                ' adds a new device
                Dim PlugInId As String = Parts("pluginid")
                Dim devicetype As String = Parts("device_type")
                Select Case devicetype
                    Case "virtual"
                        ' Builds a device with a single "Control" feature holding two buttons:
                        ' value 100 "On" at row 1 column 2, and value 0 "Off" at row 1 column 1.
                        ' Off therefore sits to the left of On. Each value also gets its own
                        ' status graphic.
                        Dim devfactory As DeviceFactory = DeviceFactory.CreateDevice("")
                        Dim virtual_device_name As String = Parts("virtual_device_name")
                        devfactory.WithName(virtual_device_name)
                        devfactory.WithLocation("Unknown")
                        devfactory.WithLocation2("Unknown")

                        'Create the feature (adds child device as well)
                        Dim featurefactory As FeatureFactory = FeatureFactory.CreateFeature("")
                        featurefactory.WithName("Control")
                        featurefactory.WithLocation("Unknown")
                        featurefactory.WithLocation2("Unknown")

                        Dim cl As New ControlLocation()
                        cl.Row = 1
                        cl.Column = 2
                        featurefactory.AddButton(100, "On", cl, EControlUse.On)
                        featurefactory.AddGraphicForValue("images/HomeSeer/status/On.gif", 100, "")
                        Dim cl2 As New ControlLocation()
                        cl2.Row = 1
                        cl2.Column = 1
                        featurefactory.AddButton(0, "Off", cl2, EControlUse.Off)
                        featurefactory.AddGraphicForValue("images/HomeSeer/status/off.gif", 0, "")

                        devfactory.WithFeature(featurefactory)

                        ' PrepareForHs turns the factory into creation data, and CreateDevice
                        ' returns the new reference, which overwrites any posted ref. The
                        ' timestamp and config-change event record the addition before the browser
                        ' is sent to the new device's settings tab with newdev=true.
                        Dim dd As NewDeviceData = devfactory.PrepareForHs
                        ref = hsiface.CreateDevice(dd)

                        gTimeLastDeviceAdded = DateTime.Now
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, ref, Classes.Delete_Add_Change.Add, "Device Added")

                        pageCommands.Add("newpage", "/devices.html?ref=" & ref.ToString & "&subpage=devprop&newdev=true&tab=settings")

                    Case "plugin"
                        Dim add_plug_page As WebPageDesc
                        ' If no registered page is found for the plug-in id, Exit Select leaves
                        ' without a navigation command.
                        add_plug_page = gRegDeviceIncLinks(PlugInId)

                        If add_plug_page Is Nothing Then
                            Exit Select
                        End If
                        pageCommands.Add("newpage", add_plug_page.link)
                End Select

            Case "update_status"
                'each page has a process running to check the changes and update status fields.
                'the update status post is sent by the proc to see if the page needs updating.  
                'so, this code will scan the change queue and send an update to the page if necessary
                'otherwise, this post response code will simply return to the page without sending updates.

                Try
                    ' When the browser's device_count differs from the unfiltered total, devices
                    ' were added or removed, so the whole page is refreshed instead of updating
                    ' divs. A missing or non-numeric count throws and is swallowed by the outer
                    ' Try.
                    If CInt(Parts("device_count")) <> functions.device_count_unfiltered() Then
                        pageCommands.Add("REFRESH", "True")
                    ElseIf functions.SessionsList.ContainsKey(SessionNo) Then
                        Dim changeq As Concurrent.ConcurrentQueue(Of Integer) = functions.SessionsList(SessionNo).ChangeQueue
                        If changeq IsNot Nothing AndAlso changeq.Count > 0 Then
                            Dim dref As Integer
                            Dim parentref As Integer
                            Dim childref As Integer
                            ' Drains the queue until it is empty, so refs enqueued while draining
                            ' are handled in the same post. A failed TryDequeue just loops again.
                            Do
                                If changeq.TryDequeue(dref) Then
                                    Try
                                        Dim dev As Classes.DeviceClass = GetDeviceByRef(dref)
                                        If dev IsNot Nothing Then
                                            ' A child feature is shown inside its parent's status
                                            ' block, so the parent is taken from the first
                                            ' associated device. For example, child 57 with
                                            ' associated device 12 gives UpdateStatusDivs(state,
                                            ' 12, 57, viewmode). Any other device passes its own
                                            ' ref as both parent and child.
                                            If dev.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
                                                childref = dref
                                                parentref = dev.HSAssociatedDevices(0)
                                            Else
                                                parentref = dref
                                                childref = dref
                                            End If
                                            UpdateStatusDivs(state, parentref, childref, Parts("viewmode"))
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            Loop While Not changeq.IsEmpty
                        End If
                    End If
                Catch ex As Exception

                End Try

            Case "set_listview"

                ' Sets the in-memory global for the current process and also stores it through
                ' setVar under Settings.
                gDeviceViewFormat = DeviceViewFormat.List
                setVar("Settings", "gDeviceViewFormat", DeviceViewFormat.List, True, "")
                pageCommands.Add("REFRESH", "True")

            Case "set_bulk_edit"

                pageCommands.Add("newpage", "bulk_edit.html")

            Case "set_gridview"

                gDeviceViewFormat = DeviceViewFormat.Grid
                setVar("Settings", "gDeviceViewFormat", DeviceViewFormat.Grid, True, "")

                pageCommands.Add("REFRESH", "True")

            Case "remove_filter"
                ' remove a filter from the select list
                Dim sType As String

                ' In this branch "type" names the filter kind to remove (search, location,
                ' location2, category), not the "submit" flag read earlier.
                sType = Parts("type")

                If sType Is Nothing Then
                    Exit Select
                End If

                If sType = "" Then
                    Exit Select
                End If
                Select Case sType
                    Case "search"
                        Dim sRemFilter As String = Parts("filter")
                        ' select_filter stores free text with an "any=" prefix, so a posted
                        ' "kitchen" is removed as "any=kitchen" when no exact entry "kitchen"
                        ' exists.
                        If functions.selected_filter.Contains(sRemFilter) Then
                            functions.selected_filter.Remove(sRemFilter)
                        Else
                            functions.selected_filter.Remove("any=" & sRemFilter)
                        End If

                        ' Navigates to a fresh devices page and returns, so the REFRESH after this
                        ' Select is not added for search filters.
                        Call pageCommands.Add("newpage", "devices.html")
                        Exit Sub
                    Case "location"
                        Dim sRemFilter As String = Parts("filter")
                        If sRemFilter IsNot Nothing AndAlso sRemFilter <> "" Then
                            Dim locs As List(Of String) = functions.selected_location
                            If locs.Contains(sRemFilter) Then
                                locs.Remove(sRemFilter)
                            End If
                        End If

                    Case "location2"
                        Dim sRemFilter As String = Parts("filter")
                        If sRemFilter IsNot Nothing AndAlso sRemFilter <> "" Then
                            Dim locs As List(Of String) = functions.selected_location2
                            If locs.Contains(sRemFilter) Then
                                locs.Remove(sRemFilter)
                            End If
                        End If
                    Case "category"
                        Dim sRemFilter As String = Parts("filter")
                        If sRemFilter IsNot Nothing AndAlso functions.selected_category.Contains(sRemFilter) Then
                            functions.selected_category.Remove(sRemFilter)
                        End If
                    Case Else
                        ' An unknown filter kind returns with no page command at all.
                        Exit Sub
                End Select
                ' See if user has removed the filter item
                pageCommands.Add("REFRESH", "True")
            Case "select_filter"
                ' get any updated device filter settings
                Dim sFilter As String = Parts("filter")

                ' See if user has input a new filter item
                If sFilter IsNot Nothing AndAlso sFilter <> "" Then
                    ' A "refnum=" list is split so each reference becomes its own entry. For
                    ' example, "refnum=5,9,12" adds "refnum=5", "refnum=9" and "refnum=12", and
                    ' empty pieces such as those from ",," are skipped. Without a comma, the text
                    ' is added unchanged.
                    If sFilter.ToLower.StartsWith("refnum=") Then
                        ' use of this requires an extension to www_device
                        ' delanotes a list of individual reference numbers
                        ' add each ref to the select list.
                        ' otherwise a single ref can not be added
                        Dim refList As String = sFilter.Substring(sFilter.IndexOf("=") + 1)

                        If refList.Contains(",") Then
                            Dim TheSplit As String() = refList.Split(","c)

                            For Each line As String In TheSplit
                                If line <> "" Then
                                    functions.selected_filter.Add("refnum=" & line.Trim)
                                End If
                            Next
                        Else
                            functions.selected_filter.Add(sFilter)
                        End If
                    ElseIf sFilter.ToLower.StartsWith("name=") Or _
                        sFilter.ToLower.StartsWith("category=") Or _
                        sFilter.ToLower.StartsWith(gLocLabel.ToLower & "=") Or _
                        sFilter.ToLower.StartsWith(gLocLabel2.ToLower & "=") _
                    Then
                        functions.selected_filter.Add(sFilter)
                    Else
                        ' Any text without a recognised prefix is stored as an "any=" filter.
                        ' remove_filter depends on this prefix to find it again.
                        functions.selected_filter.Add("any=" & sFilter)
                    End If
                End If

                pageCommands.Add("REFRESH", "True")

            Case "select_location2"

                ' The list is rebuilt from scratch on each post, so only the checkboxes sent in
                ' this post stay selected.
                functions.selected_location2.Clear()

                For i As Integer = 0 To Parts.Count - 1
                    Try
                        Dim key As String = Parts.GetKey(i)
                        If key Is Nothing Then
                            Continue For
                        End If

                        If Not StringIsNullOrEmpty(Parts(key)) Then
                            Parts(key).Trim()

                            ' Keys look like "location2_<index>", and Substring(10) drops the
                            ' 10-character prefix. For example, "location2_3" adds
                            ' functions.locations2(3). Only keys with a non-empty value count
                            ' here, and a bad index throws inside the per-key Try, so only that
                            ' key is skipped.
                            If key.StartsWith("location2_") Then
                                Dim sRef As String = key.Substring(10)
                                functions.selected_location2.Add(functions.locations2(Convert.ToInt32(sRef)))
                            End If
                        End If
                    Catch ex As Exception

                    End Try


                Next
                ' See if user has input a new filter item
                pageCommands.Add("REFRESH", "True")

            Case "select_location"

                functions.selected_location.Clear()


                For i As Integer = 0 To Parts.Count - 1
                    Try
                        Dim partKey As String = Parts.GetKey(i)

                        If partKey Is Nothing Then
                            Continue For
                        End If

                        ' Unlike the location2 branch, the value is not checked: any key starting
                        ' with "location_" adds an entry. Substring(9) strips the 9-character
                        ' prefix, so "location_0" maps to functions.locations(0).
                        If partKey.StartsWith("location_") Then
                            Dim sRef As String = partKey.Substring(9)
                            functions.selected_location.Add(functions.locations(Convert.ToInt32(sRef)))
                        End If
                    Catch ex As Exception

                    End Try

                Next
                ' See if user has input a new filter item
                pageCommands.Add("REFRESH", "True")

            Case "select_category"

                functions.selected_category.Clear()
                For i As Integer = 0 To Parts.Count - 1
                    Try
                        Dim partKey As String = Parts.GetKey(i)

                        If partKey Is Nothing Then
                            Continue For
                        End If

                        Parts(partKey).Trim()

                        ' "category_" is also 9 characters long, so "category_4" adds
                        ' functions.allcategories(4). A non-numeric or out-of-range index only
                        ' skips that key.
                        If partKey.StartsWith("category_") Then
                            Dim sRef As String = partKey.Substring(9)
                            functions.selected_category.Add(functions.allcategories(Convert.ToInt32(sRef)))
                        End If

                    Catch ex As Exception

                    End Try


                Next
                ' See if user has input a new filter item


                pageCommands.Add("REFRESH", "True")

            Case "control"
                Try

                    Dim val As Double
                    Dim ccindex As String

                    ' Control is refused only when the user fails both checks: the access level
                    ' passed as 2 and the device-control page permission.
                    If CheckUserAccess(2, state.UserName) = False AndAlso Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PAGE_ACCESS_DEVICE_CONTROL) Then
                        Call pageCommands.Add("popwarningmessage", "User does Not have control access, enable it In setup, users tab.")
                        Exit Sub
                    End If

                    ' this is a thermostat control, so setup the web back from the buttons pressed on the small or wall thermostats
                    If Parts("action_thermostat") IsNot Nothing Then
                        Dim ec As CAPI.CAPIControl = Nothing

                        Select Case Parts("action_thermostat")

                            Case "heatup", "heatdown"

                                Dim devtmp As Classes.DeviceClass = GetDeviceByRef(ref)
                                Dim dv = HST_Server.GetThermChildDevice(devtmp, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.HeatingSetPoint, CType(-1, EThermostatStatusFeatureSubType))
                                ec = CAPIGetAllControls(dv, True)(0)

                                If Parts("action_thermostat") = "heatup" Then
                                    ec.ControlValue = dv.HSdevValue + 1 ' setpoint up
                                Else
                                    ec.ControlValue = dv.HSdevValue - 1 ' setpoint down
                                End If

                            Case "coolup", "cooldown"

                                Dim devtmp As Classes.DeviceClass = GetDeviceByRef(ref)
                                Dim dv = HST_Server.GetThermChildDevice(devtmp, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.CoolingSetPoint, CType(-1, EThermostatStatusFeatureSubType))
                                ec = CAPIGetAllControls(dv, True)(0)

                                If Parts("action_thermostat") = "coolup" Then
                                    ec.ControlValue = dv.HSdevValue + 1 ' setpoint up
                                Else
                                    ec.ControlValue = dv.HSdevValue - 1 ' setpoint down
                                End If

                            Case "autochangeup", "autochangedown"

                                Dim devtmp As Classes.DeviceClass = GetDeviceByRef(ref)
                                Dim dv = HST_Server.GetThermChildDevice(devtmp, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.AutoChangeoverSetPoint, CType(-1, EThermostatStatusFeatureSubType))
                                ec = CAPIGetAllControls(dv, True)(0)

                                If Parts("action_thermostat") = "autochangeup" Then
                                    ec.ControlValue = dv.HSdevValue + 1
                                Else
                                    ec.ControlValue = dv.HSdevValue - 1
                                End If

                        End Select

                        ' ec stays Nothing for an unrecognised action_thermostat value, so such a
                        ' post falls through to the slider and value handling below. When a
                        ' control was built, the method returns after sending it.
                        If ec IsNot Nothing Then

                            Select Case CAPIControlHandler(ec)
                                Case CAPI.CAPIControlResponse.All_Success
                                    ' nothing changed on web page
                                Case Else
                                    Call WriteMon("Error", "CAPIControlHandler reports a failure To carry out a control command(aa) - see the log For more information.", "", 0, "HomeSeer", 0, True)
                            End Select
                            Exit Sub
                        End If


                    End If


                    ' this section handles the call from a slider control
                    ccindex = Parts("ccindex")

                    Dim drefr As Double
                    ' ccindex selects one control of the device at ref. If the lookup throws, ac
                    ' stays Nothing and nothing is sent.
                    If ccindex IsNot Nothing Then
                        Dim RefMatch As Integer
                        RefMatch = Convert.ToInt32(ccindex)
                        Dim ac As CAPI.CAPIControl = Nothing
                        Dim CatchFlag As Boolean = False
                        Try
                            ac = CAPIGetControlByRefAndIndex(ref, RefMatch)
                        Catch ex As Exception

                        End Try

                        If ac IsNot Nothing Then
                            If ac.ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker Then

                                Dim colorText As String = Parts("color")

                                ' Keeps only the part before the first comma and drops a leading
                                ' "#". For example, "#FF8800,1" becomes "FF8800". A missing
                                ' "color" key throws into the outer Catch, which forces a refresh.
                                If colorText.Contains(",") Then
                                    colorText = colorText.Split(","c)(0)
                                End If

                                If colorText.StartsWith("#") Then
                                    colorText = colorText.Substring(1)
                                End If

                                ac.ControlString = colorText

                            ElseIf ac.ControlType = HomeSeerAPI.Enums.CAPIControlType.TextBox_Number Then
                                ' If the number cannot be parsed, CatchFlag is set, and the
                                ' control handler is skipped below, so the 0 written here is never
                                ' sent.
                                Try
                                    ac.ControlValue = Convert.ToDouble(Parts("textvalue"))
                                Catch ex As Exception
                                    CatchFlag = True
                                    ac.ControlValue = 0
                                End Try
                            ElseIf ac.ControlType = HomeSeerAPI.Enums.CAPIControlType.TextBox_String Then
                                ac.ControlString = Parts("textvalue")

                            Else
                                ' Range inputs post their position in "new_value", and other
                                ' controls post "value". If neither is present, the control is
                                ' sent with the ControlValue it already had.
                                If Parts("type") IsNot Nothing AndAlso Parts("type") = "range" Then
                                    drefr = Convert.ToDouble(Parts("new_value"))
                                    ac.ControlValue = drefr
                                ElseIf Parts("value") IsNot Nothing Then
                                    ac.ControlValue = Convert.ToDouble(Parts("value"))
                                End If
                            End If

                            If Not CatchFlag Then

                                Select Case CAPIControlHandler(ac)
                                    Case CAPI.CAPIControlResponse.All_Success
                                        ' nothing changed on web page
                                    Case Else
                                        Call WriteMon("Error", "CAPIControlHandler reports a failure To carry out a control command(aa) - see the log For more information.", "", 0, "HomeSeer", 0, True)
                                End Select
                            End If
                        End If

                    Else
                        ' otherwise it is a simpler control, get the value passed
                        If Not StringIsNullOrEmpty(Parts("value")) Then

                            ' The numeric value is matched to one of the device's controls by
                            ' GetDeviceCAPIControlMatch, and that control is executed.
                            val = Convert.ToDouble(Parts("value"))

                            If ref <> 0 Then
                                Dim dv As Classes.DeviceClass = GetDeviceByRef(ref)
                                Dim cc As CAPI.CAPIControl = GetDeviceCAPIControlMatch(dv, val)

                                Exec.ControlDevice(cc, True)

                            End If

                        End If

                    End If


                Catch ex As Exception
                    ' Any exception in the control branch refreshes the page so it shows the
                    ' device's real state, and the message is written to the console.
                    pageCommands.Add("REFRESH", "True")
                    Console.WriteLine("Error In postBackProc For Default page: " & ex.Message)
                End Try

        End Select

    End Sub

    ''' <summary>
    ''' Finds the first device with this ref in the session's device list and replaces its
    ''' DisplayPriorityTemp with new cards copying each Ref and DisplayType. Edits to the temp list
    ''' then do not alter the DisplayPriority cards. If DisplayPriority is Nothing, the temp list is
    ''' left empty. A missing session entry throws and is swallowed, leaving everything unchanged.
    ''' </summary>
    Private Sub ResetDevicePriorityTemp(ByVal ref As Integer, ByVal session As Integer)

        Try

            For Each d As Global_UtilsHS4.device In functions.SessionsList(session).Devices
                If d.ref = ref Then
                    d.DisplayPriorityTemp = New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
                    Dim dpr As List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard) = d.DisplayPriority
                    If dpr Is Nothing Then Exit For
                    For Each pri In dpr
                        Dim p As Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard = New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard()
                        p.Ref = pri.Ref
                        p.DisplayType = pri.DisplayType
                        d.DisplayPriorityTemp.Add(p)
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub


End Class
