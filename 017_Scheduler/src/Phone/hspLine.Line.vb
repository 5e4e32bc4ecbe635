Imports System.Threading

' One phone line at work: its parent (PhoneApp), its device driver, and the line's own thread
' (ThreadProcessQueue) that takes the driver events out of the queues the EV* handlers fill and
' hands them to the On* handlers, and that advances the line's timers and its IVR script.
Partial Public Class hspLine

    ''' <summary>Set by CloseLine: the line thread ends and queued events are dropped.</summary>
    Private mClosing As Boolean
    ''' <summary>Set once the line has its parent and settings (SetParent); the thread waits for it.</summary>
    Private mLineReady As Boolean
    ''' <summary>The stand-in device's control port the line opened its device on (0 = none).</summary>
    Public gControlPort As Integer
    Private mTickWatch As New Diagnostics.Stopwatch
    Private mSecondMs As Integer
    Private mScriptTickMs As Integer = 20
    Private mScriptTickElapsed As Integer

    ''' <summary>
    ''' Creates what the line's fields need before the line thread starts (called from New): the
    ''' event queues, the recognition queues and their thread, the timers and the grammar builder.
    ''' </summary>
    Private Sub InitLineObjects()
        gSensorThreadCommands = Queue.Synchronized(New Queue)
        mLineEventQueue = Queue.Synchronized(New Queue)
        VRRecoQueue_INTERNAL = Queue.Synchronized(New Queue)
        VRCommandQueue_Held = Queue.Synchronized(New Queue)
        VRRecoThreadEvent = New ManualResetEvent(False)
        mGrammarHS = New Text.StringBuilder
        LineMonInt = New clsMonInt
        VoiceRepeaterTimer = New clsMonInt
        RingTimer10Sec = New clsMonInt
        gTimeoutTimerInt = New clsMonInt
        gRunningScript = New ScriptTimer
        gFollowingScript = New ScriptTimer
        gWaitForGreeting = New ScriptTimer
        mCallTimer = New LineTimer
        mHangupTimer = New LineTimer
        CommandTimer = New LineTimer
        ManualRingInitiator = New LineTimer
        Dim vr As New Thread(AddressOf VRThreadRecognition)
        vr.IsBackground = True
        vr.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Recognition Phone Line"
        vr.Start()
    End Sub

    ''' <summary>
    ''' Gives the line its parent. The pieces of this class know the parent under several names;
    ''' all of them are set here, and the line starts processing.
    ''' </summary>
    Friend Sub SetParent(ByVal app As PhoneApp)
        gPhoneApp = app
        gParentPhoneApp = app
        gPhoneLib = app
        parent = app
        theApp = app
        gApp = app
        mParentApp = app
        mPhoneCmd_prev_source = app
        mLineReady = True
    End Sub

#Region "Device"
    ''' <summary>
    ''' Creates the line's driver for its device type and opens the device (the stand-in device
    ''' listens for its line on 127.0.0.1:controlPort, 0 = any free port), then waits for calls.
    ''' The PCI voice card (HSPCI and the two card models Digium1/Digium2) uses hspci, the USB
    ''' phone-line box (HIPHONE) uses hiphone. Returns False when no driver exists for the type.
    ''' </summary>
    Friend Function OpenDevice(ByVal controlPort As Integer) As Boolean
        Try
            Select Case gModemType
                Case hspenum_modemtypes.HSPCI, hspenum_modemtypes.Digium1, hspenum_modemtypes.Digium2
                    modem_hspci = New hspci
                    gdriver = modem_hspci
                    gControlPort = modem_hspci.OpenDevice(controlPort)
                Case hspenum_modemtypes.HIPHONE
                    modem_hiphone = New hiphone
                    gdriver = modem_hiphone
                    gControlPort = modem_hiphone.OpenDevice(controlPort)
                Case Else
                    WriteMon("Error", "Phone line " & gLineName & ": no driver for device type " & gModemType.ToString & " (" & gModemName & ")", "", 0, "", 0, True)
                    Return False
            End Select
            mbModemCreated = True
            mbModemHasBeenInitialized = True
            WriteMon("Phone Line " & gLineNumber.ToString, "Opened " & gModemName & " (" & gModemType.ToString & ") for line " & gLineName & ", control port 127.0.0.1:" & gControlPort.ToString, "", 0, "", 0, True)
            gLineStatus = line_status_values.LINE_IDLE
            OpenLine()
            mbFullyInitialized = True
            Return True
        Catch ex As Exception
            WriteMon("Error", "Opening the device of phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>Ends the call (without waiting for another), stops the line thread and closes the device.</summary>
    Friend Sub CloseLine()
        Try
            If gdriver IsNot Nothing Then ForceDisconnect(True)
        Catch ex As Exception
        End Try
        gClosingPort = True
        mClosing = True
        Try
            If gdriver IsNot Nothing Then gdriver.CloseDevice()
        Catch ex As Exception
            WriteMon("Error", "Closing the device of phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
        End Try
        VRRecoThreadEvent.Set()
    End Sub
#End Region

#Region "Events the drivers raise that had no handler"
    ''' <summary>Caller id from the PCI card: queued like the USB box's (modem_hiphone_EVOnCallerID).</summary>
    Private Sub modem_hspci_EVCid(ByVal Name1 As String, ByVal Number As String) Handles modem_hspci.EVCid
        Try
            Dim modemEvent As New ModemEventData
            modemEvent.EventType = ModemEventType.EVCid
            modemEvent.CallerName1 = Name1
            modemEvent.CallerNumber = Number
            gSensorThreadCommands.Enqueue(modemEvent)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub modem_hiphone_EVDialTone() Handles modem_hiphone.EVDialTone
        Try
            Dim modemEvent As New ModemEventData
            modemEvent.EventType = ModemEventType.EVDialTone
            gSensorThreadCommands.Enqueue(modemEvent)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Line thread"
    ''' <summary>
    ''' The line's thread (started in New): hands each queued driver event to its On handler, in
    ''' the order the device raised them, and every 10 ms advances the line's timers and script.
    ''' </summary>
    Private Sub ThreadProcessQueue()
        Try
            Thread.CurrentThread.IsBackground = True
        Catch ex As Exception
        End Try
        mTickWatch.Start()
        Do Until mClosing
            Try
                If mLineReady Then
                    ProcessQueuedEvents()
                    Dim ms As Integer = CInt(mTickWatch.ElapsedMilliseconds)
                    mTickWatch.Restart()
                    LineTick(ms)
                End If
            Catch ex As ThreadAbortException
                Exit Do
            Catch ex As Exception
                WriteMon("Error", "Phone line " & gLineName & " processing: " & ex.Message, "", 0, "", 0, True)
            End Try
            Thread.Sleep(10)
        Loop
    End Sub

    Private Sub ProcessQueuedEvents()
        Do While gSensorThreadCommands.Count > 0 AndAlso Not mClosing
            Dim ev As ModemEventData = TryCast(gSensorThreadCommands.Dequeue(), ModemEventData)
            If ev Is Nothing Then Continue Do
            Try
                Select Case ev.EventType
                    Case ModemEventType.EVRing : modem_hspci_OnRing()
                    Case ModemEventType.EVCid : modem_hiphone_OnCallerID(ev.CallerName1, ev.CallerNumber)
                    Case ModemEventType.EVDtmf : modem_hspci_OnDtmf(ev.sDTMF)
                    Case ModemEventType.EVHangUp : modem_hspci_OnHangUp()
                    Case ModemEventType.EVOffHook : modem_hspci_OnOffHook()
                    Case ModemEventType.EVOnHook : modem_hspci_OnOnHook()
                    Case ModemEventType.EVSilence : modem_hspci_OnSilence()
                    Case ModemEventType.EVRecognition : modem_hspci_OnRecognition(ev.Results)
                    Case ModemEventType.EVFalseRecognition : modem_hspci_OnFalseRecognition(ev.Results)
                    Case ModemEventType.EVDialTone : modem_hspci_OnDialTone()
                    Case ModemEventType.EVReorderTone : modem_hiphone_OnReorderTone()
                    Case ModemEventType.EVLog : modem_hspci_OnLog(ev.LogModuleName, ev.LogEventDescription)
                    Case ModemEventType.EVMaxLength : OnMaxLengthReached()
                End Select
            Catch ex As Exception
                WriteMon("Error", "Phone line " & gLineName & " handling " & ev.EventType.ToString & ": " & ex.Message, "", 0, "", 0, True)
            End Try
        Loop
        ' The PCI card's maximum-length event comes through the second queue (modem_hspci_EVMaxLength).
        Do While mLineEventQueue.Count > 0 AndAlso Not mClosing
            Dim lev As LineEventData = CType(mLineEventQueue.Dequeue(), LineEventData)
            If lev.ev_type = line_event_type.EV_MAX_LENGTH Then OnMaxLengthReached()
        Loop
    End Sub

    ''' <summary>
    ''' Advances the line's timers by ms: the ring-stop timer (a call that stops ringing before it
    ''' is answered), the ring suppression delay and the manual ringer, the one-second counters of a
    ''' connected call, the pending disconnects, and the IVR script.
    ''' </summary>
    Private Sub LineTick(ByVal ms As Integer)
        If gRingTimer.Enabled Then
            gRingTimer.InRingTick += ms
            If gRingTimer.InRingTick >= gRingTimer.TimeInTicks Then
                gRingTimer.Enabled = False
                PhoneLine_RingStop()
                If gLineStatus = line_status_values.LINE_RINGING Then
                    WriteMon("Phone Line " & gLineNumber.ToString, "Ringing stopped, the call was not answered", "", 0, "", 0, True)
                    ForceDisconnect(False)
                End If
            End If
        End If

        If RingSuppressionDelay.Running Then
            RingSuppressionDelay.Count -= Math.Max(1, ms \ 10)
            If RingSuppressionDelay.Count <= 0 Then
                RingSuppressionDelay.Running = False
                gRingSuppressed = True
                gRingSupressionInProgress = False
                If gMuteRings = 1 Then gdriver.StopMuteRings(True)
            End If
        End If

        If ManualRingInitiator.Expired Then
            ManualRingInitiator.Stop()
            bRingStarted = True
            gdriver.RingOn()
        End If

        mSecondMs += ms
        If mSecondMs >= 1000 Then
            mSecondMs -= 1000
            If gLineStatus = line_status_values.LINE_CONNECTED Then
                gLineDropDetected += 1
            Else
                gLineDropDetected = 0
            End If
        End If

        If mHangUpAfterMaxLength Then
            ' the caller was told the message was too long: the call ends
            mHangUpAfterMaxLength = False
            DisconnectLine(False, False)
        End If

        If gForceDisconnect Or gForceHangup Then
            gForceDisconnect = False
            gForceHangup = False
            If gLineStatus = line_status_values.LINE_CONNECTED OrElse gLineStatus = line_status_values.LINE_BUSY Then
                DisconnectLine(False, False)
            End If
        End If

        If gRunningScript.Enabled AndAlso gFollowingScript.Enabled Then
            mScriptTickElapsed += ms
            If mScriptTickElapsed >= mScriptTickMs Then
                mScriptTickElapsed = 0
                RunScript()
            End If
        End If
    End Sub

    ''' <summary>Sets the period (ms) of the line's script timer and restarts its count.</summary>
    Private Sub StartTimer(ByVal ms As Integer)
        mScriptTickMs = Math.Max(1, ms)
        mScriptTickElapsed = 0
    End Sub
#End Region

End Class
