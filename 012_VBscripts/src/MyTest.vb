' Looks up the status text that device 1121's value/status pairs give for its current value and
' shows it in a modal message box.
Imports System.Web
Imports HomeSeerAPI
Public Class MyTest
	Public Sub Main(ByVal Parms As Object)

		Dim parts(10) As String
		parts(0) = ""
		If Parms.ToString.Contains("|") Then
			parts = Parms.ToString.Split(Convert.ToChar("|"))
		Else
			parts(0) = Parms.ToString
		End If

		Dim StatusText As String = hs.DeviceVSP_GetStatus(1121, hs.DeviceValue(1121), ePairStatusControl.Status)
		MsgBox(StatusText, MsgBoxStyle.OkOnly)

	End Sub
End Class
