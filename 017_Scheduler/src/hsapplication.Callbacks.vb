' Implements part of the host API that scripts and plug-ins call: web link registration, running
' scripts, network and process reports, settings, COM ports and device string and value updates.
' Event delivery is split in two. SendEventCallBack queues each event in cbqueue and starts the
' single cbthread worker on demand, then signals cbev. The worker sends STATUS_CHANGE events only
' to the scripts registered in gStatusChangeCBScript, and passes every other event to
' SendEventCallBackReal. That method fans the event out to HSTouch, the remote clients and the
' matching entries of CBObjList. The device setters find a device in DeviceListSync under the key
' "K" followed by its reference, and ignore references they cannot find.
#Region "Imports"
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Web

Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32

Imports Scheduler.Classes

Imports HomeSeer.PluginSdk

Imports HomeSeerAPI
Imports Scheduler.Org.Mentalis.Utilities
#End Region

Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IHSApplication, HomeSeer.PluginSdk.IHsController

#Region "CYNOREL/4 API"

#Region "Callback Methods"

    Public Sub RegisterLinkEx(cbo As HomeSeerAPI.WebPageDesc) Implements HomeSeerAPI.IHSApplication.RegisterLinkEx
        gWebServer.RegisterLinkEx(cbo)
    End Sub

    Public Sub UnRegisterLinkEx(cbo As HomeSeerAPI.WebPageDesc) Implements HomeSeerAPI.IHSApplication.UnRegisterLinkEx
        gWebServer.UnRegisterLink(cbo)
    End Sub

    ''' <summary>
    ''' Rejects a Nothing or whitespace-only script with False and turns a Nothing func into an
    ''' empty string. Duplicates are not checked, so registering the same script twice makes
    ''' cbthread run it twice for each status change.
    ''' </summary>
    Public Function RegisterStatusChangeCB(script As String, func As String) As Boolean Implements HomeSeerAPI.IHSApplication.RegisterStatusChangeCB
        If script Is Nothing OrElse String.IsNullOrEmpty(script.Trim()) Then Return False
        If func Is Nothing Then func = ""

        Try

            ' The list is created on first use; cbthread treats Nothing as having no
            ' registrations.
            If gStatusChangeCBScript Is Nothing Then gStatusChangeCBScript = New List(Of StatusChangeItem)
            Dim si As New StatusChangeItem
            si.script = script
            si.func = func
            ' The lock is on the list object itself, the same lock cbthread takes while copying
            ' the list to an array.
            SyncLock gStatusChangeCBScript
                gStatusChangeCBScript.Add(si)
            End SyncLock
            Return True

        Catch exception As Exception
            ' Failures are logged to the monitor and reported to the caller as False rather than
            ' thrown.
            WriteMon("Error", "Registering callback script: " & exception.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

    End Function

#End Region

    Public Sub RemoveDelayedEvent(dvRef As Integer, event_name As String) Implements HomeSeerAPI.IHSApplication.RemoveDelayedEvent
        RemoveDelayedTimer(dvRef, event_name)
    End Sub

    ''' <summary>
    ''' The warning is logged before the reboot request so the monitor records who asked for it.
    ''' </summary>
    Sub RestartSystem() Implements HomeSeerAPI.IHSApplication.RestartSystem
        WriteMon("Warning", "System is being restarted by external API. (script or plugin)", "", 0, "HomeSeer", 0, True)
        WindowsController.ExitWindows(RestartOptions.Reboot, True)
    End Sub

    ''' <summary>
    ''' A Nothing or blank name returns Nothing without running anything. Otherwise the script's
    ''' "Main" runs with no parameters. Note the argument order: SingleInstance goes second and Wait
    ''' fifth.
    ''' </summary>
    Function RunScript(Script As String, Wait As Boolean, SingleInstance As Boolean) As Object Implements HomeSeerAPI.IHSApplication.RunScript
        If Script Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Script.Trim()) Then Return Nothing

        Return TriggerRunScript(Script, SingleInstance, 1, "", Wait, "", "", -1, "Main", Nothing, 0, True)
    End Function

    Function RunScriptFunc(Script As String, Proc As String, Params As Object, Wait As Boolean, SingleInstance As Boolean) As Object _
        Implements HomeSeerAPI.IHSApplication.RunScriptFunc
        If Script Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Script.Trim()) Then Return Nothing
        ' A missing or blank procedure falls back to "Main", so RunScriptFunc(s, "", p, ...) runs
        ' Main with p.
        If Proc Is Nothing Then Proc = "Main"
        If String.IsNullOrEmpty(Proc.Trim()) Then Proc = "Main"

        Return TriggerRunScript(Script, SingleInstance, 1, "", Wait, "", "", -1, Proc, Params, 0, True)
    End Function

#Region "HomeSeer Internal Utility Functions"

    Function LANIP() As String Implements HomeSeerAPI.IHSApplication.LANIP
        LANIP = gHostIP & " (" & gThisHostName & ")"
    End Function

    ''' <summary>
    ''' Reports the external address together with its reverse-DNS host name. Any exception, an
    ''' empty reply or a reply without exactly three dots gives "Unknown". A failed DNS lookup
    ''' therefore also gives "Unknown", even when the address itself was well formed.
    ''' </summary>
    Function WANIP() As String Implements HomeSeerAPI.IHSApplication.WANIP
        Dim sWANIP As String = ""
        Dim sWANIPFiltered As String = ""
        Dim I As Short
        Dim HTM As Net.IPHostEntry
        HTM = New Net.IPHostEntry

        Try
            sWANIP = GetMyWANIP()
            If sWANIP.Trim.Length > 0 Then

                sWANIPFiltered = ""
                For I = 1 To Len(sWANIP)
                    Select Case Asc(Mid$(sWANIP, I, 1))
                        Case 46, 48 To 57
                            sWANIPFiltered &= Mid$(sWANIP, I, 1)
                    End Select
                Next I
                ' Split on "." gives four parts when there are three dots, so UBound is 3. Only
                ' the dot count is checked, not the size of each part.
                If UBound(Split(sWANIPFiltered, ".")) = 3 Then
                    HTM = Net.Dns.GetHostEntry(sWANIPFiltered)
                    WANIP = sWANIPFiltered & " (" & HTM.HostName & ")"
                    Exit Function
                End If
            End If
        Catch ex As Exception
        End Try

        ' Send back unknown
        WANIP = "Unknown"
    End Function

    Function WebServerPort() As Integer Implements HomeSeerAPI.IHSApplication.WebServerPort
        Return gWebSvrPort
    End Function

    Function WebServerSSLPort() As Integer Implements HomeSeerAPI.IHSApplication.WebServerSSLPort
        Return gWebSvrSSLPort
    End Function

    ''' <summary>
    ''' GetPIDInfo fills the five ByRef locals; only WorkingSet is used here. It is formatted by
    ''' MakeKMG and "bytes" is appended.
    ''' </summary>
    Function HSMemoryUsed() As String Implements HomeSeerAPI.IHSApplication.HSMemoryUsed

        Dim WorkingSet As Long
        Dim VirtualMemoryUsed As Integer
        Dim PrivateMemoryUsed As Integer
        Dim PagedMemorySize64 As Long
        Dim PrivateMemorySize64 As Long

        GetPIDInfo(WorkingSet, PagedMemorySize64, PrivateMemorySize64, VirtualMemoryUsed, PrivateMemoryUsed)
        Return MakeKMG(WorkingSet, False, True) & "bytes"
    End Function

    ''' <summary>
    ''' Returns whatever GetPIDInfo writes into its fourth ByRef argument, VirtualMemoryUsed.
    ''' </summary>
    Function HSModules() As Integer Implements HomeSeerAPI.IHSApplication.HSModules

        Dim WorkingSet As Long
        Dim VirtualMemoryUsed As Integer
        Dim PrivateMemoryUsed As Integer
        Dim PagedMemorySize64 As Long
        Dim PrivateMemorySize64 As Long

        GetPIDInfo(WorkingSet, PagedMemorySize64, PrivateMemorySize64, VirtualMemoryUsed, PrivateMemoryUsed)
        Return VirtualMemoryUsed
    End Function

    ''' <summary>
    ''' Returns whatever GetPIDInfo writes into its fifth ByRef argument, PrivateMemoryUsed.
    ''' </summary>
    Function HSThreads() As Integer Implements HomeSeerAPI.IHSApplication.HSThreads
        Dim WorkingSet As Long
        Dim VirtualMemoryUsed As Integer
        Dim PrivateMemoryUsed As Integer
        Dim PagedMemorySize64 As Long
        Dim PrivateMemorySize64 As Long

        GetPIDInfo(WorkingSet, PagedMemorySize64, PrivateMemorySize64, VirtualMemoryUsed, PrivateMemoryUsed)
        Return PrivateMemoryUsed
    End Function

    ''' <summary>
    ''' Rebuilds the voice commands first, then saves the whole configuration to gConfigFilename.
    ''' </summary>
    Sub SaveEventsDevices() Implements HomeSeerAPI.IHSApplication.SaveEventsDevices
        gSpeech.CreateVoiceCommands()
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEverything, gConfigFilename, 0)
    End Sub

    ''' <summary>
    ''' One method implements SaveINISetting for both the HomeSeerAPI interface and the PluginSdk
    ''' IHsController interface.
    ''' </summary>
    Sub SaveINISetting(section As String, key As String, Value As String, FileName As String) Implements HomeSeerAPI.IHSApplication.SaveINISetting, HomeSeer.PluginSdk.IHsController.SaveINISetting
        SaveSettingWithFile(section, key, Value, FileName)
    End Sub

    ''' <summary>
    ''' The getter always returns Nothing and the setter discards the value.
    ''' </summary>
    Property ScheduleFile As String Implements HomeSeerAPI.IHSApplication.ScheduleFile
        Get
            Return Nothing
        End Get

        Set(Value As String)

        End Set
    End Property

    ''' <summary>
    ''' Under gScrActiveLock, joins the file names of the non-empty gScrActive slots with commas,
    ''' with folders stripped. For example, slots "C:\s\a.vb", "" and "C:\s\b.vb" give "a.vb,b.vb".
    ''' No active scripts gives "".
    ''' </summary>
    Function ScriptsRunning() As String Implements HomeSeerAPI.IHSApplication.ScriptsRunning
        ScriptsRunning = ""
        ' With Resume Next, a failing statement is skipped and the loop goes on, so the caller
        ' gets whatever names were collected.
        On Error Resume Next
        ScriptsRunning = ""
        SyncLock gScrActiveLock
            For ct As Integer = 0 To UBound(gScrActive)
                If gScrActive(ct) <> "" Then
                    If ScriptsRunning = "" Then
                        ScriptsRunning = System.IO.Path.GetFileName(gScrActive(ct))
                    Else
                        ScriptsRunning = ScriptsRunning & "," & System.IO.Path.GetFileName(gScrActive(ct))
                    End If
                End If
            Next
        End SyncLock
    End Function

#End Region

    ''' <summary>
    ''' Producer side of event delivery; the caller never waits for subscribers. Events are ignored
    ''' during shutdown. Once more than 2000 events are queued, new events are dropped. One warning
    ''' is logged per overflow episode, and the flag is cleared when an event is accepted again.
    ''' </summary>
    Protected Friend Sub SendEventCallBack(ByRef EventType As HomeSeerAPI.Enums.HSEvent, ByVal Parms As Object)

        Try

            If gInShutDown Then Exit Sub

            If cbqueue.Count > 2000 Then
                If CbQueueFullMessageDisplayed = False Then
                    If EventType = HomeSeerAPI.Enums.HSEvent.DEVICE_CHANGE Or EventType = HomeSeerAPI.Enums.HSEvent.DEVICE_CONTROL Then

                        ' For device change and control events, Parms is indexed as an array and
                        ' element 4 is taken as the device reference. If that fails, dvref stays 0
                        ' and the warning is still written.
                        Dim dvref As Integer
                        Try
                            dvref = CInt(Parms(4))
                        Catch
                        End Try

                        WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString & " Device Ref: " & dvref.ToString & ") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates")
                    ElseIf EventType = Enums.HSEvent.DEVICE_ADDED Then
                        Dim dvref As Integer
                        Try
                            ' For DEVICE_ADDED, the reference is read from element 3 instead.
                            dvref = CInt(Parms(3))
                        Catch
                        End Try
                        WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString & " Device Ref: " & dvref.ToString & ") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates")
                    Else
                        WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString & ") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates")
                    End If
                    CbQueueFullMessageDisplayed = True
                End If
                Exit Sub
            End If

            ' Clearing the flag lets the next overflow log its warning again.
            If CbQueueFullMessageDisplayed Then CbQueueFullMessageDisplayed = False

            Dim obj As New objCallback()
            obj.Event_Type = EventType
            obj.Parms = Parms
            ' The enqueue is outside the lock. The lock only guards the check and start of cbth,
            ' so two callers cannot both start a worker.
            cbqueue.Enqueue(obj)
            SyncLock cbqueue
                If cbth Is Nothing Then
                    cbth = New Threading.Thread(AddressOf cbthread)
                    cbth.Start()
                End If
            End SyncLock
            ' Wakes the worker at once; otherwise it notices new items only on its 100 ms poll.
            cbev.Set()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The single consumer loop runs until ShuttingDown. It waits up to 100 ms on cbev, then drains
    ''' the queue completely before waiting again. Events are delivered one at a time in queue
    ''' order, so a slow subscriber delays every later event.
    ''' </summary>
    Private Sub cbthread()

        Dim cbo As objCallback = Nothing

        Try
            Do Until ShuttingDown
                cbev.WaitOne(100)
                If cbqueue.Count > 0 Then
                    Do Until cbqueue.Count <= 0
                        If cbqueue.TryDequeue(cbo) = True Then
                            If Not cbo Is Nothing Then
                                If cbo.Event_Type = HomeSeerAPI.Enums.HSEvent.STATUS_CHANGE Then
                                    'special handler for status change callbacks via script
                                    If Not gStatusChangeCBScript Is Nothing AndAlso gStatusChangeCBScript.Count > 0 Then
                                        Dim scripts As StatusChangeItem()
                                        SyncLock gStatusChangeCBScript
                                            ' The list is copied under its lock so
                                            ' RegisterStatusChangeCB can add entries while long
                                            ' scripts run from the copy.
                                            scripts = gStatusChangeCBScript.ToArray()
                                        End SyncLock
                                        For Each scr As StatusChangeItem In scripts
                                            If Not scr.script Is Nothing _
                                                AndAlso Not String.IsNullOrEmpty(scr.script.Trim()) Then
                                                Try
                                                    ' Unlike the other script callbacks, this call
                                                    ' passes True for Wait, and each script's exception
                                                    ' is swallowed so the remaining scripts still run.
                                                    TriggerRunScript(scr.script, False, 1, "", True, , , , scr.func, cbo.Parms, , True)
                                                Catch exception As Exception
                                                End Try
                                            End If
                                        Next
                                    End If
                                Else
                                    SendEventCallBackReal(cbo.Event_Type, cbo.Parms)
                                End If
                            End If
                        End If
                    Loop
                End If
            Loop
        Catch ex As Exception
            ' Clearing the worker lets the next queued event start a new one.
            SyncLock cbqueue
                cbth = Nothing
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Fans one event out in a fixed order: first the HSTouch server if it exists and
    ''' gHSTouchEnabled is set, then RemoteClients, then each CBObjList entry whose evtype mask
    ''' shares a bit with EventType. For example, evtype 5 matches event types 1 and 4 but not 2. An
    ''' entry with a LocalFunction is called directly. An entry with an empty script goes to the
    ''' plug-in through gHSPI.HSEvent. Otherwise its script runs. Each failed callback adds a strike
    ''' to that entry.
    ''' </summary>
    Protected Friend Sub SendEventCallBackReal(ByRef EventType As Integer, ByVal Parms As Object)

        Try
            Dim o As objcb
            Dim va As DictionaryEntry

            Try
                ' Have to do this first due to object index persistance (if changed object is locked in list
                ' it blocks GUI from responding)
                If Not HST_Server Is Nothing Then
                    If gHSTouchEnabled Then HST_Server.EventQueueAddEvent(Parms)
                End If

            Catch e As Exception

            End Try

            RemoteClients.SendEvent(EventType, Parms)

            ' The whole fan-out holds CBObjList.SyncRoot, so code that takes this lock waits until
            ' every callback has returned.
            SyncLock CBObjList.SyncRoot
                For Each va In CBObjList

                    o = va.Value
                    ' A Nothing script becomes "" so the Trim calls below cannot throw for that
                    ' entry.
                    If Not o Is Nothing AndAlso o.Script Is Nothing Then o.Script = ""
                    ' The bitwise And is nonzero for a match, which VB treats as True.
                    If (o.evtype And EventType) Then

                        If o.LocalFunction <> "" Then
                            ' its a local object
                            CallByNameLocal(o.LocalObject, o.LocalObject.GetType(), o.LocalFunction, CallType.Method, Parms)
                        Else

                            If String.IsNullOrEmpty(o.Script.Trim()) Then
                                Try
                                    ' Bit 2 of gDebug turns on per-plug-in timing messages
                                    ' measured with a Stopwatch.
                                    If (gDebug And 2) = 2 Then
                                        Dim sw2 As Stopwatch = New Stopwatch()
                                        sw2.Start()
                                        fDEBUG_EVENTS("Calling event " & evName(EventType) & " callback for plug-in " & o.PIName)
                                        gHSPI.HSEvent(o.PIName, o.PIInstance, o.ID, EventType, Parms)
                                        sw2.Stop()
                                        fDEBUG_EVENTS("Calling event " & evName(EventType) & " callback for plug-in " & o.PIName & " Complete, time: " & sw2.ElapsedMilliseconds.ToString & " ms")
                                    Else
                                        gHSPI.HSEvent(o.PIName, o.PIInstance, o.ID, EventType, Parms)
                                    End If
                                Catch e As NullReferenceException
                                    ' plug-in object not responding, notify user, add a strike
                                    WriteMon("Warning", "Plug-in " & o.PIName & " not responding, " & evName(EventType) & " callbacks cancelled.", "", 0, "", 0, False)
                                    o.AddStrike()
                                Catch e As Exception
                                    WriteMon("Warning", "In event " & evName(EventType) & " callback for plug-in " & o.PIName & ", object not removed, error: " & " " & e.Message & " Source: " & e.Source, "", 0, "", 0, False)
                                    o.AddStrike()
                                End Try
                            ElseIf Not String.IsNullOrEmpty(o.Script.Trim()) Then
                                Try
                                    fDEBUG_EVENTS("Calling script " & evName(EventType) & " callback for script " & o.Script)
                                    ' Script subscribers get the event name as an argument and run
                                    ' with Wait False, each through its own ScriptProc.
                                    TriggerRunScript(o.Script, False, 1, "", False, evName(EventType), "", -1, o.ScriptProc, Parms, 0, False)
                                Catch e As NullReferenceException
                                    WriteMon("Warning", "Script " & o.Script & " failed to be run, " & evName(EventType) & " callbacks cancelled.", "", 0, "", 0, False)
                                    o.AddStrike()
                                Catch e As Exception
                                    WriteMon("Warning", "In event " & evName(EventType) & " callback for script " & o.Script & ", object not removed, error: " & " " & e.Message & " Source: " & e.Source, "", 0, "", 0, False)
                                    o.AddStrike()
                                End Try
                            Else
                                o.AddStrike()
                            End If
                        End If
                    End If
                Next
            End SyncLock

        Catch e As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Turns an event code into its HSEvent name. A code not defined in the enum, such as two flags
    ''' combined, gives "(Unknown Type)".
    ''' </summary>
    Private Function evName(event_type As Integer) As String
        If [Enum].IsDefined(GetType(Enums.HSEvent), event_type) Then
            Return CType(event_type, Enums.HSEvent).ToString()
        End If
        Return "(Unknown Type)"
    End Function

    Function SendMessage(ByVal message As String, ByVal host As String, showballoon As Boolean) As Integer Implements HomeSeerAPI.IHSApplication.SendMessage
        Return gSpeech.SendMessage(message, host, showballoon)
    End Function

    'Sends a raw string to a comm port
    Public Sub SendToComPort(ByVal port As Integer, ByVal str1 As String) Implements HomeSeerAPI.IHSApplication.SendToComPort
        gclsComPorts.SendToComPort(port, str1)
    End Sub

    Public Sub SendToComPortBytes(ByVal port As Integer, ByVal Data As Byte()) Implements HomeSeerAPI.IHSApplication.SendToComPortBytes
        gclsComPorts.SendToComPortBytes(port, Data)
    End Sub

    Public Sub SetComPortRTSDTR(ByVal port As Integer, rtsval As Boolean, dtrval As Boolean) Implements HomeSeerAPI.IHSApplication.SetComPortRTSDTR
        gclsComPorts.SetComPortRTSDTR(port, rtsval, dtrval)
    End Sub

    ''' <summary>
    ''' References below 1 are ignored. The device key is "K" plus the reference, so 42 becomes
    ''' "K42". A failed lookup counts as a missing device. Only HSLast_Change is written, and no
    ''' commit follows.
    ''' </summary>
    Public Sub SetDeviceLastChange(ByVal dvRef As Integer, change_time As DateTime) Implements HomeSeerAPI.IHSApplication.SetDeviceLastChange
        If dvRef >= 1 Then
            Dim dv As DeviceClass = Nothing
            Try
                Try
                    dv = DeviceListSync("K" + dvRef.ToString)
                Catch ex As Exception
                    dv = Nothing
                End Try
                If Not dv Is Nothing Then
                    dv.HSLast_Change = change_time
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Puts the text in NewDevString and commits at once through CommitDeviceStatusNow, whether or
    ''' not reset is set. With reset, ChangedValueORString is also set. Unknown references and
    ''' exceptions are swallowed.
    ''' </summary>
    Sub SetDeviceString(ByVal dvRef As Integer, st As String, reset As Boolean) Implements HomeSeerAPI.IHSApplication.SetDeviceString

        fDEBUG_PI_CALLS("Calling SetDeviceString: Name: " & dvRef.ToString & " String: " & st)

        Dim ptr As DeviceClass = Nothing
        Try

            Try
                ptr = DeviceListSync("K" + dvRef.ToString)
            Catch ex As Exception
                ptr = Nothing
            End Try
            If Not ptr Is Nothing Then
                ptr.NewDevString = st
                If reset Then ptr.ChangedValueORString = True
                CommitDeviceStatusNow()
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sets the string of the device with this address (or code, or name), as DeviceString(sAddress)
    ''' finds it; nothing when there is none.
    ''' </summary>
    Sub SetDeviceString(ByVal sAddress As String, st As String, reset As Boolean)
        ' GetDeviceRef gives 0 or less when nothing matches, and then nothing is set.
        Dim ref As Integer = GetDeviceRef(sAddress)
        If ref > 0 Then SetDeviceString(ref, st, reset)
    End Sub

    ''' <summary>
    ''' With reset_lastchange, this follows the same path as SetDeviceString by reference and
    ''' commits. Without it, NewDevString and HSdevString are both written directly with no commit.
    ''' The reference version always commits instead.
    ''' </summary>
    Sub SetDeviceStringByName(ByVal devname As String, strval As String, reset_lastchange As Boolean) Implements HomeSeerAPI.IHSApplication.SetDeviceStringByName

        fDEBUG_PI_CALLS("Calling SetDeviceStringByName: Name: " & devname & " String: " & strval)

        Dim ptr As DeviceClass = Nothing
        Try
            ptr = GetDeviceRefUsingName(devname)
            If Not ptr Is Nothing Then
                If reset_lastchange Then
                    ptr.NewDevString = strval
                    ptr.ChangedValueORString = True
                    CommitDeviceStatusNow()
                Else
                    ptr.NewDevString = strval
                    ptr.HSdevString = strval
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    Sub SetDeviceValue(Address As String, Value As Double) Implements HomeSeerAPI.IHSApplication.SetDeviceValue

        fDEBUG_PI_CALLS("Calling SetDeviceValue: Address: " & Address & " Value: " & Value.ToString)

        Dim ptr As DeviceClass = Nothing
        Dim dvRef As Integer = 0

        ' The address is resolved to a reference first. Anything below 1 means no device, and the
        ' call quietly does nothing.
        dvRef = GetDeviceRef(Address)
        If (dvRef >= 1) Then
            Try
                ptr = DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                ptr = Nothing
            End Try
            If Not ptr Is Nothing Then
                ' The new value is applied through SetDevValue with True as its third argument.
                SetDevValue(ptr, Value, True)
            End If
        End If

    End Sub

#End Region

End Class
