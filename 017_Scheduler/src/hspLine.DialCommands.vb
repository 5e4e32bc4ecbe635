' Builds the speech-recognition dial grammar from the address book and holds helpers for the phone
' line: name and field string utilities, the enums and structures that describe line and caller-ID
' events, tone sending and timed waits. BuildDialCommands walks every contact and appends one XML
' phrase per phone number to mDialGrammar, then adds a DTMF "dial digits" rule. The max-length
' recording event from modem_hspci is only queued as a LineEventData on mLineEventQueue.
' OnMaxLengthReached does the spoken response and sets mHangUpAfterMaxLength for later use.
Option Strict Off
Option Explicit On
Imports System.Text
Partial Public Class hspLine
	
    Private mParentApp As PhoneApp
    Private mHangUpAfterMaxLength As Boolean
    ''' <summary>
    ''' Accumulates grammar XML text, and BuildDialCommands appends to it rather than replacing it.
    ''' </summary>
    Private mDialGrammar As String
    ''' <summary>
    ''' Non-generic Queue, so each LineEventData structure is boxed on Enqueue and must be cast back
    ''' when dequeued.
    ''' </summary>
    Private mLineEventQueue As Queue

    Enum VR_Mode_for_Dequeue
        ''' <summary>
        ''' Unknown or off (Use for digits by set digs, etc.)
        ''' </summary>
        ''' <remarks></remarks>
        Unknown_or_Off = 0
        Confirm = 1
        Command = 2
    End Enum

    ''' <summary>
    ''' Each phrase's VAL is the phone type's base offset plus the contact's position in the address
    ''' book, so a recognised VAL identifies both the contact and which number to dial. For example,
    ''' the third contact's work number gets VC_DIAL_START_B + 3.
    ''' </summary>
    Sub BuildDialCommands()
        Dim sb As New StringBuilder 'used to store this xml element
        '<P><L><P>dial</P><P>call</P><P>phone</P></L><L><P PROPNAME="NUMBER" VAL="100000">Aunt May</P></L></P>
        Dim nNames As Integer   'number of names we found
        Dim isokay As Boolean, cName As String = "", vDTMF As grammar_dtmf
        ' One base offset per phone field, so numbers for the same contact differ only by base.
        Dim dbase_offset_home As Integer = VC_DIAL_START
        Dim dbase_offset_work As Integer = VC_DIAL_START_B
        Dim dbase_offset_cell As Integer = VC_DIAL_START_C
        Dim dbase_offset_home2 As Integer = VC_DIAL_START2
        Dim dbase_offset_work2 As Integer = VC_DIAL_START_B2
        Dim dbase_offset_cell2 As Integer = VC_DIAL_START_C2

        Dim overall_contact_index As Integer
        ' SortedList.Add throws on a key already present, which is how duplicate spoken names are
        ' detected below.
        Dim dup_checker As New SortedList 'Holds only uniques

        overall_contact_index = 0
        sb.Append("<P><L><P>dial</P><P>call</P></L><L>" & vbCr & vbLf)
        For Each a As clsContact In PhoneApp.AddressBook
            ' Incremented before the flag test, so contacts that are skipped still consume an
            ' index and later contacts keep stable VAL numbers.
            overall_contact_index += 1 'So each contact gets a unique number
            ' Only contacts with bit 1 of flags set produce voice-dial phrases.
            If (a.flags And 1) Then
                If a.home_phone.Trim <> "" Then
                    cName = a.First & " " & a.Last
                    cName = PhoneUtil.FixCIDName(cName).Trim
                    If cName <> "" Then
                        Try
                            ' A second contact producing the same normalised name throws here and
                            ' is skipped, so only the first one added is dialable by voice.
                            dup_checker.Add(cName, cName)
                            isokay = True
                        Catch ex As Exception
                            isokay = False
                            If gDetailedLogging Then WriteMon("HSPhone", "Warning, dial voice command not added, name already exists " & cName, "", 0, "", 0, True)
                        End Try

                        If isokay Then
                            ' SecurityElement.Escape replaces XML-special characters such as & and
                            ' < so a contact name cannot break the grammar markup.
                            sb.Append("<P PROPNAME=""NUMBER"" VAL=""" & Convert.ToString(dbase_offset_home + overall_contact_index) & """>" & System.Security.SecurityElement.Escape(cName) & "</P>" & vbCr & vbLf)
                            nNames = nNames + 1
                            If gDetailedLogging Then WriteMon("HSPhone", "Adding DIAL VC: " & cName, "", 0, "", 0, True)
                        End If
                    End If
                End If

                If a.home_phone_2.Trim <> "" Then
                    cName = a.First & " " & a.Last & " at the second home number"
                    cName = PhoneUtil.FixCIDName(cName).Trim
                    If cName <> "" Then
                        Try
                            dup_checker.Add(cName, cName)
                            isokay = True
                        Catch ex As Exception
                            isokay = False
                            If gDetailedLogging Then WriteMon("HSPhone", "Warning, dial voice command not added, name already exists " & cName, "", 0, "", 0, True)
                        End Try
                        If isokay Then
                            sb.Append("<P PROPNAME=""NUMBER"" VAL=""" & Convert.ToString(dbase_offset_home2 + overall_contact_index) & """>" & System.Security.SecurityElement.Escape(cName) & "</P>" & vbCr & vbLf)
                            nNames = nNames + 1
                            If gDetailedLogging Then WriteMon("HSPhone", "Adding DIAL VC: " & cName, "", 0, "", 0, True)
                        End If
                    End If
                End If

                If a.business_phone.Trim <> "" Then
                    cName = a.First & " " & a.Last & " at work"
                    cName = PhoneUtil.FixCIDName(cName).Trim
                    If cName <> "" Then
                        Try
                            dup_checker.Add(cName, cName)
                            isokay = True
                        Catch ex As Exception
                            isokay = False
                            If gDetailedLogging Then WriteMon("HSPhone", "Warning, dial voice command not added, name already exists " & cName, "", 0, "", 0, True)
                        End Try
                        If isokay Then
                            sb.Append("<P PROPNAME=""NUMBER"" VAL=""" & Convert.ToString(dbase_offset_work + overall_contact_index) & """>" & System.Security.SecurityElement.Escape(cName) & "</P>" & vbCr & vbLf)
                            nNames = nNames + 1
                            If gDetailedLogging Then WriteMon("HSPhone", "Adding DIAL VC: " & cName, "", 0, "", 0, True)
                        End If
                    End If
                End If

                If a.business_phone_2.Trim <> "" Then
                    cName = a.First & " " & a.Last & " at the second work number"
                    cName = PhoneUtil.FixCIDName(cName).Trim
                    If cName <> "" Then
                        Try
                            dup_checker.Add(cName, cName)
                            isokay = True
                        Catch ex As Exception
                            isokay = False
                            If gDetailedLogging Then WriteMon("HSPhone", "Warning, dial voice command not added, name already exists " & cName, "", 0, "", 0, True)
                        End Try
                        If isokay Then
                            sb.Append("<P PROPNAME=""NUMBER"" VAL=""" & Convert.ToString(dbase_offset_work2 + overall_contact_index) & """>" & System.Security.SecurityElement.Escape(cName) & "</P>" & vbCr & vbLf)
                            nNames = nNames + 1
                            If gDetailedLogging Then WriteMon("HSPhone", "Adding DIAL VC: " & cName, "", 0, "", 0, True)
                        End If
                    End If
                End If

                If a.cell_phone.Trim <> "" Then
                    cName = ""
                    ' First and last are joined only when present, so a contact with no first name
                    ' yields "Smith's cell phone" rather than a leading space; FixCIDName then
                    ' title-cases it to "Smith's Cell Phone".
                    If a.First <> "" Then cName = a.First & " "
                    If a.Last <> "" Then cName &= a.Last
                    cName = cName & "'s cell phone"
                    cName = PhoneUtil.FixCIDName(cName).Trim
                    If cName <> "" Then
                        Try
                            dup_checker.Add(cName, cName)
                            isokay = True
                        Catch ex As Exception
                            isokay = False
                            If gDetailedLogging Then WriteMon("HSPhone", "Warning, dial voice command not added, name already exists " & cName, "", 0, "", 0, True)
                        End Try
                        If isokay Then
                            sb.Append("<P PROPNAME=""NUMBER"" VAL=""" & Convert.ToString(dbase_offset_cell + overall_contact_index) & """>" & System.Security.SecurityElement.Escape(cName) & "</P>" & vbCr & vbLf)
                            nNames = nNames + 1
                            If gDetailedLogging Then WriteMon("HSPhone", "Adding DIAL VC: " & cName, "", 0, "", 0, True)
                        End If
                    End If
                End If


                If a.cell_phone_2.Trim <> "" Then
                    cName = ""
                    If a.First <> "" Then cName = a.First & " "
                    If a.Last <> "" Then cName &= a.Last
                    cName = cName & "'s second cell phone"
                    cName = PhoneUtil.FixCIDName(cName).Trim
                    If cName <> "" Then
                        Try
                            dup_checker.Add(cName, cName)
                            isokay = True
                        Catch ex As Exception
                            isokay = False
                            If gDetailedLogging Then WriteMon("HSPhone", "Warning, dial voice command not added, name already exists " & cName, "", 0, "", 0, True)
                        End Try
                        If isokay Then
                            sb.Append("<P PROPNAME=""NUMBER"" VAL=""" & Convert.ToString(dbase_offset_cell2 + overall_contact_index) & """>" & System.Security.SecurityElement.Escape(cName) & "</P>" & vbCr & vbLf)
                            nNames = nNames + 1
                            If gDetailedLogging Then WriteMon("HSPhone", "Adding DIAL VC: " & cName, "", 0, "", 0, True)
                        End If
                    End If
                End If
            End If
        Next a

        ' Nonzero nNames converts to True; with no phrases added, the whole RULE 200000 is
        ' omitted, but the DTMF rule below is still appended.
        If nNames Then
            sb.Append("</L></P>")
            mDialGrammar = mDialGrammar & vbCr & vbLf & "<RULE ID=""200000"" TOPLEVEL=""ACTIVE"">" & vbCr & vbLf
            mDialGrammar = mDialGrammar & sb.ToString
            mDialGrammar = mDialGrammar & "</RULE>" & vbCr & vbLf
        End If

        ' Adds a grammar for the word "dial" followed by one or more spoken digits, so numbers not
        ' in the address book can still be dialled.
        vDTMF = BuildDTMFGrammar("dial (1|2|3|4|5|6|7|8|9|0)+", True, "", True, VC_DIALRAW_START)
        mDialGrammar = mDialGrammar & vbCr & vbLf & vDTMF.closerule
        mDialGrammar = mDialGrammar & vbCr & vbLf & vDTMF.digitsrule
    End Sub ' BuildDialCommands

    ''' <summary>
    ''' Returns the 1-based index-th field of st split on sep, or "" when there are fewer fields.
    ''' For example, MidString("a,b,c", 2, ",") finds the first comma at 2, advances start to 3,
    ''' finds the comma at 4 and returns "b". Index 3 leaves the loop with start = 5 and returns
    ''' Mid(st, 5), which is "c".
    ''' </summary>
    Public Function MidString(ByVal st As String, ByVal index As Integer, ByVal sep As String) As String
        Dim pos As Integer, count As Integer, start As Integer
        Dim result As String = ""
        ' Any runtime error is ignored and execution continues with the next statement, so bad
        ' input yields a partial or empty result rather than an exception.
        On Error Resume Next
        start = 1
        count = 1
        Do
            pos = InStr(start, st, sep)
            If pos = 0 Then Exit Do
            If count = index Then
                MidString = Mid(st, start, pos - start)
                Exit Function
            End If
            count += 1
            start = pos + 1
        Loop
        ' Handles the last field, which has no trailing separator.
        If count = index Then
            result = Mid(st, start)
        Else
            result = ""
        End If
        MidString = result
    End Function

    ''' <summary>
    ''' Normalises a caller-ID or contact name. Commas become spaces, double quotes are dropped,
    ''' runs of spaces collapse to one, and each word is lower-cased with its first letter
    ''' upper-cased. For example, " SMITH,JOHN " becomes "Smith John", and an empty input returns
    ''' "".
    ''' </summary>
    Public Function FixCIDName(ByVal st As String) As String
        Dim s As String = ""
        FixCIDName = ""
        If Len(st) <> 0 Then
            s = st
            s = s.Trim
            s = Replace(s, ",", " ")
            s = Replace(s, """", "")
            Dim i As Integer
            ' Splitting on a single space leaves empty entries wherever spaces were repeated; the
            ' check below drops them.
            Dim words() As String = Split(s, " ")
            s = ""
            For i = 0 To UBound(words)
                words(i) = words(i).Trim
                If words(i) <> "" Then
                    words(i) = words(i).ToLower
                    ' The Mid statement overwrites the first character in place, giving title case
                    ' for that word.
                    Mid(words(i), 1, 1) = Mid(words(i), 1, 1).ToUpper
                    words(i) = words(i).Trim
                    If s = "" Then
                        s = words(i)
                    Else
                        s = s & " " & words(i)
                    End If
                End If
            Next
            FixCIDName = s
        End If
    End Function

    ''' <summary>
    ''' Returns each character of CleanNum's result followed by a space, so a cleaned "555" becomes
    ''' "5 5 5 ". The loop count comes from the raw num's length, and Mid returns "" past the end of
    ''' cleaned.
    ''' </summary>
    Public Function MakeNumSpeakable(ByVal num As String) As String
        Dim i As Integer
        Dim spoken As String = ""
        Dim cleaned As String = ""
        MakeNumSpeakable = ""
        cleaned = CleanNum(num, False, False)
        For i = 1 To Len(num)
            spoken &= Mid(cleaned, i, 1)
            spoken &= " "
        Next
        MakeNumSpeakable = spoken
    End Function

    Enum answer_mode_values
        ANSWER_MODE_RINGS = 1
        ANSWER_MODE_CID_ONLY = 2
        ANSWER_MODE_INTERNAL = 3
        ANSWER_MODE_DISABLED = 4
        ANSWER_MODE_ENABLED = 5
        ANSWER_MODE_TEST = 6
    End Enum

    Enum event_values
        EV_FIRST_RING_EXTERNAL = 0
        EV_EACH_RING_EXTERNAL = 1
        EV_CID_AVAILABLE = 2
        EV_ON_CONNECTION_EXTERNAL = 3
        EV_ON_CONNECTION_INTERNAL = 4
        EV_ON_ANY_MESSAGE_LEFT = 5
        EV_ON_ANY_MESSAGES_READ = 6
        EV_OFF_HOOK = 7
        EV_ON_HOOK = 8
        EV_ON_CALL_END = 9
        EV_DTMF_DETECTED = 10
        EV_DIALED_NUMBER = 11 ' The phone dialed a number
    End Enum


    Enum line_status_values
        LINE_IDLE
        LINE_OFFERING
        LINE_RINGING
        LINE_CONNECTED
        LINE_INACTIVE
        LINE_BUSY
        LINE_INUSE
        LINE_TIMEOUT
        LINE_ERROR
        LINE_DIALING
        LINE_REORDER
        LINE_RESETTING
        LINE_NOT_CONNECTED
    End Enum

    ' Flags in the info_element element
    Enum cid_flags_values
        LINECALLPARTYID_BLOCKED = 1       ' Caller has blocked their number or name
        LINECALLPARTYID_OUTOFAREA = 2     ' Caller called from an out-of-area location
        LINECALLPARTYID_NAME = 4          ' Name was gotten
        LINECALLPARTYID_ADDRESS = 8       ' Number was gottn
        LINECALLPARTYID_PARTIAL = 16      ' Number was only partially supplied
        LINECALLPARTYID_UNKNOWN = 32      ' The source of the info reveals nothing about the caller number or name
        LINECALLPARTYID_UNAVAIL = 64      ' Delayed retrieval of number and/or name may get the info
    End Enum

    Public Structure cidtype
        Dim flags As cid_flags_values
        Dim Name As String
        Dim Number As String
        Dim handled As Boolean
        Dim got_event As Integer
        Dim adbFirst As String
        Dim adbLast As String
        Dim adbCompany As String
    End Structure

    Private Enum line_event_type
        EV_RING = 1
        EV_CALLER_ID = 2
        EV_CONNECTED = 3
        EV_DISCONNECTED = 4
        EV_DTMF = 5
        EV_RECOGNITION = 6
        EV_FALSE_RECOGNITION = 7
        EV_HYPOTHESIS = 8
        EV_SPEAK_DONE = 9
        EV_PLAY_DONE = 10
        EV_RECORD_DONE = 11
        EV_TIMEOUT = 12
        EV_ERROR = 13
        EV_MAX_LENGTH = 14
    End Enum

    Private Structure LineEventData
        Dim ev_type As line_event_type
        Dim text As String
        Dim value As Integer
        Dim cid_name As String
        Dim cid_number As String
        Dim digits As String
        Dim phrase As String
        Dim reco_result As SpeechLib.ISpeechRecoResult
    End Structure


    ''' <summary>
    ''' Sends each character of digits in order as a tone of the given duration. A 50 ms gap
    ''' separates consecutive tones, with none after the last one.
    ''' </summary>
    Public Sub SendTones(ByVal digits As String, ByVal duration As Integer)
        Dim i As Integer
        Dim ticky As New Stopwatch

        Try

            For i = 1 To Len(digits)
                gdriver.SendTone(Mid(digits, i, 1), duration)
                If i < Len(digits) Then
                    ticky.Reset()
                    ticky.Start()
                    ' Busy-waits on the stopwatch without sleeping, so the thread is occupied for
                    ' the whole gap.
                    Do Until ticky.ElapsedMilliseconds >= 50
                    Loop
                    ticky.Stop()
                End If
            Next

        Catch ex As Exception
            ' An exception stops the loop, so the remaining digits are not sent and the error is
            ' only logged.
            WriteMon("Error", "Program error in SendTones: " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub ' sendtones


    ''' <summary>
    ''' Runs when modem_hspci raises EVMaxLength and only records the event on mLineEventQueue. The
    ''' string fields are set to "" so readers of the dequeued structure do not meet Nothing in
    ''' them.
    ''' </summary>
    Private Sub modem_hspci_EVMaxLength() Handles modem_hspci.EVMaxLength
        Dim ev As LineEventData
        Try
            ev.phrase = ""
            ev.digits = ""
            ev.cid_name = ""
            ev.cid_number = ""
            ev.text = ""
            ev.reco_result = Nothing
            ev.ev_type = line_event_type.EV_MAX_LENGTH
            mLineEventQueue.Enqueue(ev)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing on internal calls. Otherwise it tells the caller the recording ended, waits for
    ''' each phrase to finish, and sets mHangUpAfterMaxLength instead of hanging up directly.
    ''' </summary>
    Private Sub OnMaxLengthReached()
        'VR: hspci got the max length on a message
        If gInternalCall = False Then
            If gDetailedLogging Then WriteMon("HSPhone", "Maximum recording time exceeded, hanging up.", "", 0, "", 0, True)
            Speak("Your message was too long and the recording has ended.")
            SpeakWait()
            Speak(mParentApp.gExtExitPhrase)
            SpeakWait()
            mHangUpAfterMaxLength = True
        End If
    End Sub


    ''' <summary>
    ''' Waits by sleeping in 10 ms slices and pumping the message loop between them, so the UI keeps
    ''' responding. Time is counted by slices, not measured, so 25 ms runs three slices (about 30
    ''' ms), and zero or negative input still waits one slice.
    ''' </summary>
    Public Sub WaitMS(ByVal millisecs As Integer)
        Dim exit_time As Integer = 0
        Do
            Threading.Thread.Sleep(10)
            Application.DoEvents()
            exit_time = exit_time + 10
            If exit_time >= millisecs Then
                Exit Do
            End If
        Loop
    End Sub ' waitms


    Private Structure SpeechToWaveParams
        Dim cancel_on_digit As Boolean
        Dim saynum1 As Integer
        Dim saynum2 As Integer
        Dim saynum3 As Integer
    End Structure
End Class
