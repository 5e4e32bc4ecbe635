Option Strict Off
Option Explicit On

Imports System.Web.UI
Imports Scheduler.VR_Utilities
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports HSCF.Utils

Partial Public Class clsVR

    ''' <summary>
    ''' The return is always "". Replies go out through WebUIJSONPage.SpeakPhrase, Recognize or
    ''' speakdev.
    ''' </summary>
    Public Function RecognizeRaw(ByVal rawphrase As String, ByVal host As String, ByVal instance As String, ByVal quser As String, ByVal deviceid As String, ByVal source As String) As String

        ' Each call replaces the shared response object, so nothing set by an earlier phrase
        ' carries over.
        gSpeech.ResponseObject = New SpeechResponse()
        With gSpeech.ResponseObject
            .InitialPhrase = rawphrase
        End With

        Dim cmd As Integer

        Dim clocation As String
        Dim phrasetype As Integer
        Dim newphrase As String

        Dim SPosition As Integer
        Dim EPosition As Integer

        Dim words() As String
        Dim dname As String

        Dim raw_words() As String
        Dim raw_value As Integer

        Dim verify As Boolean

        Dim i As Integer
        Dim l As Integer

        Dim t As String
        Dim tcnt As Integer

        Dim w1 As String
        Dim w2 As String
        Dim w3 As String

        Dim d_ids As SortedList
        Dim e_ids As SortedList

        Dim has_device As Boolean

        ' Build lists
        d_ids = BuildDeviceList(quser)

        phrasetype = 0
        newphrase = rawphrase.Trim.ToLower 'Trim and lowercase
        newphrase = newphrase

        raw_value = 0

        Console.WriteLine("Raw:" & rawphrase)
        ' check_vcmd2.vb runs before check_vcmd.vb and also gets the device id and source. A
        ' non-empty return is spoken and ends recognition. A script exception is only logged, and
        ' parsing goes on.
        If Dir(FixPath(gExePath & "\scripts\check_vcmd2.vb")) <> "" Then
            fDEBUG_VR("Recognize_Microphone: Running check_vcmd2.vb")
            Try
                Dim v As String
                v = TriggerRunScript("check_vcmd2.vb", True, 1, host, True, "", "", -1, "", New Object() {rawphrase, deviceid, source})
                If v <> "" Then
                    WebUIJSONPage.SpeakPhrase = v
                    RecognizeRaw = ""
                    Exit Function
                End If
            Catch ex As Exception
                WriteMon("Error", "Running check_vcmd.vb script: " & ex.Message)
            End Try
        End If

        ' This gets only the raw, untrimmed phrase.
        If Dir(FixPath(gExePath & "\scripts\check_vcmd.vb")) <> "" Then
            fDEBUG_VR("Recognize_Microphone: Running check_vcmd.vb")
            Try
                Dim v As String
                v = TriggerRunScript("check_vcmd.vb", True, 1, host, True, "", "", -1, "", rawphrase)
                If v <> "" Then
                    WebUIJSONPage.SpeakPhrase = v
                    RecognizeRaw = ""
                    Exit Function
                End If
            Catch ex As Exception
                WriteMon("Error", "Running check_vcmd.vb script: " & ex.Message)
            End Try
        End If

        ' replace a few commonly used symbols
        newphrase = newphrase.Replace("%", " percent ")

        ' remove multiple spaces, replace with single space
        newphrase = newphrase.Replace("  ", " ")
        newphrase = newphrase.Replace("-", " ")
        newphrase = newphrase.Trim()

        WriteMon("Info", "Heard: " & newphrase)

        'Setup mDoit
        'this is used for return messages from 'Run Event <event_name>' and 'Set device <devicename>'
        words = newphrase.Split(" ")

        ' A leading "yes" or "no" sets cmd here. That skips the phrase-trigger match and device
        ' parsing, and leaves mDoIt as it was.
        If words(0) = "yes" Then
            cmd = 94001
        ElseIf words(0) = "no" Then
            cmd = 94002
        Else
            mDoIt = False
        End If

        'Check to see if the phrase contains some kind of request to run an event
        If newphrase.Contains("run the ") And newphrase.Contains("event") Or newphrase.Contains("run event") Then
            Dim theevents = EventManager.GetEvents("All Groups", "All Types")
            If theevents IsNot Nothing AndAlso theevents.Count > 0 Then
                'Iterate through the event list to match command phrase. If a match is found, return value 
                cmd = ReplaceEventNames(theevents, words, newphrase, gSpeech.ResponseObject)
            Else
                gSpeech.ResponseObject.ResponseType = eResponseType.EVENTS_NOT_FOUND
                cmd = 1
            End If
        ElseIf newphrase.Contains("cancel the event") Or newphrase.Contains("cancel event") Then
            cmd = CancelEvents(newphrase, gSpeech.ResponseObject, quser)
        ElseIf words.Contains("all") Then
            cmd = 90051
        ElseIf cmd = 0 Then
            cmd = CheckVRMatchForEvent(newphrase)
            If cmd <> 0 Then
                words = newphrase.Split(CChar(" "))
                gSpeech.ResponseObject.ResponseType = eResponseType.PHRASE_TRIGGER_SUCCESS
            End If
        End If

        'Convert any number words into itegers: (ie. One -> 1)
        'A converted word keeps its index; words merged into it are left empty so they are not processed again
        For i = 0 To words.Count - 1
            ' Changing i inside a For loop is allowed in VB, and the bound is read once. Merged
            ' words are skipped by advancing i past them.
            If IsANumber(words(i)) Then
                If (i + 2 < words.Count) Then
                    ' When the word between the two numbers is "at", the words are not merged, so
                    ' "five at six" stays two separate numbers. The middle word must itself be a
                    ' number.
                    If IsANumber(words(i + 2)) And IsANumber(words(i + 1)) And words(i + 1) <> "at" Then
                        words(i) = WordToNumber(words(i)) & ":" & WordToNumber(words(i + 1) & " " & words(i + 2))
                        words(i + 1) = ""
                        words(i + 2) = ""
                        i += 2
                    ElseIf words(i + 2) = "a.m." Or words(i + 2) = "p.m." Or words(i + 2) = "o'clock" Then
                        words(i) = WordToNumber(words(i)) & ":" & WordToNumber(words(i + 1))
                        words(i + 1) = ""
                        i += 1
                    End If
                End If
            End If
            If IsANumber(words(i)) Then
                'we've run into something we'd like affected: lookup in a number to integer dictionary
                If i + 1 < words.Count Then
                    If IsANumber(words(i + 1)) Then 'we may have two numbers in a row (i.e. Twelve twelve pm -> 12:12 pm)
                        raw_value = WordToNumber(words(i) & " " & words(i + 1))
                        ' A pair whose combined value is 12 or less becomes hour:minute from each
                        ' word separately. A larger value replaces the pair as one number, e.g.
                        ' "twenty five" gives 25.
                        If raw_value <= 12 Then
                            words(i) = WordToNumber(words(i)) & ":" & WordToNumber(words(i + 1))
                        Else
                            ' Option Strict Off lets the Integer go straight into the String
                            ' array.
                            words(i) = raw_value
                        End If
                        words(i + 1) = ""
                        i += 1
                    Else
                        words(i) = WordToNumber(words(i))
                    End If
                Else
                    'Else this is the lst word (i.e. 'event Twelve')
                    words(i) = WordToNumber(words(i))
                End If
            End If
        Next i

        'Once the numbers have been attempted to be converted, Convert words back to 1 string all space seperated
        newphrase = String.Join(" ", words)

        'Get rid of any trailing whitespace triplets (might alter words)
        newphrase = Replace(newphrase, "   ", " ")
        ' Each merged number leaves one or two empty slots, so the join above puts two or three
        ' spaces at each merge (e.g. "7:35", "", "" and "pm" join to "7:35   pm"). The triple is
        ' collapsed before the double, so both cases end as one space.
        newphrase = Replace(newphrase, "  ", " ")
        newphrase = newphrase.Trim()

        'Reseting words incase we have changed or corrected any words
        words = newphrase.Split(" ")

        'Putting words string back together
        newphrase = String.Join(" ", words)

        If cmd = 0 Then
            'We now have the 'action', 'lights off/on' for example
            If d_ids IsNot Nothing AndAlso d_ids.Count > 0 Then
                ReplaceDeviceNames(d_ids, newphrase, has_device, gSpeech.ResponseObject)
                'Check so if action contains a device name a command will not run an unrelated device with the Scenes the same wording validating the action as not a device.
                If (has_device = True And cmd = 0) Or (newphrase.Contains("remind") Or newphrase.Contains("reminder")) Then
                    ''Now start parsing the action 
                    If newphrase.Contains(" ") Then
                        words = newphrase.Split(CChar(" "))
                        t = words(0)
                        ' Only the first word picks the command family; later words refine it.
                        Select Case t
                            Case "cancel"
                                cmd = 93001
                            Case "turn", "shut", "lock", "unlock", "open", "close"
                                cmd = 90000
                                If words.Contains("for") Then
                                    cmd = 90021
                                End If
                            Case "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower"
                                cmd = 90001
                            Case "change"
                                cmd = 90001
                            Case "on", "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                                cmd = 90041
                                If newphrase.Contains("remind") Or newphrase.Contains("reminder") Or newphrase.Contains("remind me") Then
                                    cmd = 91002
                                ElseIf words.Contains("set") Or words.Contains("cet") Or words.Contains("dim") Or words.Contains("bright") Or words.Contains("brighten") Or words.Contains("increase") Or words.Contains("decrease") Or words.Contains("raise") Or words.Contains("lower") Then
                                    cmd = 90043
                                End If
                            Case "get"
                                cmd = 90061
                                gSpeech.ResponseObject.StatusOnly = True
                            Case "in"
                                If newphrase.Contains("remind") Or newphrase.Contains("reminder") Then
                                    cmd = 91001
                                Else
                                    ' The set/dim check below runs after this one and wins, so "in
                                    ' ten minutes turn on and dim" ends as 90013, not 90011.
                                    If words.Contains("on") Or words.Contains("off") Or words.Contains("lock") Or words.Contains("unlock") Or words.Contains("open") Or words.Contains("close") Then
                                        cmd = 90011
                                    End If
                                    If words.Contains("set") Or words.Contains("cet") Or words.Contains("dim") Or words.Contains("bright") Or words.Contains("brighten") Or words.Contains("increase") Or words.Contains("decrease") Or words.Contains("raise") Or words.Contains("lower") Then
                                        cmd = 90013
                                    End If
                                End If
                            Case "at", "next", "today", "tomorrow", "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"
                                If newphrase.Contains("remind") Or newphrase.Contains("reminder") Then
                                    If words.Contains("monday") Or words.Contains("tuesday") Or words.Contains("wednesday") Or words.Contains("thursday") Or words.Contains("friday") Or words.Contains("saturday") Or words.Contains("sunday") Then
                                        cmd = 91003
                                    Else
                                        cmd = 91000
                                    End If
                                Else
                                    cmd = 90031
                                    ' This overrides 90031, so a level word anywhere in the phrase
                                    ' makes it the set-level form.
                                    If words.Contains("set") Or words.Contains("cet") Or words.Contains("dim") Or words.Contains("bright") Or words.Contains("brighten") Or words.Contains("increase") Or words.Contains("decrease") Or words.Contains("raise") Or words.Contains("lower") Then
                                        cmd = 90033
                                    End If
                                End If
                            Case Else
                                'some misc command at the end
                                'It's possible that the word repeated on the to and the end of this command
                                '   only for this condition, just need to get the last word
                                Select Case words.Last
                                    ' These identify nonstandard commands
                                    Case "percent", "degrees"
                                        cmd = 90001
                                    Case Else
                                        If newphrase.Contains("the status ") Then
                                            cmd = 90061
                                            gSpeech.ResponseObject.StatusOnly = True
                                        Else
                                            Dim t_dv As DeviceClass = Nothing
                                            t_dv = VoiceCommandGetDevice(newphrase, cmd, rawphrase)
                                            ' first try to get and interface by device type
                                            If Not GetDeviceCAPIControlMatch(t_dv, words(0), words(1)) Is Nothing Then
                                                cmd = 90000
                                            ' look for other commands that map to control devices where no value is needed like lock,unlock,close,open, on, or off
                                            ElseIf Not GetDeviceCAPIControlMatch(t_dv, words.Last) Is Nothing Then
                                                cmd = 90000
                                            Else
                                                gSpeech.ResponseObject.ResponseType = eResponseType.COMMAND_NOT_FOUND
                                                verify = False
                                            End If
                                        End If
                                End Select
                        End Select
                    Else
                        gSpeech.ResponseObject.ResponseType = eResponseType.NO_COMMAND_IN_PHRASE
                        verify = False
                    End If
                End If
            Else
                'No Devices where found, setup response
                gSpeech.ResponseObject.ResponseType = eResponseType.DEVICES_NOT_FOUND
            End If
        Else
            'This branch is taken if the event was a success: Return the resonse with status
            If gSpeech.ResponseObject.ResponseType = 0 Then
                gSpeech.ResponseObject.ResponseType = eResponseType.EVENT_TRIGGER_SUCCESS
            End If
        End If

        If (cmd <> 0) Then
            If gSpeech.ResponseObject.ResponseType <> eResponseType.PHRASE_TRIGGER_SUCCESS And gSpeech.ResponseObject.ResponseType <> eResponseType.EVENT_TRIGGER_SUCCESS Then
                gSpeech.ResponseObject.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS
            End If
            ' Reminder labels are swapped on the rebuilt phrase, so the label search sees the
            ' number-converted words.
            newphrase = String.Join(" ", words)
            'Strip "reminder" reminder strings and replace with INDx
            If newphrase.Contains("remind") Then
                newphrase = ReplaceReminderStrings(newphrase)
            End If
            'after all the above is done, execute the action
            Recognize(rawphrase, newphrase, cmd, host & ":" & instance)
        Else
            ' With no command chosen, the phrase goes to speakdev with 0 instead of Recognize.
            gSpeech.speakdev(0, "", False, host & ":" & instance, True)
        End If

        RecognizeRaw = ""
    End Function

    ''' <summary>
    ''' Only phrases with "via email" are changed. The first gReminders entry, in list order, whose
    ''' lowercased label appears in the phrase has every occurrence replaced by "IND:" and its
    ''' index. For example, a label "Mom" at index 2 turns "remind mom via email" into "remind IND:2
    ''' via email".
    ''' </summary>
    Private Function ReplaceReminderStrings(parsed_phrase As String) As String
        Dim p As Reminder_People = Nothing
        Dim user_label_found As Boolean = False

        If parsed_phrase.Contains("via email") Then
            For l As Integer = 0 To gReminders.Count - 1
                p = gReminders.GetByIndex(l)
                ' Empty labels are skipped because an empty string is found in every phrase.
                If Not p.Label = "" Then
                    'Is match User Label in the parsed_phrase
                    If parsed_phrase.Contains(p.Label.ToLower) Then
                        ' Yes - Replace label with 'IND:' & 'index to email user'
                        parsed_phrase = parsed_phrase.Replace(p.Label.ToLower, "IND:" & l.ToString)
                        user_label_found = True
                        Exit For
                    End If
                End If
            Next
            ' The phrase is still returned unchanged, and the reminder command still runs with
            ' this response type set.
            If user_label_found = False Then 'Notify User we couldn't find user given to reminder command. 
                gSpeech.ResponseObject.ResponseType = eResponseType.NO_USER_FOR_REMINDER
            End If
        End If

        Return parsed_phrase
    End Function

End Class
