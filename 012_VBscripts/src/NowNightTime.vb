' Nightfall routine that activates the NightTime link, then sets lights according to four flags
' read once at the start from virtual devices: Christmas, Halloween, occupancy and guests. An
' empty house gets only the kitchen puck lights, while an occupied one gets the indoor Christmas
' link when that flag is set. The lower deck security lights are always activated, and outdoor
' holiday settings are applied last. ControlDevice resolves a name, finds the matching control and
' runs it, logging when either lookup fails.
Imports System
Imports System.Data.Common
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports System.Web.Security.AntiXss

Class NowNightTime


    Sub Main(Optional Parms As String = "")

        'MainBrain/NowNightTime.vb

        Dim ctrlResp As HomeSeerAPI.CAPI.CAPIControlResponse
        Dim XmasEnable As Boolean
        XmasEnable = hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual IsXmas")) > 0
        Dim HalloweenEnable As Boolean = hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual IsHalloween")) > 0
        Dim PersonAtHome As Boolean = hs.DeviceValueByName("Virtual Virtual HouseOccupied") > 0
        ' Guests are read with IsOnByName rather than by comparing the value with zero as the
        ' other flags are.
        Dim GuestsStaying As Boolean = hs.IsOnByName("Virtual Virtual Guests")
        ControlDevice("NightTime Link", "Activate")
        '
        ' If we leave earlier, the front hallway is awfully dark, so leave one light on for the night time, but the rest off.
        If Not PersonAtHome Then
            ControlDevice("Kitchen Counter Puck Lights", "ON")
        Else
            If XmasEnable Then
                ControlDevice("AllInddorXmasLightsLink", "Activate")
            End If
        End If
        '
        If (GuestsStaying) Then
            ControlDevice("J and J Bath Night Light", "On")
        End If
        ' Finally enable the Security Lights on the south side of the deck
        ctrlResp = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Outside Lower Deck Link"), True, "Activate", False, False))
        '
        ' Outside Lights and decorations, always dark now.
        If XmasEnable Then
            ControlDevice("AllOutdoorXmasLightsLink", "Activate")
            ' The front porch off is sent two seconds after the outdoor Christmas link is
            ' activated.
            hs.WaitSecs(2)
            ControlDevice("Outside Front Porch", "OFF")
        End If

        ' With both holiday flags set, "OFF" reaches the front porch twice and the Halloween porch
        ' is then turned on.
        If HalloweenEnable Then
            ControlDevice("Outside Front Porch", "OFF")
            ControlDevice("Halloween Front Porch", "ON")
        End If

    End Sub

    ''' <summary>
    ''' A negative reference or a missing control for DeviceAction is logged and ends the call
    ''' without sending anything.
    ''' </summary>
    Private Sub ControlDevice(DeviceName As String, DeviceAction As String)
        Dim ctrl As HomeSeerAPI.CAPI.CAPIControl
        '
        Dim DevRef As Integer
        DevRef = hs.GetDeviceRefByName(DeviceName)
        If DevRef < 0 Then
            hs.WriteLog("ControlDevice", "Error, Could Not Get Device Reference for:  " & DeviceName)
            Exit Sub
        End If
        ctrl = hs.CAPIGetSingleControl(DevRef, True, DeviceAction, False, False)
        If IsNothing(ctrl) Then
            hs.WriteLog("ControlDevice", "Error, Could Not Find Action: " & DeviceAction & "     for Device: " & DeviceName)
            Exit Sub
        End If
        Dim ctrlResp As HomeSeerAPI.CAPI.CAPIControlResponse
        ctrlResp = hs.CAPIControlHandler(ctrl)
    End Sub

End Class
