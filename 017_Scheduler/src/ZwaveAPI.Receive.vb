' Receives Z-Wave traffic and hands replies to waiting callers. A receive thread is started or
' restarted by RThreadCheck through RThreadProc; it reads bytes from the chosen interface and
' feeds them one at a time to ProcessByte. ProcessByte frames the bytes by start byte and length,
' acknowledges each complete frame, queues it on FramesQ and calls ProcessFrame. Callers poll
' ReportSecureQ through the GetSecureReportBuf overloads, which take and remove the first matching
' ReportData or give up after a timeout scaled by node count. The framing flags GotSOF, GotCount,
' rcount and FrameBuffer are shared by ProcessByte, Reset and the Ethernet loop, and that loop
' holds back transmits while a frame is arriving.
Imports Scheduler.Global_Utils
Imports System.Net.Sockets
Imports ZWaveDotNetAPI
Imports ZWave
Imports System.Threading
Imports Scheduler.Global_Vars
Imports Scheduler.USBHID

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Polls ReportSecureQ until an entry matches or the wait runs out, and returns a copy of the
    ''' entry's buffer or Nothing. With nodeid 0, entries are matched on ReportFunction; otherwise
    ''' they are matched on ReportNode alone, and function_id only steers the multi-channel rule
    ''' below. A missing or empty MoreMatch takes the first such entry; otherwise its bytes must
    ''' also match the report.
    ''' </summary>
    Public Shared Function GetSecureReportBuf(ByVal nodeid As Byte, ByVal function_id As Integer, ByVal MoreMatch() As Byte, Optional ByVal ShortWait As Boolean = False) As Byte()
        Dim a As Integer
        Dim Found As Boolean
        Dim node_count As Integer = gZwave.GetNumberOfNodes
        '*** Wait time (in ms) fine tune time based on number of nodes
        Dim TotalWaitTime As Integer
        Dim RepItem As ReportData
        Dim Larger_MatchCount As Boolean = False
        Dim tStart As New Stopwatch
        Dim MatchBufCounter As Integer

        Found = False
        ' Wait scales at 1300 ms per node, clamped to 9000..60000 ms: 5 nodes give 6500, raised to
        ' 9000; 20 nodes give 26000; 50 nodes give 65000, cut to 60000. ShortWait halves the
        ' result in the loop condition, so 26000 becomes 13000.
        TotalWaitTime = node_count * 1300
        If TotalWaitTime > 60000 Then
            TotalWaitTime = 60000
        ElseIf TotalWaitTime < 9000 Then
            TotalWaitTime = 9000
        End If
        If (gDebug And 64) = 64 Then fDEBUG_ZW("ENTERING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, for node=" & CStr(nodeid) & ", Func=" & CStr(function_id) & IIf(MoreMatch IsNot Nothing, ", MM=" & Debug_Frame(MoreMatch), "") & ", ShortWait=" & ShortWait.ToString)
        tStart.Start()

        Try
            Do
                ' Wake-up queue entries are serviced on every polling pass, so they are still
                ' handled for the whole length of the wait.
                If gZwave.zwWakeUpQ.Count > 0 Then
                    gZwave.HandleWakeUpQ()
                End If
                If ReportSecureQ.Count > 0 Then
                    a = 0
                    ' The queue is rescanned from index 0 on each pass. Removals jump to
                    ' tLoop_future without incrementing a, because RemoveAt shifts the next entry
                    ' into index a.
                    While a <= ReportSecureQ.Count - 1
                        RepItem = CType(ReportSecureQ(a), ReportData)
                        If RepItem Is Nothing Then
                            ReportSecureQ.RemoveAt(a)
                            Application.DoEvents()
                            GoTo tLoop_future
                        End If
                        ' Entries older than 120 seconds are discarded here whether or not they
                        ' would have matched, so a stale reply cannot satisfy a later request.
                        If Now.Subtract(RepItem.ReportTime).TotalSeconds > 120 Then
                            ReportSecureQ.RemoveAt(a)
                            Application.DoEvents()
                            GoTo tLoop_future
                        End If
                        '*** Skip this if node is 0 (we are only looking for a specific function).
                        If nodeid = 0 Then
                            If RepItem.ReportFunction = function_id Then
                                If MoreMatch Is Nothing Then
                                    ' A VB array is declared by its upper bound, so the copy is
                                    ' one byte longer than ReportBuffer and ends in a zero byte.
                                    ' The entry is removed so no other caller can take it.
                                    Dim mBuf1(RepItem.ReportBuffer.Length) As Byte
                                    RepItem.ReportBuffer.CopyTo(mBuf1, 0)
                                    ReportSecureQ.RemoveAt(a)
                                    If (gDebug And 64) = 64 Then fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
                                    Return mBuf1
                                ElseIf MoreMatch.Length < 1 Then
                                    Dim mBuf1((RepItem.ReportBuffer.Length)) As Byte
                                    RepItem.ReportBuffer.CopyTo(mBuf1, 0)
                                    ReportSecureQ.RemoveAt(a)
                                    If (gDebug And 64) = 64 Then fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
                                    Return mBuf1
                                Else
                                    Found = True
                                    ' The multi-channel exception needs more than three match
                                    ' bytes, function_id equal to COMMAND_CLASS_MULTI_CHANNEL_V2,
                                    ' and a first match byte that passes OneOfThem. It depends
                                    ' only on the arguments, so it applies to every entry in this
                                    ' call.
                                    If MoreMatch.Length > 3 Then
                                        If function_id = COMMAND_CLASS_MULTI_CHANNEL_V2 Then
                                            If OneOfThem(MoreMatch(0)) Then
                                                Larger_MatchCount = True
                                            End If
                                        End If
                                    End If
                                    ' MoreMatch(i) is compared with ReportBuffer(i + 1), so the
                                    ' report's first byte is never checked. Match bytes beyond the
                                    ' end of the report are not compared and count as matching.
                                    ' For example, MoreMatch = {x, y} against a report {f, x, z}
                                    ' fails at i = 1 because y differs from z.
                                    For MatchBufCounter = 0 To MoreMatch.Length - 1
                                        ' When the multi-channel exception is active, index 2 is
                                        ' not compared at all.
                                        If Not (MatchBufCounter = 2 And Larger_MatchCount) Then
                                            If MatchBufCounter + 1 <= RepItem.ReportBuffer.Length - 1 Then
                                                '*** A very specific condition is applied for multi-channel 
                                                '*** matching of ALL ENDPOINTS.
                                                If MoreMatch(MatchBufCounter) <> RepItem.ReportBuffer(MatchBufCounter + 1) Then
                                                    ' At index 0, a mismatch is tolerated when both the
                                                    ' requested byte and the received byte pass
                                                    ' OneOfThem, so one request can match several values
                                                    ' of that byte.
                                                    If MatchBufCounter = 0 And OneOfThem(MoreMatch(MatchBufCounter)) And OneOfThem(RepItem.ReportBuffer(MatchBufCounter + 1)) Then
                                                        '*** pass
                                                    Else
                                                        Found = False
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Found is still True here only if no compared byte
                                    ' mismatched.
                                    If Found Then
                                        Dim mBuf1(RepItem.ReportBuffer.Length) As Byte
                                        RepItem.ReportBuffer.CopyTo(mBuf1, 0)
                                        ReportSecureQ.RemoveAt(a)
                                        If (gDebug And 64) = 64 Then fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION and ADDITIONAL DATA.")
                                        Return mBuf1
                                    End If
                                End If
                            End If
                        Else                    ' node is different than 0 
                            ' With a nonzero node, only ReportNode is tested; ReportFunction is
                            ' not compared in this branch.
                            If RepItem.ReportNode = nodeid Then
                                If MoreMatch Is Nothing Then
                                    Dim mBuf1(RepItem.ReportBuffer.Length) As Byte
                                    RepItem.ReportBuffer.CopyTo(mBuf1, 0)
                                    ReportSecureQ.RemoveAt(a)
                                    If (gDebug And 64) = 64 Then fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
                                    Return mBuf1
                                ElseIf MoreMatch.Length < 1 Then
                                    Dim mBuf1((RepItem.ReportBuffer.Length)) As Byte
                                    RepItem.ReportBuffer.CopyTo(mBuf1, 0)
                                    ReportSecureQ.RemoveAt(a)
                                    If (gDebug And 64) = 64 Then fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
                                    Return mBuf1
                                Else
                                    Found = True
                                    If MoreMatch.Length > 3 Then
                                        If function_id = COMMAND_CLASS_MULTI_CHANNEL_V2 Then
                                            If OneOfThem(MoreMatch(0)) Then Larger_MatchCount = True
                                        End If
                                    End If
                                    For MatchBufCounter = 0 To MoreMatch.Length - 1
                                        If Not (MatchBufCounter = 2 And Larger_MatchCount) Then
                                            If MatchBufCounter + 1 <= RepItem.ReportBuffer.Length - 1 Then
                                                '*** A very specific condition is applied for multi-channel 
                                                '*** matching of ALL ENDPOINTS.
                                                If MoreMatch(MatchBufCounter) <> RepItem.ReportBuffer(MatchBufCounter + 1) Then
                                                    If MatchBufCounter = 0 And OneOfThem(MoreMatch(MatchBufCounter)) And OneOfThem(RepItem.ReportBuffer(MatchBufCounter + 1)) Then
                                                        '*** pass
                                                    Else
                                                        Found = False
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    If Found Then
                                        Dim mBuf1(RepItem.ReportBuffer.Length) As Byte
                                        RepItem.ReportBuffer.CopyTo(mBuf1, 0)
                                        ReportSecureQ.RemoveAt(a)
                                        If (gDebug And 64) = 64 Then fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION and ADDITIONAL DATA.")
                                        Return mBuf1
                                    End If
                                End If
                            End If              ' RepItem.ReportNode = nodeid
                        End If                  ' nodeid = 0
                        Application.DoEvents()
                        a += 1
tLoop_future:
                    End While
                End If
                ' After each full scan the loop yields and sleeps 10 ms before rescanning, so
                ' entries added meanwhile are seen on the next pass.
                ZWave_DoEvents()
                Thread.Sleep(10)
            Loop While tStart.ElapsedMilliseconds < IIf(ShortWait, CInt(TotalWaitTime / 2), TotalWaitTime)
            If (gDebug And 64) = 64 Then _
                fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & _
                    " entries, WITHOUT a data frame because SW=" & tStart.ElapsedMilliseconds.ToString & _
                    "ms > " & IIf(ShortWait, CInt(TotalWaitTime / 2), TotalWaitTime).ToString & "ms.")

        Catch ex As Exception
            ' Any exception ends the wait early with only a warning, and the method then returns
            ' Nothing exactly as it does on timeout.
            WriteMon("Warning", "Processing Z-Wave secure response(A) on " & Erl.ToString & ": " & ex.Message, "")
        End Try

        ' Nothing means no match arrived in time, so callers must check for it before using the
        ' buffer.
        Return Nothing
    End Function

    ''' <summary>
    ''' Form without extra match bytes. With nodeid 0 it takes the first entry whose ReportFunction
    ''' equals function_id; otherwise it takes the first entry for that node of any function.
    ''' Timing, expiry, copying and removal follow the overload above.
    ''' </summary>
    Public Shared Function GetSecureReportBuf(ByVal nodeid As Byte, ByVal function_id As Integer, Optional ByVal ShortWait As Boolean = False) As Byte()
        Dim a As Integer
        Dim node_count As Integer = gZwave.GetNumberOfNodes
        '*** Wait time (in ms) fine tune time based on number of nodes
        Dim TotalWaitTime As Integer
        Dim RepItem As ReportData
        Dim tStart As System.Diagnostics.Stopwatch

        ' Same 1300 ms per node with the 9000..60000 ms clamp as the other overload, so both wait
        ' equally long for the same node count.
        TotalWaitTime = node_count * 1300
        If TotalWaitTime > 60000 Then
            TotalWaitTime = 60000
        ElseIf TotalWaitTime < 9000 Then
            TotalWaitTime = 9000
        End If
        If (gDebug And 64) = 64 Then fDEBUG_ZW("ENTERING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, for node=" & CStr(nodeid) & ", Func=" & CStr(function_id) & ", ShortWait=" & ShortWait.ToString)
        tStart = New Stopwatch
        tStart.Start()

        Try
            Do
                If gZwave.zwWakeUpQ.Count > 0 Then
                    gZwave.HandleWakeUpQ()
                End If
                If ReportSecureQ.Count > 0 Then
                    a = 0
                    While a <= ReportSecureQ.Count - 1
                        RepItem = CType(ReportSecureQ(a), ReportData)
                        If RepItem Is Nothing Then
                            ReportSecureQ.RemoveAt(a)
                            Application.DoEvents()
                            GoTo tLoop_future
                        End If
                        If Now.Subtract(RepItem.ReportTime).TotalSeconds > 120 Then
                            ReportSecureQ.RemoveAt(a)
                            Application.DoEvents()
                            GoTo tLoop_future
                        End If
                        '*** Skip this if node is 0 (we are only looking for a specific function).
                        If nodeid = 0 Then
                            If RepItem.ReportFunction = function_id Then
                                ' The copy is one byte longer than ReportBuffer because the array
                                ' size is given as an upper bound.
                                Dim mBuf1(RepItem.ReportBuffer.Length) As Byte
                                RepItem.ReportBuffer.CopyTo(mBuf1, 0)
                                ReportSecureQ.RemoveAt(a)
                                If (gDebug And 64) = 64 Then fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION in time: " & tStart.ElapsedMilliseconds.ToString)
                                Return mBuf1
                            End If
                        Else
                            ' function_id only appears in the log message in this branch; any
                            ' report from the node is returned.
                            If RepItem.ReportNode = nodeid Then
                                Dim mBuf1(RepItem.ReportBuffer.Length) As Byte
                                RepItem.ReportBuffer.CopyTo(mBuf1, 0)
                                ReportSecureQ.RemoveAt(a)
                                If (gDebug And 64) = 64 Then fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString & " entries, WITH a data frame matched by NODE" & IIf(function_id > 0, " and FUNCTION.", ".") & " Time: " & tStart.ElapsedMilliseconds.ToString)
                                Return mBuf1
                            End If              ' RepItem.ReportNode = nodeid
                        End If                  ' nodeid = 0
                        Application.DoEvents()
                        a += 1
tLoop_future:
                    End While
                End If
                ZWave_DoEvents()
                Thread.Sleep(10)
            Loop While tStart.ElapsedMilliseconds < IIf(ShortWait, CInt(TotalWaitTime / 2), TotalWaitTime)
            If (gDebug And 64) = 64 Then
                fDEBUG_ZW(" LEAVING GetSecureReportBuf which has " & ReportSecureQ.Count.ToString &
                    " entries, WITHOUT a data frame because SW=" & tStart.ElapsedMilliseconds.ToString &
                    "ms > " & IIf(ShortWait, CInt(TotalWaitTime / 2), TotalWaitTime).ToString & "ms.")
            End If
        Catch ex As Exception
            WriteMon("Warning", "Processing Z-Wave secure response(B) on " & Erl.ToString & ": " & ex.Message, "")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the receive state machine to idle and drops any partly received frame. ProcessByte
    ''' calls it on each start-of-frame byte and after any exception.
    ''' </summary>
    Private Sub Reset()
        rcount = 0
        GotCount = False
        GotSOF = False
        GotNak = False
        If FrameBuffer IsNot Nothing Then FrameBuffer.Clear()
    End Sub

    ''' <summary>
    ''' Marks every ZWNodes entry, from 0 to its upper bound, as absent and drops its class lists,
    ''' so node data must be gathered again before use.
    ''' </summary>
    Private Sub ResetNodes()
        Dim nodecount As Integer
        For nodecount = 0 To UBound(ZWNodes)
            ZWNodes(nodecount).Exists = False
            ZWNodes(nodecount).HaveClassInfo = False
            ZWNodes(nodecount).ClassesSupported = Nothing
            ZWNodes(nodecount).ClassesSupportedSecure = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Byte-level state machine: idle until SOF, then the next byte is the length, then that many
    ''' more bytes are collected. For example, SOF, 03, a, b, c leaves FrameBuffer = {03, a, b, c},
    ''' and the frame completes on c. Outside a frame, ACK, NAK and CAN only set flags; other bytes
    ''' are logged and dropped.
    ''' </summary>
    Private Sub ProcessByte(ByVal b As Byte)
        Dim bytes_written As Integer
        If (gDebug And 64) = 64 Then fDEBUG_ZW_COMM("Rbyte: " & b.ToString("X"))
        Try
            ' SOFReset is created on first use and restarted on every byte, so it measures the gap
            ' since the previous byte.
            If SOFReset Is Nothing Then
                SOFReset = New Stopwatch
                SOFReset.Start()
            End If
            ' A gap over 300 ms inside a frame abandons it and returns the state to idle, so the
            ' next byte is read as a frame start or control byte. FrameBuffer itself is cleared by
            ' Reset at the next SOF.
            If GotSOF And SOFReset.ElapsedMilliseconds > 300 Then
                If (gDebug And 64) = 64 Then fDEBUG_ZW_COMM("Z-Wave Frame Alignment Error Detected - Realignment in progress.")
                GotSOF = False
                GotCount = False
            End If
            SOFReset.Reset()
            SOFReset.Start()
            If GotCount Then
                ' rcount counts down the bytes still owed after the length byte, and the frame
                ' completes when it reaches zero or below. A length byte of 0 completes the frame
                ' on the very next byte.
                rcount -= 1
                FrameBuffer.Add(b)
                If rcount <= 0 Then
                    If (gDebug And 64) = 64 Then
                        fDEBUG_ZW_RAW(">>>>>>>>>>> Sending ACK <<<<<<<<<<<<")
                        fDEBUG_ZW_COMM("*********** Sending ACK ************")
                    End If
                    '**** REPLY WITH AN ACK
                    Dim buf(0) As Byte
                    buf(0) = ACK
                    ' The ACK goes out on the link gInterfaceType selects: the TCP stream, the
                    ' D2XX handle when ComPort is 0, the serial port otherwise, or the HID device.
                    Select Case gInterfaceType
                        Case ZwaveInterfaceType.Ethernet
                            zstream.Write(buf, 0, 1)
                            zstream.Flush()
                        Case ZwaveInterfaceType.Com_USB
                            If ComPort = 0 Then
                                D2XX_Unit_NET.FT_Write_Bytes(D2XX_Unit_NET.FT_Handle, buf, 1, bytes_written)
                            Else
                                rs232.Write(buf, 0, 1)
                            End If
                        Case ZwaveInterfaceType.COM_USB_HID
                            HidDevice.WriteData(buf, 1)
                    End Select
                    '**** END SENDING ACK
                    Dim tArray() As Byte = FrameBuffer.ToArray()
                    FrameBuffer.Clear()
                    If (gDebug And 64) = 64 Then fDEBUG_ZW_COMM("::: Complete Frame going to Frame Queue :::=" & Debug_Frame(tArray))
                    FramesQ.Enqueue(tArray)
                    ProcessFrame()
                    ' The state returns to idle only after ProcessFrame returns, so the next byte
                    ' must be a SOF or a control byte.
                    GotSOF = False
                    GotCount = False
                End If
            ElseIf GotSOF Then
                ' The byte after SOF is the length. It is stored both as the countdown and as the
                ' first byte of FrameBuffer.
                rcount = b
                '**** Part of the ZWave protocol is that each message sent has the first byte as the length of the message 
                '**** that follows, not including checksum. So this 2nd byte received is usually the length of the message 
                '**** we're receiving. After reading the length of bytes we should read the last byte as the checksum.
                If (gDebug And 64) = 64 Then fDEBUG_ZW_COMM(">>>>>>>>>>> Got Start of Frame, Count=" & rcount.ToString & " <<<<<<<<<<<<")
                FrameBuffer.Add(b)
                GotCount = True
            Else
                ' The Ethernet loop clears GotAck and GotNak before each write, so these flags
                ' reflect the response to the latest transmit.
                If b = ACK Then
                    GotAck = True
                    GotNak = False
                    If (gDebug And 64) = 64 Then fDEBUG_ZW_COMM(">>>>>>>>>>> Got ACK <<<<<<<<<<<<")
                ElseIf b = SOF Then
                    Reset()
                    GotSOF = True
                    If (gDebug And 64) = 64 Then fDEBUG_ZW_COMM(">>>>>>>>>>> Got Start of Frame <<<<<<<<<<<<")
                ElseIf b = NAK Or b = CAN Then
                    GotNak = True
                    GotSOF = False
                    If (gDebug And 64) = 64 Then fDEBUG_ZW_COMM(">>>>>>>>>>> Got NAK or CAN <<<<<<<<<<<<")
                Else                    ' whatever is coming we are ignoring it. Shouldn't happen.
                    If (gDebug And 64) = 64 Then fDEBUG_ZW_COMM(">>>>>>>>>>> Byte Received is 0x" & Hex(b).PadLeft(2, "0"c) & " <<<<<<<<<<<<")
                End If
            End If
        Catch ex As Exception
            ' On any error the partial frame is dropped and the machine returns to idle; the byte
            ' that caused it is not retried.
            Reset()
        End Try
    End Sub

    ''' <summary>
    ''' Entry point of the receive thread. With ThreadLogging on, it registers the thread through
    ''' AddSystemThread when its name is missing or blank; a null name makes Trim throw, and that
    ''' catch registers the thread as well. It then runs the loop for gInterfaceType. An unmatched
    ''' type lets the thread end at once, and RThreadCheck then sees it as not alive.
    ''' </summary>
    Private Sub RThreadProc()
        If ThreadLogging Then
            Try
                Try
                    If System.Threading.Thread.CurrentThread.Name Is Nothing Then
                        AddSystemThread(Thread.CurrentThread)
                    End If
                Catch ex3 As Exception
                    AddSystemThread(Thread.CurrentThread)
                End Try
                Try
                    If Thread.CurrentThread.Name.Trim = "" Then
                        AddSystemThread(Thread.CurrentThread)
                    End If
                Catch ex3 As Exception
                    AddSystemThread(Thread.CurrentThread)
                End Try
            Catch ex2 As Exception
            End Try
        End If
        '*** Now Run the threads
        Select Case gInterfaceType
            Case ZwaveInterfaceType.Ethernet
                RThreadProcBocaEthernet()
            Case ZwaveInterfaceType.Com_USB
                RThreadProcCOMUSB()
            Case ZwaveInterfaceType.COM_USB_HID
                RThreadProcCOMUSBHID()
        End Select

    End Sub

    ''' <summary>
    ''' Restarts the receive thread when it is missing or has stopped, unless PortInitStatus is
    ''' "shutdown" or Z-Wave is not initialized.
    ''' </summary>
    Private Sub RThreadCheck()
        Dim TryRestartThread As Boolean
        If PortInitStatus = "shutdown" Then Return
        TryRestartThread = False

        If Not gZwaveInitialized Then Return

        If RThread Is Nothing Then
            TryRestartThread = True
        Else
            If RThread.IsAlive = False Then
                TryRestartThread = True
            End If
        End If

        If TryRestartThread Then
            WriteMon("Warning", "------------------------------------------------------------------", "")
            WriteMon("Warning", "- Z-Wave Transmit/Receive thread was not running - restarting... -", "")
            WriteMon("Warning", "------------------------------------------------------------------", "")
            '*** Try to start the receive thread if it was not running 
            ExitReceiveThread = False
            RThread = New Thread(AddressOf RThreadProc)
            ' The thread takes HSCulture and a name built from gFriendlyName, or "main" when that
            ' is empty.
            RThread.CurrentCulture = HSCulture
            RThread.Name = "ZWave_Receive_Thread_" & IIf(String.IsNullOrEmpty(gFriendlyName), "main", gFriendlyName)
            RThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Owns the TCP link. It connects, then loops reading bytes into ProcessByte and writing queued
    ''' frames. It rebuilds the connection whenever the link drops or PortInitStatus leaves "ok",
    ''' and returns only when ExitReceiveThread is set.
    ''' </summary>
    Private Sub RThreadProcBocaEthernet()
        ' Declared with upper bound 128, so it holds 129 bytes; reads ask for at most 128.
        Dim RBuf1(128) As Byte
        Dim Numread1 As Integer
        Dim count1 As Integer
        Dim ResetBuf(128) As Byte

        PortInitStatus = ""
        Do 'Loop forever looking for messages.
            Dim need_init As Boolean
            Do 'Loop to reconnect if disconnected.
                If ExitReceiveThread Then Exit Sub ' ShutDown_ZWaveAPI
                Try
                    ' Each connect or reconnect empties TransmitQ, so frames queued for the old
                    ' link are dropped. Any old client is disconnected and closed first.
                    TransmitQ.Clear()
                    If Not client Is Nothing Then
                        Try
                            client.Client.Disconnect(False)
                        Catch ex As Exception
                        Finally
                            client.Close()
                            client = Nothing
                        End Try
                    End If
                    client = New TcpClient(gIPAddress, gEthernetPort)
                    zstream = client.GetStream
                    WriteMon("Z-Wave", "Z-Wave Ethernet at IP " & gIPAddress & ", connected to interface ok.", "")
                Catch ex As Exception
                    WriteMon("Error", "Cannot connect to Z-Wave Ethernet at IP " & gIPAddress & ",will keep re-trying: " & ex.Message, "")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Ethernet Receive thread (Z-Wave) error-1: " & ex.Message)
                    ' A failed connect waits 20 seconds, then ByeBye loops back to check
                    ' ExitReceiveThread and try again.
                    System.Threading.Thread.Sleep(20000)  'Wait 20 seconds before retrying.
                    GoTo ByeBye
                End Try
                Exit Do
ByeBye:
            Loop
            PortInitStatus = "ok"
            ' Once connected, InitProc runs on a thread pool thread with this instance, while this
            ' thread goes on servicing the link.
            ThreadPool.QueueUserWorkItem(AddressOf InitProc, Me)
            Dim nextitem As transmitq_item = Nothing
            Do 'Loop forever transmitting from the queue and processing receives.
                Try
                    ZWave_DoEvents()
                    ' Reconnect when the client is gone, the socket reports disconnected, or an
                    ' error handler below has changed PortInitStatus away from "ok".
                    If client Is Nothing Then
                        need_init = True
                    ElseIf Not client.Connected Or PortInitStatus <> "ok" Then
                        need_init = True
                    Else
                        need_init = False
                    End If
                    If ExitReceiveThread Then Exit Sub ' ShutDown_ZWaveAPI closed the link
                    If need_init Then          'Check that we didn't lose the connection.
                        WriteMon("Warning", "Trying to re-connect to Ethernet interface at IP " & gIPAddress & "...", "")
                        Exit Do 'Resets the communication link.
                    End If

                    'Any data read?
                    If client.Available > 0 Then
                        Numread1 = 0
                        Try
                            Numread1 = zstream.Read(RBuf1, 0, 128) 'N = number of bytes read.
                        Catch ex As Exception
                            WriteMon("Warning", "Could not read from Z-Wave Ethernet at IP " & gIPAddress & ": " & ex.Message, "")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Ethernet Receive thread (Z-Wave) error-3: " & ex.Message)
                        End Try
                        ' Every byte read is passed in order to ProcessByte; any frames left in
                        ' FramesQ are then handed to ProcessFrame.
                        If Numread1 <> 0 Then
                            For count1 = 0 To Numread1 - 1
                                ProcessByte(RBuf1(count1))
                            Next
                        End If
                        If FramesQ.Count > 0 Then
                            ProcessFrame()
                        End If
                    End If
                    ZWave_DoEvents()

                    ' A frame is sent only when no incoming frame has started, so sends do not
                    ' interleave with a frame being received. GotAck and GotNak are cleared first
                    ' so they reflect this write's response.
                    If TransmitQ.Count > 0 And (Not GotSOF) Then
                        Try
                            nextitem = CType(TransmitQ.Dequeue, transmitq_item)
                            GotAck = False
                            GotNak = False
                            zstream.Write(nextitem.buf, 0, nextitem.count)
                            zstream.Flush()
                            ZWave_DoEvents()
                        Catch ex As Exception
                            ' Moving PortInitStatus off "ok" forces a reconnect on the next pass,
                            ' and the rest of the queue is dropped.
                            PortInitStatus = "error sending to Ethernet"
                            WriteMon("Error", "Sending to Ethernet interface at IP " & gIPAddress & ":" & ex.Message, "")
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("Ethernet Receive/Transmit thread (Z-Wave) error-1: " & ex.Message)
                            End If
                            TransmitQ.Clear()
                        End Try
                    Else
                        ' Idle passes sleep 1 ms so the loop does not spin.
                        System.Threading.Thread.Sleep(1) 'Wait around for some data to send.
                        ZWave_DoEvents()
                    End If
                Catch ex As Exception
                    ' Any other error also changes PortInitStatus, which triggers a reconnect on
                    ' the next pass.
                    PortInitStatus = "error in Ethernet recieve"
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Ethernet Receive thread (Z-Wave) error-4: " & ex.Message)
                End Try
            Loop
        Loop
    End Sub

End Class
