' Converts voice-command text written with parentheses, pipes, brackets, digits and the repeat
' marks * and + into speech-grammar XML made of RULE, L, P, OPT and RULEREF elements, and clears
' generated grammar files. ConvertVcmdNew normalises the text, has MakeListNew turn each
' parenthesised group into a list rule plus a ~name! placeholder, then runs every space-separated
' token through ConvertNumber or FixRepeat and FixOpt. FixLists then turns the placeholders into
' RULEREF tags, and the result can be wrapped in a named or top-level RULE. ConvertVcmd follows
' the same path but hands groups to MakeList and returns only the XML string. The two module
' counters are shared by every call and give list and rule names their numeric suffixes.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports HomeSeerAPI

Partial Module VR_Utilities
    '
    Public mLastListRuleNum As Integer
    ''' <summary>
    ''' Running suffix counters that are never reset here: mLastListNum numbers both the lisths list
    ''' rules and the default RuleHS rule names, and mLastListRuleNum numbers the RULELST sub-rules
    ''' that hold numeric alternatives.
    ''' </summary>
    Public mLastListNum As Integer
    '
    Public Sub DeleteGRMFiles()
        'delete all .xml and .hs files in the grammar directory
        Dim mytarget As String = gExePath & "\Grammar"
        Dim file As FileInfo

        Dim dir As DirectoryInfo = Nothing
        Try
            dir = New DirectoryInfo(mytarget)
        Catch ex As Exception
            Exit Sub
        End Try

        If dir IsNot Nothing Then
            ' GetFiles throws for a missing directory; that, or any failed delete, ends the loop
            ' at that file and is swallowed, so later files remain.
            Try
                For Each file In dir.GetFiles()
                    ' Extension matching is case-insensitive, so A.XML and b.Hs are both removed.
                    If (file.Name.ToLower.EndsWith(".xml") Or file.Name.ToLower.EndsWith(".hs")) Then
                        file.Delete()
                    End If
                Next
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns one P element, with RULEREF tags for any groups, or an empty string for null, empty
    ''' or unbalanced input. List rules are produced through MakeList using the passed rule buffer
    ''' and names.
    ''' </summary>
    Friend Function ConvertVcmd(ByRef vcmd As String, ByRef mGrammarRules As Text.StringBuilder, ByRef mGrammarRuleNames As String) As String
        Dim cmd As String = ""
        Dim i As Integer
        Dim c As Short
        Dim tstr As String = ""

        Dim j As Integer
        Dim k As Integer
        Dim lastparen As Integer
        Dim list As String = ""
        Dim temps As String = ""
        Dim temps2() As String
        Dim result As String = ""
        ConvertVcmd = ""
        If vcmd Is Nothing Then
            ConvertVcmd = ""
            Exit Function
        End If
        If vcmd = "" Then
            ConvertVcmd = ""
            Exit Function
        End If
        ' Line breaks become spaces so a multi-line command is parsed as one line of
        ' space-separated tokens.
        cmd = vcmd.Replace(vbCrLf, " ")

        cmd = CleanText(cmd)

        For i = 1 To Len(cmd)
            '
            'To keep caret characters, parse grammar as ascii characters
            c = CShort(Asc(Mid(cmd, i, 1)))
            ' Masks each character code to 7 bits, so code 233 becomes 105; codes below 128 are
            ' unchanged.
            If (c And &H80) > 0 Then
                c = c And (Not (CShort(&H80)))
                Mid(cmd, i, 1) = Chr(c)
            End If
            '
        Next i
        '
        cmd = cmd.Replace("|", " | ")
        ' Padding puts the separators in their own tokens after the space split, and gives
        ' FixRepeat a space to stop at when it walks back from a repeat mark.
        cmd = cmd.Replace(")", " )")
        cmd = cmd.Replace("]", " ]")
        '
        'convert strings of (..) into list<NAME>
        i = InStr(1, cmd, "(")
        If i <> 0 Then
            Do
                lastparen = i
LoadNextParens:
                ' Finds the ")" that closes the group at i. For "(a (b ) c )", i=1 gives j=7 and
                ' k=4; since 4<7, the search restarts after position 8 and finds j=11 with no
                ' further "(", so the whole string is one group.
                j = InStr(lastparen + 1, cmd, ")")
                k = InStr(lastparen + 1, cmd, "(")
                If (k < j) And (k > lastparen) Then
                    lastparen = j + 1
                    GoTo LoadNextParens
                End If
                ' With no closing parenthesis, an error is logged and the command yields an empty
                ' result.
                If j = 0 Then
                    'voice cmd is missing a closing parens ")"
                    WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & vcmd, "", 0, "HomeSeer", 0, True)
                    result = ""
                    GoTo lexit
                End If
                'create list name
                tstr = MakeList(Mid(cmd, i, j - i + 1), list, mGrammarRules, mGrammarRuleNames)
                ' The group is spliced out and the search resumes at the same index, so the next
                ' group is found in the shortened text.
                cmd = Mid(cmd, 1, i - 1) & tstr & Mid(cmd, j + 1)
                i = InStr(i, cmd, "(")
            Loop Until i = 0
            'cmd has a "list" name
            temps2 = cmd.Split(CChar(" "))
            temps = ""
            For i = 0 To UBound(temps2)
                ' Tokens starting with a digit are spelled out by ConvertNumber and skip repeat
                ' and optional handling.
                If IsNumeric(Mid(temps2(i), 1, 1)) Then
                    temps2(i) = ConvertNumber(temps2(i))
                Else
                    temps2(i) = FixRepeat(temps2(i), "*", "[0$]")
                    temps2(i) = FixRepeat(temps2(i), "+", "[1$]")
                    temps2(i) = FixOpt(temps2(i))
                End If
                temps = temps & " " & temps2(i)
            Next i
            cmd = temps.Trim
            ' A second FixOpt pass converts brackets that were split across tokens, such as "[turn
            ' on]".
            cmd = FixOpt(cmd)
            cmd = FixLists(cmd)
            result = result & "<P>" & cmd & "</P>" & vbCrLf
        Else
            ' Without any "(", a stray ")" has no group to close and is dropped.
            cmd = cmd.Replace(")", "")
            'no list is in this vcmd
            temps2 = cmd.Split(CChar(" "))
            temps = ""
            For i = 0 To UBound(temps2)
                If IsNumeric(Mid(temps2(i), 1, 1)) Then
                    temps2(i) = ConvertNumber(temps2(i))
                Else
                    temps2(i) = FixRepeat(temps2(i), "*", "[0$]")
                    temps2(i) = FixRepeat(temps2(i), "+", "[1$]")
                    temps2(i) = FixOpt(temps2(i))
                End If
                temps = temps & " " & temps2(i)
            Next i
            cmd = temps.Trim
            cmd = FixOpt(cmd)
            cmd = FixLists(cmd)
            cmd = "<P>" & cmd & "</P>" & vbCrLf
            ' This branch ends with two line breaks, while the list branch ends with one.
            result = result & cmd & vbCrLf
        End If
lexit:
        ConvertVcmd = result
    End Function

    ''' <summary>
    ''' Converts form Text Only format to TTS script format.  MakeRule adds a rule definition
    ''' If the rule name is not known or passed, then Rule + LatestID is used
    ''' Rule ID is used only when writing a TopLevel rule, otherwise auto-generated
    ''' </summary>
    ''' <param name="OldFormatIn"></param>
    ''' <param name="MakeRule"></param>
    ''' <param name="RuleName"></param>
    ''' <param name="TopLevel"></param>
    ''' <param name="RuleID"></param>
    ''' <returns></returns>
    Public Function ConvertVcmdNew(ByVal OldFormatIn As String, Optional ByVal MakeRule As Boolean = False, _
                                   Optional ByVal RuleName As String = "", Optional ByVal TopLevel As Boolean = False, Optional ByVal RuleID As Integer = -1) As VRRule
        ' Returns Nothing only for null or empty input. Otherwise RuleList collects every list
        ' rule, RuleCommand holds the bare P body, and Rule holds that body, wrapped in a RULE
        ' when MakeRule is set, after an XML comment carrying the input.
        Dim cmd As String = ""
        Dim i As Integer
        Dim c As Short
        Dim OldNum As Integer
        Dim j As Integer
        Dim k As Integer
        Dim List As VRList
        Dim temps As String = ""
        Dim temps2() As String
        If RuleName Is Nothing Then RuleName = ""
        Dim vrr As New VRRule
        List = New VRList
        '
        ConvertVcmdNew = Nothing
        If OldFormatIn Is Nothing Then
            ConvertVcmdNew = Nothing
            Exit Function
        End If
        If OldFormatIn = "" Then
            ConvertVcmdNew = Nothing
            Exit Function
        End If
        cmd = OldFormatIn.Replace(vbCrLf, " ")

        cmd = CleanText(cmd)

        For i = 1 To Len(cmd)
            c = CShort(Asc(Mid(cmd, i, 1)))
            If (c And &H80) > 0 Then
                c = c And (Not (CShort(&H80)))
                Mid(cmd, i, 1) = Chr(c)
            End If
        Next i
        '
        cmd = cmd.Replace("|", " | ")
        cmd = cmd.Replace(")", " )")
        cmd = cmd.Replace("]", " ]")
        '
        'convert strings of (..) into list<NAME>
        i = InStr(1, cmd, "(")
        If i <> 0 Then
            Do
                OldNum = i
LoadNextParens:
                ' Uses the same matching as ConvertVcmd: a "(" before the next ")" moves the
                ' search past that ")", so one inner group is skipped over.
                j = InStr(OldNum + 1, cmd, ")")
                k = InStr(OldNum + 1, cmd, "(")
                If (k < j) And (k > OldNum) Then
                    OldNum = j + 1
                    GoTo LoadNextParens
                End If
                If j = 0 Then
                    'voice cmd is missing a closing parens ")"
                    WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & OldFormatIn, "", 0, "HomeSeer", 0, True)
                    ' Jumps to the end with the lists found so far still in RuleList and an empty
                    ' body, so a VRRule is still returned.
                    GoTo lexit
                End If
                'create list name
                List = MakeListNew(Mid(cmd, i, j - i + 1), "")
                ' The group is replaced by a ~name! placeholder, which FixLists later turns into
                ' `<RULEREF NAME="name"/>`.
                cmd = Mid(cmd, 1, i - 1) & List.RuleIteration & Mid(cmd, j + 1)
                'store the list rule(s)
                vrr.RuleList &= List.Rule
                ' Both the list's L rule and any RULELST sub-rules for its numeric alternatives
                ' are kept apart from the body.
                vrr.RuleList &= List.RuleList
                '
                i = InStr(i, cmd, "(")
            Loop Until i = 0
            'cmd has a "list" name
            temps2 = cmd.Split(CChar(" "))
            temps = ""
            '
            For i = 0 To UBound(temps2)
                '
                If IsNumeric(Mid(temps2(i), 1, 1)) Then
                    temps2(i) = ConvertNumber(temps2(i))
                Else
                    temps2(i) = FixRepeat(temps2(i), "*", "[0$]")
                    temps2(i) = FixRepeat(temps2(i), "+", "[1$]")
                    temps2(i) = FixOpt(temps2(i))
                End If
                temps &= " " & temps2(i)
                '
            Next i
            cmd = temps.Trim
            ' FixLists runs before FixOpt here, and after all placeholders have been spliced in.
            cmd = FixLists(cmd)
            cmd = FixOpt(cmd)
            vrr.Rule &= "<P>" & cmd & "</P>" & vbCrLf
        Else
            cmd = cmd.Replace(")", "")
            '
            'no list is in this vcmd
            temps2 = cmd.Split(CChar(" "))
            temps = ""
            For i = 0 To UBound(temps2)
                If IsNumeric(Mid(temps2(i), 1, 1)) Then
                    temps2(i) = ConvertNumber(temps2(i))
                Else
                    temps2(i) = FixRepeat(temps2(i), "*", "[0$]")
                    temps2(i) = FixRepeat(temps2(i), "+", "[1$]")
                    temps2(i) = FixOpt(temps2(i))
                End If
                temps &= " " & temps2(i)
            Next i
            cmd = temps.Trim
            cmd = FixOpt(cmd)
            cmd = "<P>" & cmd & "</P>" & vbCrLf
            vrr.Rule &= cmd
        End If
lexit:
        '
        vrr.RuleCommand = vrr.Rule
        ' RuleCommand now holds the bare body, so Rule can be rebuilt from it as a wrapped rule.
        If MakeRule Then
            '
            '<RULE NAME="TurnKitchenOn">
            '  <L>
            '    <P>Computer Turn</P>
            '    <RULEREF NAME="RULELST1"/>
            '    <P>device</P>
            '  </L>
            '</RULE>
            '<RULE NAME="RULELST1">
            '  <P MODE="LIST"> kitchen lights</P>
            '  <P MODE="LIST"> foo lights</P>
            '</RULE>
            '
            vrr.Rule = ""
            If RuleName.Trim = "" Then
                If Not TopLevel Then
                    ' A non-top-level rule with no name takes RuleHS plus the shared counter, such
                    ' as RuleHS7, and advances it.
                    RuleName = "RuleHS" & mLastListNum.ToString
                    mLastListNum += 1
                End If
            End If
            ' A top-level rule carries RuleID and is marked ACTIVE; its NAME attribute is written
            ' only when a name was given.
            If TopLevel Then
                If RuleName.Trim = "" Then
                    vrr.Rule &= vbCrLf & "<RULE ID=""" & RuleID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf 'toplevel="active|inactive"
                Else
                    vrr.Rule &= vbCrLf & "<RULE NAME=""" & RuleName & """ ID=""" & RuleID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf 'toplevel="active|inactive"
                End If
                vrr.Rule &= vbTab
                ' A tab after each line break indents the body inside the RULE element.
                vrr.Rule &= vrr.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
                vrr.Rule &= vbCrLf & "</RULE>" & vbCrLf
            Else
                vrr.Rule &= vbCrLf & "<RULE NAME=""" & RuleName & """>" & vbCrLf
                vrr.Rule &= vbTab
                vrr.Rule &= vrr.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
                vrr.Rule &= vbCrLf & "</RULE>" & vbCrLf
            End If
        End If
        ' The input is prepended as an XML comment in every case, wrapped or not.
        vrr.Rule = vbCrLf & "<!-- Original: " & OldFormatIn & " -->" & vbCrLf & vbCrLf & vrr.Rule
        ConvertVcmdNew = vrr
    End Function


    ''' <summary>
    ''' Because the parameter is ByRef, the caller's string also ends up with every CRLF turned into
    ''' a space; the loop repeats until none remains.
    ''' </summary>
    Friend Function StripVBCRLF(ByRef cmd As String)
        While InStr(1, cmd, vbCrLf) <> 0
            cmd = FindReplace(cmd, vbCrLf, " ", 1)
        End While
        Return cmd
    End Function

    ''' <summary>
    ''' Empty or blank input gives "". Otherwise placeholders are turned into references, so
    ''' ~lisths3! becomes `&lt;RULEREF NAME="lisths3"/&gt;`.
    ''' </summary>
    Friend Function FixLists(ByVal cmdIn As String) As String
        If cmdIn Is Nothing Then Return ""
        If cmdIn.Trim = "" Then Return ""
        Dim cmd As String = cmdIn
        ' Each pass converts one ~ and, if present, one !, and repeats while any ~ is left.
        Do While InStr(1, cmd, "~") <> 0
            cmd = FindReplace(cmd, "~", "<RULEREF NAME=""", 1)
            If InStr(1, cmd, "!") > 0 Then
                cmd = FindReplace(cmd, "!", """/>", 1)
            End If
        Loop
        Return cmd
    End Function

    ''' <summary>
    ''' Converts brackets into OPT tags in pairs, so "[the] light" becomes
    ''' "`&lt;OPT&gt;`the`&lt;/OPT&gt;` light". It stops as soon as either bracket kind is missing,
    ''' which leaves an unmatched one in place.
    ''' </summary>
    Friend Function FixOpt(ByRef cmd1 As String) As String
        Dim cmd As String = ""
        cmd = cmd1
Find_List:
        If InStr(1, cmd, "[") = 0 Then GoTo Fix_Done
        If InStr(1, cmd, "]") = 0 Then GoTo Fix_Done
        cmd = FindReplace(cmd, "[", "<OPT>", 1)
        cmd = FindReplace(cmd, "]", "</OPT>", 1)
        GoTo Find_List
Fix_Done:
        FixOpt = cmd
    End Function

    ''' <summary>
    ''' Replaces each occurrence of ch (* for zero-or-more, + for one-or-more) with a closing tag
    ''' and inserts a matching opening tag before the repeated item. For example, "lights*" becomes
    ''' `&lt;OPT MAX="98"&gt; lights&lt;/OPT&gt;` and "on+" becomes `&lt;P MAX="97"&gt;
    ''' on&lt;/P&gt;`. The rep argument is not read.
    ''' </summary>
    Friend Function FixRepeat(ByVal cmd As String, ByVal ch As String, ByVal rep As String) As String
        On Error Resume Next

        Dim j As Integer, l As Integer, k As Integer
        Dim s As String = "", s1 As String = ""
        'insert SAPI command for repeat characters like "*, +"
        On Error Resume Next
Find_Repeat:
        j = InStr(1, cmd, ch)
        If j = 0 Then GoTo RExit
        ' A mark at the start, or right after a leading "[", has nothing before it to repeat, so
        ' the text is returned as it is.
        If j = 1 Then GoTo RExit
        If j = 2 Then
            If Mid(cmd, 1, 1) = "[" Then GoTo RExit
        End If
        s = Mid(cmd, 1, j - 1)
        s1 = Mid(cmd, j + 1)
        ' The mark is replaced with the closing tag first; each pass removes one mark, so the loop
        ' ends.
        If ch = "*" Then cmd = s & "</OPT>" & s1 Else cmd = s & "</P>" & s1
        ' When a tag ends just before the mark, the repeated item is that element, so the opening
        ' tag goes before its nearest "<".
        If Mid(cmd, j - 1, 1) = ">" Then
            GoTo Add_XML_Cmd
        Else
Find_2:
            ' Otherwise the walk goes back to the last space, | or [ before the mark, or to the
            ' start of the token, and the opening tag is inserted after it.
            k = j - 1
Fix_Add2:
            If Mid(cmd, k, 1) = " " Or Mid(cmd, k, 1) = "|" Or Mid(cmd, k, 1) = "[" Then
            Else
                GoTo Find_Add2
            End If
Find_Add:
            s = Mid(cmd, 1, k)
            s1 = Mid(cmd, k + 1)
            If ch = "*" Then cmd = s & "<OPT MAX=""98""> " & s1 Else cmd = s & "<P MAX=""97""> " & s1
            GoTo Find_Repeat
Find_Add2:
            k = k - 1
            If k = 0 Then GoTo Find_Add
            GoTo Fix_Add2
        End If
Add_XML_Cmd:
        'Add pause "(" to previous cmd
Fix_Add:
        l = j - 2
Fix_Pause:
        If Mid(cmd, l, 1) = "<" Then GoTo Add_P
Locate_Pause:
        l = l - 1
        ' Reaching the start without finding "<" logs an error and returns an empty token.
        If l = 0 Then
            FixRepeat = ""
            WriteMon("Error", "Voice command is missing (: " & cmd, "", 0, "HomeSeer", 0, True)
            Exit Function
        End If
        GoTo Fix_Pause
Add_P:
        s = Mid(cmd, 1, l - 1)
        s1 = Mid(cmd, l)
        If ch = "*" Then cmd = s & "<OPT MAX=""100""> " & s1 Else cmd = s & "<P MAX=""99""> " & s1
        GoTo Find_Repeat
RExit:
        FixRepeat = cmd
    End Function

    ''' <summary>
    ''' Spells the digits of a token for speech while keeping the raw token as VALSTR. For example,
    ''' "10" becomes `&lt;P PROPNAME="TYPE_STRING" VALSTR="10"&gt;  ten&lt;/P&gt;`. Failures, such
    ''' as a digit run too long for Decimal, are logged and return "".
    ''' </summary>
    Friend Function ConvertNumber(ByRef s1 As String) As String
        'convert digits to words for SAPI
        Dim s As String = ""
        Dim strbrace As Boolean
        Dim endbrace As Boolean
        Dim k As Short
        Dim c As String = ""
        Dim s2 As String = ""
        Dim word As String = ""
        Try
            s = s1
            ' The "th" is removed from the spelled text, and the suffix ith is added after the
            ' element.
            If InStr(1, s1, "th") <> 0 Then
                strbrace = True 'digits have a ending name added! (first, second...)
                s = FindReplace(s, "th", "", 1)
            End If
            ' A trailing * or + is stripped and not carried into the output. A trailing ] is
            ' stripped and then appended after the element, so FixOpt can still pair it.
            If s1.EndsWith("*") Then
                s = Mid(s, 1, Len(s) - 1)
            End If
            If s1.EndsWith("+") Then
                s = Mid(s, 1, Len(s) - 1)
            End If
            If s1.EndsWith("]") Then
                endbrace = True
                s = Mid(s, 1, Len(s) - 1)
            End If
            ' Runs of digits are collected and spelled as one number, while other characters are
            ' copied as they are; "2a" gives " two a".
            For k = 1 To CShort(Len(s))
                c = Mid(s, k, 1)
                If IsNumeric(c) Then
                    s2 = s2 & c
                Else
                    If s2 <> "" Then
                        word = word & NumToWord(CDec(s2)) & " "
                        s2 = ""
                    End If
                    word = word & c
                End If
            Next k
            If s2 <> "" Then word = word & " " & NumToWord(CDec(s2))
            s = "<P PROPNAME=""TYPE_STRING"" VALSTR=""" & s & """>" & word & "</P>"
            If strbrace Then s = s & "ith" 'can be 1th, 1first, 1second... word XML has already been added!
            If endbrace Then s = s & "]"
            Return s
        Catch ex As Exception
            WriteMon("Error", "Error in number format: " & s1 & vbCrLf, "", 0, "HomeSeer", 0, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a VRList for one parenthesised group: an L rule whose alternatives come from
    ''' splitting on |, plus a ~name! placeholder. On Error Resume Next is in effect, so any failing
    ''' step is skipped.
    ''' </summary>
    Friend Function MakeListNew(ByVal cmdIn As String, Optional ByVal ListName As String = "") As VRList
        'create a .net speech list ==> "add_list("
        Dim k As Integer = 0
        Dim ListNameTop As String = ""
        Dim templist As String = ""
        Dim position As Short
        Dim TList As VRList
        Dim flag As Boolean
        Dim templist2() As String
        Dim i As Short
        Dim cmd As String
        Dim temps2() As String
        '
        TList = New VRList
        '
        On Error Resume Next
        '
        If ListName Is Nothing Then ListName = ""
        ' Without a name, the list takes lisths plus the shared counter, such as lisths4, and
        ' advances it.
        If ListName.Trim = "" Then
            ListNameTop = "lisths" & mLastListNum.ToString
            mLastListNum = mLastListNum + 1
        Else
            ListNameTop = ListName
        End If
        TList.ListNameTop = ListNameTop
        k = 0
        'we have a string of cmds "|" seperated
        '
        cmd = cmdIn
        ' Every parenthesis is removed, including nested ones, and one ")" is appended so the last
        ' alternative has an end marker to cut at.
        cmd = cmd.Replace("(", " ")
        cmd = cmd.Trim
        cmd = cmd.Replace(")", " ")
        cmd = cmd.Trim & ")" 'affixing additional parenthese for parsing
        temps2 = cmd.Split(New Char() {"|"c})
        Do
            If k > UBound(temps2) Then Exit Do
            templist = temps2(k)
            ' An empty alternative, as in "a||b", or the bare end marker stops the loop, so no
            ' alternatives after it are used.
            If templist = "" Or templist = ")" Then Exit Do
            position = CShort(InStr(1, templist, ")"))
            If position <> 0 Then
                templist = Mid(templist, 1, position - 1)
            End If
            templist2 = templist.Split(CChar(" "))
            templist = ""
            flag = False
            For i = 0 To UBound(templist2)
                ' Digit tokens are spelled out and flagged; others get repeat handling only, and
                ' bracket conversion is left to the caller.
                If IsNumeric(Mid(templist2(i), 1, 1)) Then
                    templist2(i) = ConvertNumber(templist2(i))
                    flag = True 'has a number spec'd to be converted(like 10+)
                Else
                    templist2(i) = FixRepeat(templist2(i), "*", "[0$]")
                    templist2(i) = FixRepeat(templist2(i), "+", "[1$]")
                End If
                templist = templist & templist2(i) & " "
            Next i

            templist = "<P>" & templist.Trim() & "</P>"
            ' An alternative containing a number becomes its own RULELST rule, such as RULELST2,
            ' referenced from the list; other alternatives are listed inline. For "(kitchen lights
            ' | foo lights)", two inline P entries result.
            If flag Then
                TList.RuleCommand &= "<RULEREF NAME=""RULELST" & mLastListRuleNum.ToString & """/>" & vbCrLf
                TList.RuleList &= "<RULE NAME=""RULELST" & mLastListRuleNum.ToString & """>" & vbCrLf & vbTab & templist & vbCrLf & "</RULE>" & vbCrLf & vbCrLf
                mLastListRuleNum = mLastListRuleNum + 1
            Else
                TList.RuleCommand &= templist & vbCrLf
            End If

            k = k + 1
        Loop

        TList.Rule &= vbCrLf & "<RULE NAME=""" & ListNameTop & """>" & vbCrLf
        TList.Rule &= vbTab & "<L>" & vbCrLf
        TList.Rule &= vbTab
        TList.Rule &= TList.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
        TList.Rule &= vbTab & "</L>" & vbCrLf
        TList.Rule &= "</RULE>" & vbCrLf

        ' This placeholder is what the caller splices into the command and FixLists later
        ' resolves.
        TList.RuleIteration = "~" & ListNameTop & "!"

        Return TList

    End Function

    ''' <summary>
    ''' Convert to a string representation.
    ''' </summary>
    ''' <param name="numstring">a string representing a number</param>
    ''' <returns>a string representing a number in words</returns>
    Friend Function NumToWord(ByRef numstring As Decimal) As String
        Dim s As String = ""
        Dim t As String = ""
        Dim i As Decimal
        i = numstring
        ' Zero is handled up front because the remainder logic below would produce an empty string
        ' for it.
        If i = 0 Then
            NumToWord = "zero "
            Exit Function
        End If
        If CDbl(i) > 1.0E+24 Then
            NumToWord = "Too big"
            Exit Function
        End If
        Dim iD As Decimal
        ' Each scale strips its count, spelled recursively, and the remainder is passed on. For
        ' 345, the hundreds step gives " three hundred", the tens step gives " forty " and the
        ' units step gives " five", with the spaces kept as built.
        If CDbl(i) >= 1000000000000.0# Then
            iD = Math.Floor(CDec(CDbl(i) / 1000000000000.0#))
            t = NumToWord(iD)
            ' The remainder is computed in Double as the fractional part of the quotient times the
            ' divisor, then converted back to Decimal.
            i = CDec(((CDbl(i) / 1000000000000.0#) - CDbl(Math.Floor(CDec(CDbl(i) / 1000000000000.0#)))) * 1000000000000.0#)
            If i = 0 Then
                s = s & t & " billion"
            Else
                s = s & t & " billion"
            End If
        End If
        If CDbl(i) >= 1000000.0# Then
            iD = Math.Floor(CDec(CDbl(i) / 1000000.0#))
            t = NumToWord(iD)
            i = CDec(((CDbl(i) / 1000000.0#) - CDbl(Math.Floor(CDec(CDbl(i) / 1000000.0#)))) * 1000000.0#)
            If i = 0 Then
                s = s & t & " million"
            Else
                s = s & t & " million"
            End If
        End If
        If CDbl(i) >= 1000.0# Then
            iD = Math.Floor(CDec(CDbl(i) / 1000.0#))
            t = NumToWord(iD)
            i = CDec(((CDbl(i) / 1000.0#) - CDbl(Math.Floor(CDec(CDbl(i) / 1000.0#)))) * 1000.0#)
            If i = 0 Then
                s = s & t & " thousand"
            Else
                s = s & t & " thousand"
            End If
        End If
        If CDbl(i) >= 100.0# Then
            iD = Math.Floor(CDec(CDbl(i) / 100.0#))
            t = NumToWord(iD)
            i = CDec(((CDbl(i) / 100.0#) - CDbl(Math.Floor(CDec(CDbl(i) / 100.0#)))) * 100.0#)
            If i = 0 Then
                s = s & t & " hundred"
            Else
                s = s & t & " hundred"
            End If
        End If
        ' Tens from 20 up are named here, leaving a units digit; values below 20, including the
        ' teens, fall through whole to the table below.
        If i >= 20 Then
            iD = Math.Floor(CDec(i / 10))
            Select Case iD
                Case 2
                    s = s & " twenty "
                Case 3
                    s = s & " thirty "
                Case 4
                    s = s & " forty "
                Case 5
                    s = s & " fifty "
                Case 6
                    s = s & " sixty "
                Case 7
                    s = s & " seventy "
                Case 8
                    s = s & " eighty "
                Case 9
                    s = s & " ninety "
            End Select
            i = CDec(((i / 10) - Math.Floor(i / 10)) * 10)
        End If
        If i > 0 Then
            Select Case i
                Case 1
                    s = s & " one"
                Case 2
                    s = s & " two"
                Case 3
                    s = s & " three"
                Case 4
                    s = s & " four"
                Case 5
                    s = s & " five"
                Case 6
                    s = s & " six"
                Case 7
                    s = s & " seven"
                Case 8
                    s = s & " eight"
                Case 9
                    s = s & " nine"
                Case 10
                    s = s & " ten"
                Case 11
                    s = s & " eleven"
                Case 12
                    s = s & " twelve"
                Case 13
                    s = s & " thirteen"
                Case 14
                    s = s & " fourteen"
                Case 15
                    s = s & " fifteen"
                Case 16
                    s = s & " sixteen"
                Case 17
                    s = s & " seventeen"
                Case 18
                    s = s & " eighteen"
                Case 19
                    s = s & " nineteen"
            End Select
            i = CDec(((i / 10) - Math.Floor(i / 10)) * 10)
        End If
        NumToWord = s
    End Function

End Module
