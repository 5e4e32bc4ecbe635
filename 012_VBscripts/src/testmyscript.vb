' Logs the text of whatever parameter the script receives.
Imports System.Web
Imports HomeSeerAPI

Public Class testmyscript
	Public Sub Main(ByVal Parms As Object)
		hs.WriteLog("test", "Parms:" & Parms.ToString)

	End Sub
End Class
