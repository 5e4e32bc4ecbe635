' Collects thermostat capability data from the host's plugins, looks it up by Z-Wave node ID, and
' reverses byte arrays. Cooper_Remote_GetThermObjects_For_Sending rebuilds the shared
' Replication_Thermostats list from scratch. It adds a thermostat only when its node ID and its
' mode, fan mode and setpoint lists were all read. Cooper_Remote_GetThermObjects_Capabilities only
' reads that list, so it returns Nothing for every node until a scan has filled it.
#Region "Imports"
Imports System.Math
#End Region

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Constants"

#End Region

#Region "Subs"

#Region "Cooper Thermostat Additions"

    ''' <summary>
    ''' Each plugin is a late-bound Object, so every property or method call on it is wrapped in its
    ''' own Try; one failing plugin or thermostat never stops the scan of the rest.
    ''' </summary>
    Friend Sub Cooper_Remote_GetThermObjects_For_Sending()

        'Scan for thermostats and copy their capabilities

        Dim gfplugin As Object
        Dim ThermFlags As Integer
        Dim thermAddress As String
        Dim NThermostats As Integer

        ' The list is cleared on every call, so repeated scans do not pile up duplicates, and a
        ' failed scan leaves it empty rather than stale.
        If (Replication_Thermostats Is Nothing) Then Replication_Thermostats = New System.Collections.Generic.List(Of Cooper_Therm_Obj)
        Replication_Thermostats.Clear()

        Try

            Dim pcoll As HSCollections.HSCollection = Nothing
            Try
                ' A failure to get the plugin collection counts the same as having no plugins, and
                ' the method exits with the list empty.
                pcoll = gHSPI.GetPlugins()
            Catch ex2 As Exception
                pcoll = Nothing
            End Try

            If pcoll Is Nothing Then Exit Sub

            thermAddress = ""

            gfplugin = Nothing
            For i As Integer = 0 To pcoll.Count - 1
                gfplugin = pcoll.GetByIndex(i)
                If Not gfplugin Is Nothing Then
                    Try
                        ' A plugin whose Capabilities call throws gets flags 0, which fails the
                        ' bit test below, so it is skipped.
                        ThermFlags = gfplugin.Capabilities
                    Catch exInt As Exception
                        ThermFlags = 0
                    End Try

                    ' Bit 16 of the flags decides inclusion: flags 24 (16+8) give 24 And 16 = 16
                    ' and the plugin is scanned; flags 8 give 0 and it is skipped.
                    If (ThermFlags And 16) = 16 Then

                        Try
                            NThermostats = gfplugin.NThermostats
                        Catch exInt As Exception
                            NThermostats = 0
                        End Try
                        ' A plugin reporting zero thermostats, or whose count call throws, jumps
                        ' straight to the next plugin.
                        If NThermostats = 0 Then GoTo GetNextThermostatPlugin

                        'New Plugin Found, get its name
                        Dim ThermObj As Cooper_Therm_Obj = Nothing
                        Dim Thermostat_Failed As Boolean = False
                        Dim PluginName As String = ""
                        Try
                            ' The name is used only to label the debug messages below.
                            PluginName = gfplugin.Name
                        Catch ex2 As Exception
                            PluginName = "Unknown"
                        End Try
                        ' Thermostats are indexed from 1 through NThermostats inclusive. A fresh
                        ' object is made for each index, so a skipped thermostat leaves nothing
                        ' half-filled in the list.
                        For ThermIdx As Integer = 1 To NThermostats

                            ThermObj = New Cooper_Therm_Obj
                            ThermObj.ThermID = ThermIdx

                            Thermostat_Failed = False
                            Try
                                thermAddress = gfplugin.ThermAddress(ThermIdx)
                            Catch ex2 As Exception
                                thermAddress = ""
                                ' Thermostat_Failed is set True only when a call fails, and True
                                ' means this thermostat is skipped.
                                Thermostat_Failed = True
                            End Try

                            If Thermostat_Failed Then
                                ' Debug
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Thermostat: " & PluginName & ", Number: " & ThermIdx.ToString & " Failed ThermAddress")
                                End If
                                GoTo NextLoop
                            End If

                            ' An empty address is skipped without a debug message, unlike the
                            ' other skip cases.
                            If String.IsNullOrEmpty(thermAddress) Then
                                GoTo NextLoop
                            End If
                            ' The address must be numeric once trimmed: " 12 " passes, while "A5"
                            ' is logged and skipped.
                            If Not IsNumeric(thermAddress.Trim) Then
                                ' Debug
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Thermostat: " & PluginName & ", Number: " & ThermIdx.ToString & " Failed (2) ThermAddress")
                                End If
                                GoTo NextLoop
                            End If
                            ' Val parses the trimmed text, so "12" gives node 12.
                            ThermObj.ZWNodeID = Val(thermAddress.Trim)

                            ' Check for valid nodeID
                            If InvalidNode(ThermObj.ZWNodeID) Then
                                ' Debug
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Thermostat: " & PluginName & ", Number: " & ThermIdx.ToString & " Failed (3) ThermAddress")
                                End If
                                GoTo NextLoop
                            End If


                            'New Plugin (Thermostat Plugin), get the modes
                            Thermostat_Failed = False
                            Try
                                ' Any of the three capability calls failing skips the whole
                                ' thermostat, so only fully described thermostats reach the list.
                                ThermObj.Modes = gfplugin.SupportedModes(ThermIdx)
                            Catch ex As Exception
                                Thermostat_Failed = True
                                ThermObj.Modes = Nothing
                            End Try

                            If Thermostat_Failed Then
                                ' Debug
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Thermostat: " & PluginName & ", Number: " & ThermIdx.ToString & " Failed SupportedModes")
                                End If
                                GoTo NextLoop
                            End If

                            'Get the fan modes
                            Try
                                ThermObj.FanModes = gfplugin.SupportedFanModes(ThermIdx)
                            Catch ex As Exception
                                Thermostat_Failed = True
                                ThermObj.FanModes = Nothing
                            End Try
                            If Thermostat_Failed Then
                                ' Debug
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Thermostat: " & PluginName & ", Number: " & ThermIdx.ToString & " Failed SupportedFanModes")
                                End If
                                GoTo NextLoop
                            End If

                            Try
                                ThermObj.Setpoints = gfplugin.SupportedSetpoints(ThermIdx)
                            Catch ex As Exception
                                Thermostat_Failed = True
                                ThermObj.Setpoints = Nothing
                            End Try
                            If Thermostat_Failed Then
                                ' Debug
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                                    fDEBUG_ZW("Thermostat: " & PluginName & ", Number: " & ThermIdx.ToString & " Failed SupportedSetpoints")
                                End If
                                GoTo NextLoop
                            End If

                            ' Reached only after the address and all three capability reads
                            ' succeeded.
                            Replication_Thermostats.Add(ThermObj)

NextLoop:
                        Next
                    End If
                End If
GetNextThermostatPlugin:
            Next

        Catch ex As Exception
            ' An exception outside the inner Try blocks ends the scan. Thermostats already added
            ' stay in the list.
            WriteMon("Error", "Exception in Cooper GetThermObjects: " & ex.Message, "")
        End Try


    End Sub

    ''' <summary>
    ''' Returns the three capability arrays for the first scanned thermostat whose node ID equals
    ''' NodeID. All three outputs are set to Nothing when the list is missing, empty or has no
    ''' match.
    ''' </summary>
    Friend Sub Cooper_Remote_GetThermObjects_Capabilities(ByVal NodeID As Integer, ByRef ModeCaps() As Byte, ByRef FanModeCaps() As Byte, ByRef SetpointCaps() As Byte)

        Dim Therm_Obj_Error As Boolean = False

        If Replication_Thermostats Is Nothing Then
            Therm_Obj_Error = True
        ElseIf Replication_Thermostats.Count < 1 Then
            Therm_Obj_Error = True
        End If
        ' Every output ByRef is assigned on every path, so callers never see values left over from
        ' before the call.
        If Therm_Obj_Error Then
            ModeCaps = Nothing
            FanModeCaps = Nothing
            SetpointCaps = Nothing
            Exit Sub
        End If

        Dim ThermObj As Cooper_Therm_Obj = Nothing
        ' The first match wins: if two plugins report the same node ID, the thermostat scanned
        ' earlier is returned.
        For Each ThermObj In Replication_Thermostats
            If ThermObj Is Nothing Then Continue For
            If ThermObj.ZWNodeID = NodeID Then
                ' These are the same array references stored in the list, so a caller that changes
                ' them changes the stored capabilities too.
                ModeCaps = ThermObj.Modes
                FanModeCaps = ThermObj.FanModes
                SetpointCaps = ThermObj.Setpoints
                Exit Sub
            End If
        Next

        ModeCaps = Nothing
        FanModeCaps = Nothing
        SetpointCaps = Nothing

    End Sub


    ''' <summary>
    ''' Returns a new array with the bytes in reverse order and leaves the input unchanged. Nothing
    ''' and empty input both give Nothing, not an empty array.
    ''' </summary>
    Friend Function Flip(ByVal bteIn() As Byte) As Byte()

        Dim temp() As Byte
        Dim Idx As Integer

        If bteIn Is Nothing Then Return Nothing
        If bteIn.Length < 1 Then Return Nothing
        Dim lastByte As Integer = bteIn.Length - 1
        ReDim temp(lastByte)
        For Idx = 0 To lastByte
            ' Each byte goes to the mirrored index. For {1,2,3}, lastByte is 2: Idx 0 puts 1 at
            ' temp(2), Idx 1 puts 2 at temp(1), and Idx 2 puts 3 at temp(0), giving {3,2,1}.
            temp(lastByte - Idx) = bteIn(Idx)
        Next
        Return temp

    End Function



#End Region

#End Region

End Class
