' Builds a diagnostic list of name/value rows describing the host, license, MyHS subscription,
' devices, events, memory and plug-ins. It also offers small accessors for script and media file
' names, guarded script text, location settings and shared per-request values. about_info appends
' rows in a fixed order, and most rows sit in their own Try so one failing probe drops only that
' row. The full flag adds the more detailed rows. Several members read the shared state property
' (UserName, remoteip), so it has to be set before about_info(True) or locations is called.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler.Classes
Partial Friend Module Global_UtilsHS4
    Partial Public NotInheritable Class functions
        ''' <summary>
        ''' Rows are appended in a fixed order and returned in that order. With full set to False,
        ''' every block guarded by If full is skipped. The outer Try means an exception that escapes
        ''' an inner probe ends collection early, and only the rows added before it are returned.
        ''' </summary>
        Public Shared Function about_info(ByVal full As Boolean) As List(Of about_item)
            Dim result As New List(Of about_item)
            Try
                Dim about As about_item
                Dim tf As Boolean
                Dim avFound As Boolean
                'Time/date.
                about = New about_item
                about.name = "Date/time"
                Try
                    Dim zoneName As String
                    ' The zone label follows the current local time: the daylight name while DST
                    ' is in effect, otherwise the standard name. The label is then appended after
                    ' the formatted timestamp.
                    If Now.IsDaylightSavingTime Then
                        zoneName = TimeZone.CurrentTimeZone.DaylightName
                    Else
                        zoneName = TimeZone.CurrentTimeZone.StandardName
                    End If
                    about.value = Now.ToString & " " & zoneName
                    result.Add(about)
                Catch ex As Exception
                End Try

                'HS version.
                about = New about_item
                about.name = "Version"
                Try
                    Dim HS_Build_For_Version As String
                    HS_Build_For_Version = GetAssemblyFileVersion()
                    ' The edition string, the literal " Edition " and the assembly file version
                    ' are joined, and " (Windows)" is then appended on every path.
                    about.value = clsRegister.GetHSEditionString & " Edition " & HS_Build_For_Version


                    about.value &= " (Windows)"
                    result.Add(about)
                Catch ex As Exception
                End Try

                'Registration
                about = New about_item
                about.name = "License"
                Try
                    ' REGISTERED is tested first and TRIAL second, each by a separate call with
                    ' the same arguments; any other mode is reported as Unlicensed. In trial mode
                    ' the remaining days come from DaysLeftOnTrial.
                    If clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED Then
                        about.value = "Registered"
                    ElseIf clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL Then
                        about.value = "Trial Mode With " & clsRegister.DaysLeftOnTrial("hs4").ToString & " days left"
                    Else
                        about.value = "Unlicensed"
                    End If
                    result.Add(about)
                Catch ex As Exception
                End Try

                If full Then
                    'License ID
                    about = New about_item
                    about.name = "License ID"
                    ' This row has no Try of its own, so a failure in GetLicenseID goes straight
                    ' to the outer catch and returns only the rows gathered so far.
                    about.value = CStr(clsRegister.GetLicenseID("hs4"))
                    result.Add(about)

                    'MyHS Subscription
                    about = New about_item
                    about.name = "MyHS Subscription"
                    Try
                        ' tf becomes True only when SubscriptionReturn is non-null after the
                        ' request. Every later subscription row depends on tf, so a failed or
                        ' empty request yields a single "Unavailable" row.
                        myhs.MyHSConnection.SubscriptionRequest(True)
                        If Not myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                            tf = True
                        Else
                            about.value = "Unavailable"
                        End If
                    Catch ex As Exception
                        about.value = "Unavailable"
                    End Try
                    If tf Then
                        'populate sub info
                        about.value = myhs.MyHSConnection.SubscriptionReturn.Name
                    End If
                    result.Add(about)

                    ' The detail rows depend on one another. Interval and camera rows always
                    ' appear here, the backup time appears only when the interval is not None, and
                    ' the backup day appears only for a Monthly interval.
                    If tf Then
                        about = New about_item
                        about.name = "MyHS Subscription Backup Interval"
                        If myhs.MyHSConnection.SubscriptionReturn.BackupInterval = ConnectionInfo.eBackupInterval.None Then
                            about.value = "No Backup"
                        Else
                            about.value = myhs.MyHSConnection.SubscriptionReturn.BackupInterval.ToString
                        End If
                        result.Add(about)

                        about = New about_item
                        about.name = "MyHS Subscription Max Cameras"
                        about.value = myhs.MyHSConnection.SubscriptionReturn.Cameras.ToString
                        result.Add(about)

                        If Not myhs.MyHSConnection.SubscriptionReturn.BackupInterval = ConnectionInfo.eBackupInterval.None Then
                            about = New about_item
                            about.name = "MyHS Subscription Backup Time"
                            about.value = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalTime
                            result.Add(about)

                            If myhs.MyHSConnection.SubscriptionReturn.BackupInterval = ConnectionInfo.eBackupInterval.Monthly Then
                                about = New about_item
                                about.name = "MyHS Subscription Backup Day"
                                about.value = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue.ToString
                                result.Add(about)
                            End If
                        End If
                    End If
                End If

                'Config file
                about = New about_item
                about.name = "Confguration File"
                about.value = gConfigFilename
                result.Add(about)

                'Is VM
                about = New about_item
                about.name = "In Virtual Machine"
                ' When no virtual machine is detected, the value carries the motherboard
                ' manufacturer after "No MFG:" instead of a plain "No".
                If DetectVirtualMachine() Then
                    about.value = "Yes"
                Else
                    about.value = "No MFG: " & MotherboardMFG()
                End If
                result.Add(about)


                'Antivirus
                about = New about_item
                about.name = "Antivirus"
                Try
                    ' The product query runs first against the root\SecurityCenter2 WMI namespace.
                    ' Each displayName is appended followed by a space, and avFound records
                    ' whether at least one product was found.
                    Dim query As New System.Management.ManagementObjectSearcher("root\SecurityCenter2",
                                                                            "SELECT * FROM AntiVirusProduct")
                    Dim search As System.Management.ManagementObjectCollection = query.Get()
                    For Each info As System.Management.ManagementObject In search
                        Dim displayname As String = CStr(info("displayName"))
                        about.value &= displayname & " "
                        avFound = True
                    Next
                Catch ex As Exception
                End Try
                ' The root\SecurityCenter namespace is queried only when the first query found
                ' nothing or failed. The Antivirus row is added afterwards whether or not either
                ' query produced a name.
                If Not avFound Then
                    'Try the older method
                    Try
                        Dim query As New System.Management.ManagementObjectSearcher("root\SecurityCenter",
                                                                                    "SELECT * FROM AntiVirusProduct")
                        Dim search As System.Management.ManagementObjectCollection = query.Get()
                        For Each info As System.Management.ManagementObject In search
                            Dim displayname As String = CStr(info("displayName"))
                            about.value &= displayname & " "
                        Next
                    Catch ex As Exception
                    End Try
                End If

                result.Add(about)

                'OS
                Dim hsW As New clsWMI
                hsW.GetSystemInfo()
                about = New about_item
                about.name = "OS"
                Try
                    ' Only the text before the first "|" is kept; for example, "A|B" gives "A",
                    ' followed by " - " and the product type.
                    Dim name = Split(hsW.OsName, "|")
                    about.value = name(0) & " - " & hsW.OS_Product_Type
                    result.Add(about)
                Catch ex As Exception
                End Try

                about = New about_item
                about.name = "OS Version"
                Try
                    about.value = hsW.OSVersion
                    result.Add(about)
                Catch ex As Exception
                End Try

                'Uptime
                about = New about_item
                about.name = "Uptime"
                about.value = GetSystemUpTime()
                result.Add(about)

                'User
                If full Then
                    about = New about_item
                    about.name = "User/Access"
                    Try
                        ' The access checks run in the order guest, admin, normal, and the first
                        ' one that passes sets the label. A user who passes the guest check is
                        ' therefore shown as Guest without the admin test being tried.
                        If CheckUserAccess(ePageAccess.eGuest) Then
                            about.value = state.UserName & " (Guest)"
                        ElseIf CheckUserAccess(ePageAccess.eAdmin) Then
                            about.value = state.UserName & " (Admin)"
                        ElseIf CheckUserAccess(ePageAccess.eNormal) Then
                            about.value = state.UserName & " (Normal)"
                        Else
                            about.value = state.UserName & " (UNKNOWN)"
                        End If
                        result.Add(about)
                    Catch ex As Exception
                    End Try
                End If

                'Host IP
                about = New about_item
                about.name = "Lan IP"
                about.value = gHostIP & " (" & gThisHostName & ")"
                result.Add(about)

                If full Then
                    about = New about_item
                    about.name = "Client IP"
                    Try
                        Dim ip As System.Net.IPHostEntry = New System.Net.IPHostEntry
                        ' A reverse DNS lookup is made on the client address. If it throws, for
                        ' instance because no host name resolves, the Client IP row is dropped.
                        ip = System.Net.Dns.GetHostEntry(state.remoteip)
                        about.value = state.remoteip.ToString & " (" & ip.HostName & ")"
                        result.Add(about)
                    Catch ex As Exception
                    End Try

                    'WAN IP
                    about = New about_item
                    about.name = "WAN IP"
                    Dim wanip As String = ""
                    wanip = GetMyWANIP()
                    ' The WAN row is built only when GetMyWANIP returns something other than
                    ' blanks.
                    If wanip.Trim.Length > 0 Then
                        Try
                            Dim ip As System.Net.IPHostEntry = New System.Net.IPHostEntry
                            about.value = wanip & " (" & ip.HostName & ")"
                            ' The extra note is appended only when MyHS is off and the Find
                            ' service is disabled together.
                            If Not gMyHomeSeerEnabled And gDisableFindService Then
                                about.value &= " Unable to get WAN IP, MyHS and Find service disabled in setup"
                            End If
                            result.Add(about)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                'Device Count
                about = New about_item
                about.name = "Device Count"
                ' The count comes from DeviceListSL, while device_count_unfiltered further down
                ' reads DeviceListSync.
                about.value = DeviceListSL.Count.ToString
                result.Add(about)

                'Event count
                about = New about_item
                about.name = "Event Count"
                about.value = EventManager.Count().ToString
                result.Add(about)

                'Last event run
                If full Then
                    about = New about_item
                    about.name = "Last Event Ran"
                    ' Starting from Date.MinValue means any real trigger time is later. With no
                    ' events, the value reads ", Ran at " followed by MinValue.
                    Dim lastevent As DateTime = Date.MinValue
                    Dim lastevent_group As String = ""
                    Try
                        For Each evt As EventClass In EventManager.GetEvents("All Groups", "All Types")
                            If evt Is Nothing Then Continue For
                            ' DateDiff(Second, a, b) gives b minus a, so a negative result means
                            ' this event fired later than the best found so far. For example, a
                            ' best of 10:00:00 against a trigger at 10:00:05 gives -5, and the
                            ' event is taken. On a tie the earlier event in the list is kept.
                            If DateDiff(DateInterval.Second, evt.Last_Trigger_Time, lastevent) < 0 Then
                                lastevent = evt.Last_Trigger_Time
                                lastevent_group = evt.EvGroup.Group & " : " & evt.Name
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                    about.value = lastevent_group & ", Ran at " & lastevent.ToString
                    result.Add(about)

                    'count unique scripts in all events
                    Dim uniques As New SortedList
                    Dim file As String = ""
                    Try
                        For Each evt As EventClass In EventManager.GetEvents("All Groups", "All Types")
                            If evt Is Nothing Then Continue For
                            For Each act As EvAct_BASE In evt.Actions.GetAll
                                If act.Action_Type = ACTION_TYPE.ACTION_SCRIPT Then
                                    Dim action As EvACT_SCRIPT = CType(act, EvACT_SCRIPT)
                                    ' Script actions whose text starts with "&" are left out of
                                    ' the count entirely.
                                    If Not Left(action.Script.Trim, 1) = "&" Then
                                        file = action.Script
                                        ' InStr is 1-based and returns 0 when there is no "(". For
                                        ' example, "foo.vb(Main)" gives 7, and Mid keeps the first
                                        ' 6 characters, "foo.vb". Calls to different methods of
                                        ' one file therefore collapse to one entry.
                                        Dim indx As Int16 = CShort(InStr(action.Script, "("))
                                        If Not indx = 0 Then
                                            file = Mid(file, 1, indx - 1)
                                        End If
                                        If Not uniques.ContainsKey(file.ToLower) Then uniques.Add(file.ToLower, file)
                                    End If
                                End If
                            Next
                        Next
                    Catch ex As Exception
                    End Try
                    about = New about_item
                    about.name = "# of unique event scripts"
                    about.value = uniques.Count.ToString
                    result.Add(about)

                    'Connected Speaker Clients
                    about = New about_item
                    about.name = "Connected Speaker Clients"
                    ' The row is built only when REMSpeech reports at least one remote host. The
                    ' loop itself walks the whole shared clsREMSpeech.RemoteHostsList array, and
                    ' the ", " separator is inserted only between hosts marked valid.
                    If gSpeech.REMSpeech.RemoteHostsListCount > 0 Then
                        Try
                            Dim ep As New RemoteHost
                            Dim slist As String = ""
                            ' Entries not marked valid are skipped. The &nbsp; entity keeps each
                            ' host name and its address together when the value is rendered as
                            ' HTML.
                            For index = 0 To UBound(clsREMSpeech.RemoteHostsList)
                                ep = clsREMSpeech.RemoteHostsList(index)
                                If ep.valid Then
                                    If slist.Length > 0 Then
                                        slist &= ", "
                                    End If
                                    slist &= ep.hostname & "&nbsp;(" & ep.ipaddr & "):" & ep.instance
                                End If
                            Next
                            about.value = slist
                            result.Add(about)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                'Plug-ins Enabled
                about = New about_item
                about.name = "Plugins Enabled"
                ' The plug-ins row is omitted when GetList returns only whitespace.
                Dim list As String = gHSPI.pluginSetting.GetList()
                If Len(list.Trim) > 0 Then
                    about.value = list
                    result.Add(about)
                End If

                'Processor
                about = New about_item
                about.name = "Processor:"
                Try
                    ' CPUSpeed is multiplied by 1,000,000 before MakeKMG scales it, and "Hz" is
                    ' appended after the scaled text.
                    about.value = hsW.Processor & " at " & MakeKMG(hsW.CPUSpeed * 1000000, True, True) & "Hz"
                    result.Add(about)
                Catch ex As Exception
                End Try

                'Modules
                about = New about_item
                about.name = "Modules/Threads"
                Try
                    Dim p1 As Process = Process.GetCurrentProcess
                    about.value = p1.Modules.Count.ToString & " Modules, " & p1.Threads.Count.ToString & " Threads"
                    result.Add(about)
                Catch ex As Exception
                End Try

                'Threads
                Dim threads As Int32
                Dim ports As Int32
                ' GetAvailableThreads fills both the worker and completion-port counts, but only
                ' the worker count is reported.
                System.Threading.ThreadPool.GetAvailableThreads(threads, ports)
                about = New about_item
                about.name = "Available Threads"
                about.value = threads.ToString
                result.Add(about)

                'System load
                about = New about_item
                about.name = "System Load"
                Try
                    about.value = hsW.Process_Count.ToString & " Processes, " & hsW.Load_Percent.ToString & "% Load"
                    result.Add(about)
                Catch ex As Exception
                End Try

                'Memory avail/Mem total
                If Not hsW Is Nothing AndAlso (hsW.Physical_Memory_Free > 0 And hsW.Physical_Memory_Total > 0) Then
                    about = New about_item
                    about.name = "Free/Total Memory"
                    about.value = MakeKMG(hsW.Physical_Memory_Free, True, True) & "Bytes / " & MakeKMG(hsW.Physical_Memory_Total, True, True) & "Bytes (" & Format(CDbl(hsW.Physical_Memory_Free) / CDbl(hsW.Physical_Memory_Total), "#0% free)")
                    result.Add(about)
                End If

                'virtual/avail 
                If Not hsW Is Nothing AndAlso (hsW.Virtual_Memory_Total > 0 And hsW.Virtual_Memory_Free > 0) Then
                    about = New about_item
                    about.name = "Free/Total Virtual Memory"
                    about.value = MakeKMG(hsW.Virtual_Memory_Free, True, True) & "Bytes / " & MakeKMG(hsW.Virtual_Memory_Total, True, True) & "Bytes (" & Format(CDbl(hsW.Virtual_Memory_Free) / CDbl(hsW.Virtual_Memory_Total), "#0% free)")
                    result.Add(about)
                End If


                'HS Exe memory based on working set
                about = New about_item
                about.name = "HomeSeer Memory Used"
                Try
                    Dim p1 As Process = Process.GetCurrentProcess
                    ' This figure is the working set of the current process only; plug-in
                    ' processes are totalled in the next row.
                    about.value = MakeKMG(p1.WorkingSet64, False, True) & "bytes"
                    result.Add(about)
                Catch ex As Exception
                End Try

                'Plugins memory based on working set 
                about = New about_item
                about.name = "Plugin Memory Used"
                Try
                    Dim pages() As Process = Process.GetProcesses
                    Dim count As Int16 = 0
                    Dim total As Int64 = 0
                    For slot As Int16 = 0 To UBound(pages)
                        ' Every running process is scanned. Names are trimmed and upper-cased, so
                        ' "hspi_x" also matches, and those starting with HSPI_ or HSPI# contribute
                        ' their working set to the total.
                        If pages(slot).ProcessName.Trim.ToUpper.StartsWith("HSPI_") Or pages(slot).ProcessName.Trim.ToUpper.StartsWith("HSPI#") Then
                            total += pages(slot).WorkingSet64
                            count += 1
                        End If
                    Next
                    ' The row appears only when at least one plug-in process was found, and the
                    ' wording switches between singular and plural at a count of one.
                    If count > 0 Then
                        Dim s As String = ""
                        If count = 1 Then
                            s = count.ToString & " EXE Plug-In using "
                        Else
                            s = count.ToString & " EXE Plug-Ins using "
                        End If
                        about.value = s
                        about.value &= MakeKMG(total, False, True) & "bytes"
                        result.Add(about)
                    End If
                Catch ex As Exception
                End Try

                'Plugins Installed
                Try
                    Dim sb As New StringBuilder()
                    Dim lst = plugins_installed()
                    If Not lst Is Nothing Then
                        For Each ipi As plug_item In lst
                            sb.Append(ipi.Name & " " & ipi.Version)
                            sb.Append(",")
                        Next
                    End If
                    Dim csk As String = sb.ToString
                    ' Each entry is written as name, space, version and a trailing comma; TrimEnd
                    ' then strips the final comma. For example, "A 1,B 2," becomes "A 1,B 2", and
                    ' an empty or Nothing list gives an empty value.
                    csk = csk.TrimEnd(","c)
                    about = New about_item
                    about.name = "Plugins Installed"
                    about.value = csk
                    result.Add(about)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Returns bare file names, with no paths, from the scripts folder under gExePath. A
        ''' missing or unreadable folder is caught by the inner Try and produces an empty list.
        ''' </summary>
        Public Shared Function list_script_files() As List(Of String)
            Try
                Dim list As New List(Of String)
                Try
                    Dim directory As New System.IO.DirectoryInfo(FixPath(gExePath & "\scripts"))
                    Dim infos() As System.IO.FileInfo = directory.GetFiles("*")
                    For Each info As System.IO.FileInfo In infos
                        list.Add(info.Name)
                    Next
                Catch ex As Exception
                End Try
                Return list
            Catch ex As Exception
            End Try
        End Function
        ''' <summary>
        ''' Returns the text of a file inside the scripts folder. Anything else (a .vben file, a
        ''' path that resolves outside the folder, a missing file or any exception) yields an empty
        ''' string.
        ''' </summary>
        Public Shared Function script_text(ByVal filename As String) As String
            Try
                ' The .vben test is made on the raw name here and again at the check further down
                ' on the resolved path, because the normalised path is what is actually opened.
                If filename.ToLower.EndsWith(".vben") Then
                    Return ""
                End If
                Dim baseDir As String = IO.Path.GetFullPath(FixPath(gExePath & "\scripts"))
                ' The trailing separator makes the later prefix test need a full folder match, so
                ' a sibling folder such as "scripts2" does not pass as being inside "scripts".
                If Not baseDir.EndsWith(IO.Path.DirectorySeparatorChar) Then
                    baseDir &= IO.Path.DirectorySeparatorChar
                End If
                ' GetFullPath collapses ".." segments before the prefix test. For example,
                ' "..\other.txt" resolves to gExePath\other.txt, which does not start with the
                ' scripts folder, so an empty string is returned.
                Dim file As String = IO.Path.GetFullPath(FixPath(gExePath & "\scripts\" & filename))
                If Not file.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                    Return ""
                End If
                If file.ToLower.EndsWith(".vben") Then
                    Return ""
                End If
                If IO.File.Exists(file) Then
                    Return IO.File.ReadAllText(file)
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Lists bare file names from the Media folder under gExePath. Errors leave the list empty
        ''' rather than returning Nothing.
        ''' </summary>
        Public Shared Function list_audio_files() As List(Of String)
            Dim list As New List(Of String)
            Try
                Dim directory As New System.IO.DirectoryInfo(FixPath(gExePath & "\Media"))
                Dim infos() As System.IO.FileInfo = directory.GetFiles("*")
                For Each info As System.IO.FileInfo In infos
                    list.Add(info.Name)
                Next
            Catch ex As Exception
            End Try
            Return list
        End Function
        ''' <summary>
        ''' The getter reads the global gDeviceViewFormat directly; the setter does not store the
        ''' value.
        ''' </summary>
        Public Shared Property device_view_format() As DeviceViewFormat
            Get
                Return gDeviceViewFormat
            End Get
            Set(ByVal value As DeviceViewFormat)
            End Set
        End Property
        ''' <summary>
        ''' Counts DeviceListSync. If the count throws, the function returns the Integer default of
        ''' 0.
        ''' </summary>
        Public Shared Function device_count_unfiltered() As Integer
            Try
                device_count_unfiltered = DeviceListSync.Count
            Catch ex As Exception
            End Try

        End Function

        ''' <summary>
        ''' Shared holder for the request state. about_info reads UserName and remoteip from it, and
        ''' locations reads UserName.
        ''' </summary>
        Public Shared Property state() As StateObject
            Get
                Return _state
            End Get
            Set(ByVal value As StateObject)
                _state = value
            End Set
        End Property
        ''' <summary>
        ''' The edition is read live from clsRegister on every get, and the setter does not store
        ''' the value.
        ''' </summary>
        Public Shared Property system_type() As clsRegister.editions
            Get
                Return clsRegister.GetHSEdition
            End Get
            Set(ByVal value As clsRegister.editions)
            End Set
        End Property
        ''' <summary>
        ''' Plain shared backing field for user_agent, with no validation on set.
        ''' </summary>
        Shared _user_agent As String
        Public Shared Property user_agent() As String
            Get
                Return _user_agent
            End Get
            Set(ByVal value As String)
                _user_agent = value
            End Set
        End Property
        ''' <summary>
        ''' Plain shared backing field holding the id of the selected setup tab.
        ''' </summary>
        Shared _setup_tab_selected_id As String
        Public Shared Property setup_tab_selected_id() As String
            Get
                Return _setup_tab_selected_id
            End Get
            Set(ByVal value As String)
                _setup_tab_selected_id = value
            End Set
        End Property
        ''' <summary>
        ''' The location accessors that follow return the current global settings directly, with no
        ''' caching.
        ''' </summary>
        Public Shared Function location1_display_first() As Boolean
            Return bLocationFirst
        End Function

        Public Shared Function use_location2() As Boolean
            Return bUseLocation2
        End Function
        Public Shared Function location_name() As String
            Return gLocLabel
        End Function
        Public Shared Function location2_name() As String
            Return gLocLabel2
        End Function
        ''' <summary>
        ''' SetLocationsList fills three sorted lists for the state user, but only the first list's
        ''' values are returned, in SortedList key order.
        ''' </summary>
        Public Shared Function locations() As String()
            Try
                Dim list1 As New SortedList
                Dim list2 As New SortedList
                Dim list3 As New SortedList
                SetLocationsList(list1, list2, list3, state.UserName, False)
                ' With an empty list1 this declares locs(-1), a zero-length array, so the caller
                ' receives an empty array instead of an error.
                Dim locs(list1.Count - 1) As String
                list1.Values.CopyTo(locs, 0)
                Return locs
            Catch ex As Exception
            End Try
        End Function
        ''' <summary>
        ''' Shared flag backed by _Initialized; it is simply stored and returned.
        ''' </summary>
        Public Shared Property Initialized As Boolean
            Get
                Return _Initialized
            End Get
            Set(value As Boolean)
                _Initialized = value
            End Set
        End Property
        ''' <summary>
        ''' Shared user name stored independently of state.UserName; nothing here keeps the two
        ''' values in step.
        ''' </summary>
        Shared _user As String
        Public Shared Property user As String
            Get
                Return _user
            End Get
            Set(value As String)
                _user = value
            End Set
        End Property
    End Class
End Module
