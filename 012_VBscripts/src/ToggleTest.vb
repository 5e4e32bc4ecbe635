' Toggles the device whose reference is the first pipe-separated parameter, treating value 0 as
' off and 100 as on.
Imports System.Web
Imports HomeSeerAPI
Public Class ToggleTest
	Public Sub Main(ByVal Parms As Object)
		Dim parts(10) As String
		parts(0) = ""
		If Parms.ToString.Contains("|") Then
			parts = Parms.ToString.Split(Convert.ToChar("|"))
		Else
			parts(0) = Parms.ToString
		End If
		' Implicit string-to-Integer conversion, so a non-numeric first part fails here before any
		' device is touched.
		Dim recdParm As Integer = parts(0)

		ToggleDevice(recdParm, 0.0, 100.0)
	End Sub

	Friend Sub ToggleDevice(DevRef As Integer, OffValue As Double, OnValue As Double)

		Dim DeviceValue As Double
		DeviceValue = hs.CAPIGetStatus(DevRef).Value

		' Only an exact match of OffValue sends the On control; any other value, such as 50, sends
		' the Off control.
		If DeviceValue = OffValue Then
			hs.CAPIControlHandler(hs.CAPIGetSingleControlByUse(DevRef, ePairControlUse._On))
		Else
			If DeviceValue = OnValue Then
				hs.CAPIControlHandler(hs.CAPIGetSingleControlByUse(DevRef, ePairControlUse._Off))

			Else
				' the value is neither the off nor the on value
				' therefore turn the device off
				hs.CAPIControlHandler(hs.CAPIGetSingleControlByUse(DevRef, ePairControlUse._Off))
			End If


		End If

	End Sub

End Class
