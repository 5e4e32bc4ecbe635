' Decodes one incoming application command frame and turns it into queue entries and node events
' for the rest of the program. Index 4 of the frame holds the source node, index 5 the command
' length, index 6 the command class, index 7 the command and index 8 onward its parameters.
' ApplicationCommandHandler first copies the command into a ReportData, queues it on ReportQ
' (security frames are held back for ReportSecureQ instead), stamps the node's last-receive time
' and builds databuf from index 6 to the end. It then dispatches on the command class, mostly to
' gZwave.NodeChangeEvent with a level read from a class-specific byte. Multi-command frames are
' split and fed back through the same method one embedded command at a time, and each case
' overwrites the shared ReportLevel field before using it.
Imports System.runtime.serialization.formatters.binary
Imports Scheduler.ZwaveAPI
Imports ZWaveLib
Imports ZWaveLib.modSerial
Imports ZWaveLib.ZWaveAGI
Imports ZWaveLib.ZWFrame
Imports ZWaveLib.ZWCapability
Imports ZWaveLib.ZWElement
Imports ZWaveLib.modZWave
Imports Zensys.ZWave.CommandClasses
Imports System.Threading
Imports Zensys.ZWave
Imports Scheduler.clsSecurity
Imports System.ServiceProcess
Partial Public Class ZwaveAPI : Inherits MarshalByRefObject
#Region "            APPLICATION COMMAND HANDLER"
    ''' <summary>
    ''' Runs in two steps: step 1 queues a raw copy of the command, and step 2 acts on the command
    ''' class. Exceptions raised after the node number is read are caught. Most cases have their own
    ''' Try and log through WriteMon, and the outer Catch logs anything else, so a bad frame never
    ''' stops later frames. Each case reads fixed indices of the frame, so one that is too short for
    ''' its case only causes a logged error.
    ''' </summary>
    Private Sub ApplicationCommandHandler(ByVal frame() As Byte)
        'Application command handler implementation

        Dim dlen As Integer
        ' Read before the outer Try, so a frame with fewer than five bytes throws out to the
        ' caller instead of being logged here.
        Dim NodeNo As Integer = frame(4)
        Try
            'STEP 1 - Make a buffer of the sort that is sent to ReportExtract()
            Dim CommandClass As Zensys.ZWave.CommandClasses.Types = frame(6)
            Dim i As Integer
            Dim tmpReportData As New ReportData
            Try
                ' Index 5 is the length of the command that starts at index 6. When it is zero, no
                ' ReportData is filled or queued, but step 2 still runs.
                dlen = frame(5)
                If dlen > 0 Then
                    tmpReportData.ReportNode = NodeNo
                    tmpReportData.ReportFunction = frame(6)
                    ' ReDim takes an upper bound, so the buffer has dlen + 1 elements and the last
                    ' one stays zero. For example, dlen = 3 gives four bytes: frame(6), frame(7),
                    ' frame(8) and a trailing 0.
                    ReDim tmpReportData.ReportBuffer(dlen)
                    For i = 0 To dlen - 1
                        tmpReportData.ReportBuffer(i) = frame(6 + i)
                    Next
                    ' Security frames never go on ReportQ. Some security commands put this same
                    ' tmpReportData on ReportSecureQ further down.
                    If CommandClass <> Types.SECURITY Then
                        ReportQ.Add(tmpReportData)
                    End If
                End If
            Catch ex As Exception
                ' If the frame is shorter than 6 + dlen, the copy loop throws part way through,
                ' before ReportQ.Add, so nothing is queued. The error is logged and step 2 still
                ' runs on the same frame.
                WriteMon("Error", "In ApplicationCommandHandler preparing buffer: data_len: " & dlen.ToString & " Frame len: " & frame.Length.ToString & ex.Message)
            End Try
            'END STEP 1
            'STEP 2 - Take its own action per required CommandClass
            If (gDebug And 64) Then
                If (gDebug And 64) = 64 Then
                    fDEBUG_ZW("ApplicationCommandHandler from node " & NodeNo.ToString & " HANDLING: " & CommandClass.ToString)
                End If
            End If
            Try
                ' The last-receive time is stamped only for nodes that ValidNode accepts, and any
                ' failure here is ignored without logging.
                If ValidNode(NodeNo) Then
                    gZwave.zwPollReceive(NodeNo) = Now()
                End If
            Catch ex As Exception

            End Try
            ' databuf has frame.Length - 6 elements and receives everything from the class byte
            ' onward. For example, a 12-byte frame gives six bytes: class, command and four
            ' parameters. If the copy fails, the remaining bytes stay zero and processing
            ' continues.
            Dim databuf(frame.Length - 7) As Byte
            Try
                Array.Copy(frame, 6, databuf, 0, frame.Length - 6)
            Catch ex As Exception
            End Try
            ' There is no Case Else. Classes listed with an empty body, and classes not listed at
            ' all, get only the step 1 queueing and the receive-time stamp.
            Select Case CommandClass
                Case Types.ALARM  '0x71-0x20
                    Try
                        ' For an alarm report, the level comes from index 9 and index 8 is
                        ' skipped. The third argument is a fixed 0.
                        If frame(7) = Zensys.ZWave.CommandClasses.AlarmCommands.ALARM_REPORT Then
                            ReportLevel = frame(9)
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_ALARM of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 0, Zensys.ZWave.CommandClasses.Types.ALARM, NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Basic Report: " & ex.Message)
                    End Try
                Case Types.APPLICATION_STATUS  '0x22-0x20
                    Try
                        ' Here the level is the byte at index 7, where other classes keep the
                        ' command. The byte after it goes in the third argument instead.
                        ReportLevel = frame(7)
                        If (gDebug And 64) = 64 Then
                            fDEBUG_ZW("NodeChangeEvent being called from CLASS_APPLICATION_STATUS of ApplicationCommandHandler")
                        End If
                        gZwave.NodeChangeEvent(NodeNo, ReportLevel, frame(8), Zensys.ZWave.CommandClasses.Types.APPLICATION_STATUS, NodeID, databuf)
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Application Status: " & ex.Message)
                    End Try
                Case Types.BINARY  '0x25-0x20
                    ' The set, get and report commands of this class share one layout. The third
                    ' argument is the command byte itself (1, 2 or 3), so the receiver can tell
                    ' them apart even when the levels match.
                    Select Case frame(7)
                        Case 1 'BINARY_SET
                            Try
                                ReportLevel = frame(8)
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from BINARY:BINARY_SET of ApplicationCommandHandler")
                                End If
                                gZwave.NodeChangeEvent(NodeNo, ReportLevel, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler BINARY Set: " & ex.Message)
                            End Try
                        Case 2  'BINARY_GET
                            Try
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from BINARY:BINARY_GET of ApplicationCommandHandler")
                                End If
                                ' A get carries no level, so a fixed 2 is passed in its place.
                                gZwave.NodeChangeEvent(NodeNo, 2, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler BINARY GET: " & ex.Message)
                            End Try
                        Case 3 'SWITCH_BINARY_REPORT/BASIC_REPORT
                            Try
                                ReportLevel = frame(8)
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from BINARY:SWITCH_BINARY_REPORT/BASIC_REPORT of ApplicationCommandHandler")
                                End If
                                ' The report's value at index 8 is passed the same way as a set's
                                ' value.
                                gZwave.NodeChangeEvent(NodeNo, ReportLevel, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler Switch Binary Report: " & ex.Message)
                            End Try
                    End Select
                Case Types.MULTILEVEL  '0x26-0x20
                    ' This follows the BINARY layout for commands 1 to 3 and adds start and stop
                    ' level change as commands 4 and 5, which go to NodeChangeEvent_LevelChange
                    ' instead.
                    Select Case frame(7)
                        Case 1 'MULTILEVEL_SET
                            Try
                                ReportLevel = frame(8)
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from MULTILEVEL:MULTILEVEL_SET of ApplicationCommandHandler")
                                End If
                                gZwave.NodeChangeEvent(NodeNo, ReportLevel, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler MULTILEVEL Set: " & ex.Message)
                            End Try
                        Case 2  'MULTILEVEL_GET
                            Try
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from MULTILEVEL:MULTILEVEL_GET of ApplicationCommandHandler")
                                End If
                                ' As with BINARY, a get passes the fixed level 2.
                                gZwave.NodeChangeEvent(NodeNo, 2, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler MULTILEVEL GET: " & ex.Message)
                            End Try
                        Case 3 'MULTILEVEL_REPORT/SWITCH_MULTILEVEL_REPORT
                            Try
                                ReportLevel = frame(8)
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from MULTILEVEL:SWITCH_MULTILEVEL_REPORT of ApplicationCommandHandler")
                                End If
                                gZwave.NodeChangeEvent(NodeNo, ReportLevel, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler Switch Multilevel Report: " & ex.Message)
                            End Try
                        Case 4 ' SWITCH_MULTILEVEL_START_LEVEL_CHANGE
                            '	// LEVEL_CHANGE_UP_BIT_MASK       0x40
                            '	// LEVEL_CHANGE_IGNORE_START_LEVEL  0x20
                            If frame.Length < 10 Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Switch Multilevel START Level Change did not have enough data in the frame to process.")
                                End If
                            Else
                                Try
                                    If (gDebug And 64) = 64 Then
                                    End If
                                    If (gDebug And 64) = 64 Then
                                        fDEBUG_ZW("NodeChangeEvent being called from MULTILEVEL:SWITCH_MULTILEVEL_START_LEVEL_CHANGE of ApplicationCommandHandler")
                                    End If
                                    ' Direction and ignore-start flags are bits of the byte at
                                    ' index 8. For example, &H60 gives bUp = True and
                                    ' bIgnoreStartLevel = True, while &H20 gives bUp = False and
                                    ' bIgnoreStartLevel = True.
                                    Dim bUp As Boolean = (frame(8) And &H40)
                                    Dim bIgnoreStartLevel As Boolean = (frame(8) And &H20)
                                    ' True marks a level change that is starting. The start level
                                    ' from index 9 and the class byte from index 6 go along with
                                    ' it.
                                    gZwave.NodeChangeEvent_LevelChange(NodeNo, True, bUp, bIgnoreStartLevel, frame(9), frame(6))
                                Catch ex As Exception
                                    WriteMon("Error", "In ApplicationCommandHandler MULTILEVEL_START_LEVEL_CHANGE: " & ex.Message)
                                End Try
                            End If
                        Case 5 ' SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE
                            '	// Inform the Node app that the Node has stopped changing level
                            Try
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from MULTILEVEL:SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE of ApplicationCommandHandler")
                                End If
                                ' Stop reuses the same event with False for starting and for both
                                ' flags, and 0 for the level, because the stop command carries no
                                ' parameters.
                                gZwave.NodeChangeEvent_LevelChange(NodeNo, False, False, False, 0, frame(6))
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler MULTILEVEL_START_LEVEL_CHANGE: " & ex.Message)
                            End Try
                    End Select
                Case Types.BASIC  '0x20-0x20
                    ' This uses the same command numbers and event arguments as BINARY: 1 set, 2
                    ' get with fixed level 2, and 3 report.
                    Select Case frame(7)
                        Case 1 'BASIC_SET
                            Try
                                ReportLevel = frame(8)
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from BASIC:BASIC_SET of ApplicationCommandHandler")
                                End If
                                gZwave.NodeChangeEvent(NodeNo, ReportLevel, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler Basic Set: " & ex.Message)
                            End Try
                        Case 2 ' BASIC_GET
                            '	// this basicaly means that a Basic_Get has been received from a node.
                            Try
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from BASIC:BASIC_GET of ApplicationCommandHandler")
                                End If
                                gZwave.NodeChangeEvent(NodeNo, 2, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler Basic GET: " & ex.Message)
                            End Try
                        Case 3 'BASIC_REPORT
                            Try
                                ReportLevel = frame(8)
                                If (gDebug And 64) = 64 Then
                                End If
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("NodeChangeEvent being called from BASIC:BASIC_REPORT of ApplicationCommandHandler")
                                End If
                                gZwave.NodeChangeEvent(NodeNo, ReportLevel, frame(7), CommandClass, NodeID, databuf)
                            Catch ex As Exception
                                WriteMon("Error", "In ApplicationCommandHandler Basic Report: " & ex.Message)
                            End Try
                    End Select
                ' This and the other empty cases below deliberately take no action beyond step 1.
                Case Types.BASIC_WINDOW_COVERING  '0x50-0x20
                Case Types.BATTERY  '0x80-0x20
                    ' This block has no Try of its own, so a frame that ends before index 8 is
                    ' logged by the outer Catch.
                    If frame(7) = 3 Then 'BATTERY_REPORT
                        Dim BatteryLevel As Integer = frame(8)
                        If (gDebug And 64) = 64 Then
                            fDEBUG_ZW("NodeChangeEvent being called from CLASS_BATTERY:BATTERY_REPORT of ApplicationCommandHandler")
                        End If
                        gZwave.NodeChangeEvent(NodeNo, BatteryLevel, 0, Zensys.ZWave.CommandClasses.Types.BATTERY, NodeID, databuf)
                    End If
                Case Types.CLIMATE_CONTROL_SCHEDULE  '0x46-0x20
                    If frame(7) = 8 Then 'SCHEDULE_OVERRIDE_REPORT
                        ' The four bytes from index 6 (class, command and the next two bytes) are
                        ' sent as the event data in place of databuf, with a fixed level of 3. A
                        ' frame shorter than ten bytes makes Array.Copy throw, and the outer Catch
                        ' logs it.
                        Dim bytSchedule(3) As Byte
                        Array.Copy(frame, 6, bytSchedule, 0, 4)
                        If (gDebug And 64) = 64 Then
                            fDEBUG_ZW("NodeChangeEvent being called from CLASS_CLIMATE_CONTROL_SCHEDULE:SCHEDULE_OVERRIDE_REPORT of ApplicationCommandHandler")
                        End If
                        gZwave.NodeChangeEvent(NodeNo, 3, 0, Zensys.ZWave.CommandClasses.Types.CLIMATE_CONTROL_SCHEDULE, NodeID, bytSchedule)
                    End If
                Case Types.CLOCK  '0x81-0x20
                Case Types.CONFIGURATION  '0x70-0x20
                    ' Builds a dash-separated hex text of the whole frame. Hex adds no leading
                    ' zero, so bytes &H01, &H0A, &H20 give "1-A-20".
                    Dim strFrame As String = ""
                    For j As Integer = 0 To UBound(frame)
                        If strFrame.Trim() = "" Then
                            strFrame &= Hex(frame(j))
                        Else
                            strFrame = strFrame & "-" & Hex(frame(j))
                        End If
                    Next
                Case Types.CONTROLLER_REPLICATION  '0x21-0x20
                Case Types.DOOR_LOCK  '0x62-0x20
                    If (gDebug And 64) = 64 Then
                    End If
                    Try
                        'HANDLE DOOR_LOCK:* = DOOR_LOCK:OPERATION_REPORT
                        If (gDebug And 64) = 64 Then
                            fDEBUG_ZW("NodeChangeEvent being called from CLASS_DOOR_LOCK:* of ApplicationCommandHandler")
                        End If
                        ' Every DOOR_LOCK command is handled the same way, with its level taken
                        ' from index 8 and no check of the command byte at index 7.
                        gZwave.NodeChangeEvent(NodeNo, frame(8), 0, Zensys.ZWave.CommandClasses.Types.DOOR_LOCK, NodeID, databuf)
                    Catch ex As Exception
                        WriteMon("Error", "Handling HAIL Z-Wave command: " & ex.Message)
                    End Try
                Case Types.HAIL  '0x82-0x20
                    If (gDebug And 64) = 64 Then
                    End If
                    Try
                        If (gDebug And 64) = 64 Then
                            fDEBUG_ZW("NodeChangeEvent being called from CLASS_HAIL:* of ApplicationCommandHandler")
                        End If
                        ' A hail has no value, so -1 is passed as the level.
                        gZwave.NodeChangeEvent(NodeNo, -1, 0, Zensys.ZWave.CommandClasses.Types.HAIL, NodeID, databuf)
                    Catch ex As Exception
                        WriteMon("Error", "Handling HAIL Z-Wave command: " & ex.Message)
                    End Try
                Case Types.INDICATOR  '0x87-0x20
                Case Types.IP_CONFIGURATION  '0x9a-0x20
                Case Types.LOCK  '0x76-0x20
                    Try
                        ' Only the lock report raises an event. Its state byte at index 8 is the
                        ' level and the third argument is a fixed 3.
                        If frame(7) = Zensys.ZWave.CommandClasses.LockCommands.LOCK_REPORT Then
                            ReportLevel = frame(8)
                            If (gDebug And 64) = 64 Then
                            End If
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_LOCK:LOCK_REPORT of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 3, Zensys.ZWave.CommandClasses.Types.LOCK, NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Lock Report: " & ex.Message)
                    End Try
                Case Types.MANUFACTURER_PROPRIETARY  '0x91-0x20
                    Try
                        ' VB's And evaluates both sides, so index 8 is read even when index 7 is
                        ' not zero. A frame that ends at index 7 is caught and logged here. Only
                        ' frames with 0 and &H1A at indices 7 and 8 go to
                        ' ApplicationCommandHandler_Cooper, which receives the whole frame.
                        If frame(7) = 0 And frame(8) = &H1A Then
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("Cooper Application Frame: " & Debug_Frame(frame))
                            End If
                            ApplicationCommandHandler_Cooper(frame)
                        End If
                    Catch ex As Exception
                        WriteMon("ERROR", "Z-Wave Application Command Handler, Manufacturer Specific: " & ex.Message)
                    End Try
                Case Types.MANUFACTURER_SPECIFIC  '0x72-0x20
                    ' Manufacturer reports are handled only when SerialAPIVersion is 2. The whole
                    ' frame, including its header bytes, is passed on.
                    If SerialAPIVersion = 2 Then
                        gZwave.Handle_Manufacturer_Report(frame)
                    End If
                Case Types.METER  '0x32-0x20
                    Try
                        If frame(7) = Zensys.ZWave.CommandClasses.MeterCommands.METER_REPORT Then
                            ' The meter value is not put into the level, which is 0. It reaches
                            ' the receiver only through databuf, with a fixed 2 as the third
                            ' argument.
                            ReportLevel = 0
                            '*****************************************************************************************************
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_METER:METER_PULSE_REPORT of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 2, Zensys.ZWave.CommandClasses.Types.METER, NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Meter Report: " & ex.Message)
                    End Try
                Case Types.METER_PULSE  '0x35-0x20
                    Try
                        If frame(7) = Zensys.ZWave.CommandClasses.MeterPulseCommands.METER_PULSE_REPORT Then
                            ' This is handled like METER, but the third argument is a fixed 5.
                            ReportLevel = 0
                            '*****************************************************************************************************
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_METER_PULSE:METER_PULSE_REPORT of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 5,
                               Zensys.ZWave.CommandClasses.Types.METER_PULSE, NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Meter Pulse Report: " & ex.Message)
                    End Try

                Case Types.MTP_WINDOW_COVERING  '0x51-0x20
                    Try
                        If frame(7) = Zensys.ZWave.CommandClasses.MtpWindowCoveringCommands.MOVE_TO_POSITION_REPORT Then
                            ' The reported position at index 8 becomes the level, and the third
                            ' argument is a fixed 3.
                            ReportLevel = frame(8)
                            '*****************************************************************************************************
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_MTP_WINDOW_COVERING:MOVE_TO_POSITION_REPORT of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 3, Zensys.ZWave.CommandClasses.Types.MTP_WINDOW_COVERING,
                               NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler MTP Window Covering Report: " & ex.Message)
                    End Try
                Case Types.MULTI_CMD  '0x8f-0x20
                    '*****************************************************************************************************
                    'Send back to ApplicationCommandHandler in a loop until all embedded frames are processed
                    Dim iNumCmds As Integer = frame(8)
                    ' Each embedded command is copied to index 6 of this 101-byte buffer, so the
                    ' recursive call finds its class at index 6 and its command at index 7, as in
                    ' a top-level frame. Index 5 is set to each command's length, so the recursive
                    ' call runs step 1 and adds the embedded command to ReportQ.
                    ' Its databuf is 95 bytes, with zeros after the command.
                    Dim frameSub(0 To 100) As Byte
                    ' Embedded commands start at index 9, after the count at index 8. Each one is
                    ' a length byte followed by that many bytes. For example, a 16-byte frame with
                    ' count 2, a length of 2 at index 9 and a length of 3 at index 12 yields
                    ' indices 10 to 11 and 13 to 15, leaving iLoc at 16.
                    Dim iLoc As Integer = 9
                    ' Only the node byte is carried over into frameSub, so indices 0 to 3 stay
                    ' zero. That matters to any case that reads them, such as the SECURITY copy,
                    ' which starts at index 3.
                    frameSub(4) = frame(4)
                    For i = 1 To iNumCmds
                        ' Stops when the count promises more commands than the frame holds.
                        ' Commands already processed are kept.
                        If iLoc >= frame.Length Then
                            WriteMon("Error", "In ApplicationCommandHandler MULTI_CMD from node " & NodeNo.ToString & ": frame ended before command " & i.ToString & " of " & iNumCmds.ToString)
                            Exit For
                        End If
                        Dim iCmdLen As Integer = frame(iLoc)
                        ' The first test keeps the copy inside the frame. The second caps a
                        ' command at 95 bytes, the space from index 6 to the end of the 101-byte
                        ' frameSub.
                        If iLoc + 1 + iCmdLen > frame.Length OrElse 6 + iCmdLen > frameSub.Length Then
                            WriteMon("Error", "In ApplicationCommandHandler MULTI_CMD from node " & NodeNo.ToString & ": command " & i.ToString & " length " & iCmdLen.ToString & " exceeds the frame.")
                            Exit For
                        End If
                        ' Clearing first stops a short command from inheriting the tail bytes of a
                        ' longer command before it, because its handler may read past its own
                        ' length.
                        Array.Clear(frameSub, 6, frameSub.Length - 6)
                        Array.Copy(frame, iLoc + 1, frameSub, 6, iCmdLen)
                        frameSub(5) = CByte(iCmdLen)
                        iLoc = iLoc + (iCmdLen + 1)
                        If (gDebug And 64) = 64 Then
                            fDEBUG_ZW("ApplicationCommandHandler calling itself for MULTI_CMD frame " & i.ToString & " out of " & iNumCmds.ToString & " frame=" & Debug_Frame(frameSub))
                        End If
                        ' Each recursive call stamps the receive time again, overwrites
                        ' ReportLevel and may call further handlers before the next command is
                        ' copied. An embedded MULTI_CMD recurses one level deeper with its own
                        ' local frameSub, so the outer loop's buffer is not disturbed.
                        ApplicationCommandHandler(frameSub)
                    Next i
                    '*****************************************************************************************************
                Case Types.MULTI_INSTANCE  '0x60-0x20
                    Try
                        ' Multi-instance and multi-channel encapsulations are both handled under
                        ' this class. Both raise the event with Types.MULTI_INSTANCE and differ
                        ' only in the third argument, 6 or &HD.
                        If frame(7) = Zensys.ZWave.CommandClasses.MultiInstanceCommands.MULTI_INSTANCE_CMD_ENDCAP Then
                            ReportLevel = frame(8)
                            '*****************************************************************************************************
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_MULTI_INSTANCE:MULTI_INSTANCE_CMD_ENDCAP of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 6, Zensys.ZWave.CommandClasses.Types.MULTI_INSTANCE, NodeID, databuf)
                        ElseIf frame(7) = Zensys.ZWave.CommandClasses.MultiChannelCommands.MULTI_CHANNEL_CMD_ENDCAP Then
                            'Mask off most signicant bit - this indicates the type of response
                            ReportLevel = frame(8) And &H7F
                            '*****************************************************************************************************
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_MULTI_CHANNEL:MULTI_CHANNEL_CMD_ENDCAP of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, &HD, Zensys.ZWave.CommandClasses.Types.MULTI_INSTANCE, NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Multi-Instance Encapsulation: " & ex.Message)
                    End Try
                Case Types.POWERLEVEL  '0x73-0x20
                Case Types.PROTECTION  '0x75-0x20
                Case Types.SCENE_ACTIVATION  '0x2b-0x20
                    '*****************************************************************************************************
                    If (gDebug And 64) = 64 Then
                    End If
                    If (gDebug And 64) = 64 Then
                        fDEBUG_ZW("NodeChangeEvent being called from CLASS_SCENE_ACTIVATION:* of ApplicationCommandHandler")
                    End If
                    ' The level comes from index 9 and the byte at index 8 goes in the third
                    ' argument. This block has no Try of its own, so a short frame is logged by
                    ' the outer Catch.
                    gZwave.NodeChangeEvent(NodeNo, frame(9), frame(8), Zensys.ZWave.CommandClasses.Types.SCENE_ACTIVATION, NodeID, databuf)
                Case Types.SCENE_ACTUATOR_CONF  '0x2c-0x20
                    If frame(7) = Zensys.ZWave.CommandClasses.SceneActuatorConfCommands.SCENE_ACTUATOR_CONF_GET Then
                        ' A configuration get is answered through
                        ' Handle_SceneConfiguration_Request with the byte at index 8, and raises
                        ' no NodeChangeEvent.
                        gZwave.Handle_SceneConfiguration_Request(NodeNo, frame(8))
                    ElseIf frame(7) = Zensys.ZWave.CommandClasses.SceneActuatorConfCommands.SCENE_ACTUATOR_CONF_REPORT Then
                        If (gDebug And 64) = 64 Then
                        End If
                        '*****************************************************************************************************
                        If (gDebug And 64) = 64 Then
                            fDEBUG_ZW("NodeChangeEvent being called from CLASS_SCENE_ACTUATOR_CONF:SCENE_ACTUATOR_REPORT of ApplicationCommandHandler")
                        End If
                        ' The report uses the same argument order as SCENE_ACTIVATION: index 9 as
                        ' the level and index 8 as the third argument.
                        gZwave.NodeChangeEvent(NodeNo, frame(9), frame(8), Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF, NodeID, databuf)
                    End If
                Case Types.SCREEN_ATTRIBUTES  '0x93-0x20
                Case Types.SCREEN_MD  '0x92-0x20
                Case Types.SECURITY  '0x98-0x20
                    '*****************************************************************************************************
                    Try
                        ' Every branch in this case does nothing when gZWSecurity is Nothing. Only
                        ' the two encapsulation branches trace that condition.
                        If frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_MESSAGE_ENCAP Then
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("Received SECURITY MESSAGE ENCAPSULATION from Node " & NodeNo.ToString)
                            End If
                            If clsZwave.gZWSecurity IsNot Nothing Then
                                ' The copy runs from index 3 to the end, so it keeps the node and
                                ' length bytes. For example, a 30-byte frame gives 27 bytes, with
                                ' the node at index 1, the length at index 2 and the class at
                                ' index 3 of bytEncap.
                                Dim bytEncap(0 To frame.Length - 4) As Byte
                                Array.Copy(frame, 3, bytEncap, 0, bytEncap.Length)
                                clsZwave.gZWSecurity.ProcessIncomingSecure(bytEncap, False)
                            Else
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("CANNOT PROCESS SECURE FRAME - SECURITY OBJECT IS NOTHING.")
                                End If
                            End If
                        Else
                            ' A nonce-get encapsulation is passed to ProcessIncomingSecure exactly
                            ' like a plain encapsulation.
                            If frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_MESSAGE_ENCAP_NONCE_GET Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY MESSAGE ENCAPSULATION NONCE GET from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    Dim bytEncap(0 To frame.Length - 4) As Byte
                                    Array.Copy(frame, 3, bytEncap, 0, bytEncap.Length)
                                    clsZwave.gZWSecurity.ProcessIncomingSecure(bytEncap, False)
                                Else
                                    If (gDebug And 64) = 64 Then
                                        fDEBUG_ZW("CANNOT PROCESS SECURE FRAME - SECURITY OBJECT IS NOTHING.")
                                    End If
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_COMMANDS_SUPPORTED_GET Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY COMMANDS SUPPORTED GET from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ' This is the ReportData built in step 1 and left off ReportQ.
                                    ' Its node and buffer are filled only when index 5 was above
                                    ' zero.
                                    ReportSecureQ.Add(tmpReportData)   'TO BE PROCESSED BY CLSZWSECURITY.vB
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY COMMANDS SUPPORTED REPORT from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ReportSecureQ.Add(tmpReportData)   'TO BE PROCESSED BY CLSZWSECURITY.vB
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_NETWORK_KEY_SET Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY KEY SET from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ReportSecureQ.Add(tmpReportData)   'TO BE PROCESSED BY CLSZWSECURITY.vB
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_NETWORK_KEY_VERIFY Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY KEY VERIFY from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ReportSecureQ.Add(tmpReportData)   'TO BE PROCESSED BY CLSZWSECURITY.vB
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_NONCE_GET Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY NONCE GET from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ' A nonce get is answered at once through gZwave and is not
                                    ' queued.
                                    gZwave.SecuritySendNonceReport(CByte(NodeNo))
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_NONCE_REPORT Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY NONCE REPORT from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ReportSecureQ.Add(tmpReportData)   'TO BE PROCESSED BY CLSZWSECURITY.vB
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_SCHEME_GET Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY SCHEME GET from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ReportSecureQ.Add(tmpReportData)   'TO BE PROCESSED BY CLSZWSECURITY.vB
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_SCHEME_INHERIT Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY SCHEME INHERIT from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ReportSecureQ.Add(tmpReportData)   'TO BE PROCESSED BY CLSZWSECURITY.vB
                                End If
                            ElseIf frame(7) = ZW_Constants.ZW_CLASS_SECURITY.SECURITY_SCHEME_REPORT Then
                                If (gDebug And 64) = 64 Then
                                    fDEBUG_ZW("Received SECURITY SCHEME REPORT from Node " & NodeNo.ToString)
                                End If
                                If clsZwave.gZWSecurity IsNot Nothing Then
                                    ReportSecureQ.Add(tmpReportData)   'TO BE PROCESSED BY CLSZWSECURITY.vB
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Security Class: " & ex.Message)
                    End Try
                Case Types.SENSOR_ALARM  '0x9c-0x20
                    Try
                        If frame(7) = Zensys.ZWave.CommandClasses.SensorAlarmCommands.SENSOR_ALARM_REPORT Then
                            ' The level is read from index 10, two bytes further on than most
                            ' reports. The third argument is a fixed 2.
                            ReportLevel = frame(10)
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_SENSOR_ALARM:SENSOR_ALARM_REPORT of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 2, Zensys.ZWave.CommandClasses.Types.SENSOR_ALARM, NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Sensor Alarm: " & ex.Message)
                    End Try
                Case Types.SENSOR_BINARY  '0x30-0x20
                    Try
                        If frame(7) = Zensys.ZWave.CommandClasses.SensorBinaryCommands.SENSOR_BINARY_REPORT Then
                            ' The sensor state at index 8 becomes the level, and the third
                            ' argument is a fixed 3.
                            ReportLevel = frame(8)
                            '*****************************************************************************************************
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_SENSOR_BINARY:SENSOR_BINARY_REPORT of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 3, Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY, NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Sensor Binary: " & ex.Message)
                    End Try

                Case Types.SENSOR_MULTILEVEL  '0x31-0x20
                    Try
                        If frame(7) = Zensys.ZWave.CommandClasses.SensorMultilevelCommands.SENSOR_MULTILEVEL_REPORT Then
                            ' The level is 0 and the third argument is a fixed 5, so the receiver
                            ' must decode the sensor type and value from databuf.
                            ReportLevel = 0
                            'Can use frame(8) and the sensortype bit mask to get the particular data point from the return value
                            'BUT just return the full data array and class nodes will have to mplement a similar collection to
                            '    smKeyvals scheme here
                            '*****************************************************************************************************
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_SENSOR_MULTILEVEL:SENSOR_MULTILEVEL_REPORT of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 5, Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL, NodeID, databuf)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler Sensor Multilevel: " & ex.Message)
                    End Try
                Case Types.SWITCH_TOGGLE_BINARY  '0x28-0x20
                Case Types.SWITCH_TOGGLE_MULTILEVEL  '0x29-0x20
                ' The thermostat classes listed here do nothing beyond step 1.
                Case Types.THERMOSTAT_FAN_MODE, Types.THERMOSTAT_FAN_STATE, Types.THERMOSTAT_HEATING,
                     Types.THERMOSTAT_OPERATING_STATE, Types.THERMOSTAT_SETBACK
                Case Types.THERMOSTAT_SETPOINT, Types.THERMOSTAT_MODE  '0x43-0x20, 0x40 (its REPORT is 3 too)
                    ' Both listed classes are tested against the setpoint report constant. The
                    ' actual class is passed through CommandClass so the receiver can tell them
                    ' apart, with level 0 and data only in databuf.
                    If frame(7) = Zensys.ZWave.CommandClasses.ThermostatSetpointCommands.THERMOSTAT_SETPOINT_REPORT Then
                        Try
                            ReportLevel = 0 'temperature
                            '*****************************************************************************************************
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("NodeChangeEvent being called from CLASS_THERMOSTAT_SETPOINT:THERMOSTAT_SETPOINT_REPORT of ApplicationCommandHandler")
                            End If
                            gZwave.NodeChangeEvent(NodeNo, ReportLevel, 3, CommandClass, NodeID, databuf)
                        Catch ex As Exception
                            WriteMon("Error", "In ApplicationCommandHandler Sensor Binary: " & ex.Message)
                        End Try
                    End If
                Case Types.TIME  '0x8a-0x20
                Case Types.TIME_PARAMETERS  '0x8b-0x20
                Case Types.WAKE_UP  '0x84-0x20
                    Try
                        If frame(7) = Zensys.ZWave.CommandClasses.WakeUpCommands.WAKE_UP_NOTIFICATION Then
                            'HANDLE WAKE_UP:WAKE_UP_NOTIFICATION = WAKE_UP_NOTIFICATION
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("CLASS_WAKE_UP:WAKE_UP_NOTIFICATION received from node " & NodeNo.ToString & " in ApplicationCommandHandler")
                            End If
                            ' Once zwWakeUp_OK is set, every later notification is queued straight
                            ' away.
                            If gZwave.zwWakeUp_OK = True Then
                                gZwave.WakeUpNotification_Queued(NodeNo) 'We are already processing this Wake-Up message so this is the buffered version
                            ElseIf gZwave.zwWakeUp_Start = DateTime.MinValue Then
                                gZwave.zwWakeUp_Start = gProgStartTime            'Force it start time so it is ignored when instance starts too
                                WriteMon("Z-Wave", "Buffered Wake-Up signal from node " & NodeNo.ToString & " is being ignored.")
                            ElseIf Now.Subtract(gZwave.zwWakeUp_Start).TotalSeconds > 60 Then 'Queued wake-ups after a minute are not buffered
                                gZwave.WakeUpNotification_Queued(NodeNo)
                                gZwave.zwWakeUp_OK = True
                            Else
                                WriteMon("Z-Wave", "Buffered Wake-Up signal from node " & NodeNo.ToString & " is being ignored.")
                            End If
                        ElseIf frame(7) = 6 Then
                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("CLASS_WAKE_UP:WAKE_UP_INTERVAL_REPORT received from node " & NodeNo.ToString & " in ApplicationCommandHandler")
                            End If
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In ApplicationCommandHandler WakeUp Class: " & ex.Message)
                    End Try
            End Select
        Catch ex As Exception
            ' Catches what the per-case Try blocks do not, such as out-of-range reads in BATTERY,
            ' CLIMATE_CONTROL_SCHEDULE or SCENE_ACTIVATION, so one bad frame only produces a log
            ' line.
            WriteMon("Error", "In Z-Wave application command handler: " & ex.Message)
        End Try
    End Sub
#End Region

End Class
