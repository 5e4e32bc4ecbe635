' Exposes host operations to scripts and plugins through the legacy and newer controller
' interfaces: logging, system shutdown and reboot, solar and time values, calendar helpers, event
' script actions, timers, counters and image deletion. Most members hand off to global fields or
' to matching *_Real helpers. The three log methods share the per-thread suppression table
' gcolNoLog, keyed "K" plus the managed thread id, before forwarding to WriteMon. Counter resets,
' increments and decrements each queue a counter trigger evaluation so events that depend on the
' counter are re-checked. Image deletion goes through CheckPrivateImagePathOk, which keeps the
' target under html\images.
Option Strict Off
Option Explicit On
Imports Scheduler.Classes
Imports System
Imports System.Runtime.InteropServices
Imports System.Threading
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeerAPI
Imports System.Collections.Generic
Imports System.IO
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk
Imports Scheduler.Classes.DeviceClass
Imports Scheduler.Org.Mentalis.Utilities

Partial Public Class hsapplication
	Inherits ScsService
	Implements IHSApplication
	Implements IHsController
	Implements _hsapplication
	'**************** HomeSeer Application ************************
	' Methods ////////////////////////////////////////
	Public Sub WindowsShutdownSystem() Implements IHSApplication.WindowsShutdownSystem, _hsapplication.WindowsShutdownSystem
		' The warning is written before the exit request so the reason is recorded before Windows
		' starts shutting down; the plugin connection is signalled afterwards.
		WriteMon("Warning", "System is being shut down by external API. (script or plugin)")
		WindowsController.ExitWindows(RestartOptions.ShutDown, True)
		gPISC_Ref.SignalShutdown()
	End Sub

	Public Sub WindowsRebootSystem() Implements IHSApplication.WindowsRebootSystem, _hsapplication.WindowsRebootSystem
		' Mirrors WindowsShutdownSystem with the reboot option.
		WriteMon("Warning", "System is being rebooted by external API. (script or plugin)")
		WindowsController.ExitWindows(RestartOptions.Reboot, True)
		gPISC_Ref.SignalShutdown()
	End Sub

	Public Sub WriteLog(ByVal mtype As String, ByVal message As String) Implements IHSApplication.WriteLog, _hsapplication.WriteLog
		' The source label defaults to "Legacy-Plugin" and becomes "Script" only on threads whose
		' name begins with "Script". A message is dropped only when the thread has an entry in
		' gcolNoLog whose bNoLog is True. A thread with no entry always logs.
		Dim t = New clsNoLog
		Dim mFrom As String = "Legacy-Plugin"
		Try
			'this is to determine if the function was called from a script so the log message displays properly
			'since Scripts are class files they can only be thread id'd by using the thread.name member
			'since they are class files the only way to find them without making an insane system is usign thread.name
			Dim iThread As Integer = Thread.CurrentThread.ManagedThreadId
			' Unnamed threads have a Nothing Name, so it is checked before StartsWith. StartsWith
			' here is case-sensitive, so a thread named "script1" keeps the default label.
			If (Not Thread.CurrentThread Is Nothing) AndAlso (Not Thread.CurrentThread.Name Is Nothing) Then
				If Thread.CurrentThread.Name.StartsWith("Script") Then
					mFrom = "Script"
				End If
			End If

			'Bug 2546 - Implement NoLogging in Config.ini
			If gcolNoLog.ContainsKey("K" & iThread.ToString) Then
				If (CType(gcolNoLog("K" & iThread.ToString), clsNoLog)).bNoLog = False Then
					WriteMon(mtype, message, , , mFrom)
				End If
			Else
				WriteMon(mtype, message, , , mFrom)
			End If
		Catch ex As Exception
			' If the lookup throws, the error is logged and the original message is still written,
			' so a failed check never loses the message.
			WriteMon("Error", "Application WriteLog ThreadID: " & ex.Message, , , mFrom)
			WriteMon(mtype, message, , , mFrom)
		End Try
	End Sub

	Public Sub WriteLogEx(ByVal mtype As String, ByVal message As String, ByVal Color As String) Implements IHSApplication.WriteLogEx, _hsapplication.WriteLogEx
		' Uses the same per-thread suppression as WriteLog but does no script detection. The
		' normal path labels the source "Legacy-Plugin/Script", while the fallback after an
		' exception writes the message as "Legacy-Plugin".
		Dim t = New clsNoLog
		Try
			Dim iThread As Integer = Thread.CurrentThread.ManagedThreadId
			If gcolNoLog.ContainsKey("K" & iThread.ToString) Then
				If (CType(gcolNoLog("K" & iThread.ToString), clsNoLog)).bNoLog = False Then
					WriteMon(mtype, message, Color, , "Legacy-Plugin/Script")
				End If
			Else
				WriteMon(mtype, message, Color, , "Legacy-Plugin/Script")
			End If
		Catch ex As Exception
			WriteMon("Error", "Application WriteLogEX ThreadID: " & ex.Message, , , "Legacy-Plugin/script")
			WriteMon(mtype, message, Color, , "Legacy-Plugin")
		End Try
	End Sub

	Public Sub WriteLogDetail(ByVal mType As String, ByVal Message As String, ByVal Color As String, ByVal Priority As Integer, ByVal mFrom As String, ByVal ErrorCode As Integer) Implements IHSApplication.WriteLogDetail, _hsapplication.WriteLogDetail
		Dim t = New clsNoLog
		' An empty or whitespace-only source is replaced before any logging, so both the normal
		' path and the exception path use the default label.
		If String.IsNullOrWhiteSpace(mFrom) Then : mFrom = "Legacy-Plugin" : End If
		Try
			Dim iThread As Integer = Thread.CurrentThread.ManagedThreadId
			If Priority = 1 Then
				' Do not suppress high priority ( i.e. error ) messages. Register and move on.
				WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode)
			ElseIf gcolNoLog.ContainsKey("K" & iThread.ToString) Then
				If (CType(gcolNoLog("K" & iThread.ToString), clsNoLog)).bNoLog = False Then
					WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode)
				End If
			Else
				WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode)
			End If
		Catch ex As Exception
			WriteMon("Error", "Application WriteLogEX ThreadID: " & ex.Message, , , mFrom)
			WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode)
		End Try
	End Sub


	' Properties /////////////////////////////////////////
	Public ReadOnly Property SolarNoon As Date Implements IHSApplication.SolarNoon, IHsController.SolarNoon, _hsapplication.SolarNoon
		Get
			' Any error reading the global is swallowed, and the property returns its type's
			' default value. The same applies to the other solar and time-zone getters below.
			On Error Resume Next
			SolarNoon = gSolarNoon
		End Get
	End Property

	Public ReadOnly Property TimeZoneName As String Implements IHSApplication.TimeZoneName, _hsapplication.TimeZoneName
		Get
			On Error Resume Next
			TimeZoneName = gTimeZone
		End Get
	End Property

	Public ReadOnly Property Sunrise As String Implements IHSApplication.Sunrise, _hsapplication.Sunrise
		Get
			On Error Resume Next
			Sunrise = gSunrise
		End Get
	End Property

	''' <summary>
	''' Serves both the legacy SunriseDt and the newer controller's Sunrise, so the newer interface
	''' gets a Date while the legacy Sunrise property returns the string form.
	''' </summary>
	Public ReadOnly Property SunriseDt As Date Implements IHSApplication.SunriseDt, IHsController.Sunrise, _hsapplication.SunriseDt
		Get
			On Error Resume Next
			SunriseDt = gSunriseDt
		End Get
	End Property

	Public ReadOnly Property Sunset As String Implements IHSApplication.Sunset, _hsapplication.Sunset
		Get
			On Error Resume Next
			Sunset = gSunset
		End Get
	End Property

	''' <summary>
	''' Same dual mapping as SunriseDt: the newer controller's Sunset is this Date value.
	''' </summary>
	Public ReadOnly Property SunsetDt As Date Implements IHSApplication.SunsetDt, IHsController.Sunset, _hsapplication.SunsetDt
		Get
			On Error Resume Next
			SunsetDt = gSunsetDt
		End Get
	End Property

	Public Function LocalTimeZone() As Integer Implements IHSApplication.LocalTimeZone, _hsapplication.LocalTimeZone
		LocalTimeZone = CurrentTimeZone
	End Function

	Public Function DaysLeftInYear() As Integer Implements IHSApplication.DaysLeftInYear, _hsapplication.DaysLeftInYear
		DaysLeftInYear = DaysLeftInYear_Real()
	End Function

	Public Function DaysLeftInMonth() As Integer Implements IHSApplication.DaysLeftInMonth, _hsapplication.DaysLeftInMonth
		DaysLeftInMonth = DaysLeftInMonth_Real()
	End Function

	Public Function WeeksLeftInYear() As Integer Implements IHSApplication.WeeksLeftInYear, _hsapplication.WeeksLeftInYear
		' The plain week functions pass week mode 0. The Ex variants pass the caller's mode
		' through unchanged.
		WeeksLeftInYear = WeeksLeftInYear_Real(0)
	End Function

	Public Function WeeksLeftInYearEx(ByVal WeekMode As Integer) As Integer Implements IHSApplication.WeeksLeftInYearEx, _hsapplication.WeeksLeftInYearEx
		WeeksLeftInYearEx = WeeksLeftInYear_Real(WeekMode)
	End Function

	Public Function WeekNumber(ByVal inDate As Date) As Integer Implements IHSApplication.WeekNumber, _hsapplication.WeekNumber
		' Uses week mode 0, the same default as WeeksLeftInYear.
		WeekNumber = WeekNumber_Real(inDate, 0)
	End Function

	Public Function WeekNumberEx(ByVal inDate As Date, ByVal WeekMode As Integer) As Integer Implements IHSApplication.WeekNumberEx, _hsapplication.WeekNumberEx
		WeekNumberEx = WeekNumber_Real(inDate, WeekMode)
	End Function

	Public Function DaysInMonth(ByVal inDate As Date) As Integer Implements IHSApplication.DaysInMonth, _hsapplication.DaysInMonth
		DaysInMonth = DaysInMonth_Real(inDate)
	End Function

	Public Function EvenOddDay(ByVal inDate As Date) As HomeSeerAPI.CD_DAY_EvenOdd Implements IHSApplication.EvenOddDay, _hsapplication.EvenOddDay
		EvenOddDay = EvenOddDay_Real(inDate)
	End Function

	Public Function EvenOddMonth(ByVal indate As Date) As HomeSeerAPI.CD_DAY_EvenOdd Implements IHSApplication.EvenOddMonth, _hsapplication.EvenOddMonth
		EvenOddMonth = EvenOddMonth_Real(indate)
	End Function

	Public Function IsSpecialDay(ByVal inDate As Date, ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date) As Boolean Implements IHSApplication.IsSpecialDay, _hsapplication.IsSpecialDay
		IsSpecialDay = IsSpecialDay_Real(inDate, DOW, inst, ForMonth)
	End Function

	Public Function GetSpecialDay(ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date, ByVal GetNext As Boolean) As Date Implements IHSApplication.GetSpecialDay, _hsapplication.GetSpecialDay
		GetSpecialDay = GetSpecialDay_Real(DOW, inst, ForMonth, GetNext)
	End Function

	Public Function IsWeekend(ByVal inDate As Date) As Boolean Implements IHSApplication.IsWeekend, _hsapplication.IsWeekend
		IsWeekend = IsWeekend_Real(inDate)
	End Function

	Public Function IsWeekday(ByVal inDate As Date) As Boolean Implements IHSApplication.IsWeekday, _hsapplication.IsWeekday
		IsWeekday = IsWeekday_Real(inDate)
	End Function

	Public Function GetLastWeekday(ByVal ForMonth As Date) As Date Implements IHSApplication.GetLastWeekday, _hsapplication.GetLastWeekday
		GetLastWeekday = GetLastWeekday_Real(ForMonth)
	End Function

	Public Function WeekEndDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer Implements IHSApplication.WeekEndDays, _hsapplication.WeekEndDays
		WeekEndDays = WeekEndDays_Real(dtStart, dtEnd)
	End Function

	Public Function WeekDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer Implements IHSApplication.WeekDays, _hsapplication.WeekDays
		WeekDays = WeekDays_Real(dtStart, dtEnd)
	End Function

	''' <summary>
	''' Has no Implements clause, so it is reached through the class itself rather than the
	''' interfaces. All four ByRef arguments are filled in by Moon_Real.
	''' </summary>
	Public Sub Moon(ByVal dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Double, ByRef Desc As String)
		'Returns the nearest New and Full Moon dates
		Moon_Real(dtStart, NMoon, FMoon, CurCycle, Desc)
	End Sub

	' !!!!!!!!!!!!!!!!!!!!!!!! NON Core Functions !!!!!!!!!!!!!!!!!!!!!!!!
	Public Sub AddActionRunScript(ByVal ref As Integer, ByVal script As String, ByVal method As String, ByVal parms As String) Implements IHSApplication.AddActionRunScript, IHsController.AddActionRunScript, _hsapplication.AddActionRunScript
		' An unknown ref returns without changing anything. Otherwise the event gets a new script
		' action whose file path is built under gExePath\scripts.
		Dim Evnt As EventClass
		Evnt = EventManager.GetEvent(ref)
		If (Not Evnt Is Nothing) Then
			Dim r As New EvACT_SCRIPT
			r.ScriptFileOnly = FixPath(gExePath & "\scripts\" & script)
			r.ScriptMethod = method
			r.ScriptParms = parms
			r.evRef = Evnt.evRef
			r.Action_Order = 0
			r.script_single_instance = False

			' At most one existing script action is removed, namely the first one found, by its
			' Action_Order. Leaving the loop right after Remove stops enumeration of a collection
			' that has just been changed. If an event already holds several script actions, the
			' others stay alongside the new one.
			If Evnt.Actions.Count > 0 Then
				For Each A_Act As EvAct_BASE In Evnt.Actions.GetAll
					If (Not A_Act Is Nothing) Then
						If A_Act.Action_Type = ACTION_TYPE.ACTION_SCRIPT Then
							Evnt.Actions.Remove(A_Act.Action_Order)
							Exit For
						End If
					End If
				Next
			End If
			Evnt.Actions.Add(r)

		End If
	End Sub


	Public Function PluginLicenseMode(ByVal IfaceName As String) As Enums.REGISTRATION_MODES Implements IHSApplication.PluginLicenseMode, _hsapplication.PluginLicenseMode
		'Returns if a plugin is registered or not.
		PluginLicenseMode = clsRegister.GetRegistrationStatus(IfaceName)

	End Function

	' Timers (Manage)
	Public Function TimerValue(ByVal TimerName As String) As TimeSpan Implements IHSApplication.TimerValue, _hsapplication.TimerValue
		' Names match case-insensitively through ToLower. The first match returns its value at
		' Now. With no match, or if any error jumps to ErrHandler, the result is the default
		' TimeSpan, which is zero.
		On Error GoTo ErrHandler
		Dim tmrs() As clsTIMER
		Dim t As clsTIMER
		tmrs = EventManager.GetTimers()
		If Not tmrs Is Nothing Then
			If tmrs.Count > 0 Then
				For Each t In tmrs
					If (Not t Is Nothing) Then
						' A timer with a Nothing TimerName, or a Nothing TimerName argument,
						' throws here and ends up at ErrHandler.
						If (t.TimerName.ToLower = TimerName.ToLower) Then
							TimerValue = t.ValueNow(Now)
							Exit For
						End If
					End If
				Next
			End If
		End If
		Exit Function
ErrHandler:
	End Function

	''' <summary>
	''' Unlike TimerValue, there is no Exit For, so every timer whose name matches
	''' case-insensitively is restarted at Now.
	''' </summary>
	Public Sub TimerReset(ByVal TimerName As String) Implements IHSApplication.TimerReset, _hsapplication.TimerReset
		Dim tmrs() As clsTIMER
		Dim t As clsTIMER
		tmrs = EventManager.GetTimers()
		If Not tmrs Is Nothing Then
			If tmrs.Count > 0 Then
				For Each t In tmrs
					If (Not t Is Nothing) Then
						If (t.TimerName.ToLower = TimerName.ToLower) Then
							t.T_Start_Restart(Now)
						End If
					End If
				Next
			End If
		End If
	End Sub

	' Counters
	Public Function CounterValue(ByVal CounterName As String) As Double Implements IHSApplication.CounterValue, _hsapplication.CounterValue
		' Returns the first case-insensitive match. If no counter matches, the result is the
		' Double default of 0.
		Dim cntrs() As clsCOUNTER
		Dim cnt As clsCOUNTER
		cntrs = EventManager.GetCounters()
		If Not cntrs Is Nothing Then
			If cntrs.Count > 0 Then
				For Each cnt In cntrs
					If (Not cnt Is Nothing) Then
						If (cnt.CounterName.ToLower = CounterName.ToLower) Then
							CounterValue = cnt.Value
							Exit For
						End If
					End If
				Next
			End If
		End If
	End Function

	''' <summary>
	''' Resets only the first matching counter and then exits. The queued evaluation carries the
	''' name as the caller spelled it, not the counter's stored casing.
	''' </summary>
	Public Sub CounterReset(ByVal CounterName As String) Implements IHSApplication.CounterReset, _hsapplication.CounterReset
		Dim cntrs() As clsCOUNTER
		Dim cnt As clsCOUNTER
		cntrs = EventManager.GetCounters()
		If Not cntrs Is Nothing Then
			If cntrs.Count > 0 Then
				For Each cnt In cntrs
					If (Not cnt Is Nothing) Then
						If (cnt.CounterName.ToLower = CounterName.ToLower) Then
							cnt.ResetAlways()
							' Queuing the evaluation lets events triggered by this counter see the
							' new value. Without it, a change made through the API would not be
							' evaluated here.
							Dim d As New clsEventTriggerEval_COUNTER
							d.TimeVal = Now
							d.CounterName = CounterName
							TriggerEvalEnqueue(d)
							Exit Sub
						End If
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' With no early exit, every counter whose name matches is incremented, and each one queues its
	''' own evaluation. For example, two counters both named "Door" would mean two increments and
	''' two queued evaluations.
	''' </summary>
	Public Sub CounterIncrement(ByVal CounterName As String) Implements IHSApplication.CounterIncrement, _hsapplication.CounterIncrement
		Dim cntrs() As clsCOUNTER
		Dim cnt As clsCOUNTER
		cntrs = EventManager.GetCounters()
		If Not cntrs Is Nothing Then
			If cntrs.Count > 0 Then
				For Each cnt In cntrs
					If (Not cnt Is Nothing) Then
						If (cnt.CounterName.ToLower = CounterName.ToLower) Then
							cnt.IncrementAlways()
							Dim d As New clsEventTriggerEval_COUNTER
							d.TimeVal = Now
							d.CounterName = CounterName
							TriggerEvalEnqueue(d)
						End If
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Same as CounterIncrement, but each matching counter is decremented.
	''' </summary>
	Public Sub CounterDecrement(ByVal CounterName As String) Implements IHSApplication.CounterDecrement, _hsapplication.CounterDecrement
		Dim cntrs() As clsCOUNTER
		Dim cnt As clsCOUNTER
		cntrs = EventManager.GetCounters()
		If Not cntrs Is Nothing Then
			If cntrs.Count > 0 Then
				For Each cnt In cntrs
					If (Not cnt Is Nothing) Then
						If (cnt.CounterName.ToLower = CounterName.ToLower) Then
							cnt.DecrementAlways()
							Dim d As New clsEventTriggerEval_COUNTER
							d.TimeVal = Now
							d.CounterName = CounterName
							TriggerEvalEnqueue(d)
						End If
					End If
				Next
			End If
		End If
	End Sub


	Public Function DeleteImageFile(ByVal DeleteFile As String) As Boolean Implements IHSApplication.DeleteImageFile, _hsapplication.DeleteImageFile
		' The path check runs before any file access. Any exception from File.Delete gives False.
		' File.Delete does not throw for a file that does not exist, so a valid but missing path
		' still returns True.
		If CheckPrivateImagePathOk(DeleteFile) = False Then Return False
		Try
			File.Delete(FixPath(gExePath & "\html\images\" & DeleteFile))
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Rejects any name containing a colon, any name starting with a slash or backslash, and any
	''' name with no directory part. For example, "pic.png" gives an empty directory and is refused,
	''' while "cams/pic.png" passes on to the full-path test.
	''' </summary>
	Private Function CheckPrivateImagePathOk(ByVal Dest As String) As Boolean
		If Dest.Contains(":") Then Return False
		If Dest.StartsWith("\") Or Dest.StartsWith("/") Then Return False
		If System.IO.Path.GetDirectoryName(Dest) = "" Then Return False
		Try
			Dim baseDir As String = System.IO.Path.GetFullPath(FixPath(gExePath & "\html\images\"))
			' The base path is normalized to end with exactly one separator. Without it, a sibling
			' folder such as "images2" would pass the prefix test.
			baseDir = baseDir.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
			' GetFullPath resolves ".." segments before the prefix test. For example,
			' "cams\..\..\x.png" resolves above html\images and is rejected. The comparison
			' ignores case.
			Dim fullDest As String = System.IO.Path.GetFullPath(FixPath(gExePath & "\html\images\" & Dest))
			If Not fullDest.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return False
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

End Class
