' Decodes Z-Wave sensor multilevel and meter report frames into a numeric value, unit text and
' type codes, and sends multi-instance and multi-channel query frames to a node, returning the
' reply bytes. It also maps sensor type codes to display names and finds the device record that
' belongs to a node, command class, instance and sensor type. The report handlers expect the frame
' to start at its command class byte, and they return False instead of throwing. Debug output in
' every member is gated by bit &H40 of gDebug. Temperature reports are converted to the unit
' chosen by gGlobalTempScaleF.
Imports System
Imports System.Management
Imports System.Web.HttpUtility
Imports System.threading
Imports Scheduler.clsDeviceVS
Imports Scheduler.Classes
Imports HS2Util
Imports SKCLNET
Imports System.Collections
Imports Microsoft.VisualBasic
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports Zensys.ZWave

Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.CommandClasses.Command
Imports Zensys.ZWave.CommandClasses.CommandFactory
Imports System.Runtime.InteropServices
Partial Public Class clsZwave
    Inherits MarshalByRefObject


    'Have to define this here so that the Imported ZWC as Zensys.... disc like ZW_Company Works

    ' Private Const SWITCHED_ON_FULL As Integer = 99  ' declared in clsZwave.vb


    Friend Function Handle_Sensor_Multilevel_Report( _
                            ByVal DataIn() As Byte, _
                            ByRef Value As Double, _
                            ByRef Scale As Integer, _
                            ByRef ScaleText As String, _
                            ByRef SensorType As ZW_Multilevel_Sensor_Type, _
                            Optional ByRef dvParent As DeviceClass = Nothing) _
                            As Boolean

        ' Holds the precision, scale and size fields unpacked from byte 3, while Tval and tVal2
        ' hold the converted temperature before it is written back to Value.
        Dim sensor_PrecisionScaleSize As ZWSensor_PrecisionScaleSize
        Dim Tval As Double
        Dim tVal2 As Double


        ' A usable frame needs at least five bytes: two header bytes, the sensor type, the
        ' precision/scale/size byte, and one or more value bytes.
        If DataIn Is Nothing Then Return False
        If DataIn.Length < 5 Then Return False


        ' Only a frame whose first two bytes are 49 and 5 is handled; any other frame returns
        ' False and leaves every ByRef output untouched.
        If DataIn(0) <> 49 Then Return False
        If DataIn(1) <> 5 Then Return False

        ' Each debug block in this method runs only when bit &H40 of gDebug is set, so the
        ' Debug_Frame formatting is skipped otherwise.
        If (gDebug And &H40) = &H40 Then
            fDEBUG_ZW("*** SENSOR MULTILEVEL REPORT HANDLER ***: Data in = " & ZWaveAPI.Debug_Frame(DataIn))
        End If

        ' The outputs are reset before the Try, so an exception part way through returns False
        ' with defaults in any output not yet decoded.
        Value = 0
        Scale = 1
        SensorType = SWITCHED_ON_FULL
        ScaleText = ""

        Try

            ' Byte 2 is cast to the enum without a range check, so an unlisted type code still
            ' passes through and simply matches no unit branch below.
            SensorType = CType(CInt(DataIn(2)), ZW_Multilevel_Sensor_Type)

            sensor_PrecisionScaleSize = New ZWSensor_PrecisionScaleSize
            ' Decode splits byte 3 into Precision, Scale and Size, and Scale is copied out at once
            ' because it drives the unit text.
            sensor_PrecisionScaleSize.Decode = DataIn(3)
            Scale = sensor_PrecisionScaleSize.Scale

            'Special logic to set the sensor size to 1 if the dev is an HSM101
            'and the report is for Luminance since some builds send a 16 bit value (like previous build)
            'others send an 8 bit value. It seems sensible that it
            'should be read as 8 bits since we wouldn't expect > 100% lumn.
            If Not dvParent Is Nothing Then
                ' The HSM101 override must come after Decode, because Decode would overwrite Size,
                ' and before the conversion, which reads Size.
                If IsHSM101(dvParent) Then
                    If SensorType = ZW_Multilevel_Sensor_Type.Luminance Then
                        sensor_PrecisionScaleSize.Size = 1
                    End If
                End If
            End If

            ' Picks the unit text from the sensor type and Scale, so a type with no case, or a
            ' Scale with no branch under its type, leaves ScaleText empty.
            Select Case SensorType
                ' The "C" and "F" strings set here are tested again after the value is decoded,
                ' but only air temperature and dew point are converted there.
                Case ZW_Multilevel_Sensor_Type.Air_Temperature, ZW_Multilevel_Sensor_Type.Dew_Point, ZW_Multilevel_Sensor_Type.Water_Temperature, ZW_Multilevel_Sensor_Type.Soil_Temperature
                    If Scale = 0 Then
                        ScaleText = "C"
                    End If
                    If Scale = 1 Then
                        ScaleText = "F"
                    End If
                Case ZW_Multilevel_Sensor_Type.General_Purpose
                    If Scale = 0 Then
                        ScaleText = "%"
                    End If
                    If Scale = 1 Then
                        ScaleText = ""  'dimensionless
                    End If
                Case ZW_Multilevel_Sensor_Type.Luminance
                    If Scale = 0 Then
                        ScaleText = "%"
                    End If
                    If Scale = 1 Then
                        ScaleText = "Lux"
                    End If
                Case ZW_Multilevel_Sensor_Type.Power
                    If Scale = 0 Then
                        ScaleText = "W"
                    End If
                    If Scale = 1 Then
                        ScaleText = "BTU/h"
                    End If
                Case ZW_Multilevel_Sensor_Type.Relative_Humidity
                    If Scale = 0 Then
                        ScaleText = "%"
                    End If
                    If Scale = 1 Then
                        ScaleText = ""  'dimensionless
                    End If
                Case ZW_Multilevel_Sensor_Type.Velocity
                    If Scale = 0 Then
                        ScaleText = "m/s"
                    End If
                    If Scale = 1 Then
                        ScaleText = "mph"
                    End If
                Case ZW_Multilevel_Sensor_Type.Direction
                    If Scale = 0 Then
                        ScaleText = "degrees"
                    End If
                    If Scale = 1 Then
                        ScaleText = ""
                    End If
                Case ZW_Multilevel_Sensor_Type.Atmospheric_Pressure, ZW_Multilevel_Sensor_Type.Barometric_Pressure
                    If Scale = 0 Then
                        ScaleText = "kPa"
                    End If
                    If Scale = 1 Then
                        ScaleText = "in HG"
                    End If
                Case ZW_Multilevel_Sensor_Type.Solar_Radiation
                    If Scale = 0 Then
                        ScaleText = "W/m^2"
                    End If
                    If Scale = 1 Then
                        ScaleText = ""
                    End If
                Case ZW_Multilevel_Sensor_Type.Rain_Rate
                    If Scale = 0 Then
                        ScaleText = "mm/h"
                    End If
                    If Scale = 1 Then
                        ScaleText = "in/h"
                    End If
                Case ZW_Multilevel_Sensor_Type.Tide_Level
                    If Scale = 0 Then
                        ScaleText = "m"
                    End If
                    If Scale = 1 Then
                        ScaleText = "ft"
                    End If
                Case ZW_Multilevel_Sensor_Type.Weight
                    If Scale = 0 Then
                        ScaleText = "kg"
                    End If
                    If Scale = 1 Then
                        ScaleText = "lbs"
                    End If
                Case ZW_Multilevel_Sensor_Type.Voltage
                    If Scale = 0 Then
                        ScaleText = "V"
                    End If
                    If Scale = 1 Then
                        ScaleText = "mV"
                    End If
                Case ZW_Multilevel_Sensor_Type.Current
                    If Scale = 0 Then
                        ScaleText = "A"
                    End If
                    If Scale = 1 Then
                        ScaleText = "mA"
                    End If
                Case ZW_Multilevel_Sensor_Type.CO2_level
                    If Scale = 0 Then
                        ScaleText = "ppm"
                    End If
                    If Scale = 1 Then
                        ScaleText = ""  'dimensionless
                    End If
                Case ZW_Multilevel_Sensor_Type.Air_Flow
                    If Scale = 0 Then
                        ScaleText = "m^3/h"
                    End If
                    If Scale = 1 Then
                        ScaleText = "cfm"
                    End If
                ' Tank capacity and distance accept a third scale value, 2, while most other types
                ' stop at 0 and 1.
                Case ZW_Multilevel_Sensor_Type.Tank_Capacity
                    If Scale = 0 Then
                        ScaleText = "l"
                    End If
                    If Scale = 1 Then
                        ScaleText = "cbm"
                    End If
                    If Scale = 2 Then
                        ScaleText = "gal"
                    End If
                Case ZW_Multilevel_Sensor_Type.Distance
                    If Scale = 0 Then
                        ScaleText = "m"
                    End If
                    If Scale = 1 Then
                        ScaleText = "cm"
                    End If
                    If Scale = 2 Then
                        ScaleText = "ft"
                    End If
                Case ZW_Multilevel_Sensor_Type.Angle_Position
                    If Scale = 0 Then
                        ScaleText = "%"
                    End If
                    If Scale = 1 Then
                        ScaleText = "degrees-N"
                    End If
                    If Scale = 2 Then
                        ScaleText = "degrees-S"
                    End If
                Case ZW_Multilevel_Sensor_Type.Rotation
                    If Scale = 0 Then
                        ScaleText = "rpm"
                    End If
                    If Scale = 1 Then
                        ScaleText = "Hz"
                    End If
                ' Seismic types, and moisture further down, use four scale values, 0 to 3.
                Case ZW_Multilevel_Sensor_Type.Seismic_Intensity
                    If Scale = 0 Then
                        ScaleText = "Mercalli"
                    End If
                    If Scale = 1 Then
                        ScaleText = "Euro Macs"
                    End If
                    If Scale = 2 Then
                        ScaleText = "Liedu"
                    End If
                    If Scale = 3 Then
                        ScaleText = "Shindo"
                    End If
                Case ZW_Multilevel_Sensor_Type.Seismic_Magnitude
                    If Scale = 0 Then
                        ScaleText = "Local"
                    End If
                    If Scale = 1 Then
                        ScaleText = "Moment"
                    End If
                    If Scale = 2 Then
                        ScaleText = "Surface Wave"
                    End If
                    If Scale = 3 Then
                        ScaleText = "Body Wave"
                    End If
                ' Ultraviolet, resistivity and conductivity define only scale 0, so any other
                ' scale leaves the unit text empty.
                Case ZW_Multilevel_Sensor_Type.Ultraviolet
                    If Scale = 0 Then
                        ScaleText = "UV Index"
                    End If
                Case ZW_Multilevel_Sensor_Type.Electrical_Resistivity
                    If Scale = 0 Then
                        ScaleText = "Ohms/m"
                    End If
                Case ZW_Multilevel_Sensor_Type.Electrical_Conductivity
                    If Scale = 0 Then
                        ScaleText = "Siemens/m"
                    End If
                Case ZW_Multilevel_Sensor_Type.Loudness
                    If Scale = 0 Then
                        ScaleText = "dB"
                    End If
                    If Scale = 1 Then
                        ScaleText = "dBA"
                    End If
                Case ZW_Multilevel_Sensor_Type.Moisture
                    If Scale = 0 Then
                        ScaleText = "%"
                    End If
                    If Scale = 1 Then
                        ScaleText = "m^3/m^3"
                    End If
                    If Scale = 2 Then
                        ScaleText = "K-Ohms/m"
                    End If
                    If Scale = 3 Then
                        ScaleText = "a-w"
                    End If
            End Select

            ' Every byte from index 4 to the end is copied: New Byte(n - 5) has n - 4 elements, so
            ' a 6-byte frame gives a 2-byte buffer, and Size decides how many of those bytes are
            ' read.
            Dim manBytes() As Byte = New Byte(DataIn.Length - 5) {}
            Array.Copy(DataIn, 4, manBytes, 0, DataIn.Length - 4)

            If (gDebug And &H40) = &H40 Then
                fDEBUG_ZW("*** SENSOR MULTILEVEL REPORT HANDLER ***: Data to Convert = " & ZWaveAPI.Debug_Frame(manBytes) & " with Size=" & sensor_PrecisionScaleSize.Size.ToString)
            End If

            ' The raw integer comes from the value bytes and the decoded Size, before any decimal
            ' shift is applied.
            Value = ZWave_Bytes_to_Value(manBytes, sensor_PrecisionScaleSize.Size)

            If (gDebug And &H40) = &H40 Then
                fDEBUG_ZW("*** SENSOR MULTILEVEL REPORT HANDLER ***: Converted Value = " & Value.ToString)
            End If

            ' Precision is the number of decimal places in the raw integer: a raw 235 with
            ' Precision 1 becomes 23.5, and a raw 1234 with Precision 2 becomes 12.34.
            If sensor_PrecisionScaleSize.Precision > 0 Then
                Value = Value / (10 ^ sensor_PrecisionScaleSize.Precision)
                If (gDebug And &H40) = &H40 Then
                    fDEBUG_ZW("*** SENSOR MULTILEVEL REPORT HANDLER ***: Converted Value After Precision Adjust = " & Value.ToString)
                End If
            End If


            ' Only air temperature and dew point are moved to the global scale; water and soil
            ' temperature keep the unit the device reported.
            If SensorType = ZW_Multilevel_Sensor_Type.Air_Temperature Or SensorType = ZW_Multilevel_Sensor_Type.Dew_Point Then

                ' When the global setting asks for Fahrenheit, only a Celsius reading is
                ' converted, and a reading already in F is left as it is; the Else branch mirrors
                ' this for Celsius.
                If gGlobalTempScaleF Then
                    'Get TempF
                    If ScaleText = "C" Then
                        Tval = Convert_C_to_F(Value, ScaleText)
                        Value = Tval
                        If (gDebug And &H40) = &H40 Then
                            fDEBUG_ZW("*** SENSOR MULTILEVEL REPORT HANDLER ***: Converted Value After Temperature Scale Adjust = " & Value.ToString)
                        End If
                    End If
                Else
                    If ScaleText = "F" Then
                        'get TempC
                        tVal2 = Convert_F_to_C(Value, ScaleText)
                        Value = tVal2
                        If (gDebug And &H40) = &H40 Then
                            fDEBUG_ZW("*** SENSOR MULTILEVEL REPORT HANDLER ***: Converted Value After Temperature Scale Adjust = " & Value.ToString)
                        End If
                    End If
                End If
            End If


            If (gDebug And &H40) = &H40 Then
                fDEBUG_ZW("*** SENSOR MULTILEVEL REPORT HANDLER ***: Returned Value = " & Value.ToString)
            End If

        Catch ex As Exception
            ' Any exception while decoding is logged to the monitor and reported as False, so
            ' callers should not use the outputs on a False return.
            WriteMon("Error", "Exception in Z-Wave Multilevel Sensor Report: " & ex.Message, "")
            Return False
        End Try

        ' True means the header matched and decoding finished, even if ScaleText stayed empty for
        ' an unknown type or scale.
        Return True

    End Function

    ''' <summary>
    ''' Decodes a meter report into the current value, and, when the frame is long enough, into a
    ''' 16-bit delta and a previous value, along with the meter type, rate type, scale and unit
    ''' text.
    ''' </summary>
    Friend Function Handle_Meter_Report( _
                            ByVal DataIn() As Byte, _
                            ByRef Value As Double, _
                            ByRef Prev_Value As Double, _
                            ByRef Delta As Integer, _
                            ByRef ScaleText As String, _
                            ByRef ScaleType As ZW_CLASS_METER_V2_SCALE, _
                            ByRef MeterType As ZW_CLASS_METER_TYPE, _
                            ByRef RateType As ZW_CLASS_METER_RATES) _
                            As Boolean


        ' The same five-byte minimum applies: header, type/rate byte, precision/scale/size byte,
        ' and at least one value byte.
        If DataIn Is Nothing Then Return False
        If DataIn.Length < 5 Then Return False

        ' A frame that does not start with 50 and 2 is rejected before any output is written.
        If DataIn(0) <> 50 Then Return False
        If DataIn(1) <> 2 Then Return False

        ' Prev_Value and Delta are not reset here, so they keep the caller's values when the frame
        ' carries no delta section.
        Value = 0
        MeterType = ZW_CLASS_METER_TYPE.UNKNOWN
        ScaleText = ""
        ScaleType = ZW_CLASS_METER_V2_SCALE.UNKNOWN
        RateType = ZW_CLASS_METER_RATES.UNKNOWN

        Try

            ' Byte 2 holds the meter type in its low five bits and the rate type in bits 5 and 6.
            ' For example, &H21 gives meter type 1 and rate type 1.
            MeterType = CType(DataIn(2) And &H1F, ZW_CLASS_METER_TYPE)
            RateType = CType((DataIn(2) And &H60) >> 5, ZW_CLASS_METER_RATES)

            Dim sensor_PrecisionScaleSize As ZWSensor_PrecisionScaleSize
            sensor_PrecisionScaleSize = New ZWSensor_PrecisionScaleSize
            ' The same precision/scale/size layout as the sensor report, except that Scale selects
            ' a meter-specific ScaleType enum value instead of a unit string.
            sensor_PrecisionScaleSize.Decode = DataIn(3)

            'Get the scale type from the scale byte
            Select Case MeterType
                ' Each meter type maps scale 0 to 3 onto its own ScaleType members, and anything
                ' else becomes UNKNOWN.
                Case ZW_CLASS_METER_TYPE.ELECTRIC
                    Select Case sensor_PrecisionScaleSize.Scale
                        Case 0
                            ScaleType = ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh
                        Case 1
                            ScaleType = ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh
                        Case 2
                            ScaleType = ZW_CLASS_METER_V2_SCALE.ELECTRIC_W
                        Case 3
                            ScaleType = ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse
                        Case Else
                            ScaleType = ZW_CLASS_METER_V2_SCALE.UNKNOWN
                    End Select
                Case ZW_CLASS_METER_TYPE.GAS
                    Select Case sensor_PrecisionScaleSize.Scale
                        Case 0
                            ScaleType = ZW_CLASS_METER_V2_SCALE.GAS_cuM
                        Case 1
                            ScaleType = ZW_CLASS_METER_V2_SCALE.GAS_cuF
                        Case 2
                            ScaleType = ZW_CLASS_METER_V2_SCALE.GAS_Reserved
                        Case 3
                            ScaleType = ZW_CLASS_METER_V2_SCALE.GAS_Pulse
                        Case Else
                            ScaleType = ZW_CLASS_METER_V2_SCALE.UNKNOWN
                    End Select
                Case ZW_CLASS_METER_TYPE.WATER
                    Select Case sensor_PrecisionScaleSize.Scale
                        Case 0
                            ScaleType = ZW_CLASS_METER_V2_SCALE.WATER_cuM
                        Case 1
                            ScaleType = ZW_CLASS_METER_V2_SCALE.WATER_cuF
                        Case 2
                            ScaleType = ZW_CLASS_METER_V2_SCALE.WATER_USGal
                        Case 3
                            ScaleType = ZW_CLASS_METER_V2_SCALE.WATER_Pulse
                        Case Else
                            ScaleType = ZW_CLASS_METER_V2_SCALE.UNKNOWN
                    End Select
                ' An unrecognised meter type is forced to UNKNOWN, so the raw type bits are not
                ' passed back to the caller.
                Case Else
                    MeterType = ZW_CLASS_METER_TYPE.UNKNOWN
                    ScaleType = ZW_CLASS_METER_V2_SCALE.UNKNOWN
            End Select
            ' ScaleText comes from ScaleType and the meter type, so it is assigned even when the
            ' type is UNKNOWN.
            ScaleText = Get_Meter_Scale_String(ScaleType, MeterType)

            Dim bl_hasDelta As Boolean = False

            ' Only sizes 1, 2 and 4 are accepted. A delta section exists when the frame also holds
            ' 2 delta bytes and a second value of the same size after the first value. For Size 2,
            ' the value is at bytes 4 to 5, the delta at 6 to 7 and the previous value at 8 to 9,
            ' so the length must exceed 9.
            Select Case sensor_PrecisionScaleSize.Size - 1
                Case 0
                    If DataIn.Length > 7 Then
                        bl_hasDelta = True
                    End If
                Case 1
                    If DataIn.Length > 9 Then
                        bl_hasDelta = True
                    End If
                Case 3
                    If DataIn.Length > 13 Then
                        bl_hasDelta = True
                    End If
                ' Size 3, or any size outside 1, 2 and 4, makes the whole report fail, even though
                ' the value bytes might be present.
                Case Else
                    If (gDebug And &H40) = &H40 Then
                        fDEBUG_ZW("Invalid Size value in METER_REPORT")
                    End If
                    Return False
            End Select

            ' The buffer holds Size + 1 bytes; each copy fills only its first Size bytes, and the
            ' conversion is told to read Size bytes.
            Dim manBytes() As Byte = New Byte(sensor_PrecisionScaleSize.Size) {}

            Try
                ' A frame too short for the stated Size makes Array.Copy throw, which is caught
                ' here and turned into a False return.
                Array.Copy(DataIn, 4, manBytes, 0, sensor_PrecisionScaleSize.Size)
                Value = ZWave_Bytes_to_Value(manBytes, sensor_PrecisionScaleSize.Size)
            Catch ex As Exception
                If (gDebug And &H40) = &H40 Then
                    fDEBUG_ZW("Exception converting VALUE for METER_REPORT: " & ex.Message)
                End If
                Return False
            End Try

            If bl_hasDelta Then

                Try
                    ' The delta is read big-endian from the two bytes right after the value. Bytes
                    ' &H01 then &H2C give 300.
                    Delta = DataIn(4 + sensor_PrecisionScaleSize.Size)   'msb
                    Delta <<= 8
                    Delta = Delta Or DataIn(5 + sensor_PrecisionScaleSize.Size) 'lsb
                    ' &HFFFF is mapped to -1 so callers get a distinct value instead of 65535.
                    If Delta = &HFFFF Then Delta = -1
                Catch ex As Exception
                    If (gDebug And &H40) = &H40 Then
                        fDEBUG_ZW("Exception converting DELTA for METER_REPORT: " & ex.Message)
                    End If
                    Return False
                End Try
                Try
                    ' The previous value starts after the value and the two delta bytes, at offset
                    ' 6 + Size, and it reuses the same buffer.
                    Array.Copy(DataIn, 6 + sensor_PrecisionScaleSize.Size, manBytes, 0, sensor_PrecisionScaleSize.Size)
                    Prev_Value = ZWave_Bytes_to_Value(manBytes, sensor_PrecisionScaleSize.Size)
                Catch ex As Exception
                    If (gDebug And &H40) = &H40 Then
                        fDEBUG_ZW("Exception converting PREV_VALUE for METER_REPORT: " & ex.Message)
                    End If
                    Return False
                End Try
            End If

            ' The same decimal shift is applied to the previous value, but only when a delta
            ' section was decoded and that value is above zero.
            If sensor_PrecisionScaleSize.Precision > 0 Then
                Value = Value / (10 ^ sensor_PrecisionScaleSize.Precision)
                If bl_hasDelta AndAlso Prev_Value > 0 Then
                    Prev_Value = Prev_Value / (10 ^ sensor_PrecisionScaleSize.Precision)
                End If
            End If


        Catch ex As Exception
            WriteMon("Error", "Exception in Z-Wave Meter Report: " & ex.Message, "")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds a multi-instance get frame for the given command class and sends it to the node,
    ''' returning the reply bytes, or Nothing on an exception.
    ''' </summary>
    Friend Function Get_MultiInstance_Real(ByVal NodeID As Integer, ByVal ZWC As Types, ByVal NoQueue As Boolean) As Byte()
        Dim sbytes() As Byte
        Dim inBytes() As Byte = Nothing
        Try
            sbytes = FrameGenerator.Zw_MultiInstanceGetFrame(CType(ZWC, Byte))
            ' With NoQueue False, the frame goes through SendRawBytes and its result is returned.
            ' With NoQueue True, SendRawBytesLocal receives inBytes as its first argument, and
            ' whatever inBytes holds afterward is returned.
            If Not NoQueue Then
                inBytes = SendRawBytes(NodeID, sbytes, sbytes.Length, True, 96, New Byte() {5}, ZWSecureTrans.Undefined)
            Else
                SendRawBytesLocal(inBytes, NodeID, sbytes, sbytes.Length, True, 96, New Byte() {5}, ZWSecureTrans.Undefined)
            End If
            Return inBytes
        Catch ex As Exception
            ' Send failures are logged with the node number and turned into a Nothing return, so
            ' callers must check for Nothing.
            WriteMon("Error", "Exception in Z-Wave Multi_Instance_Get for node " & NodeID.ToString & ": " & ex.Message, "")
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Sends a two-byte endpoint query and returns the reply. It follows the same queued or direct
    ''' send choice and the same error handling as the multi-instance get.
    ''' </summary>
    Friend Function Get_MultiChannelEndPoints_Real(ByVal NodeID As Integer, ByVal NoQueue As Boolean) As Byte()
        Dim Bytes() As Byte = New Byte(1) {}
        Dim inBytes() As Byte = Nothing
        Try
            ' The frame is built by hand, with 96 as the class byte and 7 as the command. The
            ' one-byte array {8} passed with it is the value used when sending.
            Bytes(0) = 96
            Bytes(1) = 7
            If Not NoQueue Then
                inBytes = SendRawBytes(NodeID, Bytes, Bytes.Length, True, 96, New Byte() {8}, ZWSecureTrans.Undefined)
            Else
                SendRawBytesLocal(inBytes, NodeID, Bytes, Bytes.Length, True, 96, New Byte() {8}, ZWSecureTrans.Undefined)
            End If
            Return inBytes
        Catch ex As Exception
            WriteMon("Error", "Exception in Z-Wave Multi_Channel_End_Point_Get for node " & NodeID.ToString & ": " & ex.Message, "")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a capability query for one endpoint and returns the reply, using {10} in the send
    ''' call.
    ''' </summary>
    Friend Function Get_MultiChannelCapabilityGet_Real(ByVal NodeID As Integer, ByVal EndPoint As Byte, ByVal NoQueue As Boolean) As Byte()
        Dim Bytes() As Byte = New Byte(2) {}
        Dim inBytes() As Byte = Nothing
        Dim bEndPoint As Byte
        Try
            bEndPoint = (EndPoint And &H7F)
            Bytes(0) = 96
            Bytes(1) = 9
            ' The endpoint byte is placed in the frame exactly as the caller passed it.
            Bytes(2) = EndPoint
            If Not NoQueue Then
                inBytes = SendRawBytes(NodeID, Bytes, Bytes.Length, True, 96, New Byte() {10}, ZWSecureTrans.Undefined)
            Else
                SendRawBytesLocal(inBytes, NodeID, Bytes, Bytes.Length, True, 96, New Byte() {10}, ZWSecureTrans.Undefined)
            End If
            Return inBytes
        Catch ex As Exception
            WriteMon("Error", "Exception in Z-Wave Multi_Channel_Capability_Get for node " & NodeID.ToString & ": " & ex.Message, "")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Sends an endpoint find request for a generic and specific device class pair, with {12} in
    ''' the send call, and returns the reply or Nothing.
    ''' </summary>
    Friend Function Get_MultiChannelEndPointFind_Real(ByVal NodeID As Integer, ByVal Generic As ZW_GENERIC_DEVICE_CLASS, ByVal Specific As ZW_SPECIFIC_DEVICE_CLASS, ByVal NoQueue As Boolean) As Byte()
        Dim sbytes() As Byte
        Dim inBytes() As Byte = Nothing
        ' These enum-to-Byte conversions run before the Try, so an exception from them reaches the
        ' caller instead of being logged here.
        Dim bGeneric As Byte = CType(Generic, Byte)
        Dim bSpecific As Byte = CType(Specific, Byte)
        Try
            sbytes = FrameGenerator.Zw_MultiChannelEndPointFindFrame(bGeneric, bSpecific)
            If Not NoQueue Then
                inBytes = SendRawBytes(NodeID, sbytes, sbytes.Length, True, 96, New Byte() {12}, ZWSecureTrans.Undefined)
            Else
                SendRawBytesLocal(inBytes, NodeID, sbytes, sbytes.Length, True, 96, New Byte() {12}, ZWSecureTrans.Undefined)
            End If
            Return inBytes
        Catch ex As Exception
            WriteMon("Error", "Exception in Z-Wave Multi_Channel_End_Point_Find for node " & NodeID.ToString & ": " & ex.Message, "")
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Shared and free of side effects: it turns a sensor type code into a display name for logs
    ''' and device text.
    ''' </summary>
    Friend Shared Function Get_Multilevel_Sensor_Type_String(ByVal ST As ZW_Multilevel_Sensor_Type) As String

        Select Case ST
            Case ZW_Multilevel_Sensor_Type.Air_Flow
                Return "Air Flow"
            Case ZW_Multilevel_Sensor_Type.Angle_Position
                Return "Angle Position"
            Case ZW_Multilevel_Sensor_Type.Atmospheric_Pressure
                Return "Atmospheric Pressure"
            Case ZW_Multilevel_Sensor_Type.Barometric_Pressure
                Return "Barometric Pressure"
            Case ZW_Multilevel_Sensor_Type.CO2_level
                Return "CO2 level"
            Case ZW_Multilevel_Sensor_Type.Current
                Return "Current"
            Case ZW_Multilevel_Sensor_Type.Dew_Point
                Return "Dew Point"
            Case ZW_Multilevel_Sensor_Type.Direction
                Return "Direction"
            Case ZW_Multilevel_Sensor_Type.Distance
                Return "Distance"
            Case ZW_Multilevel_Sensor_Type.Electrical_Conductivity
                Return "Electrical Conductivity"
            Case ZW_Multilevel_Sensor_Type.Electrical_Resistivity
                Return "Electrical Resistivity"
            Case ZW_Multilevel_Sensor_Type.General_Purpose
                Return "General Purpose"
            Case ZW_Multilevel_Sensor_Type.Loudness
                Return "Loudness"
            Case ZW_Multilevel_Sensor_Type.Luminance
                Return "Luminance"
            Case ZW_Multilevel_Sensor_Type.Moisture
                Return "Moisture"
            Case ZW_Multilevel_Sensor_Type.Power
                Return "Power"
            Case ZW_Multilevel_Sensor_Type.Rain_Rate
                Return "Rain Rate"
            Case ZW_Multilevel_Sensor_Type.Relative_Humidity
                Return "Relative Humidity"
            Case ZW_Multilevel_Sensor_Type.Rotation
                Return "Rotation"
            Case ZW_Multilevel_Sensor_Type.Seismic_Intensity
                Return "Seismic Intensity"
            Case ZW_Multilevel_Sensor_Type.Seismic_Magnitude
                Return "Seismic Magnitude"
            Case ZW_Multilevel_Sensor_Type.Soil_Temperature
                Return "Soil Temperature"
            Case ZW_Multilevel_Sensor_Type.Solar_Radiation
                Return "Solar Radiation"
            Case ZW_Multilevel_Sensor_Type.Tank_Capacity
                Return "Tank Capacity"
            Case ZW_Multilevel_Sensor_Type.Temperature
                Return "Temperature"
            Case ZW_Multilevel_Sensor_Type.Tide_Level
                Return "Tide Level"
            Case ZW_Multilevel_Sensor_Type.Ultraviolet
                Return "Ultraviolet"
            Case ZW_Multilevel_Sensor_Type.Velocity
                Return "Velocity"
            Case ZW_Multilevel_Sensor_Type.Voltage
                Return "Voltage"
            Case ZW_Multilevel_Sensor_Type.Water_Temperature
                Return "Water Temperature"
            Case ZW_Multilevel_Sensor_Type.Weight
                Return "Weight"
            ' Any code without a case, including values cast from unrecognised report bytes,
            ' yields "Unknown Type" instead of an empty string.
            Case Else
                Return "Unknown Type"
        End Select

    End Function

    ''' <summary>
    ''' Searches the node's associated devices for the first one with the given command class. When
    ''' they are supplied, it also matches the instance, sensor type and subtype. An Instance of 0
    ''' or below matches only devices whose instance is below 1.
    ''' </summary>
    Public Function Find_Associated_Device_by_ccType(ByVal NodeID As Integer, ByVal ccType As Types, Optional ByVal Instance As Integer = -1, Optional ByVal SensorType As Integer = -1, Optional ByVal SensorSubType As Integer = -1) As DeviceClass
        Dim foundDev As DeviceClass = Nothing
        Dim devs() As DeviceClass
        ' A null or empty device list returns Nothing at once, so the SubType-without-Type check
        ' further down runs only when the node has at least one device.
        devs = Me.Find_Associated_Devices(NodeID, Nothing)
        If devs Is Nothing Then Return Nothing
        If devs.Length < 1 Then Return Nothing
        For i As Integer = 0 To devs.Length - 1
            ' Branches on which filters were supplied. -1 means unused for the type and subtype,
            ' and any value of 1 or more counts as a real instance.
            If SensorType > -1 Then
                If SensorSubType > -1 Then
                    If Instance > 0 Then
                        ' All four criteria must match, and the first such device in list order is
                        ' returned at once.
                        If devs(i).ZWave_CommandClass = ccType And devs(i).ZWave_CommandClass_Instance = Instance And devs(i).ZWave_SensorType = SensorType And devs(i).ZWave_SensorSubType = SensorSubType Then
                            Return devs(i)
                        End If
                    Else
                        ' With no instance given, only a device with no instance (below 1) counts,
                        ' so an endpoint device is never returned for a base request.
                        If devs(i).ZWave_CommandClass = ccType And devs(i).ZWave_CommandClass_Instance < 1 And devs(i).ZWave_SensorType = SensorType And devs(i).ZWave_SensorSubType = SensorSubType Then
                            Return devs(i)
                        End If
                    End If
                Else
                    If Instance > 0 Then
                        If devs(i).ZWave_CommandClass = ccType And devs(i).ZWave_CommandClass_Instance = Instance And devs(i).ZWave_SensorType = SensorType Then
                            Return devs(i)
                        End If
                    Else
                        ' The fallback is remembered whatever its instance, and a later matching
                        ' device replaces an earlier one. If no device with instance below 1
                        ' matches, the last device with the right class and sensor type is
                        ' returned after the loop.
                        If devs(i).ZWave_CommandClass = ccType And devs(i).ZWave_SensorType = SensorType Then
                            foundDev = devs(i)
                        End If
                        ' A device with instance below 1 wins over the remembered fallback and
                        ' ends the search at once.
                        If devs(i).ZWave_CommandClass = ccType And devs(i).ZWave_CommandClass_Instance < 1 And devs(i).ZWave_SensorType = SensorType Then
                            Return devs(i)
                        End If
                    End If
                End If
            Else
                ' A subtype without a sensor type is a caller error: it is logged and Nothing is
                ' returned on the first pass of the loop.
                If SensorSubType > -1 Then
                    WriteMon("Error", "Invalid call to Find Device by CC - SubType provided without a Type.", "")
                    If (gDebug And &H40) = &H40 Then fDEBUG_ZW("ERROR: Invalid call to Find Device by CC - SubType provided without a Type.")
                    Return Nothing
                End If
                If Instance > 0 Then
                    If devs(i).ZWave_CommandClass = ccType And devs(i).ZWave_CommandClass_Instance = Instance Then
                        Return devs(i)
                    End If
                Else
                    ' Without sensor filters, only the command class and instance decide, and no
                    ' fallback is kept, so a missed match returns Nothing.
                    If devs(i).ZWave_CommandClass = ccType And devs(i).ZWave_CommandClass_Instance < 1 Then
                        Return devs(i)
                    End If
                End If
            End If
        Next

        'only get here if instance > 0 and corresponding instance not found but base found and requested.
        Return foundDev

    End Function

End Class
