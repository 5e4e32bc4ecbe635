' Opens or closes groups of named vent devices (bedroom, main, sewing) by sending each one a
' percentage control value: 99 to open, 1 to close. Each vent command is followed by a one-second
' pause, so a group runs one vent at a time and takes about one second per vent. AllClose chains
' the three close groups. FlashDevice and ToggleDevice flip a device by comparing its Off
' control's label with its current status text.
Option Strict On
Option Explicit On
Imports System
Imports HomeSeerAPI
Public Class BsmtVents


    ''' <summary>
    ''' Only BedroomOpen is exercised here, with an empty argument; the group subs accept Parms but
    ''' do not read it.
    ''' </summary>
    Sub Main(ByVal Parms As Object)
        ' leaving sub main for testing here.
        ' in-line code puts these functions on the mobile/event trigger pulldown list
        ' if you add a function you must reload this script in order to see it in the pull down


        Call BedroomOpen("")


    End Sub
    ''' <summary>
    ''' The three bedroom vents open in this order, taking about three seconds because of the pause
    ''' in OpenVent.
    ''' </summary>
    Sub BedroomOpen(ByVal Parms As Object)
        OpenVent("JowiHue JowiHue Vent Bdrm WEST (On/Off/Dim)")
        OpenVent("JowiHue JowiHue Vent Bdrm EAST (On/Off/Dim)")
        OpenVent("JowiHue JowiHue Vent Bdrm BATH (On/Off/Dim)")
    End Sub
    Sub BedroomClose(ByVal Parms As Object)
        ' close bsmnt bedroom vents
        CloseVent("JowiHue JowiHue Vent Bdrm WEST (On/Off/Dim)")
        CloseVent("JowiHue JowiHue Vent Bdrm EAST (On/Off/Dim)")
        CloseVent("JowiHue JowiHue Vent Bdrm BATH (On/Off/Dim)")
    End Sub
    ''' <summary>
    ''' The five main vents open one after another, so this takes about five seconds.
    ''' </summary>
    Sub MainOpen(ByVal Parms As Object)
        OpenVent("JowiHue JowiHue Vent Main NWEST (On/Off/Dim)")
        OpenVent("JowiHue JowiHue Vent Main NCNTR (On/Off/Dim)")
        OpenVent("JowiHue JowiHue Vent Main NEAST (On/Off/Dim)")
        OpenVent("JowiHue JowiHue Vent Main SWEST (On/Off/Dim)")
        OpenVent("JowiHue JowiHue Vent Main SEAST (On/Off/Dim)")
    End Sub
    Sub MainClose(ByVal Parms As Object)
        CloseVent("JowiHue JowiHue Vent Main NWEST (On/Off/Dim)")
        CloseVent("JowiHue JowiHue Vent Main NCNTR (On/Off/Dim)")
        CloseVent("JowiHue JowiHue Vent Main NEAST (On/Off/Dim)")
        CloseVent("JowiHue JowiHue Vent Main SWEST (On/Off/Dim)")
        CloseVent("JowiHue JowiHue Vent Main SEAST (On/Off/Dim)")
    End Sub
    Sub SewingOpen(ByVal Parms As Object)
        OpenVent("JowiHue JowiHue Vent Sewing EAST (On/Off/Dim)")
        OpenVent("JowiHue JowiHue Vent Sewing WEST (On/Off/Dim)")
    End Sub
    Sub SewingClose(ByVal Parms As Object)
        CloseVent("JowiHue JowiHue Vent Sewing EAST (On/Off/Dim)")
        CloseVent("JowiHue JowiHue Vent Sewing WEST (On/Off/Dim)")
    End Sub
    ''' <summary>
    ''' Closes bedroom, then main, then sewing vents: ten devices, so roughly ten seconds of pauses
    ''' in total.
    ''' </summary>
    Sub AllClose(ByVal Parms As Object)
        BedroomClose("")
        MainClose("")
        SewingClose("")
    End Sub
    Private Sub OpenVent(ByVal VentName As String)
        Dim ccValue As CAPI.CAPIControl
        Dim ccResp As CAPI.CAPIControlResponse

        ' The device's "(value)%" control is fetched by name, its ControlValue is overwritten with
        ' 99, and the modified control is submitted.
        ccValue = hs.CAPIGetSingleControl(hs.GetDeviceRefByName(VentName), True, "(value)%", False, False)
        ccValue.ControlValue = 99
        ccResp = hs.CAPIControlHandler(ccValue)
        ' The one-second pause paces consecutive vent commands within a group.
        hs.WaitSecs(1)
    End Sub
    Private Sub CloseVent(ByVal VentName As String)
        Dim ccValue As CAPI.CAPIControl
        Dim ccResp As CAPI.CAPIControlResponse

        ccValue = hs.CAPIGetSingleControl(hs.GetDeviceRefByName(VentName), True, "(value)%", False, False)
        ' Closing sends the value 1 through the same percentage control that OpenVent uses.
        ccValue.ControlValue = 1
        ccResp = hs.CAPIControlHandler(ccValue)
        hs.WaitSecs(1)
    End Sub
    ''' <summary>
    ''' The device is toggled, held for two seconds, then toggled again, so it ends in its starting
    ''' state when both toggles succeed.
    ''' </summary>
    Private Sub FlashDevice(ByVal theDevice As String)
        Call ToggleDevice(theDevice)
        hs.WaitSecs(2)
        Call ToggleDevice(theDevice)
    End Sub
    Private Sub ToggleDevice(ByVal theDevice As String)
        ' If the device has no control marked for Off use, the problem is logged and nothing is
        ' sent.
        Dim ccToggle = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(theDevice), ePairControlUse._Off)
        If IsNothing(ccToggle) Then
            hs.WriteLog("ToggleDevice", "ControlUse not defined for device: " & theDevice)
            Exit Sub
        End If

        Dim ccLabel As String = ccToggle.Label
        Dim devStatus As String = hs.CAPIGetStatus(hs.GetDeviceRefByName(theDevice)).Status
        Dim ccResp As CAPI.CAPIControlResponse
        Dim ccValue As CAPI.CAPIControl

        ' A match means the device currently shows its Off state, so the On control is sent;
        ' otherwise the Off control is sent. For example, label "Off" and status " off " match
        ' after trimming and upper-casing.
        If ccLabel.ToUpper.Trim = devStatus.ToUpper.Trim Then
            ccValue = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(theDevice), ePairControlUse._On)
            ccResp = hs.CAPIControlHandler(ccValue)
            If ccResp <> CAPI.CAPIControlResponse.All_Success Then
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResp.ToString)
            End If
        Else
            ccResp = hs.CAPIControlHandler(ccToggle)
            If ccResp <> CAPI.CAPIControlResponse.All_Success Then
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResp.ToString)
            End If
        End If
    End Sub

End Class
