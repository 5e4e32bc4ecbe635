' Builds Z-Wave command frames for scenes, switch-all, climate control schedule override, node
' naming and a manufacturer-proprietary LED indicator, and sends them through gZwave.SendRawBytes
' (queued) or SendRawBytesLocal (when the no-queue flag is set). Replies come back as byte arrays;
' a five-byte reply reading "ERROR" marks a failed request, and methods then fall back to an empty
' string, Nothing, -1 or a default structure. The "_Real" methods only send and return the raw or
' converted reply, while their callers check node IDs, replies and lengths.
' Get_Leviton_Controller_LED passes its reply on to Handle_Leviton_Controller_LED, which only
' writes to the log. Convert_ZWave_Name decodes the name and location reports.
Imports System.Text
Imports Scheduler.Classes
Imports Zensys.ZWave

Partial Public Class clsZwave
    Inherits MarshalByRefObject


    ' Private Const SWITCHED_ON As Integer = 255  ' declared in clsZwave.vb


    Friend Function Set_Scene_Config_in_Device(ByVal dv As DeviceClass, ByVal scene_id As Integer, ByVal duration As Integer, ByVal level As Integer) As String
        ' Only six of the seven declared bytes are sent, because the length argument to
        ' SendRawBytes below is 6. CByte throws for any scene_id, duration or level outside 0 to
        ' 255.
        Dim frame(6) As Byte
        Dim rbyte() As Byte
        Dim s As String = ""

        frame(0) = &H2C 'Command Class Scene Activation
        frame(1) = &H1  'Set
        frame(2) = CByte(scene_id)
        frame(3) = CByte(duration)
        ' Byte 4 is &H0 only when level equals SWITCHED_ON and the device is not a binary switch.
        ' For example, level 255 on a multilevel device gives &H0, the same level on a binary
        ' switch gives &H80, and level 50 gives &H80 on any device.
        If level = SWITCHED_ON Then
            If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_BINARY Then
                frame(4) = &H80
            Else
                frame(4) = &H0
            End If
        Else
            frame(4) = &H80
        End If
        frame(5) = CByte(level)

        ' No report is awaited here (the wait flag is False and the expected class is 0), so
        ' whatever SendRawBytes returns is passed back as text.
        rbyte = gZwave.SendRawBytes(dv.zwave_nodeid, frame, 6, False, 0, Nothing, ZWSecureTrans.Undefined)
        Try
            ' Decoding a Nothing reply throws, and the catch then leaves s as "".
            s = System.Text.ASCIIEncoding.Default.GetString(rbyte)
        Catch ex As Exception
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Sends the switch-all set frame for the given mode and returns the reply decoded as text, or
    ''' "" if it can't be decoded.
    ''' </summary>
    Public Function Set_SwitchAll_Config_Real(ByVal nodeid As Integer, ByVal mode As ALL_SWITCH_MODES) As String
        Dim frame(), rbyte() As Byte
        Dim s As String = ""

        frame = FrameGenerator.Zw_SwitchAllSetFrame(mode)
        rbyte = gZwave.SendRawBytes(nodeid, frame, frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        Try
            s = System.Text.ASCIIEncoding.Default.GetString(rbyte)
        Catch ex As Exception
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Returns the level byte from the switch-all report, or -1 when the reply reads "ERROR". If
    ''' there is no reply or it is shorter than three bytes, the exception is swallowed and the
    ''' result is 0.
    ''' </summary>
    Public Function Get_SwitchAll_Level_Real(ByVal nodeid As Integer, Optional ByVal no_queue As Boolean = False) As Integer
        Dim frame(), rbyte() As Byte
        '-1 for ERROR
        Dim level_RET As Integer
        Dim rS As String

        rbyte = Nothing
        frame = FrameGenerator.Zw_SwitchAllGetFrame
        ' In both branches the reply is read from rbyte afterward: the local send receives rbyte
        ' as an argument, and the queued send returns it. Both wait for a SWITCH_ALL report.
        If no_queue Then
            SendRawBytesLocal(rbyte, nodeid, frame, frame.Length, True, CommandClass.SWITCH_ALL, New Byte() {FrameIndex.SwitchAll_Switch.SWITCH_ALL_REPORT}, ZWSecureTrans.Undefined)
        Else
            rbyte = gZwave.SendRawBytes(nodeid, frame, frame.Length, True, CommandClass.SWITCH_ALL, New Byte() {FrameIndex.SwitchAll_Switch.SWITCH_ALL_REPORT}, ZWSecureTrans.Undefined)
        End If

        Try
            rS = System.Text.ASCIIEncoding.Default.GetString(rbyte)
            If rS = "ERROR" Then Return -1
        Catch ex As Exception
        End Try

        Try
            ' The report carries the level at index 2 after the class and command bytes. For
            ' example, a reply of {class, report, &HFF} gives 255.
            level_RET = rbyte(2)
        Catch ex As Exception
        End Try
        Return level_RET
    End Function
    ''' <summary>
    ''' Concatenates two frames into a new array. When one input is Nothing the other array itself
    ''' is returned rather than a copy, and two Nothing inputs give Nothing.
    ''' </summary>
    Public Function Append_Frames(ByVal Frame1() As Byte, ByVal Frame2() As Byte) As Byte()
        Dim New_Frame() As Byte
        Dim len As Integer
        If Frame1 Is Nothing Then
            If Frame2 Is Nothing Then
                Return Nothing
            Else
                Return Frame2
            End If
        Else
            If Frame2 Is Nothing Then
                Return Frame1
            Else
                len = Frame1.Length + Frame2.Length
                ' ReDim takes an upper bound, so a 3-byte frame plus a 2-byte frame gives len 5
                ' and bounds 0 to 4.
                ReDim New_Frame(len - 1)
                Array.Copy(Frame1, New_Frame, Frame1.Length)
                Array.Copy(Frame2, 0, New_Frame, Frame1.Length, Frame2.Length)
                Return New_Frame
            End If
        End If
    End Function
    ''' <summary>
    ''' Requests the schedule override report and returns the raw reply bytes. It returns Nothing
    ''' for an "ERROR" reply or for no reply, and logs a warning when there is no reply.
    ''' </summary>
    Public Function Get_Climate_Control_Schedule_Override_Real(ByVal nodeid As Integer, Optional ByVal no_queue As Boolean = False) As Byte()
        Dim frame(), rbyte() As Byte
        Dim s As String = ""

        rbyte = Nothing
        frame = FrameGenerator.Zw_ScheduleOverrideGetFrame
        If no_queue Then
            SendRawBytesLocal(rbyte, nodeid, frame, frame.Length, True, CommandClass.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, New Byte() {FrameIndex.ControlSchedule.CLIMATE_CONTROL_SCHEDULE_OVERRIDE_REPORT}, ZWSecureTrans.Undefined)
        Else
            rbyte = gZwave.SendRawBytes(nodeid, frame, frame.Length, True, CommandClass.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, New Byte() {FrameIndex.ControlSchedule.CLIMATE_CONTROL_SCHEDULE_OVERRIDE_REPORT}, ZWSecureTrans.Undefined)
        End If
        Try
            s = System.Text.ASCIIEncoding.Default.GetString(rbyte)
            If s = "ERROR" Then Return Nothing
        Catch ex As Exception
        End Try
        If rbyte Is Nothing Then
            WriteMon("Warning", "No response to Get Climate Control Schedule Override (real) request for node " & nodeid.ToString, "")
            Return Nothing
        End If
        Return rbyte
    End Function
    ''' <summary>
    ''' Parses the schedule override report into a structure. Its defaults, Setback "ERROR" and
    ''' State Reserved, are returned unchanged on an invalid node, a missing reply or a malformed
    ''' reply.
    ''' </summary>
    Public Function Get_Climate_Control_Schedule_Override(ByVal nodeid As Integer, Optional ByVal no_queue As Boolean = False, Optional ByVal Data() As Byte = Nothing) As ZW_Constants.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        Dim response As New ZW_Constants.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        Dim b As Byte

        response.Setback = "ERROR"
        response.State = ZW_Constants.ZW_CLASS_CLIMATE_CONTROL_SCHEDULE_State.Reserved
        If InvalidNode(nodeid) Then
            WriteMon("Z-Wave Warning", "Invalid Node ID given to Get Climate Control Schedule Override: " & nodeid.ToString, "")
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Invalid Node ID given to Get Climate Control Schedule Override: " & nodeid.ToString)
            Return response
        End If

        ' Supplied data of exactly four bytes, such as a report already received, is parsed
        ' without a new request. Any other length is discarded and the device is queried instead.
        If Not Data Is Nothing Then
            If Data.Length <> 4 Then Data = Nothing
        End If
        If Data Is Nothing Then
            Data = Get_Climate_Control_Schedule_Override_Real(nodeid, no_queue)
            If Data Is Nothing Then
                WriteMon("Warning", "No response to Get Climate Control Schedule Override request for node " & nodeid.ToString, "")
                Return response
            End If
        End If

        Try
            ' A queried reply of four or more bytes is accepted here, but only its first four
            ' bytes are read.
            If Data.Length < 4 Then Return response
            If Data(0) <> CommandClass.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE Then Return response
            If Data(1) <> FrameIndex.ControlSchedule.CLIMATE_CONTROL_SCHEDULE_OVERRIDE_REPORT Then Return response
            ' Only the low two bits of byte 2 hold the state. For example, &H06 And &H3 gives 2.
            b = Data(2) And &H3
            response.State = CType(b, ZW_Constants.ZW_CLASS_CLIMATE_CONTROL_SCHEDULE_State)
            response.Setback = Get_Climate_Control_Setback_State(Data(3))
        Catch ex As Exception
        End Try
        Return response
    End Function
    ''' <summary>
    ''' Resolves the node ID to query: a child device uses its parent's node ID. It then fetches the
    ''' override report and checks that the reply is present and at least four bytes long, writing a
    ''' debug message at each failed check.
    ''' </summary>
    Public Sub Get_Set_Climate_Control_Schedule_Override(ByRef dv As DeviceClass, Optional ByVal no_queue As Boolean = False)
        Dim nodeid As Integer
        Dim rbyte() As Byte
        Try
            ' If the parent lookup fails or returns Nothing, nodeid keeps its default of 0, and
            ' the InvalidNode check below decides what happens.
            If (dv.misc And dvMISC.ZWAVE_CHILD) <> 0 Then
                Dim parent_dv As DeviceClass = Nothing
                Try
                    parent_dv = ZWave_Utils.Get_ZWave_Parent(dv)
                Catch ex As Exception
                    parent_dv = Nothing
                End Try
                If Not parent_dv Is Nothing Then
                    nodeid = parent_dv.zwave_nodeid
                End If
            Else
                nodeid = dv.zwave_nodeid
            End If
            If InvalidNode(nodeid) Then
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("ERROR: Get_Set_Climate_Control_Schedule_Override called with an invalid Node ID: " & nodeid.ToString)
                Exit Sub
            End If
            rbyte = Get_Climate_Control_Schedule_Override_Real(nodeid, no_queue)
            If rbyte Is Nothing Then
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("WARNING: Get_Set_Climate_Control_Schedule_Override called _Real and was returned no data.  Node ID: " & nodeid.ToString)
                Exit Sub
            End If
            If rbyte.Length < 1 Then
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("WARNING: Get_Set_Climate_Control_Schedule_Override called _Real and was returned no data.  Node ID: " & nodeid.ToString)
                Exit Sub
            End If
            If rbyte.Length < 4 Then
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("WARNING: Get_Set_Climate_Control_Schedule_Override called _Real and was returned short data.  Node ID: " & nodeid.ToString)
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception, including one from the parent lookup, is logged to the monitor and to
            ' the debug output instead of being rethrown.
            WriteMon("Z-Wave Error", "Exception getting climate control schedule override for node " & nodeid.ToString & ": " & ex.Message, "")
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Exception getting climate control schedule override for node " & nodeid.ToString & ": " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Decodes a node naming report: bytes 0 and 1 are class and command, the low three bits of
    ''' byte 2 choose the character presentation, and the text starts at byte 3. NUL characters are
    ''' removed from the result.
    ''' </summary>
    Public Function Convert_ZWave_Name(ByVal rbyte() As Byte) As String
        Dim rs As String = "", generator() As Byte
        Dim rlen, x As Integer
        Dim cp As ZW_Constants.ZW_Char_Presentation

        Try
            rlen = rbyte.Length
            If rlen < 4 Then Return ""
            ' A first text byte of zero is taken as an empty name.
            If rbyte(3) = 0 Then Return ""
            cp = rbyte(2) And &H7
            ' The text length is rlen - 3, so the upper bound is rlen - 4. For example, a 7-byte
            ' reply copies bytes 3 to 6 into a 4-element array.
            ReDim generator(rbyte.Length - 4)
            Array.Copy(rbyte, 3, generator, 0, rbyte.Length - 3)
            Select Case cp
                Case ZW_Constants.ZW_Char_Presentation.Numeric
                    rs = ""
                    For x = 0 To generator.Length - 1
                        ' In the numeric presentation each byte becomes one character through Chr.
                        rs &= Chr(generator(x))
                    Next
                Case ZW_Constants.ZW_Char_Presentation.Unicode
                    ' Encoding.Unicode reads the bytes as little-endian UTF-16, two bytes per
                    ' character.
                    rs = System.Text.ASCIIEncoding.Unicode.GetString(generator)
                Case Else
                    rs = System.Text.ASCIIEncoding.ASCII.GetString(generator)
            End Select
            rs = rs.Replace(Chr(0), "")
            Return rs

        Catch ex As Exception
            ' On an exception, rs is returned as it was when the exception was thrown, which is ""
            ' if decoding never completed.
            Return rs
        End Try
    End Function

    ''' <summary>
    ''' Requests the node location report and decodes it with Convert_ZWave_Name. It returns "" on
    ''' an "ERROR" reply, no reply or a conversion failure.
    ''' </summary>
    Function Get_NodeName_Location_Real(ByVal nodeid As Integer, Optional ByVal no_queue As Boolean = False) As String
        Dim frame(), rbyte() As Byte
        Dim s As String = ""

        rbyte = Nothing
        frame = FrameGenerator.Zw_NodeNamingNodeLocationGetFrame
        If no_queue Then
            SendRawBytesLocal(rbyte, nodeid, frame, frame.Length, True, CommandClass.COMMAND_CLASS_NODE_NAMING_OBSOLETED, New Byte() {FrameIndex.NodeNaming.NODE_NAMING_NODE_LOCATION_REPORT}, ZWSecureTrans.Undefined)
        Else
            rbyte = gZwave.SendRawBytes(nodeid, frame, frame.Length, True, CommandClass.COMMAND_CLASS_NODE_NAMING_OBSOLETED, New Byte() {FrameIndex.NodeNaming.NODE_NAMING_NODE_LOCATION_REPORT}, ZWSecureTrans.Undefined)
        End If
        Try
            s = System.Text.ASCIIEncoding.Default.GetString(rbyte)
            If s = "ERROR" Then Return ""
        Catch ex As Exception
        End Try
        If rbyte Is Nothing Then
            WriteMon("Warning", "No response to Get Location request for node " & nodeid.ToString, "")
            Return ""
        Else
            Try
                Return Convert_ZWave_Name(rbyte)
            Catch ex As Exception
                WriteMon("Error", "Exception converting Z-Wave name for Location: " & ex.Message, "")
                Return ""
            End Try
        End If
    End Function
    ''' <summary>
    ''' Same flow as Get_NodeName_Location_Real, but it asks for the node name report.
    ''' </summary>
    Function Get_NodeName_Name_Real(ByVal nodeid As Integer, Optional ByVal no_queue As Boolean = False) As String
        Dim frame(), rbyte() As Byte
        Dim s As String = ""
        rbyte = Nothing
        frame = FrameGenerator.Zw_NodeNamingNodeNameGetFrame
        If no_queue Then
            SendRawBytesLocal(rbyte, nodeid, frame, frame.Length, True, CommandClass.COMMAND_CLASS_NODE_NAMING_OBSOLETED, New Byte() {FrameIndex.NodeNaming.NODE_NAMING_NODE_NAME_REPORT}, ZWSecureTrans.Undefined)
        Else
            rbyte = gZwave.SendRawBytes(nodeid, frame, frame.Length, True, CommandClass.COMMAND_CLASS_NODE_NAMING_OBSOLETED, New Byte() {FrameIndex.NodeNaming.NODE_NAMING_NODE_NAME_REPORT}, ZWSecureTrans.Undefined)
        End If
        Try
            s = System.Text.ASCIIEncoding.Default.GetString(rbyte)
            If s = "ERROR" Then Return ""
        Catch ex As Exception
        End Try
        If rbyte Is Nothing Then
            WriteMon("Warning", "No response to Get Location request for node " & nodeid.ToString, "")
            Return ""
        Else
            Try
                Return Convert_ZWave_Name(rbyte)
            Catch ex As Exception
                WriteMon("Error", "Exception converting Z-Wave name for Name: " & ex.Message, "")
                Return ""
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sends the proprietary LED set frame to every node in NodeList. It returns True only when
    ''' Send_To_NodeList returns 0.
    ''' </summary>
    Friend Function Set_Leviton_Controller_LED(ByVal NodeList As String, ByVal LED_MASK As Byte, ByVal LED_VALUE As Byte, ByVal No_Queue As Boolean) As Boolean
        Dim sList As New List(Of String)
        Dim rbyte_list As List(Of Byte)
        Dim rbyte() As Byte
        Dim sMsg As String

        ' Each of A1 to A4 is listed when its mask bit is set; this list is used only for the debug
        ' message.
        If (LED_MASK And &H1) <> 0 Then sList.Add("A1")
        If (LED_MASK And &H2) <> 0 Then sList.Add("A2")
        If (LED_MASK And &H4) <> 0 Then sList.Add("A3")
        If (LED_MASK And &H8) <> 0 Then sList.Add("A4")

        sMsg = ""
        If sList.Count > 0 Then
            ' Join uses a space separator, so a mask of &H5 logs "A1 A3", and a mask with none of
            ' the four low bits set logs "(All Reset)".
            sMsg = Join(sList.ToArray)
        Else
            sMsg = "(All Reset)"
        End If

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Setting LEDs on nodes " & NodeList & " to: " & sMsg)
        rbyte_list = New List(Of Byte)
        ' Five fixed header bytes are followed by the mask and value bytes, giving a 7-byte frame.
        ' The fifth header byte is 1 here, while the get request below uses 2.
        rbyte_list.Add(145) 'Manufacturer Proprietary
        rbyte_list.Add(0)
        rbyte_list.Add(29)
        rbyte_list.Add(13)
        rbyte_list.Add(1)
        rbyte_list.Add(LED_MASK)  'Mask
        rbyte_list.Add(LED_VALUE)  'Value
        rbyte = rbyte_list.ToArray

        Return IIf(Send_To_NodeList(NodeList, rbyte, No_Queue, False) = 0, True, False)
    End Function

    ''' <summary>
    ''' Sends the five-byte proprietary LED get request and waits for a reply that starts with class
    ''' 145 and the bytes 0, 29, 13, 3. A usable reply is passed to Handle_Leviton_Controller_LED.
    ''' </summary>
    Friend Sub Get_Leviton_Controller_LED(ByVal NodeID As Integer, ByVal No_Queue As Boolean)
        Dim rbyte_list As List(Of Byte)
        Dim frame() As Byte
        Dim rbyte() As Byte = Nothing

        rbyte_list = New List(Of Byte)
        rbyte_list.Add(145) 'Manufacturer Proprietary
        rbyte_list.Add(0)
        rbyte_list.Add(29)
        rbyte_list.Add(13)
        rbyte_list.Add(2)
        frame = rbyte_list.ToArray

        If No_Queue Then
            SendRawBytesLocal(rbyte, NodeID, frame, frame.Length, True, 145, New Byte() {0, 29, 13, 3}, ZWSecureTrans.Undefined)
        Else
            rbyte = gZwave.SendRawBytes(NodeID, frame, frame.Length, True, 145, New Byte() {0, 29, 13, 3}, ZWSecureTrans.Undefined)
        End If
        If rbyte Is Nothing Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Get_Leviton_Controller_LED for node " & NodeID.ToString & " (No_Queue=" & No_Queue.ToString & ") returned NOTHING")
            Exit Sub
        Else
            ' Only a five-byte reply can spell "ERROR", so the text check is limited to that
            ' length.
            If rbyte.Length = 5 Then
                If System.Text.ASCIIEncoding.Default.GetString(rbyte) = "ERROR" Then
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Get_Leviton_Controller_LED for node " & NodeID.ToString & " (No_Queue=" & No_Queue.ToString & ") returned ERROR")
                    Exit Sub
                End If
            End If
        End If

        Handle_Leviton_Controller_LED(NodeID, No_Queue, rbyte)
    End Sub
    ''' <summary>
    ''' Validates an LED report and only logs it. Data must be at least five bytes long and start
    ''' with 145, 0, 29, 13, 3, or it is ignored. A frame shorter than five bytes is also logged as
    ''' bad.
    ''' </summary>
    Friend Sub Handle_Leviton_Controller_LED(ByVal NodeID As Integer, ByVal No_Queue As Boolean, ByVal Data() As Byte)
        Dim sStatus As String

        If Data Is Nothing Then
            Exit Sub
        End If
        If Data.Length < 5 Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Leviton BAD FRAME LED Data for node " & NodeID.ToString & " = " & ZwaveAPI.Debug_Frame(Data))
            WriteMon("DEBUG Error", "Leviton BAD FRAME LED Data for node " & NodeID.ToString & " = " & ZwaveAPI.Debug_Frame(Data), "")
            Exit Sub
        End If

        If (Data(0) = 145) And (Data(1) = 0) And (Data(2) = 29) And (Data(3) = 13) And (Data(4) = 3) Then
            WriteMon("DEBUG Warning", "Leviton LED Data for node " & NodeID.ToString & " = " & ZwaveAPI.Debug_Frame(Data), "")
            sStatus = ""
            ' Bytes 5 to 9 are labelled and any bytes after them are ignored. A 7-byte report
            ' yields only "Mode" and "LED Combined". Hex writes no leading zeros, so &H05 appears
            ' as "5".
            For cnt As Integer = 5 To Data.Length - 1
                Select Case cnt
                    Case 5
                        sStatus &= "Mode:" & Hex(Data(cnt))
                    Case 6
                        sStatus &= ", LED Combined:" & Hex(Data(cnt))
                    Case 7
                        sStatus &= ", Zone:" & Hex(Data(cnt))
                    Case 8
                        sStatus &= ", Scene:" & Hex(Data(cnt))
                    Case 9
                        sStatus &= ", Mask:" & Hex(Data(cnt))
                End Select
            Next
            WriteMon("DEBUG Warning", "Leviton LED Data parsed: " & sStatus, "")
        End If
    End Sub
    ''' <summary>
    ''' Builds an 8-byte proprietary frame whose last byte is the node ID that should receive
    ''' indicator notifications, and sends it to NodeID without waiting for a report. Either invalid
    ''' node ID returns False before anything is sent.
    ''' </summary>
    Friend Function Enable_Leviton_Controller_Notify(ByVal NodeID As Integer, ByVal BravoBexNode As Integer, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim b(7), rb() As Byte

        ' This debug line is written before the node IDs are checked, so it also appears for
        ' requests that are then rejected.
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("ENABLING LEVITON CONTROLLER INDICATOR NOTIFICATION: Node " & NodeID.ToString & " will send notifications to BravoBex controller at node " & BravoBexNode.ToString)
        If InvalidNode(NodeID) Then Return False
        If InvalidNode(BravoBexNode) Then Return False

        Try
            rb = Nothing
            b(0) = 145 'Manufacturer Proprietary
            b(1) = 0
            b(2) = 29
            b(3) = 7
            b(4) = 0
            b(5) = 8
            b(6) = 1
            b(7) = CByte(BravoBexNode)

            If NoQueue Then
                ' The no-queue path returns SendRawBytesLocal's result, while the queued path
                ' returns True whatever the reply is. An exception while building or sending
                ' returns False.
                Return SendRawBytesLocal(rb, NodeID, b, b.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
            Else
                rb = gZwave.SendRawBytes(NodeID, b, b.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
                Return True
            End If

        Catch ex As Exception
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Error enabling Leviton controller indicator notifications for node " & NodeID.ToString & " to BravoBex at node " & BravoBexNode.ToString & " :" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Truncates to 16 characters first and trims afterward, so the stored text can be shorter than
    ''' 16. For example, "  Kitchen counter top" becomes "  Kitchen counte" and then "Kitchen
    ''' counte".
    ''' </summary>
    Public Function Set_NodeName_Location_Real(ByVal nodeid As Integer, ByVal location As String, ByVal ASCII As Boolean, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim frame() As Byte, rbyte() As Byte = Nothing
        Dim coding As Byte, short_location() As Byte

        If location.Length > 16 Then location = Microsoft.VisualBasic.Left(location, 16)
        location = location.Trim
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Changing location name for node " & nodeid.ToString & " to /" & location & "/")
        If ASCII Then
            coding = ZW_Constants.ZW_Char_Encoding.ASCII
            ' ASCII encoding replaces characters outside 7-bit ASCII with "?". The UTF-16 branch
            ' below uses two bytes per character, up to 32 bytes.
            short_location = System.Text.ASCIIEncoding.ASCII.GetBytes(location)
        Else
            coding = ZW_Constants.ZW_Char_Encoding.UNICODE_UTF16
            short_location = System.Text.ASCIIEncoding.Unicode.GetBytes(location)
        End If
        frame = FrameGenerator.Zw_NodeNamingNodeLocationSetFrame(coding, short_location)

        ' Only the no-queue path checks the reply. No reply, or a single zero byte, returns False,
        ' while the queued path always returns True.
        If NoQueue Then
            SendRawBytesLocal(rbyte, nodeid, frame, frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
            If rbyte Is Nothing Then
                Return False
            ElseIf (rbyte.Length = 1) And (rbyte(0) = 0) Then
                Return False
            End If
        Else
            rbyte = gZwave.SendRawBytes(nodeid, frame, frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same rules as Set_NodeName_Location_Real: truncate to 16 characters, then trim, encode as
    ''' ASCII or UTF-16, and send the name set frame.
    ''' </summary>
    Public Function Set_NodeName_Name_Real(ByVal nodeid As Integer, ByVal name As String, ByVal ASCII As Boolean, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim frame() As Byte, rbyte() As Byte = Nothing
        Dim coding As Byte, short_name() As Byte

        If name.Length > 16 Then name = Microsoft.VisualBasic.Left(name, 16)
        name = name.Trim

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Changing name of node " & nodeid.ToString & " to /" & name & "/")
        If ASCII Then
            short_name = System.Text.ASCIIEncoding.ASCII.GetBytes(name)
            coding = ZW_Constants.ZW_Char_Encoding.ASCII
        Else
            short_name = System.Text.ASCIIEncoding.Unicode.GetBytes(name)
            coding = ZW_Constants.ZW_Char_Encoding.UNICODE_UTF16
        End If
        frame = FrameGenerator.Zw_NodeNamingNodeNameSetFrame(coding, short_name)

        ' As with the location setter, False comes only from the no-queue path, on no reply or on
        ' a single zero byte.
        If NoQueue Then
            SendRawBytesLocal(rbyte, nodeid, frame, frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
            If rbyte Is Nothing Then
                Return False
            ElseIf (rbyte.Length = 1) And (rbyte(0) = 0) Then
                Return False
            End If
        Else
            rbyte = gZwave.SendRawBytes(nodeid, frame, frame.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        End If
        Return True
    End Function

End Class
