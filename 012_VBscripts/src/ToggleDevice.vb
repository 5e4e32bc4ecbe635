Imports System.Web
Imports HomeSeerAPI
''' <summary>
''' Decides on or off by comparing the device's status text with the label of its Off control.
''' </summary>
Friend Class ToggleDevice

	''' <summary>
	''' Toggles a device between its On and Off controls
	''' </summary>
	''' <param name="Parms">The device name</param>
	Public Sub Main(ByVal Parms As String)

		Dim DeviceName As String = Parms.ToString
		Dim CtrlOff As CAPI.CAPIControl = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(DeviceName), ePairControlUse._Off)

		' A device without an Off control is only logged, and nothing is switched.
		If IsNothing(CtrlOff) Then
			hs.WriteLog("ToggleDevice", "ControlUse not define for device: " & DeviceName)
		Else
			Dim CtrlOn As CAPI.CAPIControl
			Dim OffLabel As String = CtrlOff.Label
			Dim DeviceStatus As String = hs.CAPIGetStatus(hs.GetDeviceRefByName(DeviceName)).Status
			Dim ccResponse As CAPI.CAPIControlResponse

			' The comparison ignores case and outer spaces. Any status other than the Off label,
			' such as a dim level, turns the device off.
			If OffLabel.ToUpper.Trim = DeviceStatus.ToUpper.Trim Then
				' The device is off, so turn it on
				CtrlOn = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(DeviceName), ePairControlUse._On)
				ccResponse = hs.CAPIControlHandler(CtrlOn)
				' A failed control is logged only and not retried.
				If ccResponse <> CAPI.CAPIControlResponse.All_Success Then
					hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResponse.ToString)
				End If
			Else
				' The device is not off, so turn it off
				ccResponse = hs.CAPIControlHandler(CtrlOff)
				If ccResponse <> CAPI.CAPIControlResponse.All_Success Then
					hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResponse.ToString)
				End If
			End If
		End If

	End Sub
End Class
