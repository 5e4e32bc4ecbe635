Option Strict Off
Option Explicit On

''' <summary>
''' The voice requests of the JSON interface (/json?request=voicecommand): the recognizer runs the
''' phrase with the host "json:", and what it would say in answer lands in SpeakPhrase, which the
''' request returns instead of speaking it.
''' </summary>
Friend Class WebUIJSONPage

    ''' <summary>The answer to the last phrase of a JSON voice request ("" when there is none).</summary>
    Public Shared SpeakPhrase As String = ""

    ''' <summary>One JSON voice request at a time (they share SpeakPhrase).</summary>
    Friend Shared ReadOnly SpeakLock As New Object

    ''' <summary>Runs the phrase through the recognizer for user and returns its spoken answer.</summary>
    Friend Shared Function RunVoiceCommand(ByVal phrase As String, ByVal user As String) As String
        If gLegacyVR Is Nothing Then Throw New InvalidOperationException("voice recognition is not running")
        SyncLock SpeakLock
            SpeakPhrase = ""
            gLegacyVR.RecognizeRaw(If(phrase, ""), "json", "", If(user, ""), "", "json") ' host & ":" & instance is "json:"
            Return If(SpeakPhrase, "")
        End SyncLock
    End Function

End Class
