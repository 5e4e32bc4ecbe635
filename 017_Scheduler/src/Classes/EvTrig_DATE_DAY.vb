' Keeps a date or day condition's settings in public fields and tests them against a date.
' ProcessPostUI fills the fields from the entries that PostFields picks out of a settings post.
' IsConfigured checks only the fields that the current sub-type uses, and TriggerTrue reads those
' same fields for a given day. BuildUI and FormatUI show the same fields as controls and as a
' sentence, and the control names that BuildUI builds are the keys that ProcessPostUI matches.
' Date texts are stored unresolved, so their wildcards are replaced with today's values each time
' they are tested. The shared helpers do the calendar work: day bits, the nth-day test, day counts
' and culture-based week numbers.
Imports System.Globalization
Imports System.Text

Namespace Classes

    ''' <summary>
    ''' A condition on the date or the day. The pages offer it only as a condition (it has no moment
    ''' of its own to fire at); a delayed device action adds one to make its time trigger fire on
    ''' the right date. Dates are kept as text in the short date form and may hold the wildcards
    ''' D, M and Y for "this day/month/year" (Global_Utils.DateStringReplaceWildcards), e.g.
    ''' "12/25/Y" is every 25 December.
    ''' Sub-types:
    '''  1 the date is one of the listed dates, 2 the date is before the (earliest) listed date,
    '''  3 the date is after the (latest) listed date;
    '''  4 the day of the week is one of the chosen days (HSDAY bits, Monday = 1 ... Sunday = 64);
    '''  5 it is the first/second/third/fourth/last/fifth (CD_DAY_IS_TYPE) chosen day (HSDAY: one
    '''    day, weekday, weekend day or any day) of the chosen month (1-12, 13 any month);
    '''  6 the day of the month is even, 7 odd, 8 the day of the year is even, 9 odd;
    ''' 10 the days left in the year, the days left in the month or the weeks left in the year
    '''    (CD_D_W_LEFT 1-3) compare (1 equal, 2 less, 3 more, 4 not equal) with an amount;
    ''' 11 the day of the year, the day of the month or the week of the year (CD_D_W_LEFT 4-6)
    '''    compare with an amount;
    ''' 12 the number of weekdays or weekend days (CD_DAYS_BETWEEN) from one date to another, both
    '''    ends counted and wildcards allowed, compare with an amount.
    ''' </summary>
    <Serializable()>
    Friend Class EvTrig_DATE_DAY
        Inherits EvTrig_Common

        ''' <summary>
        ''' The dates of sub-types 1 to 3, as text (wildcards allowed).
        ''' </summary>
        Public mvarDates As New List(Of String)
        ''' <summary>
        ''' The days of sub-type 4 (HSDAY bits).
        ''' </summary>
        Public mvarDOW As Integer
        ''' <summary>
        ''' Sub-type 5: a 1-based index into DayTypeNames, 1 to 6. The pages post either the number
        ''' or the name, and ParseInt turns a name into its position.
        ''' </summary>
        Public DayType As Integer
        ''' <summary>
        ''' Sub-type 5: the HSDAY value picked from the drop list. It can be one day or a combined
        ''' value such as Weekdays, and it is masked with All_Days before it is tested.
        ''' </summary>
        Public SingleHSDay As Integer
        ''' <summary>
        ''' Sub-type 5: 1 to 12 for a month, 13 for any month, and 0 when a posted value could not
        ''' be read.
        ''' </summary>
        Public MonthNumber As Integer
        ''' <summary>
        ''' Sub-types 10 and 11: a CD_D_W_LEFT kind. Sub-type 10 uses 1 to 3 and sub-type 11 uses 4
        ''' to 6, and IsConfigured rejects a kind from the wrong range.
        ''' </summary>
        Public NumberType As Integer
        ''' <summary>
        ''' A CompareBy type, 1 to 4. Sub-types 10, 11 and 12 share this field, which is posted from
        ''' the DateCompareType2 control.
        ''' </summary>
        Public CompareType As Integer
        ''' <summary>
        ''' The number that sub-types 10 to 12 compare against. It is posted as AmountLeft, AmountOf
        ''' or AmountBetween and kept only when it parses as a whole number.
        ''' </summary>
        Public Amount As Integer
        ''' <summary>
        ''' Sub-type 12: 1 counts weekdays and 2 counts weekend days. TriggerTrue and FormatUI treat
        ''' any other value as weekdays.
        ''' </summary>
        Public DaysBetweenType As Integer
        ''' <summary>
        ''' Sub-type 12: the two ends are kept as typed and may contain wildcards. IsConfigured
        ''' checks only that they are not empty; ResolveDate reads them at test time.
        ''' </summary>
        Public DatePairStart As String = ""
        Public DatePairEnd As String = ""

        Public Overrides ReadOnly Property TriggerType As TRIGGER_TYPE
            Get
                Return TRIGGER_TYPE.TYPE_DATE_DAY
            End Get
        End Property

        Public Overrides ReadOnly Property TriggerName As String
            Get
                Return "The Date or Day is..."
            End Get
        End Property

        ''' <summary>
        ''' False, so this class acts only as a condition and the pages do not offer it as a
        ''' trigger.
        ''' </summary>
        Public Overrides ReadOnly Property HasTriggers As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerCount As Integer
            Get
                Return 12
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String
            Get
                Dim i As Integer = If(iSubTrig < 0, TriggerSubType, iSubTrig)
                Select Case i
                    Case 1 : Return "The Date is..."
                    Case 2 : Return "The Date is Before..."
                    Case 3 : Return "The Date is After..."
                    Case 4 : Return "The Day of the Week is..."
                    Case 5 : Return "It is the Nth Day of the Month..."
                    Case 6 : Return "The Day of the Month is Even"
                    Case 7 : Return "The Day of the Month is Odd"
                    Case 8 : Return "The Day of the Year is Even"
                    Case 9 : Return "The Day of the Year is Odd"
                    Case 10 : Return "The Number of Days/Weeks Left is..."
                    Case 11 : Return "The Day/Week Number is..."
                    Case 12 : Return "The Number of Days Between Two Dates is..."
                End Select
                Return ""
            End Get
        End Property

#Region "Dates and days"

        ''' <summary>
        ''' Returns a copy, so a caller that adds to or removes from the result does not change the
        ''' stored list. A missing list is created first.
        ''' </summary>
        Public Function GetDates() As List(Of String)
            If mvarDates Is Nothing Then mvarDates = New List(Of String)
            Return New List(Of String)(mvarDates)
        End Function

        Public Function GetDOW() As Integer
            Return mvarDOW
        End Function

        Public Sub SetDOW(ByVal Days As Integer)
            ' Masking with All_Days drops any bits beyond the seven day bits.
            mvarDOW = Days And Global_Enums.HSDAY.All_Days
        End Sub

        ''' <summary>
        ''' Adds the date (short date form) unless it is listed already.
        ''' </summary>
        Public Sub AddDateToList(ByVal dt As Date)
            If mvarDates Is Nothing Then mvarDates = New List(Of String)
            ' The short date form follows the current culture. Its text is used both for the
            ' duplicate check and as the stored entry.
            Dim s As String = dt.ToShortDateString
            For Each d As String In mvarDates
                If String.Equals(d, s, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            Next
            mvarDates.Add(s)
        End Sub

        ''' <summary>
        ''' The one date of a delayed action's day condition: the list becomes just this date.
        ''' </summary>
        Public Sub AddSingleDate(ByVal dt As Date)
            ' Replaces the whole list rather than appending, so only this one date remains.
            mvarDates = New List(Of String)
            mvarDates.Add(dt.ToShortDateString)
        End Sub

        ''' <summary>
        ''' Removes the date given as text (as listed, or any text naming the same day).
        ''' </summary>
        Public Sub DeleteDateFromList(ByVal DateText As String)
            If mvarDates Is Nothing OrElse DateText Is Nothing Then Exit Sub
            Dim target As Date
            ' When the text parses as a date, entries are also matched by calendar day, so
            ' "1/5/2024" and "01/05/2024" remove the same entry. A wildcard entry usually does not
            ' parse, so it is removed only when the text matches exactly.
            Dim isDate As Boolean = Date.TryParse(DateText.Trim, target)
            ' The loop walks backwards so that RemoveAt does not shift an entry that has not yet
            ' been checked.
            For i As Integer = mvarDates.Count - 1 To 0 Step -1
                Dim d As String = mvarDates(i)
                If String.Equals(If(d, "").Trim, DateText.Trim, StringComparison.OrdinalIgnoreCase) Then
                    mvarDates.RemoveAt(i)
                ElseIf isDate Then
                    Dim dd As Date
                    If Date.TryParse(If(d, ""), dd) AndAlso dd.Date = target.Date Then mvarDates.RemoveAt(i)
                End If
            Next
        End Sub

        ''' <summary>
        ''' A date text with its wildcards replaced by today's values; Nothing when it cannot be read.
        ''' </summary>
        Private Shared Function ResolveDate(ByVal DateText As String) As Date?
            If StringIsNullOrEmpty(DateText) Then Return Nothing
            Try
                Dim d As Date
                ' Wildcards are replaced before parsing, and the time part is dropped so the
                ' result compares with TimeVal.Date. The Try also stops any exception thrown while
                ' the wildcards are replaced.
                If Date.TryParse(DateStringReplaceWildcards(DateText.Trim), d) Then Return d.Date
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The HSDAY bit of a date's day of the week.
        ''' </summary>
        Friend Shared Function DayBit(ByVal dt As Date) As Integer
            ' DayOfWeek numbers Sunday as 0, but HSDAY puts Monday in the lowest bit, so the
            ' mapping is done case by case.
            Select Case dt.DayOfWeek
                Case DayOfWeek.Monday : Return Global_Enums.HSDAY.Monday
                Case DayOfWeek.Tuesday : Return Global_Enums.HSDAY.Tuesday
                Case DayOfWeek.Wednesday : Return Global_Enums.HSDAY.Wednesday
                Case DayOfWeek.Thursday : Return Global_Enums.HSDAY.Thursday
                Case DayOfWeek.Friday : Return Global_Enums.HSDAY.Friday
                Case DayOfWeek.Saturday : Return Global_Enums.HSDAY.Saturday
            End Select
            ' Sunday is reached only when no case above matched, which is the DayOfWeek.Sunday
            ' case.
            Return Global_Enums.HSDAY.Sunday
        End Function

        ''' <summary>
        ''' An HSDAY value from a posted day: a name (Monday, Weekdays ...), an HSDAY number, or a
        ''' day code as the pages number the day boxes (1 Monday ... 7 Sunday, 8 weekdays, 9 every
        ''' day, 10 weekend), possibly behind a word ("Day3"). 0 when it cannot be read.
        ''' </summary>
        Private Shared Function ParseDay(ByVal s As String, ByVal AsCode As Boolean) As Integer
            If StringIsNullOrEmpty(s) Then Return 0
            s = s.Trim
            Dim h As Global_Enums.HSDAY
            ' A name is tried first, with spaces turned into underscores, so that a multi-word
            ' name posted with spaces can match the enum member. A number skips this step, because
            ' Enum.TryParse would also accept a numeric string.
            If Not IsNumeric(s) AndAlso [Enum].TryParse(s.Replace(" ", "_"), True, h) Then Return CInt(h)
            Dim digits As String = ""
            ' This collects the run of digits at the end of the text. For "Day3" the digits are
            ' "3"; for "Monday" there are none and the result is 0.
            For i As Integer = s.Length - 1 To 0 Step -1
                If Char.IsDigit(s(i)) Then digits = s(i) & digits Else Exit For
            Next
            If digits = "" Then Return 0
            Dim n As Integer = CInt(digits)
            ' Trailing digits after a word, or AsCode, mean a box code. For example, "Day3" gives
            ' 1 << 2 = 4, the Wednesday bit, and 8, 9 and 10 give the grouped values. A plain
            ' number is taken as an HSDAY value, so "3" gives the Monday and Tuesday bits.
            If AsCode OrElse digits.Length < s.Length Then
                Select Case n
                    Case 1 To 7 : Return 1 << (n - 1)
                    Case 8 : Return Global_Enums.HSDAY.Weekdays
                    Case 9 : Return Global_Enums.HSDAY.All_Days
                    Case 10 : Return Global_Enums.HSDAY.Weekends
                End Select
                Return 0
            End If
            Return n And Global_Enums.HSDAY.All_Days
        End Function

        ''' <summary>
        ''' A month number (1-12, 13 any month) from a posted number or month name.
        ''' </summary>
        Private Shared Function ParseMonth(ByVal s As String) As Integer
            If StringIsNullOrEmpty(s) Then Return 0
            s = s.Trim
            Dim n As Integer
            ' A number outside 1 to 13 gives 0 instead of being clipped, which leaves sub-type 5
            ' unconfigured.
            If Integer.TryParse(s, n) Then Return If(n >= 1 AndAlso n <= 13, n, 0)
            If s.StartsWith("any", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("all", StringComparison.OrdinalIgnoreCase) Then Return 13
            For m As Integer = 1 To 12
                ' Month names are compared in both the current and the invariant culture, so
                ' English names are accepted whatever the server's language is.
                If String.Equals(CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(m), s, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(m), s, StringComparison.OrdinalIgnoreCase) Then Return m
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Turns a posted number or name into a number. A number is returned as it is, without a
        ''' range check. A name returns its 1-based position in Names, and an unknown name returns
        ''' 0.
        ''' </summary>
        Private Shared Function ParseInt(ByVal s As String, ByVal Names() As String) As Integer
            If StringIsNullOrEmpty(s) Then Return 0
            Dim n As Integer
            If Integer.TryParse(s.Trim, n) Then Return n
            For i As Integer = 0 To Names.Length - 1
                If String.Equals(Names(i), s.Trim, StringComparison.OrdinalIgnoreCase) Then Return i + 1
            Next
            Return 0
        End Function

        ''' <summary>
        ''' The order of these names sets the DayType numbers 1 to 6. Both BuildUI and ParseInt
        ''' depend on this order.
        ''' </summary>
        Private Shared ReadOnly DayTypeNames() As String = {"First", "Second", "Third", "Fourth", "Last", "Fifth"}

        ''' <summary>
        ''' The grouped values are matched exactly first. Any other mask is spelled out day by day,
        ''' so Monday plus Wednesday reads "Monday, Wednesday".
        ''' </summary>
        Private Shared Function DayNames(ByVal Days As Integer) As String
            Select Case Days
                Case Global_Enums.HSDAY.All_Days : Return "day"
                Case Global_Enums.HSDAY.Weekdays : Return "weekday"
                Case Global_Enums.HSDAY.Weekends : Return "weekend day"
            End Select
            Dim l As New List(Of String)
            For Each d As Global_Enums.HSDAY In New Global_Enums.HSDAY() {Global_Enums.HSDAY.Monday, Global_Enums.HSDAY.Tuesday, Global_Enums.HSDAY.Wednesday, Global_Enums.HSDAY.Thursday, Global_Enums.HSDAY.Friday, Global_Enums.HSDAY.Saturday, Global_Enums.HSDAY.Sunday}
                If (Days And d) <> 0 Then l.Add(d.ToString)
            Next
            If l.Count = 0 Then Return "(no day chosen)"
            Return String.Join(", ", l)
        End Function

        ''' <summary>
        ''' Whether dt is the DayType-th day (of the Days kind) of its month. LAST is the last such
        ''' day of the month.
        ''' </summary>
        Private Shared Function IsNthDay(ByVal dt As Date, ByVal Nth As Integer, ByVal Days As Integer) As Boolean
            ' A date that is not one of the chosen kind of day can never be the nth one.
            If (DayBit(dt) And Days) = 0 Then Return False
            If Nth = Global_Enums.CD_DAY_IS_TYPE.LAST Then
                Dim d As Date = dt.AddDays(1)
                ' For LAST, the remaining days of the month are scanned. Any later day of the same
                ' kind means this one is not the last.
                Do While d.Month = dt.Month
                    If (DayBit(d) And Days) <> 0 Then Return False
                    d = d.AddDays(1)
                Loop
                Return True
            End If
            ' FIFTH is mapped to a count of 5; any other value is used as the count itself. The
            ' days of the kind from the 1st up to dt are then counted. For example, with Tuesdays
            ' on the 3rd and the 10th, a Tuesday count for the 10th is 2, which matches Second.
            Dim wanted As Integer = If(Nth = Global_Enums.CD_DAY_IS_TYPE.FIFTH, 5, Nth)
            Dim count As Integer = 0
            For day As Integer = 1 To dt.Day
                If (DayBit(New Date(dt.Year, dt.Month, day)) And Days) <> 0 Then count += 1
            Next
            Return count = wanted
        End Function

        ''' <summary>
        ''' The days of the Days kind from one date to another, both ends counted (in either order).
        ''' </summary>
        Private Shared Function CountDays(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Days As Integer) As Integer
            ' The ends are swapped so that the loop below always runs forwards.
            If ToDate < FromDate Then
                Dim t As Date = FromDate
                FromDate = ToDate
                ToDate = t
            End If
            Dim n As Integer = 0
            Dim d As Date = FromDate.Date
            ' Both ends are counted. From a Friday to the following Monday, weekdays count 2: the
            ' Friday and the Monday.
            Do While d <= ToDate.Date
                If (DayBit(d) And Days) <> 0 Then n += 1
                d = d.AddDays(1)
            Loop
            Return n
        End Function

        ''' <summary>
        ''' The week rule and the first day of the week come from the current culture, so week
        ''' numbers can differ from one server culture to another.
        ''' </summary>
        Private Shared Function WeekOfYear(ByVal dt As Date) As Integer
            Return CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dt, CultureInfo.CurrentCulture.DateTimeFormat.CalendarWeekRule, CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek)
        End Function

        ''' <summary>
        ''' The number that sub-types 10 and 11 compare (CD_D_W_LEFT), -1 for an unknown kind.
        ''' </summary>
        Private Shared Function DateNumber(ByVal dt As Date, ByVal Kind As Integer) As Integer
            Select Case Kind
                Case Global_Enums.CD_D_W_LEFT.DAYS_LEFT_YEAR
                    ' Today itself is not counted: 30 December gives 1, and 1 January in a 365-day
                    ' year gives 364.
                    Return New Date(dt.Year, 12, 31).Subtract(dt.Date).Days
                Case Global_Enums.CD_D_W_LEFT.DAYS_LEFT_MONTH
                    ' For example, 10 February in a 28-day month gives 18.
                    Return Date.DaysInMonth(dt.Year, dt.Month) - dt.Day
                Case Global_Enums.CD_D_W_LEFT.WEEKS_LEFT
                    ' The week of 31 December minus this week, so the last week of the year gives
                    ' 0.
                    Return WeekOfYear(New Date(dt.Year, 12, 31)) - WeekOfYear(dt)
                Case Global_Enums.CD_D_W_LEFT.DAY_OF_YEAR_IS
                    Return dt.DayOfYear
                Case Global_Enums.CD_D_W_LEFT.DAY_OF_MONTH_IS
                    Return dt.Day
                Case Global_Enums.CD_D_W_LEFT.WEEK_OF_YEAR_IS
                    Return WeekOfYear(dt)
            End Select
            Return -1
        End Function

        ''' <summary>
        ''' Describes kinds 1 to 6 in the same order as CD_D_W_LEFT is used in DateNumber. BuildUI
        ''' relies on this order when it fills the 1-3 and 4-6 drop lists.
        ''' </summary>
        Private Shared Function NumberName(ByVal Kind As Integer) As String
            Select Case Kind
                Case 1 : Return "the number of days left in the year"
                Case 2 : Return "the number of days left in the month"
                Case 3 : Return "the number of weeks left in the year"
                Case 4 : Return "the day of the year"
                Case 5 : Return "the day of the month"
                Case 6 : Return "the week of the year"
            End Select
            Return "(not yet set)"
        End Function

#End Region

        Protected Overrides Function IsConfigured() As Boolean
            Select Case TriggerSubType
                Case 1, 2, 3
                    ' An entry that does not resolve still counts here. TriggerTrue simply skips
                    ' it when testing.
                    Return mvarDates IsNot Nothing AndAlso mvarDates.Count > 0
                Case 4
                    Return (mvarDOW And Global_Enums.HSDAY.All_Days) <> 0
                Case 5
                    Return DayType >= 1 AndAlso DayType <= 6 AndAlso (SingleHSDay And Global_Enums.HSDAY.All_Days) <> 0 AndAlso MonthNumber >= 1 AndAlso MonthNumber <= 13
                Case 6, 7, 8, 9
                    ' Even and odd sub-types have no settings, so they are always complete.
                    Return True
                Case 10
                    Return NumberType >= 1 AndAlso NumberType <= 3 AndAlso CompareType >= 1 AndAlso CompareType <= 4
                Case 11
                    Return NumberType >= 4 AndAlso NumberType <= 6 AndAlso CompareType >= 1 AndAlso CompareType <= 4
                Case 12
                    ' Both ends only need to be non-empty here. An unreadable end makes
                    ' TriggerTrue return False instead.
                    Return (DaysBetweenType = 1 OrElse DaysBetweenType = 2) AndAlso CompareType >= 1 AndAlso CompareType <= 4 AndAlso
                        Not StringIsNullOrEmpty(DatePairStart) AndAlso Not StringIsNullOrEmpty(DatePairEnd)
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Tests the date part of TimeVal (Now when it is unset).
        ''' </summary>
        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
            ' An unset Date equals the default Date value, which is treated here as "test now".
            If TimeVal = Nothing Then TimeVal = Now
            Dim today As Date = TimeVal.Date
            Try
                Select Case TriggerSubType
                    Case 1, 2, 3
                        If mvarDates Is Nothing OrElse mvarDates.Count = 0 Then Return False
                        Dim first As Date? = Nothing
                        Dim last As Date? = Nothing
                        For Each s As String In mvarDates
                            ' An entry can hold several dates separated by commas, because the
                            ' date picker posts its choices with that separator. Each part is
                            ' resolved separately.
                            For Each part As String In If(s, "").Split(","c)
                                Dim d As Date? = ResolveDate(part)
                                If Not d.HasValue Then Continue For
                                ' "Is one of" returns at the first match. Before and after need
                                ' every part, so the earliest and latest are tracked instead.
                                If TriggerSubType = 1 AndAlso d.Value = today Then Return True
                                If Not first.HasValue OrElse d.Value < first.Value Then first = d
                                If Not last.HasValue OrElse d.Value > last.Value Then last = d
                            Next
                        Next
                        ' Before means before the earliest listed date. With dates 3 March and 10
                        ' March, 5 March is neither before nor after.
                        If TriggerSubType = 2 Then Return first.HasValue AndAlso today < first.Value
                        If TriggerSubType = 3 Then Return last.HasValue AndAlso today > last.Value
                        Return False
                    Case 4
                        Return (mvarDOW And DayBit(today)) <> 0
                    Case 5
                        If MonthNumber <> 13 AndAlso MonthNumber <> today.Month Then Return False
                        ' The month test comes first. IsNthDay then counts within today's month,
                        ' using only the day bits of SingleHSDay.
                        Return IsNthDay(today, DayType, SingleHSDay And Global_Enums.HSDAY.All_Days)
                    Case 6 : Return today.Day Mod 2 = 0
                    Case 7 : Return today.Day Mod 2 = 1
                    Case 8 : Return today.DayOfYear Mod 2 = 0
                    Case 9 : Return today.DayOfYear Mod 2 = 1
                    Case 10, 11
                        Dim n As Integer = DateNumber(today, NumberType)
                        ' An unknown kind gives -1, and -1 is never compared.
                        If n < 0 Then Return False
                        Return CompareBy(CompareType, n, Amount)
                    Case 12
                        Dim d1 As Date? = ResolveDate(DatePairStart)
                        Dim d2 As Date? = ResolveDate(DatePairEnd)
                        If Not d1.HasValue OrElse Not d2.HasValue Then Return False
                        ' Anything other than WEEKEND_DAYS_BETWEEN counts weekdays. This matches
                        ' FormatUI, which names weekend days only for type 2.
                        Dim kind As Integer = If(DaysBetweenType = Global_Enums.CD_DAYS_BETWEEN.WEEKEND_DAYS_BETWEEN, Global_Enums.HSDAY.Weekends, Global_Enums.HSDAY.Weekdays)
                        Return CompareBy(CompareType, CountDays(d1.Value, d2.Value, kind), Amount)
                End Select
            Catch ex As Exception
                ' Any exception during evaluation is logged, and the condition then counts as
                ' false.
                WriteMon("Error", "Exception evaluating DATE/DAY condition: " & ex.Message, "", 0, "BravoBex", 0, True)
            End Try
            Return False
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Dim sb As New StringBuilder
            Try
                Select Case TriggerSubType
                    Case 1, 2, 3
                        ' Posting this picker adds dates, and several can be chosen at once,
                        ' separated by commas.
                        Dim dp As New clsJQuery.jqDatePicker("AddDate" & sUnique, "Add date:", "Events", True, ",")
                        dp.allowWildcards = True
                        dp.defaultDate = Today
                        sb.Append(dp.Build)
                        If GetDates.Count > 0 Then
                            ' Choosing a date in this list removes it.
                            Dim dl As New clsJQuery.jqDropList("DelDate" & sUnique, "Events", True)
                            dl.AddItem("(Remove a date)", "", True)
                            For Each s As String In GetDates()
                                dl.AddItem(s, s, False)
                            Next
                            ' The current list is shown as text next to the removal list. Each
                            ' GetDates call makes a new copy of the list.
                            sb.Append(" " & String.Join(", ", GetDates) & " " & dl.Build)
                        End If
                    Case 4
                        ' The check boxes are named Day1 to Day7 after their HSDAY bit order.
                        ' ProcessPostUI's Case Else reads those trailing digits back through
                        ' ParseDay.
                        For i As Integer = 1 To 7
                            Dim bit As Integer = 1 << (i - 1)
                            Dim cb As New clsJQuery.jqCheckBox("Day" & i.ToString & sUnique, CType(bit, Global_Enums.HSDAY).ToString, "Events", True, True)
                            cb.checked = (mvarDOW And bit) <> 0
                            sb.Append(cb.Build & " ")
                        Next
                    Case 5
                        Dim dl As New clsJQuery.jqDropList("DayType" & sUnique, "Events", True)
                        For i As Integer = 1 To 6
                            dl.AddItem(DayTypeNames(i - 1), i.ToString, i = DayType)
                        Next
                        sb.Append("It is the " & dl.Build)
                        dl = New clsJQuery.jqDropList("SingleHSDay" & sUnique, "Events", True)
                        ' Every HSDAY value is offered, both single days and combined values, each
                        ' labelled through DayNames.
                        For Each d As Global_Enums.HSDAY In [Enum].GetValues(GetType(Global_Enums.HSDAY))
                            dl.AddItem(DayNames(d), CInt(d).ToString, CInt(d) = SingleHSDay)
                        Next
                        sb.Append(dl.Build & " of ")
                        dl = New clsJQuery.jqDropList("MonthName" & sUnique, "Events", True)
                        For m As Integer = 1 To 12
                            dl.AddItem(CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(m), m.ToString, m = MonthNumber)
                        Next
                        dl.AddItem("any month", "13", MonthNumber = 13)
                        sb.Append(dl.Build)
                    Case 10, 11
                        ' Sub-types 10 and 11 use different control names so that ProcessPostUI
                        ' knows which kind numbering the posted value uses.
                        Dim key As String = If(TriggerSubType = 10, "NumberLeftType", "NumberOfType")
                        Dim dl As New clsJQuery.jqDropList(key & sUnique, "Events", True)
                        ' The drop list values are the CD_D_W_LEFT numbers themselves: 1 to 3 for
                        ' sub-type 10 and 4 to 6 for sub-type 11.
                        Dim k0 As Integer = If(TriggerSubType = 10, 1, 4)
                        For k As Integer = k0 To k0 + 2
                            dl.AddItem(NumberName(k), k.ToString, k = NumberType)
                        Next
                        sb.Append(dl.Build & " is " & CompareDropList("DateCompareType2" & sUnique, CompareType))
                        sb.Append(New clsJQuery.jqTextBox(If(TriggerSubType = 10, "AmountLeft", "AmountOf") & sUnique, "text", Amount.ToString, "Events", 5, True).Build)
                    Case 12
                        Dim dl As New clsJQuery.jqDropList("DaysBetweenType" & sUnique, "Events", True)
                        dl.AddItem("weekdays", "1", DaysBetweenType = 1)
                        dl.AddItem("weekend days", "2", DaysBetweenType = 2)
                        sb.Append("The number of " & dl.Build & " from ")
                        sb.Append(New clsJQuery.jqTextBox("DatePairStart" & sUnique, "text", DatePairStart, "Events", 10, True).Build & " to ")
                        sb.Append(New clsJQuery.jqTextBox("DatePairEnd" & sUnique, "text", DatePairEnd, "Events", 10, True).Build & " is ")
                        sb.Append(CompareDropList("DateCompareType2" & sUnique, CompareType))
                        sb.Append(New clsJQuery.jqTextBox("AmountBetween" & sUnique, "text", Amount.ToString, "Events", 5, True).Build)
                    Case Else
                        ' Sub-types 6 to 9 and any unknown sub-type have no settings to show.
                        Return ""
                End Select
            Catch ex As Exception
                sb.Append("Error building Date/Day UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
            Dim sb As New StringBuilder
            Try
                ' Only fields that belong to this trigger arrive here. Each one is applied
                ' separately, so a post can change just some of the settings.
                Dim f As Dictionary(Of String, String) = PostFields(Data, TriggerID)
                For Each kvp As KeyValuePair(Of String, String) In f
                    Dim name As String = kvp.Key
                    Dim value As String = kvp.Value
                    Select Case name.ToLower
                        Case "adddate"
                            For Each part As String In value.Split(","c)
                                If part.Trim = "" Then Continue For
                                Dim d As Date
                                ' A part that contains D, M or Y and does not parse is kept as
                                ' typed; for example, "12/25/Y" stays as text. A part that parses
                                ' is stored again in short date form through AddDateToList.
                                If part.IndexOfAny(New Char() {"D"c, "M"c, "Y"c, "d"c, "m"c, "y"c}) >= 0 AndAlso Not Date.TryParse(part.Trim, d) Then
                                    ' A wildcard date is kept as typed.
                                    If Not mvarDates.Contains(part.Trim) Then mvarDates.Add(part.Trim)
                                ElseIf Date.TryParse(part.Trim, d) Then
                                    AddDateToList(d)
                                Else
                                    sb.Append("Date value of " & part & " is not formatted properly.")
                                End If
                            Next
                        Case "deldate"
                            DeleteDateFromList(value)
                        Case "daytype"
                            ' For example, a posted "Last" gives 5, its position in DayTypeNames.
                            DayType = ParseInt(value, DayTypeNames)
                        Case "singlehsday"
                            ' AsCode is False, so a plain number is read as an HSDAY value, while
                            ' a name like "Weekdays" or a word with trailing digits still works.
                            SingleHSDay = ParseDay(value, False)
                        Case "monthname"
                            MonthNumber = ParseMonth(value)
                        Case "numberlefttype"
                            NumberType = ParseInt(value, New String() {"DaysLeftYear", "DaysLeftMonth", "WeeksLeft"})
                        Case "numberoftype"
                            NumberType = ParseInt(value, New String() {"DayOfYear", "DayOfMonth", "WeekOfYear"})
                            ' The pages may number the three kinds 1-3 here as well.
                            If NumberType >= 1 AndAlso NumberType <= 3 Then NumberType += 3
                        Case "datecomparetype2"
                            CompareType = ParseInt(value, New String() {"Equal", "Less", "More", "NotEqual"})
                        Case "amountleft", "amountof", "amountbetween"
                            Dim n As Integer
                            ' An empty amount leaves Amount unchanged without an error; only text
                            ' that does not parse is reported.
                            If Integer.TryParse(value, n) Then
                                Amount = n
                            ElseIf value <> "" Then
                                sb.Append("The amount " & value & " is not a whole number.")
                            End If
                        Case "daysbetweentype"
                            DaysBetweenType = ParseInt(value, New String() {"Weekdays", "WeekendDays"})
                        Case "datepairstart"
                            DatePairStart = value
                        Case "datepairend"
                            DatePairEnd = value
                        Case Else
                            ' A day box: its name is the day, its value whether it is ticked.
                            Dim bit As Integer = If(TriggerSubType = 4, ParseDay(name, True), 0)
                            If bit <> 0 Then
                                ' A box posted as anything other than true, checked or on clears
                                ' its day. This is how an untick turns a day off.
                                Dim isOn As Boolean = value.ToLower = "true" OrElse value.ToLower = "checked" OrElse value.ToLower = "on"
                                If isOn Then
                                    mvarDOW = mvarDOW Or bit
                                Else
                                    mvarDOW = mvarDOW And Not bit
                                End If
                            End If
                    End Select
                Next
            Catch ex As Exception
                sb.Append("Error processing date/day UI post: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function FormatUI() As String
            Select Case TriggerSubType
                Case 1, 2, 3
                    ' The stored texts are shown as they are, wildcards included.
                    Dim list As String = If(mvarDates Is Nothing OrElse mvarDates.Count = 0, "(not yet set)", String.Join(", ", mvarDates))
                    Select Case TriggerSubType
                        Case 1 : Return "The date is " & list
                        Case 2 : Return "The date is before " & list
                        Case Else : Return "The date is after " & list
                    End Select
                Case 4
                    Return "The day is " & DayNames(mvarDOW)
                Case 5
                    Dim sNth As String = If(DayType >= 1 AndAlso DayType <= 6, DayTypeNames(DayType - 1).ToLower, "(not yet set)")
                    Dim sMonth As String = If(MonthNumber = 13, "any month", If(MonthNumber >= 1 AndAlso MonthNumber <= 12, CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(MonthNumber), "(not yet set)"))
                    Return "It is the " & sNth & " " & DayNames(SingleHSDay) & " of " & sMonth
                Case 6 : Return "The day of the month is even"
                Case 7 : Return "The day of the month is odd"
                Case 8 : Return "The day of the year is even"
                Case 9 : Return "The day of the year is odd"
                Case 10, 11
                    ' Capitalises the first letter of NumberName, so kind 4 reads "The day of the
                    ' year is less than 10".
                    Return Char.ToUpper(NumberName(NumberType)(0)) & NumberName(NumberType).Substring(1) & " is " & CompareText(CompareType) & " " & Amount.ToString
                Case 12
                    Return "The number of " & If(DaysBetweenType = 2, "weekend days", "weekdays") & " from " & DatePairStart & " to " & DatePairEnd & " is " & CompareText(CompareType) & " " & Amount.ToString
            End Select
            Return ""
        End Function

    End Class

End Namespace
