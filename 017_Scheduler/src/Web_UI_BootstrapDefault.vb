' Serves the main web UI pages. GetPage reads the page name and query string of a request and
' checks the user's access rights. It may reroute the request to a search, function, subpage or
' error page, and it stores shared selection state (sort mode, filters, plugin, camera, log
' phrase, setup tab) for the page templates to read. It then loads the HTML file from the html
' folder and passes it to the web server's template engine. ResolveBackupFile keeps backup
' downloads inside the backup folder, and DoGlobalSearch fills the shared search_results list
' before search.html is rendered.
Imports HomeSeerAPI
Imports System.IO
Imports System.Web
Imports System.Threading
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Net
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports Scheduler.Global_UtilsHS4.functions


Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    Public Const PAGE_NAME As String = "default"

    Private last_backup_status As String = ""
    Private last_restore_status As String = ""

    Private MyHSUserNameCurrent As String = ""
    Private MyHSPasswordCurrent As String = ""
    Private MyHSHasSubscription As Boolean
    Private MyHSReachedSystemLimit As Boolean
    Private MyHSPrimaryLicense As String = ""

    Private camlock As Object = New Object
    Private PollHTML As String = ""
    Private pollth As System.Threading.Thread

    ''' <summary>
    ''' Passes the page name straight to the page builder base class; this class keeps no
    ''' per-instance setup of its own.
    ''' </summary>
    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    'Form generation code

    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String

        ' Becomes True only when a user who failed the level-2 check passes the page-specific
        ' check below; while it stays False, the devices-only fallback decides what the user sees.
        Dim query_process_as_normal_page As Boolean = False

        ' Starts as the requested page and may be rewritten to error.html, search.html or a
        ' subpage path. state.htmlpage itself is changed only on a 404, so the data-prep Select
        ' further down still sees the original request.
        Dim html_page As String = state.htmlpage
        'Parse the queryString, if no query, return the main page


        Dim query_parms As System.Collections.Specialized.NameValueCollection = Nothing
        ' Indexing a missing key in the parsed collection gives Nothing, which is why the checks
        ' below test for Nothing or use StringIsNullOrEmpty.
        query_parms = System.Web.HttpUtility.ParseQueryString(queryString)

        'First, See if they have sufficient access rights, if not, make sure the requested page default to an error page.
        Dim page_requires_admin_rights As Integer = 2
        ' Backup downloads are answered before any other handling. With level-2 access, a
        ' resolvable file name and an existing file, the file is streamed by TCPSendFile and an
        ' empty string is returned so no page is rendered. Any other case falls through and
        ' renders backup.html as a normal page.
        If html_page = "backup.html" AndAlso query_parms("action") = "downloadfile" AndAlso CheckUserAccess(page_requires_admin_rights, state.UserName) Then
            Dim file_name As String = query_parms("file")
            Dim backup_file As String = ResolveBackupFile(BackupManager.BackupFolder(False), file_name)
            If backup_file IsNot Nothing AndAlso File.Exists(backup_file) Then
                gWebServer.TCPSendFile(state, backup_file, False, True)
                Return ""
            End If
        End If
        ' Users who pass the level-2 check skip this whole block and may open any page. Everyone
        ' else is checked against the page they asked for.
        If Not CheckUserAccess(page_requires_admin_rights, state.UserName) Then
            'This users can not access this page, default to error
            Select Case html_page
                ' Each listed page maps to one page-access flag. Failing that flag sets the shared
                ' error message and switches to error.html; passing it marks the page as allowed.
                Case "log.html"
                    'Devices Pages
                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PAGE_ACCESS_LOG) Then
                        'This users can not access this page, default to error
                        functions.error_page_message = "Access Denied"
                        html_page = "error.html"
                    Else
                        query_process_as_normal_page = True
                    End If
                Case "events.html"
                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PAGE_ACCESS_EVENTS) Then
                        'This users can not access this page, default to error
                        functions.error_page_message = "Access Denied"
                        html_page = "error.html"
                    Else
                        query_process_as_normal_page = True
                    End If
                Case "timerscounters.html"
                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PAGE_ACCESS_COUNTERS_TIMERS) Then
                        'This users can not access this page, default to error
                        functions.error_page_message = "Access Denied"
                        html_page = "error.html"
                    Else
                        query_process_as_normal_page = True
                    End If
                Case "cameras.html"
                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PAGE_ACCESS_CAMERAS) Then
                        'This users can not access this page, default to error
                        functions.error_page_message = "Access Denied"
                        html_page = "error.html"
                    Else
                        query_process_as_normal_page = True
                    End If
                Case "plugins.html"
                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PAGE_ACCESS_PLUGIN_MANAGEMENT) Then
                        'This users can not access this page, default to error
                        functions.error_page_message = "Access Denied"
                        html_page = "error.html"
                    Else
                        query_process_as_normal_page = True
                    End If
                ' These pages have no page-access flag of their own and are gated only by the
                ' level-2 check.
                Case "setup.html", "backup.html", "shop.html", "runscript.html"
                    'Setup page, no sub pages
                    page_requires_admin_rights = 2
                    If Not CheckUserAccess(page_requires_admin_rights, state.UserName) Then
                        'This users can not access this page, default to error
                        functions.error_page_message = "Access Denied"
                        html_page = "error.html"
                    Else
                        query_process_as_normal_page = True
                    End If
                ' Any other page leaves query_process_as_normal_page False, so the fallback below
                ' decides.
                Case Else
                    'Everything else

            End Select

            ' A user with level-1 access who has not been allowed a page above may only see
            ' devices.html; any other page becomes error.html.
            If Not query_process_as_normal_page Then
                'This user may not access this page as a normal page, default the page to the device page
                page_requires_admin_rights = 1
                If CheckUserAccess(page_requires_admin_rights, state.UserName) Then
                    'This user can access any other normal page
                    If html_page = "devices.html" Then
                    Else
                        'This users can not access this page, default to error
                        functions.error_page_message = "Access Denied"
                        html_page = "error.html"
                    End If
                End If
            End If

        End If

        'Do a global search if a search is being performed from any page
        If query_parms("search_data") IsNot Nothing Then
            ' The search runs before the page is loaded so that search_results is already filled
            ' when search.html is templated. A present but empty search_data leaves the page
            ' unchanged.
            Dim data As String = query_parms("search_data")
            If Not StringIsNullOrEmpty(data) Then
                DoGlobalSearch(data)
                html_page = "search.html"
            End If
        End If

        ' function.html bypasses file loading and templating entirely. The query names a method on
        ' the functions type, which CallByNameLocal invokes with parm1 as its only argument
        ' (Nothing when parm1 is absent). The String result is the whole response, e.g.
        ' function=X&parm1=5 returns the output of X called with "5".
        If html_page = "function.html" Then
            'This page is requesting the html be generated from a seperate function
            Dim function_name As String = query_parms("function") 'ie device control functions name
            Dim function_parm1 As String = query_parms("parm1") 'ie device control functions name
            Dim function_parms As New List(Of Object)
            function_parms.Add(function_parm1)
            Return CStr(CallByNameLocal(Nothing, GetType(functions), function_name, Microsoft.VisualBasic.CallType.Method, function_parms.ToArray))
        End If

        ' The subpage replaces only the file name and keeps any directory already in html_page.
        ' For example, "plugins/plugins.html" with subpage=details becomes "plugins/details.html",
        ' and "log.html" with subpage=log_div_logentries.html becomes "log_div_logentries.html". A
        ' subpage containing ".." is turned into error.html instead.
        If Not query_parms("subpage") Is Nothing Then
            'This page is requesting a specific internal heirachy html sub page be loaded
            'html_page may have a path within it currently, make sure it is maintained if it is there
            If query_parms("subpage").Contains("..") Then
                functions.error_page_message = "Access Denied"
                html_page = "error.html"
            ElseIf html_page.Contains("/") Then
                'Find the last directory seperator, and truncated to it
                html_page = html_page.Substring(0, html_page.LastIndexOf("/"))
                html_page &= "/" & query_parms("subpage")
            Else
                'No previous path
                html_page = query_parms("subpage")
            End If

            ' The check ignores case, so "x.HTML" is kept as is while "details" gains ".html".
            ' error.html already ends in .html and is left alone.
            If Not html_page.ToLower.EndsWith(".html") Then html_page &= ".html"
        End If

        ' The reference is stored in the shared functions.refid so that templates and later calls
        ' can target that device.
        If Not query_parms("ref") Is Nothing Then
            'This page is requesting a specific device reference number to be displayed or target operations at
            functions.refid = query_parms("ref")
        End If

        ' Any exception not caught by an inner handler ends up here and returns plain error text
        ' naming html_page instead of a rendered page.
        Try
            'Prepare any data needed before building the page
            Select Case state.htmlpage.ToLower
                Case "devices.html"
                    'Do standard prep of the data to handle sort, state etc.
                    Try
                        gWebServer.GetCookieByName(state, "session") 'Returns a special session cookie allowing us to specify the user during this single request

                        'Do Sort modes
                        If StringIsNullOrEmpty(query_parms("sortby")) Then

                        Else
                            ' Each sortby value sets the sort mode stored in FiltersList for user;
                            ' an unrecognised value leaves the current sort unchanged.
                            Select Case query_parms("sortby")
                                Case "name"
                                    FiltersList(user).SortDevices = sort_mode.sort_on_device_asc
                                Case "namedec"
                                    FiltersList(user).SortDevices = sort_mode.name_descending
                                Case "location2"
                                    FiltersList(user).SortDevices = sort_mode.sort_on_location2_asc
                                Case "location2dec"
                                    FiltersList(user).SortDevices = sort_mode.sort_on_location2_dec
                                Case "location"
                                    FiltersList(user).SortDevices = sort_mode.sort_on_location_asc
                                Case "locationdec"
                                    FiltersList(user).SortDevices = sort_mode.sort_on_location_dec
                                Case "lastchange"
                                    FiltersList(user).SortDevices = sort_mode.sort_on_last_change_asc
                                Case "lastchangedec"
                                    FiltersList(user).SortDevices = sort_mode.sort_on_last_change_dec
                            End Select
                        End If

                        If StringIsNullOrEmpty(query_parms("ref")) Then

                        Else
                            ' Convert.ToInt32 throws on a non-numeric ref such as "abc". The
                            ' surrounding Catch swallows that, which skips the rest of the device
                            ' preparation and leaves html_page unchanged. A numeric ref with no
                            ' device switches to error.html with a message quoting the ref.
                            Dim device As DeviceClass = GetDeviceByRef(Convert.ToInt32(query_parms("ref")))
                            If device Is Nothing Then
                                functions.error_page_message = "Device with the reference ID of " & query_parms("ref") & " does not exist."
                                html_page = "error.html"
                            End If
                        End If

                        If StringIsNullOrEmpty(query_parms("devproptab")) Then
                        End If
                        If StringIsNullOrEmpty(query_parms("feature")) Then
                        End If
                        If StringIsNullOrEmpty(query_parms("status")) Then
                        End If
                        If StringIsNullOrEmpty(query_parms("plugintab")) Then
                        End If
                        ' Each filter parameter clears selected_filter and adds one "key=value"
                        ' entry. When several are given, the one handled last wins, in the order
                        ' name, category, gLocLabel, gLocLabel2, refnum.
                        If Not StringIsNullOrEmpty(query_parms("name")) Then
                            'Take them to the device that was selected from the find device type ahead
                            selected_filter.Clear()
                            selected_filter.Add("name" & "=" & query_parms("name"))
                        End If
                        If Not StringIsNullOrEmpty(query_parms("category")) Then
                            'Take them to the device that was selected from the find device type ahead
                            selected_filter.Clear()
                            selected_filter.Add("category" & "=" & query_parms("category"))
                        End If
                        If Not StringIsNullOrEmpty(query_parms(gLocLabel)) Then
                            'Take them to the device that was selected from the find device type ahead
                            selected_filter.Clear()
                            selected_filter.Add(gLocLabel & "=" & query_parms(gLocLabel))
                        End If
                        If Not StringIsNullOrEmpty(query_parms(gLocLabel2)) Then
                            'Take them to the device that was selected from the find device type ahead
                            selected_filter.Clear()
                            selected_filter.Add(gLocLabel2 & "=" & query_parms(gLocLabel2))
                        End If
                        If Not StringIsNullOrEmpty(query_parms("refnum")) Then
                            selected_filter.Clear()
                            Dim vals As String = query_parms("refnum")
                            ' A comma list gives one entry per non-empty part, trimmed. For
                            ' example, "12, 15,,20" adds refnum=12, refnum=15 and refnum=20. A
                            ' single value is added untrimmed.
                            If vals.Contains(",") Then
                                Dim vals_parts As String() = vals.Split(","c)
                                For Each part As String In vals_parts
                                    If Not part = "" Then
                                        selected_filter.Add("refnum" & "=" & part.Trim)
                                    End If
                                Next
                            Else
                                selected_filter.Add("refnum" & "=" & query_parms("refnum"))
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                ' The plugin id, version and beta values are stored only for the edit and details
                ' subpages. Any of them absent from the query is stored as Nothing.
                Case "plugins.html", "shop.html"
                    If Not query_parms("subpage") Is Nothing Then
                        If query_parms("subpage") = "plugins_div_edit_plugin.html" Or query_parms("subpage") = "plugins_div_plugin_details.html" Then
                            selected_plugin_id = query_parms("id")
                            selected_plugin_version = query_parms("version")
                            selected_plugin_beta = query_parms("beta")
                        End If
                    End If
                ' When no camera_id is given, the shared selection is reset to empty so that a
                ' camera chosen earlier is not shown again.
                Case "cameras.html"
                    If Not query_parms("camera_id") Is Nothing Then
                        camera_id = query_parms("camera_id")
                    Else
                        'This clears the current selected camera if none is specified
                        camera_id = ""
                    End If
                ' The log search phrase is overwritten only when one is supplied, so an earlier
                ' phrase stays in effect across requests.
                Case "log.html"
                    If Not query_parms("search_log_phrase") Is Nothing Then
                        log_search_phrase = query_parms("search_log_phrase")
                    End If
                    If Not query_parms("subpage") Is Nothing Then
                        ' Records the current total log entry count at the time the log entries
                        ' subpage is rendered.
                        If query_parms("subpage") = "log_div_logentries.html" Then
                            total_log_entries_last_div_update = total_log_entries()
                        End If
                    End If
                ' A non-empty tab value becomes the selected setup tab; an empty or missing one
                ' keeps the current selection.
                Case "setup.html"
                    'Documentation still may pass in a tab query value while in setup.html which should now be ignored
                    If StringIsNullOrEmpty(query_parms("tab")) Then

                    Else
                        setup_tab_selected_id = query_parms("tab")
                    End If
                Case "newpass.html"
                Case Else
                    'No filters are needed on this page
            End Select

            'Try to load the file
            Dim filename As String = Global_Utils.FixPath(gExePath & "\html\" & html_page)
            Dim pageHTML As String = ""
            ' A missing file renders error.html as a 404. The request state is changed and the
            ' shared queries are reset to errorcode=404 so the template shows that code. Only if
            ' error.html itself is missing is plain text returned. A missing directory raises
            ' DirectoryNotFoundException, which is not a FileNotFoundException, so it goes to the
            ' general handler below.
            Try
                pageHTML = File.ReadAllText(filename)
            Catch ex2 As System.IO.FileNotFoundException
                'Default to the error page because the requested filename could not be found
                Dim error_filename As String = Global_Utils.FixPath(gExePath & "\html\" & "error.html")

                If File.Exists(error_filename) Then
                    state.Link = "error.html"
                    state.htmlpage = "error.html"
                    state.returnErrorCode = "404 Not Found"
                    functions.queries.Clear()
                    functions.queries.Add("errorcode", "404")
                    pageHTML = File.ReadAllText(error_filename)
                Else
                    Return "Error processing HTML file " & filename & "->" & ex2.Message
                End If
            Catch ex As Exception
                ' Unexpected read errors are written to the log monitor and also returned as text
                ' to the browser.
                WriteMon("Error", "Processing HTML file " & filename & "->" & ex.Message, "", 0, "HomeSeer", 0, True)
                Return "Error processing HTML file " & filename & "->" & ex.Message
            End Try
            ' An empty file returns error text rather than templating nothing. Otherwise the file
            ' is passed to TemplateFile together with the request state and the original query
            ' string, and the result is the response.
            If pageHTML = "" Then Return "Error processing HTML file " & filename & "->" & "File is empty"
            'Modify the page HTML
            pageHTML = gWebServer.TemplateFile(state, pageHTML, queryString)
            Return pageHTML
        Catch ex As Exception
            Return "Error processing page " & html_page & "->" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns an absolute path only when it lies strictly inside the backup folder, and Nothing
    ''' otherwise. Because backup_folder is joined to file_name directly, a match requires
    ''' backup_folder to end with a separator. For example, folder "C:\bk\" with "a.zip" gives
    ''' "C:\bk\a.zip", which is returned, while "..\x" resolves to "C:\x", which fails the prefix
    ''' test. Any exception, such as illegal path characters, also yields Nothing.
    ''' </summary>
    Private Shared Function ResolveBackupFile(ByVal backup_folder As String, ByVal file_name As String) As String
        ' A missing or empty file name never resolves to a file.
        If String.IsNullOrEmpty(file_name) Then Return Nothing
        Try
            Dim base_path As String = If(String.IsNullOrEmpty(backup_folder), Directory.GetCurrentDirectory(), Path.GetFullPath(backup_folder))
            ' The trailing separator stops a sibling folder such as "C:\bk2\" from matching the
            ' base "C:\bk". The length test rejects the folder itself.
            If Not base_path.EndsWith(Path.DirectorySeparatorChar.ToString()) Then base_path &= Path.DirectorySeparatorChar
            Dim full_path As String = Path.GetFullPath(backup_folder & file_name)
            If full_path.StartsWith(base_path, StringComparison.OrdinalIgnoreCase) AndAlso full_path.Length > base_path.Length Then
                Return full_path
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lowercases the phrase and clears the shared search_results, then appends matches from
    ''' devices, events that reference matched devices, event groups, event names, counters and
    ''' timers, in that order. Any exception silently ends the search and leaves whatever results
    ''' were added up to that point.
    ''' </summary>
    Private Sub DoGlobalSearch(phrase As String)
        'searching 
        Try
            phrase = phrase.ToLower
            search_results.Clear()
            'Search all Devices
            'Search Name
            'Search Location
            'Search Location2
            'Search Category
            For Each dev As DictionaryEntry In DeviceListSL
                Dim device As DeviceClass = CType(dev.Value, DeviceClass)
                If Not device Is Nothing Then
                    ' 0 marks "no match". Each device adds at most one device result, typed by the
                    ' first field that contains the phrase, checked in the order name, location,
                    ' location2, category.
                    Dim search_type As search_result_type = 0
                    If device.HSName.ToLower.Contains(phrase) Then
                        search_type = search_result_type.device_name
                    ElseIf device.HSLocation.ToLower.Contains(phrase) Then
                        search_type = search_result_type.device_location
                    ElseIf device.HSLocation2.ToLower.Contains(phrase) Then
                        search_type = search_result_type.device_location2
                    ElseIf gCategories.CategoryMatch(device.HSRef, phrase, True) Then
                        search_type = search_result_type.device_category
                    End If

                    If Not search_type = 0 Then
                        Dim search = New search_result_item
                        search.result_type = search_type
                        search.display_name = device.HSName
                        search.location = device.HSLocation
                        search.location2 = device.HSLocation2
                        search.ref = device.HSRef
                        search.phrase = phrase
                        ' Parent_Root, Standalone and Not_Set devices count as roots and point at
                        ' themselves. Other devices take their first associated device as
                        ' root_ref, or keep the default when they have none.
                        If device.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Or device.HSRelationship = HomeSeerAPI.Enums.eRelationship.Standalone Or device.HSRelationship = HomeSeerAPI.Enums.eRelationship.Not_Set Then
                            search.is_root = True
                            search.root_ref = device.HSRef
                        Else
                            If device.HSAssociatedDevices IsNot Nothing AndAlso device.HSAssociatedDevices.Count > 0 Then
                                search.root_ref = device.HSAssociatedDevices(0)
                            End If
                        End If
                        ' After each device match, every event is scanned for references to that
                        ' device. Three matched devices therefore means three full passes over all
                        ' events.
                        search_results.Add(search)
                        'If a root master devices are also searched, also see if the device tiles are referened
                        'in any events, if a trigger or action reference the device and not already included
                        'in the search results, add the event to the search results.

                        'Search events using devices
                        Dim events As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
                        For Each event_item As EventClass In events
                            'Search triggers
                            Dim trigs() As Scheduler.Classes.EvTrig_BASE = event_item.Triggers.GetAll
                            If Not trigs Is Nothing Then
                                For Each trig_item As Scheduler.Classes.EvTrig_BASE In trigs
                                    ' Only value-change triggers are compared, and the cast to
                                    ' EvTrig_DEVICE_VALUE relies on that trigger type. Each
                                    ' matching trigger adds its own event result.
                                    If trig_item.TriggerType = TRIGGER_TYPE.TYPE_VALUE_CHANGE AndAlso CType(trig_item, Classes.EvTrig_DEVICE_VALUE).ev_trig_dvRef = device.HSRef Then
                                        search = New search_result_item
                                        search.result_type = search_result_type.events
                                        search.result_sub_type = search_result_sub_type.event_reference_trigger
                                        search.display_name = event_item.Name
                                        search.ref = event_item.evRef
                                        search.phrase = phrase
                                        search_results.Add(search)
                                    End If
                                Next

                                'Search actions

                                Dim actions() As Scheduler.Classes.EvAct_BASE = event_item.Actions.GetAll
                                For Each act_item As Scheduler.Classes.EvAct_BASE In actions
                                    If act_item.Action_Type = ACTION_TYPE.ACTION_DEVICE Then
                                        Dim actions_devs() As Scheduler.Classes.EvACT_DEVICE.clsDevAction = CType(act_item, Scheduler.Classes.EvACT_DEVICE).DVGetAll()
                                        If Not actions_devs Is Nothing Then
                                            For Each action_item_dev As Scheduler.Classes.EvACT_DEVICE.clsDevAction In actions_devs
                                                ' One result is added per matching device-action
                                                ' entry, so an event that acts twice on the same
                                                ' device is listed twice.
                                                If action_item_dev.dvRef = device.HSRef Then
                                                    search = New search_result_item
                                                    search.result_type = search_result_type.events
                                                    search.result_sub_type = search_result_sub_type.event_reference_action
                                                    search.display_name = event_item.Name
                                                    search.ref = event_item.evRef
                                                    search.phrase = phrase
                                                    search_results.Add(search)
                                                End If
                                            Next
                                        End If
                                    ElseIf act_item.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                                        ' Speak actions are matched on their spoken text, not on
                                        ' the device. already_listed skips the event when any
                                        ' event-action result for it already exists, which stops
                                        ' the same speak match being added again on the pass for
                                        ' every matched device.
                                        Dim already_listed As Boolean = False
                                        For Each listed As search_result_item In search_results
                                            If listed.result_type = search_result_type.events AndAlso listed.result_sub_type = search_result_sub_type.event_reference_action AndAlso listed.ref = event_item.evRef Then already_listed = True
                                        Next
                                        If Not already_listed AndAlso CType(act_item, Scheduler.Classes.EvACT_SPEAK).speak_string.ToLower.Contains(phrase.ToLower) Then
                                            search = New search_result_item
                                            search.result_type = search_result_type.events
                                            search.result_sub_type = search_result_sub_type.event_reference_action
                                            search.display_name = event_item.Name
                                            search.ref = event_item.evRef
                                            search.phrase = phrase
                                            search_results.Add(search)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Next

            'Search Events by Groups names
            Dim event_groups As List(Of EventGroup) = New List(Of EventGroup)(EventManager.DBGetGroups())
            ' Event groups are matched on their group name only and carry the group's own ref.
            If Not event_groups Is Nothing Then
                For Each group_item As EventGroup In event_groups
                    If group_item.Group.ToLower.Contains(phrase) Then
                        Dim search = New search_result_item
                        search.result_type = search_result_type.event_group
                        search.display_name = group_item.Group
                        search.ref = group_item.Ref
                        search.phrase = phrase
                        search_results.Add(search)
                    End If
                Next
            End If

            'Events Names
            Dim events_items As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            If Not events_items Is Nothing Then
                For Each event_item As EventClass In events_items
                    ' Events are matched by name regardless of any earlier device-reference
                    ' results, so an event can appear twice, once here without a sub type.
                    If event_item.Name.ToLower.Contains(phrase) Then
                        Dim search = New search_result_item
                        search.result_type = search_result_type.events
                        search.display_name = event_item.Name
                        search.ref = event_item.evRef
                        search.phrase = phrase
                        search_results.Add(search)
                    End If
                Next
            End If

            'Counters 
            Dim s_cntrs() As Scheduler.Classes.clsCOUNTER = EventManager.GetCounters()
            If Not s_cntrs Is Nothing Then
                If Not s_cntrs Is Nothing Then
                    For Each item As Scheduler.Classes.clsCOUNTER In s_cntrs
                        ' Counter results carry only a name and the phrase; no ref is set.
                        If item.CounterName.ToLower.Contains(phrase) Then
                            Dim search = New search_result_item
                            search.result_type = search_result_type.counter
                            search.display_name = item.CounterName
                            search.phrase = phrase
                            search_results.Add(search)
                        End If
                    Next
                End If
            End If

            'Timers
            Dim s_tmrs() As Scheduler.Classes.clsTIMER = EventManager.GetTimers()
            If Not s_tmrs Is Nothing Then
                If Not s_tmrs Is Nothing Then
                    For Each item As Scheduler.Classes.clsTIMER In s_tmrs
                        ' Timer results, like counter results, carry only a name and the phrase,
                        ' with no ref.
                        If item.TimerName.ToLower.Contains(phrase) Then
                            Dim search = New search_result_item
                            search.result_type = search_result_type.timer
                            search.display_name = item.TimerName
                            search.phrase = phrase
                            search_results.Add(search)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
        End Try


    End Sub

End Class
