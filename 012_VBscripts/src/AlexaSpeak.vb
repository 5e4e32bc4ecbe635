Imports System.Web
Imports HomeSeerAPI

Public Class AlexaSpeak

	''' <summary>
	''' First Parameter is the Alexa Speaker Name (Kitchen OR Office)
	''' Second parameter is the Advanced TTS (API) string
	''' </summary>
	''' <param name="Parms"></param>
	Public Sub Main(ByVal Parms As Object)

		Dim parts(10) As String
		parts(0) = ""
		If Parms.ToString.Contains("|") Then
			parts = Parms.ToString.Split(Convert.ToChar("|"))
		Else
			parts(0) = Parms.ToString
		End If
		' A parameter without "|" leaves the 11-slot array in place, so only text with exactly one
		' "|" gets past this check.
		If parts.Length <> 2 Then
			hs.WriteLog("AlexaSpeak", "AlexaSpeak script called and the parameter count was not 2")
			Exit Sub
		End If

		Dim AlexaSpeaker As String = parts(0).Trim
		' The speaker name is compared case-sensitively after trimming, and it completes the
		' device name "Virtual AlexaTTS AlexaTTS <speaker>".
		If Not AlexaSpeaker = "Kitchen" And Not AlexaSpeaker = "Office" Then
			hs.WriteLog("AlexaSpeak", "Specifiec Speaker must be either  Kitchen  or  Office")
			Exit Sub
		End If

		Dim AdvancedSpeakString As String = parts(1)

		' Use "Advanced TTS" (API) to send string to AlexaSpeak device, which send to Alexa Skill.
		hs.SetDeviceString(hs.GetDeviceRefByName("Virtual AlexaTTS AlexaTTS " & AlexaSpeaker), "x", True)
		' The device string is set to "x" one second before the real text, so every call makes two
		' writes to the device.
		hs.WaitSecs(1)
		hs.SetDeviceString(hs.GetDeviceRefByName("Virtual AlexaTTS AlexaTTS " & AlexaSpeaker), AdvancedSpeakString, True)

	End Sub

End Class
