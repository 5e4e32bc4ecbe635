Option Explicit On

Imports System.Text
Imports Scheduler.Classes

Partial Public Class clsVR

    ''' <summary>
    ''' Rule IDs of the commands a script adds (AddCustomCommand); they lie outside the ranges that
    ''' Recognize_Microphone handles, so a custom command is left to the script.
    ''' </summary>
    Private Const CUSTOM_RULE_ID_BASE As Integer = 96000

    ''' <summary>
    ''' Builds the command part of this host's grammar (SAPI-XML rules) and returns it: the rules for
    ''' the devices, events and reminders marked for voice, with the lists they refer to. With
    ''' Rebuild False the rules made last time are used again (an attention phrase change needs no
    ''' new command rules). While a script's own commands are active, those are the command rules.
    ''' With RulesOnly the rules are only returned (the phone line adds them to its own grammar);
    ''' otherwise they also become this host's command grammar.
    ''' </summary>
    Public Function BuildCommandMenu(ByVal Rebuild As Boolean, ByVal RulesOnly As Boolean) As String
        Dim sRules As String = ""
        Try
            SyncLock GrammarSaveLock
                If gCustomCommandsActive Then
                    sRules = mCustomGrammar
                ElseIf Rebuild OrElse String.IsNullOrEmpty(mPreviousGrammar) Then
                    sRules = BuildAllCommandRules()
                    mPreviousGrammar = sRules
                Else
                    sRules = mPreviousGrammar
                End If
                If sRules Is Nothing Then sRules = ""
                If Not RulesOnly Then mGrammarCommand = sRules
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Building voice commands for " & mHost & ": " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
        Return sRules
    End Function

    ''' <summary>
    ''' The whole grammar that a speaker client loads: the attention, yes, no and ignore phrases it
    ''' sends (rules VC_ATTENTION 94003, VC_YES 94001, VC_NO 94002, VC_EXIT 94000, which the client
    ''' switches on and off by ID) followed by the command rules. A copy is kept in the Grammar
    ''' folder under the host's name.
    ''' </summary>
    Public Function CreateGrammar(ByVal AttentionWord As String, ByVal YesWord As String, ByVal NoWord As String, ByVal IgnoreWord As String) As String
        Dim sb As New StringBuilder
        Dim lists As New StringBuilder
        Dim listNames As String = ""
        Dim sCommands As String = mGrammarCommand

        If String.IsNullOrEmpty(sCommands) Then sCommands = BuildCommandMenu(False, False)

        sb.Append("<GRAMMAR LANGID=""409"">" & vbCrLf)
        sb.Append(vbCrLf & "<!-- ATTENTION, CONFIRMATION AND IGNORE PHRASES -->" & vbCrLf)
        sb.Append(VR_Utilities.ConvertVcmdToRule(AttentionWord, 94003, lists, listNames))
        sb.Append(VR_Utilities.ConvertVcmdToRule(YesWord, 94001, lists, listNames))
        sb.Append(VR_Utilities.ConvertVcmdToRule(NoWord, 94002, lists, listNames))
        sb.Append(VR_Utilities.ConvertVcmdToRule(IgnoreWord, 94000, lists, listNames))
        sb.Append(lists.ToString)
        sb.Append(listNames)
        sb.Append(sCommands)
        sb.Append("</GRAMMAR>" & vbCrLf)

        SaveGrammar(sb.ToString)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' A grammar that holds only the attention phrase set by SetAttentionPhrases.
    ''' </summary>
    Public Function BuildAttentionMenu() As String
        Dim lists As New StringBuilder
        Dim listNames As String = ""
        Dim sRule As String = VR_Utilities.ConvertVcmdToRule(mAttentionString, 94003, lists, listNames)
        Return "<GRAMMAR LANGID=""409"">" & vbCrLf & sRule & lists.ToString & listNames & "</GRAMMAR>" & vbCrLf
    End Function

    ''' <summary>
    ''' A grammar that holds the command rules of this host.
    ''' </summary>
    Public Function GetCommandMenuData() As String
        Dim sCommands As String = mGrammarCommand
        If String.IsNullOrEmpty(sCommands) Then sCommands = BuildCommandMenu(False, False)
        Return "<GRAMMAR LANGID=""409"">" & vbCrLf & sCommands & "</GRAMMAR>" & vbCrLf
    End Function

    ''' <summary>
    ''' Adds a command of a script (voice command form, see ConvertVcmd). The first one replaces the
    ''' host's commands with the script's until the script turns gCustomCommandsActive off again;
    ''' RemoveAllVoiceCommands starts the list afresh.
    ''' </summary>
    Public Sub AddCustomCommand(ByVal cmd As String)
        If cmd Is Nothing OrElse cmd.Trim = "" Then Exit Sub
        Dim lists As New StringBuilder
        Dim listNames As String = ""
        SyncLock GrammarSaveLock
            If Not gCustomCommandsActive OrElse String.IsNullOrEmpty(mGrammarCommand) Then
                mCustomGrammar = ""
                mCustomGrammarID = CUSTOM_RULE_ID_BASE
                gCustomCommandsActive = True
            End If
            Dim sRule As String = VR_Utilities.ConvertVcmdToRule(cmd, mCustomGrammarID, lists, listNames)
            If sRule = "" Then Exit Sub
            mCustomGrammarID += 1
            mCustomGrammar &= sRule & lists.ToString & listNames
            mGrammarCommand = mCustomGrammar
        End SyncLock
    End Sub

#Region "Time phrases used inside the rules"

    ''' <summary>"at seven thirty p m": an hour, an optional minute and an optional A M / P M.</summary>
    Private Function BASE_TimeRule() As String
        Return "<OPT>at</OPT> " & VR_Utilities.RuleRef("HourNames") & " <OPT>" & VR_Utilities.RuleRef("MinuteNames") & "</OPT> <OPT>" & VR_Utilities.RuleRef("AMPMNames") & "</OPT>" & vbCrLf
    End Function

    ''' <summary>"in twenty five minutes": a count of up to two number words and a unit.</summary>
    Private Function BASE_TimeInRule() As String
        Return "in " & VR_Utilities.RuleRef("Num190List") & " <OPT>" & VR_Utilities.RuleRef("Num190List") & "</OPT> " & VR_Utilities.RuleRef("TimeUnitList") & vbCrLf
    End Function

    ''' <summary>
    ''' "for two hours" or "until nine p m" after a command; with IsOptional the phrase may be left
    ''' out, without it the command must end in it.
    ''' </summary>
    Private Function BASE_TimeForRule(ByVal IsOptional As Boolean) As String
        Dim s As String = "<L>" &
            "<P>for " & VR_Utilities.RuleRef("Num190List") & " <OPT>" & VR_Utilities.RuleRef("Num190List") & "</OPT> " & VR_Utilities.RuleRef("TimeUnitList") & "</P>" &
            "<P>until " & VR_Utilities.RuleRef("HourNames") & " <OPT>" & VR_Utilities.RuleRef("MinuteNames") & "</OPT> <OPT>" & VR_Utilities.RuleRef("AMPMNames") & "</OPT></P>" &
            "</L>"
        If IsOptional Then s = "<OPT>" & s & "</OPT>"
        Return s & vbCrLf
    End Function

    ''' <summary>"today", "tomorrow", "on friday" or "next friday".</summary>
    Private Function BASE_DOWRule() As String
        Return VR_Utilities.RuleRef("DayNames") & vbCrLf
    End Function

    ''' <summary>"on march the twenty first" or "next month on the third".</summary>
    Private Function BASE_CalendarRule() As String
        Return VR_Utilities.RuleRef("MonthName") & " <OPT>the</OPT> " & VR_Utilities.RuleRef("MonthNumber") & vbCrLf
    End Function

#End Region

    ''' <summary>
    ''' All command rules: the word lists, the device rules, the event lists and rules, the reminder
    ''' rules, and the list rules that the voice commands of events made.
    ''' </summary>
    Private Function BuildAllCommandRules() As String
        Dim sb As New StringBuilder

        sb.Append(vbCrLf & "<!-- WORD LISTS -->" & vbCrLf)
        sb.Append(WordList("TurnShutList", "turn", "shut"))
        sb.Append(WordList("OnOffList", "on", "off"))
        sb.Append(WordList("DimBrightList", "dim", "bright", "brighten", "set", "increase", "decrease", "raise", "lower", "change"))
        sb.Append(WordList("ByToList", "by", "to"))
        sb.Append(WordList("PlusMinusList", "plus", "minus"))
        sb.Append(WordList("MoreLessList", "more", "less"))
        sb.Append(WordList("Num190List", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten",
                           "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen",
                           "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety", "hundred"))
        sb.Append(WordList("TimeUnitList", "second", "seconds", "minute", "minutes", "hour", "hours", "day", "days"))
        sb.Append(DayNamesList())
        sb.Append(Hours_List())
        sb.Append(Minute_List())
        sb.Append(AMPM_List())
        sb.Append(MonthNumberList())
        sb.Append(MonthNameList())

        ' BuildDeviceRules starts mGrammarRules and mGrammarRuleNames afresh; the event voice
        ' commands below add their list rules to them.
        sb.Append(BuildDeviceRules())
        sb.Append(BuildEventLists())
        sb.Append(BuildEventRules())
        sb.Append(BuildReminderRules())
        sb.Append(mGrammarRules.ToString)
        sb.Append(mGrammarRuleNames)

        Return sb.ToString
    End Function

    Private Function WordList(ByVal sName As String, ByVal ParamArray words() As String) As String
        Dim sb As New StringBuilder
        sb.Append("<RULE NAME=""" & sName & """>" & vbCrLf & "<L>" & vbCrLf)
        For Each w As String In words
            sb.Append(vbTab & "<P>" & w & "</P>" & vbCrLf)
        Next
        sb.Append("</L>" & vbCrLf & "</RULE>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>The day words of BASE_DOWRule; the words stay as spoken for the day parsers.</summary>
    Private Function DayNamesList() As String
        Dim sb As New StringBuilder
        sb.Append("<RULE NAME=""DayNames"">" & vbCrLf & "<L>" & vbCrLf)
        sb.Append(vbTab & "<P>today</P>" & vbCrLf)
        sb.Append(vbTab & "<P>tomorrow</P>" & vbCrLf)
        For Each d As String In GetDayNameArray(True, False)
            sb.Append(vbTab & "<P><OPT>on</OPT> <OPT>next</OPT> " & d & "</P>" & vbCrLf)
        Next
        sb.Append("</L>" & vbCrLf & "</RULE>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The lists of the events that have a voice command trigger: "EventNames" with their names and
    ''' "EventCommands" with their voice commands, each entry carrying "EVREF:" and the event's
    ''' reference; and a rule for each voice command whose ID is the event's reference. Sets
    ''' gGotVREvents and gGotVREventsName for BuildEventRules.
    ''' </summary>
    Private Function BuildEventLists() As String
        Dim names As New StringBuilder
        Dim commands As New StringBuilder
        Dim rules As New StringBuilder
        Dim seen As New SortedList

        gGotVREvents = False
        gGotVREventsName = False
        Try
            Dim events As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            If events IsNot Nothing Then
                For Each ev As EventClass In events
                    If ev Is Nothing Then Continue For
                    If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                    Dim trigs As List(Of EvTrig_BASE) = ev.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_VOICE_REC)
                    If trigs Is Nothing OrElse trigs.Count = 0 Then Continue For
                    Dim evRef As Integer = ev.evRef
                    Dim valstr As String = "EVREF:" & evRef.ToString
                    Dim sName As String = ev.Name
                    sName = VR_Utilities.CleanText(sName).Trim
                    If sName <> "" AndAlso Not seen.ContainsKey(sName.ToLower) Then
                        seen.Add(sName.ToLower, sName)
                        names.Append(vbTab & "<P PROPNAME=""TYPE_STRING"" VALSTR=""" & valstr & """>" & sName & "</P>" & vbCrLf)
                        gGotVREventsName = True
                    End If
                    For Each t As EvTrig_BASE In trigs
                        Dim vt As EvTrig_VOICE_REC = TryCast(t, EvTrig_VOICE_REC)
                        If vt Is Nothing OrElse String.IsNullOrEmpty(vt.VoiceCommand) Then Continue For
                        Dim vcmd As String = vt.VoiceCommand
                        Dim sRule As String = VR_Utilities.ConvertVcmdToRule(vcmd, evRef, mGrammarRules, mGrammarRuleNames)
                        If sRule <> "" Then rules.Append(sRule)
                        Dim sPlain As String = vcmd
                        sPlain = VR_Utilities.CleanText(sPlain).Trim
                        ' Only a plain phrase (no lists or options) can stand in the command list.
                        If sPlain <> "" AndAlso sPlain.IndexOfAny("()[]|?*+".ToCharArray) < 0 Then
                            commands.Append(vbTab & "<P PROPNAME=""TYPE_STRING"" VALSTR=""" & valstr & """>" & sPlain & "</P>" & vbCrLf)
                            gGotVREvents = True
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Building event voice commands: " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try

        Dim sb As New StringBuilder
        If gGotVREventsName Then
            sb.Append(vbCrLf & "<RULE NAME=""EventNames"">" & vbCrLf & "<L>" & vbCrLf & names.ToString & "</L>" & vbCrLf & "</RULE>" & vbCrLf)
        End If
        If gGotVREvents Then
            sb.Append("<RULE NAME=""EventCommands"">" & vbCrLf & "<L>" & vbCrLf & commands.ToString & "</L>" & vbCrLf & "</RULE>" & vbCrLf)
        End If
        If rules.Length > 0 Then
            sb.Append(vbCrLf & "<!-- EVENT VOICE COMMANDS -->" & vbCrLf)
            sb.Append(rules.ToString)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The reminder rules: at a time (91000), in a time (91001), on a date (91002) and on a week
    ''' day (91003), each followed by "remind me" / "reminder", an optional "to" / "that" and the
    ''' reminder text.
    ''' </summary>
    Private Function BuildReminderRules() As String
        Dim sTail As String = "<L><P>remind me</P><P>reminder</P></L> <OPT><L><P>to</P><P>that</P></L></OPT> <DICTATION MAX=""INF""/>" & vbCrLf
        Dim sb As New StringBuilder
        sb.Append(vbCrLf & "<!-- REMINDER RULES -->" & vbCrLf)
        sb.Append("<RULE ID=""91000"" TOPLEVEL=""ACTIVE"">" & vbCrLf & "<P>" & vbCrLf & BASE_TimeRule() & sTail & "</P>" & vbCrLf & "</RULE>" & vbCrLf)
        sb.Append("<RULE ID=""91001"" TOPLEVEL=""ACTIVE"">" & vbCrLf & "<P>" & vbCrLf & BASE_TimeInRule() & sTail & "</P>" & vbCrLf & "</RULE>" & vbCrLf)
        sb.Append("<RULE ID=""91002"" TOPLEVEL=""ACTIVE"">" & vbCrLf & "<P>" & vbCrLf & BASE_CalendarRule() & BASE_TimeRule() & sTail & "</P>" & vbCrLf & "</RULE>" & vbCrLf)
        sb.Append("<RULE ID=""91003"" TOPLEVEL=""ACTIVE"">" & vbCrLf & "<P>" & vbCrLf & BASE_DOWRule() & BASE_TimeRule() & sTail & "</P>" & vbCrLf & "</RULE>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Keeps the grammar in the Grammar folder as "host#instance.xml", for looking at; a failure
    ''' is logged and changes nothing else.
    ''' </summary>
    Private Sub SaveGrammar(ByVal sGrammar As String)
        Try
            Dim sName As String = If(mHost, "").Replace(":", "#")
            For Each c As Char In IO.Path.GetInvalidFileNameChars
                sName = sName.Replace(c, "_"c)
            Next
            If sName = "" Then Exit Sub
            Dim sDir As String = FixPath(gExePath & "\Grammar")
            SyncLock GrammarSaveLock
                If Not IO.Directory.Exists(sDir) Then IO.Directory.CreateDirectory(sDir)
                IO.File.WriteAllText(IO.Path.Combine(sDir, sName & ".xml"), sGrammar)
            End SyncLock
        Catch ex As Exception
            WriteMon("Warning", "Saving the voice grammar of " & mHost & ": " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
    End Sub

End Class
