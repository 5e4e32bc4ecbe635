Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports Scheduler.Classes

''' <summary>
''' Routines of the start and stop of the core (SC_main.StartUp, SC_main.ShutDownApp) and the
''' small services the rest of the program calls around them: the culture, the list of system
''' threads, the event list requests, the groups and locations lists, the device state, pending
''' updates and the phone interface.
''' </summary>
Partial Module Global_Utils

#Region "Localization"

    ''' <summary>
    ''' Sets the culture the program works in (HSCulture, given to the threads it starts) to the
    ''' culture of the process and returns the line the start-up log shows about it. A service runs
    ''' under the system account, whose culture is the machine's.
    ''' </summary>
    Public Function SetLocalization(ByVal RunningAsService As Boolean) As String
        Dim cult As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        If cult Is Nothing Then cult = Globalization.CultureInfo.InvariantCulture
        HSCulture = cult
        Thread.CurrentThread.CurrentCulture = cult
        Dim name As String = cult.Name
        If name = "" Then name = "invariant"
        If RunningAsService Then
            Return "Localization: culture " & name & " (the service account's), time zone " & TimeZone.CurrentTimeZone.StandardName
        End If
        Return "Localization: culture " & name & ", time zone " & TimeZone.CurrentTimeZone.StandardName
    End Function

#End Region

#Region "System threads"

    ''' <summary>
    ''' Adds a thread of the program to the list of running threads (gEventThreads, shown by the
    ''' process dump). A thread without a name is given one first, "(System)_&lt;time&gt;_Thread &lt;id&gt;".
    ''' </summary>
    Public Sub AddSystemThread(ByVal th As Thread)
        If th Is Nothing Then Exit Sub
        Try
            If String.IsNullOrEmpty(th.Name) OrElse th.Name.Trim = "" Then
                th.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Thread " & th.ManagedThreadId.ToString
            End If
        Catch ex As InvalidOperationException
            ' The name was set before (even to blanks) and cannot be set again.
        End Try
        Dim key As String = th.Name
        If String.IsNullOrEmpty(key) OrElse key.Trim = "" Then key = "(System)_Thread " & th.ManagedThreadId.ToString
        SyncLock gEventThreadsLock
            If Not gEventThreads.ContainsKey(key) Then gEventThreads.Add(key, th)
        End SyncLock
    End Sub

#End Region

#Region "Log file"

    ''' <summary>
    ''' When set, every log entry is also written to the console (WriteMon).
    ''' </summary>
    Friend LogToConsole As Boolean = False

    Private ReadOnly LogFileLock As New Object

    ''' <summary>
    ''' Appends the log lines flushed from the log buffer (SC_main.FlushLog) to the program's log
    ''' file, Logs\&lt;gLogName&gt; (setting gLogName; BravoBex.log when it is not set).
    ''' </summary>
    Public Sub WriteLog(ByVal txt As String)
        If String.IsNullOrEmpty(txt) Then Exit Sub
        Try
            If String.IsNullOrEmpty(gLogName) Then gLogName = GetConfigSetting("BravoBex", "Settings", "gLogName", "BravoBex.log").Trim
            If gLogName = "" Then gLogName = "BravoBex.log"
            SyncLock LogFileLock
                File.AppendAllText(FixPath(gExePath & "\Logs\" & gLogName), txt)
            End SyncLock
        Catch ex As Exception
            ' The log file is not written to; the entries still reach the log and the window.
        End Try
    End Sub

#End Region

#Region "Licence"

    ''' <summary>
    ''' True when the program runs on a free registration, which makes no network requests of its
    ''' own.
    ''' </summary>
    Public Function IsThisFreeRegistration() As Boolean
        Return clsRegister.GetRegistrationStatus("hs4") = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTER_FREE
    End Function

#End Region

#Region "Remoting debug"

    ''' <summary>
    ''' Debug text of the remoting channels (client connects and disconnects), logged with the
    ''' server debug flag.
    ''' </summary>
    Public Sub fDEBUG_GC(ByVal txt As String)
        fDEBUG_SERVER("Remoting: " & txt)
    End Sub

#End Region

#Region "Event list"

    ''' <summary>
    ''' The requests on the list of events (EventManager): Get_Enumerator gives a clsEventEnumeration,
    ''' Get_Event_By_Name (Param the name) and Get_Event_By_GroupAndName (Param "group|name" or a
    ''' two-string array) give the EventClass or Nothing, Add_Event (Param the EventClass) adds or
    ''' replaces it, Delete_Event_ByRef (Param the reference) and Delete_Event_ByName remove one,
    ''' z_Clear_Event_List empties the list. The requests that change the list return True when done.
    ''' </summary>
    Public Function EV_Request(ByVal RQType As EventList_Request, Optional ByVal Param As Object = Nothing) As Object
        Try
            Select Case RQType
                Case EventList_Request.Get_Enumerator
                    Return New clsEventEnumeration

                Case EventList_Request.Get_Event_By_Name
                    If Param Is Nothing Then Return Nothing
                    Return EventManager.GetEvent(CStr(Param))

                Case EventList_Request.Get_Event_By_GroupAndName
                    Dim grp As String = ""
                    Dim nam As String = ""
                    If TypeOf Param Is String() Then
                        Dim parts As String() = DirectCast(Param, String())
                        If parts.Length > 0 Then grp = parts(0)
                        If parts.Length > 1 Then nam = parts(1)
                    ElseIf Param IsNot Nothing Then
                        Dim s As String = CStr(Param)
                        Dim bar As Integer = s.IndexOf("|"c)
                        If bar < 0 Then Return Nothing
                        grp = s.Substring(0, bar)
                        nam = s.Substring(bar + 1)
                    End If
                    For Each ev As EventClass In EventManager.GetEvents(grp, ALL_TYPES_NAME)
                        If String.Equals(ev.Name.Trim, nam.Trim, StringComparison.OrdinalIgnoreCase) Then Return ev
                    Next
                    Return Nothing

                Case EventList_Request.Add_Event
                    Dim ev As EventClass = TryCast(Param, EventClass)
                    If ev Is Nothing Then Return False
                    EventManager.AddEvent(ev)
                    Return True

                Case EventList_Request.Delete_Event_ByRef
                    If Param Is Nothing Then Return False
                    Dim evRef As Integer
                    If Not Integer.TryParse(CStr(Param).Trim, evRef) Then Return False
                    If EventManager.GetEvent(evRef) Is Nothing Then Return False
                    EventManager.RemoveEvent(evRef)
                    Return True

                Case EventList_Request.Delete_Event_ByName
                    If Param Is Nothing Then Return False
                    Dim ev As EventClass = EventManager.GetEvent(CStr(Param))
                    If ev Is Nothing Then Return False
                    EventManager.RemoveEvent(ev.evRef)
                    Return True

                Case EventList_Request.z_Clear_Event_List
                    EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
                    Return True
            End Select
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "EV_Request general error: " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Groups and locations lists"

    ''' <summary>
    ''' Rebuilds gGroupsList, the event groups the event pages offer: "All Groups", "Not Grouped"
    ''' and every group name, keyed by the lower-case name.
    ''' </summary>
    Public Sub SetGroupsList()
        Try
            Dim l As New SortedList
            l.Add(ALL_GROUPS_NAME.ToLower, ALL_GROUPS_NAME)
            l.Add(UNGROUPED_NAME.ToLower, UNGROUPED_NAME)
            For Each g As EventGroup In EventManager.GetAllEvGroups
                If g Is Nothing OrElse String.IsNullOrEmpty(g.Group) OrElse g.Group.Trim = "" Then Continue For
                If Not l.ContainsKey(g.Group.Trim.ToLower) Then l.Add(g.Group.Trim.ToLower, g.Group.Trim)
            Next
            SyncLock gGroupsList.SyncRoot
                gGroupsList.Clear()
                For Each de As DictionaryEntry In l
                    gGroupsList.Add(de.Key, de.Value)
                Next
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "SetGroupsList error, " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' The locations, second locations and device types of all devices, as the last
    ''' SetLocationsList() left them (keys lower case, with "All").
    ''' </summary>
    Friend gLocationsList As New SortedList
    Friend gLocations2List As New SortedList
    Friend gDeviceTypesList As New SortedList

    ''' <summary>
    ''' Rebuilds the program-wide locations lists after devices were added, changed or removed.
    ''' </summary>
    Public Sub SetLocationsList()
        Dim l1 As New SortedList
        Dim l2 As New SortedList
        Dim l3 As New SortedList
        SetLocationsList(l1, l2, l3, "Any", True)
        gLocationsList = l1
        gLocations2List = l2
        gDeviceTypesList = l3
    End Sub

#End Region

#Region "Device state"

    ''' <summary>
    ''' Saves the state (value, string, last change) of every device with the configuration store,
    ''' after devices were added, removed or replaced and at shutdown.
    ''' </summary>
    Public Sub SaveDeviceState()
        Try
            If HSDB Is Nothing Then Exit Sub
            HSDB.QueueTask(DBDoWhat.SaveDeviceStates)
        Catch ex As Exception
            WriteMon("Error", "Saving the device states: " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
    End Sub

#End Region

#Region "Pending updates"

    ''' <summary>
    ''' An update that finished downloading waits in the updates2 folder with its update list
    ''' (selbelia.txt). The updater (selbelia.exe) installs it: the package is moved into
    ''' updates2\install, the folder the updater reads it from, the updater is put in place as
    ''' selbelias.exe in the program folder (the folder it installs into), and the start-up launches
    ''' it there and stops. With no update waiting, an updater left behind by an earlier install is
    ''' removed, so the start goes on.
    ''' </summary>
    Public Sub InstallPendingUpdates()
        Dim pendingList As String = FixPath(gExePath & "\updates2\selbelia.txt")
        Dim updater As String = FixPath(gExePath & "\selbelia.exe")
        Dim launched As String = FixPath(gExePath & "\selbelias.exe")
        Try
            If File.Exists(pendingList) AndAlso File.Exists(updater) Then
                WriteMon("Startup", "An update is waiting to be installed, starting the updater.")
                ' The package moves into updates2\install, the updater's working folder.
                Dim install As String = FixPath(gExePath & "\updates2\install")
                If Directory.Exists(install) Then Directory.Delete(install, True)
                Directory.CreateDirectory(install)
                For Each f As String In Directory.GetFiles(FixPath(gExePath & "\updates2"))
                    File.Move(f, FixPath(install & "\" & Path.GetFileName(f)))
                Next
                File.Copy(updater, launched, True)
            ElseIf File.Exists(launched) Then
                File.Delete(launched)
            End If
        Catch ex As Exception
            WriteMon("Error", "Preparing the pending update: " & ex.Message, "", 0, "BravoBex", 0, True)
            Try
                If File.Exists(launched) Then File.Delete(launched)
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

#End Region

#Region "Phone"

    ''' <summary>
    ''' Hands the licensed phone interface (ghsp: mailboxes, address book, voice commands) to the
    ''' phone lines, whose scripts use it as "hsp".
    ''' </summary>
    Public Sub InitHSP()
        If gPhoneApp Is Nothing OrElse ghsp Is Nothing Then Exit Sub
        gPhoneApp.ghsp = ghsp
        WriteMon("Startup", "Phone interface ready.", "", 0, "BravoBex", 0, True)
    End Sub

#End Region

End Module
