' Turns events from two modem objects, modem_hspci and modem_hiphone, into ModemEventData records
' that carry the event type and any payload (DTMF digits, a speech result, a log text, caller ID),
' and pushes them onto the shared gSensorThreadCommands queue instead of acting on them inside the
' event handler. The separate On* methods do the work for a given event: most of them return at
' once while gClosingPort is set, log when gDetailedLogging is on, and then call the line-handling
' routines or set the gForceDisconnect and gForceHangup flags. Both modems use the same
' ModemEventType values, so their events share one queue and one set of On* paths.
Imports System.Threading
Imports System.Runtime.InteropServices.Marshal
Imports System.Media.SoundPlayer
Imports System.Security
Imports System.Linq


Partial Public Class hspLine


    ''' <summary>
    ''' When True, most On* handlers return at once, so events that arrive while the port is being
    ''' closed are dropped; the log, hook and caller ID handlers do not check it.
    ''' </summary>
    Private gClosingPort As Boolean
    ''' <summary>
    ''' Set only by the reorder-tone handler, together with gForceDisconnect, when a connected call
    ''' hears reorder.
    ''' </summary>
    Private gForceHangup As Boolean
    ''' <summary>
    ''' Only ever set to True here, by the dial tone, current drop, silence and reorder handlers;
    ''' they leave the actual teardown to whatever reads this flag.
    ''' </summary>
    Private gForceDisconnect As Boolean
    ''' <summary>
    ''' OnHangUp accepts a current drop as real only when this value is above 4; for example 5
    ''' disconnects the call, while 3 is logged as a drop right after answer and ignored.
    ''' </summary>
    Private gLineDropDetected As Integer
    ''' <summary>
    ''' Untyped queue of ModemEventData records; every EV handler enqueues here, and if Enqueue
    ''' throws, the empty Catch drops the event silently.
    ''' </summary>
    Private gSensorThreadCommands As Queue


    ''' <summary>
    ''' EV handlers for both modems follow this pattern: they build a new record and queue it, so no
    ''' line logic runs in the modem's event context.
    ''' </summary>
    Private Sub modem_hspci_EVDialTone() Handles modem_hspci.EVDialTone

        Try

            ' A new record for each event, so records already in the queue never share fields with
            ' later ones.
            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVDialTone)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Dial tone on a connected line ends the call, but only by setting gForceDisconnect; On Error
    ''' Resume Next skips any failure in the logging.
    ''' </summary>
    Private Sub modem_hspci_OnDialTone()
        On Error Resume Next

        If (gClosingPort = True) Then Exit Sub

        If gLineStatus = line_status_values.LINE_CONNECTED Then

            If gDetailedLogging = True Then
                WriteMon("HSPhone", "Dialtone detected, disconnecting", "", 0, "", 0, True)
            End If
            gForceDisconnect = True
        End If

    End Sub

    Private Sub modem_hspci_EVDtmf(ByVal asDTMF As String) Handles modem_hspci.EVDtmf
        'Signaled when DTMF tones are detected
        Try

            ' The digits go into sDTMF so that OnDtmf can receive them later.
            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVDtmf)
            modemEvent.sDTMF = asDTMF
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Logs the digits, then hands them unchanged to modem_hspci_Process_DTMF, which does the DTMF
    ''' handling.
    ''' </summary>
    Private Sub modem_hspci_OnDtmf(ByVal asDTMF As String)

        If (gClosingPort = True) Then Exit Sub

        If (gDetailedLogging = True) Then
            WriteMon("HSPhone", "DTMF: " & asDTMF, "", 0, "", 0, True)
        End If

        modem_hspci_Process_DTMF(asDTMF)

    End Sub

    Private Sub modem_hspci_EVFalseRecognition(ByVal UnRecognized As SpeechLib.ISpeechRecoResult) Handles modem_hspci.EVFalseRecognition

        Try

            ' Only a reference to the speech result is queued; the result object itself is used
            ' when the record is handled.
            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVFalseRecognition)
            modemEvent.Results = (UnRecognized)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Plays the not-recognized prompt from the phonewaves folder under gAppPath; the result object
    ''' passed in is not used.
    ''' </summary>
    Private Sub modem_hspci_OnFalseRecognition(ByVal UnRecognized As SpeechLib.ISpeechRecoResult)

        If (gClosingPort = True) Then Exit Sub

        'Signaled when a speech has not been recognized, so we play the Not recognised voice file
        If gDetailedLogging = True Then
            WriteMon("HSPhone", "Warning: Unrecognized voice command", "", 0, "", 0, True)
        End If
        Speak(gAppPath & "\phonewaves\vrerror.wav")

    End Sub

    Private Sub modem_hspci_EVHangUp() Handles modem_hspci.EVHangUp


        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVHangUp)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Handles a line current drop: a connected call is torn down only when the counter or the INI
    ''' override allows it, and any other case is logged and ignored.
    ''' </summary>
    Private Sub modem_hspci_OnHangUp()
        On Error Resume Next

        If (gClosingPort = True) Then Exit Sub

        Dim current_drop_detected As Boolean

        ' The INI text is converted implicitly to Boolean, so "true" and "false" work; text that
        ' cannot be converted raises an error, which Resume Next skips, and the variable then
        ' stays False.
        current_drop_detected = hsiface.GetINISetting("HSPhone", "allways_detect_current_drop", "false", "HSPhone.ini")

        If gLineStatus = line_status_values.LINE_CONNECTED Then
            ' Or evaluates both sides; either a counter above 4 or the always-detect setting is
            ' enough to disconnect.
            If (gLineDropDetected > 4) Or current_drop_detected = True Then
                If gDetailedLogging = True Then
                    WriteMon("HSPhone", "Line current drop detected, disconnecting, timer: " & Convert.ToString(gLineDropDetected), "", 0, "", 0, True)
                End If

                ' Disconnects the line right away and also raises gForceDisconnect, unlike the
                ' dial tone and reorder paths, which only set flags.
                DisconnectLine(True, False)

                gForceDisconnect = True
            Else
                If gDetailedLogging = True Then
                    WriteMon("HSPhone", "Ignore current drop on line right after answer", "", 0, "", 0, True)
                End If
            End If
        Else
            If gDetailedLogging = True Then
                WriteMon("HSPhone", "Line current drop detected, ignoring since not connected", "", 0, "", 0, True)
            End If


        End If


    End Sub

    Private Sub modem_hspci_EVLog(ByVal ModuleName As String, ByVal EventDescription As String) Handles modem_hspci.EVLog
        Try

            Dim modemEvent As New ModemEventData
            ' Module name and text are queued together so that OnLog can prefix the monitor source
            ' with the module name.
            modemEvent.EventType = (ModemEventType.EVLog)
            modemEvent.LogModuleName = (ModuleName)
            modemEvent.LogEventDescription = (EventDescription)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes to the monitor as "HSPhone " plus the module name, and only when detailed logging is
    ''' on; it does not check gClosingPort.
    ''' </summary>
    Private Sub modem_hspci_OnLog(ByVal ModuleName As String, ByVal EventDescription As String)
        'Modem information log
        If gDetailedLogging = True Then 'Only log this if debug is on
            WriteMon("HSPhone " & ModuleName, EventDescription, "", 0, "", 0, True)
        End If
    End Sub


    Private Sub modem_hspci_EVOffHook() Handles modem_hspci.EVOffHook
        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVOffHook)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs even while the port is closing, because there is no gClosingPort check, and calls
    ''' HandleOffHook for the line-state handling.
    ''' </summary>
    Private Sub modem_hspci_OnOffHook()

        If gDetailedLogging = True Then 'Only log this if debug is on
            WriteMon("HSPhone", "Off Hook", "", 0, "", 0, True)
        End If

        HandleOffHook()

    End Sub

    Private Sub modem_hspci_EVOnHook() Handles modem_hspci.EVOnHook

        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVOnHook)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Like OnOffHook, has no closing check and calls HandleOnHook.
    ''' </summary>
    Private Sub modem_hspci_OnOnHook()

        If gDetailedLogging = True Then 'Only log this if debug is on
            WriteMon("HSPhone", "On Hook", "", 0, "", 0, True)
        End If

        HandleOnHook()

    End Sub

    Private Sub modem_hspci_EVRecognition(ByVal Recognized As SpeechLib.ISpeechRecoResult) Handles modem_hspci.EVRecognition

        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVRecognition)
            modemEvent.Results = (Recognized)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Passes the recognition result on to HandleRecognized, which interprets it.
    ''' </summary>
    Private Sub modem_hspci_OnRecognition(ByVal Recognized As SpeechLib.ISpeechRecoResult)

        If (gClosingPort = True) Then Exit Sub

        HandleRecognized(Recognized)


    End Sub

    Private Sub modem_hspci_EVReorderTone() Handles modem_hspci.EVReorderTone


        If gClosingPort = True Then Exit Sub

    End Sub

    Private Sub modem_hspci_EVRing() Handles modem_hspci.EVRing

        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVRing)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Ring handling is done by DriverOnRing; this method only filters it out during closing.
    ''' </summary>
    Private Sub modem_hspci_OnRing()

        If (gClosingPort = True) Then Exit Sub

        DriverOnRing()


    End Sub

    Private Sub modem_hspci_EVSilence() Handles modem_hspci.EVSilence

        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVSilence)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Silence ends only connected calls that are not internal calls; in any other state the event
    ''' does nothing.
    ''' </summary>
    Private Sub modem_hspci_OnSilence()

        If (gClosingPort = True) Then Exit Sub

        If (gLineStatus = line_status_values.LINE_CONNECTED) AndAlso (gInternalCall = False) Then

            ' The disconnect comes before the log line; gSoftSilenceDetection only chooses which
            ' source, software (value 1) or hardware, the log names.
            DisconnectLine(False, False)

            If (gSoftSilenceDetection = 1) Then
                If (gDetailedLogging = True) Then
                    WriteMon("HSPhone", "Silence detected (via software), hanging up", "", 0, "", 0, True)
                End If
            Else
                If (gDetailedLogging = True) Then
                    WriteMon("HSPhone", "Silence detected (via hardware), hanging up", "", 0, "", 0, True)
                End If
            End If

            gForceDisconnect = True

        End If

    End Sub


#Region "Logging"

    ''' <summary>
    ''' Appends txt to PhoneDebug.log, a relative path that is resolved against the process's
    ''' current directory, using a handle from FreeFile.
    ''' </summary>
    Public Sub WriteLog(ByVal txt As String)

        Dim use_file_name As String = ""
        Dim fn As Integer

        use_file_name = "PhoneDebug.log"

        ' --- Write to the log file ---
        fn = FreeFile()
        Try

            ' OpenShare.Shared lets other handles open the same file while it is open here; if
            ' opening fails, the method returns without writing.
            FileOpen(fn, use_file_name, OpenMode.Append, OpenAccess.Default, OpenShare.Shared)

        Catch ex As Exception

            Exit Sub

        End Try

        Try

            ' Print adds no line terminator, so txt must carry its own line break if entries are
            ' to go on separate lines.
            Print(fn, txt)

        Catch ex As Exception
        End Try

        Try

            ' The close is attempted even when Print failed, so the handle from FreeFile is not
            ' left open.
            FileClose(fn)

        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "Interface events"

    ''' <summary>
    ''' The hiphone handlers queue the same ModemEventType values as the hspci ones, so events from
    ''' both modems reach the same handling.
    ''' </summary>
    Private Sub modem_hiphone_EVFalseRecognition(ByVal UnRecognized As SpeechLib.ISpeechRecoResult) Handles modem_hiphone.EVFalseRecognition

        'Signaled when a speech has not been recognized
        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVFalseRecognition)
            modemEvent.Results = (UnRecognized)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub modem_hiphone_EVLog(ByVal ModuleName As String, ByVal EventDescription As String) Handles modem_hiphone.EVLog

        'Information log
        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVLog)
            modemEvent.LogModuleName = (ModuleName)
            modemEvent.LogEventDescription = (EventDescription)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub modem_hiphone_EVOnCallerID(ByVal Name1 As String, ByVal Number As String) Handles modem_hiphone.EVCid
        'This event is raised by the modem when there is CID information available
        Try

            ' Name and number are queued raw; replacing Nothing and setting the flags happens in
            ' OnCallerID.
            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVCid)
            modemEvent.CallerName1 = (Name1)
            modemEvent.CallerNumber = (Number)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds gCIDInfo from the caller name and number, sets the party-ID flag bits, and then calls
    ''' HandleCallerID; the method does nothing when gIgnoreCallerID is 1.
    ''' </summary>
    Private Sub modem_hiphone_OnCallerID(ByVal Name1 As String, ByVal Number As String)

        If (gIgnoreCallerID = 1) Then Exit Sub

        ' Nothing is turned into an empty string, so the tests against "" below work the same for
        ' a missing value.
        If (Name1 Is Nothing) Then Name1 = ""
        If (Number Is Nothing) Then Number = ""

        Try
            ' The flags are reset first so that bits from an earlier call cannot remain; each part
            ' then ORs its own bit in.
            gCIDInfo.flags = 0
            If Name1 <> "" Then
                ' Every "&" in the name becomes a space before the name is stored and logged; the
                ' name is logged only when it is not empty.
                Name1 = Replace(Name1, "&", " ")
                gCIDInfo.Name = Name1
                WriteMon("Phone Line " & gLineNumber.ToString, "Caller ID Name: " & Name1 & " Number: " & Number, "", 0, "", 0, True)

                gCIDInfo.flags = gCIDInfo.flags Or cid_flags_values.LINECALLPARTYID_NAME

            Else
                gCIDInfo.Name = ""
            End If
        Catch ex As Exception
            WriteMon("Error", "OnCallerID (name) error " & ex.Message, "", 0, "", 0, True)
        End Try

        Try
            ' An empty number leaves the address flags unset and stores an empty string.
            If Number <> "" Then
                gCIDInfo.Number = Number

                gCIDInfo.flags = gCIDInfo.flags Or cid_flags_values.LINECALLPARTYID_ADDRESS
                ' The markers "P" and "O" are still stored as the number; for example "P" with a
                ' name gives NAME Or ADDRESS Or BLOCKED, and "O" with no name gives ADDRESS Or
                ' OUTOFAREA.
                If Number = "P" Then
                    'Private caller
                    gCIDInfo.flags = gCIDInfo.flags Or cid_flags_values.LINECALLPARTYID_BLOCKED
                End If
                If Number = "O" Then
                    'Outside area caller
                    gCIDInfo.flags = gCIDInfo.flags Or cid_flags_values.LINECALLPARTYID_OUTOFAREA
                End If
            Else
                gCIDInfo.Number = ""
            End If
        Catch ex As Exception
            WriteMon("Error", "OnCallerID (number) error " & ex.Message, "", 0, "", 0, True)
        End Try

        ' The address-book fields are cleared before HandleCallerID, so values from a previous
        ' caller are not shown.
        gCIDInfo.adbCompany = ""
        gCIDInfo.adbFirst = ""
        gCIDInfo.adbLast = ""
        ' The availability flag is set before HandleCallerID, and it is set even when both name
        ' and number are empty.
        gCallerIDAvailable = True
        HandleCallerID()

    End Sub

    Private Sub modem_hiphone_EVDtmf(ByVal asDTMF As String) Handles modem_hiphone.EVDtmf
        'Signaled when DTMF tones are detected
        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVDtmf)
            modemEvent.sDTMF = asDTMF
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub modem_hiphone_EVHangUp() Handles modem_hiphone.EVHangUp

        'Signaled when modem receives an "Hanging UP" event from the driver
        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVHangUp)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub
#End Region

    Private Sub modem_hiphone_EVOffHook() Handles modem_hiphone.EVOffHook

        'Signaled when modem receives an "Off Hook" event from the driver
        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVOffHook)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub modem_hiphone_EVOnHook() Handles modem_hiphone.EVOnHook

        'Signaled when modem receives an "On Hook" event from the driver
        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVOnHook)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub modem_hiphone_EVRecognition(ByVal Recognized As SpeechLib.ISpeechRecoResult) Handles modem_hiphone.EVRecognition

        'Signaled when a speech has been recognized
        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVRecognition)
            modemEvent.Results = (Recognized)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub modem_hiphone_EVReorderTone() Handles modem_hiphone.EVReorderTone

        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVReorderTone)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reorder on a connected call marks the line busy and raises both force flags; in any other
    ''' state it calls ForceDisconnect(False) at once, and the log line is written every time,
    ''' whether or not detailed logging is on.
    ''' </summary>
    Private Sub modem_hiphone_OnReorderTone()

        If (gClosingPort = True) Then Exit Sub

        WriteMon("Phone Line " & gLineNumber.ToString, "Reorder Detected, disconnecting call", "", 0, "", 0, True)

        If (gLineStatus = line_status_values.LINE_CONNECTED) Then
            gLineStatus = line_status_values.LINE_BUSY
            gForceHangup = True
            gForceDisconnect = True
        Else
            ForceDisconnect(False)
        End If

    End Sub

    Private Sub modem_hiphone_EVRing() Handles modem_hiphone.EVRing

        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVRing)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub


    Private Sub modem_hiphone_EVSilence() Handles modem_hiphone.EVSilence

        Try

            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVSilence)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try

    End Sub

#Region "Call & Ringer Management"

    Private Sub modem_hiphone_EVMaxLength() Handles modem_hiphone.EVMaxLength

        Try

            ' Queues an EVMaxLength record with no payload, just as the other hook and tone events
            ' do.
            Dim modemEvent As New ModemEventData
            modemEvent.EventType = (ModemEventType.EVMaxLength)
            gSensorThreadCommands.Enqueue(modemEvent)

        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
