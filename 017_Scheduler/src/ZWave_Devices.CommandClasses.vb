' Turns Z-Wave command-class enum values and alarm and meter codes into display text, and decides
' which of a device's command classes count as device classes. Valid_Device_Command_Class is the
' one filter behind both Count_Device_Command_Classes, which tallies a DeviceClass's plain and
' secure class arrays, and Get_Single_Device_Command_Class, which returns the first class that
' passes, plain array before secure. The alarm and meter functions are independent lookups that
' share no state; only the alarm event text calls out to gZwave, to render location bytes. None of
' the functions needs another to be called first.
Imports Scheduler.Classes
Partial Module ZWave_Devices

#Region "Device Command Classes"

    ''' <summary>
    ''' Builds a readable name from the enum member name. For example, a name such as
    ''' "COMMAND_CLASS_SENSOR_MULTILEVEL_V5" loses its prefix, then its "_V5" suffix, then has its
    ''' underscores turned into spaces, and comes out as "Sensor Multilevel".
    ''' </summary>
    Friend Function CleanZWCommandClass(ByVal ZWC As Zensys.ZWave.CommandClasses.Types) As String
        Dim WorkString As String = CType(ZWC, Zensys.ZWave.CommandClasses.Types).ToString
        ' A value with no named enum member gives its number from ToString, which has no
        ' "COMMAND_CLASS" in it, so the function returns "Unknown".
        If WorkString.Contains("COMMAND_CLASS") = False Then Return "Unknown"
        WorkString = Replace(WorkString, "COMMAND_CLASS_", "")
        ' Only the suffixes _V1 to _V7 are stripped. Any other text containing "_V" passes through
        ' this block unchanged.
        If WorkString.Contains("_V") = True Then
            WorkString = Replace(WorkString, "_V1", "")
            WorkString = Replace(WorkString, "_V2", "")
            WorkString = Replace(WorkString, "_V3", "")
            WorkString = Replace(WorkString, "_V4", "")
            WorkString = Replace(WorkString, "_V5", "")
            WorkString = Replace(WorkString, "_V6", "")
            WorkString = Replace(WorkString, "_V7", "")
        End If
        WorkString = Replace(WorkString, "_", " ")
        ' ProperCase puts the first letter of each word in capitals and the rest in lower case.
        ' This is why the underscores must already be spaces at this point.
        WorkString = StrConv(WorkString, VbStrConv.ProperCase)
        Return WorkString
    End Function

    ''' <summary>
    ''' Returns True for the numeric value 96 and False for every other value.
    ''' </summary>
    Private Function Multi_Instance_Channel_Device_Command_Class(ByVal ZWC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Select Case ZWC
            Case 96
                Multi_Instance_Channel_Device_Command_Class = True
            Case Else
                Multi_Instance_Channel_Device_Command_Class = False
        End Select
    End Function

    ''' <summary>
    ''' Accepts only the eighteen numeric values listed and returns False for anything else. Both
    ''' the counting function and the single-class lookup filter through this list, so adding or
    ''' removing a case here changes both results.
    ''' </summary>
    Friend Function Valid_Device_Command_Class(ByVal ZWC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Select Case ZWC
            Case 34 : Valid_Device_Command_Class = True
            Case 37 : Valid_Device_Command_Class = True
            Case 38 : Valid_Device_Command_Class = True
            Case 45 : Valid_Device_Command_Class = True
            Case 48 : Valid_Device_Command_Class = True
            Case 49 : Valid_Device_Command_Class = True
            Case 50 : Valid_Device_Command_Class = True
            Case 53 : Valid_Device_Command_Class = True
            Case 64 : Valid_Device_Command_Class = True
            Case 70 : Valid_Device_Command_Class = True
            Case 71 : Valid_Device_Command_Class = True
            Case 81 : Valid_Device_Command_Class = True
            Case 98 : Valid_Device_Command_Class = True
            Case 113 : Valid_Device_Command_Class = True
            Case 118 : Valid_Device_Command_Class = True
            Case 128 : Valid_Device_Command_Class = True
            Case 148 : Valid_Device_Command_Class = True
            Case 156 : Valid_Device_Command_Class = True

            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns how many of the device's classes pass Valid_Device_Command_Class across both arrays.
    ''' It returns 0 for a Nothing device, when neither presence flag is set, or when both arrays
    ''' are Nothing. Once either flag is set, both arrays are scanned whatever their own flag says.
    ''' </summary>
    Private Function Count_Device_Command_Classes(ByRef dv As DeviceClass) As Integer
        If dv Is Nothing Then Return 0
        If dv.ZWave_Classes_Present = False And dv.ZWave_Secure_Classes_Present = False Then Return 0
        If dv.ZWave_Class_Array Is Nothing Then
            If dv.ZWave_Class_Array_Secure Is Nothing Then Return 0
        End If

        Dim CCtotal As Integer = 0
        ' When Door is True, class 113 is left out of the count in both arrays. It is set for a
        ' manufacturer ID below 1, or for ID 26 when the device has class 37 or 38 or its node
        ' type is the remote-switch generic type.
        Dim Door As Boolean = False
        If dv.zwave_MFG_ID < 1 Then Door = True
        If dv.zwave_MFG_ID = 26 Then
            If dv.ZWave_CheckClass(CType(37, Zensys.ZWave.CommandClasses.Types)) = True Or dv.ZWave_CheckClass(CType(38, Zensys.ZWave.CommandClasses.Types)) = True Or dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_REMOTE_SWITCH Then Door = True
        End If

        If dv.ZWave_Class_Array IsNot Nothing Then
            If dv.ZWave_Class_Array.Length > 0 Then
                ' Worked example: manufacturer 26 with plain array {37, 113, 200} sets Door
                ' through class 37. Then 37 counts, 113 is skipped and 200 is not in the valid
                ' list, giving 1. A secure array {98} then adds 1, for a total of 2.
                For x As Integer = 0 To dv.ZWave_Class_Array.Length - 1
                    ' The empty branches exist only to skip the matching class; every other entry
                    ' is counted when it is in the valid list.
                    If dv.zwave_MFG_ID = 122 And dv.ZWave_Class_Array(x) = 80 Then
                    ElseIf Door = True And dv.ZWave_Class_Array(x) = 113 Then
                    Else
                        If Valid_Device_Command_Class(dv.ZWave_Class_Array(x)) = True Then CCtotal += 1
                    End If
                Next
            End If
        End If

        ' Now the Secure Classes
        If dv.ZWave_Class_Array_Secure IsNot Nothing Then
            If dv.ZWave_Class_Array_Secure.Length > 0 Then
                For x As Integer = 0 To dv.ZWave_Class_Array_Secure.Length - 1
                    ' The secure array applies only the Door exclusion. Each remaining entry still
                    ' has to pass the valid-class check.
                    If Door = True And dv.ZWave_Class_Array_Secure(x) = 113 Then
                    ElseIf Valid_Device_Command_Class(dv.ZWave_Class_Array_Secure(x)) = True Then
                        CCtotal += 1
                    End If
                Next
            End If
        End If

        Return CCtotal

    End Function

    ''' <summary>
    ''' Returns the first plain-array class that passes Valid_Device_Command_Class, and only if that
    ''' array's presence flag is set. Failing that, it returns the first such secure-array class
    ''' under the same rule. Unlike the counting function, each array is read only when its own flag
    ''' is True.
    ''' </summary>
    Private Function Get_Single_Device_Command_Class(ByRef dv As DeviceClass) As Zensys.ZWave.CommandClasses.Types
        ' A Nothing device and a device with no valid class both return the value 239, so a caller
        ' cannot tell the two cases apart from the result.
        If dv Is Nothing Then Return CType(239, Zensys.ZWave.CommandClasses.Types)
        Dim Result As Integer = 0

        If dv.ZWave_Classes_Present = True Then
            If dv.ZWave_Class_Array IsNot Nothing Then
                If dv.ZWave_Class_Array.Length > 0 Then
                    For x As Integer = 0 To dv.ZWave_Class_Array.Length - 1
                        If Valid_Device_Command_Class(dv.ZWave_Class_Array(x)) = True Then Return dv.ZWave_Class_Array(x)
                    Next
                End If
            End If
        End If

        ' Now the Secure Classes
        If dv.ZWave_Secure_Classes_Present = True Then
            If dv.ZWave_Class_Array_Secure IsNot Nothing Then
                If dv.ZWave_Class_Array_Secure.Length > 0 Then
                    For x As Integer = 0 To dv.ZWave_Class_Array_Secure.Length - 1
                        If Valid_Device_Command_Class(dv.ZWave_Class_Array_Secure(x)) = True Then Return dv.ZWave_Class_Array_Secure(x)
                    Next
                End If
            End If
        End If

        Return CType(239, Zensys.ZWave.CommandClasses.Types)

    End Function

#End Region

#Region "COMMAND_CLASS_ALARM"

    ''' <summary>
    ''' Maps a sensor-alarm type to a fixed label; any value without a case here gets "Unknown
    ''' Type".
    ''' </summary>
    Friend Function Get_Alarm_Sensor_Type_String(ByVal ASS As ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES) As String
        Select Case ASS
            Case ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.CO_ALARM : Return "Carbon Monoxide Alarm"
            Case ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.CO2_ALARM : Return "Carbon Dioxide Alarm"
            Case ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.GENERAL_PURPOSE_ALARM : Return "General Purpose Alarm"
            Case ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.HEAT_ALARM : Return "Heat Alarm"
            Case ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED : Return "(First Supported Alarm)"
            Case ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.SMOKE_ALARM : Return "Smoke Alarm"
            Case ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES.WATER_LEAK_ALARM : Return "Water Leak Alarm"
            Case Else : Return "Unknown Type"
        End Select
    End Function
    ''' <summary>
    ''' Select Case takes the first matching case, so the named members are checked before the 12 to
    ''' 254 range. A value in that range that matches no named member reads "Reserved for Future
    ''' Use". Values outside it with no named member give "Unknown Type".
    ''' </summary>
    Friend Function Get_Alarm_Type_String(ByVal ASS As ZW_Constants.ZW_CLASS_ALARM_TYPES) As String
        Select Case ASS
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_FIRST_V2 : Return "(First Supported Alarm)"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_ACCESS_CONTROL_V2 : Return "Access Control Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_BURGLAR_V2 : Return "Burglar Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_CLOCK_V2 : Return "Alarm Clock"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_CO_V2 : Return "Carbon Monoxide Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_CO2_V2 : Return "Carbon Dioxide Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_EMERGENCY_V2 : Return "Emergency Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_HEAT_V2 : Return "Heat Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_POWER_MANAGEMENT_V2 : Return "Power Management Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_SMOKE_V2 : Return "Smoke Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_SYSTEM_V2 : Return "System Alarm"
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_WATER_V2 : Return "Water Alarm"
            Case 12 To 254 : Return "Reserved for Future Use"
            Case Else : Return "Unknown Type"
        End Select
    End Function

    ''' <summary>
    ''' Builds the text for one alarm event from the alarm type, the event code and the optional
    ''' parameter bytes. Within each known type, event 254 reads "Unknown Event" and any code
    ''' without a case reads "Undefined Event". Events that carry a user or location read the
    ''' parameters only after checking that the array is present and long enough.
    ''' </summary>
    Friend Function Get_Alarm_Event_String(ByVal AT As ZW_Constants.ZW_CLASS_ALARM_TYPES, ByVal AEV As Byte, ByVal EVParms() As Byte) As String

        Select Case AT

            ' The first-alarm type has no event table, so the raw event number is shown.
            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_FIRST_V2 : Return "(First Alarm) Event=" & AEV.ToString

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_ACCESS_CONTROL_V2

                Select Case AEV
                    Case 1 : Return "Manual Lock"
                    Case 2 : Return "Manual Unlock"
                    Case 3 : Return "RF Lock"
                    Case 4 : Return "RF Unlock"
                    Case 5
                        ' The user number is the third parameter byte, so at least three bytes are
                        ' needed. For example, event 5 with parameters {0, 0, 7} gives "Keypad
                        ' Lock, User 7", and a two-byte array gives "User Indeterminate".
                        If EVParms Is Nothing = True Then Return "Keypad Lock, User Indeterminate"
                        If EVParms.Length < 3 Then Return "Keypad Lock, User Indeterminate"
                        Return "Keypad Lock, User " & EVParms(2).ToString
                    Case 6
                        If EVParms Is Nothing = True Then Return "Keypad Unlock, User Indeterminate"
                        If EVParms.Length < 3 Then Return "Keypad Unlock, User Indeterminate"
                        Return "Keypad Unlock, User " & EVParms(2).ToString
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_BURGLAR_V2

                Select Case AEV
                    Case 1
                        If EVParms Is Nothing = True Then Return "Intrusion Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Intrusion Detected, Location Indeterminate"
                        ' The whole parameter array goes to gZwave.Convert_ZWave_Name for the
                        ' location text. Only a Nothing or zero-length array falls back to
                        ' "Indeterminate". The paired even-numbered events have no parameters and
                        ' always read "Location Unknown".
                        Return "Intrusion Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 2 : Return "Intrusion Detected, Location Unknown"
                    Case 3 : Return "Tampering, Cover Removed Detected"
                    Case 4 : Return "Tampering, Invalid Code Detected"
                    Case 5
                        If EVParms Is Nothing = True Then Return "Glass Break Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Glass Break Detected, Location Indeterminate"
                        Return "Glass Break Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 6 : Return "Glass Break Detected, Location Unknown"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_CLOCK_V2

                Select Case AEV
                    Case 1 : Return "Wake Up"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_CO_V2

                Select Case AEV
                    Case 1
                        If EVParms Is Nothing = True Then Return "Carbon Monoxide Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Carbon Monoxide Detected, Location Indeterminate"
                        Return "Carbon Monoxide Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 2 : Return "Carbon Monoxide Detected, Location Unknown"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_CO2_V2

                Select Case AEV
                    Case 1
                        If EVParms Is Nothing = True Then Return "Carbon Dioxide Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Carbon Dioxide Detected, Location Indeterminate"
                        Return "Carbon Dioxide Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 2 : Return "Carbon Dioxide Detected, Location Unknown"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_EMERGENCY_V2

                Select Case AEV
                    Case 1 : Return "Contact Police"
                    Case 2 : Return "Contact Fire Service"
                    Case 3 : Return "Contact Medical Service"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_HEAT_V2

                Select Case AEV
                    Case 1
                        ' Events 1, 3 and 5 carry a location in their parameters, while 2, 4 and 6
                        ' are the same conditions with the location reported as unknown.
                        If EVParms Is Nothing = True Then Return "Overheat Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Overheat Detected, Location Indeterminate"
                        Return "Overheat Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 2 : Return "Overheat Detected, Location Unknown"
                    Case 3
                        If EVParms Is Nothing = True Then Return "Rapid Temperature Rise Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Rapid Temperature Rise Detected, Location Indeterminate"
                        Return "Rapid Temperature Rise Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 4 : Return "Rapid Temperature Rise Detected, Location Unknown"
                    Case 5
                        If EVParms Is Nothing = True Then Return "Underheat Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Underheat Detected, Location Indeterminate"
                        Return "Underheat Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 6 : Return "Underheat Detected, Location Unknown"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_POWER_MANAGEMENT_V2

                Select Case AEV
                    Case 1 : Return "Power Applied"
                    Case 2 : Return "AC Main Disconnected"
                    Case 3 : Return "AC Main Re-Connected"
                    Case 4 : Return "Surge Detected"
                    Case 5 : Return "Voltage Drop/Drift"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_SMOKE_V2

                Select Case AEV
                    Case 1
                        If EVParms Is Nothing = True Then Return "Smoke Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Smoke Detected, Location Indeterminate"
                        Return "Smoke Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 2 : Return "Smoke Detected, Location Unknown"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_SYSTEM_V2

                Select Case AEV
                    Case 1 : Return "System Hardware Failure"
                    Case 2 : Return "System Software Failure"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            Case ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_WATER_V2

                Select Case AEV
                    Case 1
                        If EVParms Is Nothing = True Then Return "Water Leak Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Water Leak Detected, Location Indeterminate"
                        Return "Water Leak Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 2 : Return "Water Leak Detected, Location Unknown"
                    Case 3
                        If EVParms Is Nothing = True Then Return "Water Level Drop Detected, Location Indeterminate"
                        If EVParms.Length < 1 Then Return "Water Level Drop Detected, Location Indeterminate"
                        Return "Water Level Drop Detected, Location " & gZwave.Convert_ZWave_Name(EVParms)
                    Case 4 : Return "Water Level Drop Detected, Location Unknown"
                    Case 254 : Return "Unknown Event"
                    Case Else : Return "Undefined Event"
                End Select

            ' This range is reached only by types that matched none of the named cases above, and
            ' the event number is included because there is no table for it.
            Case 12 To 254 : Return "Reserved for Future Use, Event=" & AEV.ToString

            Case Else : Return "Unknown Type"

        End Select

    End Function

#End Region

#Region "COMMAND_CLASS_METER"

    ''' <summary>
    ''' Unmatched types return "UNKNOWN" in capitals, unlike the "Unknown" returned by the scale
    ''' lookup below.
    ''' </summary>
    Friend Function Get_Meter_Type_String(ByVal MeterType As ZW_Constants.ZW_CLASS_METER_TYPE) As String
        Select Case MeterType
            Case ZW_Constants.ZW_CLASS_METER_TYPE.ELECTRIC_METER : Return "Electric"
            Case ZW_Constants.ZW_CLASS_METER_TYPE.GAS_METER : Return "Gas"
            Case ZW_Constants.ZW_CLASS_METER_TYPE.WATER_METER : Return "Water"

            Case Else : Return "UNKNOWN"
        End Select

    End Function

    ''' <summary>
    ''' With no type given, the electric scale names are used. Gas and water types try the three
    ''' volume scales first; a scale that matches none of them drops through to the electric table
    ''' below, whose names are returned for gas and water as well.
    ''' </summary>
    Friend Function Get_Meter_Scale_String(ByVal MeterScale As ZW_Constants.ZW_CLASS_METER_V2_SCALE, Optional ByVal MeterType As ZW_Constants.ZW_CLASS_METER_TYPE = ZW_Constants.ZW_CLASS_METER_TYPE.ELECTRIC) As String
        ' Gas and water meters give the scale numbers 0 to 2 their own units; scale 2 of gas is reserved.
        If MeterType = ZW_Constants.ZW_CLASS_METER_TYPE.GAS Or MeterType = ZW_Constants.ZW_CLASS_METER_TYPE.WATER Then
            Select Case MeterScale
                Case ZW_Constants.ZW_CLASS_METER_V2_SCALE.WATER_cuM : Return "Cubic Meters"
                Case ZW_Constants.ZW_CLASS_METER_V2_SCALE.WATER_cuF : Return "Cubic Feet"
                ' The same scale value reads "US Gallons" for water but "Unknown" for gas.
                Case ZW_Constants.ZW_CLASS_METER_V2_SCALE.WATER_USGal : Return If(MeterType = ZW_Constants.ZW_CLASS_METER_TYPE.WATER, "US Gallons", "Unknown")
            End Select
        End If
        ' Any scale without a case here, including a gas or water scale that matched nothing
        ' above, returns "Unknown".
        Select Case MeterScale
            Case ZW_Constants.ZW_CLASS_METER_V2_SCALE.kVAh : Return "kVA Hours"
            Case ZW_Constants.ZW_CLASS_METER_V2_SCALE.kWh : Return "kW Hours"
            Case ZW_Constants.ZW_CLASS_METER_V2_SCALE.PULSE_COUNT : Return "Pulses"
            Case ZW_Constants.ZW_CLASS_METER_V2_SCALE.Watt : Return "Watts"

            Case Else : Return "Unknown"
        End Select

    End Function

#End Region

End Module
