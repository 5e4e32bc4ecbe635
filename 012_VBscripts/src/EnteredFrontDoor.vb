' Turns the incoming parameter into pipe-separated parts, then writes a fixed running message.
Imports System.Web
Imports HomeSeerAPI
Friend Class EnteredFrontDoor
	Public Sub Main(ByVal Parms As Object)

		Dim parts(10) As String
		parts(0) = ""
		If Parms.ToString.Contains("|") Then
			' Split replaces the eleven-slot array, so "a|b" yields exactly two elements.
			parts = Parms.ToString.Split(Convert.ToChar("|"))
		Else
			parts(0) = Parms.ToString
		End If

		' Only writes a log line.
		hs.WriteLog("EnteredFrontDoor", "Script Running")


	End Sub
End Class
