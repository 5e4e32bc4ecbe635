Imports System.Text

' Voice commands on a phone line: which grammar the line listens with, what a recognised command
' does (run an event, control a device, set a reminder, dial), and the grammar text helpers.
Partial Public Class hspLine

#Region "Grammars"
    ''' <summary>A call is about to be answered: the line gets a grammar if it has none loaded.</summary>
    Private Sub RecognizeVR()
        If gInternalVRLoaded Or gExternalVRLoaded Then Exit Sub
        If gAnswerModeExternal = answer_mode_values.ANSWER_MODE_INTERNAL Then
            LoadVRLib()
        Else
            UnloadVRLib()
        End If
    End Sub

    ''' <summary>Loads the internal command grammar (LOADVR:#VR_INTERNAL).</summary>
    Private Sub LoadVRLib()
        LoadInternalVROnStartup()
    End Sub

    ''' <summary>Leaves the internal command grammar for the outside caller's (LOADVR:#VR_EXTERNAL).</summary>
    Private Sub UnloadVRLib()
        gInternalVRLoaded = False
        mCurMailboxUser = If(mbx, DefaultMailBox())
        LoadExternalVR()
    End Sub

    ''' <summary>An outgoing call was placed: the outside caller's grammar listens again.</summary>
    Private Sub RunExternalVR(ByVal source As String)
        If gDetailedLogging Then WriteMon("HSPhone", "Restarting external voice recognition (" & source & ")", "", 0, "", 0, True)
        gExternalVRLoaded = False
        LoadExternalVR()
        StartListening(True)
    End Sub

    ''' <summary>Events, devices or contacts changed: the grammars are built again when next loaded.</summary>
    Friend Sub OnHSEventsChange()
        gHSEventsUpdated = True
        mInternalVRGrammar = ""
        mExternalVRGrammar = ""
        gInternalVRLoaded = False
        gExternalVRLoaded = False
    End Sub

    ''' <summary>
    ''' A rule for spoken digits: the top rule (ID) is the command words (e.g. "dial") followed by a
    ''' repeat of the digit words, returned as closerule, and the digit list as digitsrule.
    ''' </summary>
    Private Function BuildDTMFGrammar(ByVal cmd As String, ByVal bRepeat As Boolean, ByVal sPrefix As String, ByVal bActive As Boolean, ByVal ID As Integer) As grammar_dtmf
        Dim g As grammar_dtmf
        Dim digitsName As String = "dtmf_digits_" & ID.ToString
        Dim words As String = cmd
        Dim p As Integer = InStr(cmd, "(")
        If p > 0 Then words = Left(cmd, p - 1)
        words = (sPrefix & " " & words).Trim
        Dim sb As New StringBuilder
        sb.Append("<RULE ID=""" & ID.ToString & """" & If(bActive, " TOPLEVEL=""ACTIVE""", "") & ">" & vbCrLf)
        sb.Append("<P>" & words & "</P>")
        sb.Append("<P" & If(bRepeat, " MIN=""1"" MAX=""20""", "") & "><RULEREF NAME=""" & digitsName & """/></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)
        g.closerule = sb.ToString
        sb.Length = 0
        sb.Append("<RULE NAME=""" & digitsName & """><L>")
        For Each d As String In New String() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0"}
            sb.Append("<P>" & d & "</P>")
        Next
        sb.Append("</L></RULE>" & vbCrLf)
        g.digitsrule = sb.ToString
        Return g
    End Function
#End Region

#Region "Recognised commands"
    ''' <summary>WAITVR found nothing new: a held duplicate command is released (True) if there is one.</summary>
    Private Function DequeueVRCommand() As Boolean
        Return Release_Held_Dupe_Command()
    End Function

    ''' <summary>
    ''' A phrase went through the triggers: it becomes the line's current command for the script.
    ''' Returns True while duplicates of it are still held back.
    ''' </summary>
    Private Function NonHeldDupeCommandExists(ByVal phrase As clsVR.RecognitionInfo) As Boolean
        If phrase Is Nothing Then Return False
        If Not phrase.SkipAnyTrigs OrElse phrase.DupeAfterFirst Then
            lCommandID = phrase.Phrase_ID
            gVRPhrase = phrase.Parsed_Phrase
        End If
        Return VRCommandQueue_Held IsNot Nothing AndAlso VRCommandQueue_Held.Count > 0
    End Function

    ''' <summary>Finds the device of a device command (gvrDevId, -1 when there is none).</summary>
    Private Sub CheckDateTimeCommands()
        gvrDevId = -1
        If (gLastVR_ID >= 90000 AndAlso gLastVR_ID <= 90063) OrElse gLastVR_ID = 93001 Then
            Try
                Dim d As DeviceClass = VoiceCommandGetDevice(gLastPhrase, gLastVR_ID, gCleanPhrase)
                If d IsNot Nothing Then gvrDevId = d.HSRef
            Catch ex As Exception
                WriteMon("Error", "Finding the device of a voice command on phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The event a spoken event command names: the event whose name (or group and name) the
    ''' phrase says, the exact name first.
    ''' </summary>
    Private Function GetEventByGroupNameSub(ByVal phrase As String, ByVal id As Integer, ByVal cleanPhrase As String) As EventClass
        Dim said As String = If(cleanPhrase, "").Trim.ToLower
        If said = "" Then said = If(phrase, "").Trim.ToLower
        If said = "" Then Return Nothing
        Dim found As EventClass = Nothing
        For Each ev As EventClass In EventManager.GetEvents("All Groups", "All Types")
            If ev Is Nothing Then Continue For
            Dim n As String = If(ev.Name, "").Trim.ToLower
            If n = "" Then Continue For
            Dim g As String = ""
            If ev.EvGroup IsNot Nothing Then g = If(ev.EvGroup.Group, "").Trim.ToLower
            If said = n OrElse said = (g & " " & n).Trim Then Return ev
            If found Is Nothing AndAlso said.Contains(n) Then found = ev
        Next
        Return found
    End Function

    Private Sub DoVRDevice()
        Dim result As String = SubControlVR("", gLastVR_ID, gLastPhrase, "")
        If result IsNot Nothing AndAlso result.Trim <> "" Then Speak(result)
    End Sub

    ''' <summary>Runs the event of a spoken event command (an event reference, or a group/name command).</summary>
    Private Sub DoVREvent()
        Try
            If gLastVR_ID > 0 AndAlso gLastVR_ID < 90000 Then
                Dim ev As EventClass = EventManager.GetEvent(gLastVR_ID)
                If ev IsNot Nothing Then RunSingleEvent(ev.Name, "", gLineNumber, gLastPhrase, True)
            Else
                VoiceCommandEventComplex(gLastPhrase, gLastVR_ID, gCleanPhrase, "", gLineNumber)
            End If
        Catch ex As Exception
            WriteMon("Error", "Running the event of a voice command on phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    Private Sub DoVRReminder()
        Try
            VoiceCommandReminder(gLastPhrase, gLastVR_ID, gCleanPhrase, "")
        Catch ex As Exception
            WriteMon("Error", "Setting a reminder from phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    ''' <summary>The text of the reminder a spoken reminder command would set (DOREMINDER sets it).</summary>
    Private Function ScheduleReminder(ByVal phrase As String, ByVal id As Integer, ByVal cleanPhrase As String) As String
        Try
            Return VoiceCommandGetReminderText(phrase, id, cleanPhrase)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Dials the contact number (200000 up) or the digits of the spoken dial command.</summary>
    Private Sub DoVoiceDial()
        If gLastVR_ID >= 200000 AndAlso gLastVR_ID < 209990 Then
            m_cooked_phrase = "dial " & gLastVR_ID.ToString
        Else
            Dim digits As New StringBuilder
            For Each c As Char In If(gLastPhrase, "") & " " & If(gVRPhrase, "")
                If Char.IsDigit(c) Then digits.Append(c)
            Next
            If digits.Length = 0 Then
                Speak("No number to dial")
                Exit Sub
            End If
            m_cooked_phrase = "dial " & digits.ToString
        End If
        HandleOutGoingCall()
    End Sub

    ''' <summary>Runs the event with this name for a phone line (force skips its retrigger check).</summary>
    Private Sub RunSingleEvent(ByVal name As String, ByVal host As String, ByVal line As Integer, ByVal voice_command As String, ByVal force As Boolean)
        Dim ev As EventClass = EventManager.GetEvent(name)
        If ev Is Nothing Then
            WriteMon("Warning", "Phone line " & gLineName & ": no event named " & name, "", 0, "", 0, True)
            Exit Sub
        End If
        EventEnqueue(ev, "Phone line " & line.ToString & " command", Now, host, line, voice_command, force)
    End Sub

    Private Sub RemoveVREvents(ByVal command As String, ByVal id As Integer, ByVal phrase As String, ByVal host As String)
        VoiceCommandEventCancel(command, id, phrase, host)
    End Sub

    ''' <summary>Carries out a confirmed device command and returns what is to be said (status requests).</summary>
    Private Function SubControlVR(ByVal objid As String, ByVal id As Integer, ByVal phrase As String, ByVal host As String) As String
        Try
            Return VoiceCommandDevice(phrase, id, phrase, host)
        Catch ex As Exception
            WriteMon("Error", "Device voice command on phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
            Return ""
        End Try
    End Function

    Private Sub SubControlVR_Cancel(ByVal objid As String, ByVal id As Integer, ByVal phrase As String, ByVal host As String)
        Try
            VoiceCommandDeviceCancel(phrase, id, phrase, host)
        Catch ex As Exception
            WriteMon("Error", "Cancelling a device voice command on phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    ''' <summary>Carries out a device command without saying anything.</summary>
    Private Sub SubControlVR_Hidden(ByVal objid As String, ByVal id As Integer, ByVal phrase As String, ByVal host As String)
        SubControlVR(objid, id, phrase, host)
    End Sub
#End Region

End Class
