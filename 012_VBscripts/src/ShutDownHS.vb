'This handles all things concerning shutting down Homeseer when we run the BlueIris recover
Public Class ShutDownHS
    Public Sub Main(ByVal Parms As Object)

        'kills homeseer complete with the event log entry

        Dim aString(10) As String
        aString(0) = ""     'initializes the variable
        If Parms.ToString.Contains("|") Then
            aString = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            aString(0) = Parms.ToString
        End If
        ' Parms is split but does not change this call, so every run requests the same shutdown.
        hs.PluginFunction("BLShutdown", "", "Shutdown", 2)      '(2) = abrupt 1=graceful shutdown
    End Sub
End Class
