' Periodic pass that switches off bathroom fans, heaters and one switch once they have stayed on
' too long, then regulates the master bath floor heat. Main reads each device by name and, when
' its value is above zero, compares DeviceTimeByName with a limit before calling ControlDevice.
' ControlDevice resolves the name to a reference and runs the named control. Floor heat follows a
' room sensor with a gap between 69 and 70. When the sensor reports failure, it follows the
' outdoor temperature instead, and it is left alone while the floor link has changed within the
' last 240.
Imports System
Imports System.Data.Common
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports System.Web.Security.AntiXss

Class EjtLongLoop
    Sub Main(ByVal Parms As Object)

        '
        If hs.DeviceValueByName("Master Bath Fan") > 0 Then
            ' Only a device whose value is above zero is tested. Once DeviceTimeByName passes 15,
            ' "Off" is sent through ControlDevice, which logs and gives up if the name or the
            ' action is not found.
            If hs.DeviceTimeByName("Master Bath Fan") > 15 Then ControlDevice("Master Bath Fan", "Off")
        End If
        '
        If hs.DeviceValueByName("J and J Bath Ceiling Fan") > 0 Then
            If hs.DeviceTimeByName("J and J Bath Ceiling Fan") > 15 Then ControlDevice("J and J Bath Ceiling Fan", "Off")
        End If
        If hs.DeviceValueByName("J and J Bath Ceiling Heat") > 0 Then
            If hs.DeviceTimeByName("J and J Bath Ceiling Heat") > 15 Then ControlDevice("J and J Bath Ceiling Heat", "Off")
        End If

        If hs.DeviceValueByName("Bsmt Bath Ceiling Fan") > 0 Then
            If hs.DeviceTimeByName("Bsmt Bath Ceiling Fan") > 15 Then ControlDevice("Bsmt Bath Ceiling Fan", "Off")
        End If
        If hs.DeviceValueByName("Bsmt Bath Ceiling Heat") > 0 Then
            If hs.DeviceTimeByName("Bsmt Bath Ceiling Heat") > 15 Then ControlDevice("Bsmt Bath Ceiling Heat", "Off")
        End If

        If hs.DeviceValueByName("Guest Bathroom Fan") > 0 Then
            If hs.DeviceTimeByName("Guest Bathroom Fan") > 15 Then ControlDevice("Guest Bathroom Fan", "Off")
        End If

        If hs.DeviceValueByName("Bsmt Bedroom Bath Center SW") > 0 Then
            ' This switch gets a limit of 20 instead of 15.
            If hs.DeviceTimeByName("Bsmt Bedroom Bath Center SW") > 20 Then ControlDevice("Bsmt Bedroom Bath Center SW", "Off")
        End If

        '
        Dim CurrentTemp As Double
        ' Outdoor temperature, used below only when the bath sensor reports a failure.
        CurrentTemp = hs.DeviceValueEx(hs.GetDeviceRefByName("weather Current weatherXML Saint Louis Temperature"))
        ' return value is in F deg
        Dim CurrentBathTemp As Double
        Dim status As String
        '
        ' *************************************************
        '        Bathroom Floor Heat
        ' *************************************************
        '
        If hs.DeviceTimeByName("Master Bath Floor Link") > 240 Then ' if last turned on manually, that overrides automation.

            ' this is the automatic control .................
            status = hs.CAPIGetStatus(hs.GetDeviceRefByName("JowiHue JowiHue MasterBathTemp")).Status
            ' The ToUpper makes the match case-insensitive. On failure the floor heat is driven by
            ' outdoor temperature: below 40 it is set on, and at 40 or above it is set off.
            If status.ToUpper.Contains("FAILURE") Then
                hs.WriteLogEx("LongLoop", "Master Bath Temperature Communications Failure", "#FF0000")
                hs.WriteLog("LongLoop", "RC: " & status)
                If CurrentTemp < 40 Then
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "On", False, False))
                Else
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "Off", False, False))
                End If
            Else
                CurrentBathTemp = hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue MasterBathTemp"))
                ' Gap between the two limits: below 69 the floor turns on only if the house is
                ' occupied, above 70 it turns off, and from 69 to 70 inclusive nothing is sent.
                ' For example, 69.5 keeps the current state, and 68 with nobody home leaves it as
                ' it was.
                If CurrentBathTemp < 69 Then
                    If hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual HouseOccupied")) = 1 Then
                        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "On", False, False))
                        hs.WriteLog("LongLoop", "Bath Floor Heat Turned ON")
                    End If
                End If
                If CurrentBathTemp > 70 Then
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "Off", False, False))
                End If
            End If
        Else
            ' The floor link changed within the last 240, so automation is skipped and this line
            ' is logged on every pass.
            hs.WriteLog("LongLoop", "Bath Floor Heat Overridden by Button")
        End If

    End Sub

    ''' <summary>
    ''' Looks up the reference for DeviceName and stops with a log entry if it is negative. It then
    ''' fetches the control whose label matches DeviceAction and logs and stops if none exists. The
    ''' response from CAPIControlHandler is not examined.
    ''' </summary>
    Private Sub ControlDevice(DeviceName As String, DeviceAction As String)
        Dim ctrl As HomeSeerAPI.CAPI.CAPIControl
        Dim ctrlResp As HomeSeerAPI.CAPI.CAPIControlResponse
        '
        Dim DevRef As Integer
        DevRef = hs.GetDeviceRefByName(DeviceName)
        If DevRef < 0 Then
            hs.WriteLog("ControlDevice", "Error, Could Not Get Device Reference for: " & DeviceName)
            Exit Sub
        End If
        ctrl = hs.CAPIGetSingleControl(DevRef, True, DeviceAction, False, False)
        If IsNothing(ctrl) Then
            hs.WriteLog("ControlDevice", "Error, Could Not Find Action: " & DeviceAction & "     for Device: " & DeviceName)
            Exit Sub
        End If
        ctrlResp = hs.CAPIControlHandler(ctrl)
    End Sub

End Class
