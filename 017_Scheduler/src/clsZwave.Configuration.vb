' Builds and sends Z-Wave frames that write or read device configuration parameters, wake-up
' intervals and protection levels, and builds node lists for optimization and display. Each send
' method sends through SendRawBytesLocal when its no-queue flag is set and through
' gZwave.SendRawBytes otherwise. The read methods pass the expected command class and report
' command, then parse the reply bytes left in tmp2. A reply that decodes to the text "ERROR" is
' treated as failure. Both list builders walk the DV_Request device enumerator, skip records
' without Z-Wave support or with an invalid node id, and use a 256-entry flag array so each node
' id is taken once.
Imports System.IO.Ports
Imports System.Timers
Imports Zensys.ZWave
Imports Zensys.ZWave.Parsers
Imports System.Threading

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Node and Device Configuration"

    ''' <summary>
    ''' Returns "" when the frame is queued or the direct send succeeds, and "Error on Send" when
    ''' SendRawBytesLocal reports failure; the value is packed big-endian into 1, 2 or 4 bytes.
    ''' </summary>
    Public Function Set_Configuration(ByVal nodeid As Integer, ByVal parameter_number As Integer, ByVal parameter_value As Integer, Optional NoQueue As Boolean = False, Optional ForceBytes As Byte = 0) As String
        'Utility to set a configuration value.
        'without regard to the parameter length/size.
        'ForceBytes - send as 1 through 4 bytes. If not specified, determine length
        'of bytes to send based on data size

        Dim tmp As Byte()
        Dim tmp2 As Byte() = Nothing
        Dim data_bytes As Byte()
        Dim data(3) As Byte
        Dim x_bytes As Byte()

        ' A ForceBytes of 1, 2 or 4 is kept as given; any other value, including the default 0, is
        ' replaced by the smallest width that holds parameter_value.
        Select Case ForceBytes 'find how many bytes to send
            Case 1, 2, 4
            Case Else
                x_bytes = BitConverter.GetBytes(parameter_value)
                ' Pads to four bytes so the checks on indexes 1 to 3 below stay in range.
                If x_bytes.Length < 4 Then ReDim Preserve x_bytes(3)

                ' BitConverter gives little-endian bytes, so 300 becomes {2C,01,00,00}: bytes 3
                ' and 2 are zero but byte 1 is not, so 2 bytes are chosen, while 200 fits in 1
                ' byte.
                If x_bytes(3) = 0 And x_bytes(2) = 0 And x_bytes(1) = 0 Then
                    ForceBytes = 1
                ElseIf x_bytes(3) = 0 And x_bytes(2) = 0 Then
                    ForceBytes = 2
                Else
                    ' Any negative value has 0xFF in byte 3, so it always falls here and is sent
                    ' as 4 bytes.
                    ForceBytes = 4
                End If

        End Select


        Select Case ForceBytes
            ' Only the low byte of the Short is sent, so 200 gives {C8} and a forced width of 1
            ' for 300 sends only 2C.
            Case 1
                Dim sdata2 As Short
                Try
                    sdata2 = CShort(parameter_value)
                Catch ex As Exception
                End Try
                data_bytes = BitConverter.GetBytes(sdata2)
                ReDim data(0)
                data(0) = data_bytes(0)
            ' The automatic path can choose 2 bytes for values 32768 to 65535, which are outside
            ' the Short range and make CShort throw.
            Case 2
                Dim sdata As Short
                Try
                    sdata = CShort(parameter_value)
                Catch ex As Exception
                    ' The fallback reads the low 16 bits of the Integer instead, so 40000 (0x9C40)
                    ' becomes -25536 and still yields the bytes 9C and 40.
                    sdata = BitConverter.ToInt16(BitConverter.GetBytes(parameter_value), 0)
                End Try
                data_bytes = BitConverter.GetBytes(sdata)
                ReDim data(1)
                ' Swaps BitConverter's little-endian order so the high byte is sent first, e.g.
                ' 300 goes out as {01,2C}.
                data(0) = data_bytes(1)
                data(1) = data_bytes(0)

            ' data was declared with four elements, so no ReDim is needed, and the loop reverses
            ' the byte order; -1 goes out as FF FF FF FF.
            Case 4
                data_bytes = BitConverter.GetBytes(parameter_value)
                Dim i As Integer
                For i = 0 To 3
                    If i <= data_bytes.Length - 1 Then
                        data(i) = data_bytes(3 - i)
                    End If
                Next
            Case Else
                Return "ERROR - ForceBytes Conversion Error: " & parameter_value.ToString & " = " & ZwaveAPI.Debug_Frame(BitConverter.GetBytes(parameter_value))
        End Select

        ' The size field is the data length (1, 2 or 4). parameter_number must lie from 0 to 255,
        ' or CByte raises an OverflowException.
        tmp = Zensys.ZWave.FrameGenerator.Zw_ConfigurationSetFrame(CByte(parameter_number), CByte(data.Length), data)
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SETTING NON-SCENE DEVICE CONFIGURATION TO NODE " & nodeid.ToString & " VALUE " & parameter_value.ToString)

        ' Only the direct path reports a send failure; the queued path returns "" whatever reply
        ' comes back in tmp2.
        If NoQueue Then
            If SendRawBytesLocal(tmp2, nodeid, tmp, tmp.Length, False, 0, Nothing, ZWSecureTrans.Undefined) = False Then 'not seeing zensys reply
                Return "Error on Send"
            Else
                Return ""
            End If


        Else
            tmp2 = gZwave.SendRawBytes(nodeid, tmp, tmp.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Requests the wake-up interval capabilities report, parses four 3-byte time fields from it,
    ''' stores them on dv and saves the device. Returns False on any failed guard, an error or
    ''' missing reply, or a reply that is short or of the wrong type.
    ''' </summary>
    Public Function Get_WakeUpV2_Capabilities_Real(ByRef dv As Classes.DeviceClass, Optional ByVal no_queue As Boolean = False) As Boolean

        If dv Is Nothing Then Return False
        ' Only device records flagged SUPPORTS_ZWAVE_2 are queried.
        If (dv.misc And Enums.dv_misc.SUPPORTS_ZWAVE_2) = 0 Then Return False
        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return False
        Dim tmp(1) As Byte
        Dim tmp2 As Byte() = Nothing
        Dim results As String
        Dim ByteArray(2) As Byte

        Try
            tmp(0) = Enums.ZW_COMMAND_CLASS_WAKE_UP
            tmp(1) = Enums.WakeUpAPI.WAKE_UP_INTERVAL_CAPABILITIES_GET
            If no_queue Then
                ' Both branches name the capabilities report as the reply to wait for, and the
                ' parsing below reads tmp2 after either branch.
                SendRawBytesLocal(tmp2, dv.zwave_nodeid, tmp, tmp.Length, True, ZW_Constants.ZW_COMMAND_CLASS_WAKE_UP, New Byte() {Enums.WakeUpAPI.WAKE_UP_INTERVAL_CAPABILITIES_REPORT}, ZWSecureTrans.Undefined)
            Else
                tmp2 = gZwave.SendRawBytes(dv.zwave_nodeid, tmp, tmp.Length, True, ZW_Constants.ZW_COMMAND_CLASS_WAKE_UP, New Byte() {Enums.WakeUpAPI.WAKE_UP_INTERVAL_CAPABILITIES_REPORT}, ZWSecureTrans.Undefined)
            End If
            Try
                ' A missing reply makes GetString throw on Nothing, and the catch turns that into
                ' False.
                results = System.Text.Encoding.Default.GetString(tmp2)
                If results = "ERROR" Then Return False
            Catch ex As Exception
                Return False
            End Try
            ' 14 bytes are the class and command bytes plus four 3-byte fields, so the fixed
            ' indexes below stay in range.
            If tmp2.Length < 14 Then Return False
            If tmp2(0) <> Enums.ZW_COMMAND_CLASS_WAKE_UP Then Return False
            If tmp2(1) <> Enums.WakeUpAPI.WAKE_UP_INTERVAL_CAPABILITIES_REPORT Then Return False
            'result should be supported intervals
            Dim tmp_WakeUp_Supported As New Classes.DeviceClass.WakeUp_Supported

            ' Each field is passed to Convert_WakeUp_Bytes as three bytes in frame order: minimum
            ' at 2–4, maximum at 5–7, default at 8–10 and interval at 11–13.
            ByteArray(0) = tmp2(2)
            ByteArray(1) = tmp2(3)
            ByteArray(2) = tmp2(4)
            tmp_WakeUp_Supported.Minimum_Time = Convert_WakeUp_Bytes(ByteArray)

            ByteArray(0) = tmp2(5)
            ByteArray(1) = tmp2(6)
            ByteArray(2) = tmp2(7)
            tmp_WakeUp_Supported.Maximum_Time = Convert_WakeUp_Bytes(ByteArray)

            ByteArray(0) = tmp2(8)
            ByteArray(1) = tmp2(9)
            ByteArray(2) = tmp2(10)
            tmp_WakeUp_Supported.Default_Time = Convert_WakeUp_Bytes(ByteArray)

            ByteArray(0) = tmp2(11)
            ByteArray(1) = tmp2(12)
            ByteArray(2) = tmp2(13)
            tmp_WakeUp_Supported.Interval_Time = Convert_WakeUp_Bytes(ByteArray)

            ' These stored limits are what Set_WakeUp_Interval_Real checks a requested interval
            ' against.
            dv.ZWave_WakeUp_Supported = tmp_WakeUp_Supported

            ' Persists the device record so the capabilities survive a restart.
            SaveConfigItem(Global_Enums.DBSaveWhat.Devices, dv, False, dv.ref)
            Return True
        Catch ex As Exception
            WriteMon("Z-Wave Error", "Getting Wake-Up Capabilities: " & ex.Message, "")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the wake-up interval from the report as a 24-bit number, or -1 when the reply is
    ''' missing, is "ERROR" or is too short.
    ''' </summary>
    Public Function Get_WakeUp_Interval_Real(ByVal nodeid As Integer, Optional ByVal no_queue As Boolean = False) As Integer
        Dim tmp2 As Byte() = Nothing
        Dim ReportNode As Integer
        Dim tmp() As Byte
        tmp = Zensys.ZWave.FrameGenerator.Zw_WakeUpIntervalGetFrame
        Dim results As String
        If no_queue Then
            SendRawBytesLocal(tmp2, nodeid, tmp, tmp.Length, True, ZW_Constants.ZW_COMMAND_CLASS_WAKE_UP, New Byte() {Enums.ZW_WAKE_UP_CMD.ZWAVE_CMD_WAKE_UP_INTERVAL_REPORT}, ZWSecureTrans.Undefined)
        Else
            tmp2 = gZwave.SendRawBytes(nodeid, tmp, tmp.Length, True, ZW_Constants.ZW_COMMAND_CLASS_WAKE_UP, New Byte() {Enums.ZW_WAKE_UP_CMD.ZWAVE_CMD_WAKE_UP_INTERVAL_REPORT}, ZWSecureTrans.Undefined)
        End If
        Try
            ' A Nothing reply makes GetString throw, which is caught as -1.
            results = System.Text.Encoding.Default.GetString(tmp2)
            If results = "ERROR" Then Return -1
        Catch ex As Exception
            Return -1
        End Try

        Try
            ' Bytes 2–4 are combined high to low; bytes 00 0E 10 give 0x000E10 = 3600. A reply
            ' shorter than 5 bytes throws on indexing and returns -1.
            ReportNode = tmp2(2)
            ReportNode <<= 16
            Dim tmpByte As Integer = tmp2(3)
            tmpByte <<= 8
            ReportNode = ReportNode + tmpByte + tmp2(4)
        Catch ex As Exception
            Return -1
        End Try
        Return ReportNode
    End Function
    ''' <summary>
    ''' Checks the input, fits seconds to the device's stored capabilities, logs a readable form of
    ''' the interval, and sends a Wake Up Interval Set frame without waiting for a report. Returns
    ''' "ERROR" or "".
    ''' </summary>
    Public Function Set_WakeUp_Interval_Real(ByVal dv As Classes.DeviceClass, ByVal nodeid As Integer, ByVal seconds As Integer, Optional ByVal no_queue As Boolean = False) As String

        Dim tmp(5) As Byte
        Dim tmp2 As Byte() = Nothing
        Dim nodeidstring As String
        If ZW_Constants.InvalidNode(nodeid) Then Return "ERROR"
        If seconds < 1 Then Return "ERROR"
        nodeidstring = ""

        ' Applies only when capabilities were stored and are marked valid. With a minimum of 300,
        ' a maximum of 86400 and a default of 3600, a request for 60 seconds is replaced by 3600
        ' rather than raised to 300.
        If Not String.IsNullOrEmpty(dv.ZWave_WakeUp_Supported_String) Then
            If dv.ZWave_WakeUp_Supported.ValidData Then
                If seconds < dv.ZWave_WakeUp_Supported.Minimum_Time Or seconds > dv.ZWave_WakeUp_Supported.Maximum_Time Then
                    seconds = dv.ZWave_WakeUp_Supported.Default_Time
                End If
            End If
        End If

        ' TimeSpan splits the seconds into days, hours and minutes for the log text only; the
        ' frame below is built from seconds itself.
        Dim time As New TimeSpan(0, 0, seconds)

        If seconds > 60 Then
            If time.TotalHours >= 1 Then
                ' Above 23 hours the days are shown, so 90000 seconds logs as 1 day, 1 hour and 0
                ' minutes.
                If time.TotalHours > 23 Then
                    WriteMon("Z-Wave", "Setting wake-up interval for device " & dv.Name & " to " & time.Days.ToString & " days, " & time.Hours.ToString & " hours, and " & time.Minutes.ToString & " minutes.", "")
                Else
                    WriteMon("Z-Wave", "Setting wake-up interval for device " & dv.Name & " to " & time.Hours.ToString & " hours and " & time.Minutes.ToString & " minutes.", "")
                End If
            ElseIf time.Seconds = 0 Then
                WriteMon("Z-Wave", "Setting wake-up interval for device " & dv.Name & " to " & time.TotalMinutes.ToString & " minutes.", "")
            Else
                WriteMon("Z-Wave", "Setting wake-up interval for device " & dv.Name & " to " & time.Minutes.ToString & " minutes and " & time.Seconds.ToString & " seconds.", "")
            End If
        Else
            WriteMon("Z-Wave", "Setting wake-up interval for device " & dv.Name & " to " & seconds.ToString & " seconds.", "")
        End If

        tmp(0) = Enums.ZW_COMMAND_CLASS_WAKE_UP
        tmp(1) = Enums.WakeUpAPI.WAKE_UP_INTERVAL_SET
        ' The hex text is padded to six digits and split into high, middle and low byte pairs, so
        ' 3600 becomes "E10", then "000E10", giving 00, 0E and 10.
        Dim tmpString As String = Hex(seconds)
        If Len(tmpString) < 6 Then tmpString = tmpString.PadLeft(6, "0"c)
        tmp(2) = CInt(Val(HexToDec(Mid$(tmpString, 1, 2))))
        tmp(3) = CInt(Val(HexToDec(Mid$(tmpString, 3, 2))))
        tmp(4) = CInt(Val(HexToDec(Mid$(tmpString, 5, 2))))
        ' The last byte is the node id carried in the set frame: the device's zwave_remote_id when
        ' it is positive, otherwise the main interface's own node id.
        If dv.zwave_remote_id > 0 Then
            tmp(5) = dv.zwave_remote_id
        Else
            tmp(5) = zwave1.NodeID
        End If
        ' As in Set_Configuration, only the direct path can report a send failure.
        If no_queue Then
            If SendRawBytesLocal(tmp2, nodeid, tmp, tmp.Length, False, 0, Nothing, ZWSecureTrans.Undefined) = False Then
                Return "ERROR"
            Else
                Return ""
            End If
        Else
            tmp2 = gZwave.SendRawBytes(nodeid, tmp, tmp.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Logs the protection level by name, sends a Protection Set frame without waiting for a
    ''' report, and returns the reply decoded as text. Returns "ERROR" when dv is Nothing, the node
    ''' is invalid or no reply bytes come back.
    ''' </summary>
    Public Function Set_Protection_Real(ByRef dv As Classes.DeviceClass, ByVal nodeid As Integer, ByVal Protection As Integer, Optional ByVal no_queue As Boolean = False) As String
        If dv Is Nothing Then Return "ERROR"
        If ZW_Constants.InvalidNode(nodeid) Then Return "ERROR"
        Dim tmp2 As Byte() = Nothing
        Dim tmp3 As Byte()

        Dim results As String = ""
        Dim ProtectionString As String = ""
        ' Only 0, 1 and 2 have labels; any other value logs an empty label but is still sent, and
        ' a value outside 0 to 255 makes CByte throw.
        Select Case Protection
            Case 0
                ProtectionString = "Off"
            Case 1
                ProtectionString = "Child Protection"
            Case 2
                ProtectionString = "No Local Control"
        End Select
        WriteMon("Z-Wave", "Setting protection for device " & DeviceName(dv) & " to " & ProtectionString, "")
        tmp3 = Zensys.ZWave.FrameGenerator.Zw_ProtectionSetFrame(CByte(Protection))
        If no_queue Then
            SendRawBytesLocal(tmp2, nodeid, tmp3, tmp3.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        Else
            tmp2 = gZwave.SendRawBytes(nodeid, tmp3, tmp3.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
        End If
        Try
            ' When tmp2 is Nothing, GetString throws and the method returns "ERROR".
            results = System.Text.Encoding.Default.GetString(tmp2)
        Catch ex As Exception
            Return "ERROR"
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Returns the protection state byte from a Protection Report: -1 for an invalid node, no reply
    ''' or "ERROR", and -2 when the reply has fewer than 3 bytes.
    ''' </summary>
    Public Function Get_Protection_Level_Real(ByVal nodeid As Integer, Optional ByVal no_queue As Boolean = False) As Integer
        If ZW_Constants.InvalidNode(nodeid) Then Return -1
        Dim tmp2 As Byte() = Nothing
        Dim results As String = ""
        Dim tmp3() As Byte
        tmp3 = Zensys.ZWave.FrameGenerator.Zw_ProtectionGetFrame
        If no_queue Then
            SendRawBytesLocal(tmp2, nodeid, tmp3, tmp3.Length, True, ZW_Constants.ZW_COMMAND_CLASS_PROTECTION, New Byte() {Enums.ZWProtectionCmds.PROTECTION_REPORT}, ZWSecureTrans.Undefined)
        Else
            tmp2 = gZwave.SendRawBytes(nodeid, tmp3, tmp3.Length, True, ZW_Constants.ZW_COMMAND_CLASS_PROTECTION, New Byte() {Enums.ZWProtectionCmds.PROTECTION_REPORT}, ZWSecureTrans.Undefined)
        End If
        If tmp2 Is Nothing Then Return -1
        results = System.Text.Encoding.Default.GetString(tmp2)
        If results = "ERROR" Then Return -1
        If tmp2.Length >= 3 Then
            ' Byte 2 follows the class and command bytes and holds the reported protection state.
            Return tmp2(2)
        Else
            Return -2 'unexpected return frame
        End If

    End Function

    ''' <summary>
    ''' Returns True with Value set from the report, True with Value left unchanged when the reply
    ''' is shorter than 5 bytes, and False on a send failure, an error reply or a conversion error.
    ''' </summary>
    Public Function Get_Configuration_Value(ByVal nodeid As Integer, ByVal parameter_number As Integer, ByRef Value As Integer, Optional ByVal no_queue As Boolean = False) As Boolean
        'Gets a parameter value from the device. The reply is expected to carry
        'the parameter we requested before the value is read.
        Dim tmp2 As Byte() = Nothing
        Dim data_bytes As Byte()
        Dim tmp3 As Byte()
        tmp3 = Zensys.ZWave.FrameGenerator.Zw_ConfigurationGetFrame(CByte(parameter_number))
        If no_queue Then
            ' The expected reply is matched on both the report command and the parameter number,
            ' so a report for another parameter is not taken as the answer.
            If SendRawBytesLocal(tmp2, nodeid, tmp3, tmp3.Length, True, ZW_Constants.ZW_COMMAND_CLASS_CONFIGURATION, New Byte() {ConfigParameters.CONFIGURATION_REPORT, CByte(parameter_number)}, ZWSecureTrans.Undefined) = False Then
                Return False
            End If
        Else
            tmp2 = gZwave.SendRawBytes(nodeid, tmp3, tmp3.Length, True, ZW_Constants.ZW_COMMAND_CLASS_CONFIGURATION, New Byte() {ConfigParameters.CONFIGURATION_REPORT, CByte(parameter_number)}, ZWSecureTrans.Undefined)
        End If

        'the parameter may be of any size.
        'get just the value bytes and convert them
        Try
            ' Only a 5-byte reply is compared with "ERROR", since that text is five characters
            ' long. A Nothing reply throws on .Length here and returns False.
            If tmp2.Length = 5 Then 'minimum reply
                Dim results As String = System.Text.Encoding.Default.GetString(tmp2)
                If results = "ERROR" Then
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        If tmp2.Length < 5 Then Return True 'no value exists
        ' An upper bound of Length-5 gives Length-4 elements, which is every byte after the 4-byte
        ' header. A 6-byte reply gives a 2-element value array.
        ReDim data_bytes(tmp2.Length - 5) '4 bytes on the front in frame, 1 extra due to 0 based index
        Dim byteCount As Byte
        Dim iValue As Integer
        Try
            Array.Copy(tmp2, 4, data_bytes, 0, data_bytes.Length)
            ' The low three bits of byte 3 hold the value size, so a size byte of 02 gives 2. The
            ' size is passed along with the copied bytes for conversion.
            byteCount = tmp2(3) And 7
            iValue = ZWave_Utils.ZWave_Bytes_to_Value(data_bytes, byteCount)
            Value = iValue
        Catch ex As Exception
            Return False
        End Try

        Return True


    End Function
#End Region


    ''' <summary>
    ''' Wait time for an optimize pass is 3 seconds per node with a 10-second floor: 2 nodes give 10
    ''' s and 50 nodes give 150 s. Zero nodes give 20 s, more than 230 give a fixed 11 min 45 s, and
    ''' an exception gives 2 minutes.
    ''' </summary>
    Friend Function Get_Optimize_WaitTime(ByVal NodeCount As Integer) As TimeSpan

        Try
            If NodeCount = 0 Then Return New TimeSpan(0, 0, 20) 'HS2 OPTIMIZE

            If NodeCount > 230 Then
                Return New TimeSpan(0, 11, 45)
            End If

            Dim WaitTime As Double = NodeCount * 3 'HS2 OPTIMIZE

            Dim iWaitTime As Integer = Math.Round(WaitTime, 0)

            If iWaitTime < 10 Then iWaitTime = 10 'HS2 OPTIMIZE

            Return New TimeSpan(0, 0, iWaitTime)

        Catch ex As Exception
            WriteMon("Error", "Exception calculating Optimize time: " & ex.Message, "")
        End Try

        Return New TimeSpan(0, 2, 0) 'timeout at 2 minutes may be low if lots of sleeping nodes

    End Function

    ''' <summary>
    ''' Returns a FIFO queue of devices to optimize in enumeration order, one per node id. Each
    ''' skipped node id is appended to the ByRef SkipList followed by a space, and Quietly
    ''' suppresses the warning for each skip.
    ''' </summary>
    Friend Function Get_Optimize_Node_List(ByRef SkipList As String, ByVal Quietly As Boolean, Optional ByVal AllowControllers As Boolean = False) As Queue
        Dim NodeList As New Queue
        Dim dv As Classes.DeviceClass
        Dim alreadyin(255) As Boolean
        Dim devEnum As clsDeviceEnumeration
        Dim slControllerList As New SortedList 'HS2 OPTIMIZE
        Dim rz As ZwaveAPI = Nothing

        Try

            ' Collects the node ids of initialized interfaces in gZwaveRemoteCol under
            ' "K"-prefixed keys, so those nodes can be left out below.
            For Each rz In gZwaveRemoteCol
                If rz Is Nothing Then Continue For
                If rz.Initialized = False Then Continue For
                ' The ContainsKey check stops the same node id from being added twice when two
                ' interfaces share it.
                If slControllerList.ContainsKey("K" & rz.NodeID.ToString) Then Continue For
                Try
                    slControllerList.Add("K" & CStr(rz.NodeID), rz.NodeID)
                Catch ex As Exception
                End Try
            Next

        Catch ex2 As Exception
        End Try

        Try
            devEnum = DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, "")
            Do While Not devEnum.Finished
                dv = devEnum.GetNext
                If dv Is Nothing Then Continue Do
                If (dv.misc And Enums.dv_misc.SUPPORTS_ZWAVE_2) = 0 Then Continue Do
                If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Continue Do
                ' Static and generic controllers are skipped unless AllowControllers is set.
                If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Or _
                    dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then
                    If Not AllowControllers Then
                        If Not Quietly Then WriteMon("Z-Wave Warning", "Device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") will not be optimized because it is a controller.", "")
                        SkipList &= dv.zwave_nodeid.ToString & " "
                        Continue Do
                    End If
                End If

                ' This check and the main controller check below still apply when AllowControllers
                ' is True.
                If slControllerList.Count > 0 Then 'HS2 OPTIMIZE (must exclude any HS2 controllers)
                    If slControllerList.ContainsKey("K" & dv.zwave_nodeid.ToString) Then
                        If Not Quietly Then WriteMon("Z-Wave Warning", "Device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") will not be optimized because it is a BravoBex controller.", "")
                        SkipList &= dv.zwave_nodeid.ToString & " "
                        Continue Do
                    End If
                End If

                If zwave1.NodeID = dv.zwave_nodeid Then 'issue 168
                    If Not Quietly Then WriteMon("Z-Wave Warning", "Device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") will not be optimized because it is your main BravoBex controller.", "")
                    SkipList &= dv.zwave_nodeid.ToString & " "
                    Continue Do
                End If

                ' Nodes that do not listen can't be reached now, so the message directs the user
                ' to optimize them one at a time while they are awake.
                If Not IsListener(dv) Then
                    If Not Quietly Then WriteMon("Z-Wave Warning", "Device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") will not be optimized because it is a non-listening device.  Please use Optimize from the device properties for this device after placing the node in an awake state.", "")
                    SkipList &= dv.zwave_nodeid.ToString & " "
                    Continue Do
                End If
                ' Several device records can share a node id; only the first record reached is
                ' queued.
                If Not alreadyin(dv.zwave_nodeid) Then
                    alreadyin(dv.zwave_nodeid) = True
                    NodeList.Enqueue(dv)
                End If

            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception building optimization node list: " & ex.Message, "")
        End Try

        Return NodeList
    End Function

    ''' <summary>
    ''' Returns a SortedList of Z-Wave devices, one per node id, keyed either by node number or by
    ''' device name.
    ''' </summary>
    Friend Function Get_Node_List(ByVal SortOrder As enum_Get_Node_List) As SortedList

        Dim NodeList As New SortedList
        Dim dv As Classes.DeviceClass
        Dim alreadyin(255) As Boolean
        Dim devEnum As clsDeviceEnumeration
        Try
            devEnum = DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, "")
            Do While Not devEnum.Finished 'all devices in the list
                dv = devEnum.GetNext
                If dv Is Nothing Then Continue Do
                If (dv.misc And Enums.dv_misc.SUPPORTS_ZWAVE_2) = 0 Then Continue Do
                If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Continue Do
                If Not alreadyin(dv.zwave_nodeid) Then
                    alreadyin(dv.zwave_nodeid) = True
                    If SortOrder = enum_Get_Node_List.By_NodeNumber Then
                        Try
                            ' The node id is padded to three digits so the string order matches
                            ' numeric order: K005, K012, K120.
                            NodeList.Add("K" & dv.zwave_nodeid.ToString("000"), dv)
                        Catch ex As Exception
                        End Try
                    Else 'by name
                        Dim Key As String = ""
                        Dim dName As String = ""
                        Dim counter As Integer = 0
                        Try
                            dName = DeviceName(dv)
                            Key = dName
                            counter = 0
                            ' Duplicate names get a numbered suffix, so three devices named Lamp
                            ' are keyed Lamp, Lamp_0 and Lamp_1.
                            If NodeList.ContainsKey(Key) Then
                                Do
                                    Key = dName & "_" & counter.ToString
                                    If Not NodeList.ContainsKey(Key) Then Exit Do
                                    counter += 1
                                Loop
                            End If
                            NodeList.Add(Key, dv)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception building node list: " & ex.Message, "")
        End Try
        Return NodeList
    End Function

    ''' <summary>
    ''' RediscoverAllNodes and Optimize_All_Nodes_Full both pass 0 to Optimize_All_Nodes_Real;
    ''' Optimize_All_Nodes_NoARR passes 1.
    ''' </summary>
    Public Sub RediscoverAllNodes()
        Optimize_All_Nodes_Real(0)
    End Sub
    Friend Sub Optimize_All_Nodes_Full()
        Optimize_All_Nodes_Real(0) 'always do full optimization if instructed to start optimization
    End Sub
    Friend Sub Optimize_All_Nodes_NoARR()
        Optimize_All_Nodes_Real(1)
    End Sub

End Class
