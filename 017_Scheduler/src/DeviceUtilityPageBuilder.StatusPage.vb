' Builds the outer HTML of the device status page and keeps each user's sort choice saved on disk
' as JSON. GetStatusPage reads the user's saved sort and finds or creates the view state named by
' the ViewKey pair. It then applies loc1/loc2/dtype selector posts and merges sortby/sortorder
' pairs into both the view state and the shared UserSort table. It emits the selectors table, the
' selector form, a script that loads the device list in a separate request, and an Ajax payload.
' GetSelectorsTable draws the header and action controls; its filter note comes from
' GetStatusPage_TableHeader, which compares GetStatusPage_MatchCount with the full device count.
' UserSort is shared: GetStatusPage changes it under its SyncRoot, and
' SaveUserSort/RestoreUserSort move it to and from Config\UserSort.bin.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Text
Imports Scheduler.Classes
Imports Newtonsoft.Json
Imports System.Management

Partial Public Class DeviceUtilityPageBuilder
    Inherits clsPageBuilder


#Region "Device Group Edit Code"

#End Region

#Region "User Configurable Sorting"

    ''' <summary>
    ''' Writes the whole UserSort table as JSON, replacing the file's contents. Both callers in this
    ''' file already hold UserSort.SyncRoot, so the lock order is SyncRoot first, then
    ''' UserSortFileLockObj. A failure is only logged, and the in-memory table stays the live copy.
    ''' </summary>
    Private Sub SaveUserSort()
        Dim str As String
        Try
            str = JsonConvert.SerializeObject(UserSort)

            ' Serializes writes to the file so two saves cannot interleave their output.
            SyncLock UserSortFileLockObj
                My.Computer.FileSystem.WriteAllText(Global_Utils.FixPath(gExePath & "\Config\UserSort.bin"), str, False)
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Saving user sort info: " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds UserSort from the JSON file. A missing file leaves the current table unchanged.
    ''' Malformed JSON deletes the file and starts an empty table, so one bad file does not break
    ''' every later load.
    ''' </summary>
    Private Sub RestoreUserSort()
        Dim str As String
        Try
            If System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\Config\UserSort.bin")) Then
                str = My.Computer.FileSystem.ReadAllText(Global_Utils.FixPath(gExePath & "\Config\UserSort.bin"))
                Try
                    ' Reading into a typed dictionary brings each value back as SortItems rather
                    ' than a generic JSON object. A file holding the literal null yields Nothing,
                    ' which leaves an empty table.
                    Dim items As Dictionary(Of String, SortItems) = JsonConvert.DeserializeObject(Of Dictionary(Of String, SortItems))(str)
                    UserSort = New Hashtable
                    If Not items Is Nothing Then
                        For Each item As KeyValuePair(Of String, SortItems) In items
                            UserSort.Add(item.Key, item.Value)
                        Next
                    End If
                Catch ex As Exception
                    Try
                        ' If the delete fails, that exception is swallowed and no new table is
                        ' assigned here.
                        System.IO.File.Delete(Global_Utils.FixPath(gExePath & "\Config\UserSort.bin"))
                        UserSort = New Hashtable
                    Catch ex2 As Exception

                    End Try
                End Try
            End If
        Catch ex As Exception
            ' Failures reading the file, such as access errors, also start an empty table.
            UserSort = New Hashtable
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Builds the status page shell for one request. state supplies the user name and posted
    ''' name/value pairs, and parts supplies the selector fields. Any exception is logged and the
    ''' HTML built so far is returned, so a failure can yield a partial page rather than an error.
    ''' </summary>
    Friend Function GetStatusPage(ByRef state As StateObject, ByRef parts As Specialized.NameValueCollection) As String
        Dim i As Integer
        Dim stb As New StringBuilder

        Dim VD As clsSelector.clsViewSortStateData = Nothing
        Dim vk As Integer = -1
        Dim sSortName As String = ""
        Dim sSortValue As String = ""


        'get the sort information saved for this user
        Try
            ' Keys are the lowercased user name, so "Admin" and "admin" share one entry. A missing
            ' key returns Nothing. A null user name throws and is ignored, leaving both sort
            ' strings empty. These saved values are the defaults that posted sortby/sortorder
            ' pairs override below.
            Dim SItems As SortItems = UserSort.Item(state.UserName.ToLower)
            If Not SItems Is Nothing Then
                sSortName = SItems.sSortN
                sSortValue = SItems.sSortV
            End If
        Catch ex As Exception
        End Try

        Try

            'get viewkey, if one has been sent to us. If not, we will get the default view 
            'data object.
            If Not state.tPair Is Nothing Then
                For i = 0 To state.lPairs - 1
                    If state.tPair(i).Name = "ViewKey" Then
                        ' Val reads the leading number, so "12abc" gives 12 and non-numeric text
                        ' gives 0.
                        vk = CInt(Val(state.tPair(i).Value.Trim))
                        Exit For
                    End If
                Next
            End If

            'get the view data object from the global list
            Try
                ' Any key below 1, including the -1 used when no ViewKey was posted, starts a new
                ' view state registered with gSelectors. If SDGet throws, a new one is made the
                ' same way.
                If vk < 1 Then
                    VD = New clsSelector.clsViewSortStateData
                    gSelectors.SDAdd(VD)
                Else
                    VD = gSelectors.SDGet(vk)
                End If
            Catch ex As Exception
                VD = New clsSelector.clsViewSortStateData
                gSelectors.SDAdd(VD)
            End Try


            'process selector data if necessary
            Try
                Dim colName As String = ""
                Dim colValue As String = ""
                Dim colList As Generic.List(Of String) = Nothing
                Dim colLists() As String = Nothing

                Dim d As clsSelector.clsSelectorData

                If Not parts Is Nothing Then
                    If parts.Count > 0 Then

                        'get the selectors for this user
                        d = Nothing
                        Try
                            ' If this user has no device selector yet, one is created and saved
                            ' before the posted fields are applied to it.
                            d = gSelectors.GetSelector(state.UserName, clsSelector.D_or_E._Device)
                        Catch ex As Exception
                            d = Nothing
                        End Try
                        If d Is Nothing Then
                            d = New clsSelector.clsSelectorData(state.UserName)
                            PostBusy = False
                            If Not d Is Nothing Then
                                gSelectors.Save(d, clsSelector.D_or_E._Device)
                            End If
                        End If

                        ' Only loc1, loc2 and dtype, compared trimmed and case-insensitively, are
                        ' acted on; other keys are ignored. An empty value clears that selection
                        ' with an empty list. A value with pipes is split into several entries,
                        ' and anything else becomes a one-item list. Example: loc1=Kitchen|Garage
                        ' gives ["Kitchen","Garage"]. Split pieces are not trimmed, unlike a
                        ' single value.
                        For i = 0 To parts.Count - 1
                            If d Is Nothing Then Exit For
                            colName = Web.HttpUtility.UrlDecode(parts.GetKey(i))
                            ' A key posted more than once arrives here as one comma-joined value,
                            ' as NameValueCollection.Item returns it.
                            colValue = Web.HttpUtility.UrlDecode(parts.Item(colName).Trim)
                            If Not String.IsNullOrEmpty(colName.Trim) Then
                                If colName.Trim.ToLower = "loc1" Then
                                    colList = New Generic.List(Of String)
                                    If String.IsNullOrEmpty(colValue.Trim) Then
                                        d.colSelect1 = colList
                                    Else
                                        If colValue.Contains("|") Then
                                            colLists = Split(colValue, "|")
                                            colList.AddRange(colLists)
                                            d.colSelect1 = colList
                                        Else
                                            colList.Add(colValue.Trim)
                                            d.colSelect1 = colList
                                        End If
                                    End If
                                ElseIf colName.Trim.ToLower = "loc2" Then
                                    colList = New Generic.List(Of String)
                                    If String.IsNullOrEmpty(colValue.Trim) Then
                                        d.colSelect2 = colList
                                    Else
                                        If colValue.Contains("|") Then
                                            colLists = Split(colValue, "|")
                                            colList.AddRange(colLists)
                                            d.colSelect2 = colList
                                        Else
                                            colList.Add(colValue.Trim)
                                            d.colSelect2 = colList
                                        End If
                                    End If
                                ElseIf colName.Trim.ToLower = "dtype" Then
                                    ' dtype fills colSelect4.
                                    colList = New Generic.List(Of String)
                                    If String.IsNullOrEmpty(colValue.Trim) Then
                                        d.colSelect4 = colList
                                    Else
                                        If colValue.Contains("|") Then
                                            colLists = Split(colValue, "|")
                                            colList.AddRange(colLists)
                                            d.colSelect4 = colList
                                        Else
                                            colList.Add(colValue.Trim)
                                            d.colSelect4 = colList
                                        End If
                                    End If
                                End If
                            End If
                        Next

                    End If
                End If

            Catch ex As Exception
                fDEBUG_SERVER("Exception processing user provided selector data: " & ex.Message)
            End Try

            ' Column count of the device table, one more when the second location is in use.
            ' GetSelectorsTable splits each header row as 3 plus NumCols - 3 columns.
            If bUseLocation2 = True Then
                VD.NumCols = 9
            Else
                VD.NumCols = 8
            End If

            'transfer the action submitted as name value pairs
            SyncLock UserSort.SyncRoot
            ' Pairs are read in posted order, so a later sortby or sortorder overwrites an earlier
            ' one. Each pair updates or creates this user's entry. Only a sortorder pair writes
            ' the file, so a lone sortby changes the in-memory table and is persisted only by a
            ' later save.
            If Not state.tPair Is Nothing Then
                For i = 0 To state.lPairs - 1
                    If state.tPair(i).Name = "sortby" Then
                        sSortName = state.tPair(i).Value.ToLower
                        If UserSort.ContainsKey(state.UserName.ToLower) Then
                            Try
                                UserSort(state.UserName.ToLower).sSortN = sSortName
                            Catch ex As Exception
                            End Try
                        Else
                            Dim xItem As New SortItems
                            xItem.sSortN = sSortName
                            UserSort.Add(state.UserName.ToLower, xItem)
                        End If
                    ElseIf state.tPair(i).Name = "sortorder" Then
                        sSortValue = state.tPair(i).Value.ToLower
                        If UserSort.ContainsKey(state.UserName.ToLower) Then
                            Try
                                UserSort(state.UserName.ToLower).sSortV = sSortValue
                            Catch ex As Exception
                            End Try
                        Else
                            Dim xItem As New SortItems
                            xItem.sSortV = sSortValue
                            UserSort.Add(state.UserName.ToLower, xItem)
                        End If
                        SaveUserSort()
                    End If
                Next
            End If
            End SyncLock

            ' "turnoff" clears this view's sort and removes only this user's saved sort, then
            ' writes the table to disk.
            If sSortName = "turnoff" Then
                VD.DeviceSort.Name = ""
                VD.DeviceSort.Value = ""
                SyncLock UserSort.SyncRoot
                    UserSort.Remove(state.UserName.ToLower)
                    SaveUserSort()
                End SyncLock
            ElseIf VD.DeviceSort.Name = sSortName And VD.DeviceSort.Name <> "" Then
                If sSortValue <> "" Then
                    VD.DeviceSort.Value = sSortValue
                End If
            Else
                ' A new column name defaults to ascending. Example: no saved sort and a post of
                ' sortby=name gives name "name" and value "asc". With no name at all, only an
                ' empty direction is filled in.
                If sSortName <> "" Then
                    VD.DeviceSort.Name = sSortName
                    If sSortValue = "" Then sSortValue = "asc"
                End If
                If sSortValue = "" Then
                    If VD.DeviceSort.Value = "" Then VD.DeviceSort.Value = "asc"
                Else
                    VD.DeviceSort.Value = sSortValue
                End If
            End If

            ' When CheckUserAccess(USER_GUEST) holds, the title is marked as Guest Mode.
            If CheckUserAccess(USER_GUEST) Then
                stb.Append(AddTitleBar(gWebPageTitle & " (Guest Mode)", state.UserName, False))
            Else
                stb.Append(AddTitleBar(gWebPageTitle, state.UserName, False))
            End If

            ' Empty div with id errormessage; nothing is written into it here.
            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd)

            'set sortname and sort values
            If VD.DeviceSort.Name <> "" Then
                If VD.DeviceSort.Value = "" Then
                    VD.bSortASC = True
                Else
                    ' Any value starting with "dec" (the header's own link) or "des" sorts
                    ' descending, for example "desc" or "descending"; "asc", "up" or any other
                    ' text sorts ascending.
                    VD.bSortASC = CBool(IIf(Left(VD.DeviceSort.Value.ToLower, 3) = "dec" Or Left(VD.DeviceSort.Value.ToLower, 3) = "des", False, True))
                End If
                ' Maps the stored sort key to the label shown in the header. An unrecognized key
                ' gives an empty label. That suppresses the "Sorted by" text and the Turn Off
                ' Sorting link, even though the key stays in VD.DeviceSort.Name.
                Select Case VD.DeviceSort.Name.ToLower
                    Case "status"
                        VD.SortNameDisplay = "Status"
                    Case "location"
                        VD.SortNameDisplay = gLocLabel
                    Case "location2"
                        If bUseLocation2 = True Then
                            VD.SortNameDisplay = gLocLabel2
                        Else
                            VD.SortNameDisplay = "(unavailable)"
                        End If
                    Case "name"
                        VD.SortNameDisplay = "Name"
                    Case "address"
                        VD.SortNameDisplay = "Address-Code"
                    Case "type"
                        VD.SortNameDisplay = "Device Type"
                    Case "lastchange"
                        VD.SortNameDisplay = "Last Change Date/Time"
                    Case Else
                        VD.SortNameDisplay = ""
                End Select
            Else
                VD.SortNameDisplay = ""
            End If

            ' Example: name "type" with value "desc" gives "Sorted by Device Type, Descending".
            If Len(VD.SortNameDisplay) > 0 Then
                If VD.bSortASC = True Then
                    VD.SortNameDisplay = "Sorted by " & VD.SortNameDisplay & ", Ascending"
                Else
                    VD.SortNameDisplay = "Sorted by " & VD.SortNameDisplay & ", Descending"
                End If
            End If
            Try
                ' Registers the view state with gSelectors again after its sort fields changed;
                ' failures are ignored.
                gSelectors.SDAdd(VD)
            Catch ex As Exception
            End Try


            stb.Append(clsPageBuilder.DivStart("div_selectors", "class='selectors1'"))
            stb.Append(GetSelectorsTable(state.UserName, VD))
            stb.Append(clsPageBuilder.DivEnd)

            stb.Append(clsPageBuilder.DivStart("selectors1_spacer", ""))
            stb.Append(clsPageBuilder.DivEnd)

            stb.Append(clsPageBuilder.FormStart("selectors_post_form_id", "selectors_post_form_name", "post", ""))
            stb.Append(clsPageBuilder.DivStart("device_selectors", "class='selectors2'"))
            ' The hidden ViewKey makes the next selector post carry this view's key, so
            ' GetStatusPage reuses the same view state instead of creating another.
            stb.Append(AddHidden("ViewKey", VD.DataKey.ToString))
            stb.Append(GetStatusPage_Selectors(state.UserName, VD.DataKey, clsSelector.D_or_E._Device, PAGE_NAME))
            stb.Append(clsPageBuilder.DivEnd)
            stb.Append(clsPageBuilder.FormEnd)

            stb.Append(clsPageBuilder.DivStart("selectors2_spacer", ""))
            stb.Append(clsPageBuilder.DivEnd)

            stb.Append(clsPageBuilder.DivStart("main_content", ""))
            ' The device list itself is not built in this response. VD_temp holds this call's view
            ' state. After the window loads, the script requests the device list from
            ' deviceutility?getmaincontent=yes. jQuery's load replaces everything inside
            ' main_content, so the line breaks and spinner added below show only until that
            ' response arrives.
            VD_temp = VD

            stb.Append("<br>")

            stb.Append("<script type='text/javascript'>")
            stb.Append("$(function() {" & vbCrLf)
            stb.Append("$(window).load(function(){ $('#main_content').load('deviceutility?getmaincontent=yes'); })")
            stb.Append("});" & vbCrLf)
            stb.Append("</script>")

            ' Add spinner control
            Dim sb As New clsJQuery.jqDynSpinner("spin")
            sb.left = 450
            stb.Append(sb.Build())

            stb.Append("<br>")

            stb.Append(clsPageBuilder.DivEnd)

            Try
                gSelectors.SDAdd(VD)
            Catch ex As Exception
            End Try

            stb.Append("<div id='devicelist' style='display: none;'>")
            ' Hidden text that the Ajax handler posts as form data: the device count at render
            ' time, this view's key and action=update_status. Example: 42 devices and key 7 give
            ' device_count=42&ViewKey=7&action=update_status.
            stb.Append("device_count=" & (CInt(DeviceListSync.Count)).ToString & "&ViewKey=" & VD.DataKey.ToString & "&action=update_status")
            stb.Append(clsPageBuilder.DivEnd & vbCrLf)

            ' Set before AddAjaxHandlerPost builds the handler; 2000 ms is two seconds.
            RefreshIntervalMilliSeconds = 2000

            stb.Append(AddAjaxHandlerPost("$('#devicelist').text()", PAGE_NAME))
        Catch ex As Exception
            WriteMon("Error", "In GetStatusPage: " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' VD is passed ByRef and is changed here: a Nothing SortNameDisplay is replaced by an empty
    ''' string. Both table rows use a left cell spanning three columns and a right cell spanning the
    ''' remaining NumCols - 3, for example 6 when NumCols is 9.
    ''' </summary>
    Private Function GetSelectorsTable(ByVal username As String, ByRef VD As clsSelector.clsViewSortStateData) As String
        Dim stb As New StringBuilder


        If gWideScreen = True Then
            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table_99_percent", Nothing, -1, -1))
        Else
            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table", Nothing, -1, -1))
        End If

        stb.Append(HTML_StartRow("", "", Nothing, "", Nothing))
        ' The left header cell holds the device count and the filter note from
        ' GetStatusPage_TableHeader.
        stb.Append(HTML_StartCell("tableheader", 3, Nothing, False, 0, "", Nothing, 0, "") & vbCrLf)

        stb.Append(DivStart("devicetableheader", "") & vbCrLf)
        stb.Append(GetStatusPage_TableHeader(username))
        stb.Append(DivEnd & vbCrLf)

        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableheader", VD.NumCols - 3, Nothing, False, 0, "", Nothing, 0, "") & vbCrLf)

        If VD.SortNameDisplay Is Nothing Then VD.SortNameDisplay = ""
        If String.IsNullOrEmpty(VD.SortNameDisplay.Trim) Then
            stb.Append(AddNBSP(2))
        Else
            stb.Append(VD.SortNameDisplay)
            ' The link sends sortby=turnoff, which GetStatusPage treats as clearing this user's
            ' saved sort.
            stb.Append(AddNBSP(2) & AddLink("deviceutility?sortby=turnoff", "Turn Off Sorting", Nothing, 0, 0, "TurnOffSort", "_self"))
        End If

        stb.Append("</td>")

        stb.Append("</tr>" & vbCrLf & vbCrLf)

        stb.Append(HTML_StartRow("", "", Nothing, "", Nothing))
        stb.Append(HTML_StartCell("tablecell", 3, HTML_Align.LEFT, False, 0, "", Nothing, 0, "") & vbCrLf) ' Hstack
        stb.Append(clsPageBuilder.FormStart("checkallform", "checkallform", "post", ""))

        'check all checkbox (ajax)
        Dim ckbAll As New clsJQuery.jqCheckBox("checkall", "", PAGE_NAME, True, True)
        ' The hidden ViewKey goes with the check-all form, so that post carries this view's key.
        stb.Append(AddHidden("ViewKey", VD.DataKey.ToString))
        stb.Append(ckbAll.Build)

        'Add an actions dropdown
        Dim dDropL As New clsJQuery.jqDropList("devactions", PAGE_NAME, False)
        dDropL.id = "devactions"
        dDropL.AddItem("", "", False)
        dDropL.AddItem("Change " & gLocLabel, "MOVE", False)
        If bUseLocation2 = True Then
            dDropL.AddItem("Change " & gLocLabel2, "MOVE2", False)
        End If
        dDropL.AddItem("Hide from Mobile", "HIDE_MOBILE", False)
        dDropL.AddItem("Show in Mobile", "UNHIDE_MOBILE", False)
        dDropL.AddItem("Hide", "HIDE", False)
        dDropL.AddItem("Unhide", "UNHIDE", False)
        dDropL.AddItem("Copy", "COPY", False)
        dDropL.AddItem("Delete", "DELETE", False)
        ' enabled is set on the dropdown object, not on one item. Where it sits among the AddItem
        ' calls therefore does not limit which actions it covers.
        If checkedDevices.Count = 0 Then
            dDropL.enabled = False
        End If
        dDropL.AddItem("User Access", "ACCESS", False)
        dDropL.AddItem("Enable Voice", "ENABLEV", False)
        dDropL.AddItem("Disable Voice", "DISABLEV", False)
        ' build this
        stb.Append(dDropL.Build)
        stb.Append(clsPageBuilder.FormEnd)
        stb.Append("</td>")

        stb.Append(HTML_StartCell("tablecell", VD.NumCols - 3, HTML_Align.RIGHT, False, 0, "", Nothing, 0, "") & vbCrLf) ' HStack 

        ' Add, page-width and hide/show buttons need CheckUserAccess(USER_ADMIN); the poll and grouping
        ' buttons below are shown to every user.
        If CheckUserAccess(USER_ADMIN) = True Then ' Only display these edit buttons if user has full access

            'Add a add_virtual_device button to table
            Dim add_deviceB As New clsJQuery.jqButton("add_virtual_device", "", PAGE_NAME, False)
            add_deviceB.imagePathNormal = "\images\BravoBex\ui\Add_Below.png"
            add_deviceB.imagePathPressed = "\images\BravoBex\ui\Add_Below.png"
            add_deviceB.toolTip = "Add Device"
            stb.Append(add_deviceB.Build)

            'add a wide screen button
            If gWideScreen = True Then
                Dim wsReset As New clsJQuery.jqButton("wide_screen_off", "", PAGE_NAME, False)
                wsReset.imagePathNormal = "\images\BravoBex\ui\collapse-page2.png"
                wsReset.imagePathPressed = "\images\BravoBex\ui\collapse-page2.png"
                wsReset.toolTip = "Fix Page Width"
                stb.Append(wsReset.Build)
            Else
                Dim wsOn As New clsJQuery.jqButton("wide_screen_on", "", PAGE_NAME, False)
                wsOn.imagePathNormal = "\images\BravoBex\ui\expand-page.png"
                wsOn.imagePathPressed = "\images\BravoBex\ui\expand-page.png"
                wsOn.toolTip = "Allow Resizing Page Width"
                stb.Append(wsOn.Build)
            End If

            'Select button to hide/show devices labeled Hide in the Interface properties
            If gHideDevices = True Then
                Dim showB As New clsJQuery.jqButton("show_all", "", PAGE_NAME, False)
                showB.imagePathNormal = "\images\BravoBex\ui\hide_marked.png"
                showB.imagePathPressed = "\images\BravoBex\ui\hide_marked.png"
                showB.toolTip = "Marked Devices Hidden"
                stb.Append(showB.Build)
            Else
                Dim hideB As New clsJQuery.jqButton("hide_marked", "", PAGE_NAME, False)
                hideB.imagePathNormal = "\images\BravoBex\ui\show_all.png"
                hideB.imagePathPressed = "\images\BravoBex\ui\show_all.png"
                hideB.toolTip = "Marked Devices Shown"
                stb.Append(hideB.Build)
            End If
        End If

        'Add a poll devices button to table
        Dim poll_deviceB As New clsJQuery.jqButton("poll_devices", "", PAGE_NAME, False)
        poll_deviceB.imagePathNormal = "/images/BravoBex/ui/poll-devices.png"
        poll_deviceB.imagePathPressed = "/images/BravoBex/ui/poll-devices.png"
        poll_deviceB.toolTip = "Poll devices for status"
        stb.Append(poll_deviceB.Build)

        Dim groupPhysB As New clsJQuery.jqButton("group_physical", "", PAGE_NAME, False)
        ' Icon and tooltip follow the current groupPhysical setting; unlike the other buttons, no
        ' pressed image is set.
        If groupPhysical Then
            groupPhysB.imagePathNormal = "/images/BravoBex/ui/group_physical.png"
            groupPhysB.toolTip = "Devices displayed in groups"
        Else
            groupPhysB.imagePathNormal = "/images/BravoBex/ui/ungroup_physical.png"
            groupPhysB.toolTip = "Devices displayed ungrouped"
        End If
        stb.Append(groupPhysB.Build)

        stb.Append("</td>") ' Hstack

        stb.Append("</tr>" & vbCrLf)
        stb.Append("</table>" & vbCrLf & vbCrLf)

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Returns the header text: the localized Device_List string, plus a "Filtered, showing M of N
    ''' Devices." note when the user's selectors leave some devices out. A null or blank user name
    ''' is replaced by "default" before counting.
    ''' </summary>
    Private Function GetStatusPage_TableHeader(UserName As String) As String
        Dim MatchCount As Integer
        Dim DeviceCount As Integer

        If UserName Is Nothing Then UserName = "default"
        If String.IsNullOrEmpty(UserName.Trim) Then UserName = "default"

        Dim stb As New StringBuilder
        stb.Append(RM.GS("Device_List"))
        stb.Append(AddNBSP(4))

        DeviceCount = CInt(DeviceListSync.Count)
        ' Starting from 9999999 means that, if counting throws, MatchCount is not below
        ' DeviceCount for any smaller list, so the note is left out. Example: 45 matches among 120
        ' devices show "Filtered, showing 45 of 120 Devices."; 120 of 120 shows only a space.
        MatchCount = 9999999
        Try
            MatchCount = GetStatusPage_MatchCount(UserName)
        Catch ex As Exception
            MatchCount = 9999999
        End Try

        ' DeviceCount includes hidden devices, while MatchCount can skip them, so hiding alone can
        ' bring up the note. Example: 10 devices, 2 hidden with gHideDevices on and the rest
        ' matching gives "showing 8 of 10".
        If MatchCount < DeviceCount Then
            stb.Append(HTML_Font("", "", "HSFontB") & "Filtered, showing " & MatchCount.ToString & " of " & DeviceCount.ToString & " Devices.</font>" & vbCrLf)
        Else
            stb.Append(AddNBSP(1))
        End If

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Walks the device enumerator from DV_Request until Finished, skipping Nothing entries. It
    ''' returns 0 when no enumerator comes back or the list is empty. With devices present, a
    ''' missing enumerator therefore shows as "showing 0 of N".
    ''' </summary>
    Private Function GetStatusPage_MatchCount(UserName As String) As Integer
        'counts the number of devices in the device list which meet the criteria currently selected by the user

        Dim sel As clsDeviceEnumeration = Nothing
        sel = DV_Request(DeviceList_Request.Get_Enumerator, "")
        If sel Is Nothing Then Return 0
        If DeviceListSync.Count < 1 Then Return 0

        Dim ct As Integer = 0
        Dim dv As DeviceClass = Nothing
        While sel.Finished = False
            dv = sel.GetNext
            If Not dv Is Nothing Then
                ' Devices with the HIDDEN bit of Misc set are left out of the count whenever
                ' gHideDevices is on or CheckUserAccess(USER_ADMIN) fails; otherwise they are counted like
                ' any other device.
                If CBool(dv.Misc And Enums.dvMISC.HIDDEN) = True And (gHideDevices = True Or CheckUserAccess(USER_ADMIN) = False) Then Continue While
                ' The match test uses the selectors stored in gSelectors under this user name.
                If gSelectors.MatchesSelectors(dv, UserName) = True Then ct += 1
            End If
        End While
        Return ct
    End Function

End Class
