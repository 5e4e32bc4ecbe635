Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Text
Imports System.Reflection
Imports Scheduler.Trigger
Imports RssToolkit.Rss
Imports System.Data.SQLite
Imports System.Data

Partial Module VR_Utilities

    ''' <summary>
    ''' Builds one top-level rule with ID index from a voice command. List rules are added to
    ''' mGrammarRuleNames, and rules for numeric alternatives are added to mGrammarRules. Returns ""
    ''' when the command is empty or a parenthesis is unbalanced.
    ''' </summary>
    Friend Function ConvertVcmdToRule(ByRef vcmd As String, ByRef index As Integer, _
                                      ByRef mGrammarRules As System.Text.StringBuilder, ByRef mGrammarRuleNames As String) As String

        Dim tmp As String = ""
        Dim ll As Integer
        Dim v As Short 'variant interferes with character replacement
        Dim s As String = ""
        Dim b, n, k As Integer
        Dim temp As String = ""
        Dim rule As String = ""
        Dim segment() As String
        Dim fixed As String = ""
        Dim cmd As String = ""
        Dim done As Boolean = False

        'do not process if there is no command (happens often in error condition in vrdev commands)

        ConvertVcmdToRule = ""
        If vcmd = "" Then Exit Function

        tmp = vcmd
        tmp = StripVBCRLF(tmp)
        'fix up special characters
        tmp = CleanText(tmp)

        ll = Len(tmp)
        ' The end bound is read once before the loop starts, so ll can be reused as the counter
        ' and every character is visited. Clearing bit 7 maps, for example, code 200 to 72.
        For ll = 1 To ll
            v = Asc(Mid(tmp, ll, 1))
            If (v And 128) <> 0 Then 'make sure hex 80 is turned off... messes with VR
                v = v And Not 128
                Mid(tmp, ll, 1) = Chr(v)
            End If
        Next

        ' Padding the separators lets Split(" ") keep them as separate tokens.
        tmp = tmp.Replace("|", " | ")
        tmp = tmp.Replace(")", " )")
        tmp = tmp.Replace("]", " ]")

        'take care of any option clauses.... make them a list of options/null
        ll = InStr(1, tmp, "(")

        If ll <> 0 Then   'has an option clause
            Do
                b = ll  'beginning point 
                Do
                    n = InStr(b + 1, tmp, ")") 'next ending paren
                    k = InStr(b + 1, tmp, "(") 'next starting paren
                    ' When another "(" opens before the next ")", the search moves past that ")"
                    ' so the closing paren belongs to the outer clause.
                    If (k < n) And (k > b) Then
                        'jump to it
                        b = n + 1
                    Else
                        Exit Do
                    End If
                Loop While n <> 0
                ' No closing paren was found, so the whole command is rejected with an empty
                ' result rather than a partial rule.
                If (n = 0) Then
                    WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & vcmd)
                    ConvertVcmdToRule = ""
                    Exit Function
                End If
                ' The clause, parentheses included, is replaced by the token MakeList returns,
                ' such as "~lisths3!". The token holds no "(", so the search can restart at ll.
                fixed = MakeList(Mid(tmp, ll, n - ll + 1), cmd, mGrammarRules, mGrammarRuleNames)
                tmp = Mid(tmp, 1, ll - 1) & fixed & Mid(tmp, n + 1)
                ll = InStr(ll, tmp, "(")
            Loop While ll <> 0

            segment = tmp.Split(" ")
            temp = ""
            For ll = 0 To UBound(segment)
                ' A word starting with a digit goes to ConvertNumber. Other words get their "*"
                ' and "+" marks turned into repeat markers.
                If IsNumeric(Mid(segment(ll), 1, 1)) Then
                    segment(ll) = ConvertNumber(segment(ll))
                Else
                    segment(ll) = FixRepeat(segment(ll), "*", "[0$]")
                    segment(ll) = FixRepeat(segment(ll), "+", "[1$]")
                    segment(ll) = FixOpt(segment(ll))
                End If
                temp = temp & " " & segment(ll)
            Next
            tmp = temp.Trim

            tmp = FixOpt(tmp)
            ' FixLists runs only on this branch, where MakeList tokens were inserted.
            tmp = FixLists(tmp)

            rule = vbCrLf & "<RULE ID=""" & index.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
            rule = rule & "<P>" & tmp & "</P>" & vbCrLf
            rule = rule & "</RULE>" & vbCrLf
        Else
            'no option clauses, straight forward
            tmp = tmp.Replace(")", "")
            tmp = tmp.Replace("]", "")

            segment = tmp.Split(" ")
            temp = ""
            For ll = 0 To UBound(segment)
                If IsNumeric(Mid(segment(ll), 1, 1)) Then
                    segment(ll) = ConvertNumber(segment(ll))
                Else
                    segment(ll) = FixRepeat(segment(ll), "*", "[0$]")
                    segment(ll) = FixRepeat(segment(ll), "+", "[1$]")
                    segment(ll) = FixOpt(segment(ll))
                End If
                temp = temp & " " & segment(ll)
            Next
            tmp = temp.Trim

            tmp = FixOpt(tmp)
            tmp = "<P>" & tmp & "</P>" & vbCrLf
            rule = vbCrLf & "<RULE ID=""" & index.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
            rule = rule & tmp & vbCrLf
            rule = rule & "</RULE>" & vbCrLf
        End If
        ConvertVcmdToRule = rule
    End Function

    ''' <summary>
    ''' Returns "" when sCommand is Nothing or blank. The tabs added after each CRLF only indent the
    ''' output.
    ''' </summary>
    Friend Function MakeTopRule(ByRef ID As Integer, ByRef sCommand As String) As String

        If sCommand Is Nothing Then
            Return ""
        ElseIf sCommand.Trim = "" Then
            Return ""
        Else

            Dim sb As New System.Text.StringBuilder
            sb.Append(vbCrLf & "<RULE ID=""" & ID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf & vbTab)
            sb.Append(sCommand.Replace(vbCrLf, vbCrLf & vbTab))
            sb.Append("</RULE>" & vbCrLf)
            Return sb.ToString()
        End If

    End Function

    Friend Function MakeList(ByVal cmd As String, ByRef ListName As String, _
                             ByRef mGrammarRules As System.Text.StringBuilder, ByRef mGrammarRuleNames As String) As String
        Dim n As Integer
        Dim value As String = ""
        Dim lst As New System.Text.StringBuilder
        Dim rn As String = ""
        'Build the make list command
        On Error Resume Next

        'Create a unique identifier for the list and the rule name
        rn = "lisths" & mLastListNum.ToString
        mLastListNum += 1
        ListName = rn

        n = 0
        cmd = cmd.Replace("(", " ")
        cmd = cmd.Trim
        cmd = cmd.Replace(")", " ")
        ' Parentheses become spaces and one ")" is appended, so "(on | off)" splits into "on " and
        ' " off)". An empty last alternative such as "(on|)" leaves a lone ")", which ends the
        ' list.
        cmd = cmd.Trim & ")"
        Dim cmds() As String = cmd.Split("|")
        Do While n <= UBound(cmds)
            value = cmds(n)
            If value = "" Then
                'do nothing
            Else
                If value = ")" Then Exit Do 'this is the end of the list
                ' A nonzero position counts as True here, and p is then reused as the word counter
                ' below.
                Dim p As Short = InStr(1, value, ")")
                If p Then
                    value = Mid(value, 1, p - 1)
                End If
                Dim vals() As String = value.Split(" ")
                value = ""
                Dim isMix As Boolean = False
                For p = 0 To UBound(vals)
                    If IsNumeric(Mid(vals(p), 1, 1)) Then
                        vals(p) = ConvertNumber(vals(p))
                        isMix = True
                    Else
                        vals(p) = FixRepeat(vals(p), "*", "[0$]")
                        vals(p) = FixRepeat(vals(p), "+", "[1$]")
                    End If
                    value = value & vals(p) & " "
                Next p
                value = value.Trim
                value = "<P>" & value & "</P>"

                'test for mixed text/numbers
                If isMix Then
                    'add another grammar rule (must be at top level i.e. not nested), 
                    'then add the current value to overall rule and return
                    lst.Append("<RULEREF NAME=""RULELST" & mLastListRuleNum.ToString & """/>" & vbCrLf)
                    ' Alternatives with a number-led word go into their own RULELST rule in
                    ' mGrammarRules, and the list only holds a RULEREF to it.
                    mGrammarRules.Append("<RULE NAME=""RULELST" & mLastListRuleNum.ToString & """>" & vbCrLf & value & "</RULE>" & vbCrLf)
                    mGrammarRules.Append(vbCrLf)  'get a vbcrlf between the grammar rules for viewing purposes
                    mLastListRuleNum += 1
                Else
                    lst.Append(value & vbCrLf)
                End If
            End If
            n += 1
        Loop
        'make the list
        mGrammarRuleNames = mGrammarRuleNames & vbCrLf & "<RULE NAME=""" & rn & """>" & vbCrLf
        mGrammarRuleNames = mGrammarRuleNames & "<L>" & vbCrLf
        mGrammarRuleNames = mGrammarRuleNames & lst.ToString
        mGrammarRuleNames = mGrammarRuleNames & "</L>" & vbCrLf
        mGrammarRuleNames = mGrammarRuleNames & "</RULE>" & vbCrLf

        rn = "~" & rn & "!"
        lst = Nothing
        Return rn
    End Function

    Friend Function MakeRule(ByRef sName As String, ByRef sCommand As String, Optional ByRef Type_String As String = "") As String

        If sCommand Is Nothing Then
            Return ""
        ElseIf sCommand.Trim = "" Then
            Return ""
        ElseIf sName Is Nothing Then
            Return ""
        ElseIf sName.Trim = "" Then
            Return ""
        Else
            ' Because the parameter is ByRef, the caller's Nothing is replaced with "" as well.
            If Type_String Is Nothing Then Type_String = ""

            Dim sb As New System.Text.StringBuilder
            Dim s As String = ""
            Dim tmp As String = ""
            'The incoming sCommand should be in the format: "<P>" & sCommand & "</P>" & vbCrLf
            'We need to strip the <P> & </P> off, because we need to add extra commmands to the incoming sCommand 
            If Type_String.Trim = "" Then
                ' Without Type_String, sCommand is used as it is and must already end in "</P>".
                s = sCommand
            Else
                tmp = sCommand.Replace(vbCrLf, "")
                tmp = tmp.Replace(vbTab, "")
                tmp = tmp.Trim.ToUpper
                If tmp.StartsWith("<P>") And tmp.EndsWith("</P>") Then
                    'ok, make sure that the last instance of </p> is the end because this might have
                    'chained rules that we don't want to modify
                    Dim pos As Integer = sCommand.ToUpper.LastIndexOf("</P>")
                    ' The cut is made at the last </P> so inner </P> tags of chained rules are
                    ' kept. Anything after that tag is dropped, and the code below adds a fresh
                    ' "</P>" and CRLF.
                    tmp = sCommand.Substring(0, pos)
                    pos = InStr(tmp.ToUpper, "<P>")
                    ' This skips the first "<P>", which is three characters long.
                    tmp = Mid(tmp, pos + 3)
                Else
                    tmp = sCommand
                End If
                'Apply the TYPE_STRING property which is used for object timer speech for VR, in particular
                s = "<P PROPNAME=""TYPE_STRING"" VALSTR=""" & Type_String & """>" & tmp & "</P>" & vbCrLf
            End If
            sb.Append("<RULE NAME=""" & sName & """>" & vbCrLf & vbTab)
            sb.Append(s.Replace(vbCrLf, vbCrLf & vbTab))
            'NO need to add the "</P>" since the incoming sCommand already contains it
            sb.Append("</RULE>" & vbCrLf)
            Return sb.ToString()
        End If


    End Function


    Friend Function RuleRef(ByRef RuleName As String) As String

        ' The parameter is ByRef, so a caller's Nothing variable becomes "" too.
        If RuleName Is Nothing Then RuleName = ""

        Return "<RULEREF NAME=""" & RuleName.Trim & """/>"

    End Function

    Friend Function CleanText(ByRef txt As String) As String
        'replace any weird characters

        Dim tmp As String = ""
        tmp = txt
        Dim c, cc As Integer
        Dim words() As String
        Dim done As Boolean = False
        Dim aString As String = ""

        'Do replacements
        tmp = tmp.Replace(" + ", " plus ")
        tmp = tmp.Replace("&", " and ")
        tmp = tmp.Replace("#", " number ")
        tmp = tmp.Replace("@", " at ")
        tmp = tmp.Replace("-", " ")
        tmp = tmp.Replace("=", " equals ")
        tmp = tmp.Replace(":", " ")
        ' Braces become parentheses so they are handled as option clauses.
        tmp = tmp.Replace("{", "(")
        tmp = tmp.Replace("}", ")")
        tmp = tmp.Replace("\", " ")
        tmp = tmp.Replace("%", "percent")
        tmp = tmp.Replace("||", "|")
        tmp = tmp.Replace("!", "")


        'strip out leading and trailing '/'
        If tmp.Trim.StartsWith("/") Then
            c = tmp.IndexOf("/")
            tmp = tmp.Substring(0, c) & tmp.Substring(c + 1)
        End If
        If tmp.Trim.EndsWith("/") Then
            c = tmp.LastIndexOf("/")
            tmp = tmp.Substring(0, c) & tmp.Substring(c + 1)
        End If

        c = 1
        Try
            Do
                c = InStr(c, tmp, "/")
                If (c <> 0) And (c > 1) Then
                    ' A slash that is part of "</" or "/>" markup is kept, and any other slash
                    ' becomes a space.
                    If (Mid(tmp, c - 1, 1) <> "<") And (Mid(tmp, c + 1, 1) <> ">") Then
                        Mid(tmp, c, 1) = " "
                    End If
                    c += 1
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception

        End Try

        'just in case anything was formed by replacing the characters
        tmp = tmp.Replace("  ", " ")

        Try
            Dim changed As Boolean = False
            words = tmp.Split(" ")
            For c = 0 To UBound(words)
                done = True
                If words(c) Is Nothing Then words(c) = ""
                If words(c).Trim = "" Then Continue For
                For cc = 1 To Len(words(c))
                    Dim v As Integer = Asc(Mid(words(c), cc, 1))
                    ' Words made only of the letters A to Z are spelled out, so "TV" becomes "T
                    ' V". Mixed-case words are left as they are.
                    If v < 65 Or v > 90 Then
                        done = False
                        Exit For
                    End If
                Next
                If done = True Then
                    aString = ""
                    For cc = 1 To Len(words(c))
                        aString = aString & Mid(words(c), cc, 1) & " "
                    Next
                    words(c) = aString.Trim
                    changed = True
                End If
            Next
            If changed Then
                tmp = String.Join(" ", words)
            End If
        Catch ex As Exception

        End Try

        CleanText = tmp

    End Function

    Public Sub VoiceCommandEventSimple(command As String, host As String, voice_command As String)

        Dim EV As Classes.EventClass = Nothing
        Dim colEvents As New Collection


        Try
            'first run the events and see what's in the groups
            Dim EventList = EventManager.GetEvents("All Groups", "All Types")
            If (EventList IsNot Nothing) AndAlso (EventList.Count > 0) Then
                For Each EV In EventList
                    Try
                        If EV IsNot Nothing Then
                            ' Event names are matched without regard to case, and every event that
                            ' matches is queued.
                            If UCase(EV.Name) = UCase(command) Then
                                colEvents.Add(EV)
                            End If
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In VoiceCommand: " & ex.Message)
                    End Try
                Next
            End If

        Catch ex As Exception
            WriteMon("Error", "VoiceCommand error, " & ex.Message)
        End Try

        ' Matches are queued only after the scan of the event list has finished.
        For Each EV In colEvents
            Try
                If EV IsNot Nothing Then
                    ' voice_command must be numeric text. Otherwise CInt throws, the error is
                    ' logged, and that event is skipped.
                    EventEnqueue(EV, "Voice Trigger (" & EV.Name & ")", Now, host, CInt(voice_command), CStr(True), False)
                End If
            Catch ex As Exception
                WriteMon("Error", "In VoiceCommand 2: " & ex.Message)
            End Try
        Next


        colEvents = Nothing

    End Sub

    Public Sub VoiceCommandEventCancel(mLastCommand As String, mLastCommandID As Integer, mLastDeviceVR As String, Optional host As String = "")

    End Sub

    ''' <summary>
    ''' Announces the removal of the delayed voice action events for the device matched by the voice command.
    ''' </summary>
    ''' <param name="VCommand">The command that the user spoke.</param>
    ''' <param name="id">The ID of the rule that was matched.</param>
    ''' <param name="phrase">The phrase that was spoken, as specified in the rule</param>
    ''' <param name="host">The host the response is spoken on.</param>
    Public Sub VoiceCommandDeviceCancel(VCommand As String, id As Integer, phrase As String, Optional host As String = "")
        Dim dv As Classes.DeviceClass = Nothing
        Dim ev As Classes.EventClass = Nothing

        'formulate the voice command and get the device structure
        dv = VoiceCommandGetDevice(VCommand, id, phrase)
        ' When no device matches, nothing is spoken.
        If (dv Is Nothing) Then Exit Sub

        Try

            'speak the response
            gSpeech.speakdev(100, "OK, removing delayed action events for " & DeviceName(dv, False), True, host, True, True)

            Dim EventList = EventManager.GetEvents("All Groups", "All Types")
            If (EventList IsNot Nothing) AndAlso (EventList.Count > 0) Then
                For Each ev In EventList
                    If (ev Is Nothing) Then Continue For

                    ' Only events in this group that have both the delayed-action flag and the
                    ' delete-after-trigger flag qualify.
                    If (ev.EvGroup.Group = "Delayed Voice Actions") AndAlso (ev.MiscCheck(evMISC.DELAYED_ACTION) And ev.MiscCheck(evMISC.DEL_AFTER_TRIG)) AndAlso _
                        (ev.Actions.Count() > 0) Then
                        Dim actions As EvAct_BASE() = ev.Actions.GetAll()
                        For Each act In actions
                        Next
                    End If


                Next

            End If

        Catch ex As Exception

        End Try

    End Sub


End Module
