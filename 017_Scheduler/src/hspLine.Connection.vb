' Handles the life of a call on one phone line: answering, choosing and starting an IVR script,
' voice recognition on and off, wave playback, post-processing of recorded messages, and caller
' lookup in the address book. OnConnected picks the external or internal script from the call type
' and answer settings. EnableEx_Script and EnableIn_Script then load the script file into
' gScriptLines and arm the script timers. ForceDisconnect stops audio and recognition, hangs up,
' clears all per-call state and raises the call-end event. Unless it is shutting down, it then
' calls OpenLine, which uses WaitForCall to re-arm the driver for the next call. gLineStatus and
' gResetting together keep a connect or reset from running twice.
Imports System.Text
Imports System.Web
Imports System.Data.SqlClient
Imports System.IO
Imports HomeSeerAPI
Imports System.Web.Script.Serialization


Partial Public Class hspLine

    ''' <summary>
    ''' Set to Command by StartListening and to Unknown_or_Off by DisableListen.
    ''' </summary>
    Private gVoiceMode As VR_Mode_for_Dequeue

    Private gVoiceEnabled As Boolean
    ''' <summary>
    ''' Once true, StartListening skips reloading the grammar file; nothing in this file sets it
    ''' back to false.
    ''' </summary>
    Private gGrammarLoadedLast As Boolean
    ''' <summary>
    ''' Re-entry guard for ForceDisconnect, released in its Finally block.
    ''' </summary>
    Private gResetting As Boolean
    Private theApp As PhoneApp
    Private gCallbackDone As Boolean
    ''' <summary>
    ''' When set, OnConnected returns before starting any script and NoScriptOrRecording reports
    ''' true; ForceDisconnect clears it.
    ''' </summary>
    Private gBusyCall As Boolean
    Private gWaitForSilence As Boolean
    Private gRecordUntilSilence As Boolean
    Private gIVRTimeoutCount As Integer
    Private gCIDName As String
    Private gCIDHasBeenHandled As Boolean
    Private gCallEndProcessing As Boolean
    Private gLastResponse As String
    Private gLastEvent As Integer
    Private gAddrBkPerson As clsContact
    Private gAddrBkMatch As clsContact
    Private gCurrUser As clsMailbox
    Private gWaitingForCall As Boolean
    Private gUseScriptLine As Integer
    ''' <summary>
    ''' Lines of the current IVR file after tabs are removed; gUseScriptLine is reset to 0 each time
    ''' a script starts.
    ''' </summary>
    Private gScriptLines As String()
    Private gPE As String
    Private gIsPlayingBack As Boolean
    Private gCIDGot As Integer
    ''' <summary>
    ''' Its Enabled flag is what NoScriptOrRecording tests; ClearTimers turns it and
    ''' gWaitForGreeting off.
    ''' </summary>
    Private gRunningScript As ScriptTimer
    Private gFollowingScript As ScriptTimer
    Private gWaitForGreeting As ScriptTimer

    Private gTimer As Integer
    Private gLastDigitReceived As Integer
    ''' <summary>
    ''' Records whether recognition was turned on, so DisableListen only calls the driver when there
    ''' is something to turn off.
    ''' </summary>
    Private gListening As Boolean
    Private gModemCID As String

    ''' <summary>
    ''' The status check turns a second connect notice during a live call into a no-op. Internal
    ''' calls raise the internal-connection event and use the external script only when
    ''' gAnswerInternalAsExternal is 1. External calls raise the external event and use the internal
    ''' script only when the answer mode is ANSWER_MODE_INTERNAL and the simulator is off.
    ''' </summary>
    Public Sub OnConnected(ByVal internal_call As Boolean)
        On Error GoTo local_err

        If gLineStatus = line_status_values.LINE_CONNECTED Then
            ' we are already connected, abort
            WriteMon("Phone Line " & gLineNumber.ToString, "Aborting connection due to line already connected", "", 0, "", 0, True)
            Exit Sub
        End If

        gInternalCall = internal_call

        gLineStatus = line_status_values.LINE_CONNECTED
        If gDetailedLogging Then WriteMon("Phone Line " & gLineNumber.ToString, "Connected: " & gLineName, "", 0, "", 0, True)

        ' The greeting wait is stopped and leftover rings and input are cleared, so they don't
        ' carry into the newly answered call.
        gWaitForGreeting.Enabled = False

        gInRings = 0
        ClearAllInput()

        ' For a busy call the line is marked connected, but no event is raised and no script
        ' starts.
        If gBusyCall Then Exit Sub

        If internal_call Then

            theApp.PhoneEvent(gLineNumber, event_values.EV_ON_CONNECTION_INTERNAL, "")

            If gAnswerInternalAsExternal = 1 Then
                ' answer as an external call, so play the external greeting
                EnableEx_Script()
            Else
                EnableIn_Script()
            End If

        Else
            ' s/b external call

            theApp.PhoneEvent(gLineNumber, event_values.EV_ON_CONNECTION_EXTERNAL, "")

            ' An active call simulator takes precedence over the configured answer mode.
            If gSimCallActive Then
                ' answer regardless
                WriteMon("Phone Line " & gLineNumber.ToString, "Call Simulator active, answering as external call.", "", 0, "", 0, True)
                EnableEx_Script()

            ElseIf gAnswerModeExternal = answer_mode_values.ANSWER_MODE_INTERNAL Then
                ' take a message, s/b forwarded
                EnableIn_Script()
            Else
                ' answer the call
                EnableEx_Script()
            End If

        End If

        Exit Sub
' Any runtime error resets the line through ForceDisconnect(False), which also reopens it for the
' next call.
local_err:
        WriteMon("Error", "Program Error. (Disconnecting) In OnConnected: Line:" & gLineName & " " & Err.Description, "", 0, "", 0, True)
        ForceDisconnect(False)
    End Sub

    ''' <summary>
    ''' shutdown True leaves the line closed instead of calling OpenLine; blog False only suppresses
    ''' the "Resetting line" log entry. A nested call made while a reset is already running returns
    ''' at once.
    ''' </summary>
    Public Sub ForceDisconnect(Optional ByVal shutdown As Boolean = False, Optional ByVal blog As Boolean = True)

        If gResetting Then
            WriteMon("HSPhone", "Ignoring line reset as we are already resetting", "", 0, "", 0, True)
            Return
        End If

        Try

            gLineStatus = line_status_values.LINE_RESETTING

            gAnyMessageHasBeenLeft = False
            gResetting = True

            ' reset everything on this line
            gFollowingScript.Enabled = False
            gWaitForSilence = False
            gRecordUntilSilence = False

            ' make sure we are resetting SimCall active
            If gSimCallActive Then gHandsetOffHook = True

            If gDetailedLogging And blog Then WriteMon("HSPhone", "Resetting line: " & gLineName, "", 0, "", 0, True)

            ' Audio output and recognition are stopped before the script is reset and the line is
            ' hung up.
            StopSpeaking()
            StopListening()

            ResetScript(False, False)

            ' if we are dialing, don't close as this will handle the return status
            If gLineStatus <> line_status_values.LINE_DIALING Then
                If gDetailedLogging Then WriteMon("HSPhone", "Calling hangup for line: " & gLineName, "", 0, "", 0, True)
                gHandsetOffHook = False
                Call gdriver.hangup
            End If

            gIVRTimeoutCount = 0

            ClearDigits()
            ClearAllInput()
            ClearTimers()

            ' Caller ID, contact and mailbox state is cleared so the next call starts with nothing
            ' left over from this one.
            gModemCID = ""
            gCIDName = ""
            gPE = ""
            gCIDHasBeenHandled = False
            gCIDInfo.handled = False
            gCIDInfo.got_event = 0
            gCIDInfo.flags = 0
            gCIDInfo.Name = ""
            gCIDInfo.Number = ""
            gCallEndProcessing = False
            gBusyCall = False
            gInRings = 0
            gLastResponse = ""
            gLastEvent = 0

            gAddrBkPerson = Nothing
            gCurrUser = Nothing
            gAddrBkMatch = Nothing

            gCIDGot = 0

            ' The call-end event fires after per-call state is cleared and before the line is
            ' reopened.
            theApp.PhoneEvent(gLineNumber, event_values.EV_ON_CALL_END, "")

            ' OpenLine re-arms the driver to wait for the next call; on shutdown this step is
            ' skipped.
            If (shutdown = False) Then
                OpenLine()
            End If

            If gDetailedLogging Then WriteMon("HSPhone", "Finished Resetting line: " & gLineName, "", 0, "", 0, True)

            gCallbackDone = True

            gLineStatus = line_status_values.LINE_IDLE
            StartTimer(100)

        Catch ex As Exception
            WriteMon("Error", "Resetting line: " & gLineName & " - error is " & ex.Message, "", 0, "", 0, True)

        Finally
            ' The Finally block runs whatever happened, so a failed reset still leaves the line
            ' IDLE and does not block later resets.
            gResetting = False
            gCallbackDone = True
            gLineStatus = line_status_values.LINE_IDLE
        End Try

    End Sub

    ''' <summary>
    ''' Empties the DTMF buffer and count; called on reset and at each script start, so digits from
    ''' an earlier call or script are never read.
    ''' </summary>
    Private Sub ClearDigits()
        DTMFBuffer = ""
        DTMFCount = 0
    End Sub

    ''' <summary>
    ''' False only when the call is not busy and the script timer is not running.
    ''' </summary>
    Private Function NoScriptOrRecording() As Boolean
        If gBusyCall Then
            Return True
        End If

        If gRunningScript.Enabled Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Runs two stages through external tools in gExePath: an optional sox volume boost into a temp
    ''' file, which is then copied over the original, and an optional lame MP3 conversion written
    ''' beside the wave file. A missing input file does nothing. An exception in the boost stage
    ''' exits before the MP3 stage, but MP3 failures are only logged.
    ''' </summary>
    Public Sub ConvertMessage(ByVal fname As String)
        Dim temp_fname As String = "", fname_mp3 As String = ""

        If Dir(fname) = "" Then Exit Sub

        Try

            If gEnableVolumeBoost > 0 AndAlso Dir(fname) <> "" Then

                temp_fname = PhoneApp.gExePath & "\temp\voltemp.wav"

                ' Deleting any stale temp file makes the existence check before FileCopy reflect
                ' only this run's output.
                If Dir(temp_fname) <> "" Then Kill(temp_fname)

                ' sox -v scales amplitude by gRaiseVolume; every path is quoted so spaces in
                ' folder names survive the command line.
                Dim cmd As String = PhoneApp.gExePath & "\sox.exe -v " & gRaiseVolume.ToString & " """ & fname & """ """ & PhoneApp.gExePath & "\temp\voltemp.wav" & """"
                ' Err is cleared first, so Err.Number afterwards reflects only this Shell call;
                ' Shell waits for the tool to exit, for at most 60000 ms.
                Err.Clear()
                Shell(cmd, vbHide, True, 60000)

                If Err.Number = 0 Then
                    ' if volume level booster worked and the file exists, replace the original with the volume boosted copy
                    If Dir(temp_fname) <> "" Then FileCopy(temp_fname, fname)
                Else
                    WriteMon("Error", "Error raising volume level of file, missing sox.exe file", "", 0, "", 0, True)
                End If
            End If

        Catch ex As Exception
            WriteMon("Error", "Raising volume of phone message, missing sox.exe file?: " & ex.Message, "", 0, "", 0, True)
            Exit Sub
        End Try

        ' all done boosting the volume, let's convert to MP3 if desired
        Try
            If gRecordMP3 = 1 Then
                ' For example, C:\msgs\m1.wav becomes C:\msgs\m1.mp3, and lame -b 16 encodes it at
                ' 16 kbps.
                fname_mp3 = Replace(fname, ".wav", ".mp3")
                Dim cmd As String = PhoneApp.gExePath & "\lame.exe -b 16 """ & fname & """ """ & fname_mp3 & """"
                Err.Clear()
                Shell(cmd, vbHide, True, 60000)

                If Err.Number <> 0 Then WriteMon("Error", "Error converting to MP3 file, possible install issue", "", 0, "", 0, True)

            End If

        Catch ex As Exception
            WriteMon("Error", "Converting phone message to MP3 file: " & ex.Message, "", 0, "", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' The ready tone plays only in half duplex, when Quiet is false and gPlayVRTone is 1. The
    ''' flags are set afterwards so DisableListen knows to turn recognition off.
    ''' </summary>
    Public Sub EnableRecognition(Optional Quiet As Boolean = False)

        ' first play the ready tone 
        If gFullDuplex <> 1 AndAlso Not Quiet AndAlso gPlayVRTone = 1 Then PlayWav(PhoneApp.gExePath & "\phonewaves\ready.wav")

        If gDetailedLogging Then WriteMon("HSPhone", "Start Listening", "", 0, "", 0, True)
        gdriver.EnableRecognition()

        ' ok, listen as possible
        gListening = True

        ' also flag that we want to look for voice as well
        gVoiceEnabled = True
    End Sub

    Public Sub StartListening(Optional Quiet As Boolean = False)

        ' make sure the grammar is loaded and active
        Try

            If gGrammarLoadedLast <> True Then

                Dim grammar_name As String = "Grammar_Phone_" & gLineNumber.ToString & ".xml"
                gdriver.LoadGrammarFromFile(PhoneApp.gExePath & "\Grammar\" & grammar_name)
                gGrammarLoadedLast = True
            End If

            gVoiceMode = VR_Mode_for_Dequeue.Command
            gdriver.EnableRecognitionRule(99999)
            EnableRecognition(Quiet)

        Catch ex As Exception
            WriteMon("Error", "In StartListening: " & ex.Message, "", 0, "", 0, True)

        End Try

        ' The flags are set even when the Try block failed, so a later DisableListen still calls
        ' DisableRecognition.
        gListening = True
        gVoiceEnabled = True

    End Sub

    ''' <summary>
    ''' The mode is always set to off first. A HIPHONE modem in full duplex keeps recognizing and
    ''' leaves gListening true. Errors are ignored through On Error Resume Next.
    ''' </summary>
    Public Sub DisableListen()

        On Error Resume Next

        gVoiceMode = VR_Mode_for_Dequeue.Unknown_or_Off

        If gModemType = hspenum_modemtypes.HIPHONE And gFullDuplex = 1 Then
            ' we can not turn off recognition when full duplex is enabled
            Exit Sub
        End If

        If gListening = False Then
            ' we are not listening, so do nothing
            Exit Sub
        End If

        If gDetailedLogging Then WriteMon("HSPhone", "Stop Listening", "", 0, "", 0, True)

        gdriver.DisableRecognition()
        gListening = False

    End Sub

    ''' <summary>
    ''' Stops any wave already playing before starting the new one. The driver returns an empty
    ''' string on success and error text otherwise. False comes back for a missing file, a driver
    ''' error or an exception.
    ''' </summary>
    Public Function PlayWav(ByVal FileName As String) As Boolean
        Dim res As String = ""

        If Dir(FileName) = "" Then
            WriteMon("Error", "Wave file missing: " & FileName, "", 0, "", 0, True)
            Return False
        End If

        Try

            gdriver.StopPlayWave()
            WriteMon("Phone Line " & gLineNumber.ToString, "Playing wave file over the phone: " & FileName, "", 0, "", 0, True)

            res = gdriver.PlayWavefile(FileName, gIsPlayingBack)
            If res <> "" Then
                WriteMon("Error", "Unable to play wave file: " & FileName & " " & res, "", 0, "", 0, True)
                Return False
            End If
        Catch ex As Exception
            WriteMon("Error", "In PlayWav: " & ex.Message, "", 0, "", 0, True)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' gWaitingForCall is true while the driver is being armed. The INTERNAL, ENABLED and TEST
    ''' modes fall through to WaitForCall; DISABLED returns without waiting only when internal
    ''' answering is also off.
    ''' </summary>
    Public Function OpenLine() As Integer

        Dim res As Integer = 0

        Try

            If gDetailedLogging Then WriteMon("HSPhone", "Enter OpenLine, line: " & gLineName, "", 0, "", 0, True)

            gWaitingForCall = True

            Select Case gAnswerModeExternal

                Case answer_mode_values.ANSWER_MODE_INTERNAL, answer_mode_values.ANSWER_MODE_ENABLED, answer_mode_values.ANSWER_MODE_TEST

                Case answer_mode_values.ANSWER_MODE_DISABLED
                    If gAnswerInternalEnabled <> 1 Then
                        ' if both off, leave
                        gWaitingForCall = False
                        Exit Function
                    End If

            End Select

            ' wait for call and answer
            WaitForCall()
            gWaitingForCall = False

        Catch ex As Exception
            WriteMon("Error", "HSPhone error on OpenLine for line " & gLineName & ", " & ex.Message, "", 0, "", 0, True)
        End Try

        Return res

    End Function

    ''' <summary>
    ''' STANDARD modems just wait for a call. HIPHONE sets line power and ring muting (muted if
    ''' either setting is 1), waits plus pauses 2 s only when the handset is on hook, and then
    ''' applies gSilenceLen. HIFAX does nothing here. Returns True unless an exception is caught.
    ''' </summary>
    Public Function WaitForCall() As Boolean
        Dim res As Boolean = False

        Try

            If gDetailedLogging Then WriteMon("HSPhone", "Enter WaitForCall, modem: " & gModemType.ToString, "", 0, "", 0, True)

            Select Case gModemType

                Case hspenum_modemtypes.STANDARD
                    Call gdriver.WaitForCall()

                Case hspenum_modemtypes.HIPHONE

                    ' turn off power if requested (power stays on if another phone line using this usb device has it on already)
                    Call gdriver.SetLinePower(gPowerExternal)

                    If gMuteAllRings = 1 Or gMuteRings = 1 Then
                        gdriver.MuteRings = True
                    Else
                        gdriver.MuteRings = False
                    End If

                    If gHandsetOffHook = False Then
                        ' if another line is off hook, stay that way
                        Call gdriver.WaitForCall()
                        WaitMS(2000)
                    End If

                    Call gdriver.SetSilenceTimeout(gSilenceLen)


                Case hspenum_modemtypes.HIFAX

            End Select

            ' Applies to every modem type, after the per-type setup.
            If gSoftSilenceDetection = 1 Then gdriver.EnableSoftSilenceDetection(0)

            Return True

        Catch ex As Exception
            WriteMon("Error", "Error in WaitForCall for line " & gLineName & ", " & ex.Message, "", 0, "", 0, True)
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Plain pass-through to gFakeCIDEnable; FakeCIDName and FakeCIDNumber below work the same way.
    ''' </summary>
    Public Property FakeCIDEnable As Boolean
        Get
            Return gFakeCIDEnable
        End Get
        Set(value As Boolean)
            gFakeCIDEnable = value
        End Set
    End Property

    Public Property FakeCIDName As String
        Get
            Return gFakeCIDName
        End Get
        Set(value As String)
            gFakeCIDName = value
        End Set
    End Property

    Public Property FakeCIDNumber As String
        Get
            Return gFakeCIDNumber
        End Get
        Set(value As String)
            gFakeCIDNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Stops the greeting wait and the running-script flag; the follow timer is disabled separately
    ''' by ForceDisconnect.
    ''' </summary>
    Friend Sub ClearTimers()
        gWaitForGreeting.Enabled = False
        gRunningScript.Enabled = False
    End Sub

    ''' <summary>
    ''' Loads gAnswerScript, resets the script position, digits and timeouts, starts the follow
    ''' timer at 20 and then runs the first step immediately through RunScript. EnableIn_Script uses
    ''' interval 1 and leaves the first step to the timer.
    ''' </summary>
    Private Sub EnableEx_Script()

        Dim fname As String = ""

        On Error Resume Next
        fname = PhoneApp.gExePath & "\ivr\" & gAnswerScript

        ' does main external script
        ReadScript(fname)
        gUseScriptLine = 0
        ClearDigits()
        gTimer = 0
        gTimeoutTimer = 0
        gLastDigitReceived = -3200
        gRunningScript.Enabled = True
        gFollowingScript.Interval = 20
        StartTimer(20)
        gFollowingScript.Enabled = True
        RunScript()
    End Sub

    Private Sub EnableIn_Script()
        Dim fname As String

        On Error Resume Next
        fname = PhoneApp.gExePath & "\ivr\" & gInternalScript

        ' does main internal script
        ReadScript(fname)
        gUseScriptLine = 0
        ClearDigits()
        gTimer = 0
        gTimeoutTimer = 0
        gLastDigitReceived = -3200
        gRunningScript.Enabled = True
        gFollowingScript.Interval = 1
        StartTimer(1)
        gFollowingScript.Enabled = True
    End Sub

    ''' <summary>
    ''' Read with the system default encoding through PhoneUtil.OsPath; a read error is logged and
    ''' leaves gScriptLines untouched.
    ''' </summary>
    Private Sub ReadScript(fname As String)
        Dim i As Integer
        Dim scriptcode As String = ""

        Try
            scriptcode = My.Computer.FileSystem.ReadAllText(PhoneUtil.OsPath(fname), System.Text.Encoding.Default)
        Catch ex As Exception
            WriteMon("HSPhone", "Error reading IVR file " & fname & " :" & ex.Message, "", 0, "", 0, True)
            Exit Sub
        End Try

        ' remove tabs if any
        scriptcode = Replace(scriptcode, vbTab, "")

        ' split action script into lines
        gScriptLines = Split(scriptcode, vbNewLine)

        ' UBound is one less than the element count: "a", "b" and "c" on three CRLF-separated
        ' lines give 3 elements and log "Read 2".
        i = UBound(gScriptLines)
        WriteMon("Phone Line " & gLineNumber.ToString, "Read " & i.ToString & " lines from IVR file " & fname, "", 0, "", 0, True)

    End Sub

    ''' <summary>
    ''' The number is cleaned first. Pass 1 checks contacts without wildcards and pass 2 those with
    ''' them, so exact entries win over pattern entries. Within a contact, home, home 2, cell, cell
    ''' 2, business, business 2, home fax and work fax are tried in that order. The first hit
    ''' returns the formatted name, the field label and the stored number, such as "... Cell Phone
    ''' (nnn)"; no hit returns "".
    ''' </summary>
    Public Function FindAddressMatch(ByVal Number As String) As String
        Dim clean_num As String = ""
        clean_num = CleanNum(Number, False, False)
        Dim contact As clsContact

        ' first look at entries without wild cards, then at entries with wild cards
        For pass As Integer = 1 To 2
            For Each contact In PhoneApp.AddressBook
                If pass = 1 AndAlso HasWildCard(contact) Then Continue For
                If pass = 2 AndAlso Not HasWildCard(contact) Then Continue For

                If ComparePhoneNumber(clean_num, contact.home_phone) Then
                    Return FormatContactName(contact.First, contact.Last, contact.company_name, False) & "Home Phone (" & contact.home_phone & ")"
                End If
                If ComparePhoneNumber(clean_num, contact.home_phone_2) Then
                    Return FormatContactName(contact.First, contact.Last, contact.company_name, False) & "Home Phone 2 (" & contact.home_phone_2 & ")"
                End If
                If ComparePhoneNumber(clean_num, contact.cell_phone) Then
                    Return FormatContactName(contact.First, contact.Last, contact.company_name, False) & "Cell Phone (" & contact.cell_phone & ")"
                End If
                If ComparePhoneNumber(clean_num, contact.cell_phone_2) Then
                    Return FormatContactName(contact.First, contact.Last, contact.company_name, False) & "Cell Phone 2 (" & contact.cell_phone_2 & ")"
                End If
                If ComparePhoneNumber(clean_num, contact.business_phone) Then
                    Return FormatContactName(contact.First, contact.Last, contact.company_name, False) & "Business Phone (" & contact.business_phone & ")"
                End If
                If ComparePhoneNumber(clean_num, contact.business_phone_2) Then
                    Return FormatContactName(contact.First, contact.Last, contact.company_name, False) & "Business Phone 2 (" & contact.business_phone_2 & ")"
                End If
                If ComparePhoneNumber(clean_num, contact.fax_home) Then
                    Return FormatContactName(contact.First, contact.Last, contact.company_name, False) & "Home Fax (" & contact.fax_home & ")"
                End If
                If ComparePhoneNumber(clean_num, contact.fax_work) Then
                    Return FormatContactName(contact.First, contact.Last, contact.company_name, False) & "Work Fax (" & contact.fax_work & ")"
                End If
            Next
        Next

        Return ""
    End Function

End Class
