' Decodes Z-Wave serial frames from the PC controller through two dispatchers:
' ProcessFrame_Response handles direct replies and ProcessFrame_Status handles status and callback
' frames. Both switch on the function ID in byte 2 and exit early on a null frame or one shorter
' than 3 bytes. Each case copies decoded values into instance fields such as controller identity,
' library type, send results, add/remove results and replication state, and most cases set
' ResponseReceived to show that the awaited reply has come in. Some replies are also queued as
' ReportData entries on the shared ReportQ. Once a learn, controller change or replication step
' completes, the work moves to ControllerInfoProc, ControllerModeProc or
' ReplicationSendCompleteProc on other threads, so the dispatchers return without waiting for
' them.
Option Strict Off
Option Explicit On 
#If Not Casscript Then
Imports Scheduler.Zwave.Devices
Imports System.Timers
Imports System.Threading

#End If

Partial Public Class ZwaveAPI

    Inherits MarshalByRefObject

#If False Then ' Out of the build: these fields are declared in ZwaveAPI.vb (HomeIDRaw there is sized to 4 bytes).
    ''' <summary>
    ''' Taken from byte 5 of a status frame in three cases: an &amp;H4A add reaching protocol-done,
    ''' an &amp;H50 learn reporting 6, or an &amp;H4D controller change reporting 5.
    ''' </summary>
    Public LastNodeIDAdded As Integer
    Public gFriendlyName As String
    Public FWVersion As String
    Public ManufacID As String
    Public ManufacProdType As String
    Public ZWLibrary As String
    Public ManufacProdID As String
    ''' <summary>
    ''' Holds byte 4 of the latest &amp;H4A or &amp;H4B status frame; &amp;H4A compares it to
    ''' ADD_NODE_STATUS_PROTOCOL_DONE, and &amp;H4B compares it to the adding-node and
    ''' adding-controller values.
    ''' </summary>
    Public AddRemoveNodeStatus As ZW_Constants.new_node_status_values
    Public NodeRemoved As Integer
    ''' <summary>
    ''' Set only by the &amp;HF4 response: payload 1 gives Speed_9600, payload 0 gives Speed_40000,
    ''' and any other value gives Unknown.
    ''' </summary>
    Public ZTrollerSpeed As clsZwave.ZWave_Node_Speed

    ''' <summary>
    ''' Moved to REPLICATION_STARTED or REPLICATION_ERROR by the &amp;H4A, &amp;H50, &amp;H43 and
    ''' &amp;H4D status handlers, each with its own status byte values.
    ''' </summary>
    Public m_replicationStatus As replication_status_values
    Public HomeID As String
    ''' <summary>
    ''' Filled byte for byte from frame bytes 3 to 6 by the &amp;H20 response, in the same order
    ''' used to build the hex HomeID string.
    ''' </summary>
    Public HomeIDRaw() As Byte
    Public NodeID As Integer

    'note poor coding. Assuming one transmission at a time.
    Private ResponseReceived As Boolean
    ''' <summary>
    ''' Set by the &amp;H13 and &amp;H14 responses: Failure when byte 3 is zero, Success for any
    ''' other value, and left unchanged when the frame ends at byte 2.
    ''' </summary>
    Private SendData_Status As Enum_SendData_Status

    ''' <summary>
    ''' The &amp;H2, &amp;H1C and &amp;H41 responses compare against this field, so they raise
    ''' ResponseReceived only when they answer the request that is pending.
    ''' </summary>
    Dim RequestFunctionID As Integer
    ''' <summary>
    ''' Receives byte 4 of the &amp;H13 and &amp;H14 status frames; a neighbor update sets it to 0
    ''' or 2.
    ''' </summary>
    Dim ResponseStatus As Integer

    Friend NodeNeighborUpdateResponse As Integer
    ''' <summary>
    ''' Holds byte 4 of the &amp;H61 status frame, which is converted straight to the enum under
    ''' Option Strict Off.
    ''' </summary>
    Private RemoveFailedNodeStatus As Enum_RemoveFailedNodeResult
    Public LibType As ZW_Constants.ZW_Controller_Types 'the library type (controller type) as retrived from this PC Controller
#End If

#Region "Property Report Q"

    ''' <summary>
    ''' Shared, so every instance adds to the same queue. Entries are tagged with node 0 and the
    ''' function ID.
    ''' </summary>
    ' Private Shared ReportQ As ArrayList ' declared in ZwaveAPI.vb

#End Region

#Region " Z-Wave Status & Reporting Response Handlers "

    ''' <summary>
    ''' Handles reply frames. Bytes 0 and 1 are never read; byte 2 selects the case and any payload
    ''' begins at byte 3.
    ''' </summary>
    Private Sub ProcessFrame_Response(ByVal frame() As Byte)

        Dim buffer As String = ""
        Dim strLib As String = ""
        Dim b() As Byte

        If frame Is Nothing Then
            Exit Sub
        End If

        If frame.Length < 3 Then
            Exit Sub
        End If

        ' Bit 64 of gDebug controls all Z-Wave debug output in both dispatchers.
        If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Process response frame")

        Select Case frame(2)
            Case &H15  'FUNC_ID_GET_VERSION, &H15                    'the z-wave library info
                ' Byte 15 holds the library (controller) type and is converted straight to the
                ' enum, which Option Strict Off allows.
                LibType = frame(15)
                buffer = ""
                strLib = ""

                Try
                    ReDim b(12)
                    ' Copies the 12 bytes that follow the function ID, which are bytes 3 to 14,
                    ' and decodes them with the system default encoding.
                    System.Array.Copy(frame, 3, b, 0, 12)
                    buffer = System.Text.Encoding.Default.GetString(b)

                    If (StringIsNullOrEmpty(buffer)) Then
                        ZWLibrary = ""
                        WriteMon("Z-Wave Warning", "The PC Controller Z-Wave Library Version information could not be retrieved.", "")
                    Else
                        ' When a 12-character decode reaches 11 characters or more, only the first
                        ' 11 are kept; trimming happens only for shorter results.
                        If buffer.Length < 11 Then
                            buffer = buffer.Trim()
                        Else
                            buffer = Left(buffer, 11)
                        End If
                        ZWLibrary = buffer
                        ' Maps the library string to a number and then to a description; an empty
                        ' description or one containing "unknown" is logged as a warning instead
                        ' of a normal line.
                        strLib = Translate_ZW_Lib(Translate_ZW_Lib_Num(buffer))

                        If StringIsNullOrEmpty(strLib) Then
                            WriteMon("Z-Wave Warning", "The PC Controller Z-Wave Library Version information could not be translated: " & buffer, "")
                        Else
                            If strLib.ToLower.Contains("unknown") Then
                                WriteMon("Z-Wave Warning", "This Z-Wave PC Controller Library Version is: " & buffer & " (" & strLib & ")", "")
                            Else
                                WriteMon("Z-Wave", "This Z-Wave PC Controller Library Version is: " & buffer & " (" & strLib & ")", "")
                            End If
                        End If
                    End If

                Catch ex As Exception

                    ' Any failure during the copy or decode clears ZWLibrary. The controller type
                    ' is still logged afterwards, and ResponseReceived is still set.
                    ZWLibrary = ""
                    WriteMon("Z-Wave Warning", "The PC Controller Z-Wave Library Version information could not be retrieved due to error: " & ex.Message, "")
                End Try

                WriteMon("Z-Wave", "This Z-Wave PC Controller is Type: " & Me.LibType.ToString, "")

                ResponseReceived = True

            Case &H83 'FUNC_ID_ZW_STORE_NODE_INFO    'this creates the new nodeinfo for slave nodes.

                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("FRAME RESPONSE: STORE_NODE_INFO")
                Dim nid As Byte = frame(3) ' this is for node nid


            ' No work is done on responses for these IDs; the matching status frames in
            ' ProcessFrame_Status set ResponseReceived.
            Case &H46, &H47 ' FUNC_ID_ZW_IDENTIFY_NODE and FUNC_ID_ZW_SET_VALUE

            Case &H7

                ' The version is two decimal bytes joined with a dot, so bytes 3 and 4 of 4 and 5
                ' give "4.5".
                FWVersion = frame(3).ToString & "." & frame(4).ToString

                Dim xl As String = ""
                Dim xh As String = ""
                ' The manufacturer ID is built as zero-padded hex, so bytes 0x00 and 0x86 give
                ' "0086".
                xl = Hex(frame(5))
                xh = Hex(frame(6))
                If Len(xl) = 1 Then xl = "0" & xl
                If Len(xh) = 1 Then xh = "0" & xh
                ManufacID = xl & xh

                ' These bytes use CStr, which gives decimal text, not Hex, so bytes 3 and 12 give
                ' "0312"; a value of 100 or more adds a third digit.
                xl = CStr(frame(7))
                xh = CStr(frame(8))
                If Len(xl) = 1 Then xl = "0" & xl
                If Len(xh) = 1 Then xh = "0" & xh
                ManufacProdType = xl & xh

                xl = CStr(frame(9))
                xh = CStr(frame(10))
                If Len(xl) = 1 Then xl = "0" & xl
                If Len(xh) = 1 Then xh = "0" & xh
                ManufacProdID = xl & xh

                Dim ID As Integer = 0
                Dim [Type] As Integer = 0
                Dim Mcode As Integer = 0

                Try
                    'Manufacture Code
                    ID = (frame(6) + (frame(5) * 256))
                    If ID > 0 Then
                        [Type] = (frame(8) + (frame(7) * 256))
                        ' Mcode comes from bytes 9 and 10 and appears in the log as "ID=0x". Type
                        ' comes from bytes 7 and 8.
                        Mcode = (frame(10) + (frame(9) * 256))
                        Dim MfgName As String

                        MfgName = Global_Vars.gZwave.MfgIDToString(ID)
                        If MfgName Is Nothing Then MfgName = ""
                        ' Null and empty names from MfgIDToString both print as UNKNOWN.
                        If MfgName = "" Then MfgName = "UNKNOWN"
                        WriteMon("Z-Wave", "Controller Manufacturer: " & MfgName & ", ID=0x" & Hex(Mcode) & ", Type=0x" & Hex([Type]), "")
                    End If
                Catch ex As Exception
                    ' A failed lookup only resets these locals. ResponseReceived is never set for
                    ' &H7, while the firmware version line still gets logged.
                    ID = 0
                    [Type] = 0
                    Mcode = 0
                End Try

                WriteMon("Z-Wave", "Controller firmware version: " & FWVersion, "")
            Case &H61
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Received FUNC_ID_ZW_REMOVE_FAILED_NODE_ID, waiting for result status.")

                ' This response is only logged. The outcome of the removal arrives in the &H61
                ' status frame, which stores it in RemoveFailedNodeStatus.
                If (Global_Vars.gDebug And 64) <> 0 Then
                    If frame.Length > 3 Then
                        Dim buff As String = ""
                        ' Joins the payload as unpadded hex with hyphens, so bytes 0x01 and 0x0A
                        ' give "1-A".
                        For k As Integer = 3 To frame.Length - 1
                            If buff.Trim = "" Then
                                buff = Hex(frame(k))
                            Else
                                buff &= "-" & Hex(frame(k))
                            End If
                        Next
                        If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Received FUNC_ID_ZW_REMOVE_FAILED_NODE_ID: Remainder of frame:" & buff)
                    End If
                End If


            ' No response handling is needed here; ProcessFrame_Status handles the learn-mode
            ' progress values.
            Case &H50 ' FUNC_ID_ZW_SET_LEARN_MODE
            Case &H13

                ' UBound greater than 2 means byte 3 exists. This response only records whether
                ' the request was accepted; the final ResponseStatus and ResponseReceived come
                ' from the status frame with the same ID.
                If UBound(frame) > 2 Then
                    If frame(3) = 0 Then
                        SendData_Status = Enum_SendData_Status.Failure
                    Else
                        SendData_Status = Enum_SendData_Status.Success
                    End If
                End If

            Case &H14

                If UBound(frame) > 2 Then
                    If frame(3) = 0 Then
                        SendData_Status = Enum_SendData_Status.Failure
                    Else
                        SendData_Status = Enum_SendData_Status.Success
                    End If
                End If

            Case &H2 ' FUNC_ID_SERIAL_API_GET_INIT_DATA                        '0x02,  Returns View -> Nodes in Network

                ProcessInitData(frame)

                ' ProcessInitData always runs, but the flag is raised only when &H2 is the request
                ' that is pending, so an unrequested copy cannot end another request's wait.
                If RequestFunctionID = &H2 Then
                    ResponseReceived = True
                End If

            Case &H1C  ' FUNC_ID_ZW_GET_RANDOM
                If (Global_Vars.gDebug And 64) <> 0 Then Global_Utils.WriteDebugLog("Received FUNC_ID_ZW_GET_RANDOM (" + Hex(&H1C) + "), RequestFunctionID=" + Hex(RequestFunctionID), 64, False, False, False, False, False)

                ' Follows the same rule as &H2: decode first, then raise the flag only for a
                ' matching pending request.
                ProcessRandomData(frame)

                If RequestFunctionID = &H1C Then
                    ResponseReceived = True
                End If
            Case &H41

                If (Global_Vars.gDebug And 64) <> 0 Then Global_Utils.WriteDebugLog("Received FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO (" + Hex(&H41) + "), RequestFunctionID=" + Hex(RequestFunctionID), 64, False, False, False, False, False)

                ' Follows the same rule as &H2: decode first, then raise the flag only for a
                ' matching pending request.
                ProcessNodeInfo(frame)

                If RequestFunctionID = &H41 Then
                    ResponseReceived = True
                End If

            Case &H60

                ' ResponseReceived is not set here. The node information itself comes later
                ' through &H49 in ProcessFrame_Status.
                If frame.Length > 3 Then
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Received FUNC_ID_ZW_REQUEST_NODE_INFO = " & Hex(frame(3)))
                Else
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Received FUNC_ID_ZW_REQUEST_NODE_INFO, waiting for FUNC_ID_APPLICATION_CONTROLLER_UPDATE")
                End If

            Case &H3 'FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION
                ResponseReceived = True

            Case &H20 'FUNC_ID_ZW_MEMORY_GET_ID Attain the controller's Homeid aend NodeID

                Dim c As String = ""

                ' Bytes 3 to 6 hold the home ID and byte 7 the controller's own node ID. That node
                ' ID is also copied to gZwave.gOurNodeID.
                HomeIDRaw(0) = frame(3)
                HomeIDRaw(1) = frame(4)
                HomeIDRaw(2) = frame(5)
                HomeIDRaw(3) = frame(6)
                NodeID = frame(7)
                Global_Vars.gZwave.gOurNodeID = NodeID
                ' Each byte is padded to two hex digits, so bytes 0x0A, 0x1B, 0x2C and 0x03 give
                ' HomeID "0A1B2C03".
                c = Hex(frame(3))
                c = c.PadLeft(2, "0"c)
                HomeID = c
                c = Hex(frame(4))
                c = c.PadLeft(2, "0"c)
                HomeID = HomeID & c
                c = Hex(frame(5))
                c = c.PadLeft(2, "0"c)
                HomeID = HomeID & c
                c = Hex(frame(6))
                c = c.PadLeft(2, "0"c)
                HomeID = HomeID & c
                ResponseReceived = True
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("  ")
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("FUNC_ID_MEMORY_GET_ID Response received: NodeID=" & NodeID.ToString & ", HomeID=" & HomeID)
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("  ")

            Case &H80  ' GET_BACKGROUND_RSSI Callbacks

                Try
                    Dim len As Integer = 29
                    If len > 0 Then
                        Dim o As ReportData = New ReportData
                        o.ReportNode = 0
                        o.ReportFunction = &H80
                        ' ReDim 29 makes 30 slots. The loop fills slots 0 to 28 from frame bytes 3
                        ' to 31, so slot 29 stays zero.
                        ReDim o.ReportBuffer(29)
                        For i As Integer = 0 To 28
                            o.ReportBuffer(i) = frame(3 + i)
                        Next
                        ' If the frame is too short, the copy throws, the catch swallows it and
                        ' nothing is queued; ResponseReceived is still set below.
                        ReportQ.Add(o)
                    End If
                Catch ex As Exception

                End Try
                ResponseReceived = True

            Case &HBB ' FUNC_ID_ZW_GET_NEIGHBOR_COUNT success or failure says the library, so ignoring.

                If (Global_Vars.gDebug And 64) <> 0 Then
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW(vbCrLf)
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("NEIGHBOR COUNT FRAME: " & Debug_Frame(frame))
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW(vbCrLf)
                End If

                Try
                    Dim o As ReportData = New ReportData
                    o.ReportNode = 0
                    o.ReportFunction = &HBB
                    ' Queues a one-byte entry holding the neighbor count from byte 3, tagged node
                    ' 0 and &HBB like the RSSI entries.
                    ReDim o.ReportBuffer(0)
                    o.ReportBuffer(0) = frame(3)          'set the count

                    ReportQ.Add(o)
                Catch ex As Exception

                End Try
                ResponseReceived = True

            Case &HF4

                ' A frame without byte 3 leaves here before ResponseReceived is set, so
                ' ZTrollerSpeed keeps its earlier value.
                If frame.Length < 4 Then
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("RECEIVED FUNC_ID_PROPRIETARY_4 - but the frame length is INVALID")
                    Exit Sub
                End If

                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("RECEIVED FUNC_ID_PROPRIETARY_4, Payload=" & Hex(frame(3)))

                If frame(3) = 1 Then
                    ZTrollerSpeed = clsZwave.ZWave_Node_Speed.Speed_9600
                ElseIf frame(3) = 0 Then
                    ZTrollerSpeed = clsZwave.ZWave_Node_Speed.Speed_40000
                Else
                    ZTrollerSpeed = clsZwave.ZWave_Node_Speed.Unknown
                End If

                ResponseReceived = True

            Case &H17

                ' &H17 and &H3 both raise the flag without reading any payload.
                ResponseReceived = True

            Case Else

                If (Global_Vars.gDebug And 64) <> 0 Then
                    ' Unknown IDs are only logged, and only when debug bit 64 is set; no field
                    ' changes.
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW_RAW("ProcessFrame_RESPONSE ---UNKNOWN--- Type: " & Hex(frame(2)) & ", Frame=" & Debug_Frame(frame))
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Used to decode frames with header byte GET for 0x00 which is FRAME_TYPE_STATUS.
    ''' </summary>
    Private Sub ProcessFrame_Status(ByVal frame() As Byte)

        ' Status frames put their status value at byte 4 and, in some cases, a node ID at byte 5.
        If frame Is Nothing Then Exit Sub

        If frame.Length < 3 Then
            Exit Sub
        End If

        If (Global_Vars.gDebug And 64) <> 0 Then
            Try
                ' Converting byte 2 to FUNC_ID prints the ID by name; if that throws, the catch
                ' logs the same line with the ID in hex.
                Dim t_Type As ZW_Constants.FUNC_ID = frame(2)                                    'the header type
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW_RAW("ProcessFrame_STATUS from interface " & NodeID.ToString & " (" & IIf(String.IsNullOrEmpty(gFriendlyName), "( )", gFriendlyName) & ") Type: " & t_Type.ToString & ", Length: " & frame.Length.ToString & ", Frame=" & Debug_Frame(frame))
            Catch ex As Exception
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW_RAW("ProcessFrame_STATUS from interface " & NodeID.ToString & " (" & IIf(String.IsNullOrEmpty(gFriendlyName), "( )", gFriendlyName) & ") Type: " & Hex(frame(2)) & ", Length: " & frame.Length.ToString & ", Frame=" & Debug_Frame(frame))
            End Try
        End If

        Select Case frame(2)
            Case &H84 ' FUNC_ID_ZW_SET_LEARN_MODE_DONE

            Case &H83 'FUNC_ID_ZW_STORE_NODE_INFO    'this creates the new nodeinfo for slave nodes.

                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("FRAME STATUS: STORE_NODE_INFO")
                Dim nid As Byte = frame(4) ' this is for node nid

            Case &H61
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Received Status: FUNC_ID_ZW_REMOVE_FAILED_NODE_ID, Status=" & Hex(frame(4)))

                ' Storing the removal result and raising the flag together lets the code waiting
                ' on this request read the status once the flag is seen.
                RemoveFailedNodeStatus = frame(4)

                ' added 08072011 Exclude Devices Loop Fix
                ResponseReceived = True ' added to correct looping looping problem
            Case &H4A 'ADD_NODE_STATUS_DONE_MESG 0x4A Function id

                ' Protocol-done means the node has joined. The rest is left to
                ' ReplicationSendCompleteProc on a pool thread, and ResponseReceived is left unset
                ' on this path.
                AddRemoveNodeStatus = frame(4)

                If AddRemoveNodeStatus = ZW_Constants.new_node_status_values.ADD_NODE_STATUS_PROTOCOL_DONE Then

                    m_replicationStatus = replication_status_values.REPLICATION_STARTED

                    LastNodeIDAdded = frame(5)
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("ProcessFrame_Status / FUNC_ID_ZW_ADD_NODE_TO_NETWORK - ADD_NODE_STATUS_PROTOCOL_DONE")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")

                    ' Nothing is passed as state, so the worker has to use instance fields such as
                    ' LastNodeIDAdded and m_replicationStatus.
                    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ReplicationSendCompleteProc), Nothing)
                Else
                    'Device list in device manager not updating fix
                    ResponseReceived = True
                End If

            Case &H4B 'ADD_NODE_STATUS_FAILED_MESG 0x4B Function id


                AddRemoveNodeStatus = frame(4)
                ' Byte 5 is recorded only when the failure happened while adding a node or
                ' controller; other failure statuses just update AddRemoveNodeStatus.
                If (AddRemoveNodeStatus = ZW_Constants.new_node_status_values.ADD_NODE_STATUS_ADDING_NODE) Or (AddRemoveNodeStatus = ZW_Constants.new_node_status_values.ADD_NODE_STATUS_ADDING_CONTROLLER) Then
                    NodeRemoved = frame(5)

                End If

            Case &H49  'FUNC_ID_APPLICATION_CONTROLLER_UPDATE callback, Request Network Update
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("================================================================")
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Received FUNC_ID_APPLICATION_CONTROLLER_UPDATE, calling Process")
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("================================================================")

                ' The whole frame is passed on as is; this case does not set ResponseReceived.
                ProcessControllerUpdate(frame)

            Case &H46  'FUNC_ID_ZW_IDENTIFY_NODE
                ResponseReceived = True

            Case &H47  'FUNC_ID_ZW_SET_VALUE

                ResponseReceived = True

            Case &H48  'Neighbor Update

                ' Byte 4 is kept raw and then mapped: 33 and 34 give ResponseStatus 0, and 35
                ' gives 2. Any other value leaves ResponseStatus unchanged, but the flag is still
                ' raised.
                NodeNeighborUpdateResponse = frame(4)
                If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Frame response for Neighbor Update received: " & Hex(NodeNeighborUpdateResponse))
                If NodeNeighborUpdateResponse = 33 Then ResponseStatus = 0 'RDT transmit completed ok; TRANSMIT_COMPLETE_OK 
                If NodeNeighborUpdateResponse = 34 Then ResponseStatus = 0 'RDT transmit completed no ACK; TRANSMIT_COMPLETE_NO_ACK 
                If NodeNeighborUpdateResponse = 35 Then ResponseStatus = 2 'RDT transmit failed ; TRANSMIT_COMPLETE_FAIL

                ResponseReceived = True

            Case &H4 ' FUNC_APPLICATION_COMMAND_HANDLER

                ' Every command-handler frame whose byte 3 is not 8 goes to
                ' ApplicationCommandHandler; frames with 8 are dropped.
                If Not frame(3) = 8 Then
                    ApplicationCommandHandler(frame)
                End If

            Case &H13  'FUNC_ID_ZW_SEND_DATA, 0x13

                ' This completes the exchange whose acceptance the response frame recorded in
                ' SendData_Status. Byte 4 carries the transmit result.
                ResponseStatus = frame(4)
                ResponseReceived = True

            Case &H14

                ResponseStatus = frame(4)
                ResponseReceived = True


            Case &H50 ' FUNC_ID_ZW_SET_LEARN_MODE

                ' Learn-mode byte 4 values: 7 sets the error state, 1 the started state, and 6
                ' finishes the learn. Other values change nothing.
                If frame(4) = 7 Then '*** REPLICATION ERROR ***

                    m_replicationStatus = replication_status_values.REPLICATION_ERROR

                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("ProcessFrame_Status / FUNC_ID_ZW_SET_LEARN_MODE - REPLICATION ERROR")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Reset Replication Flags Call 3")

                ElseIf frame(4) = 1 Then

                    m_replicationStatus = replication_status_values.REPLICATION_STARTED

                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("ProcessFrame_Status / FUNC_ID_ZW_SET_LEARN_MODE - REPLICATION STARTED")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")

                ElseIf frame(4) = 6 Then

                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("ProcessFrame_Status / FUNC_ID_ZW_SET_LEARN_MODE - LEARN DONE")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")

                    ' Byte 5 is recorded before Replicate_Transfer_Primary is set and the worker
                    ' starts, so ControllerInfoProc can see both.
                    LastNodeIDAdded = frame(5)

                    Global_Vars.Replicate_Transfer_Primary = True

                    Dim t_ControllerInfoProc As New Thread(AddressOf ControllerInfoProc)
                    ' Every worker thread started here gets HSCulture, so its culture-sensitive
                    ' formatting matches the rest of the program.
                    t_ControllerInfoProc.CurrentCulture = Global_Vars.HSCulture
                    t_ControllerInfoProc.Start()

                End If

            Case &H42

                ' Node state is cleared on this thread before ControllerModeProc starts, so the
                ' worker never sees the old list.
                ResetNodes()

                Dim t_ControllerModeProc As New Thread(AddressOf ControllerModeProc)
                t_ControllerModeProc.CurrentCulture = Global_Vars.HSCulture
                t_ControllerModeProc.Start()

            Case &H43  ' FUNC_ID_ZW_NEW_CONTROLLER

                ' New-controller byte 4 values: 0 is an error and 2 means started. Value 1 resets
                ' the nodes before ControllerInfoProc runs, unlike the &H50 and &H4D paths.
                If (frame(4) = 0) Then

                    m_replicationStatus = replication_status_values.REPLICATION_ERROR

                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Reset Replication Flags Call 2")

                ElseIf frame(4) = 2 Then

                    m_replicationStatus = replication_status_values.REPLICATION_STARTED

                ElseIf (frame(4) = 1) Then

                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("ProcessFrame_Status / FUNC_ID_ZW_NEW_CONTROLLER - LEARN DONE")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")

                    ResetNodes()

                    Dim t_ControllerInfoProc As New Thread(AddressOf ControllerInfoProc)
                    t_ControllerInfoProc.CurrentCulture = Global_Vars.HSCulture
                    t_ControllerInfoProc.Start()

                End If

            Case &H4D  'FUNC_ID_ZW_CONTROLLER_CHANGE

                ' Controller-change byte 4 values: 7 is an error and 1 means started. Value 5
                ' records byte 5 as the node ID and then starts ControllerInfoProc.
                If frame(4) = 7 Then

                    m_replicationStatus = replication_status_values.REPLICATION_ERROR

                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("Reset Replication Flags Call 1")

                ElseIf frame(4) = 1 Then

                    m_replicationStatus = replication_status_values.REPLICATION_STARTED

                ElseIf frame(4) = 5 Then

                    LastNodeIDAdded = frame(5)

                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("ProcessFrame_Status / FUNC_ID_ZW_CONTROLLER_CHANGE - LEARN DONE")
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW("")

                    Dim t_ControllerInfoProc As New Thread(AddressOf ControllerInfoProc)
                    t_ControllerInfoProc.CurrentCulture = Global_Vars.HSCulture
                    t_ControllerInfoProc.Start()
                End If

            Case Else

                If (Global_Vars.gDebug And 64) <> 0 Then
                    ' Unlike the response dispatcher, this logs the unknown ID in decimal through
                    ' ToString, not in hex.
                    If (Global_Vars.gDebug And 64) = 64 Then Global_Utils.fDEBUG_ZW_RAW("ProcessFrame_STATUS ---UNKNOWN--- Type: " & frame(2).ToString & ", Frame=" & Debug_Frame(frame))
                End If

        End Select

    End Sub

#End Region

End Class

#If Not Casscript Then
#End If
