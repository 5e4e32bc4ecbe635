' Exposes the scripting and external-program API of the host application, mostly as thin wrappers
' over module-level helpers and shared globals. Device values are set after a name or reference
' lookup. Speech and audio calls are forwarded to gSpeech. Events are looked up through
' EventManager and run by TriggerEvent_local. Zip and unzip start a clsZipAction worker and poll
' it until it finishes or times out. Errors are usually logged with WriteMon or swallowed, so
' callers get 0, False or a message string rather than an exception.
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Scheduler

Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeer.PluginSdk.IHsController
    Implements IHSApplication

    Public Sub SetDeviceValueByName(ByVal devname As String, ByVal Value As Double) Implements IHSApplication.SetDeviceValueByName
        ' The debug trace is written before the lookup, so calls with unknown names still appear
        ' in it.
        fDEBUG_PI_CALLS("Calling SetDeviceValueByName: Name: " & devname & " " & "Value: " & Value.ToString)
        Dim dv As DeviceClass = Nothing
        Try
            dv = GetDeviceRefUsingName(devname)
            If dv Is Nothing Then
                ' do nothing
            Else
                ' Lookup by name always passes trigger as True. Unknown names are ignored
                ' silently; exceptions are logged.
                SetDevValue(dv, Value, True)
            End If
        Catch ex As Exception
            WriteMon("Error", "In SetDeviceValueByName for device " & devname & ": " & ex.Message)
        End Try
    End Sub

    Public Sub SetDeviceValueByRef(ByVal dvRef As Integer, ByVal Valuenum As Double, ByVal trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
        fDEBUG_PI_CALLS("Calling SetDeviceValueByRef: Ref: " & dvRef.ToString & " " & "Value: " & Valuenum.ToString)
        ' References below 1 are rejected before any lookup; 0 and negatives return quietly.
        If (dvRef < 1) Then Exit Sub
        Dim dv As DeviceClass = Nothing
        Try
            ' Device keys are "K" followed by the reference, so ref 42 is looked up as "K42". A
            ' missing key or a failed cast leaves dv as Nothing and the call does nothing, with no
            ' log entry, unlike SetDeviceValueByName.
            dv = CType(DeviceListSync("K" & CStr(dvRef)), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then
            ' do nothing
        Else
            ' The caller's trigger flag is passed through, whereas lookup by name always passes
            ' True.
            SetDevValue(dv, Valuenum, trigger)
        End If
    End Sub

    Public Sub SetRemoteTimeout(ByVal timeout_seconds As Integer) Implements IHSApplication.SetRemoteTimeout
        ' Stored as given with no range check; GetRemoteTimeout reads the same global back.
        gRemoteTimeout = timeout_seconds
    End Sub

    Public Function GetRemoteTimeout() As Integer Implements IHSApplication.GetRemoteTimeout
        Try
            GetRemoteTimeout = gRemoteTimeout
        Catch
            ' Fallback value returned only if reading the global throws.
            GetRemoteTimeout = 32767
        End Try
    End Function
    Public Sub SetSecurityMode(ByVal mode As Boolean) Implements IHSApplication.SetSecurityMode
        ' Only records the flag; nothing else happens in this method.
        gSecurityMode = mode
    End Sub

    Public Sub SetSpeaker(ByVal speaker_name As String, ByVal host As String) Implements IHSApplication.SetSpeaker
        Try
            gSpeech.REMSpeech.SetSpeaker(speaker_name, host)
        Catch ex As Exception
            WriteMon("Error", "Setting voice recognition speaker: " & ex.Message)
            Exit Sub
        End Try
    End Sub


    Public Function SetSpeakingSpeed(ByVal Speed As Integer, Optional ByVal Host As String = "") As Integer Implements IHSApplication.SetSpeakingSpeed
        Dim result As Integer
        ' The accepted range is -10 to 10 inclusive; 11 or -11 returns 99 without touching the
        ' speech engine.
        If Speed < -10 Or Speed > 10 Then
            result = 99 'Speed can only be -10 to 10
            Return result
        End If
        Try
            result = gSpeech.REMSpeech.SetSpeakingSpeed(Speed, Host)
        Catch ex As Exception
            ' If the engine call throws, result keeps its Integer default of 0, and that is
            ' returned after the error is logged.
            WriteMon("Error", "In SetSpeakingSpeed script function: " & ex.Message)
        End Try
        Return result
    End Function

    Public Function SetVoice(ByVal VoiceName As String, Optional ByVal Host As String = "") As Integer Implements IHSApplication.SetVoice
        ' No error handling here, so an exception from gSpeech.SetVoice reaches the caller.
        SetVoice = gSpeech.SetVoice(VoiceName, Host)
    End Function

    Public Sub SetVolume(ByVal level As Integer, Optional ByVal Host As String = "") Implements IHSApplication.SetVolume
        ' The volume must be 0 to 100 inclusive; 101 is logged as an error and the audio level is
        ' left unchanged.
        If level < 0 Or level > 100 Then
            WriteMon("Error", "A script or external program called SetVolume with an invalid volume value: " & level.ToString)
            Exit Sub
        End If
        gSpeech.SetVolume(level, Host)

    End Sub
    ''' <summary>
    ''' Not bound to any interface member and has no body.
    ''' </summary>
    Public Sub SetVRThreshold(ByVal Level As Integer)
        ' currently we do not have voice technology where we can set threshold - so do nothing
    End Sub

    Public Sub ShutDown() Implements HomeSeerAPI.IHSApplication.ShutDown
        ' GetSource is appended so the log shows which caller asked for the shutdown; the method
        ' returns as soon as the signal is sent.
        WriteMon("System", "Application shutdown request from external interface." & GetSource())
        gPISC_Ref.SignalShutdown()
    End Sub

    Public ReadOnly Property ShuttingDown() As Boolean Implements HomeSeerAPI.IHSApplication.ShuttingDown
        Get
            ' Reports the global gStartShutdown flag, which callers can poll after ShutDown.
            ShuttingDown = gStartShutdown
        End Get
    End Property

    Public Sub Speak(ByVal Text As String, Optional ByVal Wait As Boolean = False, Optional ByVal Host As String = "") Implements IHSApplication.Speak
        Dim speakstr As String = ""

        ' On Error Resume Next hides any failure from the speech layer, and unlike SpeakEx the
        ' text is not changed from Nothing to an empty string.
        On Error Resume Next
        speakstr = Text
        ' Plain Speak always speaks on device 100.
        gSpeech.speakdev(100, speakstr, Wait, Host)
    End Sub

    Public Sub SpeakEx(ByVal Device As Integer, ByVal Text As String, ByVal Wait As Boolean, Optional ByVal Host As String = "") Implements IHSApplication.SpeakEx

        On Error Resume Next
        ' A Nothing text is changed to an empty string before it reaches the speech layer.
        If Text Is Nothing Then Text = ""
        gSpeech.speakdev(Device, Text, Wait, Host)

    End Sub

    Public Sub SpeakProxy(ByVal Device As Integer, ByVal Text As String, ByVal Wait As Boolean, Optional ByVal Host As String = "") Implements IHSApplication.SpeakProxy

        On Error Resume Next
        If Text Is Nothing Then Text = ""
        ' Routes to gSpeech.speakdevnoproxy, whereas SpeakEx uses speakdev; the arguments are
        ' otherwise identical.
        gSpeech.speakdevnoproxy(Device, Text, Wait, Host)

    End Sub
    Public Sub SpeakToFile(ByVal Text As String, ByVal Voice As String, ByVal FileName As String) Implements IHSApplication.SpeakToFile
        ' FixPath is applied only when a file name is given, so Nothing is passed on unchanged.
        If (FileName IsNot Nothing) Then FileName = FixPath(FileName)
        SpeakToFilelocal(Text, Voice, FileName)
    End Sub

    Public Sub StartListen(ByVal Host As String) Implements IHSApplication.StartListen
        gSpeech.StartListening(Host)
    End Sub
    Public Sub StopListen(ByVal Host As String) Implements IHSApplication.StopListen
        gSpeech.StopListening(Host)
    End Sub
    Public Sub StopSpeaking(Optional ByVal Host As String = "") Implements IHSApplication.StopSpeaking
        gSpeech.StopSpeaking(Host)
    End Sub

    Public Function SystemUpTime() As String Implements IHSApplication.SystemUpTime
        Dim t As String

        t = GetSystemUpTime()
        SystemUpTime = t
    End Function


    Public Function SystemUpTimeTS() As TimeSpan Implements IHSApplication.SystemUpTimeTS
        ' Measured with local Now from gProgStartTime, so a change to the system clock shifts the
        ' result.
        SystemUpTimeTS = Now.Subtract(gProgStartTime)
    End Function

    Public Sub testcall(p1 As String, Optional p2 As String = "")
    End Sub

    Public Function TriggerEventAndWait(ByVal Name As String) As Integer Implements IHSApplication.TriggerEventAndWait
        Dim e As EventClass
        Try
            ' A lookup that throws is handled the same way as an unknown name, and the method
            ' returns 0.
            e = EventManager.GetEvent(Name)
        Catch ex As Exception
            e = Nothing
        End Try

        If e Is Nothing Then Return 0

        Try
            ' The final True is the only difference from TriggerEvent. The Boolean result maps to
            ' 1 or 0, and if TriggerEvent_local throws, the error is logged and the function keeps
            ' its default of 0.
            TriggerEventAndWait = CInt(IIf(TriggerEvent_local(e.evRef, "", 0, "", True), 1, 0))
        Catch ex2 As Exception
            WriteMon("Error", "In TriggerEventAndWait for event " & Name & ": " & ex2.Message)
        End Try
    End Function

    Public Function TriggerEvent(ByVal Name As String) As Integer Implements IHSApplication.TriggerEvent
        Dim e As EventClass
        Try
            e = EventManager.GetEvent(Name)
        Catch ex As Exception
            e = Nothing
        End Try

        If e Is Nothing Then Return 0

        Try
            ' Same path as TriggerEventAndWait, but the last argument is False.
            TriggerEvent = CInt(IIf(TriggerEvent_local(e.evRef, "", 0, "", False), 1, 0))
        Catch ex2 As Exception
            WriteMon("Error", "In TriggerEvent for event " & Name & ": " & ex2.Message)
        End Try
    End Function

    ''' <summary>
    ''' Skips the name lookup and passes a fixed source text. Any exception becomes False without a
    ''' log entry.
    ''' </summary>
    Public Function TriggerEventByRef(ByVal evRef As Integer) As Boolean Implements HomeSeer.PluginSdk.IHsController.TriggerEventByRef, IHSApplication.TriggerEventByRef
        Try
            Return TriggerEvent_local(evRef, "By TriggerEventByRef", 0, "", False)
        Catch ex2 As Exception
            Return False
        End Try
    End Function

    Public Function TriggerEventEx(ByVal line As Integer, ByVal Name As String, ByVal voice_command As String) As Integer Implements IHSApplication.TriggerEventEx
        ' Null or empty names are changed to "" before the lookup, which then normally finds
        ' nothing and returns 0.
        If StringIsNullOrEmpty(Name) Then Name = ""
        Dim e As EventClass
        Try
            e = EventManager.GetEvent(Name)
        Catch ex As Exception
            e = Nothing
        End Try

        If e Is Nothing Then Return 0

        Try
            ' CShort narrows the line number, so a value outside -32768 to 32767 such as 40000
            ' raises an overflow inside this Try; it is logged and 0 is returned.
            TriggerEventEx = CInt(IIf(TriggerEvent_local(e.evRef, "", CShort(line), voice_command, False), 1, 0))
        Catch ex2 As Exception
            WriteMon("Error", "In TriggerEventEx for event " & Name & ": " & ex2.Message)
        End Try
    End Function

    Public Sub UnMuteAudio(Optional ByVal Host As String = "") Implements IHSApplication.UnMuteAudio
        gSpeech.UnMuteAudio(Host)
    End Sub

    Public Sub UnPauseAudio(Optional ByVal Host As String = "") Implements IHSApplication.UnPauseAudio
        gSpeech.UnPauseAudio(Host)
    End Sub

    ''' <summary>
    ''' Removes every callback entry whose trimmed script matches case-insensitively, and also
    ''' purges entries whose script is Nothing or blank.
    ''' </summary>
    Public Sub UnRegisterStatusChangeCB(ByVal script As String) Implements IHSApplication.UnRegisterStatusChangeCB
        If script Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(script.Trim) Then Exit Sub
        Try
            ' A Nothing list or an empty list means there is nothing to remove.
            If gStatusChangeCBScript Is Nothing Then Exit Sub
1:
            If gStatusChangeCBScript.Count < 1 Then Exit Sub
            Dim tmp As StatusChangeItem
            For i As Integer = 0 To gStatusChangeCBScript.Count - 1
                tmp = gStatusChangeCBScript.Item(i)
                If tmp.script Is Nothing Then
                    gStatusChangeCBScript.RemoveAt(i)
                    ' After each RemoveAt the scan restarts at label 1 from index 0. The For bound
                    ' was fixed when the loop began, and removal shifts later items down. For
                    ' example, with "A", " ", "a" and a request for "a", three passes each remove
                    ' index 0, and the fourth pass exits on Count 0.
                    GoTo 1
                End If
                If String.IsNullOrEmpty(tmp.script.Trim) Then
                    gStatusChangeCBScript.RemoveAt(i)
                    GoTo 1
                End If
                If tmp.script.Trim.ToLower = script.Trim.ToLower Then
                    gStatusChangeCBScript.RemoveAt(i)
                    GoTo 1
                End If
            Next

        Catch
        End Try

    End Sub

    Public Function Zip(ByVal WhatToZip As String, ByVal zipFileName As String) As String Implements IHSApplication.Zip
        ' Zip, ZipPass and ZipLevel all pass RemoveBase True and Flatten False; level 6 is used
        ' unless ZipLevel supplies one.
        Zip = ZipEx(WhatToZip, zipFileName, 6, "", True, False)
    End Function

    Public Function ZipPass(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal pass As String) As String Implements IHSApplication.ZipPass
        ZipPass = ZipEx(WhatToZip, zipFileName, 6, pass, True, False)
    End Function
    Public Function ZipLevel(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Integer, ByVal pass As String) As String Implements IHSApplication.ZipLevel
        ZipLevel = ZipEx(WhatToZip, zipFileName, level, pass, True, False)
    End Function

    Public Function ZipEx(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Integer, ByVal pass As String, ByVal RemoveBase As Boolean, ByVal Flatten As Boolean) As String Implements IHSApplication.ZipEx
        Dim c As New clsZipAction
        c.ToZip = WhatToZip
        c.ZipFileName = zipFileName
        ' CShort runs outside any Try, so an out-of-range level throws to the caller.
        c.Level = CShort(level)
        c.Pass = pass
        c.RemoveBase = RemoveBase
        c.Flatten = Flatten
        ' Start_ZipFile starts the work, and ThreadObject is then read back as the worker thread
        ' to poll.
        c.Start_ZipFile()

        Dim t As Threading.Thread = CType(c.ThreadObject, Threading.Thread)
        Dim start As DateTime = Now()
        ' If no thread is exposed, the loop is skipped and the result depends only on Finished and
        ' ZipError.
        While Not t Is Nothing
            If Not t.IsAlive Then
                Exit While
            End If
            If c.Finished Then Exit While ' catch case where thread has finished and reset the flag
            ' The wait ends after just under 5 minutes, even if the worker is still running.
            If Now.Subtract(start).TotalMinutes > 4.999 Then
                Exit While
            End If
            wait(1)
        End While
        ' An empty string comes back only when Finished is set and ZipError is empty or Nothing.
        ZipEx = c.ZipError
        If ZipEx Is Nothing Then ZipEx = ""
        If c.Finished = False AndAlso String.IsNullOrEmpty(ZipEx.Trim) Then
            ' Covers both a timeout and a worker that ended without setting Finished.
            ZipEx = "Error, Zip done without Finished flag set - outcome unknown."
        End If
    End Function

    Public Function UnZip(ByVal filename As String) As String Implements IHSApplication.UnZip
        ' UnZip, UnZipDest and UnZipDestIgnore never overwrite and use no password.
        UnZip = UnZipEx(filename, "", False, False, "")
    End Function

    Public Function UnZipDest(ByVal filename As String, ByVal destination As String) As String Implements IHSApplication.UnZipDest
        UnZipDest = UnZipEx(filename, destination, False, False, "")
    End Function
    Public Function UnZipDestIgnore(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean) As String Implements IHSApplication.UnZipDestIgnore
        UnZipDestIgnore = UnZipEx(filename, destination, IgnoreZipDirs, False, "")
    End Function

    Public Function UnZipEx(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean, ByVal OverWrite As Boolean, ByVal password As String) As String Implements IHSApplication.UnZipEx
        Dim c As New clsZipAction
        c.Filename = filename
        c.Destination = destination
        c.IgnoreZipDirs = IgnoreZipDirs
        c.OverWrite = OverWrite
        c.Password = password
        c.Start_UnZipFile()

        Dim t As Threading.Thread = CType(c.ThreadObject, Threading.Thread)
        Dim start As DateTime = Now()
        While Not t Is Nothing
            If Not t.IsAlive Then
                Exit While
            End If
            If c.Finished Then Exit While ' catch case where thread has finished and reset the flag
            ' Finished was just seen as False, so the state clause normally holds, and the exit
            ' rests on DateDiff counting more than 10 whole minutes.
            If Not (t.ThreadState = Threading.ThreadState.Running Or _
                    t.ThreadState = Threading.ThreadState.WaitSleepJoin Or _
                    c.Finished = False) Or Math.Abs(DateDiff(DateInterval.Minute, start, Now)) > 10 Then
                Exit While
            End If
            ' Keeps the Windows Forms message loop running while the unzip thread works, with a
            ' short sleep between checks.
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        End While
        ' The result is built the same way as in ZipEx: ZipError, or "" when Nothing, or a fixed
        ' message when Finished was never set.
        UnZipEx = c.ZipError
        If UnZipEx Is Nothing Then UnZipEx = ""
        If c.Finished = False AndAlso String.IsNullOrEmpty(UnZipEx.Trim) Then
            UnZipEx = "Error, UnZip done without Finished flag set - outcome unknown."
        End If
    End Function

    Public Function URLAction(ByVal url As String, ByVal action As String, ByVal data As String, ByVal headers As String) As String Implements IHSApplication.URLAction
        Dim hs As New hswebrequest
        ' A new hswebrequest is made for each call, with False passed as the final argument.
        URLAction = hs.URLAction(url, action, data, headers, False)
    End Function

    Public Function ValidateScriptLicense(ByVal LicenseID As String, ByVal ProductID As String) As Integer Implements IHSApplication.ValidateScriptLicense
        Dim bDisplay As Boolean
        bDisplay = True
        ' The script form always asks for the license result to be displayed;
        ' ValidateScriptLicenseDisplay lets the caller choose.
        ValidateScriptLicense = ValidateScriptLicenseReal(LicenseID, ProductID, bDisplay)
    End Function

    Public Function ValidateScriptLicenseDisplay(ByVal LicenseID As String, ByVal ProductID As String, ByVal bDisplay As Boolean) As Integer Implements IHSApplication.ValidateScriptLicenseDisplay
        ValidateScriptLicenseDisplay = ValidateScriptLicenseReal(LicenseID, ProductID, bDisplay)
    End Function

    Public Function Version() As String Implements HomeSeerAPI.IHSApplication.Version, HomeSeer.PluginSdk.IHsController.Version
        ' Both interfaces report the same EXEVersion value.
        Version = EXEVersion
    End Function

    Public Sub WaitEvents() Implements IHSApplication.WaitEvents
        ' Pumps the Windows Forms message queue once, and any error is ignored.
        On Error Resume Next
        Application.DoEvents()
    End Sub


    Public Sub WaitSecs(ByVal secs As Double) Implements IHSApplication.WaitSecs
        wait(secs)
    End Sub

    Public Function WEBCheckUserRights(ByVal rights As Integer) As Boolean Implements IHSApplication.WEBCheckUserRights
        WEBCheckUserRights = CheckUserAccess(rights)
    End Function

    Public Function WEBLoggedInUser() As String Implements IHSApplication.WEBLoggedInUser
        ' Reads the shared gCurrentUserObj, not a per-call user, so the answer reflects whichever
        ' user it currently holds.
        WEBLoggedInUser = gCurrentUserObj.username
    End Function

    Public Property WEBStatsPageViews() As Integer Implements IHSApplication.WEBStatsPageViews
        Get
            WEBStatsPageViews = gPageViews
        End Get
        Set(ByVal Value As Integer)
            ' Callers can overwrite the shared page-view counter, for example to reset it to 0.
            gPageViews = Value
        End Set
    End Property

    Public Function WEBValidateUser(ByVal username As String, ByVal password As String) As Boolean Implements IHSApplication.WEBValidateUser
        WEBValidateUser = False
        ' True only when CheckUser confirms the pair; otherwise the earlier False stands.
        If CheckUser(username, password) Then WEBValidateUser = True

    End Function

    Public Sub WindowsLockSystem() Implements IHSApplication.WindowsLockSystem
        WindowsLockTheComputer()
    End Sub

    Public Sub WindowsLogoffSystem() Implements IHSApplication.WindowsLogoffSystem
        ' Uses the Mentalis WindowsController to log off the current Windows session, with
        ' RestartOptions.LogOff and True as arguments.
        Org.Mentalis.Utilities.WindowsController.ExitWindows(Org.Mentalis.Utilities.RestartOptions.LogOff, True)
    End Sub



End Class
