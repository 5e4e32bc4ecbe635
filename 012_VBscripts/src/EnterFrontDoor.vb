' Logs that it ran, then activates the "Dining Room Ceiling" device through its control labelled
' "Activate", but only when the named Elk area device has value 1 and the front door zone device
' has value 3.
Imports System.Web
Imports HomeSeerAPI
Public Class EnterFrontDoor
	Public Sub Main(ByVal Parms As Object)

		Dim parts(10) As String
		parts(0) = ""
		If Parms.ToString.Contains("|") Then
			parts = Parms.ToString.Split(Convert.ToChar("|"))
		Else
			parts(0) = Parms.ToString
		End If

		hs.WriteLog("EnterFrontDoor", "ScriptRunning")

		If hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Area UltraM1G3 Plugin Area 01 [Lantavans]")) = 1.0 Then
			If hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Zone UltraM1G3 Plugin Zone 017 [Front Door]")) = 3 Then
				hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Dining Room Ceiling"), True, "Activate", False, False))
			End If
		End If



	End Sub
End Class
