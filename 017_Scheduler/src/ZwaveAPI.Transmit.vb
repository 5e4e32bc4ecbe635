Imports Scheduler.Global_Vars
Imports Scheduler.Global_Utils
Imports Scheduler.clsZwave
Imports System.IO.Ports

Partial Public Class ZwaveAPI
    Inherits System.MarshalByRefObject

    '***************************************************
    '* Z-Wave Process for Nodes, Groups and Associationg
    '***************************************************

    'New thread to detect serial events.

    'To request the receive thread to exit

    'These two vars used when SendData must wait for response/ack;
    'message to the code that called SendData

    ' Status's returned in SendData were failing with a timeout
    ' from the SendData method even when the Z-Wave code returned ok.
    ' When the Function_ID_ZW_SendData method is called, it initializes
    ' this var. to Unset and waits up to 1 minute for the var
    ' to be non-Unset before returning.
    ' Code in the _Got_SerialAPI_ApplicationCommandHandler
    ' sets this var when it gets the 0x13 command.
    ' When this var is set in that handler routine, it means
    ' the Z-Wave code has successfully sent the data.

    'Number of the node we're going to send to.
    'Function ID we're going to send

    'Returned transmit status code

    ' Used in routine SendData(bytes)
    ' If this var is no longer ok, the ReceiveMsg thread has issues with
    ' the serial port and the ReceiveMsg thread has stopped.
    ' Otherwise can loop-wait for a response/ack that will not come.

    ' Queue of frames waiting to be sent to the interface

    ' Used in GetControllerInfo and called routines to prevent
    ' Z-Wave data returned to the interface during init being
    ' misinterpreted

    'Used for locking during send abort

    ''' <summary>
    ''' Sends one frame and waits for the controller's ack, then optionally for the node's response,
    ''' and maps the outcome to a transmit status. After sendBusy is set, every return path clears
    ''' it again, including the exception path.
    ''' </summary>
    Private Function SendToInterface_Real(ByVal buf() As Byte, ByVal count As Integer, ByVal wait_for_response As Boolean, ByVal node_id As Integer, ByVal SecondTime As Boolean) As ZW_Constants.ZW_TRANSMIT_STATUS
        Dim ControlByte As Boolean = False
        ' Any status other than exactly "ok" fails at once, before sendBusy is set.
        If PortInitStatus <> "ok" Then
            WriteMon("Warning", "Unable to transmit to Z-Wave as port init status is set to: " & PortInitStatus, "")
            Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
        End If

        sendBusy = True

        If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: STARTING: Transmitting " & (buf.Length).ToString & "(" & count.ToString & ") bytes to node " & node_id.ToString & " and " & IIf(wait_for_response = True, "waiting for a response.", "NOT waiting for a response."))

        Dim RetryCount As Integer = 0

        Retry:
        Try
            RetryCount = RetryCount + 1

            ' The length check keeps the index valid for short frames. A byte 5 of &H98 selects
            ' the secure wait times below.
            If buf.Length > 5 Then If buf(5) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY Then ControlByte = True
            ' These are cleared on every attempt, including NAK retries, so values left from an
            ' earlier send or attempt cannot satisfy the waits. buf must hold at least 3 bytes for
            ' buf(2); a shorter one throws and the send ends as TRANSMIT_COMPLETE_FAIL.
            ResponseStatus = 0
            ResponseReceived = False
            RequestNodeID = node_id
            RequestFunctionID = buf(2)
            SendData_Status = Enum_SendData_Status.Unset
            '---------------------
            'Actually Send the SendData command
            '---------------------
            If Transmit(buf, count) = False Then
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Transmit returned a FALSE.")
                WriteMon("Z-Wave Warning", "A Z-Wave transmission took more than 15 seconds to be handed to the Z-Wave interface - communications could fail.", "")
            End If

            '------------------------------------------------------------------
            'Wait for the Command Acknowledgement from the Z-Wave Controller.  An
            'acknowledgement must be received first from the serial port before
            'transmission occurs.
            '------------------------------------------------------------------
            If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> Waiting for Command Response...")
            '------------------------------------------------------------------
            Dim GotAckTimer As New Stopwatch
            GotAckTimer.Start()
            Dim waitTime As Integer

            If ControlByte Then
                waitTime = gZwave.Protocol_Wait_Secure
            Else
                waitTime = gZwave.Protocol_Wait
            End If
            ' Controller commands (node 0) always use a fixed 2000 ms, whether or not the frame is
            ' secure.
            If node_id = 0 Then waitTime = 2000

SendData_Wait_For_Ack:
            ' GotAck and GotNak are set outside this method. The 1 ms sleep plus DoEvents keeps
            ' this poll from pinning the CPU and keeps the message pump running while it waits.
            Threading.Thread.Sleep(1)
            ZWave_DoEvents()
            If GotAckTimer.ElapsedMilliseconds >= waitTime Then
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Command Acknowledgement not received, aborting the transmission.")
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Command Acknowledgement not received, aborting the transmission.")
                If gLogZWPollErrors Then
                    If node_id > 0 Then
                        WriteMon("Z-Wave", "Warning - failed receiving an interface acknowledgement for transmission to node " & node_id.ToString & " before timeout - the command may not have succeeded.", "")
                    Else
                        WriteMon("Z-Wave", "Warning - failed receiving an interface acknowledgement for a controller command before timeout - the command may not have succeeded.", "")
                    End If
                End If
                ' A timeout to a battery or non-listening node only timestamps that node. Only a
                ' timeout to other nodes raises NotGettingAcks.
                If Is_Battery_or_Non_Listener(node_id) Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData(1): zwNonListenerFail starting timeout for non-listner device")
                    zwNonListenerFail(node_id) = Now
                Else
                    NotGettingAcks = True
                End If
                FUNC_ID_ZW_SEND_DATA_ABORT()
                sendBusy = False
                Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
            End If
            ' The loop also ends when PortInitStatus stops being "ok", so the method does not spin
            ' for an ack that can no longer arrive. In that case neither flag is set and the send
            ' ends as TRANSMIT_COMPLETE_FAIL.
            If GotAck = False And GotNak = False And PortInitStatus = "ok" Then GoTo SendData_Wait_For_Ack
            If GotAck = False And GotNak = False Then
                sendBusy = False
                Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
            End If
            ' Any ack or NAK clears the flag raised by an earlier timeout.
            NotGettingAcks = False                              ' Turn off flag

            If GotAck Then
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Controller Acknowledgement Received")
            ElseIf GotNak Then
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Controller NEGATIVE Acknowledgement Received")
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Controller NEGATIVE Acknowledgement Received")
                ' RetryCount is incremented at the top of Retry, so a frame is transmitted at most
                ' 5 times, with 300 ms between attempts. A NAK during the response wait below uses
                ' the same counter.
                If RetryCount >= 5 Then
                    sendBusy = False
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Controller NEGATIVE Acknowledgement Received too many times, returning error")
                    Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
                Else
                    Threading.Thread.Sleep(300)
                    GoTo Retry
                End If
            End If
            '------------------------------------------------------------------

            If wait_for_response = True Then
                '------------------------------------------------------------------
                'Wait for the Command Response from the other Z-Wave Node
                '------------------------------------------------------------------
                'Have received the Ack back so now will send the command.
                'After sending the command, now wait for a command response.
                '
                'Similar to Function_ID_ZW_Send command above.  Have to wait
                'for a Controller Acknowledgment in the proc Got_SerialAPI_ApplicationCommandHandler
                'which will indicate the status z-wave code got the data.
                '
                'But above 13PDU's noted data is processed by the z-wave chip differently
                'if response is required.  Can be returned very quickly (as in under 20 milliseconds).
                '------------------------------------------------------------------
                If ControlByte Then
                    waitTime = gZwave.Response_Wait_Secure
                Else
                    waitTime = gZwave.Response_Wait
                End If
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Waiting for command response...")
                If GotAckTimer Is Nothing Then GotAckTimer = New Stopwatch
                ' Restarted so the response timeout is measured from the ack, not from the
                ' transmit.
                GotAckTimer.Reset()
                GotAckTimer.Start()

SendData_Wait_For_Response:
                If GotNak Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: NAK Received")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: NAK Received")
                    If RetryCount >= 5 Then
                        sendBusy = False
                        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Aborting send do to too many NAK's")
                        Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
                    Else
                        Threading.Thread.Sleep(300)
                        GoTo Retry
                    End If
                End If

                Threading.Thread.Sleep(1)
                ZWave_DoEvents()
                If GotAckTimer.ElapsedMilliseconds >= waitTime Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Response not received before timeout - aborting transmission.")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Response not received before timeout - aborting transmission.")
                    ' Converts waitTime from milliseconds for the log text, e.g. 5000 gives 5
                    ' seconds.
                    Dim WaitTimer As New TimeSpan(0, 0, 0, 0, waitTime)
                    ' Timeout warnings are logged only when the caller marks this as the second
                    ' attempt and poll-error logging is on.
                    If SecondTime And gLogZWPollErrors Then WriteMon("Warning", "Aborting Z-Wave send, taking too long to send command to node " & node_id.ToString & " waited " & WaitTimer.TotalSeconds.ToString & " seconds", "")
                    '------------------------------------------------------------------
                    ' Added 7/31/2011 to abort a send in case no response is received
                    ' Turn off if too intermittant in missing responses.
                    FUNC_ID_ZW_SEND_DATA_ABORT()
                    ' End add
                    '------------------------------------------------------------------
                    If Is_Battery_or_Non_Listener(node_id) Then
                        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData(2): zwNonListenerFail starting timeout for non-listner device")
                        zwNonListenerFail(node_id) = Now
                    End If
                    sendBusy = False
                    Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
                End If
                ' Success alone does not end the wait, because a response must still arrive. Only
                ' a received response, a Failure status or the timeout leaves this loop.
                If ResponseReceived = False And (SendData_Status = Enum_SendData_Status.Unset Or SendData_Status = Enum_SendData_Status.Success) Then GoTo SendData_Wait_For_Response
                '---------------------
                ' 3/5/2010 success meant that the interface is participating in sending the packet.  but, a response had to be received.
                ' if the interface fails then no packet is transmitted (probably) - so, code back as a failure
                ' for now at least until I find out a different return code to look for.
                '---------------------
                If SendData_Status = Enum_SendData_Status.Failure Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData(2B): SendData STATUS indicates failure for interface transmission.")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData(2B): SendData STATUS indicates failure for interface transmission.")
                    If SecondTime And gLogZWPollErrors Then WriteMon("Warning", "Z-Wave transmission failed (" & IIf(node_id = 0, "Controller Command", node_id.ToString) & ") due to network jam or some other issue preventing radio transmission.", "")
                    FUNC_ID_ZW_SEND_DATA_ABORT()
                    sendBusy = False
                    Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
                End If
                '------------------------------------------------------------------
                If ResponseStatus = 1 Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Got Response in SendData, ERROR no ACK received")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Got Response in SendData, ERROR no ACK received")
                    sendBusy = False
                    Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_NO_ACK
                ElseIf ResponseStatus = 0 Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Got Response in SendData, Successful")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Got Response in SendData, Successful")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Send to node " & node_id.ToString & " took " & GotAckTimer.ElapsedMilliseconds.ToString & " milliseconds")
                    sendBusy = False
                    Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_OK
                ElseIf ResponseStatus = 2 Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Got Response in SendData, ERROR-Transmit Error")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Got Response in SendData, ERROR-Transmit Error")
                    sendBusy = False
                    Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
                ElseIf ResponseStatus = &H3 Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Got Response in SendData, ERROR-Transmit Error (Busy)")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Got Response in SendData, ERROR-Transmit Error (Busy)")
                    sendBusy = False
                    Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_ROUTING_NOT_IDLE
                ElseIf ResponseStatus = &H4 Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Got Response in SendData, ERROR-Transmit Complete, No Route Found")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Got Response in SendData, ERROR-Transmit Complete, No Route Found")
                    sendBusy = False
                    Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_NOROUTE
                ElseIf ResponseStatus = 129 Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Got Response in SendData, Node information was not received")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Got Response in SendData, Node information was not received")
                    sendBusy = False
                    Return ResponseStatus
                Else
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Got Response in SendData, unknown response code " & ResponseStatus.ToString)
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Got Response in SendData, unknown response code " & ResponseStatus.ToString)
                    sendBusy = False
                    Return ResponseStatus
                End If
            Else
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> SendData: Response not required, Successful")
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> SendData: Response not required, Successful")
                sendBusy = False
                Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_OK
            End If

        Catch ex As Exception
            ' Exceptions during shutdown are not logged, but the send still returns a failure.
            If Not gStartShutdown Then WriteMon("Error", "In Z-Wave SendData: " & ex.Message, "")
            sendBusy = False
            Return ZW_Constants.ZW_TRANSMIT_STATUS.TRANSMIT_COMPLETE_FAIL
        End Try
    End Function

    ''' <summary>
    ''' Asks the controller to abort the current send. It is skipped when the port is not "ok",
    ''' because no ack could come back.
    ''' </summary>
    Private Sub FUNC_ID_ZW_SEND_DATA_ABORT()
        If PortInitStatus <> "ok" Then
            If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Not sending Z-Wave about since interface is currently down, status: " & PortInitStatus)
            Exit Sub
        End If

        '------------------------------------------------------------------
        'LOAD UP A BUFFER WITH THE INFORMATION THAT WE NEED TO SEND SERIAL
        'PORT.
        '------------------------------------------------------------------
        Dim sendBUF(2) As Byte
        sendBUF(0) = 3
        sendBUF(1) = 0 'nodeid  (not required for function ID_ZW_SEND_DATA_ABORT)
        sendBUF(2) = ZW_Constants.FUNC_ID.FUNC_ID_ZW_SEND_DATA_ABORT

        'only allow 1 send to occur at a time
        If FUNC_ID_ZW_SEND_DATA_ABORT_Lock Is Nothing Then FUNC_ID_ZW_SEND_DATA_ABORT_Lock = New Queue
        ' Serialises aborts. Every Exit Sub inside this block still releases the lock.
        SyncLock (FUNC_ID_ZW_SEND_DATA_ABORT_Lock)
            If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> FUNC_ID_ZW_SEND_DATA_ABORT: STARTING")
            Try
                RequestNodeID = 0
                RequestFunctionID = sendBUF(2)
                SendData_Status = Enum_SendData_Status.Unset

                'Abort screws up the receive thread so reset it BEFORE
                'the abort.
                Reset()

                If Transmit(sendBUF, sendBUF.Length) = False Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Transmit returned a FALSE in FUNC_ID_ZW_SEND_DATA_ABORT")
                End If

                '------------------------------------------------------------------
                'Wait for the Command Acknowledgement from the Z-Wave Controller.  An
                'acknowledgement must be received first from the serial port before
                'transmission occurs.
                '------------------------------------------------------------------
                If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> Waiting for Command Response (FUNC_ID_ZW_SEND_DATA_ABORT)...")
                '------------------------------------------------------------------
                Dim GotAckTimer As New Stopwatch
                GotAckTimer.Start()
                Dim waitTime As Integer

                waitTime = gZwave.Protocol_Wait

                'naturally abort might need an ack

FUNC_ID_ZW_SEND_DATA_ABORT_Wait_For_Ack:
                ' This loop does not check PortInitStatus, so it always runs until an ack, a NAK
                ' or Protocol_Wait.
                Threading.Thread.Sleep(10)
                ZWave_DoEvents()
                If GotAckTimer.ElapsedMilliseconds >= waitTime Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> FUNC_ID_ZW_SEND_DATA_ABORT: Command Acknowledgement not received, aborting the transmission.")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> FUNC_ID_ZW_SEND_DATA_ABORT: Command Acknowledgement not received, aborting the transmission.")
                    ' GotSOF is cleared on this timeout so a partly received frame does not carry
                    ' over.
                    GotSOF = False
                    NotGettingAcks = True
                    Exit Sub
                End If
                If GotAck = False And GotNak = False Then GoTo FUNC_ID_ZW_SEND_DATA_ABORT_Wait_For_Ack
                NotGettingAcks = False                              ' Turn off flag

                If GotAck Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> FUNC_ID_ZW_SEND_DATA_ABORT: Controller Acknowledgement Received")
                    GotAckTimer.Reset()
                    GotAckTimer.Start()
FUNC_ID_ZW_SEND_DATA_ABORT_Wait_For_Response:
                    Threading.Thread.Sleep(10)
                    ZWave_DoEvents()
                    ' The wait for the abort's own response is fixed at 4000 ms, not taken from
                    ' gZwave settings.
                    If GotAckTimer.ElapsedMilliseconds > 4000 Then
                        If gLogZWPollErrors Then WriteMon("ERROR", "Timeout waiting for send abort to complete", "")
                        Exit Sub
                    End If
                    If ResponseReceived Then
                        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Send abort status received.")
                    Else
                        GoTo FUNC_ID_ZW_SEND_DATA_ABORT_Wait_For_Response
                    End If
                ElseIf GotNak Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("--------------> FUNC_ID_ZW_SEND_DATA_ABORT: Controller NEGATIVE Acknowledgement Received")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW_RAW("--------------> FUNC_ID_ZW_SEND_DATA_ABORT: Controller NEGATIVE Acknowledgement Received")
                Else
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("No Response to SEND DATA ABORT command")
                End If

            Catch ex As Exception
                If Not gStartShutdown Then
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Exception in FUNC_ID_ZW_SEND_DATA_ABORT: " & ex.Message)
                    WriteMon("Error", "In Z-Wave Function 'Send Abort': " & ex.Message, "")
                End If
            End Try

        End SyncLock
    End Sub

    ''' <summary>
    ''' True only means the frame was added to TransmitQ, not that it reached the port. So Transmit
    ''' returns False here only when Enqueue throws.
    ''' </summary>
    Private Function SerialOut(ByVal buf() As Byte, ByVal count As Integer) As Boolean
        'Purpose: Send a message on the serial port.
        '   Input: An array of data bytes.
        '  Output: none
        'Comments: The data is the message from the serial port NOT including the Start of Frame (0x01)
        '          or Checksum (0xxx).
        '          Places the data at the end of the TransmitQ.  That queue should always have
        '          a client to process it.  See proc SerialTransmitThread.
        Try
            Dim q As New transmitq_item
            q.buf = buf
            q.count = count
            TransmitQ.Enqueue(q)
            Return True
        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception sending a frame to the Z-Wave interface: " & ex.Message, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the wire frame as SOF, then the count data bytes, then the checksum. ReDim takes an
    ''' upper bound, so a 3-byte buffer gives a 6-element array: SOF at 0, data at 1 to 3, checksum
    ''' at 4. Only the first count + 2 = 5 bytes are handed on. CopyTo copies all of buf, so buf
    ''' longer than count + 2 throws and Transmit returns False.
    ''' </summary>
    Private Function Transmit(ByVal buf() As Byte, ByVal count As Integer) As Boolean
        Dim sendMessage(0) As Byte

        Try
            'Verify the thread that receives the messages is running.
            'It is put to sleep when no data transfers are in progress
            'as that is when the EiiCoreX51 throws the dreaded System Exception.
            RThreadCheck()

            'Build the frame to transmit which is:
            '       SOF... 1    byte = &H01
            '       Data... <count> bytes
            '       CheckSum... 1    byte
            ReDim sendMessage(count + 2)
            'put in the SOF
            sendMessage(0) = &H1
            'put in the data
            buf.CopyTo(sendMessage, 1)
            'put in the checksum
            sendMessage(count + 1) = ComputeCheckSum(buf, 0, count)

            'Send data to Serial Port
            Transmit = SerialOut(sendMessage, count + 2)

        Catch ex As Exception
            If (gDebug And &H40) = &H40 Then fDEBUG_ZW("Exception in Transmit: " & ex.Message)
            WriteMon("Z-Wave Error", "Exception in transmit: " & ex.Message, "")
            Transmit = False
        End Try
    End Function

    ''' <summary>
    ''' Reads init data, then protocol info for each existing node, then application node info and
    ''' the memory ID. GettingControllerInfo stays True for the whole read and is cleared on every
    ''' return.
    ''' </summary>
    Public Function GetControllerInfo() As Boolean
        If (gDebug And &H40) = &H40 Then fDEBUG_ZW(" ")
        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("PROCEDURE: GetControllerInfo - START")
        If (gDebug And &H40) = &H40 Then fDEBUG_ZW(" ")
        GettingControllerInfo = True

        'Get general information
        mvarProcessedInitData = False
        ' The init-data request is tried twice before giving up.
        If Not FUNC_ID_SERIAL_API_GET_INIT_DATA(0) Then
            If Not FUNC_ID_SERIAL_API_GET_INIT_DATA(0) Then
                WriteMon("Warning", "In Z-Wave init(A), no response getting initialization information.", "")
                GettingControllerInfo = False
                Return False
            End If
        End If
        'Wait until FUNC_ID_SERIAL_API_GET_INIT_DATA is processed in _Got_SerialAPI_Get_Init_Data.
        'Changed from Do while loop in this proc.  Since this proc can take
        'a very long time due to network traffic, the loop in this proc was causing
        'long delays when the proc was getting called from the GUI.
        If Not mvarProcessedInitData Then
            Dim lProcessedInitDataTimer As New Stopwatch
            lProcessedInitDataTimer.Start()
            ' Waits up to 30 s for the init data to be processed elsewhere.
            Do
                ZWave_DoEvents()
                Threading.Thread.Sleep(1)
            Loop Until mvarProcessedInitData Or lProcessedInitDataTimer.ElapsedMilliseconds > 30000
        End If

        'Cannot process the info because we don't have it, yet.
        If Not mvarProcessedInitData Then
            WriteMon("Warning", "In Z-Wave init(B), no response getting initialization information.", "")
            GettingControllerInfo = False
            Return False
        End If

        ' Index 0 is skipped; nodes are read from 1 to UBound. ZWNodes must be allocated by now,
        ' since UBound throws on Nothing and nothing here catches it.
        For NodeIndex As Integer = 1 To UBound(ZWNodes)
            If ZWNodes(NodeIndex).Exists Then
                FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO(NodeIndex)
            End If
        Next NodeIndex
        FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION(1, 2, 0)
        FUNC_ID_MEMORY_GET_ID()
        GettingControllerInfo = False
        ' True once init data arrived. The per-node and later calls do not change the result.
        Return True
    End Function

    Public Sub EraseController(Optional ByVal Name As String = "")
        If String.IsNullOrEmpty(Name) Then
            WriteMon("Z-Wave", "Z-Wave Interface has been reset to its defaults", "")
        Else
            WriteMon("Z-Wave", "Z-Wave Interface " & Name & " has been reset to its defaults", "")
        End If
        ' Controller info is read again right after the default reset, so the node list matches
        ' the erased controller.
        Me.FUNC_ID_ZW_SET_DEFAULT()
        GetControllerInfo()
    End Sub

    Private Sub ControllerModeProc()

        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("-- GetControllerInfo called from ControllerModeProc")
        GetControllerInfo()
        'After doing above, this event can be used to bring the user back to the GUI.
        m_resetstatus = reset_status_values.RESET_COMPLETE
        ResponseReceived = True
    End Sub

    Private Sub ControllerInfoProc()
        ResetNodes()
        ' Learn mode is switched off only on Serial API version 4 or later.
        If SerialAPIVersion >= 4 Then
            FUNC_ID_ZW_SET_LEARN_MODE(ZW_Constants.Replicate_Mode_Values.LEARN_MODE_OFF)
        End If
        ' REPLICATION_LEARNED is set before the info reload and REPLICATION_DONE only after it, so
        ' DONE means the node list is current.
        m_replicationStatus = replication_status_values.REPLICATION_LEARNED
        'Wasn't finished in other place.
        wait(4)
        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("-- GetControllerInfo called from ControllerInfoProc")
        GetControllerInfo()
        'Make sure GetControllerInfo is done being processed.
        m_replicationStatus = replication_status_values.REPLICATION_DONE
    End Sub

    Private Sub ReplicationSendCompleteProc(ByVal state As Object)
        ' the point of receiving a SEND_DATA_COMPLETE does not mean that the send is no longer in progress
        ' AFAIK it simply means that the Z-Wave chip is no longer transmitting.
        FUNC_ID_ZW_ADD_NODE_TO_NETWORK__Replication(ZW_Constants.new_node_values.ADD_NODE_STOP, False)
        ' DONE is set only after the add-node stop call returns.
        m_replicationStatus = replication_status_values.REPLICATION_DONE
    End Sub

    Public Sub ShutDown_ZWaveAPI()
        If gInterfaceType = ZwaveInterfaceType.BOCA_ETHERNET Then
            Try
                ExitReceiveThread = True : If client IsNot Nothing Then client.Close() ' the receive thread ends (RThreadProcBocaEthernet)
                If RThread IsNot Nothing AndAlso RThread.IsAlive AndAlso RThread IsNot Threading.Thread.CurrentThread Then RThread.Join(2000)
            Catch bocaex As Exception
            End Try
        Else
            Try
                ' Each close step swallows its own exception so the remaining steps and the
                ' Initialized reset still run.
                If D2XX_Unit_NET.FT_Handle <> -1 Then D2XX_Unit_NET.FT_Close(D2XX_Unit_NET.FT_Handle)
            Catch ex As Exception
            End Try

            Try
                If Not RThread Is Nothing Then
                    If RThread.IsAlive Then
                        ' The receive thread is only asked to exit. This loop then waits a fixed
                        ' 1000 ms (100 × 10 ms) whether or not the thread has stopped.
                        ExitReceiveThread = True
                        Dim myTime As Integer = Nothing
                        Do
                            Threading.Thread.Sleep(10)
                            ZWave_DoEvents()
                            myTime = myTime + 10
                        Loop While myTime < 1000
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
        ' Reached on both interface types, even when a close step threw.
        Initialized = False

    End Sub

    Public Function ReloadNodesFromInterface() As String
        If (gDebug And &H40) = &H40 Then fDEBUG_ZW("-- GetControllerInfo called from ReloadNodesFromInterface")
        ' Only queues the reload. The empty string is returned before the node list has been
        ' refreshed.
        gZwave.GetControllerInfoQueued()

        Return ""

    End Function
End Class
