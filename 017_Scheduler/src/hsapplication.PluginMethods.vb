' Implements the host application API that scripts and plugins call. Media and speech calls go to
' gSpeech and its REMSpeech object, and device creation goes through NewDeviceEx, which both
' NewDevice and NewDeviceRef call. Plugin calls are routed either to gHSTouchPlug or to the
' matching holder in gHSPI.IOobjs. State shared across calls lives in globals: gMEDIAFilename for
' the last local media file, gcolNoLog for per-thread log suppression, and CBObjList for script
' event callbacks. Most other members forward directly to a global object such as gclsComPorts,
' gLogSystem or gWebServer.
Imports System.Text
Imports System.Threading
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler.Classes

Partial Public Class hsapplication
    Inherits ScsService
    Implements IHSApplication, IHsController

#Region "Public PlugIn Methods"

#Region "Audio and Speech Methods"

    ''' <summary>
    ''' A blank FileName sent to a remote host turns that host's media off, and the string returned
    ''' by that call is what gets passed to MEDIAPlay. A blank FileName on the local host ("" or
    ''' "*") replays the last local file in gMEDIAFilename. A non-blank FileName is played as given.
    ''' </summary>
    Public Sub MEDIAPlay(Optional ByVal FileName As String = "", Optional ByVal Host As String = "") Implements IHSApplication.MEDIAPlay

        'NOTE: copied from cynorel.MEDIAPlay, but this one handles blank file being passed as well.

        'This plays a media file located on the HomeSeer System, or an RSS URL to be played or queued from within media player
        Dim result As String = ""
        Dim args As String = ""
        ' Nulls become "" so the Trim calls and comparisons below cannot fail on Nothing.
        If Host Is Nothing Then Host = ""
        If FileName Is Nothing Then FileName = ""

        If String.IsNullOrEmpty(FileName.Trim) Then
            'clear mdeia from player 
            If Host <> "" And Host.Trim <> "*" Then        'new! tell REM Client via command
                result = gSpeech.REMSpeech.MEDIAFunction(media_operation_values.TURN_OFF, args, Host)
            Else
                result = gMEDIAFilename
            End If
        Else
            result = FileName
            ' Only local plays update gMEDIAFilename, so a later blank local call replays this
            ' file and remote plays never overwrite it.
            If Not (Host <> "" And Host.Trim <> "*") Then gMEDIAFilename = FileName

        End If
        ' Reached on every branch, including the remote turn-off case.
        gSpeech.REMSpeech.MEDIAPlay(result, Host)
        'its is up to the caller to call mediatry to find out if the play of the file worked
    End Sub

    Public Sub MEDIAStop(Optional ByVal Host As String = "") Implements IHSApplication.MEDIAStop

        ' Stopping is done by closing the remote player window.
        gSpeech.REMSpeech.MEDIAFunction(media_operation_values.WINDOW_CLOSE, "", Host)

    End Sub

    Public Sub MEDIAUnPause(Optional ByVal Host As String = "") Implements IHSApplication.MEDIAUnPause
        gSpeech.REMSpeech.MEDIAFunction(media_operation_values.UNPAUSE, "", Host)
    End Sub

    Public Property MEDIAVolume(Optional ByVal Host As String = "") As Integer Implements IHSApplication.MEDIAVolume

        Get
            ' The host returns the volume as a string, and CInt converts it; text that is not
            ' numeric makes CInt throw.
            Return CInt(gSpeech.REMSpeech.MEDIAFunction(media_operation_values.GET_VOLUME, "", Host))
        End Get
        Set(ByVal Value As Integer)
            gSpeech.REMSpeech.MEDIAFunction(media_operation_values.SET_VOLUME, Convert.ToString(Value), Host)

        End Set
    End Property

    Public Sub MuteAudio(Optional ByVal Host As String = "") Implements IHSApplication.MuteAudio
        gSpeech.MuteAudio(Host)
    End Sub

    Public Property MuteSpeech() As Boolean Implements IHSApplication.MuteSpeech
        Get
            Return gSpeech.gMuteSpeech
        End Get
        Set(ByVal Value As Boolean)
            gSpeech.gMuteSpeech = Value
        End Set
    End Property

#End Region

#Region "Device Methods"

    ''' <summary>
    ''' Returns the new device's 1-based position in DeviceListSync, which is keyed "K" plus the
    ''' reference. For example, ref 42 is key "K42", and if it sits at index 4 the result is 5. When
    ''' the key is not found, the result is 999.
    ''' </summary>
    Public Function NewDevice(Name As String) As Integer Implements IHSApplication.NewDevice

        Dim dv As DeviceClass = Nothing
        Dim i As Integer = -1

        ' With On Error Resume Next, a failing statement is skipped, so i keeps -1 if the lookup
        ' throws and the method returns 999.
        On Error Resume Next

        dv = NewDeviceEx(Name)
        i = DeviceListSync.IndexOfKey("K" & dv.HSRef.ToString)
        If i = -1 Then
            'log an error
            WriteMon("Error", "NewDevice got an index return value of -1")
            Return 999
        Else
            Return i + 1
        End If

    End Function

    'New version of NewDevice but returns an actual device object in HS
    Public Function NewDeviceEx(Name As String) As DeviceClass
        ' Tries up to 10 times, taking a fresh reference from GenDevRef each time, until
        ' DV_Request accepts the Add_Device request. Here i counts failed attempts.
        Dim dv As DeviceClass = Nothing
        Dim i As Integer = 0

        On Error Resume Next

        'set up a device object
        dv = New DeviceClass
        dv.HSName = Name
        dv.HSLocation = ""
        dv.HSLocation2 = ""
        Do
            dv.HSRef = GenDevRef()

            If DV_Request(DeviceList_Request.Add_Device, dv) Then Exit Do
            i = i + 1
        Loop While i < 10

        ' After ten rejected adds, i is 10, so the method returns Nothing and nothing is saved.
        If i >= 10 Then
            'log an error
            WriteMon("Error", "NewDeviceEx failed to create and add a new device.")
            Return Nothing
        End If

        'save config
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dv)

        ' The config is saved only after a successful add, so a returned device has always been
        ' both added and saved.
        Return dv

    End Function
    ''' <summary>
    ''' Creates the device through NewDeviceEx and returns only its reference number.
    ''' </summary>
    Public Function NewDeviceRef(Name As String) As Integer Implements IHSApplication.NewDeviceRef
        Dim dv As DeviceClass = Nothing
        On Error Resume Next

        'set up a device object
        dv = NewDeviceEx(Name)

        Return dv.HSRef
    End Function

#End Region

#Region "Event Methods"

    ''' <summary>
    ''' Sets the DEL_AFTER_TRIG misc flag on the event. An exception from GetEvent is treated the
    ''' same as an unknown reference: the method returns without doing anything.
    ''' </summary>
    Public Sub DeleteAfterTrigger_Set(evRef As Integer) Implements IHSApplication.DeleteAfterTrigger_Set, IHsController.DeleteAfterTrigger_Set
        'used by plugins to auto delete their events

        Dim e As EventClass = Nothing
        Try
            e = EventManager.GetEvent(evRef)
        Catch ex As Exception
            e = Nothing
        End Try

        If e Is Nothing Then
            'error
            Return
        End If

        e.Misc_Set(evMISC.DEL_AFTER_TRIG)

    End Sub
    ''' <summary>
    ''' Mirrors DeleteAfterTrigger_Set, but clears the DEL_AFTER_TRIG flag, with the same silent
    ''' return when the event is not found.
    ''' </summary>
    Public Sub DeleteAfterTrigger_Clear(evRef As Integer) Implements IHSApplication.DeleteAfterTrigger_Clear, IHsController.DeleteAfterTrigger_Clear

        Dim e As EventClass = Nothing
        Try
            e = EventManager.GetEvent(evRef)
        Catch ex As Exception
            e = Nothing
        End Try

        If e Is Nothing Then
            'error
            Return
        End If

        e.Misc_Clear(evMISC.DEL_AFTER_TRIG)

    End Sub
#End Region

#Region "System and Plugin Methods"

    Public Function NumModules() As Integer
        Return NumModulesReal()
    End Function

    Public Function NumThreads() As Integer
        Return NumThreadsReal()
    End Function

    ''' <summary>
    ''' Returns the cached previous event name and time. If the cached name is empty, it calls
    ''' SetLastEventVariables with those globals and then reads them again.
    ''' </summary>
    Public Sub GetPreviousEventRan(ByRef sEvent As String, ByRef dtEvent As Date) Implements IHSApplication.GetPreviousEventRan
        ' Clearing sEvent first means the caller gets "" if an exception occurs. dtEvent keeps
        ' whatever value the caller passed in if the exception comes before it is assigned.
        sEvent = ""
        Try
            sEvent = gPRELastEventTriggered
            dtEvent = gPRELastEventTriggeredTime
            If sEvent = "" Then
                SetLastEventVariables(gPRELastEventTriggered, gPRELastEventTriggeredTime)
                sEvent = gPRELastEventTriggered
                dtEvent = gPRELastEventTriggeredTime
            End If
        Catch ex As Exception
            WriteMon("Error", "GetPreviousEventRan error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is stored per managed thread in gcolNoLog under "K" plus the thread id; thread 12,
    ''' for example, uses "K12".
    ''' </summary>
    Public Property NoLog() As Boolean Implements IHSApplication.NoLog
        Get
            Dim threadId As Integer = Thread.CurrentThread.ManagedThreadId
            Dim nl As New clsNoLog
            Try
                If gcolNoLog.ContainsKey("K" & threadId.ToString) Then
                    Return CType(gcolNoLog("K" & threadId.ToString), clsNoLog).bNoLog
                End If
                ' A thread that has never set the flag reads False.
                Return False
            Catch ex As Exception
                WriteMon("Error", "NoLog GET, " & ex.Message)
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim threadId As Integer = Thread.CurrentThread.ManagedThreadId
            Dim nl As New clsNoLog
            Try
                ' An existing entry only has its flag changed. A new entry is also stamped with
                ' dteDate, so that date records when the entry was first created, not the last
                ' change.
                If gcolNoLog.ContainsKey("K" & threadId.ToString) Then
                    nl = CType(gcolNoLog("K" & threadId.ToString), clsNoLog)
                    nl.bNoLog = Value
                Else
                    nl.bNoLog = Value
                    nl.dteDate = Date.Now
                    gcolNoLog.Add("K" & threadId.ToString, nl)
                End If
            Catch ex As Exception
                WriteMon("Error", "NoLog SET, " & ex.Message)
            End Try
        End Set
    End Property

    Public Function OpenComPort(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String) As String Implements IHSApplication.OpenComPort
        ' Uses vbCrLf as the default line terminator.
        Return OpenComPortTerm(port, Config, mode, cb_script, cb_func, vbCrLf)
    End Function

    Public Function OpenComPortTerm(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String, ByVal term As String) As String Implements IHSApplication.OpenComPortTerm
        Return gclsComPorts.OpenComPort(port, Config, mode, cb_script, cb_func, term)
    End Function

    Public Sub PauseAudio(Optional ByVal Host As String = "") Implements IHSApplication.PauseAudio
        gSpeech.PauseAudio(Host)
    End Sub

    ''' <summary>
    ''' Returns 0 when Ping gives any value other than -1, and 1 when it gives -1. It returns 26118
    ''' when Open fails, and -1 after logging a warning if an exception occurs.
    ''' </summary>
    Public Function ping(ByVal host As String, Optional ByVal timeout As Integer = 0) As Integer Implements IHSApplication.ping
        Try
            Dim p As New ICMP_Packet.CPing
            p.HostName = host
            If p.Open() Then
                If p.Ping() <> -1 Then Return 0
                Return 1
            End If
            Return 26118
        Catch ex As Exception
            WriteMon(ELogType.Warning, "HomeSeer", "Ping function returned an error:  " & ex.Message)
        End Try
        Return -1
    End Function

    Public Sub PlayWavFile(ByVal FileName As String, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False) Implements IHSApplication.PlayWavFile
        gSpeech.PlayWavFile(FileName, Host, -1, -1, Wait)
    End Sub

    Public Sub PlayWavFileVol(ByVal FileName As String, ByVal vol_left As Integer, ByVal vol_right As Integer, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False) Implements IHSApplication.PlayWavFileVol
        gSpeech.PlayWavFile(FileName, Host, vol_left, vol_right, Wait)
    End Sub

    ''' <summary>
    ''' Builds one entry per plugin holder in the form "name:instance", or "name:" when the instance
    ''' is blank. Holders with a null or blank name are skipped, and an exception on one holder only
    ''' skips that holder. When gHSPI or IOobjs is missing or empty, the result is Nothing rather
    ''' than an empty array.
    ''' </summary>
    Public Function GetPluginsList() As String() Implements IHSApplication.GetPluginsList
        Dim l As New List(Of String)
        Dim ph As AbstractPluginHolder
        Dim s As String = ""
        If gHSPI Is Nothing Then Return Nothing
        If gHSPI.IOobjs Is Nothing Then Return Nothing
        If gHSPI.IOobjs.Count < 1 Then Return Nothing
        For i As Integer = 0 To gHSPI.IOobjs.Count - 1
            Try
                ph = gHSPI.IOobjs.Values(i)
                If ph Is Nothing Then Continue For
                s = ""
                If ph.PluginName Is Nothing Then Continue For
                If String.IsNullOrEmpty(ph.PluginName.Trim) Then Continue For
                s = ph.PluginName
                If ph.InstanceName IsNot Nothing AndAlso Not String.IsNullOrEmpty(ph.InstanceName.Trim) Then
                    s = s & ":" & ph.InstanceName
                Else
                    s &= ":"
                End If
                l.Add(s)
            Catch ex As Exception
            End Try
        Next
        Return l.ToArray
    End Function

    ''' <summary>
    ''' A plugin name of "hstouch server" (any case) goes to gHSTouchPlug. Otherwise the first
    ''' holder whose name and instance match, ignoring case, is called and the loop stops. If
    ''' nothing matches, the result is Nothing.
    ''' </summary>
    Public Function PluginFunction(ByVal plugname As String, ByVal pluginstance As String, ByVal func As String, ByVal ParamArray parms() As Object) As Object Implements IHSApplication.PluginFunction
        Dim ph As AbstractPluginHolder
        Dim result As Object = Nothing
        If plugname.ToLower = "hstouch server" Then
            result = gHSTouchPlug.PluginFunction(func, parms)
            Return result
        Else
            Try
                For i As Integer = 0 To gHSPI.IOobjs.Count - 1
                    ph = gHSPI.IOobjs.Values(i)
                    If ph IsNot Nothing Then
                        If ph.PluginName.ToLower = plugname?.ToLower And ph.InstanceName.ToLower = pluginstance?.ToLower Then
                            result = ph.PluginFunction(func, parms)
                            ph = Nothing
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
                ' The error is logged under the plugin name and then rethrown wrapped in an
                ' AggregateException, so callers still see the failure with the original exception
                ' as its inner exception.
                WriteMon(ELogType.Error, plugname, String.Format("Error while executing PluginFunction {0} with {1} parameters - {2}", func, parms.Length, ex.Message))
                Throw New AggregateException(String.Format("Error while executing PluginFunction {0} with {1} parameters - {2}", func, parms.Length, ex.Message), ex)
            End Try
            Return result
        End If
    End Function

    ''' <summary>
    ''' Unlike PluginFunction, this loop does not stop at the first match, so if several holders
    ''' match, the last one's value is returned. It has no exception handling, so errors from the
    ''' plugin reach the caller unchanged.
    ''' </summary>
    Public Function PluginPropertyGet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal parms() As Object) As Object Implements IHSApplication.PluginPropertyGet
        Dim ph As AbstractPluginHolder
        Dim result As Object = Nothing
        If plugname.ToLower = "hstouch server" Then
            result = gHSTouchPlug.PluginPropertyGet(prop, parms)
            Return result
        Else
            For Each kvp As KeyValuePair(Of String, AbstractPluginHolder) In gHSPI.IOobjs
                ph = kvp.Value
                If ph IsNot Nothing AndAlso (ph.PluginName.ToLower = plugname.ToLower And ph.InstanceName.ToLower = pluginstance.ToLower) Then
                    result = ph.PluginPropertyGet(prop, parms)
                End If
            Next
            Return result
        End If
    End Function

    ''' <summary>
    ''' The hstouch branch does not return early, so the loop over plugin holders still runs
    ''' afterwards. Every holder that matches the name and instance receives the set.
    ''' </summary>
    Public Sub PluginPropertySet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal value As Object) Implements IHSApplication.PluginPropertySet, IHsController.LegacyPluginPropertySet
        If plugname.ToLower = "hstouch server" Then
            gHSTouchPlug.PluginPropertySet(prop, value)
        End If
        Dim ph As AbstractPluginHolder
        For Each kvp As KeyValuePair(Of String, AbstractPluginHolder) In gHSPI.IOobjs
            ph = kvp.Value
            If ph IsNot Nothing AndAlso (ph.PluginName.ToLower = plugname.ToLower And ph.InstanceName.ToLower = pluginstance.ToLower) Then
                ph.PluginPropertySet(prop, value)
            End If
        Next
    End Sub

#End Region

#Region "Power Failure Methods"

    ''' <summary>
    ''' Reads last_event_time from powerfail.ini, defaulting to now, and parses it first with the HS
    ''' date format. If that fails it tries Convert.ToDateTime, and if that also fails it uses Now.
    ''' CatchUp runs from that time when it is at least 501 ms before the moment the method started.
    ''' For example, a stored time ten minutes ago gives 600000 ms, so CatchUp runs.
    ''' </summary>
    Public Sub PowerFailRecover() Implements IHSApplication.PowerFailRecover

        Dim dteStartCheck As Date = Now
        Dim dteEndCheck As Date = Now

        'get last event time
        Dim LastEventTime As String = DateToStringHSFormat(Now)
        Dim sLastEventTime As String = ""

        Try
            sLastEventTime = GetSettingWithFile("HomeSeer", "Settings", "last_event_time", LastEventTime, "powerfail.ini")
        Catch ex As Exception
            sLastEventTime = LastEventTime
        End Try

        Try
            dteStartCheck = DateFromStringHSFormat(sLastEventTime)
        Catch ex As Exception
            dteStartCheck = Nothing
        End Try

        'assume not gregorian
        If dteStartCheck = Nothing Then
            Try
                dteStartCheck = Convert.ToDateTime(sLastEventTime)
            Catch ex As Exception
                dteStartCheck = Nothing
            End Try

            ' Falling back to Now makes the difference near zero, so an unreadable setting never
            ' triggers CatchUp.
            If dteStartCheck = Nothing Then dteStartCheck = Now

        End If

        ' A stored time later than dteEndCheck gives a negative difference, which is under 501, so
        ' no catch-up runs.
        If Not (dteEndCheck.Subtract(dteStartCheck).TotalMilliseconds < 501) Then
            'they aren't the same
            Call CatchUp(dteStartCheck)
        End If
    End Sub

#End Region

#End Region


#Region "Other Methods"

    ''' <summary>
    ''' Returns "" when there is no log system; otherwise it returns the log fetched with
    ''' GetLog(False).
    ''' </summary>
    Public Function LogGet() As String Implements IHSApplication.LogGet

        If gLogSystem IsNot Nothing Then
            Return gLogSystem.GetLog(False)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Starts with an empty array (UBound -1), so when no files are found the method returns "".
    ''' Otherwise the names are joined with commas, without a leading comma.
    ''' </summary>
    Public Function RecurseFiles(ByVal SourceDir As String) As String Implements IHSApplication.RecurseFiles
        'returns comma list of filenames in dir and subs dirs
        Dim s() As String = New String(-1) {}
        Dim sb As New Text.StringBuilder
        ' Errors inside RecurseDirectories do not stop the method; whatever names were collected
        ' are still joined.
        On Error Resume Next
        RecurseDirectories(SourceDir, s)
        If UBound(s) < 0 Then Return ""
        For i = 0 To UBound(s)
            If sb.Length = 0 Then
                sb.Append(s(i))
            Else
                sb.Append("," & s(i))
            End If
        Next i
        Return sb.ToString

    End Function
    ''' <summary>
    ''' Returns Nothing for a null or blank directory, or when no files are found. Otherwise it
    ''' copies the collected names into a new array.
    ''' </summary>
    Public Function RecurseFilesEx(ByVal SourceDir As String) As String() Implements IHSApplication.RecurseFilesEx
        'returns array of filenames in dir and subs dirs
        If SourceDir Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(SourceDir.Trim) Then Return Nothing
        Dim l As New List(Of String)
        Dim s() As String = Nothing
        On Error Resume Next
        RecurseDirectories(SourceDir, s)
        If s Is Nothing OrElse UBound(s) < 0 Then Return Nothing
        For i = 0 To s.Length - 1
            l.Add(s(i))
        Next
        Return l.ToArray

    End Function

    ''' <summary>
    ''' An undefined event type or a blank script is ignored. A null or blank procedure name
    ''' defaults to "Main". Callbacks are keyed "K" plus the trimmed script plus "_" plus the event
    ''' type name.
    ''' </summary>
    Public Sub RegisterEventCB(ByVal evtype As Enums.HSEvent, ByVal ScriptFile As String, ByVal ScriptProc As String) Implements IHSApplication.RegisterEventCB
        'registers a callback for a script - the script will be called whenever a system event occurs
        If Not [Enum].IsDefined(GetType(Enums.HSEvent), evtype) Then Exit Sub
        If ScriptFile Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(ScriptFile.Trim) Then Exit Sub
        If ScriptProc Is Nothing Then ScriptProc = "Main"
        If String.IsNullOrEmpty(ScriptProc.Trim) Then ScriptProc = "Main"
        Dim cb As New objcb
        cb.Script = ScriptFile.Trim
        cb.ScriptProc = ScriptProc.Trim
        cb.evtype = evtype
        SyncLock CBObjList.SyncRoot
            Try
                ' A duplicate key throws ArgumentException, which is caught, so the first
                ' registration for a script and event type is kept and any later procedure name is
                ' ignored.
                CBObjList.Add("K" & cb.Script & "_" & evtype.ToString, cb)
            Catch ex As ArgumentException
                Exit Sub
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Registration is done by gWebServer; this method only forwards the descriptor.
    ''' </summary>
    Public Sub RegisterHelpLink(ByVal cbo As WebPageDesc) Implements IHSApplication.RegisterHelpLink
        'use cbo to point to a local or remote webpage
        'that is to be loaded from within the help link frame
        gWebServer.RegisterHelpLink(cbo)
    End Sub

    ''' <summary>
    ''' Forwards to gWebServer, which removes the links registered for that plugin name and
    ''' instance.
    ''' </summary>
    Public Sub UnRegisterHelpLinks(ByVal plugin_name As String, ByVal plugin_instance As String) Implements IHSApplication.UnRegisterHelpLinks
        'unregister all helplinks for a plugin instance
        gWebServer.UnRegisterHelpLinks(plugin_name, plugin_instance)
    End Sub

#End Region


End Class
