' Arms the alarm area to stay mode if its device value is not already 2. After the control is
' sent, it waits one second and rereads the value. It resends once if needed and reports success
' or failure in a spoken reply. Main is empty; AlexaRequest is the entry point.
Imports Scheduler
Imports HomeSeerAPI
Imports System.Text

Class SetHouseAlarmAway
    Public Sub Main(ByVal Parms As Object)

    End Sub

    Public Function AlexaRequest(ByVal Parms As String) As String

        Dim lSB As New StringBuilder

        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Area UltraM1G3 Plugin Area 01 [Lantavans]")) = 2) Then
            lSB.Append("alarm is already set to, stay")
        Else
                ' There are at most two attempts. Each is followed by WaitSecs(1) before the value
                ' is reread, so a failing request takes about two seconds.
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Elk M1 Area UltraM1G3 Plugin Area 01 [Lantavans]"), True, "Armed Stay"))
                hs.WaitSecs(1)
                If (hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Area UltraM1G3 Plugin Area 01 [Lantavans]")) = 2) Then
                    lSB.Append("alarm successfully set to, stay")
                Else
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Elk M1 Area UltraM1G3 Plugin Area 01 [Lantavans]"), True, "Armed Stay"))
                    hs.WaitSecs(1)
                    If (hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Area UltraM1G3 Plugin Area 01 [Lantavans]")) = 2) Then
                        lSB.Append("alarm successfully set to, stay")
                    Else
                        lSB.Append("could not set alarm to stay, check all zones")
                    End If
                End If
            End If

            ' The reply is logged before the "failed" fallback, so the log shows the builder's
            ' text as it stands.
            hs.WriteLog("SetHouseAlarmAway", "Response to Alexa: " & lSB.ToString())
            If (lSB.Length < 1) Then lSB.Append("failed")
            Return (lSB.ToString())
    End Function

End Class
