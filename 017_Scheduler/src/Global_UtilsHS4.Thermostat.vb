' Renders thermostat details as HTML fragments or short text from a device reference given as a
' string. Each function parses the reference, looks up the device and, for mode and fan, finds the
' matching thermostat child feature through HST_Server.GetThermChildDevice. It then returns either
' an image tag for that child's current status, control markup from BuildControls, or a setpoint
' or temperature string. Any exception is swallowed. The image and control helpers then return an
' empty string, and the value helpers return "?".
#Region "Imports"
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Scheduler.Classes
#End Region

Partial Module Global_UtilsHS4

    Partial Public NotInheritable Class functions

#Region "Thermostat Extensions"
        ''' <summary>
        ''' Status lookups pass the subtype in the fourth argument of GetThermChildDevice, with -1
        ''' in the third. A reference that is not an integer, or a missing child, yields an empty
        ''' string.
        ''' </summary>
        Public Shared Function therm_mode_status_image(ByVal ref As String) As String
            Try
                Dim therm_dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                Dim cDev As DeviceClass = HST_Server.GetThermChildDevice(therm_dev, EFeatureType.ThermostatStatus, -1, EThermostatStatusFeatureSubType.ModeStatus)
                If cDev Is Nothing Then Return ""
                Dim file As String = CAPICode.CAPIGetStatus(cDev.HSRef).ImageFile
                ' An empty ImageFile is replaced by a transparent placeholder, so the returned tag
                ' still occupies a 24x24 area.
                If file = "" Then file = "/images/HomeSeer/status/transparent.png"
                Return "<img src='" & file & "' width='24' height='24'>"
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Works the same way as therm_mode_status_image, but selects the fan mode status child
        ''' instead of the mode status child.
        ''' </summary>
        Public Shared Function therm_fan_status_image(ByVal ref As String) As String
            Try
                Dim therm_dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                Dim cDev As DeviceClass = HST_Server.GetThermChildDevice(therm_dev, EFeatureType.ThermostatStatus, -1, EThermostatStatusFeatureSubType.FanModeStatus)
                If cDev Is Nothing Then Return ""
                Dim file As String = CAPICode.CAPIGetStatus(cDev.HSRef).ImageFile
                If file = "" Then file = "/images/HomeSeer/status/transparent.png"
                Return "<img src='" & file & "' width='24' height='24'>"
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' The temperature text comes straight from HST_Server without any trimming. Any failure
        ''' produces "?".
        ''' </summary>
        Public Shared Function therm_current_temp(ByVal ref As String) As String
            Try
                Return HST_Server.GetTempString(GetDeviceByRef(CInt(ref)))
            Catch ex As Exception
            End Try
            Return "?"
        End Function

        Public Shared Function therm_current_heat_set(ByVal ref As String) As String
            Try
                Dim s As String = HST_Server.GetHeatSetString(GetDeviceByRef(CInt(ref)))
                ' Trims the text and keeps only the part before the first space, so "72 F" becomes
                ' "72". After Trim, IndexOf returns either -1 or a positive index, so text with no
                ' space is returned whole.
                s = s.Trim
                Dim x As Integer = s.IndexOf(" ")
                If x > 0 Then s = s.Substring(0, x)
                Return s
            Catch ex As Exception
            End Try
            Return "?"
        End Function

        ''' <summary>
        ''' Uses the same trim-and-cut logic as therm_current_heat_set, applied to the cool setpoint
        ''' string.
        ''' </summary>
        Public Shared Function therm_current_cool_set(ByVal ref As String) As String
            Try
                Dim s As String = HST_Server.GetCoolSetString(GetDeviceByRef(CInt(ref)))
                s = s.Trim
                Dim x As Integer = s.IndexOf(" ")
                If x > 0 Then s = s.Substring(0, x)
                Return s
            Catch ex As Exception
            End Try
            Return "?"
        End Function

        Public Shared Function therm_current_autochangeover_set(ByVal ref As String) As String
            Try
                Dim s As Double = HST_Server.GetHeatAutoChangeOverSet(GetDeviceByRef(CInt(ref)))
                ' Double.ToString formats the value with the current culture, so the decimal
                ' separator can vary.
                Return s.ToString
            Catch ex As Exception
            End Try
            Return "?"
        End Function

        ''' <summary>
        ''' Control lookups put the subtype in the third argument and -1 in the fourth, the reverse
        ''' of the status lookups.
        ''' </summary>
        Public Shared Function therm_mode_controls(ByVal ref As String) As String
            Try
                Dim therm_dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                Dim cDev As DeviceClass = HST_Server.GetThermChildDevice(therm_dev, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.ModeSet, -1)
                If cDev Is Nothing Then Return ""
                Return BuildControls(cDev.HSRef.ToString, 1, True, True)
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Function therm_fan_controls(ByVal ref As String) As String
            Try
                Dim therm_dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                Dim cDev As DeviceClass = HST_Server.GetThermChildDevice(therm_dev, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.FanModeSet, -1)
                If cDev Is Nothing Then Return ""
                ' The only difference from therm_mode_controls is the last BuildControls flag,
                ' passed as False.
                Return BuildControls(cDev.HSRef.ToString, 1, True, False)
            Catch ex As Exception
            End Try
            Return ""
        End Function
#End Region

        ''' <summary>
        ''' Passes the reference straight to BuildControls, with no device lookup or child search.
        ''' </summary>
        Public Shared Function BuildChildControls(ByVal ref As String) As String
            Try
                Return BuildControls(ref, 0, False, True)
            Catch ex As Exception
            End Try
            Return ""
        End Function

    End Class

End Module
