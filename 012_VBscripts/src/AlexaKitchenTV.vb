' Turns a spoken request into remote-control commands for the kitchen TV and its receiver, and
' returns the phrase to speak back. FirstRequest splits the pipe-joined input and tests the
' request text against keywords in a fixed order. It acts on the first match. Volume, mute and
' menu presses go to the TV device, while play, pause and channel digits go to the receiver device
' through ChangeChannel. DelayThenSend paces multi-step menu navigation by blocking between
' presses, so the call returns only after the whole sequence has been sent.
Imports Scheduler

'To invoke enter:  bob AlexaOutKitTV Eval:FirstRequest|%1%                   <--- FirstRequest request only
'     after that enter:  bob Alexa Eval:Request|%1%     <-- when at kitchen area

'=====================================================================================================================
'=====================================================================================================================
Class AlexaKitchenTV
    ''' <summary>
    ''' The input needs at least one pipe so that index 1 exists. Keyword tests are substring
    ''' matches on the upper-cased request, and the first branch that matches wins. Order therefore
    ''' matters: a request containing both OFF and UP is treated as power off.
    ''' </summary>
    Function FirstRequest(parm As String) As String '0=request   1=TV Channel #
        hs.WriteLog("aTV1", parm)
        Dim aRequest As String
        Dim aChNumber As String
        Dim RetVal As String
        Dim aString() As String = parm.Split(Convert.ToChar("|"))
        aRequest = aString(0).ToUpper.Trim.ToUpper
        aChNumber = aString(1).ToUpper.Trim
        ' The request is split on spaces so the ON test below matches a whole word only; a
        ' substring test would also fire on words such as ONE.
        Dim InputRequest() As String = aRequest.Split(Convert.ToChar(" "))
        If aRequest = "NO" Then Return "ok, all done"
        If aRequest.Contains("OFF") Then
            hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Plugin HarmonyHub Kitchen TV"), True, "Power Off"))
            Return "OK, turning kitchen tv off"
        ElseIf aRequest.Contains("LOUDER") Or aRequest.Contains("UP") Then   'louder
            For zCount As Integer = 1 To 5
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony Kitchen TV"), True, "VolumeUp"))
            Next
            Return "another request?"
        ElseIf aRequest.Contains("SOFTER") Or aRequest.Contains("DOWN") Then   'softer
            For zCount As Integer = 1 To 5
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony Kitchen TV"), True, "VolumeDown"))
            Next
            Return "another request?"
        ElseIf InputRequest.Contains("ON") Then    'turning hub tv on
            hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony Kitchen Hub"), True, "Watch Kitchen TV"))
            Return "ok, on, another request?"
        ElseIf aRequest.Contains("MUTE") Then
            hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony Kitchen TV"), True, "Mute"))
            Return "another request?"
        ElseIf aRequest.Contains("PLAY") Then
            hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "Play"))
            Return "another request?"
        ElseIf aRequest.Contains("PAUSE") Then
            hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "Pause"))
            Return "another request?"
        ElseIf aRequest.Contains("HEARING") Or aRequest.Contains("AIDS") Or aRequest.Contains("AID") Then
            ' Walks the TV menu by fixed button presses. The waits add up to 0+5+5+4+6×2+1+2 = 29
            ' seconds, and the caller gets no reply until they finish.
            DelayThenSend(0, "Menu")
            DelayThenSend(5, "DirectionDown")
            DelayThenSend(5, "DirectionRight")
            DelayThenSend(4, "DirectionDown")
            For zCount As Integer = 1 To 6
                DelayThenSend(2, "DirectionDown")
            Next
            DelayThenSend(1, "DirectionRight")
            DelayThenSend(2, "Exit")
            Return "another request?"
        Else
            'Figure out channel request
            Dim zChLookup() As String = {"FOX SPORTS", "FOX NEWS", "FOX", "C. B. S.", "N. B. C.", "A. B. C.", "ABC", "E. S. P. N.", "ESPN", "WEATHER", "C. N. N.", "BRAVO", "HGTV", "GARDEN"}
            ' This array lines up with the lookup list by index, so both must keep the same length
            ' and order. Longer names come before their prefixes, so "FOX NEWS" is found as 360
            ' before plain "FOX" (2) can match. Spelled-out and joined forms such as "E. S. P. N."
            ' and "ESPN" map to the same number.
            Dim zChNumber() As String = {"671", "360", "2", "4", "5", "30", "30", "206", "206", "362", "202", "237", "229", "229"}
            For zCount As Integer = 0 To zChLookup.Length - 1
                If aRequest.Contains(zChLookup(zCount)) Then
                    RetVal = ChangeChannel(zChNumber(zCount))
                    Return "Channel Number " & zChNumber(zCount) & " , another request?"
                End If
            Next
            ' The spoken number is used only when no name matched. A one-character channel is not
            ' accepted, so "7" falls through to the not-understood reply while "12" is sent.
            If aChNumber.Length > 1 Then
                RetVal = ChangeChannel(aChNumber)
                Return "Channel Number " & aChNumber & " , another request?"
            End If
            Return "did not understand. say no to quit?"
        End If
    End Function

    Friend Sub DelayThenSend(ByVal DelaySeconds As Integer, ByVal Command As String)
        'This is required as the command may not be recognized by the KitchenTV 
        'immediately after it is held ON (by the preceding command, ex.Menu]).
        'The delay therefore gives the TV time to turn ON and/or 
        'respond to the command.
        hs.WaitSecs(DelaySeconds)
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony Kitchen TV"), True, Command))
    End Sub

    ''' <summary>
    ''' Presses one receiver digit per character, with a half-second pause after each, so "206"
    ''' sends 2, 0, 6 over about 1.5 seconds. Returns an empty string on success.
    ''' </summary>
    Friend Function ChangeChannel(ByVal ChNumber As String) As String
        For zCount As Integer = 0 To ChNumber.Length - 1
            Select Case ChNumber.Substring(zCount, 1)
                Case "0"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "0"))
                Case "1"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "1"))
                Case "2"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "2"))
                Case "3"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "3"))
                Case "4"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "4"))
                Case "5"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "5"))
                Case "6"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "6"))
                Case "7"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "7"))
                Case "8"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "8"))
                Case "9"
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hubs Harmony DTV2"), True, "9"))
                Case Else
                    ' A non-digit stops the loop, but any digits before it have already been sent.
                    ' For example, "2a" sends 2, then logs and returns the error text.
                    hs.WriteLog("KitTV", "ChangeChannel parm contains non-digit. Parm:" & ChNumber)
                    Return "Error, see HS log"
            End Select
            hs.WaitSecs(0.5)
        Next
        Return ""
    End Function

    Public Sub Main(ByVal Parms As Object)
        'Does nothing. Not needed.
    End Sub

End Class
'=====================================================================================================================
'Namespace VBscripts
'=====================================================================================================================
