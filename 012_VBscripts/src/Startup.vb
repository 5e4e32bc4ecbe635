Public Class Startup

    ' Put things in here to be run at Homeseer Startup.
    Public Sub Main(ByVal Parm As Object)
        hs.WriteLog("Startup", "(Startup.vb script) Scripting is OK and is now running Startup.vb")
        Dim StatusFromBob As String = hs.CreateVar("RoombaStatusList")
        hs.WriteLog("Startup", "(Startup.vb script) HS variable RoombaStatusList created")

        ' This script is not waited on, so it runs alongside what follows.
        hs.RunScriptFunc("Jon00LinksHS4.vben", "Main", "", False, False)

        ' Waits for the tile script's Startup to finish.
        hs.RunScriptFunc("Jon00HSTile.vben", "Startup", "", True, True)

    End Sub

End Class
