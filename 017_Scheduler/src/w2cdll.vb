' Runs a telephony device and an audio record/play component on one dedicated worker thread. Each
' public request fills in a CmdQItem and hands it to QueueAndWait. QueueAndWait puts the item on a
' synchronized queue, signals the worker and pumps messages until the queue drains or ten seconds
' pass. CommandThreadProc peeks each item, acts on the first field it finds set, then dequeues it.
' Init must be called first: it starts the thread and queues an Init item, and its result sets
' IsInitialized, which every other queuing method checks. Device events are passed back out
' through W2cEvent.
Imports System.Threading

Class w2cdll

	Const SC_CMD_SYNC = &HFFFF
	Const SC_CMD_DIAL_COMMAND = &H8C

    Dim IsInitialized As Boolean
    ''' <summary>
    ''' Created on the worker thread inside InitHiPhone, so it belongs to that STA thread.
    ''' </summary>
    Dim WithEvents hsrec As hsrecord2.hsrecordplay
    Dim WithEvents theHiPhone As CHiPhoneObject

    Public CommandThread As System.Threading.Thread
	Public CommandThread_TID As Integer

	Public WaveInID As Integer
	Public WaveOutID As Integer

	''' <summary>
	''' Written by the worker when it handles an is_playing item, and read by IsPlayingWaveFile once
	''' its wait ends.
	''' </summary>
	Dim IsPlayingWave As Boolean

	''' <summary>
	''' Wakes the worker when an item is queued. The worker also wakes every 500 ms, so a missed
	''' signal delays an item by at most half a second.
	''' </summary>
	Dim AREV_CMD_READY As New System.Threading.AutoResetEvent(False)
	Dim Recording As Boolean

	''' <summary>
	''' Set by the worker from InitHiPhone and read by Init after QueueAndWait returns. The codes
	''' are 0 for success, -5 or -6 for failure.
	''' </summary>
	Dim InitResult As Integer

	''' <summary>
	''' One request. The worker tests the fields in a fixed order (Init, gen_cid,
	''' gen_call_waiting_led, stop_playing, dial_num, is_playing, wave_file, record_file,
	''' stop_record, command, shutdown) and acts only on the first one that is set. For example, an
	''' item whose command is 0 and has no other field set matches nothing and is simply dequeued.
	''' </summary>
	Private Class CmdQItem
		Public command As Integer
		Public data As Integer
		Public dial_num As String = ""
		Public wave_file As String = ""
		Public stop_playing As Boolean
		Public record_file As String = ""
		Public max_record_time As Integer
		Public stop_record As Boolean
        Public is_playing As Boolean
        Public dialnum As String = ""
        Public shutdown As Boolean
		Public Init As Boolean
		Public gen_cid As Boolean
		Public gen_cid_name As String
		Public gen_cid_number As String
		Public gen_call_waiting_led As Boolean
		Public gen_call_waiting_led_on As Boolean

	End Class

	''' <summary>
	''' Nothing until Init wraps Cmdq_real, so the worker and the callers share one thread-safe view
	''' of the queue.
	''' </summary>
	Private Cmdq As Queue
	Private Cmdq_real As New Queue


    ''' <summary>
    ''' The worker handles the shutdown item by clearing the queue and returning. That empties the
    ''' queue, so QueueAndWait stops waiting before the Abort call.
    ''' </summary>
    Public Sub ShutDown()
		Dim a_cmd_item As CmdQItem
		If IsInitialized = False Then Exit Sub

        a_cmd_item = New CmdQItem()
		a_cmd_item.shutdown = True
		QueueAndWait(a_cmd_item)
        CommandThread.Abort()

	End Sub

	''' <summary>
	''' Returns 0 whether or not the request ran, because Exit Function before initialization also
	''' yields 0.
	''' </summary>
	Public Function SetCallWaitingLed(ByVal level As Boolean) As Integer
		Dim a_cmd_item As CmdQItem
        a_cmd_item = New CmdQItem()
		If IsInitialized = False Then Exit Function
		a_cmd_item.gen_call_waiting_led = True
		a_cmd_item.gen_call_waiting_led_on = level
		QueueAndWait(a_cmd_item)
		Return 0
	End Function

	Public Function SendLocalCID(ByVal cid_name As String, ByVal cid_number As String) As Integer
		Dim a_cmd_item As CmdQItem
        a_cmd_item = New CmdQItem()
		If IsInitialized = False Then Exit Function
		a_cmd_item.gen_cid = True
		a_cmd_item.gen_cid_name = cid_name
		a_cmd_item.gen_cid_number = cid_number
		QueueAndWait(a_cmd_item)
		Return 0
	End Function

	''' <summary>
	''' A command of 0 never reaches the device, since the worker forwards only nonzero commands.
	''' </summary>
	Public Function SendCommand(ByVal command As Integer, ByVal data As Integer) As Integer
		Dim a_cmd_item As CmdQItem
        a_cmd_item = New CmdQItem()
		If IsInitialized = False Then Exit Function
		a_cmd_item.command = command
		a_cmd_item.data = data
		QueueAndWait(a_cmd_item)
		Return 0
	End Function

	Public Function Dial(ByVal num As String) As Integer
		Dim a_cmd_item As CmdQItem
		If IsInitialized = False Then Exit Function
		a_cmd_item = New CmdQItem()
		a_cmd_item.dial_num = num
		QueueAndWait(a_cmd_item)
		Return 0
    End Function

    ''' <summary>
    ''' Calls the device directly on the caller's thread with no initialization check. The worker
    ''' uses it to carry out Dial items.
    ''' </summary>
    Public Function DialLocal(ByVal num As String) As Integer
        theHiPhone.Dial(num)
        Return 0
    End Function

	''' <summary>
	''' Runs on the worker thread. It returns -5 when the helper exe is missing or an exception is
	''' raised, -6 when hsrec.Init reports an error string, and 0 otherwise.
	''' </summary>
	Private Function InitHiPhone() As Integer
		Dim s_result As String

		Try
            theHiPhone = New CHiPhoneObject
            ' Initialize and set output ID
            theHiPhone.Initialize()

			WaveInID = theHiPhone.DeviceInfo.WaveInID
			WaveOutID = theHiPhone.DeviceInfo.WaveOutID

			Try
                Try
                    hsrec = New hsrecord2.hsrecordplayClass()
                Catch e As Exception
                    ' If creating the component fails, the helper exe is run hidden. Shell waits
                    ' without a timeout for it to exit, then creation is tried once more.
                    If My.Computer.FileSystem.FileExists(gExePath & "\bin\hsrecord2.exe") Then
                        Shell(gExePath & "\bin\hsrecord2.exe", AppWinStyle.Hide, True, -1)
                        hsrec = New hsrecord2.hsrecordplayClass()
                    Else
                        WriteMon("Error", "Initializing Hi-Phone: audio support driver 'hsrecord2.exe' does not exist")
                        Return -5
                    End If
                End Try

                ' CShort throws if an ID exceeds 32767. The outer Catch turns that into a return
                ' of -5.
                hsrec.InID = CShort(WaveInID)
                hsrec.OutID = CShort(WaveOutID)


                s_result = hsrec.Init()
                If s_result <> "" Then
                    WriteMon("Error", "Initializing audio support for Hi-Phone: " & s_result)
                    Return -6
                End If
            Catch ex As Exception
                WriteMon("Error", "Initializing audio play/record support: " & ex.Message)
                Return -5
            End Try


            Try
                ' A failure to flush pending device events is ignored and does not fail
                ' initialization.
                theHiPhone.FlushEvents()
            Catch ex As Exception
            End Try

        Catch ex As Exception
            WriteMon("Error", "Initializing Hi-Phone (Set Tones): " & ex.Message)
            Return -5

        End Try

        Return 0

	End Function

	''' <summary>
	''' Cmdq is assigned here, so no other method can queue an item before this runs. On failure the
	''' worker thread is aborted and the code is returned.
	''' </summary>
	Public Function Init() As Integer
		Cmdq = Queue.Synchronized(Cmdq_real)
		CommandThread = New Thread(AddressOf CommandThreadProc)
        CommandThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Way2Call USB Command"
        ' The apartment state has to be set before Start, so the device objects created on this
        ' thread live in an STA.
        CommandThread.SetApartmentState(System.Threading.ApartmentState.STA)
		CommandThread.Start()

		Dim a_cmd_item As CmdQItem : a_cmd_item = New CmdQItem()
		a_cmd_item.Init = True

		QueueAndWait(a_cmd_item)

		If InitResult <> 0 Then
			CommandThread.Abort()
			Return InitResult
		End If

        IsInitialized = True

		Return 0

    End Function

	Private Sub CommandThreadProc()
		Dim index As Integer
		CommandThread_TID = Thread.CurrentThread.ManagedThreadId

		Do While True

            ' Returns on the signal or after 500 ms. Either way the queue count is checked next.
            AREV_CMD_READY.WaitOne(500, False)

			If Cmdq.Count > 0 Then
				Do

                    Try
                        ' Peek rather than Dequeue keeps the item counted while it runs.
                        ' QueueAndWait polls that count, so callers wait until their item has
                        ' finished.
                        Dim i_cmd_item As CmdQItem
                        ' Get the first item, try it. If successful, dequeue it, else leave in the queue
                        i_cmd_item = CType(Cmdq.Peek(), CmdQItem)

                        If i_cmd_item.Init Then
                            InitResult = InitHiPhone()

                        ElseIf i_cmd_item.gen_cid Then

                            ' The current switching mode is saved and switched to the audio
                            ' stream. The Finally block restores it even if caller ID generation
                            ' throws.
                            index = theHiPhone.DeviceSwitchingMode
                            'Switch to HiPhone's audio stream
                            theHiPhone.DeviceSwitchingMode = CHiPhoneObject.DeviceSwitchingModeConsts.Phone_AudioStream

                            ' Generate Caller ID (on-hook)
                            Try
                                theHiPhone.GenerateCallerID(CHiPhoneObject.CallerID_MesgType.CID_MSGTYPE_MDMF, i_cmd_item.gen_cid_name, i_cmd_item.gen_cid_number, CHiPhoneObject.CallerID_Flags.CID_FLAG_Normal_Message, True)
                            Finally
                                theHiPhone.DeviceSwitchingMode = CType(index, CHiPhoneObject.DeviceSwitchingModeConsts)
                            End Try


                        ElseIf i_cmd_item.gen_call_waiting_led Then
                            ' The same save, switch and restore of the mode surrounds the call
                            ' that sets the waiting LED.
                            index = theHiPhone.DeviceSwitchingMode
                            'Switch to HiPhone's audio stream
                            theHiPhone.DeviceSwitchingMode = CHiPhoneObject.DeviceSwitchingModeConsts.Phone_AudioStream

                            theHiPhone.SetVMW(i_cmd_item.gen_call_waiting_led_on)

                            theHiPhone.DeviceSwitchingMode = CType(index, CHiPhoneObject.DeviceSwitchingModeConsts)

                        ElseIf i_cmd_item.stop_playing Then
                            hsrec.StopPlaying()

                        ElseIf i_cmd_item.dial_num <> "" Then
                            Try
                                DialLocal(i_cmd_item.dial_num)
                            Catch ex As Exception
                            End Try

                        ElseIf i_cmd_item.is_playing Then
                            ' The result goes into a field because the caller cannot receive a
                            ' return value through the queue.
                            IsPlayingWave = hsrec.IsPlayingWave

                        ElseIf i_cmd_item.wave_file <> "" Then
                            hsrec.Play(i_cmd_item.wave_file, 0)
                        ElseIf i_cmd_item.record_file <> "" Then
                            hsrec.Record(i_cmd_item.record_file, 0, i_cmd_item.max_record_time)

                        ElseIf i_cmd_item.stop_record Then
                            hsrec.StopRecording()

                        ElseIf i_cmd_item.command <> 0 Then
                            theHiPhone.Command(i_cmd_item.command, i_cmd_item.data)

                        ElseIf i_cmd_item.shutdown Then
                            ' The device is hung up and shut down only when the audio component
                            ' exists. Items queued behind the shutdown item are discarded by
                            ' Clear.
                            If hsrec Is Nothing = False Then
                                hsrec.StopPlaying()
                                hsrec.StopRecording()
                                hsrec.Shutdown()
                                Try
                                    theHiPhone.HangUp(0)
                                Catch ex As Exception
                                End Try
                                Try
                                    theHiPhone.Shutdown()
                                Catch ex As Exception
                                End Try
                            End If
                            Cmdq.Clear()
                            Exit Sub
                        End If
                    Catch ex As System.Threading.ThreadAbortException
                        Exit Sub

                    Catch ex As System.DllNotFoundException

                    Catch ex As Exception

                    End Try


                    ' Reached after any exception other than a thread abort, so a failing item is
                    ' dropped rather than retried forever.
                    Cmdq.Dequeue()


                Loop While Cmdq.Count > 0
            End If
		Loop

	End Sub

	''' <summary>
	''' Ignores all its arguments and returns 0.
	''' </summary>
	Function event_cb(ByVal dwEventCode As Integer, ByVal dwEventData As Integer, ByVal lpParameter As IntPtr, ByVal lpBuffer As String, ByVal dwData As Integer, ByVal dwReserved As Integer) As Integer

		Return 0

    End Function

    Private Sub theHiPhone_OnHiPhoneEvent(ByVal dwEventCode As Integer, ByVal dwEventData As Integer, ByVal pBuff As String) Handles theHiPhone.OnHiPhoneEvent

        ' Passes along the device object's native caller-ID buffer, not the pBuff string that came
        ' with the event.
        RaiseEvent W2cEvent(dwEventCode, dwEventData, theHiPhone.m_CID_Native_Buffer)

    End Sub

    ''' <summary>
    ''' If the wait gives up after ten seconds, this returns the value left by an earlier query.
    ''' </summary>
    Public Function IsPlayingWaveFile() As Boolean
        Dim a_cmd_item As CmdQItem
        a_cmd_item = New CmdQItem()
        If IsInitialized = False Then Exit Function
        a_cmd_item.is_playing = True

        QueueAndWait(a_cmd_item)

        Return IsPlayingWave
    End Function


	Public Sub StopPlayingWaveFile()
		Dim a_cmd_item As CmdQItem
        a_cmd_item = New CmdQItem()
		If IsInitialized = False Then Exit Sub
		a_cmd_item.stop_playing = True  ' Stop Playing Now

		QueueAndWait(a_cmd_item)

	End Sub

	Public Sub StartRecord(ByVal fname As String, ByVal max_time_secs As Integer)
		Dim a_cmd_item As CmdQItem
        a_cmd_item = New CmdQItem()
		If IsInitialized = False Then Exit Sub
		a_cmd_item.record_file = fname  ' Start recording
		a_cmd_item.max_record_time = max_time_secs

		QueueAndWait(a_cmd_item)
    End Sub
    Public Sub StopRecording()
		Dim a_cmd_item As CmdQItem
        a_cmd_item = New CmdQItem()
		If IsInitialized = False Then Exit Sub
		a_cmd_item.stop_record = True  ' Stop Recording

		QueueAndWait(a_cmd_item)

    End Sub

	''' <summary>
	''' Because the queue is shared, this also waits for every item queued ahead of ci. A timeout
	''' returns silently. For example, if a request takes 12 s, the caller returns after about 10 s
	''' while the item is still in the queue.
	''' </summary>
	Private Sub QueueAndWait(ByVal ci As CmdQItem)
		Dim sw As New System.Diagnostics.Stopwatch
		Cmdq.Enqueue(ci)
		AREV_CMD_READY.Set()
		sw.Start()


		Do
			System.Threading.Thread.Sleep(1)
            Application.DoEvents()  ' allow events from our in-proc writes to get processed


		Loop While (Cmdq.Count > 0) And (sw.ElapsedMilliseconds < 10000)

	End Sub


	''' <summary>
	''' The worker starts playback with hsrec.Play(fname, 0).
	''' </summary>
	Public Sub PlayWaveFile(ByVal fname As String)
		Dim a_cmd_item As CmdQItem
        a_cmd_item = New CmdQItem()

		If IsInitialized = False Then Exit Sub
		a_cmd_item.wave_file = fname  ' Start Playing

		QueueAndWait(a_cmd_item)
    End Sub

    ''' <summary>
    ''' Carries the device event code, its data and the device's caller-ID buffer bytes.
    ''' </summary>
    Public Event W2cEvent(ByVal code As Integer, ByVal data As Integer, ByVal buffer() As Byte)

	End Class
