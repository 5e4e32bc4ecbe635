' Sends raw Z-Wave frames to nodes and returns their reply bytes, with two version queries built
' on top. Get_Version_Real and Get_CC_Version_Real build a version frame and choose a security
' mode. With NoQueue set they call SendRawBytesLocal directly on the calling thread; otherwise
' they go through SendRawBytes, which puts an entry on zwCmdQ and polls it until it completes.
' SendRawBytesLocal decides between secure and unsecured sending, clears the matching report
' buffer before it transmits, and then reads the reply from that buffer. A failure comes back
' either as Nothing or as the five ASCII bytes of "ERROR", and callers test for both before they
' parse anything.
Option Strict Off
Option Explicit On

Imports Scheduler.Classes
Imports Zensys.ZWave

Partial Public Class clsZwave
    Inherits MarshalByRefObject
    ' Private Const SWITCHED_ON As Integer = 255  ' declared in clsZwave.vb

    Public Function Get_Version_Real(ByRef dv As DeviceClass, Optional ByVal NoQueue As Boolean = False) As String

        ' Queries a node's library and application version and stores it as text on dv. Returns an
        ' empty string when the device lacks the version class, the send fails, no reply arrives
        ' or anything throws.
        Dim command() As Byte = Nothing

        Dim localresponse() As Byte = Nothing

        ' We don't care which instance we have here, so ignore it.
        ' So, check to see if this device has the COMMAND_CLASS_VERSION.
        ' If not, just return
        If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION) = False Then
            ' This check runs before any frame is built, so devices without the version class
            ' never cause radio traffic.
            Return ""
        End If

        Try
            command = Zensys.ZWave.FrameGenerator.Zw_VersionGetFrame()

            Dim lSecTrans As ZWSecureTrans
            ' lSecTrans starts as Undefined so that SendRawBytesLocal makes its own secure or
            ' unsecured choice from the device's class list. Only the manufacturer ID test below
            ' overrides that choice.
            lSecTrans = ZWSecureTrans.Undefined

            ' A manufacturer ID of 59 forces secure sending, whatever the device's class flags
            ' would have chosen.
            If dv.zwave_MFG_ID = 59 Then
                lSecTrans = ZWSecureTrans.Secure
            End If

            ' NoQueue skips zwCmdQ and transmits on the calling thread. The queued path instead
            ' blocks inside SendRawBytes for up to ten seconds.
            If NoQueue Then
                ' The last byte array is passed as MoreMatch, so the report buffer only yields a
                ' reply that carries that extra byte.
                If SendRawBytesLocal(localresponse, dv.zwave_nodeid, command, command.Length, True, CommandClasses.Types.COMMAND_CLASS_VERSION, New Byte() {&H12}, lSecTrans) = False Then
                    Return ""
                End If
            Else
                localresponse = gZwave.SendRawBytes(dv.zwave_nodeid, command, command.Length, True, CommandClasses.Types.COMMAND_CLASS_VERSION, New Byte() {&H12}, lSecTrans)
            End If
            ' The reply is Nothing when the queued call timed out or the entry never received
            ' response bytes.
            If localresponse Is Nothing Then Return ""
            ' SendRawBytesLocal signals failure by storing the ASCII bytes of "ERROR" as its
            ' result. A five-byte reply is therefore compared with that text before any field is
            ' read.
            If localresponse.Length = 5 And System.Text.Encoding.Default.GetString(localresponse) = "ERROR" Then Return ""

            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("Node " & dv.zwave_nodeid.ToString & " version bytes: " & Hex(localresponse(3)) & "-" & Hex(localresponse(4)) & "-" & Hex(localresponse(5)) & "-" & Hex(localresponse(6)))
            End If

            Dim version As String
            ' Bytes 3 and 4 form the library part and bytes 5 and 6 form the application part. For
            ' example, a reply holding 3, 52, 1, 2 at those positions yields "Lib: 3.52 App: 1.2".
            version = "Lib: " & localresponse(3).ToString & "." & localresponse(4).ToString & " App: " & localresponse(5).ToString & "." & localresponse(6).ToString

            dv.ZWave_Node_Version = version
            ' Saving is best effort: a save failure is swallowed, and the version text is still
            ' kept on dv and returned.
            Try
                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
            Catch ex As Exception
            End Try

            Return version
        Catch ex As Exception
        End Try

        ' Reached only after an exception inside the Try, such as a reply too short to reach index
        ' 6.
        Return ""

    End Function

    ''' <summary>
    ''' Asks a node which version of command class CC it implements and returns that version byte.
    ''' It returns 0 when the device has no version class at all, so the query could not be asked.
    ''' It returns SWITCHED_ON when no usable reply is obtained, so callers can tell the two cases
    ''' apart. For the multi-instance class it also sets or clears a flag bit in dv.misc and saves
    ''' the device.
    ''' </summary>
    Public Function Get_CC_Version_Real(ByRef dv As DeviceClass, ByVal CC As CommandClasses.Types, Optional ByVal NoQueue As Boolean = False) As Byte

        Dim command() As Byte = Nothing

        Dim localresponse() As Byte = Nothing

        ' We don't care which instance we have here, so ignore it.
        ' So, check to see if this device has the COMMAND_CLASS_VERSION.
        ' If not, just return
        If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION) = False Then
            Return 0
        End If

        Try
            ' The frame names the class being asked about, and the reply echoes that class byte,
            ' which the check below relies on.
            command = Zensys.ZWave.FrameGenerator.Zw_VersionCommandClassGetFrame(CByte(CC))

            Dim lSecTrans As ZWSecureTrans
            lSecTrans = ZWSecureTrans.Undefined

            ' Same manufacturer-ID override as in the node version query.
            If dv.zwave_MFG_ID = 59 Then
                lSecTrans = ZWSecureTrans.Secure
            End If

            If NoQueue Then
                If SendRawBytesLocal(localresponse, dv.zwave_nodeid, command, command.Length, True, CommandClasses.Types.COMMAND_CLASS_VERSION, New Byte() {&H14}, lSecTrans) = False Then
                    Return CType("", Byte)
                End If
            Else
                localresponse = gZwave.SendRawBytes(dv.zwave_nodeid, command, command.Length, True, CommandClasses.Types.COMMAND_CLASS_VERSION, New Byte() {&H14}, lSecTrans)
            End If
            ' Each of these rejections returns SWITCHED_ON rather than 0, so they read as a failed
            ' reply and not as a missing version class.
            If localresponse Is Nothing Then Return SWITCHED_ON
            If localresponse.Length = 5 And System.Text.Encoding.Default.GetString(localresponse) = "ERROR" Then Return SWITCHED_ON
            ' The reply must reach index 3, where the version byte sits.
            If localresponse.Length < 4 Then Return SWITCHED_ON
            ' Byte 2 must echo the requested class; otherwise the buffer handed back a report
            ' about a different class.
            If localresponse(2) <> CByte(CC) Then Return SWITCHED_ON

            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("Node " & dv.zwave_nodeid.ToString & " " & CC.ToString & " version is: " & localresponse(3).ToString)
            End If

            ' Set the bit based on the version returned by the node.
            If CC = CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE Then
                ' The bit is set for a version above 1 and cleared for 1 or 0, so it always
                ' matches the latest reply. For example, a reply of 2 turns bit &H100000 on and a
                ' reply of 1 turns it off.
                If localresponse(3) > 1 Then
                    dv.misc = dv.misc Or &H100000
                Else
                    dv.misc = dv.misc And Not &H100000
                End If
                ' The device is saved only in the multi-instance branch, because only that branch
                ' changes dv.
                Try
                    SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                Catch ex As Exception
                End Try
            End If

            ' Returns byte 3 unchanged; a node reporting version 3 of CC yields 3.
            Return localresponse(3)
        Catch ex As Exception
        End Try

        Return SWITCHED_ON

    End Function

    ''' <summary>
    ''' Queues a raw-bytes command on zwCmdQ. When wait_for_data_response is True, it blocks until
    ''' the entry's completed flag is set or ten seconds pass. The result is whatever
    ''' NodeInfo.response_bytes holds at that moment, which may be Nothing after a timeout or when
    ''' no wait was requested. Callers must therefore test for Nothing as well as for the "ERROR"
    ''' bytes.
    ''' </summary>
    Public Function SendRawBytes(ByVal nodeid As Integer, ByVal byteData() As Byte, ByVal Length As Integer, ByVal wait_for_data_response As Boolean, ByVal Func_ID As Integer, ByVal MoreMatch() As Byte, Optional ByVal Secure As ZWSecureTrans = ZWSecureTrans.Undefined) As Byte()
        Dim NodeInfo As New zwque_entry

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW_RAW("SEND RAW BYTES, nodeid: " & nodeid.ToString)
        End If

        Try
            NodeInfo.command_type = command_type_values.SEND_RAW_BYTES
            NodeInfo.nodeid = nodeid
            NodeInfo.data_bytes = byteData
            NodeInfo.data_length = Length
            NodeInfo.wait = wait_for_data_response
            ' No device is attached to the entry; the target is identified only by the node ID.
            NodeInfo.dv = Nothing
            NodeInfo.Secure = Secure
            NodeInfo.Func_ID = Func_ID
            NodeInfo.MoreMatch = MoreMatch

            ' The debug write has its own Try, so a failure while building the log line cannot
            ' stop the command from being queued.
            Try
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW_THREAD("Thread zwQ: " & System.Threading.Thread.CurrentThread.Name & " (" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & NodeInfo.command_type.ToString & " command from SendRawBytes for node " & NodeInfo.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
                End If
            Catch ex As Exception
            End Try

            ' The entry is enqueued only after every field is filled in, because it can be taken
            ' from the queue as soon as it is added.
            zwCmdQ.Enqueue(NodeInfo)

            If wait_for_data_response Then
                Dim wait_watch As New Stopwatch
                wait_watch.Start()
                ' Polls every 10 ms and calls ZWave_DoEvents between checks; the stopwatch caps
                ' the wait at 10000 ms. For example, a completion after 230 ms ends the loop on
                ' roughly the 23rd pass.
                Do While True
                    If NodeInfo.completed Then
                        Exit Do
                    End If
                    System.Threading.Thread.Sleep(10)
                    ZWave_DoEvents()
                    If wait_watch.ElapsedMilliseconds >= 10000 Then
                        Exit Do
                    End If
                Loop
            End If
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' A thread abort is caught by the previous clause without logging. Any other exception
            ' is logged here, and the method still returns the entry's current response bytes.
            WriteMon("Error", "Z-Wave SendRawBytes failed, " & ex.Message, "")
        End Try
        Return NodeInfo.response_bytes
    End Function

    ''' <summary>
    ''' Queues one frame for a list of nodes passed as a string and returns at once, without waiting
    ''' for the entry to be processed. The returned flag is the entry's response_boolean as it
    ''' stands right after enqueueing. An empty or Nothing list returns False and queues nothing.
    ''' </summary>
    Public Function SendRawBytesMulti(ByVal NodeList As String, ByVal byteData() As Byte, ByVal Length As Integer, ByVal NoSingleCasts As Boolean) As Boolean
        Dim NodeInfo As New zwque_entry

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW_RAW("SEND RAW BYTES MULTICAST, nodeid: " & NodeList)
        End If
        If String.IsNullOrEmpty(NodeList) Then
            Return (False)
        End If
        Try
            NodeInfo.command_type = command_type_values.SEND_RAW_BYTES_MULTI
            ' The node ID is 0 because the targets travel in data_string rather than as a single
            ' node ID.
            NodeInfo.nodeid = 0
            NodeInfo.data_string = NodeList
            NodeInfo.data_bytes = byteData
            NodeInfo.data_length = Length
            ' The brightness field is reused as a flag here: 1 when NoSingleCasts is requested and
            ' 0 otherwise.
            NodeInfo.brightness = 0
            If NoSingleCasts Then
                NodeInfo.brightness = 1
            End If
            NodeInfo.dv = Nothing

            Try
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW_THREAD("Thread zwQ: " & System.Threading.Thread.CurrentThread.Name & " (" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & NodeInfo.command_type.ToString & " command from SendRawBytesMulti for node " & NodeInfo.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
                End If
            Catch ex As Exception
            End Try

            zwCmdQ.Enqueue(NodeInfo)

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            WriteMon("Error", "Z-Wave SendRawBytesMulti failed, " & ex.Message, "")
        End Try
        Return (NodeInfo.response_boolean)
    End Function

    ''' <summary>
    ''' Transmits a frame on the calling thread and, when wait_response is set, reads the reply into
    ''' Results. It returns True on success. On a send or reply failure it returns False with
    ''' Results holding the "ERROR" bytes. The early exits for an uninitialized stack or Nothing
    ''' data return False with Results left as Nothing. byteData(0) is read as the command class and
    ''' byteData(1) as the command code, so the frame must be at least two bytes long.
    ''' </summary>
    Friend Function SendRawBytesLocal(ByRef Results() As Byte, ByVal nodeid As Integer, ByVal byteData() As Byte, ByVal Length As Integer, ByVal wait_response As Boolean, ByVal Func_ID As Integer, ByVal MoreMatch() As Byte, Optional ByVal Secure As ZWSecureTrans = ZWSecureTrans.Undefined) As Boolean
        Dim z As Integer
        Dim devcode As Byte
        ' Results is cleared first, so no stale array from the caller survives an early exit.
        Results = Nothing

        If gZwaveInitialized = False Then
            Return False
        End If

        If byteData Is Nothing Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("Data to send in SendRawBytesLocal is NOTHING")
            End If
            Return False
        End If

        Dim class_type As CommandClasses.Types = CType(0, CommandClasses.Types)    '0x20 = basic
        ' The frame's first byte decides which report buffer is cleared and read, and whether the
        ' security rules below apply.
        class_type = CType(byteData(0), CommandClasses.Types)
        ' The second byte matters only for frames of the security class.
        devcode = byteData(1)
        Dim dv As Classes.DeviceClass = Nothing

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW_RAW("   Sending message to node " & nodeid.ToString & ", Class=" & class_type.ToString & ", Data=" & ZwaveAPI.Debug_Frame(byteData))
        End If

        ' Only an Undefined mode is resolved here; an explicit Secure or UnSecured from the caller
        ' is used as given.
        If Secure = ZWSecureTrans.Undefined Then

            ' The default is unsecured, so an unknown node or a failed lookup falls back to a
            ' plain send.
            Secure = ZWSecureTrans.UnSecured

            Try
                ' Node IDs of 0 or below skip the device lookup and stay unsecured.
                If nodeid > 0 Then
                    dv = Find_First_Device_Using_ZWave_NodeID(nodeid)
                End If
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv IsNot Nothing Then
                ' So, check to see if this device has the COMMAND_CLASS_SECURITY.
                If dv.ZWave_CheckClass(CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                    ' Security-class frames are sent secure only for command codes 2 and 3; any
                    ' other security-class command goes out unsecured.
                    If class_type = CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                        ' Only send these packets secure
                        Select Case devcode
                            Case 2
                                Secure = ZWSecureTrans.Secure
                            Case 3
                                Secure = ZWSecureTrans.Secure
                        End Select
                    Else
                        ' For every other class, the device's per-class secure flag decides the
                        ' mode.
                        If dv.ZWave_CheckClass_Secure(CType(byteData(0), CommandClasses.Types)) Then
                            Secure = ZWSecureTrans.Secure
                        End If
                    End If
                End If
            End If

        End If

        Try
            Dim iface As ZwaveAPI = Nothing

            If Secure = ZWSecureTrans.Secure Then

                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW_RAW("++++++++++++++++++++++++++++++++")
                End If
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW_RAW("   Sending SECURE message to node " & nodeid.ToString & ", Class=" & class_type.ToString & ", Data=" & ZwaveAPI.Debug_Frame(byteData))
                End If
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW_RAW("++++++++++++++++++++++++++++++++")
                End If

                ' The buffer matching the frame's class is cleared before sending, so a reply left
                ' over from an earlier exchange cannot be returned as this one's answer.
                If class_type = CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                    ZwaveAPI.ClearSecureReportBuf()
                Else
                    ZwaveAPI.ClearReportBuf()
                End If

                ' The interface is chosen by node ID. If none is operational, nothing is
                ' transmitted and the call fails with the "ERROR" bytes.
                iface = GetInterfaceZWAPI(nodeid)
                If iface Is Nothing Then
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                        fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (SEND BYTES LOCAL SECURE) because the requested Z-Wave interface is not operational.")
                    End If
                    WriteMon("Error", "BravoBex cannot handle a Z-Wave command (SEND BYTES LOCAL SECURE) because the requested Z-Wave interface is not operational.", "")
                    Results = System.Text.Encoding.Default.GetBytes("ERROR")
                    Return False
                End If

                Dim tx_stat As ZWSecurity.Communication.TXStatus
                Try
                    ' Any exception from the secure send is turned into CompleteFail, so it takes
                    ' the same "ERROR" path as a reported failure.
                    tx_stat = gZWSecurity.ZW_SendDataSecure(CByte(nodeid), byteData, CByte(Length), False, 0, False, iface)
                Catch ex As Exception
                    tx_stat = ZWSecurity.Communication.TXStatus.CompleteFail
                End Try

                ' CompleteNoRoute is accepted alongside CompleteOk as a completed transmission.
                If tx_stat = ZWSecurity.Communication.TXStatus.CompleteOk Or tx_stat = ZWSecurity.Communication.TXStatus.CompleteNoRoute Then
                    If wait_response Then
                        If class_type = CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                fDEBUG_ZW_THREAD("CALLING 3 GetSecureReportBuf from " & System.Threading.Thread.CurrentThread.Name & " = " & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString)
                            End If
                            ' Security-class replies are read from the secure report buffer,
                            ' matched on Func_ID and MoreMatch.
                            Results = ZwaveAPI.GetSecureReportBuf(CByte(nodeid), Func_ID, MoreMatch, False)
                        Else
                            Try
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW_THREAD("Thread GetBuf: " & System.Threading.Thread.CurrentThread.Name & " (" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is calling GetReportBuf from SendRawBytesLocal.")
                                End If
                            Catch ex As Exception
                            End Try
                            ' Check Mode first
                            If Func_ID = 152 And (class_type <> CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                                ' Do not use command class. Set to not care (true)
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("CORRECTION TO FUNC_ID ISSUED!")
                                End If
                                ' When Func_ID is 152 and the frame is not a security frame, the
                                ' reply is matched on the frame's own class byte instead of on
                                ' Func_ID. Both reads on this path pass True as the last argument,
                                ' while the unsecured path passes False.
                                Results = ZwaveAPI.GetReportBuf(CByte(nodeid), CByte(class_type), MoreMatch, True)
                            Else
                                Results = ZwaveAPI.GetReportBuf(CByte(nodeid), Func_ID, MoreMatch, True)
                            End If
                        End If
                        ' A non-Nothing reply means success; a Nothing reply is turned into the
                        ' "ERROR" bytes.
                        If Results Is Nothing = False Then
                            Return True
                        Else
                            Results = System.Text.Encoding.Default.GetBytes("ERROR")
                            Return False
                        End If
                    Else
                        ' Without wait_response, a completed transmission alone counts as success.
                        Return True
                    End If
                Else
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                        fDEBUG_ZW_RAW("Secure transmission to node " & nodeid.ToString & " resulted in: " & tx_stat.ToString)
                    End If
                    ' Any other transmit status fails the call; the status itself is logged only
                    ' in debug mode.
                    Results = System.Text.Encoding.Default.GetBytes("ERROR")
                    Return False
                End If
            Else

                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW_EXEC("SendRawBytesLocal Mode=REGULAR")
                End If

                If class_type = CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                    ZwaveAPI.ClearSecureReportBuf()
                Else
                    ZwaveAPI.ClearReportBuf()
                End If

                iface = Nothing

                ' Node IDs that ZW_Constants.InvalidNode rejects are sent through zwave1 instead
                ' of through a per-node interface lookup.
                If ZW_Constants.InvalidNode(nodeid) Then
                    ' Bridge (0000)
                    iface = zwave1
                Else
                    iface = GetInterfaceZWAPI(nodeid)
                End If

                If iface Is Nothing Then
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                        fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (SEND BYTES LOCAL) because the requested Z-Wave interface is not operational.")
                    End If
                    WriteMon("Error", "BravoBex cannot handle a Z-Wave command (SEND BYTES LOCAL) because the requested Z-Wave interface is not operational.", "")
                    Results = System.Text.Encoding.Default.GetBytes("ERROR")
                    Return False
                Else
                    ' API_SendRaw returns 0 on success. Any nonzero result skips the reply read
                    ' and falls through to the "ERROR" result below.
                    z = iface.API_SendRaw(nodeid, byteData, Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK, True)

                    If z = 0 Then
                        If wait_response Then
                            If class_type = CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW_THREAD("CALLING 4 GetSecureReportBuf from " & System.Threading.Thread.CurrentThread.Name & " = " & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString)
                                End If
                                ' Same secure-buffer read as on the secure path.
                                Results = ZwaveAPI.GetSecureReportBuf(CByte(nodeid), Func_ID, MoreMatch, False)
                            Else
                                Try
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                        fDEBUG_ZW_THREAD("Thread GetBuf: " & System.Threading.Thread.CurrentThread.Name & " (" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is calling GetReportBuf from SendRawBytesLocal(2).")
                                    End If
                                Catch ex As Exception
                                End Try
                                ' Func_ID value is set when response is variable, like Barrier Subsystem (which returns another subsystem)
                                Results = ZwaveAPI.GetReportBuf(CByte(nodeid), Func_ID, MoreMatch, False)
                            End If
                            If Results Is Nothing = False Then
                                Return True
                            Else
                                Results = System.Text.Encoding.Default.GetBytes("ERROR")
                                Return False
                            End If
                        Else
                            Return True
                        End If
                    End If
                End If
                ' Reached only when API_SendRaw returned a nonzero result.
                Results = System.Text.Encoding.Default.GetBytes("ERROR")
                Return False
            End If
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' Thread aborts and other exceptions both end at the final Return False. Results keeps
            ' whatever it held when the exception occurred, which may still be Nothing.
            WriteMon("Error", "Sending Z-Wave data (A-" & Erl().ToString & "): " & ex.Message, "")
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Sends a frame unsecured through the node's interface, without waiting for any reply, and
    ''' maps the outcome to a TXStatus. It returns CompleteOk only when API_SendRaw returns 0. Every
    ''' other outcome returns CompleteFail, including an uninitialized stack, no operational
    ''' interface and any exception.
    ''' </summary>
    Friend Function SendRawBytesLocal_ZW(ByVal nodeid As Integer, ByVal byteData() As Byte) As ZWSecurity.Communication.TXStatus
        Dim dummy() As Byte
        Dim i As Integer
        Dim iface As ZwaveAPI = Nothing

        dummy = Nothing

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW_RAW("SEND RAW BYTES LOCAL w/ZW Return to nodeid: " & nodeid.ToString & ", bytes=" & ZwaveAPI.Debug_Frame(byteData))
        End If

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW("SEND RAW BYTES LOCAL w/ZW Return to nodeid: " & nodeid.ToString & ", bytes=" & ZwaveAPI.Debug_Frame(byteData))
        End If

        If gZwaveInitialized = False Then
            Return ZWSecurity.Communication.TXStatus.CompleteFail
        End If

        Try
            iface = GetInterfaceZWAPI(nodeid)
            If iface Is Nothing Then
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (SEND BYTES LOCAL ZW) because the requested Z-Wave interface is not operational.")
                End If
                WriteMon("Error", "BravoBex cannot handle a Z-Wave command (SEND BYTES LOCAL ZW) because the requested Z-Wave interface is not operational.", "")
                Return ZWSecurity.Communication.TXStatus.CompleteFail
            End If

            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW_RAW("SEND RAW BYTES LOCAL w/ZW Return, nodeid: " & nodeid.ToString & " using interface " & iface.gFriendlyName & " (" & iface.NodeID.ToString & ")")
            End If

            ' The full array length is sent, so byteData must hold exactly the frame and nothing
            ' more.
            i = iface.API_SendRaw(nodeid, byteData, byteData.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK, True)

            If i = 0 Then
                Return ZWSecurity.Communication.TXStatus.CompleteOk
            End If
            Return ZWSecurity.Communication.TXStatus.CompleteFail

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            WriteMon("Error", "Sending Z-Wave data (B): " & ex.Message, "")
        End Try

        Return ZWSecurity.Communication.TXStatus.CompleteFail

    End Function

End Class
