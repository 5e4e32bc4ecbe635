' Handles a spoken request: if the text contains "control", GetPlayerName turns a room keyword
' into a full player name. That name is saved to the SonosPlayer variable and echoed in the reply.
' AlexaRequest is the entry point, and Main is empty.
Imports Scheduler
Imports HomeSeerAPI
Imports System.Text

Class AlexaToSonos
    Public Sub Main(ByVal Parms As Object)

    End Sub

    Public Function AlexaRequest(ByVal Parms As String) As String

        Dim lSB As New StringBuilder
        Dim rc As String

        Dim lParm As String = Parms
        hs.WriteLog("AlexaToSonos", "parm:" & lParm)  ' parm:control office sonos

        ' The check ignores case. Text without "control" leaves the builder empty, so the reply
        ' becomes "OK".
        If lParm.ToUpper.Trim.Contains("CONTROL") Then
            Dim lPlayer As String = GetPlayerName(lParm)
            If lPlayer.Length < 1 Then
                lSB.Append("I heard, " & lParm & " , could not determine a valid sonos player name.  please try again")
            Else
                ' A non-empty return from SaveVar is treated as failure. CreateVar is then called
                ' and the save is retried once, and only a second failure code is logged.
                rc = hs.SaveVar("SonosPlayer", lPlayer)
                If rc.Length > 0 Then
                    hs.CreateVar("SonosPlayer")
                    rc = hs.SaveVar("SonosPlayer", lPlayer)
                    If rc.Length > 0 Then hs.WriteLog("AlexaToSonos", "SaveVar RC: " & rc)
                End If

                lSB.Append("TEN now controlling " & lPlayer & " player")
            End If
        End If

        ' This log runs before the "OK" fallback, so a request without "control" logs an empty
        ' reply.
        hs.WriteLog("AlexaToSonos", "Returns:" & lSB.ToString)
        If (lSB.Length < 1) Then lSB.Append("OK")
        Return (lSB.ToString())
    End Function

    Private Function GetPlayerName(ByVal AlexaString As String) As String
        ' The arrays are parallel: keyword i selects name i. The first keyword found as a
        ' substring wins, so "basement bedroom" matches "bedroom" (index 2) before "basement"
        ' (index 3) and yields "Sonos Master Bedroom".
        Dim lFriendly As String() = {"deck", "sewing", "bedroom", "basement", "computer", "office", "great", "kitchen"}
        Dim lSpeakerNames As String() = {"Sonos Deck East", "Sonos Sewing Room", "Sonos Master Bedroom", "Sonos Basement", "Sonos Computer Room", "Sonos Office", "Sonos Great Room", "Sonos Kitchen"}
        For i As Integer = 0 To lFriendly.Length - 1
            If AlexaString.ToLower.Trim.Contains(lFriendly(i)) Then
                Return (lSpeakerNames(i))
            End If
        Next
            Return ("")
    End Function

End Class
