' Handles form posts from the web UI's log, timers and counters, energy and run-script pages. Each
' handler parses the posted query string into name/value pairs and branches on its "action" value.
' The branches change shared page state (log filter fields, functions.StartIndex, WebUIEnergyPage
' selections) or scheduler objects reached through EventManager, and save timer and counter
' changes with Database_Utils.DoDBConfigItem. Results go back to the browser as entries in
' pageCommands or divToUpdate, where "REFRESH" asks for a reload. An exception inside a handler
' ends it through an empty Catch, so that action adds no page command.
Imports System.Web
Imports Scheduler.Classes
Imports Scheduler.AlvoTra
Imports Global_UtilsHS4
Imports HomeSeerAPI

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Applies one log page action to the shared log filter and paging state. Most branches reset
    ''' functions.StartIndex to 0 so a changed filter starts on the first page, then ask for a
    ''' refresh.
    ''' </summary>
    Private Sub LogPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")

        ' A post without an "action" value changes nothing.
        If action IsNot Nothing Then
            Try
                Select Case action
                    ' Clears the search text and moves to the first entry, then loads log.html
                    ' fresh with "newpage" instead of refreshing.
                    Case "clear_search"
                        Try
                            Web_UI_Log_Globals.Log_Entry_Text = ""
                            functions.StartIndex = 0
                            pageCommands.Add("newpage", "log.html")
                        Catch ex As Exception

                        End Try
                    ' Writes the whole log to html\export\log.txt under the program folder, one
                    ' tab-separated line per entry (time, source, type, text), then reloads the
                    ' page with a flag that offers the download.
                    Case "export"
                        Try
                            If Not IO.Directory.Exists(Global_Utils.FixPath(gExePath & "\html\export")) Then
                                IO.Directory.CreateDirectory(Global_Utils.FixPath(gExePath & "\html\export"))
                            End If
                            Dim filepath As String = Global_Utils.FixPath(gExePath & "\html\export\log.txt")
                            ' An error while deleting the old file is ignored; the StreamWriter
                            ' below opens the path without append and overwrites whatever is still
                            ' there.
                            If IO.File.Exists(filepath) Then
                                Try
                                    IO.File.Delete(filepath)
                                Catch ex As Exception

                                End Try
                            End If
                            Dim log = functions.log_page(0, True)
                            Using sw As New IO.StreamWriter(filepath)
                                For Each L In log
                                    Dim line As String = L.ltime & vbTab & L.lfrom & vbTab & L.ltype & vbTab & L.ltext
                                    sw.WriteLine(line)
                                Next
                            End Using
                            pageCommands.Add("newpage", "log.html?show_download=true")
                        Catch ex As Exception
                            ' Any failure in the export, such as a folder or file error, is shown
                            ' to the user as a warning popup instead of being dropped.
                            pageCommands.Add("popwarningmessage", "Failed to export log: " & ex.Message)
                        End Try

                    Case "set_autolog"
                        ' An unchecked checkbox is not posted, so a missing or empty "autolog"
                        ' value turns auto update off and any non-empty value turns it on.
                        Dim shouldLog As Boolean = If(Not Global_Utils.StringIsNullOrEmpty(parts("autolog")), True, False)
                        If shouldLog Then
                            SettingsManager.setVar("Settings", "gLogAutoUpdate", True, True, "")
                        Else
                            SettingsManager.setVar("Settings", "gLogAutoUpdate", False, True, "")
                        End If
                        pageCommands.Add("REFRESH", "TRUE")
                    ' Pages hold 1000 entries. A StartIndex of -1 counts as the first page, so
                    ' "next" goes to 1000. Overshooting is clamped back one page from the end:
                    ' with 2500 entries, 2000 becomes 3000, then 1500. With 500 entries, 0 becomes
                    ' 1000, then -500, then 0.
                    Case "next_page"
                        If functions.StartIndex = -1 Then
                            functions.StartIndex = 1000
                        Else
                            functions.StartIndex = functions.StartIndex + 1000
                        End If
                        If functions.StartIndex > functions.total_log_entries Then
                            functions.StartIndex = functions.total_log_entries - 1000
                            If functions.StartIndex < 0 Then
                                functions.StartIndex = 0
                            End If
                        End If
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "previous_page"
                        ' Moving back from 500 gives -500, which is clamped to 0, the first page.
                        functions.StartIndex = functions.StartIndex - 1000
                        If functions.StartIndex < 0 Then
                            functions.StartIndex = 0
                        End If
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "to_page"
                        If parts("page") IsNot Nothing Then
                            ' Page numbers are zero-based: page=3 starts at entry 3000. A
                            ' non-numeric value throws into the outer Catch, so nothing refreshes.
                            ' No upper bound is applied here.
                            functions.StartIndex = Convert.ToInt32(parts("page")) * 1000
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    Case "select_type"
                        ' "any", in any letter case, means no type filter and is stored as an
                        ' empty string. A missing "value" makes ToLower throw, and the action is
                        ' dropped.
                        Log_Type = parts("value")
                        If Log_Type.ToLower = "any" Then
                            Log_Type = ""
                        End If
                        functions.StartIndex = 0
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "select_from"
                        Log_From = parts("value")
                        If Log_From.ToLower = "any" Then
                            Log_From = ""
                        End If
                        functions.StartIndex = 0
                        pageCommands.Add("REFRESH", "TRUE")

                    ' Shows only entries from this moment on, with no end limit.
                    Case "filter_to_now"
                        Log_Date_Start = Date.Now
                        Log_Date_End = Date.MaxValue
                        functions.StartIndex = 0
                        pageCommands.Add("REFRESH", "TRUE")
                    ' Restores the default filter: entries from application start onward, with an
                    ' end time of 23:59. It clears priority, type, error code, source and text
                    ' filters and all paging positions.
                    Case "reset_time_filter"
                        Try
                            Log_Date_Start = AppStartDateTime
                            Log_Date_End = Date.MaxValue
                            Log_Time_Start_HR = AppStartDateTime.Hour
                            Log_Time_End_HR = 23
                            Log_Time_Start_MN = AppStartDateTime.Minute
                            Log_Time_End_MN = 59
                            Log_Priority = 0
                            Log_Show_NoPri = True
                            Log_Type = ""
                            Log_ErrorCode = 0
                            Log_ErrorCode_ShowAll = False
                            Log_From = ""
                            Log_Entry_Text = ""
                            Log_Entry_Regex = False
                            Log_Page_Filtered_Start_Index = 0
                            GetLogHTML_LastID = 0
                            Log_Page_Index = 0
                            Log_Page_Start_Col = New SortedList
                        Catch ex As Exception

                        End Try

                        pageCommands.Add("REFRESH", "TRUE")
                    ' Dates are applied before times, so a posted time is combined with whichever
                    ' date is current after this post. An unparseable date keeps the previous
                    ' value.
                    Case "apply_filter"
                        Dim d_start As String = parts("start_date")
                        If d_start <> "" Then
                            Dim parsed_start As DateTime
                            If DateTime.TryParse(d_start, parsed_start) Then Log_Date_Start = parsed_start
                        End If
                        Dim d_end As String = parts("end_date")
                        If d_end <> "" Then
                            Dim parsed_end As DateTime
                            If DateTime.TryParse(d_end, parsed_end) Then Log_Date_End = parsed_end
                        End If
                        Dim t_start As String = parts("start_time")
                        If t_start <> "" Then
                            Dim t_start_time As DateTime
                            ' The parse result is not checked. If the text does not parse,
                            ' t_start_time stays at its default midnight value, so the start time
                            ' becomes 00:00:00 on the current start date.
                            DateTime.TryParse(t_start, t_start_time)
                            Log_Date_Start = New DateTime(Log_Date_Start.Year, Log_Date_Start.Month, Log_Date_Start.Day, t_start_time.Hour, t_start_time.Minute, t_start_time.Second)
                        End If
                        Dim t_end As String = parts("end_time")
                        If t_end <> "" Then
                            Dim t_end_time As DateTime
                            DateTime.TryParse(t_end, t_end_time)
                            ' When the end date is still Date.MaxValue, end_time "18:30" gives
                            ' 9999-12-31 18:30:00, replacing the open end of day.
                            Log_Date_End = New DateTime(Log_Date_End.Year, Log_Date_End.Month, Log_Date_End.Day, t_end_time.Hour, t_end_time.Minute, t_end_time.Second)
                        End If
                        functions.StartIndex = 0
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "search_log"
                        Log_Entry_Text = parts("search_log_phrase")
                        functions.StartIndex = 0
                        pageCommands.Add("REFRESH", "TRUE")
                    ' "search" returns without a page command, so no refresh happens.
                    Case "search"
                        Exit Sub
                End Select
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resolves the timer or counter named in the post, then applies the action to it and saves it.
    ''' Every action that does not exit early ends by asking for a refresh.
    ''' </summary>
    Private Sub TimersCountersPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")
        ' tid and cid carry hex-encoded names. The decoded name is reused later for removal and
        ' for the counter trigger, so both variables hold plain names after lookup.
        Dim Timer_name_to_Restart_hex As String = parts("tid")
        Dim Counter_name_to_Restart_hex As String = parts("cid")

        Dim tmr As clsTIMER = Nothing
        Dim cntr As clsCOUNTER = Nothing

        Dim action_ok As Boolean
        ' This timer array serves two purposes: name lookup here and the running-timer list for
        ' the "update" action.
        Dim timers As clsTIMER() = EventManager.GetTimers
        ' tid takes precedence, so at most one item is resolved. action_ok is True only when a
        ' name matched an existing timer or counter.
        If Timer_name_to_Restart_hex IsNot Nothing Then
            Timer_name_to_Restart_hex = Global_Utils.DecodeHex(Timer_name_to_Restart_hex, Nothing)
            For Each tr In timers
                If tr.TimerName = Timer_name_to_Restart_hex Then
                    tmr = tr
                    action_ok = True
                    Exit For
                End If
            Next
        ElseIf Counter_name_to_Restart_hex IsNot Nothing Then
            Counter_name_to_Restart_hex = Global_Utils.DecodeHex(Counter_name_to_Restart_hex, Nothing)
            For Each cr In EventManager.GetCounters
                ' Null slots in the counter list are skipped so the name comparison cannot throw.
                If cr IsNot Nothing Then
                    If cr.CounterName = Counter_name_to_Restart_hex Then
                        cntr = cr
                        action_ok = True
                        Exit For
                    End If
                End If
            Next
        End If
        Try
            Select Case action
                Case "delete_timer"
                    If action_ok Then
                        ' When TimerRemove returns False, the user is warned that an event uses
                        ' the timer. The database call below runs in either case.
                        If Not EventManager.TimerRemove(Timer_name_to_Restart_hex) Then
                            pageCommands.Add("popwarningmessage", "Timer is used in an event, cannot delete, remove from from event first.")
                        End If

                        Database_Utils.DoDBConfigItem(DBDoWhat.DeleteTimer, Nothing, 0)
                    End If
                Case "delete_counter"
                    If action_ok Then
                        If Not EventManager.CounterRemove(Counter_name_to_Restart_hex) Then
                            pageCommands.Add("popwarningmessage", "Counter is used in an event, cannot delete, remove from from event first.")
                        End If

                        Database_Utils.DoDBConfigItem(DBDoWhat.DeleteCounter, Nothing, 0)
                    End If
                Case "change_tab"
                    ' Remembers the selected tab id so the next render opens on it.
                    functions.timers_counters_selected_tab = parts("id")
                Case "increment_counter"
                    ' These counter actions do not check action_ok. If no counter matched, cntr is
                    ' Nothing and the call throws into the outer Catch, so nothing is saved, no
                    ' trigger is queued and no refresh happens. On success, a counter trigger
                    ' evaluation is queued with the current time and the counter's name.
                    cntr.Increment()
                    Database_Utils.DoDBConfigItem(DBDoWhat.SaveCounter, Nothing, 0)
                    TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER With {.TimeVal = Now, .CounterName = Counter_name_to_Restart_hex}, False)
                Case "decrement_counter"
                    cntr.Decrement()
                    Database_Utils.DoDBConfigItem(DBDoWhat.SaveCounter, Nothing, 0)
                    TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER With {.TimeVal = Now, .CounterName = Counter_name_to_Restart_hex}, False)
                Case "reset_counter"
                    cntr.Reset()
                    Database_Utils.DoDBConfigItem(DBDoWhat.SaveCounter, Nothing, 0)
                    TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER With {.TimeVal = Now, .CounterName = Counter_name_to_Restart_hex}, False)
                Case "set_elapsed"
                    ' The values are converted before action_ok is checked. A missing field
                    ' converts to 0 and non-numeric text throws. TimeSpan normalises overflow:
                    ' days=1, hours=2, minutes=90 gives 1.03:30:00.
                    Dim days As Integer = Convert.ToInt32(parts("days"))
                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))
                    If action_ok Then
                        Dim el As New TimeSpan(days, hours, minutes, seconds)
                        tmr.T_ResetTo(el, Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer, Nothing, 0)
                    End If
                Case "new_counter"
                    Dim new_name As String = parts("countername")

                    ' The duplicate check comes before creation, so an existing name only produces
                    ' a warning and is not saved again.
                    If EventManager.CounterExists(new_name) Then
                        pageCommands.Add("popwarningmessage", "Counter exists, cannot add duplicate.")
                    Else
                        If Not EventManager.AddCounter(New clsCOUNTER(new_name)) Then
                            pageCommands.Add("popwarningmessage", "Failed to add counter.")
                        End If
                        ' Counters are saved even when AddCounter reports failure; the timer
                        ' branch below does the same.
                        Database_Utils.DoDBConfigItem(DBDoWhat.SaveCounter, Nothing, 0)
                    End If
                Case "new_timer"
                    Dim new_name As String = parts("timername")
                    If EventManager.TimerExists(new_name) Then
                        pageCommands.Add("popwarningmessage", "Timer exists, cannot add duplicate.")
                    Else
                        If Not EventManager.AddTimer(New clsTIMER(new_name)) Then
                            pageCommands.Add("popwarningmessage", "Failed to add timer.")
                        End If
                        Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer, Nothing, 0)
                    End If
                ' Used for polling. Each running timer's remaining time is written to the div
                ' keyed by its hex-encoded name, the same encoding used for tid. The early exit
                ' skips REFRESH so the page is not reloaded on every poll.
                Case "update"

                    For Each tr As clsTIMER In timers
                        If tr.Running Then
                            divToUpdate.Add(Global_Utils.EncodeHex(tr.TimerName, Nothing), FormatTimeSpanNoMS(tr.T_Remaining(Now)))
                        End If
                    Next
                    Exit Sub
                Case "resume"
                    If action_ok Then
                        tmr.T_Resume(Date.Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer, Nothing, 0)
                    End If
                Case "restart"
                    If action_ok Then
                        tmr.T_Start_Restart(Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer, Nothing, 0)
                    End If
                Case "reset"
                    If action_ok Then
                        ' Reset sets the elapsed time to zero at the current moment, through the
                        ' same call "set_elapsed" uses.
                        tmr.T_ResetTo(New TimeSpan(0, 0, 0), Date.Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer, Nothing, 0)
                    End If
                ' "set" and unknown actions return without a refresh.
                Case "set"
                    Exit Sub
                Case "stop"
                    If action_ok Then
                        tmr.T_Stop(Date.Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer, Nothing, 0)
                    End If
                Case Else
                    Exit Sub
            End Select
            ' Reached only by actions that did not exit early, including ones where action_ok was
            ' False.
            pageCommands.Add("REFRESH", "TRUE")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Updates the energy page's device selection, Y-axis mode or graph, then asks for a refresh.
    ''' </summary>
    Private Sub EnergyPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")
        Try
            Select Case action
                Case "select_energy_devices"
                    ' Replaces the whole selection. After clearing it, every posted key of the
                    ' form edevice_<ref> with a non-empty value adds that ref, so unchecked boxes,
                    ' which are not posted, end up deselected.
                    WebUIEnergyPage.RemoveAllDvRefs()
                    For i As Integer = 0 To parts.Count - 1
                        Try
                            Dim key As String = parts.GetKey(i)
                            ' ParseQueryString stores a value posted without a name under a
                            ' Nothing key, which is skipped here.
                            If key Is Nothing Then
                                Continue For
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts(key)) Then
                                Dim value As String = parts(key).Trim
                                If key.StartsWith("edevice_") Then
                                    ' "edevice_" is 8 characters, so edevice_123 yields "123".
                                    Dim ref As String = key.Substring(8) 'chop off edevice_
                                    WebUIEnergyPage.AddDvRef(ref)
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                    pageCommands.Add("REFRESH", "TRUE")
                Case "set_usage_cost"
                    Dim cntrl As String = parts("name")
                    ' Switches the graph between kWh and cost. DisplayYAxis stores "0" or "1" to
                    ' match, and any other name leaves the axis unchanged but still rebuilds the
                    ' display.
                    If cntrl = "energy_y_usage" Then
                        WebUIEnergyPage.Graph.YAxis = clsEnergy.EnergyType.kWh
                        WebUIEnergyPage.DisplayYAxis = "0"
                    ElseIf cntrl = "energy_y_cost" Then
                        WebUIEnergyPage.Graph.YAxis = clsEnergy.EnergyType.Cost
                        WebUIEnergyPage.DisplayYAxis = "1"
                    End If
                    WebUIEnergyPage.YAxisChanged = True
                    WebUIEnergyPage.BuildDisplayGraphicsArea(True, True)
                    pageCommands.Add("REFRESH", "TRUE")
                Case "select_device"
                    ' Toggles a single device: a ref that is already selected is removed,
                    ' otherwise it is added.
                    If WebUIEnergyPage.IsDvRefSelected(parts("ref")) Then
                        WebUIEnergyPage.RemoveDvRef(parts("ref"))
                    Else
                        WebUIEnergyPage.AddDvRef(parts("ref"))
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                Case "select_graph"
                    Dim selected_graph As String = parts("graph")
                    ' Loads the graph by its numeric id. A non-empty current device selection
                    ' replaces the graph's own device list.
                    WebUIEnergyPage.Graph = HSDBEnergy.GetGraph(Convert.ToInt32(selected_graph))
                    If WebUIEnergyPage.DisplaydvRefs <> "" Then
                        WebUIEnergyPage.Graph.dvRefs = WebUIEnergyPage.DisplaydvRefs
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs one script command typed into the control panel and writes its return value to the
    ''' "response" div.
    ''' </summary>
    Private Sub RunscriptPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")

        Try

            Select Case action
                Case "run_script_command"
                    Dim scriptcommand As String = parts("scriptcommand")
                    ' A missing "scriptcommand" makes Trim throw, and the post is dropped.
                    ' Whitespace-only input is ignored.
                    scriptcommand = scriptcommand.Trim
                    If scriptcommand <> "" Then
                        ' Every command is run with a leading "&". Input that already has one is
                        ' left as is, so "&x" and "x" run the same command.
                        If Not scriptcommand.StartsWith("&") Then
                            scriptcommand = "&" & scriptcommand
                        End If
                        ' The command is kept in gLastCPScript and logged before it runs. It then
                        ' runs under the posting user's name and rights.
                        gLastCPScript = scriptcommand
                        WriteMon("System", "Control Panel Immediate Script: " & gLastCPScript, "", 0, "HomeSeer", 0, True)
                        Dim retval As Object = TriggerRunScript(gLastCPScript, False, 1, "", False, "Manual Script Command", state.UserName, state.UserRights, "", Nothing, 0, True)
                        divToUpdate.Add("response", CStr(retval))
                    End If

            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Counts the users in UserList whose Rights share any bit with rights_check, and returns True
    ''' only when exactly one user matches. For example, with rights_check = 8 and users holding 9
    ''' and 2, one user matches and the result is True. No matches, two or more matches, or an
    ''' exception all give False.
    ''' </summary>
    Private Function CheckLastUserRights(rights_check As Integer) As Boolean
        Try
            Dim my_rights As Integer
            For Each de As DictionaryEntry In UserList
                Dim u As Users = CType(de.Value, Users)
                If (u.Rights And rights_check) <> 0 Then
                    my_rights += 1
                End If
            Next
            If my_rights = 1 Then
                Return True
            End If
            Return False
        Catch ex As Exception

        End Try
        Return False
    End Function

End Class
