' Builds the plugin and event data that the web UI shows, reading shared plugin, updater and
' event-manager state. plugins_installed describes each installed plugin. updater_get_packages
' merges updater-2 packages with packages built from older updater lines. CheckPluginFilterMatch
' applies the shared search text to that merged list. The two detail lookups depend on callers
' setting the shared selected_plugin_* properties first. The event helpers answer per-event
' questions by reference, and almost every method swallows exceptions and returns a default value.
#Region "Imports"
Imports System.Data.SQLite
Imports Scheduler.clsJSONScheduleEngine
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Text.RegularExpressions
#End Region


Partial Module Global_UtilsHS4
    Partial Public Class functions

        ''' <summary>
        ''' Walks gHSPI.TifList by index and builds one plug_item per plugin, merging saved updater
        ''' config, registration, load settings and update checks. Returns the list sorted by name.
        ''' Items whose Name is Nothing sort first, so names Nothing, "B", "A" come out as Nothing,
        ''' "A", "B".
        ''' </summary>
        Public Shared Function plugins_installed() As List(Of plug_item)
            Dim return_list As New List(Of plug_item)
            Dim item As plug_item
            Dim updater_item As UpdaterV2.clsUpdaterItem
            Dim p_info As Classes.clsPlugInfo
            Try
                p_info = Nothing
                ' An exception on one plugin skips only that plugin. The other plugins are still
                ' sorted and returned.
                For i_count As Integer = 0 To gHSPI.TifList.Count - 1
                    Try
                    'get info
                    p_info = gHSPI.TifList.GetByIndex(i_count)
                    updater_item = gHSPI.GetSavedPluginConfig(p_info.FileName)
                    item = New plug_item
                    ' Records the position in TifList, so the value is only meaningful against
                    ' that list as it stood during this call.
                    item.hs3index = i_count
                    item.id = p_info.ID
                    item.Name = p_info.PluginName

                    'version info
                    item.Version = Global_Utils.GetVersionInfo(Global_Utils.FixPath(gExePath & "\" & p_info.FileName))

                    'loaded remotely?
                    If gHSPI.pluginSetting.PluginIsLoadedRemotely(p_info) Then
                        item.LoadedRemotely = True
                    End If

                    'configured to run?
                    If gHSPI.pluginSetting.PluginSetToLoad(p_info.PluginName, p_info.InstanceName) Then
                        item.Loaded = True
                    End If

                    'com port
                    If p_info.HSCOMPort And p_info.InstanceName = "" Then
                        item.HasCOMPort = True
                    End If

                    'license
                    If p_info.AccessLevel = 1 Then
                        item.Included = True
                    Else
                        Select Case clsRegister.GetRegistrationStatus(p_info.PluginName, False, False, p_info.HSOwned, item.id)
                            Case Enums.REGISTRATION_MODES.FULL_REGISTERED
                            Case Enums.REGISTRATION_MODES.FULL_FOR_CYNOREL
                                item.License = "Registered"
                            Case Enums.REGISTRATION_MODES.TRIAL_STARTING, Enums.REGISTRATION_MODES.TRIAL_EXPIRED
                                ' Trial days are looked up by ID, falling back to the plugin name
                                ' for plugins that have no ID.
                                Dim plug_id As String = p_info.ID
                                If p_info.ID = "" Then
                                    plug_id = p_info.PluginName
                                End If
                                item.License = "Trial " & clsRegister.DaysLeftOnTrial(plug_id).ToString & " days left"
                            Case Enums.REGISTRATION_MODES.UNKNOWN
                                item.License = "No License"
                        End Select
                    End If

                    'status
                    If item.Loaded Then
                        item.Status = Global_Vars.WebUIInterfacesPage.PluginStatus(p_info, p_info.InstanceName)
                    Else
                        item.Status = "Disabled"
                    End If

                    'beta
                    If updater_item IsNot Nothing Then item.is_beta = UpdaterV2.IsBeta(updater_item)

                    'update available
                    Dim update_available As String = ""
                    ' Plugins with an ID use the updater-2 version check. ID-less plugins are
                    ' matched by EXE file name against the legacy packages returned by
                    ' updater_get_packages.
                    If p_info.ID <> "" Then
                        update_available = UpdaterV2.CheckUpdateAvailable(p_info.ID, p_info.PlugVersion, item.is_beta)
                    Else
                        'older plugin, no recent updater version check
                        'compare to latest key release
                        Dim packages As List(Of UpdaterV2.clsUpdaterItem) = updater_get_packages(False, False)
                        If packages IsNot Nothing Then
                            For Each uitem As UpdaterV2.clsUpdaterItem In packages
                                If uitem.hs3ulinekey <> "" Then
                                    ' The file-name match ignores case. The loop does not stop at
                                    ' a match, so if several packages share the EXE, the last
                                    ' newer one wins.
                                    If p_info.FileName.ToLower = uitem.EXEFile.ToLower Then
                                        'match, get current version
                                        item.hs3ulinekey = uitem.hs3ulinekey
                                        item.icon = uitem.IconFile
                                        Dim update_ver_str As String = uitem.Version
                                        ' Drops everything up to and including the first space, so
                                        ' a version of "Beta 3.0.1" is compared as "3.0.1". The
                                        ' full original string is still what gets reported.
                                        If update_ver_str.Contains(" ") Then update_ver_str = update_ver_str.Substring(update_ver_str.IndexOf(" ") + 1)
                                        ' A result of 1 means the package version is newer than
                                        ' the installed PlugVersion.
                                        If CompareFileVersion(update_ver_str, p_info.PlugVersion) = 1 Then
                                            'newer version available
                                            If uitem.beta = False OrElse (item.is_beta AndAlso uitem.beta) Then
                                                update_available = uitem.Version
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    If update_available <> "" Then
                        item.VersionAvailable = update_available
                        item.UpdateAvailable = True
                    End If

                    'icon
                    If StringIsNullOrEmpty(item.icon) Then
                        item.icon = UpdaterV2.PlugIcon(p_info.ID)
                    End If
                    If StringIsNullOrEmpty(item.icon) Then
                        item.icon = "http://updates.example/updates4/icons/400_HS-Logo-Sq-White-Circle-2019.png"
                    End If

                    'multiple instances
                    If p_info.SupportsMultipleInstances Then
                        item.supports_multiple_instances = True
                        ' Single-EXE multi-instance plugins always get an instance label, using
                        ' placeholder text when this entry has no instance name. Multi-EXE plugins
                        ' get one only when a name exists.
                        If p_info.SupportsMultipleInstancesSingleEXE Then
                            If p_info.InstanceName <> "" Then
                                item.instance_name = p_info.InstanceName
                            Else
                                item.instance_name = "See Plugin Config"
                            End If
                            item.instance_single_exe = True
                        Else
                            item.instance_single_exe = False
                            If p_info.InstanceName <> "" Then
                                item.instance_name = p_info.InstanceName
                            End If
                        End If
                    End If

                    return_list.Add(item)
                    Catch
                    End Try
                Next
            Catch ex As Exception

            End Try
            return_list.Sort(Function(x, y) If(x.Name Is Nothing AndAlso y.Name Is Nothing, 0, If(x.Name Is Nothing, -1, If(y.Name Is Nothing, 1, x.Name.CompareTo(y.Name)))))
            Return return_list
        End Function

        ''' <summary>
        ''' Decides whether a package passes the comma-separated selected_plugin_search. Packages
        ''' carrying the internal tag pass only when that exact tag is one of the search terms. All
        ''' other packages must match every non-empty term. If an exception occurs, for example on a
        ''' Nothing description, the current value of result is returned.
        ''' </summary>
        Private Shared Function CheckPluginFilterMatch(ByRef ui As UpdaterV2.clsUpdaterItem) As Boolean
            'search filter
            Dim result As Boolean = True
            Try
                'in/ex match?
                Dim is_internal As Boolean = False
                ' Tags are compared ignoring case but not trimmed, so a tag with extra spaces is
                ' not treated as internal.
                If ui.Tags IsNot Nothing Then
                    For Each tag As String In ui.Tags
                        If tag.ToLower = "homeseer internal" Then
                            is_internal = True
                        End If
                    Next
                End If
                If is_internal Then
                    'plugin in internal, but not allowed?
                    If selected_plugin_search = "" Then Return False
                    'search in tags
                    Dim tags As String() = selected_plugin_search.Split(",")
                    For Each search As String In tags
                        If search.ToLower = "homeseer internal" Then
                            Return True
                        End If
                    Next
                    Return False
                Else
                    'plugin is not internal, include
                    Dim tags As String() = selected_plugin_search.Split(",")
                    For Each search As String In tags
                        'check search tags
                        If search <> "" Then
                            search = search.ToLower
                            ' Each term resets result, so the terms combine as AND. "zwave,acme"
                            ' needs both terms to hit the name, description, author or a tag.
                            result = False
                            If ui.PackageName.ToLower.Contains(search) Then
                                result = True
                            ElseIf ui.ShortDescription.ToLower.Contains(search) Then
                                result = True
                            ElseIf ui.Author.ToLower.Contains(search) Then
                                result = True
                            Else
                                'check tags
                                If ui.Tags IsNot Nothing Then
                                    For Each tag As String In ui.Tags
                                        ' A tag must equal the term exactly, ignoring case. Only
                                        ' ID-less packages also accept the term as a substring of
                                        ' a tag.
                                        If tag.ToLower = search Then
                                            result = True
                                            Exit For
                                        End If
                                        If ui.ID = "" Then
                                            'old (pre updater 2) packages with hs3ulinekey do not have tags
                                            'check within tag
                                            If tag.ToLower.Contains(search) Then
                                                result = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                ' Stops at the first term that matches nothing, leaving result
                                ' False.
                                If Not result Then Exit For
                            End If
                        End If

                    Next
                End If
            Catch ex As Exception

            End Try
            Return result
        End Function

        ''' <summary>
        ''' Returns updater-2 packages, keeping only UC values 63 or 31, plus items built from the
        ''' older updater lines. The result is sorted by PackageName. With filter True, items go
        ''' through CheckPluginFilterMatch. Any exception returns an empty list and discards
        ''' whatever was built so far.
        ''' </summary>
        Public Shared Function updater_get_packages(filter As Boolean, mobile_browser As Boolean) As List(Of UpdaterV2.clsUpdaterItem)
            Try
                Dim ul As List(Of UpdaterV2.clsUpdaterItem) = UpdaterV2.UpdaterPackages.Packages
                Dim return_list As New List(Of UpdaterV2.clsUpdaterItem)
                For Each plug As UpdaterV2.clsUpdaterItem In ul
                    'installed?
                    If UpdaterV2.IsBeta(plug) Then plug.beta = True
                    If gHSPI.PluginIsInstalled(plug.EXEFile, plug) Then
                        plug.installed = True
                    End If

                    'show only supported packages
                    If plug.UC = 63 Or plug.UC = 31 Then
                        If filter Then
                            ' Guards against adding the same package object twice when filtering.
                            If Not return_list.Contains(plug) Then
                                If CheckPluginFilterMatch(plug) Then return_list.Add(plug)
                            End If
                        Else
                            return_list.Add(plug)
                        End If
                    End If
                Next
                'mobile-browser
                If selected_plugin_search = "" And filter = True And mobile_browser Then
                    'Hide site list if no filter
                    return_list.Sort(Function(x, y) If(x.PackageName Is Nothing AndAlso y.PackageName Is Nothing, 0, If(x.PackageName Is Nothing, -1, If(y.PackageName Is Nothing, 1, x.PackageName.CompareTo(y.PackageName)))))
                    Return return_list
                End If

                'old updater! hs3ulinekey=xxxx packages
                Dim ul_line As WebUIInterfaces.clsUpdaterLine = Nothing
                For kvp As Integer = 0 To WebUIInterfaces.colUpdaterLines.Count - 1
                    'for each updater line -- this goes through filtered by incompatible lines 
                    ul_line = WebUIInterfaces.colUpdaterLines.GetByIndex(kvp)
                    ' An updater line is used only when it is valid and its key, first source
                    ' field and sub-category header are all non-empty. It must also pass the
                    ' product-mask check.
                    If Not ul_line Is Nothing AndAlso _
                    (Not ul_line.Invalid) AndAlso _
                    Not ul_line.LineSource Is Nothing AndAlso _
                    (Not StringIsNullOrEmpty(ul_line.Key)) AndAlso _
                    (Not StringIsNullOrEmpty(ul_line.LineSource(0))) AndAlso _
                    (Not StringIsNullOrEmpty(ul_line.SubCatHeader)) Then
                        If ul_line.Invalid Then
                        Else
                            If Not WebUIInterfaces.ValidForProduct(ul_line.ProductMask) Then
                                Continue For
                            End If
                        End If
                        Dim ui As New UpdaterV2.clsUpdaterItem
                        ui.hs3ulinekey = ul_line.Key
                        Try
                            ' Assumes a new item starts with a Tags collection. A failure here is
                            ' swallowed and the item is kept without tags or beta marking.
                            If Not ui.Tags.Contains(ul_line.SubCatHeader) Then
                                ui.Tags.Add(ul_line.SubCatHeader)
                                ' The beta flag for older lines comes only from the sub-category
                                ' header containing "beta", ignoring case.
                                If ul_line.SubCatHeader.ToLower.Contains("beta") Then
                                    ui.beta = True
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            Dim icf As String = ""
                            ' Field 13 holds the icon. If that field is missing, empty, or does
                            ' not start with "http:", the blank icon is used.
                            If UBound(ul_line.LineSource) < 13 Then
                                'No imagefile specified
                                icf = "http://updater.example/Updates3/icons/blank.gif"
                            Else
                                If ul_line.LineSource(13).Trim.Length > 0 Then
                                    'Use passed image
                                    If ul_line.LineSource(13).Trim.ToLower.StartsWith("http:") Then
                                        icf = ul_line.LineSource(13).Trim
                                    Else
                                        icf = "http://updater.example/Updates3/icons/blank.gif"
                                    End If
                                Else
                                    icf = "http://updater.example/Updates3/icons/blank.gif"
                                End If
                            End If
                            ui.IconFile = icf
                        Catch ex As Exception

                        End Try
                        ' Maps the fixed LineSource positions onto package fields. Any index
                        ' beyond the array throws and ends the whole call with an empty list.
                        ui.PackageName = ul_line.LineSource(0)
                        ui.Version = ul_line.LineSource(3)
                        ui.Author = ul_line.LineSource(11)
                        ui.ReleaseNotesURL = ul_line.LineSource(14)
                        ui.ZipFile = ul_line.LineSource(8)
                        ui.EXEFile = ul_line.LineSource(1)
                        ui.Price = ul_line.LineSource(10)
                        ui.StoreURL = ui.Price
                        ' Pulls the link out of the price HTML. For "<a href='abc'>$25</a>", the
                        ' +6 skips "href='", leaving "abc'>$25</a>", and the cut at the next quote
                        ' gives "abc". The text must contain "href=" followed by a closing single
                        ' quote.
                        If ui.StoreURL.Contains("href") Then
                            ui.StoreURL = ui.StoreURL.Substring(ui.StoreURL.IndexOf("href=") + 6)
                            ui.StoreURL = ui.StoreURL.Substring(0, ui.StoreURL.IndexOf("'"))
                        Else
                            ui.StoreURL = ""
                        End If
                        If ui.Price.Contains("$") Then
                            ' Takes the digits, dots and commas after the first "$", so "$149.00"
                            ' gives "149.00" and "$9.99 each" gives "9.99".
                            ui.Price = Regex.Match(ui.Price.Substring(ui.Price.IndexOf("$") + 1), "^\s*[0-9.,]*").Value.Trim()
                        Else
                            ' Any price text without a "$" is shown as "Free".
                            ui.Price = "Free"
                        End If
                        If gHSPI.PluginIsInstalled(ui.EXEFile, ui) Then
                            ui.installed = True
                        End If
                        Try
                            ' Field 16, when present and non-blank, replaces the link taken from
                            ' the price. The try guards against lines with fewer fields.
                            If ul_line.LineSource(16).Trim() <> "" Then ui.StoreURL = ul_line.LineSource(16).Trim()
                        Catch
                        End Try
                        If filter Then
                            ' With an empty search, items are skipped when browsing from a mobile
                            ' browser or when tagged exactly "Legacy", which is a case-sensitive
                            ' check. Everything else goes through the normal filter.
                            If Not (selected_plugin_search = "" And (mobile_browser Or ui.Tags.Contains("Legacy"))) Then
                                If CheckPluginFilterMatch(ui) Then return_list.Add(ui)
                            End If
                        Else
                            return_list.Add(ui)
                        End If
                    End If
                Next
                return_list.Sort(Function(x, y) If(x.PackageName Is Nothing AndAlso y.PackageName Is Nothing, 0, If(x.PackageName Is Nothing, -1, If(y.PackageName Is Nothing, 1, x.PackageName.CompareTo(y.PackageName)))))
                Return return_list
            Catch ex As Exception

            End Try
            Return New List(Of UpdaterV2.clsUpdaterItem)
        End Function

        ''' <summary>
        ''' Shared selection state, set by callers before calling installed_plugin_details or
        ''' plugin_details, which read the ID and version.
        ''' </summary>
        Public Shared Property selected_plugin_id As String
        Public Shared Property selected_plugin_version As String
        Public Shared Property selected_plugin_beta As String

        ''' <summary>
        ''' Rebuilds the full installed list and returns the first plugin whose ID or legacy line
        ''' key equals selected_plugin_id. Returns Nothing when none match or when an exception
        ''' occurs.
        ''' </summary>
        Public Shared Function installed_plugin_details() As plug_item
            Try
                Dim pl As List(Of plug_item) = plugins_installed()
                For Each p As plug_item In pl
                    ' hs3ulinekey is filled only for ID-less plugins that matched a legacy
                    ' package, so only those can be found by key.
                    If p.id = selected_plugin_id Or p.hs3ulinekey = selected_plugin_id Then
                        Return p
                    End If
                Next
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Finds the package matching selected_plugin_id by ID or legacy key, with the version
        ''' string matching selected_plugin_version exactly. Uses the unfiltered package list, so
        ''' the current search text does not hide it.
        ''' </summary>
        Public Shared Function plugin_details() As UpdaterV2.clsUpdaterItem
            Try

                For Each p As UpdaterV2.clsUpdaterItem In updater_get_packages(False, False)
                    If (p.ID = selected_plugin_id Or p.hs3ulinekey = selected_plugin_id) And p.Version = selected_plugin_version Then
                        Return p
                    End If
                Next

            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Number of trigger groups in the event. When the event lookup fails, the function ends
        ''' without a Return and so yields the Integer default, 0.
        ''' </summary>
        Public Shared Function ev_trig_group_count(ByVal ref As Integer) As Integer
            Try
                Return EventManager.GetEvent(ref).Triggers.GroupCount
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Same count for an event group's global conditions. A missing group or any exception
        ''' gives 0.
        ''' </summary>
        Public Shared Function group_conditions_group_count(ByVal ref As Integer) As Integer
            Try
                'globalconditions is an evtrigs collection
                Dim grp As EventGroup = EventManager.GetEvGroup(ref)
                If Not grp Is Nothing Then
                    Return grp.GlobalConditions.GroupCount
                End If
            Catch ex As Exception

            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Counts the group's global conditions that carry the given group ID. Returns 0 for a
        ''' missing group.
        ''' </summary>
        Public Shared Function group_conditions_trigs_in_group(ByVal ref As Integer, ByVal groupid As Integer) As Integer
            Try
                'globalconditions is an evtrigs collection
                Dim grp As EventGroup = EventManager.GetEvGroup(ref)
                If Not grp Is Nothing Then
                    Return grp.GlobalConditions.CountInGroup(groupid)
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Counts the event's triggers in the given trigger group. On failure it falls through to
        ''' the Integer default, 0.
        ''' </summary>
        Public Shared Function ev_trigs_in_group(ByVal ref As Integer, ByVal groupid As Integer) As Integer
            Try
                Return EventManager.GetEvent(ref).Triggers.CountInGroup(groupid)
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' True when the chosen trigger or group condition watches device dvref, either directly or
        ''' through one of dvref's associated devices. grpcond picks the group's global conditions
        ''' instead of the event's triggers.
        ''' </summary>
        Public Shared Function trigger_device_ref(ByVal dvref As Integer, ByVal ref As Integer,
        ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean) As Boolean
            Try
                Dim et As EvTrig_BASE
                If grpcond Then
                    et = EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, groupid)
                Else
                    et = EventManager.GetEvent(ref).Triggers.GetOne(index, groupid)
                End If
                ' The item must be a device-value trigger. Any other type throws, is swallowed,
                ' and the function returns False.
                Dim evt As Classes.EvTrig_DEVICE_VALUE = et
                If evt.ev_trig_dvRef = dvref Then Return True
                'also check to see if device matches an associated device
                Dim dev As Classes.DeviceClass = GetDeviceByRef(dvref)
                If Not dev.HSAssociatedDevices Is Nothing AndAlso dev.HSAssociatedDevices.Count > 0 Then
                    If dev.HSAssociatedDevices.Contains(evt.ev_trig_dvRef) Then
                        'device is associated, return true
                        Return True
                    End If
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns one evgroupitem per event group, each holding that group's events of all types.
        ''' A failure to fetch the groups gives an empty list. A failure partway through returns the
        ''' groups already added.
        ''' </summary>
        Public Shared Function events() As List(Of evgroupitem)
            Dim result As New List(Of evgroupitem)
            Try
                Dim groups As List(Of EventGroup)
                Try
                    groups = EventManager.GetAllEvGroups()
                Catch ex As Exception
                    groups = Nothing
                End Try
                If groups Is Nothing Then Return result
                Dim gg As EventGroup = Nothing
                For Each gg In groups
                    If gg IsNot Nothing Then
                        Dim eg As New evgroupitem
                        eg.name = gg.Group
                        eg.id = gg.Ref.ToString
                        Dim evlist As List(Of EventClass)
                        evlist = EventManager.GetEvents(gg.Ref, "All Types")
                        If Not evlist Is Nothing Then
                            For Each ev As EventClass In evlist
                                eg.events.Add(ev)
                            Next
                        End If
                        result.Add(eg)
                    End If
                Next
            Catch ex As Exception

            End Try
            Return result
        End Function

        ''' <summary>
        ''' True unless some event in the group reports itself unconfigured. If the event list can't
        ''' be read, the exception is swallowed and True is returned.
        ''' </summary>
        Public Shared Function event_group_configured(ByVal groupid As Integer) As Boolean
            Try
                Dim g As EventGroup = EventManager.GetEvGroup(groupid)
                Dim evlist As List(Of EventClass)
                evlist = EventManager.GetEvents(groupid, "All Types")
                For Each ev As EventClass In evlist
                    If Not functions.event_configured(ev.evRef) Then
                        Return False
                    End If
                Next
            Catch ex As Exception

            End Try
            Return True
        End Function

        ''' <summary>
        ''' True only when every action and every trigger reports itself configured. The trigger
        ''' loop also changes state: after the first trigger of each group, plugin triggers are
        ''' marked as conditions.
        ''' </summary>
        Public Shared Function event_configured(ByVal ref As Integer) As Boolean
            Dim result As Boolean = True
            Dim ev As EventClass
            Dim actions() As EvAct_BASE
            Dim trig As Classes.EvTrig_BASE
            Dim tcount As Integer
            ' lastgroup starts at 0, so a first trigger whose group ID is 0 continues that
            ' starting run rather than resetting it. tcount is still 0 at that point, so the
            ' outcome is the same.
            Dim lastgroup As Integer
            Try
                ev = EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    actions = ev.Actions.GetAll
                    If actions.Count > 0 Then
                        For Each a As EvAct_BASE In actions
                            If a.ActionConfigured = False Then
                                result = False
                                Exit For
                            End If
                        Next
                    End If
                    Dim trigs() As Classes.EvTrig_BASE = ev.Triggers.GetAll
                    ' The loop keeps going after a failure so that every trigger gets the
                    ' condition pass. Triggers with group IDs 1, 1, 2 set Condition only on the
                    ' second one.
                    For Each trig In trigs
                        'called for each trigger in the event
                        If lastgroup <> trig.TriggerGroupID Then
                            tcount = 0
                            lastgroup = trig.TriggerGroupID
                        End If
                        If tcount > 0 Then
                            If trig.TriggerType = Classes.TRIGGER_TYPE.TYPE_PLUGIN Then
                                'Soft set
                                Try
                                    trig.Condition = True
                                Catch
                                End Try
                            End If
                        End If
                        If trig.TriggerConfigured = False Then
                            result = False
                        End If
                        tcount += 1
                    Next
                End If
            Catch ex As Exception

            End Try
            Return result
        End Function

        ''' <summary>
        ''' False only when the action at index has the DISABLED misc flag set. A missing event, no
        ''' actions, or an out-of-range index, which throws and is swallowed, all give True.
        ''' </summary>
        Public Shared Function event_action_enabled(ByVal ref As Integer, ByVal index As Integer) As Boolean
            Try
                Dim ev As EventClass = EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim actions() As EvAct_BASE = ev.Actions.GetAll
                    If actions.Count > 0 Then
                        If actions(index).MiscCheck(evActMISC.DISABLED) Then
                            Return False
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            Return True
        End Function

        ''' <summary>
        ''' Tests one misc bit on the device, passing Nothing as MISC_Check's first argument. A
        ''' missing device or an exception gives False.
        ''' </summary>
        Public Shared Function device_misc_check(ByVal ref As Integer, ByVal bit As Integer) As Boolean
            Try
                Dim vdev As Classes.DeviceClass = GetDeviceByRef(ref)
                If Not vdev Is Nothing Then
                    If vdev.MISC_Check(Nothing, bit) = True Then Return True
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

    End Class
End Module
