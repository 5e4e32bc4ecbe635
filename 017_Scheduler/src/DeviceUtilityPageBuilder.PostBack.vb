' Turns each post from the device utility page into stored changes and instructions for the
' browser. The raw form data is parsed once. The user's device view selector and cached view sort
' are updated first. Then the post either gets a file tree listing back, or its action and page id
' are handled. Changed page fragments go into divToUpdate, navigation and dialog commands into
' pageCommands, and element attribute changes into propertySet. The checkedDevices collection
' lives across posts: chkop and checkall posts fill it, a devactions dialog posts back a PROCESS_
' action, and that case consumes and clears it.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports System.Web
Imports HomeSeerAPI

#End Region

Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Post Back"

    ''' <summary>
    ''' A post ends in one of three ways. The file tree branch returns its HTML list directly. A
    ''' GoTo PostDone skips the status graphics handler. Every other path calls
    ''' postBackProcStatusGraphics with the same data. The last two clear PostBusy and return the
    ''' base class result. The catch block logs any unhandled exception, clears the flag and falls
    ''' through to that same return.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String
        Dim PageId As String
        ' j is the shared index for every loop over the posted keys and over view sort entries. k
        ' is only advanced by PROCESS_DELETE, once per device deleted.
        Dim k, j As Integer

        Dim parts As System.Collections.Specialized.NameValueCollection
        ' dv starts as Nothing and is looked up from the posted ref after the selector work. The
        ' multi-device cases reassign it while walking the checked devices, so after those cases
        ' it no longer holds the posted device.
        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim name As String
        Dim m As Integer
        Dim divdata As String = ""
        Dim action As String = ""
        Dim ThisUser As String

        Dim key As String = ""
        Dim value As String = ""
        ' LocationChange and the four speech and voice flags are set per device inside the
        ' PROCESS_ loops. Once the loop is done they decide whether voice commands are rebuilt, a
        ' single time for the whole batch.
        Dim LocationChange As Boolean = False
        Dim bDoSpeech, bDoSpeech2, bVoiceAdd, bVoiceDel As Boolean

#Region "Set or Clear Checked Devices"

        Try
            ' PostBusy keeps a second post from running this body while another one is in
            ' progress. A post that finds the flag set skips all processing here but still reaches
            ' PostDone and the base class call.
            If Not PostBusy Then
                PostBusy = True

                ' ParseQueryString splits the url-encoded body into a name/value collection that
                ' ignores case. Every later lookup goes through this one collection, and
                ' parts(...) with a key that was not posted returns Nothing.
                parts = HttpUtility.ParseQueryString(Data)

                PageId = parts.Item("id")
                ' The done buttons of the advanced and status graphics sub-pages only send the
                ' browser back to backto. The selector, action and checkbox handling in the Else
                ' branch does not run for them. The status graphics handler at the end still does.
                If PageId = "devdonestatusgraphics" Or PageId = "devdoneadvanced" Then
                    pageCommands.Add("newpage", backto)
                Else
                    ' m holds the posted device reference. It is later used as the key into
                    ' DeviceListSync, whose entries are stored under K plus the reference: ref 57
                    ' gives the key K57.
                    m = CInt(parts.Item("ref"))
                    action = parts.Item("action")
                    If action Is Nothing Then action = ""

                    name = parts.Item("name")
                    ' The user name feeds the permission-aware builders below. An empty name
                    ' becomes Unknown only in ThisUser; the selector calls keep using
                    ' state.UserName as given.
                    ThisUser = state.UserName
                    If ThisUser = "" Then ThisUser = "Unknown"

                    'this is a standard change to the view state, get the viewstate selector data
                    Dim selector As clsSelector.clsSelectorData = Nothing
                    Dim bUpdateView As Boolean = False
                    ' ForceViewSortKey stays -1 unless a viewkey field or a filter close key posts
                    ' a number. Only keys of 1 or more are looked up later, so -1 and 0 both mean
                    ' no cached view sort for this post.
                    Dim ForceViewSort As clsSelector.clsViewSortStateData = Nothing
                    Dim ForceViewSortKey As Integer = -1
                    Dim ViewSDD As clsSelector.clsViewSortStateData.ViewDeviceStateData
                    Dim bClearAllFilters As Boolean = False


                    ' A lookup that throws is treated like a missing selector, so the next block
                    ' creates a fresh one for this user.
                    Try
                        selector = gSelectors.GetSelector(state.UserName, clsSelector.D_or_E._Device)
                    Catch ex As Exception
                        selector = Nothing
                    End Try
                    ' A new selector is saved before any filter is applied, so the user has a
                    ' stored entry even when this post changes no filter.
                    If (selector Is Nothing) Then
                        selector = New clsSelector.clsSelectorData(state.UserName)
                        PostBusy = False
                        If (selector Is Nothing) Then Return "Error: creating storage for the view state failed"
                        gSelectors.Save(selector, clsSelector.D_or_E._Device)
                    End If
                    ' The first pass over the keys only reads what must be known before filters
                    ' are applied: device type string edits, the view key, and whether a filter
                    ' reset was asked for. Both passes skip the bookkeeping keys devices, action,
                    ' device_count and update_status.
                    If (Not parts Is Nothing) Then
                        If (parts.Count > 0) Then
                            For j = 0 To parts.Count - 1
                                key = HttpUtility.UrlDecode(parts.GetKey(j))
                                value = HttpUtility.UrlDecode(parts.Item(key).Trim)
                                If (value Is Nothing) Then value = ""
                                If (Not StringIsNullOrEmpty(key)) Then
                                    If (key <> "devices" AndAlso key <> "action" AndAlso key <> "device_count" AndAlso key <> "update_status") Then
                                        If (key.StartsWith("devicetypestring_")) Then
                                            'user changed device type string (can't be a filter since it is read only)
                                            Try
                                                ' 17 is the length of the devicetypestring_ prefix,
                                                ' so devicetypestring_57 yields 57. A ref that is
                                                ' not a number, or a device that cannot be found,
                                                ' throws, and the catch simply moves on to the next
                                                ' key.
                                                Dim sref As String = key.Substring(17)
                                                Dim iref As Integer = Convert.ToInt32(sref)
                                                Dim dv1 As Classes.DeviceClass = Global_Utils.GetDeviceByRef(iref)
                                                dv1.HSDevice_Type_String = value
                                                Continue For
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                        End If
                                        ' The key is compared trimmed and lower-cased, so ViewKey
                                        ' and viewkey both set the key. A value that is not a
                                        ' number falls back to -1, which means no view sort.
                                        If (key.Trim.ToLower = "viewkey") Then
                                            Try
                                                ForceViewSortKey = Convert.ToInt32(value.Trim)
                                            Catch ex As Exception
                                                ForceViewSortKey = -1
                                            End Try
                                            Continue For
                                        End If
                                        ' filter_reset only sets a flag. The reset is applied
                                        ' after the loop, so it wins over any filter close keys in
                                        ' the same post wherever they appear in the form order.
                                        If (key.Trim.ToLower = "filter_reset") Then
                                            bClearAllFilters = True
                                            Continue For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' A reset replaces all three selections with the single entry All, saves the
                    ' selector and marks the view for redraw. The second pass, which reads filter
                    ' keys, is skipped entirely in this case.
                    If (bClearAllFilters) Then
                        If (Not selector Is Nothing) Then
                            Dim sel(0) As String
                            sel(0) = "All"

                            'user selection entry sent an all selection (or old entry filters were removed)
                            selector.Select1 = sel
                            selector.Select2 = sel
                            selector.Select4 = sel
                            gSelectors.Save(selector, clsSelector.D_or_E._Device)
                            bUpdateView = True
                        End If
                    Else
                        ' The second pass reads finished multiselect entries. Their keys end in
                        ' .close and carry the view key between a prefix and that suffix. The
                        ' three prefixes differ after set_location, so a set_location2_ key never
                        ' matches the first branch, and the branches can be tested in any order.
                        If (Not parts Is Nothing) Then
                            If (parts.Count > 0) Then
                                For j = 0 To parts.Count - 1
                                    key = HttpUtility.UrlDecode(parts.GetKey(j))
                                    value = HttpUtility.UrlDecode(parts.Item(key).Trim)
                                    If (value Is Nothing) Then value = ""
                                    If (Not StringIsNullOrEmpty(key)) Then
                                        If (key <> "devices" AndAlso key <> "action" AndAlso key <> "device_count" AndAlso key <> "update_status") Then
                                            If (key.Trim.ToLower.StartsWith("set_location_") AndAlso key.Trim.ToLower.EndsWith(".close")) Then
                                                'user selection entry completed, get selection and set to this cell entry
                                                If (Not selector Is Nothing) Then
                                                    ' Example: set_location_12.close loses .close and
                                                    ' then its prefix, leaving 12, so ForceViewSortKey
                                                    ' becomes 12. An index that is not a number sets -1,
                                                    ' but the selection is still stored.
                                                    divdata = key.Trim.ToLower
                                                    divdata = Replace(divdata, ".close", "") 'will still contain the js index
                                                    divdata = Replace(divdata, "set_location_", "")
                                                    Try
                                                        ForceViewSortKey = Convert.ToInt32(divdata)
                                                    Catch ex As Exception
                                                        ForceViewSortKey = -1
                                                    End Try

                                                    ' Several choices arrive joined by |, so
                                                    ' Kitchen|Office sets Select1 to two entries, and
                                                    ' the split parts keep any spaces they had. A single
                                                    ' choice is trimmed and wrapped in a one-element
                                                    ' array.
                                                    If (Not value.Contains("|")) Then
                                                        Dim sel(0) As String
                                                        sel(0) = value.Trim
                                                        selector.Select1 = sel
                                                    Else
                                                        Dim sels() As String = Split(value, "|")
                                                        selector.Select1 = sels
                                                    End If
                                                    gSelectors.Save(selector, clsSelector.D_or_E._Device)
                                                    bUpdateView = True
                                                End If
                                            ElseIf (key.Trim.ToLower.StartsWith("set_location2_") AndAlso key.Trim.ToLower.EndsWith(".close")) Then
                                                'user selection entry completed, get selection and set to this cell entry
                                                If (Not selector Is Nothing) Then
                                                    ' This is the same parsing as the first location
                                                    ' filter, with the set_location2_ prefix; the result
                                                    ' goes to Select2.
                                                    divdata = key.Trim.ToLower
                                                    divdata = Replace(divdata, ".close", "") 'will still contain the js index
                                                    divdata = Replace(divdata, "set_location2_", "")
                                                    Try
                                                        ForceViewSortKey = Convert.ToInt32(divdata)
                                                    Catch ex As Exception
                                                        ForceViewSortKey = -1
                                                    End Try

                                                    If (Not value.Contains("|")) Then
                                                        Dim sel(0) As String
                                                        sel(0) = value.Trim
                                                        selector.Select2 = sel
                                                    Else
                                                        Dim sels() As String = Split(value, "|")
                                                        selector.Select2 = sels
                                                    End If
                                                    gSelectors.Save(selector, clsSelector.D_or_E._Device)
                                                    bUpdateView = True
                                                End If
                                            ElseIf (key.Trim.ToLower.StartsWith("type_filter_") AndAlso key.Trim.ToLower.EndsWith(".close")) Then
                                                'user selection entry completed, get selection and set to this cell entry
                                                If (Not selector Is Nothing) Then
                                                    ' The same parsing again, with the type_filter_
                                                    ' prefix; the result goes to Select4. When one post
                                                    ' holds several close keys, the last one processed
                                                    ' decides ForceViewSortKey.
                                                    divdata = key.Trim.ToLower
                                                    divdata = Replace(divdata, ".close", "") 'will still contain the js index
                                                    divdata = Replace(divdata, "type_filter_", "")
                                                    Try
                                                        ForceViewSortKey = Convert.ToInt32(divdata)
                                                    Catch ex As Exception
                                                        ForceViewSortKey = -1
                                                    End Try

                                                    If (Not value.Contains("|")) Then
                                                        Dim sel(0) As String
                                                        sel(0) = value.Trim
                                                        selector.Select4 = sel
                                                    Else
                                                        Dim sels() As String = Split(value, "|")
                                                        selector.Select4 = sels
                                                    End If
                                                    gSelectors.Save(selector, clsSelector.D_or_E._Device)
                                                    bUpdateView = True
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If

                    'get the forced view sort
                    ForceViewSort = Nothing
                    ' The cached view sort is fetched only for a positive key. A failed lookup
                    ' leaves it Nothing, which skips the redraw below and makes update_status
                    ' reload the whole page.
                    If (ForceViewSortKey >= 1) Then
                        Try
                            ForceViewSort = gSelectors.SDGet(ForceViewSortKey)
                        Catch ex As Exception
                            ForceViewSort = Nothing
                        End Try
                        'force change event (only the user so only this browser will see their change (won't work on LAN DASH versions with more than one)
                        If (Not ForceViewSort Is Nothing) Then
                            Dim ctnow As DateTime = DateTime.Now
                            ' Only the day of the month is compared. A view last accessed on
                            ' another day is redrawn even without a filter change: accessed at
                            ' 23:58 and posted at 00:02 gives different days, so bUpdateView
                            ' becomes True.
                            If (Not ctnow.Day = ForceViewSort.LastAccessed.Day) Then
                                bUpdateView = True
                            End If
                        End If
                        ' A redraw replaces three fragments: the selector strip with a hidden
                        ' ViewKey field in front of it, the table header, and the main content
                        ' built from the cached view sort. Each sits in its own Try, so one
                        ' failing builder does not stop the others.
                        If ((bUpdateView) AndAlso (Not ForceViewSort Is Nothing)) Then
                            Try
                                divToUpdate.Add("device_selectors", Web_UI_Util.AddHidden("ViewKey", ForceViewSort.DataKey.ToString) & vbCrLf & Web_UI_Util.GetStatusPage_Selectors(state.UserName, ForceViewSort.DataKey, clsSelector.D_or_E._Device, PAGE_NAME))
                            Catch ex As Exception

                            End Try
                            Try
                                divToUpdate.Add("devicetableheader", GetStatusPage_TableHeader(state.UserName))
                            Catch ex As Exception

                            End Try
                            Try
                                divToUpdate.Add("main_content", GetStatusPage_MainContent(state.UserName, ForceViewSort))
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                    ' dv is looked up once from m for every post that gets this far. A failed
                    ' lookup is swallowed and leaves dv Nothing.
                    If (Not action Is Nothing) Then
                        Try
                            dv = DeviceListSync.Item("K" + m.ToString)
                        Catch ex As Exception

                        End Try
                    End If

#End Region

#Region "Ajax file requests from the Upload File web page"

                    ' A non-empty dir parameter marks a request from the file selection tree. That
                    ' request returns its own HTML and never reaches the action switch, the
                    ' checkbox handling or the base class call.
                    If (parts("dir") <> "") Then
                        Dim sb As New StringBuilder
                        Dim url As String

                        ' ext may hold several patterns separated by commas. Without it every file
                        ' matches *.*.
                        Dim html_ext As String = "*.*"

                        ' Offloads extension checking to here for file filtering.
                        url = parts("dir")
                        If parts("ext") <> "" Then html_ext = HttpUtility.UrlDecode(parts("ext"))
                        Dim di As DirectoryInfo = Nothing

                        Try
                            ' Folders are listed before files. Each folder link's rel is the
                            ' posted dir followed by the folder name and a slash: dir images/ with
                            ' folder icons gives images/icons/.
                            di = New DirectoryInfo(FixPath(url))
                            sb.Append("<ul class=""jqueryFileTree"" style=""display: none;"">" & vbLf)
                            For Each d As DirectoryInfo In di.GetDirectories()
                                sb.Append("" & vbTab & "<li class=""directory collapsed""><a href=""#"" rel=""" & url & d.Name & "/"">" & d.Name & "</a></li>" & vbLf)
                            Next
                        Catch ex As Exception
                            ' A path that cannot be opened, such as a folder that does not exist,
                            ' is answered with an empty hidden list instead of an error. PostBusy
                            ' is cleared first because this return bypasses PostDone.
                            PostBusy = False
                            Return "<ul class=""jqueryFileTree"" style=""display: none;""></ul>" & vbCrLf
                        End Try

                        ' Each pattern is passed to GetFiles on its own, so *.png,*.jpg lists the
                        ' png files first and then the jpg files.
                        For Each sExt As String In Split(html_ext, ",")
                            For Each f As FileInfo In di.GetFiles(sExt)
                                Dim fileExt As String = ""
                                ' The extension without its dot becomes part of a CSS class:
                                ' photo.PNG gives fileExt *png and class ext_*png. A name with no
                                ' extension gets an empty suffix.
                                If f.Extension.Length > 1 Then
                                    fileExt = f.Extension.Substring(1).ToLower
                                    If Not fileExt.StartsWith("*") Then fileExt = "*" & fileExt
                                End If
                                ' Files whose names contain _64_64 are left out of the listing.
                                If (Not f.Name.Contains("_64_64")) Then
                                    sb.Append("" & vbTab & "<li class=""file ext_" & fileExt & """><a href=""#"" rel=""" & url & f.Name & """>" & f.Name & "</a></li>" & vbLf)
                                End If
                            Next
                        Next

                        sb.Append("</ul>" & vbCrLf)

                        PostBusy = False
                        Return sb.ToString
                    End If

#End Region

#Region "Inner code (not files tool)"

#Region "Start of Action Switch"

                    ' action comes from the posted action field and is empty when none was sent.
                    ' An empty action matches no case, so only the checkbox and page id handling
                    ' below runs.
                    Select Case action
                        ' The large image chooser opened under deveditdeviceimagelarge passes this
                        ' action and the device ref as its parameters.
                        Case "setdeviceimagepathlarge"
                            m = Convert.ToInt32(parts("ref"))
                            Dim sPath = parts("path")
                            If Not dv Is Nothing Then
                                Dim img1 As String = ""
                                Dim img2 As String = ""
                                ' A path starting with http is stored as given; any other path is
                                ' passed through FixPath first. In both cases GetDeviceImagePaths
                                ' is then called with the device and two scratch strings.
                                If sPath.ToLower.StartsWith("http") Then
                                    dv.HSImageLarge = sPath
                                    GetDeviceImagePaths(dv, img1, img2, True, True)
                                Else
                                    dv.HSImageLarge = FixPath(sPath)
                                    GetDeviceImagePaths(dv, img1, img2, True, True)
                                End If

                                ' The configuration and information panels are rebuilt after the
                                ' change, so the new image shows without a full page reload.
                                divToUpdate.Add("Configuration", DeviceConfig(dv, False, ThisUser))

                                divToUpdate.Add("Device_InformationID", DeviceInfo(dv))
                            End If

                        Case "setdeviceimagepathsmall"
                            m = Convert.ToInt32(parts("ref"))
                            Dim sPath = parts("path")
                            If Not dv Is Nothing Then
                                ' Unlike the large image, the small image path is stored exactly
                                ' as posted, with no FixPath step.
                                dv.HSImage = sPath
                                divToUpdate.Add("Configuration", DeviceConfig(dv, False, ThisUser))
                                divToUpdate.Add("Device_InformationID", DeviceInfo(dv))
                            End If

                        ' Applies a control posted from a device's control cell. The posted ref
                        ' and CAPIControl index select the control, the posted field values are
                        ' written into it, and CAPIControlHandler then carries it out.
                        Case "devicecontrol"
                            Dim DoError As Boolean = False
                            Dim setme As String = ""
                            Dim sliderPosted As Boolean = False
                            m = Convert.ToInt32(parts("ref"))
                            ' Only the first slider_ key is used. Its value goes through an
                            ' integer conversion before being kept as text, so 37 becomes 37 and a
                            ' value that is not a whole number fails the conversion.
                            For j = 0 To parts.Count - 1
                                key = parts.GetKey(j)
                                If (key.StartsWith("slider_")) Then
                                    setme = CStr(Convert.ToInt32(parts(key).Trim))
                                    sliderPosted = True
                                    Exit For
                                End If
                            Next
                            ' Reference 0 means no device, so nothing is controlled.
                            If (m = 0) Then Exit Select

                            Dim control As HomeSeerAPI.CAPI.CAPIControl = Nothing
                            Try
                                ' The posted CAPIControl value is the index of the control within
                                ' that device. A missing or bad index leaves control Nothing, and
                                ' the case ends without any message.
                                control = CAPICode.CAPIGetControlByRefAndIndex(m, Convert.ToInt32(parts("CAPIControl")))
                            Catch ex As Exception
                            End Try
                            If (control Is Nothing) Then Exit Select
                            If (sliderPosted) Then control.ControlValue = setme

                            ' Every posted key is checked, so one post can set both a numeric
                            ' value and a string on the same control. The prefix of the field name
                            ' decides which property is written.
                            For j = 0 To parts.Count - 1
                                key = parts.GetKey(j)
                                If (key.StartsWith("droplist") Or key.StartsWith("capi_action_radio_")) Then  'like the boolean thermostat modes
                                    value = parts.Item(key).Trim
                                    control.ControlValue = Convert.ToDouble(value)
                                ElseIf (key.StartsWith("textbox")) Then
                                    value = parts.Item(key).Trim
                                    ' For TextBox_Number controls an entry that is not a number
                                    ' sets the value to 0 and raises DoError. That flag later
                                    ' blocks the handler call and logs the bad value instead.
                                    If (control.ControlType = HomeSeerAPI.Enums.CAPIControlType.TextBox_Number) Then 'like thermostat setpoint
                                        Try
                                            control.ControlValue = Convert.ToDouble(value.Trim)
                                        Catch ex As Exception
                                            control.ControlValue = 0.0
                                            DoError = True
                                        End Try

                                    Else
                                        control.ControlString = value
                                    End If
                                ElseIf (key.StartsWith("multiselect") And key.EndsWith("close")) Then  'a tag field
                                    value = parts.Item(key)
                                    control.ControlStringList = value.Split("|"c)
                                ElseIf key.StartsWith("colorpicker") Then
                                    value = parts.Item(key)
                                    ' A color picker value is used only when it holds a comma, and
                                    ' only the part before the first comma is kept: ff0000,100
                                    ' stores ff0000. A value without a comma leaves ControlString
                                    ' unchanged.
                                    If value.Contains(",") Then
                                        value = value.Split(","c)(0)
                                        control.ControlString = value
                                    End If
                                End If
                            Next
                            ' The handler runs only when every posted value converted. Any result
                            ' other than All_Success is written to the monitor log as an error.
                            If Not control Is Nothing AndAlso (Not DoError) Then
                                If (CAPICode.CAPIControlHandler(control) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success) Then
                                    WriteMon("Error", "CAPIControlHandler reports a failure to carry out a control command(aa) - see the log for more information.", "", 0, "HomeSeer", 0, True)
                                End If
                            End If

                            If DoError Then
                                WriteMon("Error", "A CAPI device action for " & IIf(m > 0, DeviceName(m), "(Unknown Device)") & " could not be carried out because of a bad value in the CAPIControl object.", "", 0, "HomeSeer", 0, True)
                            End If

                        ' Reached from the confirmation dialog that devdelete shows for devices
                        ' owned by a plug-in; that dialog posts this action with the device ref.
                        ' For a root device every associated device is deleted first, then the
                        ' device itself, and the page reloads.
                        Case "dev_delete_confirmed"
                            If (dv.HSRelationship = Enums.eRelationship.Parent_Root) Then
                                For Each jj As Integer In dv.HSAssociatedDevices
                                    hsiface.DeleteDevice(jj)
                                Next
                            End If
                            hsiface.DeleteDevice(m)
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' A periodic status refresh. Each device in the cached view is compared
                        ' with its live values, and only the cells that changed are sent. Without
                        ' a usable view key or view sort, the whole page is reloaded instead.
                        Case "update_status"
                            If ForceViewSortKey < 1 Or (ForceViewSort Is Nothing) Then
                                pageCommands.Add("newpage", PAGE_NAME)
                                GoTo PostDone
                            End If
                            ' A different device count means devices were added or removed since
                            ' the page was drawn. Per-cell updates cannot show that, so the page
                            ' reloads: for example, the page posted 120 while the list now holds
                            ' 121.
                            If ((Convert.ToInt32(parts("device_count")) <> DeviceListSync.Count)) Then
                                pageCommands.Add("newpage", PAGE_NAME)
                            Else
                                Dim bDidSomething As Boolean = False
                                If (Not ForceViewSort Is Nothing) AndAlso (ForceViewSort.VDDCount > 0) Then
                                    For j = 0 To ForceViewSort.VDDCount - 1
                                        ViewSDD = ForceViewSort.VDDGetByIndex(j)
                                        ' View entries with refs below 1 are skipped. A listed ref
                                        ' that is no longer in the device list makes the page
                                        ' reload and stops the scan.
                                        If (ViewSDD.Ref >= 1) Then
                                            dv = Nothing

                                            dv = DeviceListSync.Item("K" + ViewSDD.Ref.ToString)
                                            If dv Is Nothing Then
                                                pageCommands.Add("newpage", PAGE_NAME)
                                                Exit For
                                            End If

                                            ' A device counts as changed when its value, string,
                                            ' last change time or invalid flag differs from what
                                            ' the view last sent.
                                            If dv.HSdevValue <> ViewSDD.Value Or dv.HSdevString <> ViewSDD.sString Or dv.HSLast_Change <> ViewSDD.Last Or dv.InvalidValue <> ViewSDD.InvalidValue Then
                                                Dim sb As New StringBuilder
                                                GetStatusPage_Status(dv, sb)
                                                divToUpdate.Add("dv_Status" & dv.HSRef.ToString, sb.ToString)
                                                divToUpdate.Add("dv_Control" & dv.HSRef.ToString, GetStatusPage_Control(dv))
                                                Dim s_ChangedAgo As String = ""
                                                ' An unknown last change time is shown as ten
                                                ' non-breaking spaces. Otherwise the formatted date
                                                ' is used.
                                                If (TimeLastChange(dv).Trim.ToLower = "unknown") Then
                                                    s_ChangedAgo = Web_UI_Util.AddNBSP(10)
                                                Else
                                                    s_ChangedAgo = FormatDate(dv.HSLast_Change, True)
                                                End If
                                                divToUpdate.Add("dv_Time" & dv.HSRef.ToString, s_ChangedAgo)

                                                ' The cached entry takes the values just sent, so
                                                ' the next refresh only reports later changes.
                                                ' VDDAdd stores the entry back into the view sort.
                                                ViewSDD.Value = dv.HSdevValue
                                                ViewSDD.sString = dv.HSdevString
                                                ViewSDD.Last = dv.HSLast_Change
                                                ViewSDD.InvalidValue = dv.InvalidValue
                                                Try
                                                    ForceViewSort.VDDAdd(ViewSDD)
                                                    bDidSomething = True
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        End If
                                    Next
                                    ' The view sort is saved once after the scan, and only when at
                                    ' least one entry was stored back.
                                    If (bDidSomething) Then
                                        Try
                                            gSelectors.SDAdd(ForceViewSort)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End If
                            ' The devicelist fragment is set to a query string with the current
                            ' device count, the view key and action=update_status. These are the
                            ' same fields this case reads.
                            divToUpdate.Add("devicelist", "device_count=" & DeviceListSync.Count.ToString & "&ViewKey=" & ForceViewSort.DataKey.ToString & "&action=update_status")
                            GoTo PostDone


                        ' Posted by the note dialog built for note_ page ids. The note is saved,
                        ' and the note icon span for that device is rebuilt.
                        Case "editnote"
                            If Not dv Is Nothing Then
                                Dim notetext As String = parts("notetext")
                                dv.HSUserNote = notetext
                                SaveDevice(dv)
                                divToUpdate.Add("noteimage_" & dv.HSRef.ToString, BuildUserNoteSpan(dv))
                            End If

                        ' Sets the categories of the checked devices. Each device found loses all
                        ' its categories and then gets every non-empty name from the |-joined
                        ' list: Lights|Outside assigns two categories. Cancel leaves both the
                        ' selection and the page as they are.
                        Case "PROCESS_CATEGORY"
                            If parts("Cancel") = "True" Then Exit Select
                            If parts("categorydisplay") IsNot Nothing Then
                                Dim myCats As String = parts("categorydisplay")
                                ' checkedDevices is shared across posts, so its SyncRoot is held
                                ' while it is walked. Its entries are plain refs that become
                                ' device list keys once K is put in front.
                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then
                                            gCategories.RemoveAllCategoriesFromDevice(dv.HSRef)
                                            If myCats.Contains("|") Then
                                                For Each cat1 As String In myCats.Split("|"c)
                                                    If cat1 <> "" Then
                                                        gCategories.AddCategoryToDevice(dv.HSRef, cat1)
                                                    End If
                                                Next
                                            Else
                                                gCategories.AddCategoryToDevice(dv.HSRef, myCats)
                                            End If
                                        End If
                                    Next
                                End SyncLock
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        Case "PROCESS_ACCESS"
                            If parts("Cancel") = "True" Then Exit Select
                            If parts("multiuseraccess") IsNot Nothing Then
                                ' The posted user list is stored as the access string on every
                                ' checked device. If a list of several names contains Any, every
                                ' checked device is then set to just Any: Any|guest becomes Any.
                                Dim myACCs As String = parts("multiuseraccess")
                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then
                                            dv.HSUserAccess = myACCs
                                        End If
                                    Next
                                End SyncLock

                                If myACCs.Contains("|") Then
                                    For Each ACC1 As String In myACCs.Split("|"c)
                                        If ACC1 <> "" Then
                                            If ACC1 = "Any" Then
                                                SyncLock checkedDevices.SyncRoot
                                                    For Each kk As String In checkedDevices
                                                        dv = DeviceListSync.Item("K" + kk)
                                                        If dv IsNot Nothing Then
                                                            dv.HSUserAccess = "Any"
                                                        End If
                                                    Next
                                                End SyncLock
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        Case "PROCESS_MOVE"
                            Dim sFinalLoc As String
                            ' Cancel skips the move but still clears the selection and reloads the
                            ' page. Category and access changes behave differently: there, cancel
                            ' leaves both untouched.
                            If parts("Cancel") <> "True" Then
                                Dim sLoc As String = parts("dl_location")
                                Dim TextLoc As String = parts("txt_location")
                                ' The typed location wins over the drop list. dl_location Kitchen
                                ' with an empty text field moves devices to Kitchen, while the
                                ' text Garage moves them to Garage whatever the drop list shows.
                                If TextLoc = "" Then
                                    sFinalLoc = sLoc
                                Else
                                    sFinalLoc = TextLoc
                                End If

                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then
                                            ' Each move is logged with the old and new value
                                            ' before the device is changed and saved.
                                            WriteMon("MultiDevice Move", "Old " & gLocLabel & ": " & dv.HSLocation & ", New " & gLocLabel & ": " & sFinalLoc & ", Device name is: " & dv.HSName, "", 0, "HomeSeer", 0, True)

                                            dv.HSLocation = sFinalLoc
                                            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                            LocationChange = True

                                            ' A device with automatic voice commands marks the
                                            ' batch, so voice commands are rebuilt once after all
                                            ' devices have moved.
                                            If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND) Then
                                                bDoSpeech = True
                                            End If

                                            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                        End If
                                    Next
                                End SyncLock
                                If LocationChange Then
                                    If (bDoSpeech) Then
                                        gSpeech.CreateVoiceCommands()
                                    End If
                                End If
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' The same flow as PROCESS_MOVE, but for the second location, with its own
                        ' form fields and its own voice flag.
                        Case "PROCESS_MOVE2"
                            Dim sFinalLoc As String
                            If parts("Cancel") <> "True" Then
                                Dim sLoc As String = parts("dl_location2")
                                Dim TextLoc As String = parts("txt_location2")
                                If TextLoc = "" Then
                                    sFinalLoc = sLoc
                                Else
                                    sFinalLoc = TextLoc
                                End If

                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then
                                            WriteMon("MultiDevice Move", "Old " & gLocLabel2 & ": " & dv.HSLocation2 & ", New " & gLocLabel2 & ": " & sFinalLoc & ", Device name is: " & dv.HSName, "", 0, "HomeSeer", 0, True)

                                            dv.HSLocation2 = sFinalLoc
                                            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                            LocationChange = True

                                            If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND) Then
                                                bDoSpeech2 = True
                                            End If

                                            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                        End If
                                    Next
                                End SyncLock
                                If LocationChange Then
                                    If (bDoSpeech2) Then
                                        gSpeech.CreateVoiceCommands()
                                    End If
                                End If
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Hides each checked device that is not hidden yet. Only those devices are
                        ' logged, saved and announced through SetConfigChangeEvent, so hiding an
                        ' already hidden device raises no change event.
                        Case "PROCESS_HIDE"
                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then

                                            ' Misc is a set of bits. And with HIDDEN gives 0 when
                                            ' the bit is clear, and Or then adds only that bit,
                                            ' leaving the other flags as they were.
                                            If ((dv.Misc And Enums.dvMISC.HIDDEN) <= 0) Then
                                                WriteMon("MultiDevice Hide", "Device: " & DeviceName(dv, False) & " is being hidden.", "", 0, "HomeSeer", 0, True)
                                                dv.Misc = dv.Misc Or Enums.dvMISC.HIDDEN
                                                AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                                SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.HSRef, Classes.Delete_Add_Change.Change, "Device Hidden")
                                            End If
                                            LocationChange = True

                                        End If
                                    Next
                                End SyncLock
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' The same pattern as PROCESS_HIDE, applied to the HIDE_IN_MOBILE bit.
                        Case "PROCESS_HIDE_MOBILE"
                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then

                                            If ((dv.Misc And Enums.dvMISC.HIDE_IN_MOBILE) <= 0) Then
                                                WriteMon("MultiDevice Hide from Mobile", "Device: " & DeviceName(dv, False) & " is being hidden from mobile views.", "", 0, "HomeSeer", 0, True)
                                                dv.Misc = dv.Misc Or Enums.dvMISC.HIDE_IN_MOBILE
                                                AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                                SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.HSRef, Classes.Delete_Add_Change.Change, "HIDE MOBILE")
                                            End If
                                            LocationChange = True

                                        End If
                                    Next
                                End SyncLock
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' The reverse of PROCESS_HIDE. Only devices with the bit set are changed,
                        ' and And Not removes just that bit.
                        Case "PROCESS_UNHIDE"
                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then

                                            If ((dv.Misc And Enums.dvMISC.HIDDEN) > 0) Then
                                                WriteMon("MultiDevice UnHide", "Device: " & DeviceName(dv, False) & " is being unhidden.", "", 0, "HomeSeer", 0, True)
                                                dv.Misc = dv.Misc And Not Enums.dvMISC.HIDDEN
                                                AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                                SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.HSRef, Classes.Delete_Add_Change.Change, "Device Unhidden")
                                            End If
                                            LocationChange = True

                                        End If
                                    Next
                                End SyncLock
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' The reverse of PROCESS_HIDE_MOBILE, with the same per-device checks.
                        Case "PROCESS_UNHIDE_MOBILE"
                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then

                                            If ((dv.Misc And Enums.dvMISC.HIDE_IN_MOBILE) > 0) Then
                                                WriteMon("MultiDevice Show in Mobile", "Device: " & DeviceName(dv, False) & " is being shown in mobile views.", "", 0, "HomeSeer", 0, True)
                                                dv.Misc = dv.Misc And Not Enums.dvMISC.HIDE_IN_MOBILE
                                                AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                                SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.HSRef, Classes.Delete_Add_Change.Change, "SHOW MOBILE")
                                            End If
                                            LocationChange = True

                                        End If
                                    Next
                                End SyncLock
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Creates one new device per checked device. Each is copied from its
                        ' source, placed in the chosen first location and given a fresh ref from
                        ' GenDevRef. The typed location wins over the drop list, as in a move.
                        Case "PROCESS_COPY"
                            Dim sFinalLoc As String
                            If parts("Cancel") <> "True" Then

                                Dim sLoc As String = parts("dl_location")
                                Dim TextLoc As String = parts("txt_location")
                                If TextLoc = "" Then
                                    sFinalLoc = sLoc
                                Else
                                    sFinalLoc = TextLoc
                                End If

                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then
                                            WriteMon("MultiDevice Copy", "Source: " & DeviceName(dv, False) & ", Destination location: " & sFinalLoc, "", 0, "HomeSeer", 0, True)

                                            Dim newDev As New Classes.DeviceClass
                                            CopyDeviceClass(newDev, dv)
                                            newDev.HSRef = GenDevRef()
                                            newDev.HSLocation = sFinalLoc
                                            ' Naming example: Lamp becomes Lamp Copy, then the
                                            ' loop tries Lamp Copy(1), Lamp Copy(2) and so on,
                                            ' until no device with that name exists in the copy's
                                            ' location pair. A source named Lamp Copy(3) keeps the
                                            ' text before Copy( and starts again at Lamp Copy(1).
                                            If (Not newDev.HSName.Contains(" Copy")) Then newDev.HSName &= " Copy"
                                            Dim i As Integer = 1
                                            Dim tname As String
                                            Dim jpos As Integer
                                            Do
                                                If (newDev.HSName.Contains(" Copy(")) Then
                                                    jpos = InStr(newDev.HSName, " Copy(")
                                                Else
                                                    jpos = InStr(newDev.HSName, " Copy")
                                                End If
                                                If jpos = 0 Then
                                                    tname = newDev.HSName & " Copy(" & i.ToString & ")"
                                                Else
                                                    ' InStr counts from 1, so jpos - 1 is the length of
                                                    ' the text before the marker: for Lamp Copy, jpos is
                                                    ' 5 and the base name is Lamp.
                                                    tname = newDev.HSName.Substring(0, jpos - 1) & " Copy(" & i.ToString & ")"
                                                End If
                                                If (Not DeviceExistsLocationName(newDev.HSLocation, newDev.HSLocation2, tname)) Then Exit Do
                                                ' The search stops once i passes 150, so at most 151
                                                ' names are tried, and the last one tried is used as
                                                ' it is.
                                                If (i > 150) Then Exit Do 'prevent a runaway loop
                                                i += 1
                                            Loop
                                            newDev.HSName = tname
                                            ' The new device is added to the live list first, then
                                            ' saved and announced as added.
                                            DV_Request(DeviceList_Request.Add_Device, newDev)

                                            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, newDev, 0)
                                            SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, newDev.HSRef, Classes.Delete_Add_Change.Add, "Device Added")
                                            LocationChange = True
                                            ' The voice flag is taken from the source device.
                                            If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND) Then
                                                bVoiceAdd = True
                                            End If
                                        End If
                                    Next
                                End SyncLock
                                If LocationChange Then
                                    If (bVoiceAdd) Then
                                        gSpeech.CreateVoiceCommands()
                                    End If
                                End If
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Cancel here also clears the selection and reloads the page before
                        ' leaving the case.
                        Case "PROCESS_DELETE"
                            If parts("Cancel") = "True" Then
                                checkedDevices.Clear()
                                pageCommands.Add("newpage", PAGE_NAME)
                                Exit Select
                            End If

                            SyncLock checkedDevices.SyncRoot
                                ' For each checked device the voice flag is noted before deletion.
                                ' A root device's associated devices are deleted first, then the
                                ' device itself through hsiface.
                                For Each s_index As String In checkedDevices
                                    If (s_index IsNot Nothing) Then
                                        dv = DeviceListSync.Item("K" + s_index)
                                        If dv IsNot Nothing Then
                                            If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND) Then
                                                bVoiceDel = True
                                            End If
                                            If (dv.HSRelationship = Enums.eRelationship.Parent_Root) Then
                                                For Each jj As Integer In dv.HSAssociatedDevices
                                                    hsiface.DeleteDevice(jj)
                                                Next
                                            End If
                                            hsiface.DeleteDevice(dv.HSRef)
                                            k += 1
                                            LocationChange = True
                                        End If
                                    End If
                                Next
                            End SyncLock

                            If LocationChange Then
                                If (bVoiceDel) Then
                                    gSpeech.CreateVoiceCommands()
                                End If
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Sets AUTO_VOICE_COMMAND on each checked device that lacks it. The log,
                        ' save and change event steps are the same as for hiding.
                        Case "PROCESS_ENABLEV"
                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then
                                            If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) <= 0) Then
                                                WriteMon("MultiDevice Enable Voice Control", "Device: " & DeviceName(dv, False) & " is enabled.", "", 0, "HomeSeer", 0, True)
                                                dv.Misc = dv.Misc Or Enums.dvMISC.AUTO_VOICE_COMMAND
                                                AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                                SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.HSRef, Classes.Delete_Add_Change.Change, "Device Voice Enabled")
                                            End If
                                            LocationChange = True

                                        End If
                                    Next
                                End SyncLock
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Clears AUTO_VOICE_COMMAND, but only on devices that have it set.
                        Case "PROCESS_DISABLEV"
                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each kk As String In checkedDevices
                                        dv = DeviceListSync.Item("K" + kk)
                                        If dv IsNot Nothing Then
                                            If ((dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) > 0) Then
                                                WriteMon("MultiDevice Disabe Voice Control", "Device: " & DeviceName(dv, False) & " is disable.", "", 0, "HomeSeer", 0, True)
                                                dv.Misc = dv.Misc And Not Enums.dvMISC.AUTO_VOICE_COMMAND
                                                AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, 0)
                                                SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.HSRef, Classes.Delete_Add_Change.Change, "Device Voice Disabled")
                                            End If
                                            LocationChange = True
                                        End If
                                    Next
                                End SyncLock
                            End If
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        Case "PROCESS_DVREF"
                            pageCommands.Add("popwarningmessage", "TBD")

                        ' Timer posts from the browser drive device polling in slices. Each post
                        ' polls queued devices for about one second, appends one progress line per
                        ' device to pollcontent, and sends stoptimer once the queue is empty.
                        ' pollBusy makes an overlapping post return at once.
                        Case "polling"
                            'prevent multiple entry since polling may take a long time to finish
                            If (pollBusy) Then Exit Select
                            pollBusy = True
                            Dim sw As New Stopwatch
                            Dim dvPoll As Classes.DeviceClass
                            Dim sb As New System.Text.StringBuilder

                            sw.Start()
                            Do
                                ' A queue that is missing or already empty stops the timer without
                                ' adding any output.
                                If (Not pollDeviceCollection Is Nothing) AndAlso (pollDeviceCollection.Count > 0) Then
                                    dvPoll = pollDeviceCollection.Dequeue
                                    If (Not dvPoll Is Nothing) Then
                                        ' The count shown is taken after the dequeue, so it is the
                                        ' number still waiting; the last device shows 0.
                                        sb.Append("<br>" & vbCrLf & pollDeviceCollection.Count.ToString & " @ " & RM.GS("Polling") & " <b>" & DeviceName(dvPoll, False) & "</b>")
                                        sb.Append(RM.GS("Stat") & gHSPI.PollPluginDevice(dvPoll) & ")")
                                    End If
                                    If (pollDeviceCollection.Count < 1) Then
                                        sb.Append("<br>Done<br>")
                                        pageCommands.Add("stoptimer", "")
                                        Exit Do
                                    End If
                                Else
                                    pageCommands.Add("stoptimer", "")
                                    Exit Do
                                End If
                            Loop While sw.ElapsedMilliseconds <= 1000

                            sw.Stop()
                            ' The text is sent as an appenddiv property, so each slice adds to
                            ' what earlier slices showed.
                            propertySet.Add("pollcontent", "appenddiv=" & sb.ToString)
                            pollBusy = False


                        ' Forwards a post from a plug-in's device configuration tab to that
                        ' plug-in. The plug-in is matched by plug-in name and instance name,
                        ' ignoring case, and receives the full raw Data. Its return value decides
                        ' whether to save and leave, leave, refresh the tab, or start a timer.
                        Case "pluginpost"
                            Dim ioobj As AbstractPluginHolder
                            Dim i As Integer
                            Dim sPlugIn As String = parts("plugin")
                            Dim sInstance As String = parts("instance")
                            If sInstance Is Nothing Then sInstance = ""
                            If (gHSPI.IOobjs Is Nothing) Then GoTo PostDone
                            Do While i < gHSPI.IOobjs.Count
                                ioobj = gHSPI.IOobjs.Values(i)
                                If Not ioobj Is Nothing AndAlso (ioobj.PluginName.ToLower = sPlugIn.ToLower And ioobj.InstanceName.ToLower = sInstance.ToLower) Then
                                    Try
                                        Dim devmailer As Enums.ConfigDevicePostReturn = gHSPI.PluginConfigDevicePost(sPlugIn, sInstance, dv, ThisUser, state.UserRights, Data)
                                        Select Case devmailer
                                            Case Enums.ConfigDevicePostReturn.DoneAndSave
                                                SaveDevice(dv)
                                                pageCommands.Add("stoptimer", "")
                                                pageCommands.Add("newpage", backto)
                                            Case Enums.ConfigDevicePostReturn.DoneAndCancelAndStay
                                                pageCommands.Add("stoptimer", "")
                                            Case Enums.ConfigDevicePostReturn.DoneAndCancel
                                                pageCommands.Add("stoptimer", "")
                                                pageCommands.Add("newpage", backto)
                                            Case Enums.ConfigDevicePostReturn.CallbackOnce
                                                Dim tplugin As String = ""
                                                ' The tab div id is the plug-in name with spaces
                                                ' turned into underscores, plus _ and the instance
                                                ' when there is one: My Plugin with instance Room 1
                                                ' gives My_Plugin_Room_1.
                                                If (sInstance <> "") Then
                                                    tplugin = sPlugIn.Replace(" ", "_") & "_" & sInstance.Replace(" ", "_")
                                                Else
                                                    tplugin = sPlugIn.Replace(" ", "_")
                                                End If

                                                Dim sreturn As String = gHSPI.GetPlugConfigDevice(ioobj.PluginName, ioobj.InstanceName, dv, ThisUser, state.UserRights, False)
                                                divToUpdate.Add(tplugin, BuildPluginDeviceTab(sreturn, m, ioobj.PluginName, ioobj.InstanceName))

                                                pageCommands.Add("stoptimer", "")
                                                'note: use the divtoupdate method
                                            Case Enums.ConfigDevicePostReturn.CallbackTimer
                                                ' The timer path names the div from the plug-in name
                                                ' alone and builds the tab with an empty instance.
                                                ' It then sends starttimerrunonce in place of
                                                ' stoptimer.
                                                Dim tplugin As String = sPlugIn.Replace(" ", "_")
                                                Dim sreturn As String = gHSPI.GetPlugConfigDevice(ioobj.PluginName, ioobj.InstanceName, dv, ThisUser, state.UserRights, False)
                                                divToUpdate.Add(tplugin, BuildPluginDeviceTab(sreturn, m, ioobj.PluginName, ""))

                                                pageCommands.Add("starttimerrunonce", "")
                                        End Select
                                    Catch ex As Exception
                                        ' A failure in one plug-in is logged, and the loop goes on
                                        ' to the remaining holders.
                                        WriteMon("Error", "Posting device config web page for plugin " & ioobj.PluginName & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                                    End Try
                                End If
                                i += 1
                            Loop
                            ' Jumping to PostDone skips postBackProcStatusGraphics for plug-in
                            ' posts.
                            GoTo PostDone

#End Region


                        ' Posted by the new category dialog. The device gets the category, and the
                        ' editor reopens, only when AddCategoryByName returns True for the posted
                        ' name.
                        Case "newcategory"
                            If (parts("category") Is Nothing) Then Exit Select
                            Dim cat As String = parts("category")
                            If (cat = "") Then Exit Select
                            If (gCategories.AddCategoryByName(parts("category"), "")) Then
                                gCategories.AddCategoryToDevice(dv.HSRef, cat)
                                pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")
                            End If
                        ' A new second location is stored only when it is not empty. Either way
                        ' the drop list div is rebuilt from dv for this user.
                        Case "newlocation2"
                            Dim location As String = parts("location2")
                            If (Not dv Is Nothing) And (location <> "") Then
                                dv.HSLocation2 = location
                            End If
                            Dim t As String = location2DropListDiv(dv, ThisUser)
                            divToUpdate.Add("location2droplist", t)
                        ' Unlike newlocation2, the first location is written even when the posted
                        ' text is empty.
                        Case "newlocation"
                            Dim location As String = parts("location")
                            If (Not dv Is Nothing) Then
                                dv.HSLocation = location
                            End If
                            Dim t As String = locationDropListDiv(dv, ThisUser)
                            divToUpdate.Add("locationdroplist", t)

                        ' Saves the device editor form. Each field is applied only when its key is
                        ' in the post, so a partial post leaves the other properties alone.
                        Case "edit_device"
                            ' A category selection counts only when both the value key and its
                            ' .close key arrive. It then replaces the device's whole category list
                            ' and reopens the editor.
                            If Not parts("categoryselect") Is Nothing AndAlso Not parts("categoryselect.close") Is Nothing Then
                                Dim scat As String() = parts("categoryselect").Split("|"c)
                                gCategories.RemoveAllCategoriesFromDevice(dv.HSRef)
                                For Each s1 As String In scat
                                    gCategories.AddCategoryToDevice(dv.HSRef, s1)
                                Next
                                pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")
                            End If

                            ' A user selection also needs its .close key. It replaces the access
                            ' string, and if a |-joined list contains Any, Any alone is stored.
                            If Not parts("userselect") Is Nothing AndAlso Not parts("userselect.close") Is Nothing Then
                                Dim users As String = parts("userselect")
                                dv.HSUserAccess = users
                                If (users.Contains("|")) Then
                                    For Each user1 As String In users.Split("|"c)
                                        If user1 <> "" Then
                                            If user1 = "Any" Then
                                                dv.HSUserAccess = "Any"
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If

                                pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")
                            End If
                            If (parts("devname") IsNot Nothing) Then dv.HSName = parts("devname")
                            If (parts("location2") IsNot Nothing) Then dv.HSLocation2 = parts("location2")
                            If (parts("location") IsNot Nothing) Then dv.HSLocation = parts("location")
                            If (parts("voice_command_text") IsNot Nothing) Then dv.HSVoiceCommand = parts("voice_command_text")

                            ' Each checkbox field posts checked when ticked; any other value
                            ' clears the bit, and a key that was not posted leaves the bit
                            ' unchanged.
                            If (parts("dvmisc_statusonly") IsNot Nothing) Then
                                If parts("dvmisc_statusonly") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.STATUS_ONLY)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.STATUS_ONLY)
                                End If
                            End If
                            ' Dimmable is a device property rather than a Misc bit, but it follows
                            ' the same checked rule.
                            If (parts("dvmisc_dimmable") IsNot Nothing) Then
                                If parts("dvmisc_dimmable") = "checked" Then
                                    dv.HSCan_Dim = True
                                Else
                                    dv.HSCan_Dim = False
                                End If
                            End If
                            If (parts("hide_device") IsNot Nothing) Then
                                If parts("hide_device") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.HIDDEN)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.HIDDEN)
                                End If
                            End If
                            If (parts("hide_device_mobile") IsNot Nothing) Then
                                If parts("hide_device_mobile") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.HIDE_IN_MOBILE)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.HIDE_IN_MOBILE)
                                End If
                            End If
                            If (parts("no_logging") IsNot Nothing) Then
                                If parts("no_logging") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.NO_LOG)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.NO_LOG)
                                End If
                            End If
                            If (parts("voice_command") IsNot Nothing) Then
                                If parts("voice_command") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.AUTO_VOICE_COMMAND)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.AUTO_VOICE_COMMAND)
                                End If
                            End If
                            If (parts("is_light") IsNot Nothing) Then
                                If parts("is_light") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.IS_LIGHT)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.IS_LIGHT)
                                End If
                            End If
                            If (parts("voice_confirm") IsNot Nothing) Then
                                If parts("voice_confirm") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.CONFIRM_VOICE_COMMAND)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.CONFIRM_VOICE_COMMAND)
                                End If
                            End If
                            If (parts("include_pf") IsNot Nothing) Then
                                If parts("include_pf") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.INCLUDE_POWERFAIL)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.INCLUDE_POWERFAIL)
                                End If
                            End If
                            If (parts("use_popup") IsNot Nothing) Then
                                If parts("use_popup") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.CONTROL_POPUP)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.CONTROL_POPUP)
                                End If
                            End If
                            If (parts("no_lastchange_update") IsNot Nothing) Then
                                If parts("no_lastchange_update") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
                                End If
                            End If

                            ' The device is saved here with the fields above, before the button
                            ' handling below may leave early.
                            If (PageId <> "devdelete") Then SaveDevice(dv)

                            ' PageId names the button or element that raised the post. The editor
                            ' buttons are handled only after the field values are stored.
                            Select Case PageId
                                ' Opens the file chooser on the current large image path, passing
                                ' action setdeviceimagepathlarge and the ref as its parameters.
                                ' The jump skips the code and address handling and the second
                                ' save.
                                Case "deveditdeviceimagelarge"
                                    Dim sImgLarge As String = ""
                                    Dim sImgSmall As String = ""
                                    Dim kvParams As New clsKeyValueCollection
                                    kvParams.Add("action", "setdeviceimagepathlarge")
                                    kvParams.Add("ref", parts("ref"))
                                    GetDeviceImagePaths(dv, sImgLarge, sImgSmall, False, False)
                                    BuildAndShowFileSelectionDialog(sImgLarge, "textinputdialog", PAGE_NAME, kvParams, 64, 64, False, False)
                                    GoTo PostDone
                                ' The small image chooser differs from the large one in its last
                                ' flag. It has no jump, so the code and address fields and the
                                ' second save still run.
                                Case "deveditdeviceimagesmall"
                                    Dim sImgLarge As String = ""
                                    Dim sImgSmall As String = ""
                                    Dim kvParams As New clsKeyValueCollection
                                    kvParams.Add("action", "setdeviceimagepathsmall")
                                    kvParams.Add("ref", parts("ref"))
                                    GetDeviceImagePaths(dv, sImgLarge, sImgSmall, False, False)
                                    BuildAndShowFileSelectionDialog(sImgSmall, "textinputdialog", PAGE_NAME, kvParams, 64, 64, False, True)
                                Case "deveditstatusgraphics"
                                    If dv IsNot Nothing Then
                                        pageCommands.Add("newpage", "editstatusvalue?dvref=" & dv.HSRef.ToString)
                                    End If
                                ' A device with a non-empty HSInterface belongs to a plug-in, so
                                ' it is only deleted after a dialog that posts
                                ' dev_delete_confirmed. Any other device is deleted at once and
                                ' the page reloads.
                                Case "devdelete"
                                    If dv IsNot Nothing Then
                                        If dv.HSInterface <> "" Then
                                            Dim deldialog As New StringBuilder
                                            deldialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                            deldialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Delete device", "Ok", -1, -1, False, False, False))
                                            deldialog.Append("<input  name='action' value='dev_delete_confirmed' type='hidden'>")
                                            deldialog.Append("<input  name='ref' value='" & CStr(m) & "' type='hidden'>")
                                            deldialog.Append("You are about to delete a device owned by a plug-in,<br>the plug-in may have its own interface to delete its devices.<br>If you are sure that it is safe to manually delete this device,<br>click OK.")
                                            deldialog.Append(FormEnd())
                                            divToUpdate.Add("dyndialog", deldialog.ToString)
                                            pageCommands.Add("opendialog", "dyndialog")
                                        Else
                                            hsiface.DeleteDevice(dv.HSRef)
                                            pageCommands.Add("newpage", PAGE_NAME)
                                        End If
                                    End If
                                ' devcancel deletes the device being edited before returning to
                                ' backto.
                                Case "devcancel"
                                    hsiface.DeleteDevice(dv.HSRef)
                                    pageCommands.Add("newpage", backto)
                                Case "devdone", "devdoneadvanced", "devdonestatusgraphics"
                                    pageCommands.Add("newpage", backto)
                                ' Each of the three but_new_ buttons builds a small form in
                                ' textinputdialog. Its hidden action field sends the submit to
                                ' newcategory, newlocation2 or newlocation, with the same ref.
                                Case "but_new_category"
                                    Dim catdialog As New StringBuilder
                                    catdialog.Append(FormStart("newcategory", "controlform", "post", ""))
                                    catdialog.Append("<input name='action' value='newcategory' type='hidden'>")
                                    catdialog.Append("<input name='ref' value='" & parts("ref") & "' type='hidden'>")
                                    catdialog.Append(Web_UI_Util.FormTextBox("Category:", "category", "", 40))
                                    catdialog.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "New Category", "Submit", -1, -1, False, False, False))
                                    catdialog.Append(FormEnd())
                                    divToUpdate.Add("textinputdialog", catdialog.ToString)
                                    pageCommands.Add("opendialog", "textinputdialog")
                                Case "but_new_location2"
                                    Dim locdialog As New StringBuilder
                                    locdialog.Append(FormStart("newlocation2", "controlform", "post", ""))
                                    locdialog.Append("<input name='action' value='newlocation2' type='hidden'>")
                                    locdialog.Append("<input name='ref' value='" & parts("ref") & "' type='hidden'>")
                                    locdialog.Append(Web_UI_Util.FormTextBox(gLocLabel2 & ":", "location2", "", 40))
                                    locdialog.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "Set Location", "Submit", -1, -1, False, False, False))
                                    locdialog.Append(FormEnd())
                                    divToUpdate.Add("textinputdialog", locdialog.ToString)
                                    pageCommands.Add("opendialog", "textinputdialog")
                                Case "but_new_location"
                                    Dim locdialog As New StringBuilder
                                    locdialog.Append(FormStart("newlocation", "controlform", "post", ""))
                                    locdialog.Append("<input name='action' value='newlocation' type='hidden'>")
                                    locdialog.Append("<input name='ref' value='" & parts("ref") & "' type='hidden'>")
                                    locdialog.Append(Web_UI_Util.FormTextBox(gLocLabel & ":", "location", "", 40))
                                    locdialog.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "Set Location", "Submit", -1, -1, False, False, False))
                                    locdialog.Append(FormEnd())
                                    divToUpdate.Add("textinputdialog", locdialog.ToString)
                                    pageCommands.Add("opendialog", "textinputdialog")
                            End Select

                            ' hc_drop and uc_drop come from the code selectors; a key that was not
                            ' posted becomes an empty string.
                            Dim hc_drop As String = ""
                            Dim uc_drop As String = ""
                            Try
                                hc_drop = parts("hc_drop")
                                uc_drop = parts("uc_drop")
                            Catch ex As Exception
                                hc_drop = ""
                                uc_drop = ""
                            End Try

                            If (hc_drop Is Nothing) Then hc_drop = ""

                            If (uc_drop Is Nothing) Then uc_drop = ""

                            ' Make sure something is filled out; a post without the code fields keeps the code
                            If (parts("hc_drop") IsNot Nothing Or parts("uc_drop") IsNot Nothing) AndAlso (String.IsNullOrEmpty(hc_drop.Trim()) Or String.IsNullOrEmpty(uc_drop.Trim())) Then
                                dv.HSCode = ""
                            Else
                                ' Make sure the strings are numerical values
                                If IsNumeric(uc_drop.Trim()) Then
                                    dv.HSCode = hc_drop.ToUpper() & uc_drop.Trim()
                                End If
                            End If

                            Dim mvar As String = dv.HSmvarAddress

                            Dim address As String = ""
                            Try
                                ' The address is written only when a dvaddress key exists in the
                                ' post, matched trimmed and lower-cased. A key with no value
                                ' stores an empty address.
                                For Each myaddr As String In parts.AllKeys
                                    If Not myaddr Is Nothing AndAlso myaddr.Trim.ToLower = "dvaddress" Then
                                        address = parts("dvaddress")
                                        If address Is Nothing Then address = ""
                                        dv.HSAddress = address
                                    End If
                                Next
                            Catch ex As Exception

                            End Try


                            ' A second save stores the code and address changes. Like the first
                            ' save, it is skipped for devdelete.
                            If PageId <> "devdelete" Then SaveDevice(dv)

                    End Select

#End Region

                    ' Tracks checkboxes. A key starting with chkop carries one device. A checked
                    ' value adds the device to checkedDevices and enables the actions list. Any
                    ' other value removes it, and removing the last device disables the list and
                    ' unticks the select-all box.
                    If (parts.Count > 0) Then
                        For j = 0 To parts.Count - 1
                            Try
                                key = parts.GetKey(j)
                                If (key IsNot Nothing) Then

                                    value = parts.Item(key).Trim
                                    'If we find a devicepicker event, work out if this was a check or uncheck event
                                    ' and add/remove the key from the checked devices object
                                    If key.StartsWith("chkop") Then
                                        ' chkop_ is six characters, so chkop_57_action becomes
                                        ' 57_action and then 57.
                                        Dim tempKey As String = key.Substring(6) ' gets ... from chkop_...
                                        tempKey = tempKey.Replace("_action", "") ' Gets the device ref back without the _action from the end
                                        If value = "checked" Then
                                            ' Contains keeps the same ref from being added twice
                                            ' when a checkbox posts checked again.
                                            If Not checkedDevices.Contains(tempKey) Then
                                                checkedDevices.Add(tempKey)
                                                propertySet.Add("devactions", "removeattr=disabled")
                                            End If
                                        Else
                                            checkedDevices.Remove(tempKey)
                                            If checkedDevices.Count = 0 Then
                                                propertySet.Add("devactions", "addattr=disabled=disabled")
                                                propertySet.Add("checkselect", "propclass=checked=false")
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If

                    ' Also get the all checkbox pressed?
                    If parts("checkall") IsNot Nothing Then
                        ' The select-all box rebuilds the selection from scratch. When checked, it
                        ' adds every ref of 1 or more in the cached view sort; without a view sort
                        ' the selection stays empty. When unchecked, it empties the selection and
                        ' disables the actions list.
                        checkedDevices.Clear()
                        If parts("checkall") = "checked" Then
                            propertySet.Add("checkselect", "propclass=checked=true")
                            propertySet.Add("devactions", "removeattr=disabled")

                            If Not ForceViewSort Is Nothing Then
                                If ForceViewSort.VDDCount > 0 Then
                                    For j = 0 To ForceViewSort.VDDCount - 1
                                        ViewSDD = ForceViewSort.VDDGetByIndex(j)
                                        If ViewSDD.Ref >= 1 Then
                                            checkedDevices.Add(ViewSDD.Ref.ToString)
                                        End If
                                    Next
                                End If

                            End If

                        Else
                            propertySet.Add("checkselect", "propclass=checked=false")
                            propertySet.Add("devactions", "addattr=disabled=disabled")
                        End If
                    End If

                    ' Do the page specific actions
                    ' These include Actions and UI changes
                    If (Not PageId Is Nothing) Then
                        ' Page id handling runs after the action switch, so one post can carry an
                        ' action and also name an element here.
                        Select Case PageId
                            Case "linked_device"
                                Try
                                    ' linked_device posts device|linked: 12|34 sets device 12's
                                    ' linked device to 34. A malformed value or unknown device is
                                    ' ignored.
                                    Dim linkeddv As String = parts("linked_device")
                                    dv = GetDeviceByRef(CInt(linkeddv.Split("|"c)(0)))
                                    dv.HSLinkedDevice = Convert.ToInt32(linkeddv.Split("|"c)(1))
                                Catch
                                End Try

                            ' The selected value of these drop lists is used directly as the page
                            ' to open.
                            Case "set_location"
                                pageCommands.Add("newpage", parts("set_location"))

                            Case "set_location2"
                                pageCommands.Add("newpage", parts("set_location2"))

                            Case "add_virtual_device"
                                pageCommands.Add("newpage", "/deviceutility?edit=1")
                                GoTo PostDone
                            ' The wide screen setting is a shared flag that the page reload picks
                            ' up.
                            Case "wide_screen_on"
                                gWideScreen = True
                                pageCommands.Add("newpage", "/deviceutility")
                            Case "wide_screen_off"
                                gWideScreen = False
                                pageCommands.Add("newpage", "/deviceutility")
                            Case "show_all"
                                pageCommands.Add("newpage", "/deviceutility?hidemarked=no")
                            Case "hide_marked"
                                pageCommands.Add("newpage", "/deviceutility?hidemarked=yes")
                            Case "poll_devices"
                                pageCommands.Add("newpage", "/deviceutility?polldevices=yes")
                            ' The grouping toggle is flipped and written to the settings store
                            ' before the reload, so it persists.
                            Case "group_physical"
                                groupPhysical = Not groupPhysical
                                SaveConfigSetting("HomeSeer", "Settings", "groupPhysical", groupPhysical.ToString, False, "")
                                pageCommands.Add("newpage", "/deviceutility")

                            ' The devactions drop list does not act by itself. Each choice builds
                            ' a confirmation form in dyndialog, and its hidden action field names
                            ' the PROCESS_ case that does the work on the next post. Counts in the
                            ' dialog titles come from checkedDevices at the time the dialog is
                            ' built.
                            Case "devactions"
                                ' Get the form ready for processing
                                Dim devactionsdialog As New StringBuilder
                                Select Case parts("devactions")
                                    Case "CATEGORY"
                                        'just set the category...we offload the edit to the category page
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        Dim catms As New clsJQuery.jqMultiSelect("categorydisplay", PAGE_NAME, False)
                                        catms.width = 200
                                        catms.label = "Select Category(s)"
                                        Dim allCats As String() = gCategories.GetAllCategories
                                        If (Not allCats Is Nothing) Then
                                            For Each cat As String In allCats
                                                If (Not cat Is Nothing) Then
                                                    catms.AddItem(cat, cat, False)
                                                End If
                                            Next
                                        End If
                                        devactionsdialog.Append(catms.Build)
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_CATEGORY' type='hidden'>")
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change Category", "Submit", -1, -1, True, True, False))
                                        devactionsdialog.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "ACCESS"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        Dim uams As New clsJQuery.jqMultiSelect("multiuseraccess", PAGE_NAME, False)
                                        uams.label = "Select User(s)"
                                        uams.AddItem("Any", "Any", False)
                                        For Each pair As DictionaryEntry In UserList
                                            Dim u As Users = CType(pair.Value, Users)
                                            Dim iright As Integer = u.Rights
                                            ' Users are listed unless their Rights value has the
                                            ' bit with value 2 set. Any is always offered first.
                                            If ((iright And 2) <> 2) Then
                                                uams.AddItem(u.username, u.username, False)
                                            End If
                                        Next
                                        devactionsdialog.Append(uams.Build)
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_ACCESS' type='hidden'>")
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change User Access", "Submit", -1, -1, True, True, False))
                                        devactionsdialog.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "MOVE"
                                        Dim locations As String
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change " & gLocLabel & " for " & checkedDevices.Count.ToString & " device(s)", "Submit", -1, -1, True, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_MOVE' type='hidden'>")
                                        devactionsdialog.Append("Select an existing " & gLocLabel & " or enter a new " & gLocLabel & ":<br><br>")
                                        Dim ddl As New clsJQuery.jqDropList("dl_location", PAGE_NAME, False)
                                        Dim sl As New SortedList
                                        Dim sl2 As New SortedList
                                        Dim sl3 As New SortedList
                                        ' SetLocationsList fills three sorted lists. The first one
                                        ' feeds this drop list, and entries equal to all, in any
                                        ' case, are left out so they cannot be chosen as a target.
                                        SetLocationsList(sl, sl2, sl3, ThisUser, True)
                                        For Each kv As DictionaryEntry In sl
                                            locations = CStr(kv.Value)
                                            If locations.ToLower <> "all" Then
                                                ddl.AddItem(locations, CStr(kv.Value), False)
                                            End If
                                        Next
                                        devactionsdialog.Append(ddl.Build)
                                        devactionsdialog.Append(Web_UI_Util.FormTextBox("", "txt_location", "", 40))
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "MOVE2"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change " & gLocLabel2 & " for " & checkedDevices.Count.ToString & " device(s)", "Submit", -1, -1, True, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_MOVE2' type='hidden'>")
                                        devactionsdialog.Append("Select an existing " & gLocLabel2 & " or enter a new " & gLocLabel2 & ":<br><br>")
                                        Dim ddl2 As New clsJQuery.jqDropList("dl_location2", PAGE_NAME, False)
                                        Dim sl1 As New SortedList
                                        Dim sl2 As New SortedList
                                        Dim sl3 As New SortedList
                                        SetLocationsList(sl1, sl2, sl3, ThisUser, True)
                                        ' The second list is used for the second location as it
                                        ' comes, with no all entry removed.
                                        For Each kv As DictionaryEntry In sl2
                                            ddl2.AddItem(CStr(kv.Value), CStr(kv.Value), False)
                                        Next
                                        devactionsdialog.Append(ddl2.Build)
                                        devactionsdialog.Append(Web_UI_Util.FormTextBox("", "txt_location2", "", 40))
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "HIDE"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Hide selected device(s)", "Ok", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_HIDE' type='hidden'>")
                                        devactionsdialog.Append("Click Ok to mark all selected devices as hidden.")
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "HIDE_MOBILE"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Hide selected device(s) from mobile", "Ok", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_HIDE_MOBILE' type='hidden'>")
                                        devactionsdialog.Append("Click Ok to hide all selected devices from mobile views.")
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "UNHIDE"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "UnHide selected device(s)", "Ok", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_UNHIDE' type='hidden'>")
                                        devactionsdialog.Append("Click Ok to unmark all selected devices as hidden.")
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "UNHIDE_MOBILE"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "UnHide selected device(s) from Mobile", "Ok", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_UNHIDE_MOBILE' type='hidden'>")
                                        devactionsdialog.Append("Click Ok to show all selected devices in mobile views.")
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "COPY"
                                        Dim locations As String
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        ' The copy dialog offers the same first-location choices
                                        ' as MOVE and posts PROCESS_COPY.
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Copy " & checkedDevices.Count.ToString & " device(s)", "Submit", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_COPY' type='hidden'>")
                                        devactionsdialog.Append("Select an existing location to copy to or enter a new location:<br><br>")
                                        Dim ddl As New clsJQuery.jqDropList("dl_location", PAGE_NAME, False)
                                        Dim sl As New SortedList
                                        Dim sl1 As New SortedList
                                        Dim sl2 As New SortedList
                                        SetLocationsList(sl, sl1, sl2, ThisUser, True)
                                        For Each kv As DictionaryEntry In sl
                                            locations = CStr(kv.Value)
                                            If locations.ToLower <> "all" Then
                                                ddl.AddItem(locations, CStr(kv.Value), False)
                                            End If
                                        Next
                                        devactionsdialog.Append(ddl.Build)
                                        devactionsdialog.Append(Web_UI_Util.FormTextBox("", "txt_location", "", 40))
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "DELETE"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Delete selected device(s)", "Ok", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_DELETE' type='hidden'>")
                                        devactionsdialog.Append("Click Ok to delete all selected devices.")
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "DVREF"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "View event references", "Ok", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_DVREF' type='hidden'>")
                                        devactionsdialog.Append("Click Ok to view events that reference the selected devices.")
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "ENABLEV"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Enable selected device(s) for voice control", "Ok", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_ENABLEV' type='hidden'>")
                                        devactionsdialog.Append("Click Ok to enable all selected devices as controllable by voice.")
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "DISABLEV"
                                        devactionsdialog.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        devactionsdialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Disable selected device(s) for voice control", "Ok", -1, -1, False, True, False))
                                        devactionsdialog.Append("<input  name='action' value='PROCESS_DISABLEV' type='hidden'>")
                                        devactionsdialog.Append("Click Ok to disable all selected devices are being controllable by voice.")
                                        devactionsdialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", devactionsdialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                End Select
                                ' Every devactions choice ends here, which skips
                                ' postBackProcStatusGraphics.
                                GoTo PostDone

                            Case Else
                                ' note_ ids carry the device ref after five characters: note_57
                                ' opens a note editor for device 57, filled with its current note,
                                ' that posts editnote. An unknown ref opens nothing.
                                If PageId.StartsWith("note_") Then
                                    Dim dialog As New StringBuilder
                                    m = CInt(PageId.Substring(5))
                                    Dim instance_dv As Classes.DeviceClass = DeviceListSync.Item("K" + CStr(m))

                                    If (Not instance_dv Is Nothing) Then
                                        dialog.Append(FormStart("devicenote", "controlform", "post", ""))
                                        dialog.Append("<input name='ref' value='" & m.ToString & "' type='hidden'>")
                                        dialog.Append("<input name='action' value='editnote' type='hidden'>")
                                        dialog.Append(Web_UI_Util.FormTextArea("", "notetext", instance_dv.HSUserNote, 8, 40, False))
                                        dialog.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Edit Note", "Submit", -1, -1, False, False, False))
                                        dialog.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", dialog.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")
                                    End If

                                End If
                        End Select
                    End If
                End If

                ' Every post that did not jump to PostDone or return early is also passed to the
                ' status graphics handler with the same data.
                postBackProcStatusGraphics(state, Data)
            End If
PostDone:
            ' PostDone is the common exit for the GoTo jumps. The flag is cleared here on every
            ' path that gets this far.
            PostBusy = False

        Catch ex As Exception
            PostBusy = False
            ' Any unhandled exception is logged with its message, and the post still gets the base
            ' class result below.
            WriteMon("Error", "In device utility postback: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        ' The caller gets the base class postBackProc result for the same state and data.
        Return MyBase.postBackProc(state, Data)
    End Function

#End Region

End Class
