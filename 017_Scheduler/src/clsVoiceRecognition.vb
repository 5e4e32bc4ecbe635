' Generates the XML speech grammar text that lets spoken phrases run or cancel events, switch the
' lights in a named location, and name dates and times. Each builder fills its own StringBuilder
' and returns the result as a string, so the methods share no state beyond the global flags and
' helpers they read. The top-level rules get fixed numeric IDs and refer by name, through
' VR_Utilities.RuleRef, to sub-rules such as EventNames, EventCommands or MonthNumber. The date
' and time builders emit those named sub-rules, and each one tags its words with a VALSTR value
' such as "DAY:5", "MNTH:+1" or "MN::07". Small holder classes carry recognition results, event
' and device matches, device name variants and network adapter data.
Option Strict Off
Option Explicit On

Imports System.Text
Imports HomeSeerAPI
Imports System.Data.SqlTypes
Imports System.Net.Sockets
Imports System.ComponentModel

Partial Public Class clsVR

    ''' <summary>
    ''' Holds one recognition result. The string fields start as empty strings and the flags as
    ''' False, so readers need no Nothing checks on them. Phrase_ID is left at its default of 0.
    ''' </summary>
    Friend Class RecognitionInfo
        Public Raw_Phrase As String
        Public Parsed_Phrase As String
        Public Phrase_ID As Integer
        Public Host As String
        Public DupeAfterFirst As Boolean
        Public SkipAnyTrigs As Boolean
        Public Sub New()
            Raw_Phrase = ""
            Parsed_Phrase = ""
            Host = ""
            DupeAfterFirst = False
            SkipAnyTrigs = False
        End Sub
    End Class


    ''' <summary>
    ''' Candidate event found while matching a phrase. EventCount starts at 1, so a new match
    ''' already counts itself once, and later duplicates can be tallied on top of that.
    ''' </summary>
    Private Class EventMatch
        Public Name As String
        Public Ref As Integer
        Public WordCount As Integer
        Public EventCount As Integer
        Public Sub New()
            EventCount = 1
        End Sub
    End Class


    ''' <summary>
    ''' Candidate device found while matching a phrase, with its two location parts and the command
    ''' picked for it. DeviceCount starts at 1, as in EventMatch.
    ''' </summary>
    Private Class DeviceMatch
        Public Name As String
        Public Location1 As String
        Public Location2 As String
        Public Ref As Integer
        Public WordCount As Integer
        Public DeviceCount As Integer
        Public Command As String
        Public ComboIndex As Integer 'Index of the selected combo entry
        Public Sub New()
            DeviceCount = 1
        End Sub
    End Class

    ''' <summary>
    ''' Precomputed variants of one device's name for matching spoken text. Every string field
    ''' except voice_command starts as "", and voice_command stays Nothing until it is assigned.
    ''' </summary>
    Private Class DeviceNames
        Public full_name_l1_l2_lowercase As String
        Public full_name_l1_lowercase As String
        Public full_name_l2_lowercase As String
        Public full_name_lowercase As String
        Public location1 As String
        Public location2 As String
        Public both_locations As String
        Public voice_command As String
        Public ref As Integer
        Public Sub New()
            full_name_l1_l2_lowercase = ""
            full_name_l1_lowercase = ""
            full_name_l2_lowercase = ""
            full_name_lowercase = ""
            location1 = ""
            location2 = ""
            both_locations = ""
        End Sub
    End Class


    ''' <summary>
    ''' Builds the event based rules
    ''' </summary>
    ''' <returns>String - All Event Rules</returns>
    Public Function BuildEventRules() As String
        Dim sb As New System.Text.StringBuilder()

        ' gGotVREvents gates the four time-based rules here and the 93012 cancel rule below, while
        ' gGotVREventsName gates 92005 and 93011. If both flags are False, the method returns an
        ' empty string.
        If gGotVREvents Then

            'Build the TIME event rule
            sb.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - AT TIME RULE -->" & vbCrLf)
            ' Each time rule is a time phrase followed by a choice: either a bare event command,
            ' or "run ?the event" plus an event name. The ? prefix makes "the" optional.
            sb.Append("<RULE ID=""" & 92001.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            sb.Append(BASE_TimeRule)
            sb.Append(vbTab & "<L>" & vbCrLf)
            sb.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
            sb.Append(vbTab & "<P>" & "run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sb.Append(vbTab & "</L>" & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

            'Build the IN TIME event rules
            sb.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - IN TIME RULE -->" & vbCrLf)
            sb.Append("<RULE ID=""" & 92002.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            sb.Append(BASE_TimeInRule)
            sb.Append(vbTab & "<L>" & vbCrLf)
            sb.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
            sb.Append(vbTab & "<P>" & "run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sb.Append(vbTab & "</L>" & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

            'Build the TIME/DATE event rules
            sb.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - FUTURE DATE RULE -->" & vbCrLf)
            ' The calendar phrase is appended before the time phrase, so this rule expects the
            ' date first and then the time.
            sb.Append("<RULE ID=""" & 92003.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            sb.Append(BASE_CalendarRule)
            sb.Append(BASE_TimeRule)
            sb.Append(vbTab & "<L>" & vbCrLf)
            sb.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
            sb.Append(vbTab & "<P>" & "run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sb.Append(vbTab & "</L>" & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

            'Build the TIME/DATE weekly event rules
            sb.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - DAY OF THE WEEK RULE -->" & vbCrLf)
            sb.Append("<RULE ID=""" & 92004.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            ' The day-of-week phrase comes first and the time phrase second, the same order as the
            ' future-date rule.
            sb.Append(BASE_DOWRule)
            sb.Append(BASE_TimeRule)
            sb.Append(vbTab & "<L>" & vbCrLf)
            sb.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
            sb.Append(vbTab & "<P>" & "run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sb.Append(vbTab & "</L>" & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

        End If

        If gGotVREventsName Then
            'Build the NAME event rules
            sb.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - RUN EVENT RULE -->" & vbCrLf)
            ' This rule has no time prefix, so it matches an immediate "run the event X" by name
            ' alone.
            sb.Append("<RULE ID=""" & 92005.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            sb.Append(vbTab & "<L>" & vbCrLf)
            sb.Append(vbTab & "<P>" & "run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sb.Append(vbTab & "</L>" & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

            'cancel run event
            sb.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - CANCEL FUTURE EVENT RULES -->" & vbCrLf)
            sb.Append("<RULE ID=""" & 93011.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            ' Every OPT word is optional on its own. "cancel event X", "cancel the action for the
            ' event X" and the full phrase all match, followed by an EventNames entry.
            sb.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> event " & vbCrLf)
            sb.Append(VR_Utilities.RuleRef("EventNames") & " " & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

        End If

        If gGotVREvents Then

            ' This rule is appended after the name-based block, so its ID 93012 follows 93011 in
            ' the output. Here "event" is optional too, and the target is an EventCommands entry
            ' instead of an event name.
            sb.Append("<RULE ID=""" & 93012.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            sb.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> <OPT>event</OPT> " & vbCrLf)
            sb.Append(VR_Utilities.RuleRef("EventCommands") & " " & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

        End If

        Return sb.ToString 'finally return the rules

    End Function

    ''' <summary>
    ''' Builds specific devices in a location
    ''' location* lights ON off ok good
    ''' </summary>
    ''' <returns>String - Location devices rule</returns>
    Private Function BuildLocationsRule(ByRef colLoc As SortedList, ByRef RuleName As String, ByVal RuleNo As Integer) As String

        Dim sb As New System.Text.StringBuilder
        Dim wList As String = ""
        Dim VRList As VR_Utilities.VRList = Nothing

        ' PreListFromArray returns "(a|b|c)" for a populated list and "" for a Nothing or empty
        ' one.
        wList = PreListFromArray(colLoc)

        ' An empty list emits nothing, and the caller gets an empty string. A list whose values
        ' are all blank still yields "()", which passes this check.
        If wList IsNot Nothing AndAlso wList.Trim <> "" Then 'we have a list

            ' The list of alternatives is wrapped into a named rule called RuleName. Its
            ' definition (Rule and RuleList) is written before the top-level rules that reference
            ' it.
            VRList = VR_Utilities.MakeListNew(wList.Trim, RuleName)

            sb.Append(vbCrLf & "<!-- LOCATION based " & "ALL" & " rules -->" & vbCrLf)
            sb.Append(VRList.Rule)
            sb.Append(VRList.RuleList)
            sb.Append(vbCrLf)

            ' This method uses two IDs, RuleNo and RuleNo + 1, so a caller must leave both free;
            ' for example, RuleNo 94001 produces rules 94001 and 94002.
            sb.Append("<RULE ID=""" & RuleNo.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            ' Verb first, state second, then "all", the location and "lights", as in "turn on all
            ' kitchen lights". Any turn/shut word can pair with either on or off.
            sb.Append("<L><P>turn</P><P>shut</P></L> <L><P>on</P><P>off</P></L> all " & vbCrLf)
            sb.Append(VR_Utilities.RuleRef(RuleName) & vbCrLf)
            sb.Append(" lights" & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

            sb.Append("<RULE ID=""" & (RuleNo + 1).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sb.Append("<P>" & vbCrLf)
            ' The state comes after "lights" here, as in "turn the kitchen lights off", with "all"
            ' and "the" both optional.
            sb.Append("<L><P>turn</P><P>shut</P></L> <OPT>all</OPT> <OPT>the</OPT> " & vbCrLf)
            sb.Append(VR_Utilities.RuleRef(RuleName) & vbCrLf)
            sb.Append(" lights" & vbCrLf)
            sb.Append(" <L><P>on</P><P>off</P></L>" & vbCrLf)
            sb.Append("</P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Creates a text list from an array
    ''' </summary>
    ''' <param name="col">sorted list</param>
    ''' <returns>String - Text list</returns>
    Private Function PreListFromArray(ByRef col As SortedList) As String

        ' A Nothing or empty list returns "" rather than "()", which lets BuildLocationsRule skip
        ' output entirely.
        If col Is Nothing Then Return ""
        If col.Count = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder
        Dim s As String = ""

        sb.Append("(")
        For x As Integer = 0 To col.Count - 1
            ' It takes the values, not the keys, and reads them in the SortedList's key order.
            s = CType(col.GetByIndex(x), String)
            If s Is Nothing Then Continue For
            If s.Trim = "" Then Continue For
            ' A length above 1 means an entry already follows the opening "(", so the pipe only
            ' ever goes between entries. For values "Den", " ", "Kitchen" the result is
            ' "(Den|Kitchen)", because the blank entry is skipped.
            If sb.Length > 1 Then sb.Append("|")
            sb.Append(s)
        Next
        sb.Append(")")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a list of month days 1 to 31
    ''' </summary>
    ''' <returns>String - XML count list</returns>
    Private Function MonthNumberList() As String
        Dim sb As New System.Text.StringBuilder

        'Month Number day 1 to 31
        sb.Append("<RULE NAME=""RULEMNumb1"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:1"">first</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb2"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:2"">second</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb3"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:3"">third</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb4"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:4"">fourth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb5"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:5"">fifth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb6"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:6"">sixth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb7"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:7"">seventh</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb8"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:8"">eighth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb9"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:9"">ninth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb10"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:10"">tenth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb11"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:11"">eleventh</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb12"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:12"">twelth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb13"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:13"">thirteenth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb14"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:14"">fourteenth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb15"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:15"">fifteenth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb16"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:16"">sixteenth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb17"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:17"">seventeenth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb18"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:18"">eighteenth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb19"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:19"">nineteenth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb20"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:20"">twentieth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb21"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:21"">twenty first</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb22"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:22"">twenty second</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb23"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:23"">twenty third</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb24"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:24"">twenty fourth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb25"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:25"">twenty fifth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb26"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:26"">twenty sixth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb27"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:27"">twenty seventh</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb28"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:28"">twenty eighth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb29"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:29"">twenty ninth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb30"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:30"">thirtieth</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMNumb31"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:31"">thirty first</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        'Month Number
        sb.Append("<RULE NAME=""MonthNumber"">" & vbCrLf)
        sb.Append("<L>" & vbCrLf)
        ' The loop bounds 1 to 31 must match the RULEMNumb names defined above, or MonthNumber
        ' would reference a rule that does not exist.
        For i As Integer = 1 To 31
            sb.Append(vbTab & VR_Utilities.RuleRef("RULEMNumb" & i.ToString) & vbCrLf)
        Next
        sb.Append("</L>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a list of month names
    ''' </summary>
    ''' <returns>String - XML month list</returns>
    Private Function MonthNameList() As String

        Dim sb As New System.Text.StringBuilder
        Dim mY() As String = Global_Utils.GetMonthNameArray(False, False)

        ' UBound below 11 means fewer than 12 month names. In that case nothing is emitted, not
        ' even the relative rules or the MonthName list.
        If UBound(mY) < 11 Then Return "" 'We <<MUST>> have 12 months of data to build this list

        For i As Integer = 0 To 11

            sb.Append("<RULE NAME=""RULEMName" & (i + 1).ToString & """>" & vbCrLf)
            ' Index i is zero-based, so the rule name and tag use i + 1. For example, i = 0 gives
            ' RULEMName1 tagged "MNTH:1" for mY(0). An optional "on" may precede the month.
            sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:" & (i + 1).ToString & """>" & "?on " & mY(i) & "</P></P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)

        Next

        'Relatives
        sb.Append("<RULE NAME=""RULEMName13"">" & vbCrLf)
        ' The relative forms get rule numbers 13 and 14, after the twelve months. "+1" tags next
        ' month and "0" tags this month, and here "on" is optional after the phrase instead of
        ' before it.
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:+1"">" & "next month ?on" & "</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEMName14"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:0"">" & "this month ?on" & "</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        'Month Name
        sb.Append("<RULE NAME=""MonthName"">" & vbCrLf)
        sb.Append("<L>" & vbCrLf)
        ' The range 1 to 14 covers the twelve named months plus the two relative rules.
        For i As Integer = 1 To 14
            sb.Append(vbTab & VR_Utilities.RuleRef("RULEMName" & i.ToString) & vbCrLf)
        Next
        sb.Append("</L>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a list of 12 hour clock words
    ''' </summary>
    ''' <returns>String - XML string</returns>
    Private Function Hours_List() As String

        Dim sb As New System.Text.StringBuilder
        Dim hrWord As String = ""

        For i As Integer = 1 To 12
            sb.Append("<RULE NAME=""RULEHour" & i.ToString & """>" & vbCrLf)
            ' The hour word comes from NumToWord. The tag has the form "HR::N", with a double
            ' colon and no zero padding, for example "HR::3".
            hrWord = VR_Utilities.NumToWord(CDec(i))
            sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""HR::" & i.ToString & """>" & hrWord & "</P></P>" & vbCrLf)
            sb.Append("</RULE>" & vbCrLf)
        Next

        sb.Append("<RULE NAME=""HourNames"">" & vbCrLf)
        sb.Append("<L>" & vbCrLf)
        For i As Integer = 1 To 12
            sb.Append(vbTab & VR_Utilities.RuleRef("RULEHour" & i.ToString) & vbCrLf)
        Next
        sb.Append("</L>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a list of digit words
    ''' </summary>
    ''' <returns>String - XML string</returns>
    Private Function Minute_List() As String

        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim mnWord As String = ""

        For i = 0 To 59

            sb.Append("<RULE NAME=""RULEMinute" & i.ToString & """>" & vbCrLf)
            mnWord = VR_Utilities.NumToWord(CDec(i))
            ' Minutes 1 to 9 are spoken with a leading "oh" and tagged zero-padded. For example, i
            ' = 7 gives the words "oh " plus the word for seven and the tag "MN::07". Minute 0 and
            ' minutes 10 to 59 use the plain word and an unpadded tag, such as "MN::0" or
            ' "MN::45".
            If i > 0 And i < 10 Then
                sb.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::0" & i.ToString & """>" & "oh " & mnWord & "</P></P>" & vbCrLf)
            Else
                sb.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::" & i.ToString & """>" & mnWord & "</P></P>" & vbCrLf)
            End If
            sb.Append("</RULE>" & vbCrLf)

        Next

        ' RULEMinute60 is not a sixty-first minute: it maps the words "oh clock" to "MN::00", so a
        ' whole hour can be spoken without a minute number.
        sb.Append("<RULE NAME=""RULEMinute60"">" & vbCrLf)
        sb.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::00"">" & "oh clock</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""MinuteNames"">" & vbCrLf)
        sb.Append("<L>" & vbCrLf)

        ' The loop runs to 60, one past the last real minute, so that the "oh clock" rule is
        ' included in MinuteNames.
        For i = 0 To 60
            sb.Append(VR_Utilities.RuleRef("RULEMinute" & i.ToString))
        Next
        sb.Append("</L>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a list of AM/PM words
    ''' </summary>
    ''' <returns>String - XML string</returns>
    Private Function AMPM_List() As String

        Dim sb As New System.Text.StringBuilder

        ' Five phrasings map onto two tag values: "A M" and "in the morning" give "AM", while "P
        ' M", "in the evening" and "in the afternoon" give "PM".
        sb.Append("<RULE NAME=""RULEAMPM1"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""AM"">A M</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEAMPM2"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">P M</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEAMPM3"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""AM"">in the morning</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEAMPM4"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">in the evening</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""RULEAMPM5"">" & vbCrLf)
        sb.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">in the afternoon</P></P>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        sb.Append("<RULE NAME=""AMPMNames"">" & vbCrLf)
        sb.Append("<L>" & vbCrLf)

        ' The upper bound 5 must match the number of RULEAMPM rules defined above.
        For i As Integer = 1 To 5
            sb.Append(vbTab & VR_Utilities.RuleRef("RULEAMPM" & i.ToString) & vbCrLf)
        Next
        sb.Append("</L>" & vbCrLf)
        sb.Append("</RULE>" & vbCrLf)

        Return sb.ToString

    End Function

    Public Sub RemoveAllVoiceCommands()
        ' Any error raised in this routine is suppressed. The routine's only effect is to reset
        ' mGrammarCommand to an empty string.
        On Error Resume Next
        mGrammarCommand = "" 'Fail safe

    End Sub

End Class
''' <summary>
''' Network adapter data held as arrays. Each one is declared with an upper bound of -1, which makes
''' it a zero-length array rather than Nothing, so Length and UBound can be read before any data is
''' added. Count starts at 0.
''' </summary>
Public Class AdapterInfo
    Public IPAddresses(-1) As Array
    Public DefaultIPGateways(-1) As Array
    Public Description(-1) As String
    Public DNSHostName(-1) As String
    Public IPEnabled(-1) As Boolean
    Public SubnetMasks(-1) As Array
    Public SubnetPrefix(-1) As Array
    Public MACAddress(-1) As String
    Public Count As Integer
End Class
