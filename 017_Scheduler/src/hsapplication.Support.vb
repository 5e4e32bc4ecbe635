Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' What the API object's members call besides the engine: the plug-in pages and event
''' registrations of a plug-in, the source of a request, the file list of a folder, and the
''' calendar and moon functions behind DaysLeftInYear, WeekNumber, IsSpecialDay, Moon ...
''' </summary>
Partial Public Class hsapplication

#Region "Plug-ins"

    ''' <summary>
    ''' Lets go of the web pages of a plug-in that has gone (its connection closed). Its pages are
    ''' asked of it over that connection by a proxyPage, registered under the plug-in's name (or
    ''' name:instance); the page of the gone plug-in no longer reaches it, so a request gets an empty
    ''' page instead of a call over the closed connection. A page that already belongs to another
    ''' instance of the same name is left as it is. When the plug-in connects again, the plug-in
    ''' manager makes its page anew (clsHSPI.ProxyPageOf).
    ''' </summary>
    Public Shared Sub UnregisterPages(ByVal plugin_name As String, ByVal plugin_instance As String)
        If String.IsNullOrEmpty(plugin_name) Then Exit Sub
        If plugin_instance Is Nothing Then plugin_instance = ""
        Dim gone As Object = Nothing
        Try
            Dim h As PluginHolder = TryCast(gHSPI.FindHolder(plugin_name, plugin_instance), PluginHolder)
            If h IsNot Nothing Then gone = h.obj_ref
        Catch ex As Exception
            gone = Nothing
        End Try
        Dim names As New List(Of String)
        names.Add(plugin_name)
        If plugin_instance <> "" Then names.Add(plugin_name & ":" & plugin_instance)
        For Each n As String In names
            Dim pp As proxyPage = TryCast(PageBuilderAndMenu.clsPageBuilder.findRegisteredPage(n), proxyPage)
            If pp Is Nothing OrElse pp.RemAppObj Is Nothing Then Continue For
            If gone Is Nothing OrElse pp.RemAppObj Is gone Then pp.RemAppObj = Nothing
        Next
    End Sub

    ''' <summary>
    ''' A plug-in object in this process (the built-in thermostat functions) asks for the events of
    ''' these types. They reach it through its plug-in holder, which the plug-in manager finds by
    ''' the object's name, as for the plug-ins that register by name; the registration goes when
    ''' the plug-in's callbacks are removed.
    ''' </summary>
    Public Sub RegisterEventCB(ByVal evtype As Enums.HSEvent, ByVal plugin As Object)
        If plugin Is Nothing Then Exit Sub
        Dim name As String = ""
        Try
            Dim ph As New PluginHolder With {.obj_ref = plugin}
            name = ph.Name()
        Catch ex As Exception
            name = ""
        End Try
        If name Is Nothing Then name = ""
        name = name.Replace(":", "").Trim
        If name = "" Then
            WriteMon("Warning", "RegisterEventCB: a plug-in object without a name cannot register for events.")
            Exit Sub
        End If
        Dim cb As New objcb
        cb.PIName = name
        cb.PIInstance = ""
        cb.evtype = evtype
        cb.Script = ""
        cb.LocalFunction = ""
        SyncLock CBObjList.SyncRoot
            Dim key As String = "K" & cb.PIName & ":" & cb.PIInstance & "-" & CInt(evtype).ToString
            If CBObjList.ContainsKey(key) Then CBObjList.Remove(key)
            CBObjList.Add(key, cb)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Who made the current call, for the log: " Source: remote client at (address)" for a call
    ''' over the API connection, " Source: script (thread)" for a script, else " Source: local".
    ''' </summary>
    Private Function GetSource() As String
        Try
            Dim c As HSCF.Communication.ScsServices.Service.IScsServiceClient = CurrentClient
            If c IsNot Nothing Then Return " Source: remote client at " & c.ipaddress
            Dim t As Thread = Thread.CurrentThread
            If t.Name IsNot Nothing AndAlso t.Name.StartsWith("Script") Then Return " Source: script (" & t.Name & ")"
        Catch ex As Exception
        End Try
        Return " Source: local"
    End Function

#End Region

#Region "Files"

    ''' <summary>
    ''' Appends the full path of every file under SourceDir, its sub-folders included, to FileList
    ''' (Nothing counts as an empty list). A folder that cannot be read is logged and skipped; the
    ''' walk goes on with the others.
    ''' </summary>
    Private Shared Sub RecurseDirectories(ByVal SourceDir As String, ByRef FileList() As String)
        If FileList Is Nothing Then FileList = New String(-1) {}
        If String.IsNullOrEmpty(SourceDir) Then Exit Sub
        Try
            Dim dir As String = FixPath(SourceDir)
            For Each f As String In Directory.GetFiles(dir)
                ReDim Preserve FileList(UBound(FileList) + 1)
                FileList(UBound(FileList)) = f
            Next
            For Each d As String In Directory.GetDirectories(dir)
                RecurseDirectories(d, FileList)
            Next
        Catch ex As Exception
            WriteMon("Error", "Error in RecurseDirectories, " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Calendar"

    ''' <summary>
    ''' The rule for week 1 of a WeekMode: 0 (the default) the week of 1 January, 1 the first full
    ''' week, 2 the first week with at least four days of the year (the numbering of
    ''' CalendarWeekRule). Weeks begin on the first day of the week of the current culture; any
    ''' other mode counts as 0.
    ''' </summary>
    Private Shared Function WeekRule(ByVal WeekMode As Integer) As CalendarWeekRule
        Select Case WeekMode
            Case 1
                Return CalendarWeekRule.FirstFullWeek
            Case 2
                Return CalendarWeekRule.FirstFourDayWeek
        End Select
        Return CalendarWeekRule.FirstDay
    End Function

    ''' <summary>
    ''' The week of the year of the date under the WeekMode's rule.
    ''' </summary>
    Friend Shared Function WeekNumber_Real(ByVal inDate As Date, ByVal WeekMode As Integer) As Integer
        Dim c As CultureInfo = CultureInfo.CurrentCulture
        Return c.Calendar.GetWeekOfYear(inDate, WeekRule(WeekMode), c.DateTimeFormat.FirstDayOfWeek)
    End Function

    ''' <summary>
    ''' The weeks after the current one to the last week of the year (0 in the last week).
    ''' </summary>
    Friend Shared Function WeeksLeftInYear_Real(ByVal WeekMode As Integer) As Integer
        Dim today As Date = Now.Date
        Return WeekNumber_Real(New Date(today.Year, 12, 31), WeekMode) - WeekNumber_Real(today, WeekMode)
    End Function

    ''' <summary>
    ''' The days after today to the end of the year (0 on 31 December).
    ''' </summary>
    Friend Shared Function DaysLeftInYear_Real() As Integer
        Dim today As Date = Now.Date
        Return New Date(today.Year, 12, 31).Subtract(today).Days
    End Function

    ''' <summary>
    ''' The days after today to the end of the month (0 on its last day).
    ''' </summary>
    Friend Shared Function DaysLeftInMonth_Real() As Integer
        Dim today As Date = Now.Date
        Return Date.DaysInMonth(today.Year, today.Month) - today.Day
    End Function

    Friend Shared Function DaysInMonth_Real(ByVal inDate As Date) As Integer
        Return Date.DaysInMonth(inDate.Year, inDate.Month)
    End Function

    ''' <summary>
    ''' Whether the day of the month is even or odd.
    ''' </summary>
    Friend Shared Function EvenOddDay_Real(ByVal inDate As Date) As HomeSeerAPI.CD_DAY_EvenOdd
        If inDate.Day Mod 2 = 0 Then Return HomeSeerAPI.CD_DAY_EvenOdd.Even
        Return HomeSeerAPI.CD_DAY_EvenOdd.Odd
    End Function

    ''' <summary>
    ''' Whether the month (1 to 12) is even or odd.
    ''' </summary>
    Friend Shared Function EvenOddMonth_Real(ByVal inDate As Date) As HomeSeerAPI.CD_DAY_EvenOdd
        If inDate.Month Mod 2 = 0 Then Return HomeSeerAPI.CD_DAY_EvenOdd.Even
        Return HomeSeerAPI.CD_DAY_EvenOdd.Odd
    End Function

    ''' <summary>
    ''' The inst-th day DOW (FIRST to FIFTH, or LAST) of the month that begins on Month1;
    ''' Date.MinValue when the month has no such day (a fifth one).
    ''' </summary>
    Private Shared Function SpecialDayOfMonth(ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal Month1 As Date) As Date
        Dim n As Integer
        Select Case inst
            Case HomeSeerAPI.CD_DAY_IS_TYPE.LAST
                Dim d As Date = Month1.AddMonths(1).AddDays(-1)
                Do While d.DayOfWeek <> DOW
                    d = d.AddDays(-1)
                Loop
                Return d
            Case HomeSeerAPI.CD_DAY_IS_TYPE.FIRST
                n = 1
            Case HomeSeerAPI.CD_DAY_IS_TYPE.SECOND
                n = 2
            Case HomeSeerAPI.CD_DAY_IS_TYPE.THIRD
                n = 3
            Case HomeSeerAPI.CD_DAY_IS_TYPE.FOURTH
                n = 4
            Case HomeSeerAPI.CD_DAY_IS_TYPE.FIFTH
                n = 5
            Case Else
                Return Date.MinValue
        End Select
        Dim first As Date = Month1
        Do While first.DayOfWeek <> DOW
            first = first.AddDays(1)
        Loop
        Dim r As Date = first.AddDays(7 * (n - 1))
        If r.Month <> Month1.Month Then Return Date.MinValue
        Return r
    End Function

    ''' <summary>
    ''' The inst-th day DOW of the month of ForMonth (e.g. the second Tuesday), as a date without a
    ''' time. With GetNext, a day that is already past on the date ForMonth gives the one of the
    ''' following month (months without a fifth such day are passed over). Date.MinValue when there
    ''' is none (a fifth one, within the next year for GetNext).
    ''' </summary>
    Friend Shared Function GetSpecialDay_Real(ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date, ByVal GetNext As Boolean) As Date
        Dim month1 As New Date(ForMonth.Year, ForMonth.Month, 1)
        If Not GetNext Then Return SpecialDayOfMonth(DOW, inst, month1)
        For i As Integer = 0 To 12
            Dim d As Date = SpecialDayOfMonth(DOW, inst, month1)
            If d <> Date.MinValue AndAlso d >= ForMonth.Date Then Return d
            month1 = month1.AddMonths(1)
        Next
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Whether inDate is the inst-th day DOW of the month of ForMonth.
    ''' </summary>
    Friend Shared Function IsSpecialDay_Real(ByVal inDate As Date, ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date) As Boolean
        Dim d As Date = SpecialDayOfMonth(DOW, inst, New Date(ForMonth.Year, ForMonth.Month, 1))
        Return d <> Date.MinValue AndAlso inDate.Date = d
    End Function

    Friend Shared Function IsWeekend_Real(ByVal inDate As Date) As Boolean
        Return inDate.DayOfWeek = DayOfWeek.Saturday OrElse inDate.DayOfWeek = DayOfWeek.Sunday
    End Function

    Friend Shared Function IsWeekday_Real(ByVal inDate As Date) As Boolean
        Return Not IsWeekend_Real(inDate)
    End Function

    ''' <summary>
    ''' The last weekday (Monday to Friday) of the month of ForMonth.
    ''' </summary>
    Friend Shared Function GetLastWeekday_Real(ByVal ForMonth As Date) As Date
        Dim d As Date = New Date(ForMonth.Year, ForMonth.Month, 1).AddMonths(1).AddDays(-1)
        Do While IsWeekend_Real(d)
            d = d.AddDays(-1)
        Loop
        Return d
    End Function

    ''' <summary>
    ''' The days from one date to the other (both counted, in either order) that are weekend days
    ''' (Weekend True) or weekdays.
    ''' </summary>
    Private Shared Function CountDays(ByVal dtStart As Date, ByVal dtEnd As Date, ByVal Weekend As Boolean) As Integer
        Dim d As Date = dtStart.Date
        Dim last As Date = dtEnd.Date
        If last < d Then
            d = dtEnd.Date
            last = dtStart.Date
        End If
        Dim n As Integer = 0
        Do While d <= last
            If IsWeekend_Real(d) = Weekend Then n += 1
            d = d.AddDays(1)
        Loop
        Return n
    End Function

    Friend Shared Function WeekEndDays_Real(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
        Return CountDays(dtStart, dtEnd, True)
    End Function

    Friend Shared Function WeekDays_Real(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
        Return CountDays(dtStart, dtEnd, False)
    End Function

    ''' <summary>
    ''' The mean synodic month and the new moon of 6 January 2000, 18:14 UTC, from which the moon
    ''' phase condition (EvTrig_MOON_PHASE) counts as well.
    ''' </summary>
    Private Const SYNODIC_DAYS As Double = 29.530588853
    Private Shared ReadOnly NEW_MOON_2000 As New DateTime(2000, 1, 6, 18, 14, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' The new moon and the full moon nearest to dtStart (local times, before or after it), the
    ''' part of the lunar cycle passed at dtStart (0 at new moon, 0.5 at full moon, up to 1) and
    ''' the name of the phase, as the moon phase condition names it (e.g. "Waxing Gibbous").
    ''' </summary>
    Friend Shared Sub Moon_Real(ByVal dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Double, ByRef Desc As String)
        Dim t As DateTime = DateTime.SpecifyKind(dtStart, DateTimeKind.Local).ToUniversalTime
        Dim cycles As Double = t.Subtract(NEW_MOON_2000).TotalDays / SYNODIC_DAYS
        CurCycle = cycles - Math.Floor(cycles)
        NMoon = NEW_MOON_2000.AddDays(Math.Round(cycles) * SYNODIC_DAYS).ToLocalTime
        FMoon = NEW_MOON_2000.AddDays((Math.Round(cycles - 0.5) + 0.5) * SYNODIC_DAYS).ToLocalTime
        Desc = EvTrig_MOON_PHASE.PhaseName(EvTrig_MOON_PHASE.PhaseAt(dtStart))
    End Sub

#End Region

End Class
