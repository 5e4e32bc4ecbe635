Imports System.IO.Ports
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Partial Public Class hspLine
    'additions for error message
    Dim gVRModeForDequeue As VR_Mode_for_Dequeue
    Dim gApp As PhoneApp
    Dim gWavFilename As String 'the current file to record to
    Dim gMbox As clsMailbox 'the current record mailbox to put messages in
    Dim gSkipCalled As Boolean
    Dim gStopRunningScript As Boolean 'boolean to stop the current script
    Dim gContact As clsContact 'contact for the current call
    Dim gScriptLine As Integer
    Dim gScripts() As String 'the current script, in an array of lines
    Dim gCurScript As String 'name of the current script
    Dim gInternalPlayOn As Boolean
    Dim gRecordPosition As Integer
    Dim gCallControlState As CallControlState
    Dim gCurMessage As clsMessageFile
    Dim gRings As Boolean

    Public Function CleanNum(ByVal sNumber As String, ByVal add_areacode As Boolean, ByVal KeepWildcards As Boolean) As String
        'checks the first character of the number for a valid character, then removes unwanted
        'formatting characters from the number.  If add_areacode is true and the line has a
        'local area code defined, any 7 digit (local) phone numbers are returned with the local
        'area code in front.
        Dim c As String = "" 'temp
        If String.IsNullOrEmpty(sNumber) Then
            CleanNum = "" 'return null string
            Exit Function
        Else
            sNumber = sNumber.Trim
            If IsNumeric(Mid(sNumber, 1, 1)) Or (Mid(sNumber, 1, 1) = "*") Or (Mid(sNumber, 1, 1) = "#") Or (Mid(sNumber, 1, 1) = "+") Or (Mid(sNumber, 1, 1) = "?") Or (Mid(sNumber, 1, 1) = "@") Or (Mid(sNumber, 1, 1) = "(") Then
                c = sNumber 'sNumber starts with a valid character
                c = Replace(c, "(", "")
                c = Replace(c, ")", "")
                c = Replace(c, "-", "")
                c = Replace(c, " ", "")
                c = Replace(c, ",", "")
                c = Replace(c, "+", "")
                If KeepWildcards = False Then
                    c = Replace(c, "@", "")
                    c = Replace(c, "?", "")
                End If
                'now insert area code if needed 
                If add_areacode = True AndAlso Len(c) = 7 AndAlso gApp.gLocalAC <> "" Then
                    'add area code
                    c = gApp.gLocalAC & c
                End If
            Else
                Return ""
            End If
            Return c
        End If
    End Function

    Public Function ComparePhoneNumber(ByVal num_incoming As String, ByVal num_Directory As String) As Boolean
        'compares a number from a CID to a number in the phone directory
        'question marks are wildcards @ is a space holder 
        ' ? means wildcard
        '@ means skip the beginning this many numbers   if the first digit is a question mark, then it uses as many digits as it can
        Dim InDt As String = ""
        Dim Indic As String = ""
        If (String.IsNullOrEmpty(num_incoming) Or (String.IsNullOrEmpty(num_Directory))) = True Then Return False
        ' we'll default to looking for an exact match
        InDt = CleanNum(num_incoming, False, False)
        Indic = CleanNum(num_Directory, False, False)
        ' try exact match to start.  If that equates then move on.  If not then we'll handle wildcards later.
        Dim ntmp As Boolean = False
        If InDt.Length >= 7 And Indic.Length >= 7 Then 'default 7 char compare
            If Right(InDt, 7) = Right(Indic, 7) Then ntmp = True
        End If
        ' With 10 or more digits on both sides this result replaces the 7-digit one, so
        ' "6661234567" and "5551234567" do not match even though their last 7 digits do.
        If InDt.Length >= 10 And Indic.Length >= 10 Then 'ten character compare
            ntmp = False
            If Right(InDt, 10) = Right(Indic, 10) Then ntmp = True
        End If
        InDt = CleanNum(num_incoming, False, False)
        ' The directory number is cleaned again with wildcards kept. The exact-match result above
        ' was computed with them stripped, and it is used only when no wildcard is present.
        Indic = CleanNum(num_Directory, False, True) ' don't clean out wildcards
        If Not Indic.Contains("@") And Not Indic.Contains("?") Then
            Return ntmp ' no wildcards so answer is from exact match
        End If
        If Indic.Contains("@") Or Indic.Contains("?") Then
            ' need to look deeper if we have wildcards
            If Indic.Length = 1 Then Return False ' only one character and it's a wildcard then nothing to compare.  Outbound call won't have wildcards 
            Dim tmp1 As String = ""
            Dim tmp2 As String = ""
            Dim ha As Integer = InStr(Indic, "@")
            Dim hq As Integer = InStr(Indic, "?")
            Dim a1 As Boolean = False
            Dim q1 As Boolean = False
            ' A leading @ compares the rest of the entry against the end of the incoming number.
            ' For example, "@1234567" matches "5551234567".
            If ha = 1 Then a1 = True 'starts with substitution
            ' An @ after the first character compares the digits before it against the start of
            ' the incoming number. For example, "555@" matches any number that begins with 555.
            If ha > 1 Then q1 = True 'has a substituion and a wilcard
            If a1 = True Then
                tmp1 = Mid(Indic, 2)
            End If
            If q1 = True Then
                tmp1 = Mid(Indic, 1, ha - 1)
            End If
            If (q1 = True Or a1 = True) And String.IsNullOrEmpty(tmp1) = True Then Return False
            If a1 = True Then
                tmp2 = Right(InDt, tmp1.Length)
            End If
            If q1 = True Then
                tmp2 = Mid(InDt, 1, tmp1.Length)
            End If
            If (q1 = True Or a1 = True) And tmp1 = tmp2 Then Return True 'exact match is ok
            ' InStr returns 0 when there is no "?", so this tests for a missing wildcard. An @
            ' entry that failed its prefix or suffix match fails here.
            If hq = Nothing Then Return False 'no extra to compare because at start was a substitution and no wildcard
            ' With no @, the whole entry and the whole incoming number are compared.
            If String.IsNullOrEmpty(tmp1) = True Then
                tmp1 = Indic
                tmp2 = InDt
            End If
            ' tmp1 and tmp2 are now the entries to compare. tmp1 has the ? marks and tmp2 their substitutions
            ' we'll compare from their end.  L is how far the question marks go. That's the max comparison length we need.
            Dim L As Integer = tmp1.Length
            If tmp2.Length < L Then L = tmp2.Length 'shortest length is the max comparison len
            ' The backward compare covers at most 7 characters, or 10 when both sides have at
            ' least 10, and never more than the shorter string. For example, "555???4567" against
            ' "5551234567" checks all 10 positions and skips the three "?".
            If tmp1.Length >= 10 And tmp2.Length >= 10 Then
                If L > 10 Then L = 10
            Else
                If L > 7 Then L = 7
            End If
            Dim ok As Boolean = True 'very optimistic
            For i = tmp1.Length To tmp1.Length - L + 1 Step -1
                If Not Mid(tmp1, i, 1) = "?" Then ' ? is a wildcard or if it matches then move on
                    ' The two strings are aligned at their right ends. Since L never exceeds
                    ' tmp2's length, k stays at 1 or more.
                    Dim k As Integer = i + tmp2.Length - tmp1.Length 'same place in tmp2 counted from the end
                    If Not Mid(tmp1, i, 1) = Mid(tmp2, k, 1) Then
                        ok = False ' not a match moving backwards and we have to move on, then no match for these two numbers
                        Exit For
                    End If
                End If
            Next i
            If ok = True Then Return True 'compare completed here and all but ? matched. if not then fall through to the end of the function and say no match
        End If ' end of compares with wildcards so fall through
        Return False 'if not all the compares tests before were successful then fail so we get here
    End Function

    Private Function ReplaceAllVariables(ByVal AtDx As String, ByVal cmd_parms As String, ByVal external_parms As String, Optional ByVal add_space As Boolean = False) As String
        'AtDx - the @x piece of the message or $X piece or $rx piece or ...
        'cmd_parms - the parameters after the :
        'external_parms - the incoming parameters from the script line
        Dim pos As Integer
        ' With both pieces empty, the result is either the external parameters followed by a
        ' space, or a single space.
        If Len(AtDx & cmd_parms) = 0 Then
            If add_space = True Then
                ReplaceAllVariables = external_parms & " "
                Exit Function
            Else
                ReplaceAllVariables = " "
                Exit Function
            End If
        End If
        ' " from " and the external parameters are appended only when add_space is set and the
        ' external parameters are non-empty.
        If Len(external_parms) = 0 Or add_space = False Then
            ReplaceAllVariables = AtDx & " " & cmd_parms & " "
            Exit Function
        Else
            ReplaceAllVariables = AtDx & " " & cmd_parms & " from " & external_parms & " "
        End If
    End Function

    Public Function FormatPhoneNumber(ByVal num1 As String) As String
        'returns a formatted US telephone number
        Dim tmp2 As String = "" 'divided pieces
        Dim tmp3 As String = "" 'divided pieces
        Dim tmp4 As String = "" 'divided pieces
        Dim FormattedNumber As String = ""
        Dim CleanedNumber As String = ""
        On Error Resume Next
        ' The local area code is added here, so a 7-digit number comes out in the 10-digit form.
        num1 = CleanNum(num1, True, False) 'remove get rid of dashes/paranthesis ect
        ' CleanNum already returns "" for an invalid first character. Numbers starting with #, ?
        ' or @ are returned cleaned but unformatted.
        If Not IsNumeric(Mid(num1, 1, 1)) And Not (Mid(num1, 1, 1) = "*") Then 'Removed the "(" from condition so as not to strip
            'off text substitution parens to get us back to anonymous for (unknown) 
            Return num1 'do not try to format numbers that are not entirely numeric!
        End If
        CleanedNumber = num1
        ' This local variable hides the Len function, so lengths below must use the fully
        ' qualified Microsoft.VisualBasic.Strings.Len.
        Dim Len As Integer = Microsoft.VisualBasic.Strings.Len(CleanedNumber) 'get length
        If Len = 0 Then Return "" 'nothing left to do here
        If Microsoft.VisualBasic.Strings.Len(CleanedNumber) >= 10 Then
            ' Digits are taken from the right end. For example, "15551234567" becomes
            ' "1-555-123-4567", and an 8-digit "12345678" becomes "1-234-5678".
            tmp2 = Mid(CleanedNumber, Len - 3, 4) 'service num
            tmp3 = Mid(CleanedNumber, Len - 6, 3) 'Interchange
            tmp4 = Mid(CleanedNumber, Len - 9, 3) 'areacode
            FormattedNumber = FormattedNumber & tmp4 & "-" & tmp3 & "-" & tmp2 'put all together
            If Microsoft.VisualBasic.Strings.Len(CleanedNumber) > 10 Then
                'If there is more than 10 digits then add on the rest
                FormattedNumber = Mid(CleanedNumber, 1, Microsoft.VisualBasic.Strings.Len(CleanedNumber) - 10) & "-" & FormattedNumber
            End If
        ElseIf Microsoft.VisualBasic.Strings.Len(CleanedNumber) >= 7 Then
            tmp2 = Mid(CleanedNumber, Len - 3, 4) 'service num
            tmp3 = Mid(CleanedNumber, Len - 6, 3) 'Interchange
            'area code (local) isn't required for a 7 digit number formatting
            FormattedNumber = tmp3 & "-" & tmp2 'put all together
            If Microsoft.VisualBasic.Strings.Len(CleanedNumber) > 7 Then
                'If there is more than 7 digits then add on the rest
                FormattedNumber = Mid(CleanedNumber, 1, Microsoft.VisualBasic.Strings.Len(CleanedNumber) - 7) & "-" & FormattedNumber
            End If
        Else
            FormattedNumber = CleanedNumber
        End If
        Return FormattedNumber
    End Function

    Public Function RemoveAreaCode(ByVal num As String) As String
        Dim i As Integer
        Dim nd As Integer
        Dim p As String
        If gApp.gLocalAC = "" Then
            Return num 'do nothing
        End If
        i = Len(num)
        nd = 0
        ' The scan runs from the end and counts digits only, so delimiters do not count. After the
        ' 7th digit it steps back over delimiters to the last digit of the area code.
        Do While i > 0
            If IsNumeric(Mid(num, i, 1)) = True Then
                nd = nd + 1 'count each number seen
                If nd = 7 Then
                    i -= 1
                    Do While i > 0 'go past any delimiter in front of this number
                        If IsNumeric(Mid(num, i, 1)) = True Then Exit Do
                        i -= 1
                    Loop
                    If i = 0 Then Exit Do 'no area code in front of the number
                    'at this point the area was parsed but now we need to remove it if it's the local area code.
                    i = i - 2 'first digit of area code
                    If i > 0 Then
                        p = Mid(num, i, 3)
                        If p = gApp.gLocalAC Then 'remove area code
                            ' The Mid statement overwrites in place, so the string keeps its
                            ' length. For example, "555-123-4567" with local code 555 becomes
                            ' "----123-4567".
                            Mid(num, i, 3) = "---" '3 dashes or same as #letters in areacode
                            Exit Do 'we're done looking
                        Else
                            Exit Do 'we're done looking
                        End If
                    Else 'just leave it alone
                        Exit Do
                    End If
                End If
            End If
            i -= 1
        Loop
        Return num
    End Function

    Public Function ProcessText(ByVal txt As String) As String
        'processes text and substitutes words for @, *, # 
        If IO.File.Exists(txt.Trim) Then 'ensure to not read and replace wavs (file names)
        Else
            txt = Replace(txt, "@", " at ")
            txt = Replace(txt, "*", " star ")
            txt = Replace(txt, "#", " pound ")
        End If
        Return txt
    End Function

    Public Sub ScriptFinished(ByVal scrname As String)
        ' The name compare ignores case.
        If LCase(scrname) = LCase(gCurScript) Then gCurScript = ""
    End Sub

    Private Sub ProcessLine(ByVal line As Integer)
        Dim tmpline As String = "" 'this is the current line retrieved from the scripts collection.
        Try
            ' A non-empty gCurScript means another script is still running. The line is not
            ' processed, and it will be retried later.
            If gCurScript <> "" Then 'we are waiting for a trigger to end a speak or wav affect 
                gVRModeForDequeue = VR_Mode_for_Dequeue.Unknown_or_Off
                Exit Sub
            End If
            ' While speech or a non-looping wav plays, playback is reported as complete and this
            ' line waits, unless the play was started internally. A pending skip also stops
            ' processing here.
            If ((gdriver.IsSpeaking Or (gdriver.IsPlayingWav And (Not gdriver.IsWaveLooping))) And (Not gInternalPlayOn)) Or gSkipCalled Then
                gCallControlState.PlayPercent = 100
                SetplayWaiting100percent(100)
                Exit Sub
            End If
            Err.Clear()
            Try
                ' An index past the end of gScripts lands in the Catch and stops the script.
                tmpline = gScripts(line)
            Catch exa As Exception
                WriteMon("Error", "Parse error in script, possible end of file, line: " & (gScriptLine - 1).ToString, "", 0, "", 0, True)
                gStopRunningScript = True
                Exit Sub
            End Try
            If tmpline Is Nothing Then SkipLine() : Exit Sub
            tmpline = tmpline.Trim
            If tmpline = "" Then
                SkipLine()
            ElseIf Mid(tmpline, 1, 1) = "#" Then 'it's a comment
                SkipLine()
            Else
                DoProcess(tmpline, 0)
            End If
        Catch ex As Exception
            WriteMon("Error", "In ProcessLine: " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    Private Sub SetupRecord(ByVal mbox As clsMailbox)

        Dim n As String = ""
        Dim name As String = ""
        gRings = False
        Try
            n = CleanNum(gCIDInfo.Number, False, False)
            ' "NoCID" is stored when the caller number is missing or cleans to nothing.
            If n = "" Then n = "NoCID"
            name = gCIDInfo.Name
            name = Replace(name, "_", " ")
            name = Replace(name, "*", "") 'remove asterisks
            ' The contact's name is used only when the caller ID gives no name.
            If name = "" AndAlso Not gContact Is Nothing Then name = gContact.First & " " & gContact.Last
            'We make a new file now because here we decide
            'to answer and start a message recording for the call.
            gCurMessage = gPhoneApp.NewMessageFilename()
            gCurMessage.MailboxName = mbox.username
            gCurMessage.CIDName = name
            gCurMessage.CIDNumber = n
            gCurMessage.HasBeenRead = False
            gCurMessage.LineNum = gLineNumber
            If gDetailedLogging Then
                WriteMon("HSPhone", "SetupRecord->File: " & gPhoneApp.gMessagesPath & gCurMessage.FileName & ", CID:" & gCurMessage.CIDName & "/" & gCurMessage.CIDNumber, "", 0, "", 0, True)
            End If
            StartRecord(mbox, gPhoneApp.gMessagesPath & gCurMessage.FileName)
        Catch ex As Exception
            WriteMon("Error", "In SetupRecord: " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    Private Sub StartRecord(ByVal mbox As clsMailbox, ByVal fname As String)
        On Error Resume Next
        ' The mailbox is set before recording starts, so the new message is filed in it. With On
        ' Error Resume Next, recording is still tried if logging fails.
        gMbox = mbox
        WriteMon("Phone Line " & gLineNumber.ToString, "Starting recording to file: " & fname, "", 0, "", 0, True)
        StartRecordingRaw(fname)
    End Sub

    Public Sub StartRecordingRaw(ByVal fname As String)
        On Error GoTo ErrorHandler
        gWavFilename = fname
        ' The record position restarts at 0 for each new file.
        gRecordPosition = 0
        Select Case gModemType
            Case hspenum_modemtypes.Digium2
                ' The speakerphone is turned on for the recording only on external calls, and only
                ' when gSPWithMessage is 1. In every other case it is turned off.
                If Not gInternalCall And gSPWithMessage = 1 Then
                    gdriver.EnableSpeakerPhone()
                    gdriver.ModemOut("ATM2")
                Else
                    gdriver.DisableSpeakerPhone()
                End If
                gdriver.EnableRecordToFile(fname, 1, gApp.gMaxRecordTime)
            Case hspenum_modemtypes.Digium1
                gdriver.EnableRecordToFile(fname, 2, gApp.gMaxRecordTime)
            ' Other modem types record nothing, but gWavFilename and gRecordPosition have already
            ' been reset.
            Case Else
                'nothing
        End Select
        Exit Sub
ErrorHandler:
        WriteMon("Error", "Program Error in StartRecordingRaw: " & Err.Description, "", 0, "", 0, True)
    End Sub

End Class
