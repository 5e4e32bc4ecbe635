' Keeps the log and energy databases within configured age and size limits, and routes debug text
' selected by bits of gDebug to the monitor or to debug files under the executable's folder. Both
' prune routines follow one pattern: measure the file size, delete data one hour at a time, and
' run a vacuum or compaction when a delete does not shrink the file. In_PruneHSLog and
' In_PruneEnergyLog stop the prune routines from running twice at once. LastLogPrune and
' LastEnergyPrune limit their informational messages to about one an hour. The remaining helpers
' find devices by name, calculate sunrise and sunset, read config lines, parse time strings and
' read or set device values by reference.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Web
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Text.RegularExpressions


Partial Module Global_Utils

	''' <summary>
	''' Works in two phases. First it deletes records matched by a cutoff of now minus
	''' gLogDaysToKeep days. If the file is still larger than gLogSizeMB, it moves the cutoff
	''' forward one hour at a time and deletes again, until the size fits or the cutoff reaches now.
	''' </summary>
	Friend Sub PruneHSLog()

		Dim db As String
        Dim LastFileSize As Long
        Dim FileSize As Long
        Dim FileSizeMB As Double

        ' The flag is set inside the Try and cleared after it, including when an exception is
        ' caught, so a later call can run again.
        If In_PruneHSLog Then Exit Sub
		If HSDB Is Nothing Then Exit Sub
		db = HSDBLog.GetDB
		If File.Exists(db) = False Then Exit Sub

		Dim sw As New Stopwatch
		sw.Start()

		Try
			fDEBUG_THREADPOOL("Prune HS log started...")

			In_PruneHSLog = True
            ' For example, gLogDaysToKeep = 30 gives a cutoff 30 days before now. The count is
            ' taken first so the message can report how many records were deleted.
            Dim dtPrune As Date = Now.Subtract(New TimeSpan(gLogDaysToKeep, 0, 0, 0))
            Dim cnt As Integer = gLogSystem.GetDBLogDataMatchCount(dtPrune)
            If cnt > 0 Then
                If Not HSDBLog.DeleteLog(dtPrune) Then
                    WriteMon("Log Error", cnt.ToString & " failed to be deleted from the logging database - check the log for details or restart HS4 to attempt to resolve this issue.", "", 0, "HomeSeer", 0, True)
                Else
                    ' LastLogPrune changes only when more than 59 minutes have passed, so this
                    ' message and the other hourly ones appear at most about once an hour.
                    If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then WriteMon("Log Maintenance", cnt.ToString & " records, selected by date/time, were removed from the log database.", "", 0, "HomeSeer", 0, True)
                    ' A vacuum runs only after a large delete. A failed vacuum is ignored so that
                    ' the size check can still go ahead.
                    If cnt > 2000 Then
                        Try
                            HSDBLog.VacuumLogDB()
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If

            Dim vacuumed As Boolean = False
            FileSize = GetFileSize(HSDBLog.GetDB())
            ' A size below 1 ends the Try early and skips size pruning, but execution still
            ' reaches the flag reset after End Try.
            If FileSize < 1 Then Exit Try
            ' 1048576 bytes is one MB, so 157286400 bytes gives 150.
            FileSizeMB = FileSize / 1048576
            If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then WriteMon("Log Info", "The log database is currently " & Math.Round(FileSizeMB, 2).ToString & "MB in size.", "", 0, "HomeSeer", 0, True)
            If FileSizeMB <= gLogSizeMB Then Exit Try

            Dim TotalPruned As Integer
            ' With 30 days kept, the first pass moves the cutoff to now minus 30 days plus one
            ' hour, which deletes one more hour of the oldest records. At most about 720 passes
            ' can run before the cutoff reaches now.
            Do
                dtPrune = dtPrune.AddHours(1)
                If dtPrune >= Now Then Exit Do
                cnt = gLogSystem.GetDBLogDataMatchCount(dtPrune)
                ' TotalPruned counts only the records deleted in this size-driven phase, not those
                ' from the age-based delete above.
                TotalPruned += cnt
                If cnt > 0 Then
                    vacuumed = False
                    ' A failed delete is reported, but the loop goes on to the next hour.
                    If Not HSDBLog.DeleteLog(dtPrune) Then WriteMon("Log Error", cnt.ToString & " failed to be deleted from the logging database - check the log for details or restart HS4 to attempt to resolve this issue.", "", 0, "HomeSeer", 0, True)
                    ' The size is compared before and after the delete. If the file did not
                    ' shrink, a vacuum is tried to reclaim the freed space.
                    LastFileSize = FileSize
                    FileSize = GetFileSize(HSDBLog.GetDB())
                    If FileSize < 1 Then Exit Do
                    FileSizeMB = FileSize / 1048576

                    'If we haven't made progress, exit
                    If LastFileSize <= FileSize Then
                        If vacuumed Then Exit Do
                        'since we aren't making progress, compact the database before deleting more records

                        vacuumed = True
                        Try
                            HSDBLog.VacuumLogDB()
                        Catch ex As Exception
                        End Try
                    End If

                    If FileSizeMB <= gLogSizeMB Then Exit Do
                End If
            Loop

            ' The warning appears whenever the loop ends with the file still over the limit: the
            ' cutoff reached now, the size could not be read, or the limit was not met.
            If FileSizeMB > gLogSizeMB Then WriteMon("Log Warning", "Log database maintenance may be needed. (" & Convert.ToInt32(FileSizeMB).ToString & " >= " & gLogSizeMB.ToString & ")", "", 0, "HomeSeer", 0, True)

            If TotalPruned > 0 Then
                If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then WriteMon("Log Maintenance", TotalPruned.ToString & " additional records were removed from the log database to reduce its size to " & Math.Round(FileSizeMB, 2).ToString & "MB.", "", 0, "HomeSeer", 0, True)
            End If

        Catch ex As Exception
            WriteMon("Log Error", "Exception pruning log database records: " & ex.Message, "", 0, "HomeSeer", 0, True)
            In_PruneHSLog = False
        End Try

        In_PruneHSLog = False
        ' This runs after every prune, so the hourly window is measured from the last time any
        ' message was allowed.
        If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then LastLogPrune = Now

        sw.Stop()
        ' The timing is only written when bit 64 of gDebug is set, through fDEBUG_THREADPOOL.
        fDEBUG_THREADPOOL("Prune HS log ended, elapsed time: " & sw.ElapsedMilliseconds.ToString & " milliseconds")

    End Sub

    ''' <summary>
    ''' Prunes by size only. It first compacts the energy data. If the file is still over
    ''' gEnergySizeMB, it deletes energy detail hour by hour, starting from the Amount_End of the
    ''' record returned by GetEnergyLast.
    ''' </summary>
    Friend Sub PruneEnergyDatabase()

        Dim db As String
        Dim cnt As Integer
        Dim LastFileSize As Long
        Dim FileSize As Long
        Dim FileSizeMB As Double
        Dim TotalPruned As Integer

        If In_PruneEnergyLog Then Exit Sub

        ' A size limit of 0 turns energy pruning off completely.
        If gEnergySizeMB = 0 Then Exit Sub

        If HSDBEnergy Is Nothing Then Exit Sub
        db = HSDBEnergy.GetDB
        If File.Exists(db) = False Then Exit Sub

        Try
            If HSDBEnergy Is Nothing Then
                LastEnergyPrune = Now
                Exit Sub
            End If

            In_PruneEnergyLog = True

            Dim vacuumed As Boolean = False
            FileSize = GetFileSize(HSDBEnergy.GetDB())
            If FileSize < 1 Then Exit Try
            FileSizeMB = FileSize / 1048576
            If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then WriteMon("Energy DB", "The Energy log database is currently " & Math.Round(FileSizeMB, 2).ToString & "MB in size.", "", 0, "HomeSeer", 0, True)
            If FileSizeMB <= gEnergySizeMB Then Exit Try

            ' Compaction runs before any deletion, and the size is read again so that detail
            ' records are only deleted if compaction alone was not enough.
            CompactEnergyDatabase()

            FileSize = GetFileSize(HSDBEnergy.GetDB())
            If FileSize < 1 Then Exit Try
            FileSizeMB = FileSize / 1048576
            If FileSizeMB <= gEnergySizeMB Then Exit Try

            Dim EnergyLast As EnergyAPIModule.EnergyData
            EnergyLast = HSDBEnergy.GetEnergyLast()
            ' Without a last energy record there is no start time for the hourly cutoff, so
            ' nothing is deleted.
            If EnergyLast Is Nothing Then Exit Try
            Dim dt As Date = EnergyLast.Amount_End
            Do
                dt = dt.AddHours(1)
                If dt >= Now Then Exit Do
                ' DeleteEnergyDetail returns the number of rows it removed, and these are added to
                ' TotalPruned for the summary message.
                cnt = HSDBEnergy.DeleteEnergyDetail(dt)
                TotalPruned += cnt
                If cnt > 0 Then
                    vacuumed = False
                    LastFileSize = FileSize
                    FileSize = GetFileSize(HSDBEnergy.GetDB())
                    If FileSize < 1 Then Exit Do
                    FileSizeMB = FileSize / 1048576

                    'If we haven't made progress, exit
                    If LastFileSize <= FileSize Then
                        If vacuumed Then Exit Do
                        'since we aren't making progress, compact the database before deleting more records

                        vacuumed = True
                        Try
                            HSDBEnergy.VacuumEnergyDB()
                        Catch ex As Exception
                        End Try
                    End If

                    If FileSizeMB <= gEnergySizeMB Then Exit Do
                End If
            Loop

            If FileSizeMB > gEnergySizeMB Then WriteMon("Energy DB Warning", "Energy database maintenance may be needed. (" & Convert.ToInt32(FileSizeMB).ToString & " >= " & gEnergySizeMB.ToString & ")", "", 0, "HomeSeer", 0, True)

            If TotalPruned > 0 Then
                If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then
                    ' The size is read again so that the message reports the size after the last
                    ' delete or vacuum.
                    FileSize = GetFileSize(HSDBEnergy.GetDB)
                    If FileSize > 0 Then FileSizeMB = FileSize / 1048576
                    WriteMon("Energy DB Maintenance", TotalPruned.ToString & " additional records were removed from the energy database to reduce its size to " & Math.Round(FileSizeMB, 2).ToString & "MB.", "", 0, "HomeSeer", 0, True)
                End If
            End If

        Catch ex As Exception
            WriteMon("Energy DB Error", "Exception pruning energy database records: " & ex.Message, "", 0, "HomeSeer", 0, True)
            In_PruneEnergyLog = False
        End Try

        In_PruneEnergyLog = False
        If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then LastEnergyPrune = Now
    End Sub

	''' <summary>
	''' Exceptions from Compact_Energy_Data are caught and dropped by the inner Try, so
	''' PruneEnergyDatabase always goes on to check the size again.
	''' </summary>
	Friend Sub CompactEnergyDatabase()
        If HSDBEnergy Is Nothing Then Exit Sub
        Dim db As String = HSDBEnergy.GetDB
        If File.Exists(db) = False Then Exit Sub
        Try
            Try
                HSDBEnergy.Compact_Energy_Data()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteMon("Energy DB Error", "Exception compacting energy database records: " & ex.Message, "", 0, "HomeSeer", 0, True)
            In_PruneEnergyLog = False
        End Try
    End Sub


    ''' <summary>
    ''' Each fDEBUG_ helper tests one bit of gDebug. For example, gDebug = 66 (64 + 2) turns on both
    ''' thread-pool and event output. The hh:mm:ss:ffff stamp uses a 12-hour clock and
    ''' ten-thousandths of a second.
    ''' </summary>
    Public Sub fDEBUG_THREADPOOL(ByVal txt As String)
        If (gDebug And 64) = 64 Then
            WriteMon("THREADPOOL DEBUG", Format(Now, "hh:mm:ss:ffff") & ": " & txt, "", 0, "HomeSeer", 0, True)
        End If
    End Sub

    ''' <summary>
    ''' The same bit value is passed to WriteDebugLog, which maps bit 1 to Debug_Scripts.log and
    ''' also appends the text to the composite file.
    ''' </summary>
    Public Sub fDEBUG_SCRIPTS(ByVal txt As String)
        If (gDebug And 1) = 1 Then
            WriteDebugLog(txt, 1)
        End If
    End Sub

    ''' <summary>
    ''' Event, email and status-change debugging go to the monitor with a timestamp rather than to a
    ''' debug file.
    ''' </summary>
    Public Sub fDEBUG_EVENTS(ByVal txt As String)
        If (gDebug And 2) = 2 Then
            WriteMon("EVENT DEBUG", Format(Now, "hh:mm:ss:ffff") & ": " & txt, "", 0, "HomeSeer", 0, True)
        End If
    End Sub

    Public Sub fDEBUG_EMAIL(ByVal txt As String)
        If (gDebug And 4096) = 4096 Then
            WriteMon("EMAIL DEBUG", Format(Now, "hh:mm:ss:ffff") & ": " & txt, "", 0, "HomeSeer", 0, True)
        End If
    End Sub

    Public Sub fDEBUG_CONDITIONS(ByVal txt As String)
        If (gDebug And 4) = 4 Then
            WriteDebugLog(txt, 4)
        End If
    End Sub

    Public Sub fDEBUG_STATUS_CHANGE(ByVal txt As String)
        If (gDebug And 8) = 8 Then
            WriteMon("STATUS DEBUG", Format(Now, "hh:mm:ss:ffff") & ": " & txt, "", 0, "HomeSeer", 0, True)
        End If
    End Sub

    Public Sub fDEBUG_TRACE(ByVal txt As String)
        If (gDebug And 16) = 16 Then
            WriteDebugLog(txt, 16)
        End If
    End Sub

    Public Sub fDEBUG_PI_CALLS(ByVal txt As String)
        If (gDebug And 128) = 128 Then
            WriteDebugLog(txt, 128)
        End If
    End Sub

    Public Sub fDEBUG_DATABASE(ByVal txt As String)
        If (gDebug And 256) = 256 Then
            WriteDebugLog(txt, 256)
        End If
    End Sub

    Public Sub fDEBUG_SERVER(ByVal txt As String)

        If (gDebug And 512) = 512 Then
            WriteDebugLog(txt, 512)
        End If
    End Sub

    Public Sub fDEBUG_VR(ByVal txt As String)

        If (gDebug And 1024) = 1024 Then
            WriteDebugLog(txt, 1024)
        End If
    End Sub

    ''' <summary>
    ''' Writes a hex-style dump of a byte buffer to Server_Data.log when bit 512 of gDebug is set. A
    ''' header line holds the time and Index, followed by rows of 16 bytes. Each row shows the byte
    ''' tokens and then the same bytes decoded as text.
    ''' </summary>
    Public Sub WriteServerData(ByVal Index As Integer, ByVal Data() As Byte)
        Dim srvr_fname As String = "\Server_Data.log"
        Dim srvr_logfile As String = ""
        Dim w_outx As String = ""
        Dim w_out As String = ""
        Dim bNoData As Boolean = False
        Dim w_inx As String = ""
        ' The lock keeps dumps from different threads from mixing in the file. Exit Sub inside
        ' SyncLock still releases the lock.
        SyncLock ServerDataWriteLock

            If (gDebug And 512) = 0 Then Exit Sub

            If Data Is Nothing Then
                w_outx = "(No Data, Empty)"
                bNoData = True
            ElseIf Data.Length = 0 Then
                w_outx = "(No Data, Empty)"
                bNoData = True
            Else
                w_outx = BytesToDebugString(Data)
            End If

            srvr_logfile = gExePath & "\Debug Logs"
            If Directory.Exists(FixPath(srvr_logfile)) = False Then Directory.CreateDirectory(FixPath(srvr_logfile))

            ' The year, month and day are not zero-padded, and the time uses a 12-hour clock.
            w_out = vbCrLf & "-----------------------------------------------" & vbCrLf & Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString & "_" & Format(Now, "hh:mm:ss:ffff") & ": Index=" & Index.ToString & vbCrLf

            ' write to server's log
            Try
                Dim sw3 As StreamWriter = File.AppendText(FixPath(srvr_logfile & srvr_fname))
                sw3.Write(w_out)
                sw3.Close()
            Catch ex As Exception
                WriteMon("Error", "Error in WriteServerData(1) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            ' A null or empty buffer writes only the placeholder line after the header.
            If bNoData Then
                Try
                    Dim sw3 As StreamWriter = File.AppendText(FixPath(srvr_logfile & srvr_fname))
                    sw3.Write(w_outx & vbCrLf)
                    sw3.Close()
                Catch ex As Exception
                    WriteMon("Error", "Error in WriteServerData(2) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True)
                End Try

                Exit Sub
            End If

            ' The row bounds below index both this token array and Data, so each hyphen-separated
            ' token is treated as one byte.
            Dim b_in() As String = Split(w_outx, "-")
            If b_in Is Nothing Then Exit Sub
            If b_in.Length < 1 Then Exit Sub

            ' The first row covers indexes 0 to 15, the next 16 to 31, and so on. With 20 bytes,
            ' the second row's end of 31 is clamped to 19, so it shows bytes 16 to 19 and the loop
            ' stops.
            Dim startwith As Integer = 0
            Dim endwith As Integer = 15

            Do
                If startwith > UBound(b_in) Then startwith = UBound(b_in)
                If endwith > UBound(b_in) Then endwith = UBound(b_in)

                w_out = ""
                For i As Integer = startwith To endwith
                    If w_out.Trim = "" Then
                        w_out = b_in(i)
                    Else
                        w_out &= " " & b_in(i)
                    End If
                Next
                Try
                    ' If decoding fails, the row shows ERROR instead of text, and the dump
                    ' continues.
                    w_inx = Web_Server.WebEncoding.GetString(Data, startwith, endwith - startwith + 1)
                Catch ex As Exception
                    w_inx = "ERROR"
                End Try
                w_out &= " : " & w_inx

                Try
                    Dim sw3 As StreamWriter = File.AppendText(FixPath(srvr_logfile & srvr_fname))
                    sw3.Write(w_out & vbCrLf)
                    sw3.Close()
                Catch ex As Exception
                    WriteMon("Error", "Error in WriteServerData(3) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True)
                End Try

                If endwith >= UBound(b_in) Then
                    Exit Do
                End If

                startwith = endwith + 1
                endwith += 16
            Loop
        End SyncLock
    End Sub

    ''' <summary>
    ''' The log file is chosen by the lowest set bit in DebugType, tested in order. For example, 6
    ''' (2 + 4) goes to Debug_Events.log, and 32 or 64 goes to Debug_Other.log. bForce writes even
    ''' when gDebug is 0.
    ''' </summary>
    Public Sub WriteDebugLog(ByVal txt As String, ByVal DebugType As Integer, Optional ByVal bForce As Boolean = False, Optional ByVal RAWFile As Boolean = False, Optional ByVal ThreadFile As Boolean = False, Optional ByVal ExecFile As Boolean = False, Optional ByVal COMMLog As Boolean = False)
        Dim fname As String = ""
        Dim comb_file As String = "\Debug_Composite.log"
        Dim logfile As String = ""

        If gDebug < 1 And bForce = False Then Exit Sub

        If Directory.Exists(FixPath(gExePath & "\Debug Logs")) = False Then Directory.CreateDirectory(FixPath(gExePath & "\Debug Logs"))

        logfile = gExePath & "\Debug Logs"

        If (DebugType And 1) = 1 Then
            fname = "\Debug_Scripts.log"
        ElseIf (DebugType And 2) = 2 Then
            fname = "\Debug_Events.log"
        ElseIf (DebugType And 4) = 4 Then
            fname = "\Debug_Conditions.log"
        ElseIf (DebugType And 8) = 8 Then
            fname = "\Debug_StatusChange.log"
        ElseIf (DebugType And 16) = 16 Then
            fname = "\Debug_Trace.log"
        ElseIf (DebugType And 128) = 128 Then
            fname = "\Debug_Plug-Ins.log"
        ElseIf (DebugType And 256) = 256 Then
            fname = "\Debug_Database.log"
        ElseIf (DebugType And 512) = 512 Then
            fname = "\Debug_Server.log"
        ElseIf (DebugType And 1024) = 1024 Then
            fname = "\Debug_VR.log"
        Else
            fname = "\Debug_Other.log"
        End If

        ' The date is not zero-padded, and each entry ends with CRLF so every call adds one line.
        txt = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString & "_" & Format(Now, "hh:mm:ss:ffff") & ": " & txt & vbCrLf

        Try
            Dim sw As StreamWriter = File.AppendText(FixPath(logfile & fname))
            sw.Write(txt)
            sw.Close()
        Catch ex As Exception
            ' If the category file cannot be written, the composite file is skipped as well.
            Exit Sub
        End Try

        Try
            Dim sw As StreamWriter = File.AppendText(FixPath(logfile & comb_file))
            sw.Write(txt)
            sw.Close()
        Catch ex As Exception
        End Try

    End Sub

    Public Function GetEventRef(ByVal Name As String) As EventClass
        Return EventManager.GetEvent(Name)
    End Function

    ''' <summary>
    ''' Walks the whole device enumeration and returns the first device with a non-blank name that
    ''' matches loc_name, trimmed and ignoring case. A match can be the name alone, either location
    ''' followed by the name, both locations in either order, or the form location\\location2//name.
    ''' For example, location Kitchen and name Light matches "kitchen light".
    ''' </summary>
    Public Function GetDeviceRefUsingName(ByVal loc_name As String) As DeviceClass
        Dim dv As DeviceClass = Nothing, en As clsDeviceEnumeration

        If DeviceListSync.Count = 0 Or loc_name.Trim = "" Then
            Return Nothing
        End If
        Try
            en = DV_Request(DeviceList_Request.Get_Enumerator, "")
            While Not en.Finished
                dv = en.GetNext
                If Not dv Is Nothing Then
                    ' Null locations are replaced with empty strings on the device object itself,
                    ' so that the string joins below do not fail.
                    If dv.HSLocation Is Nothing Then dv.HSLocation = ""
                    If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
                    If (dv.HSName.Trim <> "") AndAlso ((((dv.HSLocation & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) And dv.HSLocation.Trim <> "") Or ((dv.HSLocation2 & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) And dv.HSLocation2.Trim <> "" Or ((dv.HSLocation & " " & dv.HSLocation2 & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or ((dv.HSLocation & "\\" & dv.HSLocation2 & "//" & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or ((dv.HSLocation2 & " " & dv.HSLocation & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or (dv.HSName.Trim.ToUpper = loc_name.Trim.ToUpper)) Then
                        Return dv
                    End If
                End If
            End While
        Catch ex As Exception
            WriteMon("Error", "GetDeviceRef error, " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        Return Nothing
    End Function

	'Calculates sunrise and sunset times for the current day
	Public Sub GetSunRiseSunSet()
		' Works out the time zone for the sun calculation, runs it, and stores the results in the
		' g globals as both dates and display strings.
		Dim tloc As Integer
		Dim tDSTsavings As Double
		Dim sr As clsSunrise
		Dim tmp As String = ""
		Dim tz As TimeZone = TimeZone.CurrentTimeZone
		Dim tdst As TimeSpan
		Dim t_year As Integer = DateTime.Now.Year

		' Example: an offset of -4 hours during daylight saving becomes -5 after removing the
		' daylight hour, then 5 after the sign flip. So sr.TimeZone gets standard-time hours with
		' west counted as positive.
		tdst = tz.GetUtcOffset(Now)
        Try
            Dim sConfig As String = ""
            ' The longitude is read from config with a default of 71.03, while the latitude comes
            ' from gLatitude.
            sConfig = GetConfigSetting("HomeSeer", "Settings", "gLongitude", "71.03")
            sr = New clsSunrise
            fDEBUG_TRACE("Enter GetSunRiseSunSet")
            tDSTsavings = tdst.TotalHours
            If tz.IsDaylightSavingTime(Now) = True Then
                sr.DaySavings = True
                gTimeZone = tz.DaylightName
                tDSTsavings -= 1
            Else
                sr.DaySavings = False
                gTimeZone = tz.StandardName
            End If
            tDSTsavings *= -1
            gDaylightSavings = sr.DaySavings
            sr.Latitude = Val(gLatitude.Trim())
            sr.Longitude = Val(sConfig.Trim())
            sr.TimeZone = tDSTsavings
            sr.CalculateSun()

            gSunriseDt = sr.Sunrise
            gSunsetDt = sr.Sunset

            ' Removes the seconds by finding the second colon and dropping it and the two digits
            ' after it. For example, "6:42:17 AM" becomes "6:42 AM". A time with no second colon
            ' is left as it is.
            tmp = FormatDateTime(gSunriseDt, DateFormat.LongTime)
            tloc = InStr(tmp, ":")
            tloc = InStr(tloc + 1, tmp, ":")
            If tloc <> 0 Then
                tmp = Left(tmp, tloc - 1) & Mid(tmp, tloc + 3)
            End If
            gSunrise = tmp

            tmp = FormatDateTime(gSunsetDt, DateFormat.LongTime)
            tloc = InStr(tmp, ":")
            tloc = InStr(tloc + 1, tmp, ":")
            If tloc <> 0 Then
                tmp = Left(tmp, tloc - 1) & Mid(tmp, tloc + 3)
            End If
            gSunset = tmp
            gSolarNoon = sr.SolarNoon

            ' Solar noon is rounded to the minute to match the sunrise and sunset strings, which
            ' have no seconds.
            gSolarNoon = DateTimeRound(gSolarNoon, DateInterval.Minute, False)
            fDEBUG_TRACE("Exit GetSunRiseSunSet")
        Catch ex As Exception
            WriteMon("Warning", "Error calculating sunrise/sunset", "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

	''' <summary>
	''' Returns the text between the first "=" and the next "]" on the first line that contains
	''' Value anywhere. For example, "[Port=8080]" read with Value "Port" gives "8080". It returns
	''' an empty string if no line matches or an error occurs.
	''' </summary>
	Public Function GetConfig(ByVal fname As String, ByVal Value As String) As Object
		Dim line_in As String = ""
        Dim location As Integer
        Dim v_str As String = ""

        GetConfig = ""
		On Error GoTo error_called
		Dim sr As StreamReader = File.OpenText(FixPath(fname))

		Do While sr.EndOfStream = False
			line_in = sr.ReadLine
			location = InStr(1, line_in, Value)
			If location <> 0 Then
				location = InStr(1, line_in, "=")
				If location <> 0 Then
					line_in = Mid(line_in, location + 1)
					location = InStr(1, line_in, "]")
					If location <> 0 Then
						v_str = Mid(line_in, 1, location - 1)
						Exit Do
					End If
				End If
			End If
		Loop

		GetConfig = v_str

' The reader is closed on both the normal and the error path. If the file never opened, the failed
' Close is ignored by Resume Next.
error_called: On Error Resume Next
        sr.Close()
    End Function

    ''' <summary>
    ''' Parses "h:mm" or plain minutes into total minutes. For example, "1:30" gives 90. For "45",
    ''' the hours group is empty, so its conversion raises an error that Resume Next skips, leaving
    ''' Hours at 0 and giving 45. Text with no digits gives 0.
    ''' </summary>
    Public Function ConvertToMinutes(tm As String) As Integer
        On Error Resume Next
        Dim Hours As Integer = 0
        Dim Minutes As Integer = 0
        Dim m As Match = Regex.Match(tm, "(?:(?<hours>\d*):)*(?<minutes>\d+)")
        Hours = 0
        Minutes = 0
        If m.Success Then
            Hours = Convert.ToInt32(m.Groups("hours").Value)
            Minutes = Convert.ToInt32(m.Groups("minutes").Value)
            Return (Hours * 60) + Minutes
        End If
        Return 0
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////////////////
    ' DeviceRef - Device Ref used to index "device_values" array...
    Public Function GetDeviceValue(ByVal ref As Integer) As Double
        ' Devices are stored under the key "K" followed by the reference. A missing key or a
        ' failed lookup returns -1, which looks the same as a real value of -1.
        Dim t_dv As DeviceClass = Nothing
        Try
            t_dv = DeviceListSync("K" & ref.ToString)
        Catch ex As Exception
            t_dv = Nothing
        End Try

        If t_dv Is Nothing Then
            Return -1
        Else
            Return t_dv.HSdevValue
        End If
    End Function

    ''' <summary>
    ''' When trigger_event is True, the value is only staged in NewDevValue and flagged as changed,
    ''' then CommitDeviceStatusNow applies it. When it is False, HSdevValue is set directly and no
    ''' commit is made. References below 1 and unknown devices are ignored.
    ''' </summary>
    Public Sub SetDevValue(ByVal Ref As Integer, ByVal Value As Double, ByVal trigger_event As Boolean)
        If Ref < 1 Then
            Exit Sub
        End If
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync("K" & Ref.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        Try
            If trigger_event Then
                dv.NewDevValue = Value
                dv.ChangedValueORString = True
            Else
                dv.NewDevValue = Value
                dv.HSdevValue = Value
            End If
        Catch ex As Exception

        End Try

        If trigger_event Then CommitDeviceStatusNow()

    End Sub

End Module
