Partial Module VR_Utilities

    ''' <summary>
    ''' One grammar rule made by ConvertVcmdNew from a voice command. RuleCommand is the body of the
    ''' rule (the &lt;P&gt; text), Rule the whole rule text as written into a grammar, and RuleList the
    ''' list rules that the body refers to (RULEREF), to be written beside it.
    ''' </summary>
    Public Class VRRule
        Public Rule As String = ""
        Public RuleList As String = ""
        Public RuleCommand As String = ""
    End Class

    ''' <summary>
    ''' One list rule made by MakeListNew from a "(a|b|c)" group. ListNameTop is the rule's name,
    ''' RuleCommand its alternatives, Rule the whole &lt;RULE&gt; text, RuleList the extra "RULELST" rules
    ''' made for alternatives with numbers, and RuleIteration the "~name!" marker that FixLists
    ''' turns into a RULEREF to this list.
    ''' </summary>
    Public Class VRList
        Public ListNameTop As String = ""
        Public Rule As String = ""
        Public RuleList As String = ""
        Public RuleCommand As String = ""
        Public RuleIteration As String = ""
    End Class

    ''' <summary>
    ''' The date/time modifiers parsed from a spoken command by Build_Start_And_End_Data: the lead-in
    ''' phrase and the time it names (StartingPhrase/StartingValue), the "for"/"until" phrase and its
    ''' end time (EndingPhrase/EndingValue), and whether the phrase repeats ("every", "each"). A value
    ''' left at Nothing (#12:00:00 AM#) was not given.
    ''' </summary>
    Public Class DateTimeClass
        Public StartingPhrase As String = ""
        Public StartingValue As Date = Nothing
        Public EndingPhrase As String = ""
        Public EndingValue As Date = Nothing
        Public IsRecurring As Boolean = False
    End Class

    ''' <summary>
    ''' The spoken month names, numbered 1 to 12; the parsers find a month word with [Enum].Parse, so
    ''' the names are the lower-case words as they are heard.
    ''' </summary>
    Public Enum eMonth
        january = 1
        february = 2
        march = 3
        april = 4
        may = 5
        june = 6
        july = 7
        august = 8
        september = 9
        october = 10
        november = 11
        december = 12
    End Enum

    ''' <summary>
    ''' The spoken number words that IsANumber and WordToNumber read with [Enum].Parse. A two-word
    ''' number adds a tens word to a digit word ("twenty five") or multiplies by "hundred".
    ''' </summary>
    Public Enum eNumber
        zero = 0
        one = 1
        two = 2
        three = 3
        four = 4
        five = 5
        six = 6
        seven = 7
        eight = 8
        nine = 9
        ten = 10
        eleven = 11
        twelve = 12
        thirteen = 13
        fourteen = 14
        fifteen = 15
        sixteen = 16
        seventeen = 17
        eighteen = 18
        nineteen = 19
        twenty = 20
        thirty = 30
        forty = 40
        fifty = 50
        sixty = 60
        seventy = 70
        eighty = 80
        ninety = 90
        hundred = 100
    End Enum

    ''' <summary>
    ''' Clock words that ProcessTime keeps in the same variable as a DateInterval unit, so the values
    ''' lie above the DateInterval values (0 to 9).
    ''' </summary>
    Public Enum eTimeOfDay
        A_M = 10
        P_M = 11
        OClock = 12
    End Enum

    ''' <summary>
    ''' How a spoken level is meant: "to"/"set" gives an absolute level, "by" a change of the current
    ''' one; "percent" and "degrees" say what the number counts.
    ''' </summary>
    Public Enum DEVICE_COMMAND_SETTING
        ABSOLUTE = 1
        RELATIVE = 2
        PERCENT = 3
        DEGREE = 4
    End Enum

End Module
