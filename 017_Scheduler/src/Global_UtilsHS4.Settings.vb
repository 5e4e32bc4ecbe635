' Helper functions that page templates call from the web and setup pages. They cover camera
' recordings, user access checks, the setup tabs, license text, setting values, location and
' config lists, bridges to plugin functions and properties, and category data. Most of them read
' shared globals such as gExePath, UserList and getVar, and catch their own exceptions so that a
' template gets an empty value instead of an error. recordings_list also deletes expired capture
' files and updates the shared _video_to_play and recordings state. setup_tabs reads
' setup_tab_selected_id and sets it to "general" when it is empty.
Imports System.IO
Imports System.Text
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports Scriban.Runtime

Partial Module Global_UtilsHS4
    Partial Public Class functions

#Region "Recordings"
        ''' <summary>
        ''' Each *.json file in the captures folder is a sidecar that is deserialized into a
        ''' FileDesc, and it counts only if the video named by its Filename exists. Expired
        ''' recordings are deleted and skipped. When sday is Nothing, every remaining recording is
        ''' returned; otherwise only those that start on that calendar day are returned, newest
        ''' first.
        ''' </summary>
        Public Shared Function recordings_list(ByVal sday As String) As List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
            Try
                Dim found As New List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
                Dim files = Directory.EnumerateFiles(FixPath(gExePath & "\html\captures"), "*.json")
                Dim recordingx As HSPI_HSTOUCH.FoscamFinder.FileDesc
                Dim MySettings As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings()
                MySettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.None
                MySettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                MySettings.DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Ignore
                Dim daytocheck As Date
                ' An unparseable sday falls back to today. When sday is Nothing this value is
                ' never used, because that branch returns everything.
                If Not Date.TryParse(sday, daytocheck) Then daytocheck = Date.Now
                For Each json_file As String In files
                    ' The inner Try isolates each sidecar, so one malformed JSON file or a bad
                    ' Filename skips only that recording.
                    Try
                        recordingx = Newtonsoft.Json.JsonConvert.DeserializeObject(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)(File.ReadAllText(json_file), MySettings)
                        Dim video_file As String = FixPath(gExePath & "\html\captures\" & recordingx.Filename)
                        If File.Exists(video_file) Then
                            ' The comparison is strict. With gMaxDaysToKeepRecordings = 7, a
                            ' recording from 8.5 days ago gives 8.5 > 7 and is deleted, while one
                            ' from exactly 7.0 days ago is kept.
                            If Date.Now.Subtract(recordingx.StartTime).TotalDays > gMaxDaysToKeepRecordings Then
                                ' jus delete the file here
                                Try
                                    File.Delete(video_file)
                                Catch ex As Exception
                                End Try
                                ' The sidecar and thumbnail paths come from swapping the .mp4
                                ' extension of the video path. Each delete has its own Try, so a
                                ' failure on one file does not stop the others.
                                Try
                                    File.Delete(video_file.Replace(".mp4", ".json"))
                                Catch ex As Exception
                                End Try
                                Try
                                    File.Delete(video_file.Replace(".mp4", ".jpg"))
                                Catch ex As Exception
                                End Try
                                Continue For
                            End If
                            ' The day filter compares year, month and day only, so the time of day
                            ' does not matter. For example, 23:59 on the requested date still
                            ' matches.
                            If sday Is Nothing Then
                                ' Return everything
                                found.Add(recordingx)

                            Else
                                ' Return only the recordings of the requested day

                                If recordingx.StartTime.Year = daytocheck.Year And recordingx.StartTime.Month = daytocheck.Month And recordingx.StartTime.Day = daytocheck.Day Then
                                    found.Add(recordingx)
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' Sorting descending puts the latest recording at index 0, which is the one chosen
                ' as the default video below.
                Dim ordered_by = found.OrderByDescending(Function(e) e.StartTime)
                Dim ordered_list = ordered_by.ToList()
                ' Only day-filtered calls change the shared _video_to_play and recordings state; a
                ' call with Nothing leaves both as they were. An empty day resets them to "" and
                ' an empty list, so no older day's video stays selected.
                If sday IsNot Nothing Then
                    ' update video_to_play and recordings list
                    Try
                        If ordered_list.Count > 0 Then
                            _video_to_play = ordered_list(0).Filename
                            recordings = ordered_list
                        Else
                            _video_to_play = ""
                            recordings = New List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
                        End If
                    Catch ex As Exception
                        _video_to_play = ""
                        recordings = New List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
                    End Try
                End If
                Return ordered_list
            Catch ex As Exception

            End Try
            ' This is reached only when the outer block fails, for example when the captures
            ' folder cannot be enumerated. Callers get Nothing here rather than an empty list.
            Return Nothing
        End Function
#End Region
        ''' <summary>
        ''' The device's HSUserAccess is a "|"-separated list of user names, matched
        ''' case-insensitively. For example, "admin|guest" with user "Guest" yields "checked", the
        ''' literal attribute for an HTML checkbox. A non-numeric ref or an unknown device yields
        ''' "".
        ''' </summary>
        Public Shared Function user_has_access(ByVal ref As String, ByVal user As String) As String
            Try
                Dim d As Scheduler.Classes.DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If d IsNot Nothing Then
                    Dim users() As String = d.HSUserAccess.Split("|"c)
                    For Each u As String In users
                        If u.ToLower = user.ToLower Then Return "checked"
                    Next
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' This differs from user_has_access in two ways. It returns "checked" at once when
        ''' CheckUserAccess(2) passes, without looking at the device at all; 2 is the same value
        ''' users_list reads as the isadmin bit. A device entry of "any" also grants display to
        ''' every user.
        ''' </summary>
        Public Shared Function user_has_access_for_display(ByVal ref As String, ByVal user As String) As String
            Try
                If CheckUserAccess(2) Then Return "checked"
                Dim d As Scheduler.Classes.DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If d IsNot Nothing Then
                    Dim users() As String = d.HSUserAccess.Split("|"c)
                    For Each u As String In users
                        If u.ToLower = user.ToLower Or u.ToLower = "any" Then Return "checked"
                    Next
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Each non-null Users entry is decoded from two bit masks into a clsuser. Rights bits are
        ''' 1 guest, 2 admin, 4 use_local and 8 normal; rights 10 (8+2) sets isnormal and isadmin.
        ''' The function name serves as the return variable, so an exception returns the users
        ''' collected so far.
        ''' </summary>
        Public Shared Function users_list() As List(Of Scheduler.Global_UtilsHS4.functions.clsuser)
            users_list = New List(Of Scheduler.Global_UtilsHS4.functions.clsuser)
            Try

                ' The index starts at 0 and advances only for users that are added, so it matches
                ' each user's position in the returned list, not in UserList.
                Dim i As Integer
                For Each de As DictionaryEntry In UserList
                    Dim u As New Global_UtilsHS4.functions.clsuser()
                    Dim user As Users = de.Value
                    If user Is Nothing Then Continue For

                    Dim rights As Integer = user.Rights

                    If (rights And 1) > 0 Then u.isguest = True
                    If (rights And 8) > 0 Then u.isnormal = True
                    If (rights And 2) > 0 Then u.isadmin = True

                    If (rights And 4) <> 0 Then
                        u.use_local = True
                    End If

                    u.name = user.username

                    ' Page access bits map 1 events, 2 counters, 4 log, 8 cameras, 16 device
                    ' control and 32 plugin management. For example, page_access 12 grants log and
                    ' camera access.
                    If (user.page_access And 1) <> 0 Then u.event_access = True
                    If (user.page_access And 2) <> 0 Then u.counters_access = True
                    If (user.page_access And 4) <> 0 Then u.log_access = True
                    If (user.page_access And 8) <> 0 Then u.camera_access = True
                    If (user.page_access And 16) <> 0 Then u.device_control = True
                    If (user.page_access And 32) <> 0 Then u.plugin_management = True
                    u.index = i
                    users_list.Add(u)

                    i += 1
                Next
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Exposes CheckUserAccess with an explicit user name, so templates can test any rights
        ''' value for any user.
        ''' </summary>
        Public Shared Function user_access_by_rights(ByVal rights As Integer, ByVal user As String) As Boolean
            Return CheckUserAccess(rights, user)
        End Function
        ''' <summary>
        ''' Each KeyPairs entry holds a ColorPair whose filter keyword and color style are copied
        ''' together with the entry's key as text. An exception returns the entries gathered so far.
        ''' </summary>
        Public Shared Function log_colors_list() As List(Of Scheduler.Global_UtilsHS4.functions.logcolor)
            log_colors_list = New List(Of Scheduler.Global_UtilsHS4.functions.logcolor)
            Try
                For Each cph As DictionaryEntry In gLogSystem.KeyPairs
                    Dim cp As clsLogging.ColorPair = cph.Value
                    Dim c As New Global_UtilsHS4.functions.logcolor
                    c.keyword = cp.Filter
                    c.color_hex = cp.ColorStyle
                    c.key = CStr(cph.Key)
                    log_colors_list.Add(c)
                Next
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Builds the nine setup tabs in a fixed order and marks the one matching
        ''' setup_tab_selected_id. An id that matches no tab leaves every tab unselected.
        ''' </summary>
        Public Shared Function setup_tabs() As List(Of Scheduler.Global_UtilsHS4.functions.tabitem)
            Dim d As New List(Of Scheduler.Global_UtilsHS4.functions.tabitem)
            Try
                Dim t As New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "General"
                t.id = "general"
                ' Only the first tab checks for an empty selection, defaulting it to "general" and
                ' writing that back to the shared variable so later requests keep it.
                If setup_tab_selected_id = "" Then setup_tab_selected_id = "general"
                ' selected is a string rather than a Boolean: True.ToString gives "True",
                ' lowercased to "true" for direct use in template markup.
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
                t = New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "Users"
                t.id = "users"
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
                t = New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "Categories"
                t.id = "categories"
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
                t = New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "Network"
                t.id = "network"
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
                t = New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "Email"
                t.id = "email"
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
                t = New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "Cameras"
                t.id = "cameras"
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
                t = New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "Voice"
                t.id = "voice"
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
                t = New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "Custom"
                t.id = "custom"
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
                t = New Scheduler.Global_UtilsHS4.functions.tabitem
                t.name = "Labs"
                t.id = "labs"
                If t.id = setup_tab_selected_id Then t.selected = True.ToString.ToLower Else t.selected = False.ToString.ToLower
                d.Add(t)
            Catch ex As Exception

            End Try
            Return d
        End Function
        ''' <summary>
        ''' A registration status of 2 appends the trial suffix, as in "Licensed as &lt;edition&gt;
        ''' (LicenseID=5) (Trial Mode with 12 days left)". If any lookup throws, the function
        ''' returns Nothing, because the return variable was never assigned.
        ''' </summary>
        Public Shared Function licenseinfo() As String
            Try
                Dim info As String = "Licensed as " & clsRegister.GetHSEditionString() & " (LicenseID=" & clsRegister.GetLicenseID("hs4").ToString & ")"
                If clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = 2 Then
                    info = info & " (Trial Mode with " & clsRegister.DaysLeftOnTrial("hs4").ToString & " days left)"
                End If
                licenseinfo = info
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Returns "checked" only when the setting converts to True. A false value and a failed
        ''' conversion both give "", and a failure is also written to the console.
        ''' </summary>
        Public Shared Function get_setting_bool(ByVal setting As String) As String
            Try
                If CType(getVar(setting), Boolean) = True Then
                    Return "checked"
                End If
            Catch ex As Exception
                Console.WriteLine("Error in get_setting_bool: " & ex.Message)
            End Try
            Return ""
        End Function
        Public Shared Function get_setting_text(ByVal setting As String) As String
            Try
                ' The value is HTML-encoded so a stored setting can be placed inside form markup.
                Return System.Web.HttpUtility.HtmlEncode(CType(getVar(setting), String))
            Catch ex As Exception
                Console.WriteLine("Error in get_setting_text: " & ex.Message)
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' A failed conversion returns 0, which callers cannot tell apart from a stored 0.
        ''' </summary>
        Public Shared Function get_setting_int(ByVal setting As String) As Integer
            Try
                Return CType(getVar(setting), Integer)
            Catch ex As Exception
                Console.WriteLine("Error in get_setting_int: " & ex.Message)
            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Returns the raw setting text without the HTML encoding that get_setting_text applies.
        ''' </summary>
        Public Shared Function get_setting_text_w_file(ByVal setting As String, ByVal file As String) As String
            Try
                Return CType(getVar(setting), String)
            Catch ex As Exception
                Console.WriteLine("Error in get_setting_text: " & ex.Message)
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Builds the toggle markup for a Boolean setting, using the setting name as both id and
        ''' name. The "checked" text from get_setting_bool and the optional disabled flag are
        ''' appended inside the input tag before "/&gt;". The label is inserted as-is, so it may
        ''' carry markup.
        ''' </summary>
        Public Shared Function hs_checkbox_setting(ByVal setting As String, ByVal label As String, Optional ByVal disabled As Boolean = False) As String
            Try
                Dim sb As New StringBuilder

                sb.Append("<div class='hs-toggle'>")
                sb.Append("<span class='hs-toggle-control'><span class='form-check form-check-inline hs-toggle-checkbox'>")
                sb.Append("<input type='checkbox' class='form-check-input' id='" & setting & "' name='" & setting & "' " + get_setting_bool(setting))
                If disabled Then
                    sb.Append(" disabled")
                End If
                sb.Append("/>")
                sb.Append("<label class='form-check-label hs-toggle-checkbox-label' for='" & setting & "'></label>")
                sb.Append("</span></span>")
                sb.Append("<label class='hs-toggle-text' for='" & setting & "'>" & label & "</label>")
                sb.Append("</div>")

                Return sb.ToString()
            Catch ex As Exception

            End Try
            Return ""
        End Function
        Public Shared Function geolocations() As List(Of String)
            Dim li As New List(Of String)
            li.Add("(Manually enter Latitude and Longitude)")

            Try
                Dim loc_file As String = ""
                If FileExists(FixPath(gExePath & "\Config\locations.csv")) Then
                    loc_file = FixPath(gExePath & "\Config\locations.csv")
                ElseIf FileExists(FixPath(gExePath & "\Config\us.txt")) Then
                    loc_file = FixPath(gExePath & "\Config\us.txt")
                ElseIf FileExists(FixPath(gExePath & "\us.txt")) Then
                    loc_file = FixPath(gExePath & "\us.txt")
                Else
                    WriteMon("Error", "Cannot find the locations file in the config folder ""locations.csv"", locations will not be available in setup. ", "", 0, "HomeSeer", 0, True)
                    Return li
                End If

                Dim loclist As String = File.ReadAllText(loc_file)
                If loclist <> "" Then

                    ' Lines are split on LF and any CR is removed, so both LF and CRLF files load.
                    ' Lines starting with "version" in any case are skipped, while empty lines,
                    ' such as after a trailing newline, are still added.
                    Dim locs() As String = loclist.Split(vbLf)
                    For Each l As String In locs
                        l = l.Replace(vbCr, "")
                        l = l.Replace(vbLf, "")
                        If l.ToLower.StartsWith("version") Then Continue For
                        li.Add(l)
                    Next
                End If

            Catch ex As Exception
                Console.WriteLine("Error in locations: " & ex.Message)
            End Try
            Return li
        End Function

        ''' <summary>
        ''' Lists configurations under Data: directories named *.json come first, then .hsd files
        ''' prefixed with "(Import) ", with energy.hsd excluded whatever its case.
        ''' </summary>
        Public Shared Function configlist() As List(Of String)
            Dim li As New List(Of String)
            Try
                Dim d As New System.IO.DirectoryInfo(FixPath(gExePath & "\Data"))
                ' JSON Directories 
                For Each di As System.IO.DirectoryInfo In d.GetDirectories("*.json")
                    li.Add(di.Name)
                Next
                ' Legacy Import Files
                For Each fi As System.IO.FileInfo In d.GetFiles("*.hsd")
                    If fi.Name.ToLower = "energy.hsd" Then Continue For
                    li.Add("(Import) " & fi.Name)
                Next
            Catch ex As Exception

            End Try
            Return li
        End Function
        Public Shared Function current_config() As String
            Try
                Return IO.Path.GetFileName(gConfigFilename)
            Catch ex As Exception

            End Try
            Return "Not Set"
        End Function
        ''' <summary>
        ''' The Scriban ScriptArray is copied into an Object array for PluginFunction. An empty
        ''' array leaves parms as Nothing, and an unknown plugid returns "".
        ''' </summary>
        Public Shared Function plugin_function(ByVal plugid As String, ByVal func As String, ByVal scrparms As ScriptArray) As Object
            Dim parms() As Object = Nothing
            Try
                Dim i As Integer
                If scrparms.Count > 0 Then
                    ReDim parms(scrparms.Count - 1)
                    For Each p As Object In scrparms
                        parms(i) = p
                        i = i + 1
                    Next
                End If
                Dim hspi As ModernPluginHolder = gHSPI.GetV2PluginByID(plugid)
                If hspi IsNot Nothing Then
                    Return hspi.PluginFunction(func, parms)
                End If
                Return ""
            Catch ex As Exception
                ' On error, parms?.Length logs an empty count when no array was built.
                WriteMon(ELogType.Error, plugid, String.Format("Error while executing plugin_function {0} with {1} parameters : {2}", func, parms?.Length, ex.Message))
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Parameters are passed only when the array is non-empty, otherwise Nothing. The result
        ''' goes through CStr, so templates always receive text, with "" for an unknown plugin or a
        ''' failure.
        ''' </summary>
        Public Shared Function plugin_property_get(ByVal plugid As String, ByVal prop As String, Optional scrparms As ScriptArray = Nothing) As String
            Try
                Dim hspi As ModernPluginHolder = gHSPI.GetV2PluginByID(plugid)
                If hspi IsNot Nothing Then
                    Dim parms() As Object = Nothing
                    If scrparms IsNot Nothing AndAlso scrparms.Count > 0 Then parms = scrparms.ToArray()
                    Return CStr(hspi.PluginPropertyGet(prop, parms))
                End If
                Return ""
            Catch ex As Exception
                WriteMon(ELogType.Error, plugid, String.Format("plugin_property_get: Error while getting property with the name {0} : {1}", prop, ex.Message))
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Does nothing when the plugin id is not found. Errors are logged under the plugin id
        ''' instead of being thrown.
        ''' </summary>
        Public Shared Sub plugin_property_set(ByVal plugid As String, ByVal prop As String, ByVal value As Object)
            Try
                Dim hspi As ModernPluginHolder = gHSPI.GetV2PluginByID(plugid)
                If hspi IsNot Nothing Then
                    hspi.PluginPropertySet(prop, value)
                End If
            Catch ex As Exception
                WriteMon(ELogType.Error, plugid, String.Format("plugin_property_set: Error while setting property with the name {0} : {1}", prop, ex.Message))
            End Try
        End Sub
        ''' <summary>
        ''' Returns the categories in sorted order, or Nothing if that lookup throws.
        ''' </summary>
        Public Shared Function get_categories_details() As System.Collections.Specialized.OrderedDictionary
            Try
                Return gCategories.GetAllCategoriesSorted()
            Catch ex As Exception

            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Collects the file names, without paths, of every file in the Categories image folder and
        ''' sorts them by name. If enumeration fails partway, the names gathered so far are returned
        ''' unsorted.
        ''' </summary>
        Public Shared Function category_icons() As List(Of String)
            Dim icons As New List(Of String)
            Try
                Dim files = Directory.EnumerateFiles(FixPath(gExePath & "\html\images\Categories"))
                For Each jpg_file As String In files
                    icons.Add(Path.GetFileName(jpg_file))
                Next
                Return icons.OrderBy(Function(q) q).ToList()
            Catch ex As Exception

            End Try
            Return icons
        End Function
    End Class
End Module
