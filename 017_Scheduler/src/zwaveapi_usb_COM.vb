' Runs the receive and transmit loops for a Z-Wave controller over one of three links: a USB HID
' device, an FTDI USB device driven through FT_ calls, or a serial COM port. Each loop passes
' incoming bytes one at a time to ProcessByte. It sends the next TransmitQ item only while GotSOF
' is false, clearing GotAck and GotNak first, and queues InitProc on the thread pool once the link
' is open. Byte arrays in FramesQ are handled by a separate worker thread that ProcessFrame starts
' and wakes through an AutoResetEvent. PortInitStatus is the shared link-health string, and on
' most errors a loop waits 20 s and jumps back to reconnect.
Imports System.Math
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.IO.Ports
Imports System.Text

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Outer loop connects the HID device and retries until it succeeds. The inner loop polls for
    ''' reads, hands queued frames to the worker, and writes at most one queued frame per pass.
    ''' </summary>
    Private Sub RThreadProcCOMUSBHID()

        Dim ReadLength As Integer
        Dim index As Integer
startfunc:
        While (1)
            ' A new HIDAccess is built on every attempt, including after an error sends control
            ' back to startfunc.
            HidDevice = New USBHID.HIDAccess


            Try
                HidDevice.Connect()
            Catch ex As Exception
                WriteMon("Warning", "Could not find USB interface", "")
                If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("ERROR: Could not find USB HID Interface. Exception: " & ex.Message)
                ' If Connect throws, the loop waits 20 s and tries again with a fresh device
                ' object.
                Thread.Sleep(20000)
                Continue While
            End Try
            PortInitStatus = "ok"
            ' InitProc runs on a pool thread, so this loop keeps reading and writing while
            ' initialisation proceeds.
            ThreadPool.QueueUserWorkItem(AddressOf InitProc, Me)

            Dim t As transmitq_item
            t = Nothing
            While 1
                Try
                    ReadLength = HidDevice.ReadData
                    If ReadLength <> 0 Then
                        For index = 0 To ReadLength - 1
                            ' Bytes are taken from RcvBuffer starting at offset 2, so the first
                            ' two buffer bytes are never passed to ProcessByte.
                            ProcessByte(HidDevice.RcvBuffer(index + 2))

                        Next
                    End If
                    If FramesQ.Count > 0 Then ProcessFrame()
                    Application.DoEvents()
                    ' Nothing is sent while GotSOF is true, so an outgoing frame is not written in
                    ' the middle of an incoming one.
                    If TransmitQ.Count > 0 And GotSOF = False Then
                        Try

                            t = TransmitQ.Dequeue
                            ' Both flags are cleared before the write so acknowledgement state
                            ' from an earlier frame does not carry over to this one.
                            GotAck = False
                            GotNak = False

                            'Make a list of the bytes in the new frame


                            If t.count > 62 Then
                                Dim l As New List(Of Byte)
                                For index = 0 To t.count - 1
                                    l.Add(t.buf(index))
                                    If l.Count > 61 Then
                                        Dim tmpbuf() As Byte = l.ToArray
                                        HidDevice.WriteData(tmpbuf, tmpbuf.Length)
                                        tmpbuf = Nothing
                                        l.Clear()
                                        Application.DoEvents()
                                        Thread.Sleep(10)
                                        Application.DoEvents()
                                    End If
                                Next
                                ' Writes whatever is left after the last full 62-byte chunk.
                                If l.Count > 0 Then
                                    Dim tmpbuf() As Byte
                                    tmpbuf = l.ToArray
                                    HidDevice.WriteData(tmpbuf, tmpbuf.Length)
                                End If
                            Else
                                HidDevice.WriteData(t.buf, t.count)

                            End If

                            Application.DoEvents()
                        Catch ex2 As Exception
                            If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("USB Receive thread (HID) error-1: " & ex2.Message)
                            ' A write failure marks the link as failed, waits 20 s, and restarts
                            ' at startfunc, which reconnects with a new device object.
                            PortInitStatus = "hid error 1"
                            Thread.Sleep(20000)
                            GoTo startfunc
                        End Try
                    Else
                        ' The 1 ms sleep when idle keeps the polling loop from spinning at full
                        ' CPU.
                        Thread.Sleep(1)
                        Application.DoEvents()
                    End If
                Catch ex As Exception
                    If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("USB Receive thread (HID) error-2: " & ex.Message)
                    ' Read or frame-handling errors outside the write block take the same 20 s
                    ' reconnect path, under a different status text.
                    PortInitStatus = "hid error 2"
                    Thread.Sleep(20000)
                    GoTo startfunc
                End Try


            End While
        End While

    End Sub

    ''' <summary>
    ''' A ComPort of 0 selects the FTDI USB device; any other value opens that numbered serial port.
    ''' Both paths then share the startloop section below.
    ''' </summary>
    Private Sub RThreadProcCOMUSB()
        Dim s As String
        Dim i As Integer
        PortInitStatus = ""

        Dim ReadLength As Integer, wLen As Integer
        Dim index As Integer
startfunc:
        While (1)

            If ComPort = 0 Then
                Try
                    ' Counts the attached FTDI devices. A nonzero status means enumeration failed,
                    ' and the loop retries after 20 s.
                    FT_Status = FT_GetNumberOfDevices(FT_Device_Count, vbNullChar, &H80000000)
                    If FT_Status <> 0 Then
                        PortInitStatus = "Cannot find USB Interface (1)"
                        Thread.Sleep(20000)
                        Continue While
                    End If
                    s = ""

                    ' s is pre-filled with 64 spaces so it can act as the buffer that
                    ' FT_GetDeviceString writes the description into.
                    s = Space(64)
                    For i = 0 To FT_Device_Count - 1
                        FT_Status = FT_GetDeviceString(i, s, &H40000002)
                        If FT_Status <> 0 Then
                            PortInitStatus = "Cannot find USB Interface (2)"
                            Thread.Sleep(20000)
                            Continue While
                        End If
                        WriteMon("Z-Wave", "Searching USB, found device: " & s, "")
                        ' The description is cut at its first NUL character before it is matched.
                        FT_Description = Left(s, InStr(1, s, Chr(0)) - 1)
                        ' The first device whose description contains "z-wave" (any case) or
                        ' "ASPIRE RF USB CONTROLLER" ends the search, leaving i at that device's
                        ' index for the open below.
                        If InStr(FT_Description.ToLower, "z-wave", CompareMethod.Binary) > 0 Then Exit For
                        If InStr(FT_Description.ToUpper, "ASPIRE RF USB CONTROLLER", CompareMethod.Binary) > 0 Then Exit For
                    Next

                    FT_Status = FT_OpenByIndex(i, FT_Handle)
                    If FT_Status <> 0 Then
                        PortInitStatus = "Cannot find USB Interface (3)"
                        Thread.Sleep(20000)
                        Continue While
                    End If
                    FT_Status = FT_ResetDevice(FT_Handle)
                    ' Purge mask 3 clears both the receive and transmit buffers, as in the FTDI
                    ' D2XX API.
                    FT_Status = FT_Purge(FT_Handle, 3)
                    FT_Status = FT_SetBaudRate(FT_Handle, 115200)
                    ' Sets 8 data bits, one stop bit and no parity; flow control is then turned
                    ' off and RTS/DTR are raised.
                    FT_Status = FT_SetDataCharacteristics(FT_Handle, 8, 0, 0)
                    FT_Status = FT_SetFlowControl(FT_Handle, 0, 0, 0)
                    FT_Status = FT_SetRts(FT_Handle)
                    FT_Status = FT_SetDtr(FT_Handle)

                    ' Read timeout is 5000 ms and write timeout is 1000 ms.
                    FT_Status = FT_SetTimeouts(FT_Handle, 5000, 1000)

                Catch ex As Exception
                    If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("Exception starting the Z-Wave receive thread for USB: " & ex.Message)
                    PortInitStatus = "Cannot find USB Interface"
                    Thread.Sleep(20000)
                    Continue While
                End Try


            Else
                Try
                    ' On a reconnect, the previous port object is closed before a new one replaces
                    ' it; close errors are ignored.
                    If rs232 Is Nothing = False Then
                        Try
                            rs232.Close()
                        Catch ex2 As Exception
                        End Try
                    End If
                    rs232 = New ClsSerialPort
                    rs232.Port = ComPort
                    rs232.BaudRate = 115200
                    rs232.Parity = ClsSerialPort.DataParity.Parity_None
                    rs232.DataBits = 8
                    rs232.StopBits = ClsSerialPort.StopBitsValues.OneStopBit

                    rs232.ReadIntervalTimeout = -1
                    rs232.ReadTotalTimeoutConstant = 10
                    rs232.ReadTotalTimeoutMultiplier = -1
                    rs232.Open()

                    ' These properties are applied only after Open succeeds, which is why the
                    ' retry path below repeats them.
                    rs232.ReceivedBytesThreshold = 1
                    rs232.Encoding = System.Text.Encoding.Default
                    rs232.RtsEnable = True
                    rs232.DtrEnable = True
                    rs232.Handshake = Handshake.None
                    rs232.DiscardNull = False

                Catch ex As Exception
                    ' If the first open fails, it is retried once after 1 s on the same object. If
                    ' that also fails, the loop waits 20 s and rebuilds the port from scratch.
                    WriteMon("Warning", "Cannot open COM port, retrying...", "")
                    Thread.Sleep(1000)
                    Try
                        rs232.Open()
                        rs232.ReceivedBytesThreshold = 1
                        rs232.Encoding = System.Text.Encoding.Default
                        rs232.RtsEnable = True
                        rs232.DtrEnable = True
                        rs232.Handshake = IO.Ports.Handshake.None
                        rs232.DiscardNull = False
                    Catch ex1 As Exception
                        If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("Exception starting the Z-Wave receive thread for COM: " & ex1.Message)
                        WriteMon("Error", "Cannot open COM port " & ComPort.ToString & ", will keep trying...: " & ex1.Message, "")
                        PortInitStatus = "Cannot open COM port " & ComPort.ToString & ": " & ex1.Message
                        Thread.Sleep(20000)
                        Continue While
                    End Try

                End Try

            End If

' Reached once the link is open, and again whenever PortInitStatus becomes "init failed". Each
' entry resets the status to "ok" and queues another InitProc.
startloop:
            While 1
                PortInitStatus = "ok"
                ThreadPool.QueueUserWorkItem(AddressOf InitProc, Me)

                Dim t As transmitq_item
                t = Nothing

                ' The USB branch never falls through to the serial loop; it leaves only by jumping
                ' to startloop or startfunc.
                If ComPort = 0 Then

                    While 1
                        Try

                            ' An "init failed" status pauses the USB loop for 60 s, then re-runs
                            ' initialisation through startloop.
                            If PortInitStatus = "init failed" Then

                                Thread.Sleep(60000)
                                GoTo startloop

                            End If
                            Application.DoEvents()
                            FT_Status = FT_GetQueueStatus(FT_Handle, FT_RxQ_Bytes)
                            ' A nonzero queue or read status is turned into an exception so the
                            ' Catch below can close the handle and reconnect.
                            If FT_Status <> 0 Then Throw New Exception("USB queue status " & FT_Status.ToString)
                            If FT_RxQ_Bytes > 0 Then
                                FT_Status = FT_Read_Bytes(FT_Handle, FT_In_Buffer, FT_RxQ_Bytes, ReadLength)
                                If FT_Status <> 0 Then Throw New Exception("USB read status " & FT_Status.ToString)

                                If ReadLength <> 0 Then
                                    For index = 0 To ReadLength - 1
                                        ProcessByte(FT_In_Buffer(index))

                                    Next
                                End If

                                If FramesQ.Count > 0 Then ProcessFrame()
                            End If
                            Application.DoEvents()
                            ' Exceptions from dequeuing or writing are swallowed here, so the USB
                            ' loop carries on with the next frame.
                            If TransmitQ.Count > 0 And GotSOF = False Then
                                Try

                                    t = TransmitQ.Dequeue
                                    GotAck = False
                                    GotNak = False

                                    FT_Status = FT_Write_Bytes(FT_Handle, t.buf, t.count, wLen)
                                    Application.DoEvents()
                                Catch ex2 As Exception

                                End Try
                            Else
                                Application.DoEvents()
                                Thread.Sleep(1)

                            End If
                        Catch ex As Exception
                            ' The handle is closed and set to -1 before the 20 s wait. startfunc
                            ' then re-enumerates and reopens the device.
                            PortInitStatus = "usb error"
                            Try
                                FT_Status = FT_Close(FT_Handle)
                                FT_Handle = -1
                            Catch ex3 As Exception
                            End Try
                            Thread.Sleep(20000)
                            GoTo startfunc

                        End Try
                    End While
                End If

                Try
                    While 1


                        ' The serial path waits 20 s, rather than the USB path's 60 s, before
                        ' re-running initialisation.
                        If PortInitStatus = "init failed" Then
                            Thread.Sleep(20000)
                            GoTo startloop
                        End If

                        ' Checked once per pass. The flag is also set after a transmit failure
                        ' below, so the thread can end on either a shutdown request or a send
                        ' error.
                        If ExitReceiveThread Then
                            PortInitStatus = "shutdown"
                            WriteMon("Z-Wave", "Exiting receive thread", "")
                            Try
                                If rs232 Is Nothing = False Then
                                    Try
                                        rs232.Close()
                                    Catch ex As Exception

                                    End Try
                                End If
                            Catch ex As Exception

                            End Try
                            Exit Sub
                        End If
                        ' ReadData is called repeatedly until it returns 0, so every pending byte
                        ' is processed before anything is transmitted. RBuffer is read after each
                        ' call for that call's bytes.
                        ReadLength = rs232.ReadData(1024)
                        Do
                            If ReadLength > 0 Then

                                Dim b() As Byte
                                b = rs232.RBuffer
                                For index = 0 To ReadLength - 1
                                    ProcessByte(b(index))

                                Next
                            End If
                            ReadLength = rs232.ReadData(1024)
                        Loop While ReadLength > 0
                        If TransmitQ.Count > 0 And GotSOF = False Then
                            Try

                                t = TransmitQ.Dequeue
                                GotAck = False
                                GotNak = False

                                rs232.Write(t.buf, 0, t.count)
                            Catch ex2 As Exception

                                WriteMon("Error", "In Z-Wave serial transmit: " & ex2.Message, "")
                                If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("Exception in Z-Wave serial transmit: " & ex2.Message)

                                Try
                                    rs232.Close()
                                Catch ex3 As Exception
                                End Try
                                ' After a failed send the port is closed and the thread ends. Exit
                                ' While leaves the loop and control falls through to the Exit Sub
                                ' after the Try, so there is no reconnect.
                                ExitReceiveThread = True
                                Exit While
                            End Try
                        Else
                            Thread.Sleep(1)
                            Application.DoEvents()
                        End If


                    End While

                Catch ex As Threading.ThreadAbortException

                    ' An aborted thread ends at once without touching the port.
                    Exit Sub
                Catch ex As ObjectDisposedException

                    ' During shutdown the port was closed on purpose, whatever the (possibly
                    ' localized) message says, so the thread ends quietly. Otherwise it reopens the
                    ' port after 20 s.
                    If gStartShutdown Then Exit Sub
                        WriteMon("Warning", "(1) Reading COM port: " & ex.Message, "")

                        If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("=========================================================================================================")

                        If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("=========================================================================================================")

                        If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("Serial Receive (1) Reading COM port: " & ex.Message)

                        If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("=========================================================================================================")

                        If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("=========================================================================================================")
                        ' Outside shutdown, a disposed port is treated as a link failure and
                        ' reopened from startfunc after 20 s.
                        PortInitStatus = "com error"
                        Thread.Sleep(20000)

                        GoTo startfunc

                Catch ex As Exception
                    ' Any other exception in the serial loop also waits 20 s and restarts from
                    ' startfunc, which closes the old port and builds a new one.
                    WriteMon("Warning", "(2) Reading COM port: " & ex.Message, "")


                    If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("=========================================================================================================")

                    If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("=========================================================================================================")

                    If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("Serial Receive (1) Reading COM port: " & ex.Message)

                    If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("=========================================================================================================")

                    If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("=========================================================================================================")
                    PortInitStatus = "error reading com port"
                    Thread.Sleep(20000)

                    GoTo startfunc

                End Try
                ' Reached only after the transmit-failure Exit While, ending the thread.
                Exit Sub
            End While
        End While

    End Sub

    ''' <summary>
    ''' Starts the frame worker if it has never run or has stopped, then signals it. Repeated calls
    ''' while the worker is alive only set the event.
    ''' </summary>
    Private Sub ProcessFrame()
        Dim start As Boolean
        start = False
        If ProcessFrame_Thread Is Nothing = True Then
            start = True
        Else
            If ProcessFrame_Thread.IsAlive = False Then start = True
        End If
        If start Then
            ProcessFrame_Thread = New Thread(AddressOf ProcessFrame_Proc)
            ' The thread name ends in gFriendlyName, or "main" when that is empty.
            ProcessFrame_Thread.Name = "ZWave_Frame_Thread_" & IIf(String.IsNullOrEmpty(gFriendlyName), "main", gFriendlyName)
            ProcessFrame_Thread.Start()
        End If
        ' The event is created on the first call. Because it auto-resets, each Set releases one
        ' wait in the worker.
        If AREV_ProcessFrame Is Nothing Then AREV_ProcessFrame = New AutoResetEvent(False)
        AREV_ProcessFrame.Set()
    End Sub

    ''' <summary>
    ''' Worker loop that drains FramesQ one frame at a time and dispatches each by its type byte. It
    ''' waits for a signal only when the queue is empty.
    ''' </summary>
    Private Sub ProcessFrame_Proc()
        Dim b() As Byte
        Try
            While 1
                If FramesQ.Count < 1 Then
                    GoTo waitsome
                End If

                b = FramesQ.Dequeue
                ' Null or empty arrays are skipped. A one-byte array throws on b(1), and the inner
                ' Catch logs it before the loop continues.
                If b Is Nothing Then GoTo waitsome
                If b.Length < 1 Then GoTo waitsome

                Try
                    ' The second byte holds the frame type: Response frames go to
                    ' ProcessFrame_Response and Request frames go to ProcessFrame_Status.
                    Select Case b(1) 'Frame Type
                        Case FrameTypes.Response
                            ProcessFrame_Response(b)
                        Case FrameTypes.Request
                            ProcessFrame_Status(b)
                        Case Else
                            If gDebug And DebugTypes.eDebugType.Z_Wave Then
                                If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("UNKNOWN FRAME TYPE RECEIVED: " & Debug_Frame(b))
                            End If
                    End Select

                Catch ex As Exception
                    ' One bad frame is logged and skipped without stopping the worker.
                    If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("ProcessFrame_Proc frame error: " & ex.Message)
                End Try
waitsome:
                ' The loop skips the wait while frames remain, so a burst is handled without
                ' waiting for a signal per frame.
                If FramesQ.Count > 0 Then Continue While

                ' The 2 s timeout makes the worker re-check the queue even if a signal is missed.
                AREV_ProcessFrame.WaitOne(2000, False)
            End While
        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception
            ' Any exception that escapes the loop ends the worker. The next ProcessFrame call sees
            ' the dead thread and starts a new one.
            If gDebug And DebugTypes.eDebugType.Z_Wave Then fDEBUG_ZW("ProcessFrame_Proc Exception: " & ex.Message)
        End Try
    End Sub

End Class
