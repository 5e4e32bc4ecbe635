' Shared, parameterless or lightly parameterised helper functions that supply ready-made values
' and lists for web pages: status icon file names, energy statistics and graphs, event timers and
' counters, a paged and styled view of the log database, camera lists, updater state, and serial
' port choices. Almost every function wraps its work in Try/Catch and falls back to an empty list,
' an empty string, 0, False or Nothing rather than raising. The log helpers share state: log_page
' stores StartIndex and EndIndex, which start_index and end_index then report. The log filter
' values are read from Web_UI_Log_Globals, so those settings apply to every caller.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.IO.Ports
Imports System.Web
Imports HomeSeerAPI
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports Scheduler.Boilerplate.clsScriptEnd
Imports Scheduler.Boilerplate.clsScriptStart
Imports Scheduler.Boilerplate.frmMain
Imports Scheduler.Boilerplate.HtmlTags
Imports Scheduler.AlvoTra
Imports Scheduler.WebUI_Boilerplate

Partial Module Global_UtilsHS4
    Partial Public Class functions

        ''' <summary>
        ''' Number of log entries fetched for one page; log_page uses it both to size the fetch and
        ''' to compute EndIndex.
        ''' </summary>
        Public Const CONST_LOG_PAGE_SIZE As Integer = 1000

        ''' <summary> Returns list of files in images/HomeSeer/status for use as device status icons </summary> 
        ''' <returns></returns>
        Public Shared Function status_icons() As List(Of String)
            Dim ret As New List(Of String)
            Try
                ' The full path of each file is enumerated, but only the bare file name is kept,
                ' so callers must rebuild the folder path themselves.
                For Each f In IO.Directory.EnumerateFiles(FixPath(gExePath & "\html\images\HomeSeer\status"))
                    ret.Add(IO.Path.GetFileName(f))
                Next
                ' Sorting is done after all names are collected; if enumeration throws partway,
                ' the names gathered so far are returned unsorted.
                ret = ret.OrderBy(Function(x) x).ToList()
            Catch ex As Exception

            End Try
            Return ret
        End Function


        ''' <summary> HomeSeer Energy Tool - latest energy graph </summary>
        ''' <returns></returns>
        Public Shared Function latest_energy_graph() As String
            Try
                ' On an exception the Catch falls through and the function returns Nothing, as do
                ' energy_devices and energy_graphs below.
                Return WebUIEnergyPage.GetGraph
            Catch ex As Exception

            End Try
        End Function
        Public Shared Function energy_devices() As List(Of WebUIEnergyPageBuilder.eref)
            Try
                Return WebUIEnergyPage.GetEnergyDevicesRefs
            Catch ex As Exception

            End Try
        End Function
        Public Shared Function energy_graphs() As List(Of WebUIEnergyPageBuilder.energy_graph)
            Try
                Return WebUIEnergyPage.GetGraphs
            Catch ex As Exception

            End Try
        End Function
        Public Shared Function energy_graph_usage_cost() As Integer
            Try
                ' The YAxis value of the current graph is returned only when a graph exists;
                ' otherwise, or on error, control reaches the final Return 0.
                If Not WebUIEnergyPage.Graph Is Nothing Then Return WebUIEnergyPage.Graph.YAxis
            Catch ex As Exception

            End Try

            Return 0
        End Function
        ''' <summary> HomeSeer Energy Tool - energy data statistics </summary>
        ''' <returns></returns>
        Public Shared Function energy_stats() As List(Of String())
            Dim ret As New List(Of String())
            Try
                ' Each statistic string is split on commas into one row of cells, and the rows
                ' keep this fixed order. If any call throws, the rows already added are still
                ' returned.
                ret.Add(WebUIEnergyPage.BuildGraphStatString("Current:", CSAlvoTra.EnergyRecord.enumEnergyStatsType.Current, Nothing, True).Split(CChar(",")))
                ret.Add(WebUIEnergyPage.BuildGraphStatString("Last Hour:", CSAlvoTra.EnergyRecord.enumEnergyStatsType.LastHour, Nothing, True).Split(CChar(",")))
                ret.Add(WebUIEnergyPage.BuildGraphStatString("Today:", CSAlvoTra.EnergyRecord.enumEnergyStatsType.Today, Nothing, True).Split(CChar(",")))
                ret.Add(WebUIEnergyPage.BuildGraphStatString("Yesterday:", CSAlvoTra.EnergyRecord.enumEnergyStatsType.Yesterday, Nothing, True).Split(CChar(",")))
                ret.Add(WebUIEnergyPage.BuildGraphStatString("This Month:", CSAlvoTra.EnergyRecord.enumEnergyStatsType.ThisMonth, Nothing, True).Split(CChar(",")))
                ret.Add(WebUIEnergyPage.BuildGraphStatString("Last Month:", CSAlvoTra.EnergyRecord.enumEnergyStatsType.LastMonth, Nothing, True).Split(CChar(",")))
                ret.Add(WebUIEnergyPage.BuildGraphStatString("Today Projected:", CSAlvoTra.EnergyRecord.enumEnergyStatsType.TodayProjected, Nothing, True).Split(CChar(",")))
                ret.Add(WebUIEnergyPage.BuildGraphStatString("This Month Projected:", CSAlvoTra.EnergyRecord.enumEnergyStatsType.ThisMonthProjected, Nothing, True).Split(CChar(",")))
            Catch ex As Exception

            End Try
            Return ret
        End Function
#If False Then ' Out of the build: functions.timer_item and counter_item are declared in Global_UtilsHS4.Classes.vb (same members).
        Public Class timer_item
            Public Property timername As String
            Public Property running As Boolean
            Public Property id As String
            Public Property elapsed As String
        End Class
        Public Class counter_item
            Public Property countername As String
            Public Property id As String
            Public Property value As Double
        End Class
#End If

        ''' <summary> List of HomeSeer Timers </summary>
        ''' <returns></returns>
        Public Shared Function timers() As List(Of timer_item)
            Dim ret As New List(Of timer_item)
            Try
                For Each t In EventManager.GetTimers()
                    Dim ti As New timer_item
                    ' The display name is HTML-encoded, but the id is hex-encoded from the raw
                    ' name, so ids stay stable whatever characters the name contains.
                    ti.timername = HttpUtility.HtmlEncode(t.TimerName)
                    ti.id = EncodeHex(t.TimerName)
                    ti.running = t.Running
                    ' Elapsed time is measured against the current clock and formatted without
                    ' milliseconds.
                    ti.elapsed = FormatTimeSpanNoMS(t.Elapsed(Now))
                    ret.Add(ti)
                Next
            Catch ex As Exception

            End Try
            Return ret
        End Function
        ''' <summary> List of HomeSeer Counters </summary>
        ''' <returns></returns>
        Public Shared Function counters() As List(Of counter_item)
            Dim ret As New List(Of counter_item)
            Try
                For Each c In EventManager.GetCounters()
                    Dim ci As New counter_item
                    ' Unlike timers, counter names are passed through without HTML encoding.
                    ci.countername = c.CounterName
                    ci.id = EncodeHex(c.CounterName, Nothing)
                    ci.value = c.Value
                    ret.Add(ci)
                Next
            Catch ex As Exception

            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Plain shared storage for whichever tab is selected, so the value persists across
        ''' requests for all users.
        ''' </summary>
        Public Shared Property timers_counters_selected_tab As String


        Public Shared Function date_short_format(dt As DateTime) As String
            Try
                ' Uses the current culture's short date pattern, so the same date renders
                ' differently under different locales.
                Return dt.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            Catch
                Return ""
            End Try

        End Function
        Public Shared Function time_short_format(dt As DateTime) As String
            Try
                Return dt.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            Catch
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Proxies the shared log filter text in Web_UI_Log_Globals, so setting it changes the
        ''' search for every later log query.
        ''' </summary>
        Public Shared Property log_search_phrase As String
            Get
                Return Web_UI_Log_Globals.Log_Entry_Text
            End Get
            Set(value As String)
                Web_UI_Log_Globals.Log_Entry_Text = value
            End Set
        End Property

        ''' <summary> The current selected log start date (Day/Month/Year) (e.g. 01/02/2020) </summary>
        ''' <returns></returns>
        Public Shared Function log_start() As String
            Try
                ' The "d" standard format yields the current culture's short date; if an exception
                ' occurs, the function returns Nothing.
                Return Web_UI_Log_Globals.Log_Date_Start.ToString("d")
            Catch

            End Try
        End Function
        ''' <summary> The current selected log start time (HH:mm) (e.g. 09:00) </summary>
        ''' <returns></returns>
        Public Shared Function log_start_time() As String
            Try
                If gLogShortTime Then
                    ' When gLogShortTime is set, a fixed 24-hour pattern is used; otherwise the
                    ' culture's short time pattern is used.
                    Return Web_UI_Log_Globals.Log_Date_Start.ToString("HH:mm")
                Else
                    Return Web_UI_Log_Globals.Log_Date_Start.ToString(DateTimeFormatInfo.CurrentInfo.ShortTimePattern)
                End If
            Catch
            End Try
        End Function
        ''' <summary> The current selected log end date (Day/Month/Year) (e.g. 01/02/2020) </summary>
        ''' <returns></returns>
        Public Shared Function log_end() As String
            Try
                ' DateTime.MaxValue marks "no end date", which is shown as an empty field rather
                ' than a far-future date.
                If Web_UI_Log_Globals.Log_Date_End = DateTime.MaxValue Then Return ""
                If gLogShortTime Then
                    Return Web_UI_Log_Globals.Log_Date_End.ToString("d")
                Else
                    Return Web_UI_Log_Globals.Log_Date_End.ToString(DateTimeFormatInfo.CurrentInfo.ShortDatePattern)
                End If
            Catch
            End Try
        End Function
        ''' <summary> The current selected log end time (HH:mm) (e.g. 09:00) </summary>
        ''' <returns></returns>
        Public Shared Function log_end_time() As String
            Try
                If Web_UI_Log_Globals.Log_Date_End = DateTime.MaxValue Then Return ""
                Return Web_UI_Log_Globals.Log_Date_End.ToString(DateTimeFormatInfo.CurrentInfo.ShortTimePattern)
            Catch
            End Try
        End Function
        ''' <summary> List of log types </summary>
        ''' <returns></returns>
        Public Shared Function log_types() As String()
            ' A single-entry array holding "None" is the fallback returned when the database query
            ' throws.
            Dim lo(0) As String
            lo(0) = "None"

            Try
                lo = HSDBLog.GetLog_Unique(LogDatabase.enumGetLogUnique.Log_Type)
            Catch
            End Try
            Return lo
        End Function
        ''' <summary> The currently selected log type </summary>
        ''' <returns></returns>
        Public Shared Function log_type_selected() As String
            Try
                Return Web_UI_Log_Globals.Log_Type
            Catch
                Return ""
            End Try
        End Function
        ''' <summary> List of log "froms" </summary>
        ''' <returns></returns>
        Public Shared Function log_froms() As String()
            Dim lo(0) As String
            lo(0) = "None"

            Try
                lo = HSDBLog.GetLog_Unique(LogDatabase.enumGetLogUnique.Log_From)
            Catch
            End Try
            Return lo
        End Function
        ''' <summary> The currently selected log type "from" </summary>
        ''' <returns></returns>
        Public Shared Function log_from_selected() As String
            Try
                Return Web_UI_Log_Globals.Log_From
            Catch
                Return ""
            End Try
        End Function
        ''' <summary> The total number of log entries </summary>
        ''' <returns></returns>
        Public Shared Function total_log_entries() As Integer
            Try
                ' Counts only the entries that match the current filters in the log system, not
                ' every row in the database.
                Return gLogSystem.GetDBLogDataMatchCountOnly()
            Catch
                Return 0
            End Try
        End Function
        ''' <summary> The minimum date from the log entries as "year,month,day" (zero offset) (e.g. 2020,0,28) </summary>
        ''' <returns></returns>
        Public Shared Function min_log_date() As String
            Try
                Dim ld = HSDBLog.GetLog_Date(True)
                Dim d = ld.Day
                ' The month is shifted to a zero-based value, so 15 March 2021 becomes
                ' "2021,2,15", matching the zero-based month numbering that JavaScript Date uses.
                Dim m = ld.Month - 1
                Dim y = ld.Year

                Return y.ToString() & "," & m.ToString() & "," & d.ToString()
            Catch
                Return ""
            End Try
        End Function
        ''' <summary> The maximum date from the log entries as "year,month,day" (zero offset) (e.g. 2020,0,28) </summary>
        ''' <returns></returns>
        Public Shared Function max_log_date() As String
            Try
                ' Passing False asks for the latest log date, where min_log_date passes True for
                ' the earliest.
                Dim ld = HSDBLog.GetLog_Date(False)
                Dim d = ld.Day
                Dim m = ld.Month - 1
                Dim y = ld.Year

                Return y.ToString() & "," & m.ToString() & "," & d.ToString()
            Catch
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Holds -1 as a sentinel for the first page; start_index reports that case as 0.
        ''' </summary>
        Public Shared Property StartIndex As Integer
        Public Shared Function start_index() As Integer
            If StartIndex = -1 Then Return 0
            Return StartIndex
        End Function
        ''' <summary>
        ''' Reflects the value most recently set by log_page, so it is only meaningful after
        ''' log_page has run.
        ''' </summary>
        Public Shared Function end_index() As Integer
            Return EndIndex
        End Function

        Public Shared Property total_log_entries_last_div_update As Integer
        ''' <summary> The current log page for the given log page start index and the previously selected page size (Page size default is 1000) </summary>
        ''' <param name="start">The page start index</param>
        ''' <param name="all_pages">Retrieve all pages (will ignore start parameter)</param>
        ''' <returns></returns>
        Public Shared Function log_page(start As Integer, Optional all_pages As Boolean = False) As List(Of lentry)

            Try
                Dim ret As New List(Of lentry)

                Dim tle As Integer
                ' Matching entry count; EndIndex is capped to it. For example, with 2500 matches
                ' and start 2000, EndIndex becomes 3000 and is then cut to 2500.
                tle = gLogSystem.GetDBLogDataMatchCountOnly()

                ' Page index start
                StartIndex = start
                EndIndex = start + CONST_LOG_PAGE_SIZE

                If end_index() > tle Then EndIndex = tle

                ' A start of zero or below is normalised to the -1 sentinel, which later selects
                ' the no-offset fetch.
                If StartIndex <= 0 Then
                    StartIndex = -1
                End If

                Dim logs As LogEntry()
                Dim le As LogEntry
                ' Fetches a single entry in the current sort order so that its LogId can serve as
                ' the anchor for page offsets. If no entry matches, logs(0) throws, the Catch
                ' swallows it, and the function returns Nothing.
                logs = gLogSystem.GetDBLogDataMatch(-1, -1, 1, Not gLogOrderBottom)
                Dim idstart As Integer = logs(0).LogId
                Dim idend As Integer
                If StartIndex = -1 Then
                    idend = -1
                Else
                    ' The page offset is applied to the anchor id, downward for one sort order and
                    ' upward for the other. For example, with anchor id 5000 and start 1000, idend
                    ' is 4000 when gLogOrderBottom is False. This assumes that ids are contiguous
                    ' in the sort direction.
                    idend = idstart
                    If Not gLogOrderBottom Then
                        idend -= StartIndex
                    Else
                        idend += StartIndex
                    End If
                End If

                If all_pages Then
                    ' With all_pages, the count is the total number of matches, so the whole
                    ' filtered log comes back in one list starting from idend.
                    logs = gLogSystem.GetDBLogDataMatch(idend, -1, tle, Not gLogOrderBottom)
                Else
                    logs = gLogSystem.GetDBLogDataMatch(idend, -1, CONST_LOG_PAGE_SIZE, Not gLogOrderBottom)
                End If
                For Each le In logs
                    Dim l As New lentry
                    If gLogShortTime Then
                        ' The fixed pattern gives month/day/year with a 24-hour time regardless of
                        ' culture; the other branch uses the culture default.
                        l.ltime = le.LogTime.ToString("M/dd/yyyy HH:mm:ss")
                    Else
                        l.ltime = le.LogTime.ToString
                    End If
                    l.ltype = le.LogType

                    If gDetailedLog Then
                        l.ltext = le.LogText
                    Else
                        ' Unless detailed logging is on, script blocks are stripped first and then
                        ' the remaining HTML tags, leaving plain text.
                        l.ltext = StripHTMLScript(le.LogText, False)
                        l.ltext = StripHTML(l.ltext, False)
                    End If
                    l.lfrom = le.LogFrom

                    ' Highlight red if error, I didn't use CSS format for case of Windows Media Center
                    If CheckLogError(le.LogType) Or CheckLogError(le.LogText) Then l.lstyle = "#FF0000"
                    If CheckLogWarning(le.LogType) Or CheckLogWarning(le.LogText) Then l.lstyle = "#D58000"

                    ' User style formatting
                    If StringIsNullOrEmpty(le.LogStyleColor) Then
                        Dim user_style_format = gLogSystem.ApplyFilters(le)
                        If user_style_format <> "#000000" Then
                            l.lstyle = user_style_format
                        End If
                    Else
                        l.lstyle = le.LogStyleColor
                    End If
                    ' After this default, lstyle is never empty, so any value not beginning with
                    ' "#" is treated as a CSS class name.
                    If String.IsNullOrEmpty(l.lstyle) Then l.lstyle = "#000000"
                    If l.lstyle.StartsWith("#") Then
                        l.lstyle_is_color = True
                    ElseIf l.lstyle <> "" Then
                        l.lstyle_is_class = True
                    End If
                    ret.Add(l)
                Next
                Return ret

            Catch
            End Try

            Return Nothing
        End Function
        Private Shared _camera_id As String
        Public Shared Property camera_id As String
            Get
                Return _camera_id
            End Get
            Set(value As String)
                _camera_id = value
            End Set
        End Property
        Public Shared Function camera_id_to_name(id As String) As String
            Try
                ' Returns the name only when FoscamAccess exists; otherwise, or on error, the
                ' empty string below is returned.
                If (Not HST_Server.FoscamAccess Is Nothing) Then Return HST_Server.FoscamAccess.CameraName(id)

            Catch

            End Try
            Return ""
        End Function
        Private Shared _camera_name As String
        Public Shared Property camera_name As String
            Get
                Return _camera_name
            End Get
            Set(value As String)
                _camera_name = value
            End Set
        End Property
        Public Shared Function camera_supports_panning(camid As String) As Boolean

            Try
                ' FoscamAccess cameras count as panning only when their MAC matches and they
                ' report pan and tilt support. If FoscamAccess is Nothing, the exception is caught
                ' and False is returned.
                If HST_Server.FoscamAccess.CamList.Count > 0 Then
                    Dim entry As DictionaryEntry
                    Dim camdesc As HSPI_HSTOUCH.FoscamFinder.CamDesc
                    Dim evbEnum5 As IDictionaryEnumerator = HST_Server.FoscamAccess.CamList.GetEnumerator()
                    While evbEnum5.MoveNext()
                        entry = evbEnum5.Current
                        camdesc = entry.Value
                        If camdesc.CamMAC = camid Then
                            If camdesc.CamSupportsPanTilt = True Then
                                Return True
                            End If
                        End If
                    End While
                End If

                ' Any manual camera whose CamID matches is reported as supporting panning, without
                ' checking a capability flag.
                For Each entry As DictionaryEntry In HST_Server.ManualCameraAccess.CamList
                    Dim aValue As HSPI_HSTOUCH.ManualCamera.CamDescManual = entry.Value
                    If aValue.CamID = camid Then
                        Return True
                    End If
                Next
            Catch
            End Try

            Return False
        End Function
        Public Shared Function camera_snapshots() As List(Of cam_item)
            Dim ret As New List(Of cam_item)
            Try
                If HST_Server Is Nothing Then Return ret
                If HST_Server.FoscamAccess Is Nothing Then Return ret

                If HST_Server.FoscamAccess.CamList.Count > 0 Then
                    Dim entry As DictionaryEntry
                    Dim camdesc As HSPI_HSTOUCH.FoscamFinder.CamDesc
                    Dim evbEnum5 As IDictionaryEnumerator = HST_Server.FoscamAccess.CamList.GetEnumerator()
                    While evbEnum5.MoveNext()
                        entry = evbEnum5.Current
                        camdesc = entry.Value
                        Dim ci = New cam_item
                        ci.name = camdesc.CamName
                        ci.id = camdesc.CamMAC

                        ' A FoscamAccess camera is listed only if a "pass_" plus MAC entry in the
                        ' Cameras section of the ini file is non-empty.
                        Dim time As String = GetSettingWithFile("", "Cameras", "pass_" + camdesc.CamMAC, "", "hspi_HSTouch.ini")
                        If time <> "" Then
                            ret.Add(ci)
                        End If
                    End While
                End If

                ' Every manual camera is added unconditionally after the discovered ones.
                For Each entry As DictionaryEntry In HST_Server.ManualCameraAccess.CamList
                    Dim aValue As HSPI_HSTOUCH.ManualCamera.CamDescManual = entry.Value
                    Dim ci = New cam_item
                    ci.name = aValue.CamName
                    ci.id = aValue.CamID

                    ret.Add(ci)
                Next
            Catch
            End Try
            Return ret
        End Function
        Private Shared _selected_plugin_search As String
        Public Shared Property selected_plugin_search As String
            Get
                Return _selected_plugin_search
            End Get
            Set(value As String)
                _selected_plugin_search = value
            End Set
        End Property
        Public Shared Function selected_plugin_list() As String
            Try
                ' Returns the stored search text; if an exception occurs, the function returns
                ' Nothing.
                Return selected_plugin_search
            Catch
            End Try
        End Function

        Public Shared Function featured_available() As Boolean
            Try
                ' Returns True at the first featured package, so the scan stops early; an
                ' exception while enumerating gives False.
                For Each package In UpdaterV2.UpdaterPackages.Packages
                    If package.Featured Then Return True
                Next
            Catch ex As Exception

            End Try
            Return False

        End Function

        Public Shared Function download_updates() As Boolean
            ' Throttles downloads to one every 10 minutes (600 seconds). Within that window True
            ' is reported without downloading anything.
            If DateTime.Now.Subtract(last_updater_download_time).TotalSeconds < 10 * 60 Then Return True
            Dim val = UpdaterV2.DownloadUpdates()
            If val Then
                ' The timestamp moves forward only on success, so a failed download is retried on
                ' the very next call.
                last_updater_download_time = DateTime.Now
            End If
            Return val
        End Function

        Public Shared Function com_ports(plugin_name As String, plugin_instance As String) As List(Of port)
            Dim ret As New List(Of port)
            Try
                Dim selected_val As String = ""
                ' The setting key combines the trimmed plugin name and the instance, for example
                ' "COMPort_MyPlugin:2". COM1 is the default when no value is stored.
                selected_val = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & plugin_name.Trim() & ":" & plugin_instance, "COM1")

                For Each sPort As String In My.Computer.Ports.SerialPortNames()
                    ' Port names that are Nothing or blank are skipped. The rest are compared
                    ' trimmed and case-insensitively, so "com3 " matches a stored "COM3".
                    If Not sPort Is Nothing AndAlso Not String.IsNullOrEmpty(sPort.Trim()) Then
                        Dim p As New port
                        p.port_name = sPort
                        If sPort.Trim().ToUpper() = selected_val.ToUpper() Then
                            p.selected = True
                        End If
                        ret.Add(p)
                    End If
                Next
            Catch
            End Try
            Return ret
        End Function
        Public Shared Function strip_html(html As String) As String
            Try
                ' Delegates to StripHTML with False; if an exception occurs, the function returns
                ' Nothing.
                Return StripHTML(html, False)
            Catch
            End Try
        End Function
    End Class
End Module
