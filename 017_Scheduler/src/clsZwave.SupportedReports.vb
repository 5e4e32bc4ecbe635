' Decodes Z-Wave capability bitmask reports and single alarm reports from raw command-class byte
' arrays, and builds and sends get requests for multilevel sensor and meter values. Each Handle_
' function first checks that byte 0 (command class) and byte 1 (command) match what it expects. It
' then turns set bits into enum lists, or copies fields into ByRef outputs, and returns Nothing or
' False when the input does not match. The Get_ functions build a request frame and send it
' through one of three paths: Command_Multi when Instance is above zero, SendRawBytesLocal when
' NoQueue is set, or SendRawBytes otherwise. Each send passes the reply class and command to
' expect. Exceptions are caught locally: parsers log them when the debug bit is set, and getters
' return the bytes of "ERROR".
Imports HS2Util
Imports SKCLNET
Imports System.Runtime.Remoting.Lifetime
Imports System.Data.OleDb
Imports System.Data.DataTable
Imports System.Math
Imports System.Array
Imports System.IO.Ports
Imports Zensys.ZWave
Imports Zensys.ZWave.Devices.Common
Imports Zensys.ZWave.Devices.ColorSwitch
Imports Zensys.ZWave.Devices.Meter
Imports Zensys.ZWave.Devices.Basic
Imports Zensys.ZWave.Devices.BinarySwitch
Imports Zensys.ZWave.Devices.SensorMultilevel
Imports Zensys.ZWave.Devices.Alarm
Imports Zensys.ZWave.Devices.Lock
Imports ZWave_Company
Imports System.Threading.Thread


Partial Public Class clsZwave
    Inherits MarshalByRefObject

    ''' <summary>
    ''' In this file this constant is used only as the &amp;H40 bit of gDebug that gates Z-Wave
    ''' logging.
    ''' </summary>
    ' Private Const MAX_NODES_IN_GROUP As Integer = 64  ' declared in clsZwave.SwitchAllAlarm.vb

    Friend Function Handle_SensorAlarm_Supported_Report(ByVal bteIN() As Byte) As ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES()
        Dim alarm_list As New List(Of ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES)

        ' Input is rejected with Nothing when it is null, shorter than three bytes, not headed
        ' 0x9C 0x04, or has a zero third byte.
        If (bteIN Is Nothing) Then Return Nothing
        If (bteIN.Length < 3) Then Return Nothing
        If bteIN(0) <> &H9C Then Return Nothing
        If bteIN(1) <> &H4 Then Return Nothing
        If bteIN(2) = 0 Then Return Nothing

        Try
            Dim bID As Integer
            Dim i As Integer
            Dim j As Integer
            ' The bit scan runs from byte 3 to the end of the array, so the length alone decides
            ' how many bitmask bytes are read; byte 2 is only tested for zero.
            For i = 3 To bteIN.Length - 1
                For j = 0 To 7
                    ' Pow(2, j) is the mask for bit j, and the nonzero result of And is taken as
                    ' True.
                    If (bteIN(i) And Pow(2, j)) Then

                        ' IDs here are zero-based and start at byte 3: byte 3 bit 0 gives ID 0,
                        ' and byte 4 bit 2 gives (1 * 8) + 2 = 10.
                        bID = ((i - 3) * 8) + j
                        Dim alarm_type As ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES = Nothing

                        Try
                            ' Parsing a numeric string yields that value even when no member
                            ' defines it, so undefined IDs still reach the list. Only a parse
                            ' failure falls back to the sentinel.
                            alarm_type = System.Enum.Parse(GetType(ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES), CStr(bID))
                        Catch ex As Exception
                            alarm_type = ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED
                        End Try

                        ' The sentinel is dropped here, so a bit whose ID equals
                        ' RETURN_FIRST_ALARM_SUPPORTED is never reported either.
                        If (alarm_type <> ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED) Then alarm_list.Add(alarm_type)

                    End If
                Next
            Next

            ' A report with no set bits returns Nothing rather than an empty array, so callers see
            ' the same result as for rejected input.
            If (alarm_list.Count > 0) Then
                Return alarm_list.ToArray
            End If

        Catch ex As Exception
            ' Logging happens only when the DEBUG_ZWAVE_BIT bit is set in gDebug.
            If gDebug And DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Exception in Alarm_Sensor_Supported_Report: " & ex.Message)
            Return Nothing
        End Try

        Return Nothing
    End Function

    Friend Function Handle_SensorMultilevel_Supported_Report(ByVal bteIN() As Byte) As ZW_Constants.ZW_Multilevel_Sensor_Type()
        Dim sensor_list As New List(Of ZW_Constants.ZW_Multilevel_Sensor_Type)

        If (bteIN Is Nothing) Then Return Nothing
        If (bteIN.Length < 3) Then Return Nothing
        ' There is no count byte in this report: the bitmask begins right after the 0x31 0x02
        ' header.
        If bteIN(0) <> &H31 Then Return Nothing
        If bteIN(1) <> &H2 Then Return Nothing

        Try
            Dim sensor_id As Integer
            Dim i As Integer
            Dim j As Integer
            For i = 2 To bteIN.Length - 1
                For j = 0 To 7
                    If (bteIN(i) And Pow(2, j)) Then
                        ' Sensor types are one-based: byte 2 bit 0 gives type 1, and byte 3 bit 0
                        ' gives (1 * 8) + 0 + 1 = 9.
                        sensor_id = ((i - 2) * 8) + j + 1
                        Dim sensor_type As ZW_Constants.ZW_Multilevel_Sensor_Type = Nothing
                        Try
                            sensor_type = System.Enum.Parse(GetType(ZW_Constants.ZW_Multilevel_Sensor_Type), CStr(sensor_id))
                        Catch ex As Exception
                            ' SWITCHED_ON acts as the failure marker and is filtered on the next
                            ' line, which also skips any type whose value equals it.
                            sensor_type = SWITCHED_ON
                        End Try
                        If (sensor_type <> SWITCHED_ON) Then sensor_list.Add(sensor_type)
                    End If
                Next
            Next

            If (sensor_list.Count > 0) Then
                Return sensor_list.ToArray
            End If

        Catch ex As Exception
            If gDebug And DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Exception in Handle_SensorMultilevel_Supported_Report: " & ex.Message)
            Return Nothing
        End Try

        Return Nothing
    End Function

    Friend Function Handle_Alarm_Supported_Report(ByVal bteIN() As Byte, Optional ByVal FortrezZSpecial As Boolean = False) As ZW_Constants.ZW_CLASS_ALARM_TYPES()
        Dim alarm_list As New List(Of ZW_Constants.ZW_CLASS_ALARM_TYPES)

        If (bteIN Is Nothing) Then Return Nothing
        If (bteIN.Length < 3) Then Return Nothing
        If bteIN(0) <> &H71 Then Return Nothing
        If bteIN(1) <> &H8 Then Return Nothing

        Dim iNumNotifCC As Integer
        'byte N-1 = V1Alarm Type [bit 4-0], Bits 7-5 Reserved

        If (bteIN(2) And &H1F) = 0 Then Return Nothing

        ' Only bits 4-0 count as the number of bitmask bytes; for example, byte 2 = 0x22 gives 2,
        ' so bytes 3 and 4 are scanned.
        iNumNotifCC = bteIN(2) And &H1F

        Try
            Dim bID As Integer
            Dim i As Integer
            Dim j As Integer

            ' Byte 3 is read even when the flag is off, because And evaluates both sides. A report
            ' of exactly three bytes therefore lands in the Catch and returns Nothing. When the
            ' flag is on and byte 3 is 0x08, only ID 8 is reported and the bitmask is ignored.
            If FortrezZSpecial And bteIN(3) = &H8 Then
                'Added for FortrezZ, where OPTIONAL STATES indicates V1 Alarm Support is present for Flood (8)
                bID = 8
                Dim AlarmType As ZW_Constants.ZW_CLASS_ALARM_TYPES = Nothing
                Try
                    AlarmType = System.Enum.Parse(GetType(ZW_Constants.ZW_CLASS_ALARM_TYPES), CStr(bID))
                Catch ex As Exception
                    AlarmType = ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_FIRST_V2
                End Try

                If (AlarmType <> ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_FIRST_V2) Then alarm_list.Add(AlarmType)

            Else

                ' The range comes from the count byte, not the array length, so a count larger
                ' than the bytes present throws and the Catch returns Nothing.
                For i = 3 To 2 + iNumNotifCC
                    For j = 0 To 7
                        If (bteIN(i) And Pow(2, j)) Then

                            ' The IDs are zero-based. With a count of 2, byte 4 bit 0 gives ID 8.
                            bID = ((i - 3) * 8) + j
                            Dim AlarmType As ZW_Constants.ZW_CLASS_ALARM_TYPES = Nothing
                            Try
                                AlarmType = System.Enum.Parse(GetType(ZW_Constants.ZW_CLASS_ALARM_TYPES), CStr(bID))
                            Catch ex As Exception
                                AlarmType = ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_FIRST_V2
                            End Try

                            If (AlarmType <> ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_FIRST_V2) Then alarm_list.Add(AlarmType)

                        End If
                    Next
                Next

            End If

            If (alarm_list.Count > 0) Then
                Return alarm_list.ToArray
            End If

        Catch ex As Exception
            If gDebug And DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Exception in Alarm_Supported_Report: " & ex.Message)
            Return Nothing
        End Try

        Return Nothing
    End Function

    Friend Function Handle_Meter_Supported_Report(ByVal bteIN() As Byte) As ZW_Constants.ZW_CLASS_METER_SUPPORTED
        Dim ret_value As New ZW_Constants.ZW_CLASS_METER_SUPPORTED
        If (bteIN Is Nothing) Then Return Nothing
        ' Four bytes are needed: the header plus the two bytes handed to the meter object.
        If (bteIN.Length < 4) Then Return Nothing
        If bteIN(0) <> &H32 Then Return Nothing
        If bteIN(1) <> &H4 Then Return Nothing

        Try
            'resize array
            If bteIN.Length > 4 Then
                ' The array is cut to exactly four bytes before parsing. ReDim on this ByVal
                ' parameter replaces only the local reference, so the caller's array keeps its
                ' length.
                ReDim Preserve bteIN(4 - 1)
            End If

            'Here we go, send bytes to the object for parsing
            ret_value.Populate = bteIN
            ' Populated reports whether the object accepted the bytes; when it did not, the caller
            ' gets Nothing rather than a half-filled object.
            If ret_value.Populated = False Then
                Return Nothing
            End If
            Return ret_value
        Catch ex As Exception
            If gDebug And DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Exception in Handle_Meter_Supported_Report: " & ex.Message)
            Return Nothing
        End Try

        Return Nothing
    End Function

    Friend Function Handle_SensorAlarm_Report(ByVal bteIN() As Byte, ByRef SourceNode As Byte, ByRef SensorType As ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES, ByRef SensorState As Byte, ByRef Seconds As Integer) As Boolean
        If (bteIN Is Nothing) Then Return False
        If (bteIN.Length < 5) Then Return False
        If bteIN(0) <> &H9C Then Return False
        If bteIN(1) <> &H2 Then Return False
        ' The outputs are assigned before the optional seconds are read, so they are set even when
        ' the seconds bytes are missing.
        SourceNode = bteIN(2)
        SensorType = bteIN(3)
        SensorState = bteIN(4)
        Try
            ' Seconds is big-endian in bytes 5 and 6: 0x01, 0x2C gives 256 + 44 = 300. A report
            ' shorter than seven bytes throws here and Seconds becomes 0.
            Seconds = bteIN(5) * 256
            Seconds += bteIN(6)
        Catch ex As Exception
            Seconds = 0
        End Try

        If (gDebug And DEBUG_ZWAVE_BIT) Then fDEBUG_ZW("SensorAlarm Report from " & SourceNode.ToString & ": Type=" & SensorType.ToString & ", State=" & Hex(SensorState) & ", Seconds=" & Seconds.ToString)

        Return True
    End Function

    Friend Function Handle_Alarm_Report(ByVal bteIN() As Byte, ByVal SourceNode As Byte, ByRef AlarmType As ZW_Constants.ZW_CLASS_ALARM_TYPES, ByRef AlarmLevel As Byte, ByRef ZensorNet_SourceNode As Byte, ByRef AlarmStatus As Byte, ByRef AlarmStatusType As Byte, ByRef AlarmStatusEvent As Byte, ByRef EventParms As Byte()) As Boolean
        If (bteIN Is Nothing) Then Return False
        ' At least nine bytes are required, so bytes 2 through 8 can be read without a length
        ' check.
        If (bteIN.Length < 9) Then Return False
        If bteIN(0) <> &H71 Then Return False
        If bteIN(1) <> &H5 Then Return False
        Try
            AlarmType = bteIN(2)
            AlarmLevel = bteIN(3)
            ZensorNet_SourceNode = bteIN(4)
            AlarmStatus = bteIN(5)
            AlarmStatusType = bteIN(6)
            AlarmStatusEvent = bteIN(7)
            ' Byte 8 is tested only for nonzero; its value does not size the copy. When it is
            ' zero, EventParms is left as the caller passed it.
            If bteIN(8) > 0 Then
                ' The upper bound works out to Length - 10, giving Length - 9 elements. A 12-byte
                ' report yields the 3 bytes from index 9, and a 9-byte report yields an empty
                ' array.
                ReDim EventParms(((bteIN.Length - 10) + 1) - 1)
                Array.Copy(bteIN, 9, EventParms, 0, bteIN.Length - 9)
            End If
        Catch ex As Exception
            If (gDebug And DEBUG_ZWAVE_BIT) Then fDEBUG_ZW("Exception processing ALARM REPORT from " & SourceNode.ToString)
            Return False
        End Try

        ' SourceNode comes in ByVal and is used only in these log lines.
        If (gDebug And DEBUG_ZWAVE_BIT) Then fDEBUG_ZW("Alarm Report from " & SourceNode.ToString & ": Type=" & AlarmType.ToString & ", Level=0x" & Hex(AlarmLevel) & ", ZNetSource=0x" & Hex(ZensorNet_SourceNode) & ", Status=0x" & Hex(AlarmStatus) & ", StatusType=0x" & Hex(AlarmStatusType) & ", Event=0x" & Hex(AlarmStatusEvent))
        Return True
    End Function

    Friend Function Get_Sensor_Multilevel_Real(ByVal node_id As Integer, ByVal eWait As eWaitOrNot, ByVal NoQueue As Boolean, ByVal Instance As Integer, ByVal CCVer As Byte, ByVal SensorType As Byte, ByVal SensorScale As Byte) As Byte()
        Dim bResult() As Byte = Nothing
        Dim dError() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            ' Below version 5, a fixed frame from FrameGenerator is sent without type or scale,
            ' and the function returns before the versioned path.
            If CCVer < &H5 Then
                'use old method and return
                Dim b() As Byte = FrameGenerator.Zw_SensorMultilevelGetFrame
                If Instance > 0 Then
                    ' IIf returns Object, which is converted to the Boolean wait flag. Reply 0x31
                    ' 0x05 is what the sender waits for.
                    bResult = Command_Multi(node_id, Instance, b, IIf(eWait = eWaitOrNot.Wait, True, False), &H31, New Byte() {&H5}, NoQueue)
                Else
                    If NoQueue Then
                        SendRawBytesLocal(bResult, node_id, b, b.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H31, New Byte() {&H5}, ZWSecureTrans.Undefined)
                    Else
                        bResult = SendRawBytes(node_id, b, b.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H31, New Byte() {&H5}, ZWSecureTrans.Undefined)
                    End If
                End If
                Return bResult
            End If

            ' The versioned get is four bytes: class 0x31, command 0x04, the requested sensor
            ' type, and the scale byte.
            Dim btemp(3) As Byte
            Dim ScaleVal As Byte = 0
            btemp(0) = &H31
            btemp(1) = &H4
            btemp(2) = SensorType
            ' ScaleVal stays 0 unless SensorScale is nonzero and gGlobalTempScaleF is True. In
            ' that case the type group picks scale 1 or 2; any type not listed keeps 0.
            Select Case CType(CByte(SensorType), ZW_Constants.ZW_Multilevel_Sensor_Type)
                Case ZW_Constants.ZW_Multilevel_Sensor_Type.TEMPERATURE, ZW_Constants.ZW_Multilevel_Sensor_Type.WATER_TEMPERATURE, ZW_Constants.ZW_Multilevel_Sensor_Type.SOIL_TEMPERATURE
                    If SensorScale <> 0 Then
                        If gGlobalTempScaleF = True Then ScaleVal = 1 'Temp
                    End If

                Case ZW_Constants.ZW_Multilevel_Sensor_Type.VELOCITY, ZW_Constants.ZW_Multilevel_Sensor_Type.ATMOSPHERIC_PRESSURE, ZW_Constants.ZW_Multilevel_Sensor_Type.BAROMETRIC_PRESSURE, ZW_Constants.ZW_Multilevel_Sensor_Type.DEW_POINT, ZW_Constants.ZW_Multilevel_Sensor_Type.RAIN_RATE, ZW_Constants.ZW_Multilevel_Sensor_Type.TIDE_LEVEL, ZW_Constants.ZW_Multilevel_Sensor_Type.WEIGHT, ZW_Constants.ZW_Multilevel_Sensor_Type.AIR_FLOW
                    If SensorScale <> 0 Then
                        If gGlobalTempScaleF = True Then ScaleVal = 1
                    End If

                Case ZW_Constants.ZW_Multilevel_Sensor_Type.TANK_CAPACITY, ZW_Constants.ZW_Multilevel_Sensor_Type.DISTANCE
                    If SensorScale <> 0 Then
                        If gGlobalTempScaleF = True Then ScaleVal = 2
                    End If

            End Select
            ' The scale sits in bits 3 and up: ScaleVal 1 becomes 0x08 and 2 becomes 0x10.
            btemp(3) = ScaleVal << 3
            If Instance > 0 Then
                ' Here the expected reply includes the sensor type as well as 0x05, so the reply
                ' must carry the same type byte.
                bResult = Command_Multi(node_id, Instance, btemp, IIf(eWait = eWaitOrNot.Wait, True, False), &H31, New Byte() {&H5, SensorType}, NoQueue)
            Else
                If NoQueue Then
                    SendRawBytesLocal(bResult, node_id, btemp, btemp.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H31, New Byte() {&H5, SensorType}, ZWSecureTrans.Undefined)
                Else
                    bResult = SendRawBytes(node_id, btemp, btemp.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H31, New Byte() {&H5, SensorType}, ZWSecureTrans.Undefined)
                End If
            End If
            Return bResult
        Catch ex As Exception
            ' Any exception returns the bytes of "ERROR" in the default encoding instead of reply
            ' data.
            Return dError
        End Try
    End Function

    Friend Function Get_Meter_V2_Real(ByVal node_id As Integer, ByVal eWait As eWaitOrNot, ByVal NoQueue As Boolean, ByVal Scale As ZW_Constants.ZW_CLASS_METER_V2_SCALE, Optional ByVal Instance As Integer = -1) As Byte()
        Dim bResult() As Byte = Nothing
        Dim dError() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            ' The scale is shifted into bits 3 and up of the third byte: Scale 2 gives 0x10.
            Dim b(2) As Byte : b(0) = &H32 : b(1) = &H1 : b(2) = CByte(Scale) << 3
            ' With the default Instance of -1, the request goes directly to the node rather than
            ' through Command_Multi.
            If Instance > 0 Then
                bResult = Command_Multi(node_id, Instance, b, IIf(eWait = eWaitOrNot.Wait, True, False), &H32, New Byte() {&H2}, NoQueue)
            Else
                If NoQueue Then
                    SendRawBytesLocal(bResult, node_id, b, b.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H32, New Byte() {&H2}, ZWSecureTrans.Undefined)
                Else
                    bResult = SendRawBytes(node_id, b, b.Length, IIf(eWait = eWaitOrNot.Wait, True, False), &H32, New Byte() {&H2}, ZWSecureTrans.Undefined)
                End If
            End If
            ' After a send that does not wait, the "ERROR" bytes are returned, so a caller cannot
            ' tell that case from a failure by the return value alone.
            If eWait = eWaitOrNot.DoNotWait Then Return dError
            Return bResult
        Catch ex As Exception
            Return dError
        End Try
    End Function
    Friend Function Get_Meter_Supported_Real(ByVal node_id As Integer, ByVal NoQueue As Boolean, Optional ByVal Instance As Integer = -1) As Byte()
        Dim bResult() As Byte = Nothing
        Dim dError() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            Dim b(1) As Byte : b(0) = &H32 : b(1) = &H3
            If Instance > 0 Then
                ' This request always waits. It sends 0x32 0x03 and expects 0x32 0x04, the header
                ' that Handle_Meter_Supported_Report accepts.
                bResult = Command_Multi(node_id, Instance, b, True, &H32, New Byte() {&H4}, NoQueue)
            Else
                If NoQueue Then
                    SendRawBytesLocal(bResult, node_id, b, b.Length, True, &H32, New Byte() {&H4}, ZWSecureTrans.Undefined)
                Else
                    bResult = SendRawBytes(node_id, b, b.Length, True, &H32, New Byte() {&H4}, ZWSecureTrans.Undefined)
                End If
            End If
            Return bResult
        Catch ex As Exception
            Return dError
        End Try
    End Function

End Class
