' Runs a fixed sequence that exercises several outputs in turn: tablet speech, an email through
' SendAnEmail.vb, a remote activity, the kitchen links, an event, a notification, speech, and a
' final spoken message. Main calls AlexaRequest with an empty string. The builder is never
' appended to, so the returned text is empty.
Imports Scheduler
Imports HomeSeerAPI
Imports System.Diagnostics
Imports System.Text

Imports System
Imports System.Net.Mail
Class TestHouse
    Public Sub Main(ByVal Parms As Object)

        Dim rc As String = AlexaRequest("")

    End Sub

    Public Function AlexaRequest(ByVal Parms As String) As String

        Dim lStr As String
        Dim lSB As New StringBuilder

        lStr = "Speak tablet, tablet, tablet, tablet, tablet"
        hs.RunScriptFunc("SendToTablet.vb", "Main", lStr, False, True)

        ' Uses the subject~recipient~body format that SendAnEmail.Main splits into exactly three
        ' parts.
        lStr = "TEN Test~5550100100@txt.att.net~Test Email From TEN"
        hs.RunScriptFunc("SendAnEmail.vb", "Main", lStr, True, True)

        Dim oControlEvent As CAPI.CAPIControl
        oControlEvent = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Plugin HarmonyHub Current Activity"), True, "Watch Roku")
        Dim oControlResponse As CAPI.CAPIControlResponse = hs.CAPIControlHandler(oControlEvent)


        oControlEvent = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen ON Link"), True, "Activate")
        oControlResponse = hs.CAPIControlHandler(oControlEvent)

        ' Each link activation is separated by WaitSecs(2), so the ON, DIM, OFF, ON sequence takes
        ' at least six seconds.
        hs.WaitSecs(2)
        oControlEvent = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen DIM Link"), True, "Activate")
        oControlResponse = hs.CAPIControlHandler(oControlEvent)

        hs.WaitSecs(2)
        oControlEvent = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen OFF Link"), True, "Activate")
        oControlResponse = hs.CAPIControlHandler(oControlEvent)

        hs.WaitSecs(2)
        oControlEvent = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen ON Link"), True, "Activate")
        oControlResponse = hs.CAPIControlHandler(oControlEvent)

        hs.TriggerEvent("AlexaTest")

        lStr = "test notification from ten"
        hs.RunScriptFunc("SendToAlexa.vb", "Main", lStr, False, True)

        hs.WaitSecs(3)
        hs.SpeakEx(37, "sonos, sonos, sonos, sonos, sonos", False, "")

        ' Powers off the activity started at the beginning of the test, after the kitchen and
        ' speech steps.
        oControlEvent = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Plugin HarmonyHub Current Activity"), True, "PowerOff")
        oControlResponse = hs.CAPIControlHandler(oControlEvent)

        ' The waits total 14 seconds (2+2+2+3+5) before this final message.
        hs.WaitSecs(5)
        ' The string joins a room name and the message text with "|".
        lStr = "Kitchen|finished testing all of ten's interfaces"
        hs.RunScriptFunc("AlexaSpeak.vb", "Main", lStr, False, True)

        Return (lSB.ToString())

    End Function

End Class
