' Builds the HTML fragments for the condition rows of the event trigger form, one function per
' kind of condition: even/odd day, moon phase, plug-in conditions, special day and day of the
' week. Each function appends table cells through HTML_StartCell, styled by the row index, fills
' drop-downs from pair arrays and closes with TriggerFormCondition_EndButtons. Values stored in an
' EventConditionClass choose the selected entry, with a default when the object is Nothing or the
' value is below range. Exceptions are logged through WriteMon with Erl, and whatever was built
' before the failure is still returned. The plug-in functions flip the ByRef row with Xor 1, and
' the caller sees the new value.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Globalization
Imports Scheduler.Classes

Partial Module Web_UI_Events
    Friend Function DisplayCondition_EvenOdd(ByRef row As Integer, ByRef cd As EventConditionClass) As String
        Dim sb As New StringBuilder
        Dim cd_parm1 As CD_DAY_EVENODD_TYPE
        ' items(3) declares four entries, indexes 0 to 3. Their values 1 to 4 are the stored
        ' condition codes.
        Dim items(3) As pair
        Dim ex As Exception = Nothing

        Try
            items(0).Name = "an EVEN day for the MONTH"
            items(0).Value = (1).ToString
            items(1).Name = "an ODD day for the MONTH"
            items(1).Value = (2).ToString
            items(2).Name = "an EVEN day for the YEAR"
            items(2).Value = (3).ToString
            items(3).Name = "an ODD day for the YEAR"
            items(3).Value = (4).ToString

            If Not cd Is Nothing Then
                ' A conversion failure is caught here rather than by the outer handler, so a bad
                ' stored value still renders the control with the default choice.
                Try
                    cd_parm1 = CType(cd.cond_parm1, CD_DAY_EVENODD_TYPE)
                Catch ex
                    cd_parm1 = -1
                End Try
            Else
                cd_parm1 = -1
            End If
            ' Both the Nothing case and a failed conversion set -1, so they reach this default in
            ' the same way.
            If cd_parm1 < 1 Then cd_parm1 = CD_DAY_EVENODD_TYPE.MONTH_EVEN

            sb.Append(HTML_StartCell(trclass(row), 2, 0, False, 0))
            sb.Append("Even or Odd Day conditions:" & vbCrLf)
            sb.Append("</td>")

            sb.Append(HTML_StartCell(trclass(row), 3, 0, False, 0))
            sb.Append("Today is ")
            ' The selected index is the stored code minus one. For example, a stored 3 selects
            ' items(2), "an EVEN day for the YEAR".
            sb.Append(FormDropDown("", "d_even_odd_cond", items, 4, cd_parm1 - 1, False, False))
            sb.Append("</td>")

            sb.Append(TriggerFormCondition_EndButtons(row, False))
        Catch ex
            WriteMon("Error", "Exception building Even/Odd condition(" & Erl.ToString & "): " & ex.Message, "")
        End Try
        Return sb.ToString
    End Function
    Friend Function DisplayCondition_MoonPhase(ByRef row As Integer, ByRef cd As EventConditionClass) As String
        Dim sb As New StringBuilder
        Dim cd_parm1 As CD_MOON
        ' Eight phases, coded 1 to 8 from Waning Crescent round to New. The list order is also the
        ' selection order.
        Dim items(7) As pair
        Dim ex As Exception = Nothing

        Try
            items(0).Name = "Waning Crescent"
            items(0).Value = (1).ToString
            items(1).Name = "Last Quarter"
            items(1).Value = (2).ToString
            items(2).Name = "Waning Gibbous"
            items(2).Value = (3).ToString
            items(3).Name = "Full"
            items(3).Value = (4).ToString
            items(4).Name = "Waxing Gibbous"
            items(4).Value = (5).ToString
            items(5).Name = "First Quarter"
            items(5).Value = (6).ToString
            items(6).Name = "Waxing Crescent"
            items(6).Value = (7).ToString
            items(7).Name = "New"
            items(7).Value = (8).ToString

            If Not cd Is Nothing Then
                Try
                    cd_parm1 = CType(cd.cond_parm1, CD_MOON)
                Catch ex
                    cd_parm1 = -1
                End Try
            Else
                cd_parm1 = -1
            End If
            If cd_parm1 < 1 Then cd_parm1 = CD_MOON.a_WANING_CRESCENT

            sb.Append(HTML_StartCell(trclass(row), 2, 0, False, 0))
            sb.Append("Moon phase conditions:" & vbCrLf)
            sb.Append("</td>")

            sb.Append(HTML_StartCell(trclass(row), 3, 0, False, 0))
            sb.Append("The Moon is ")
            ' As with even/odd, the index is the stored code minus one. For example, a stored 4
            ' selects items(3), "Full".
            sb.Append(FormDropDown("", "moon_cond", items, 8, cd_parm1 - 1, False, False))
            sb.Append("</td>")

            sb.Append(TriggerFormCondition_EndButtons(row, False))
        Catch ex
            WriteMon("Error", "Exception building Moon Phase condition(" & Erl.ToString & "): " & ex.Message, "")
        End Try
        Return sb.ToString
    End Function
    ''' <summary>
    ''' item_row holds one or two tab-separated lines. In each line, field 0 is the plug-in name,
    ''' field 1 the condition name, field 4 is passed as the first argument of FormDropDown, and
    ''' fields 5 onward are the drop-down options.
    ''' </summary>
    Friend Function DisplayCondition_Plugins(ByRef row As Integer, ByRef cd As EventConditionClass, ByRef item_row() As String) As String
        Dim work() As String
        Dim i As Integer
        Dim s As New StringBuilder
        Dim items() As pair
        Dim item_count, ix As Integer
        Dim ex As Exception

        Try
            work = Split(item_row(0), vbTab)
            ' Counts the fields after index 4. For example, seven fields give UBound 6, so
            ' item_count is 2 and items gets three entries: a blank one at 0, then work(5) and
            ' work(6).
            item_count = UBound(work) - 5 + 1
            If item_count < 0 Then item_count = 0
            ReDim items(item_count)
            ' Entry 0 is always blank, and selected index 0 is passed below, so the drop-down
            ' opens with nothing chosen.
            items(0).Name = ""
            items(0).Value = ""
            ix = 0
            If item_count > 0 Then
                For i = 0 To item_count - 1
                    If UBound(work) < i + 5 Then
                        ix += 1
                        items(i + 1).Name = ""
                        items(i + 1).Value = ""
                    Else
                        ' Each option uses the same text for its display name and its submitted
                        ' value.
                        items(i + 1).Name = work(i + 5)
                        items(i + 1).Value = work(i + 5)
                    End If
                Next
            End If
            If ix > 0 Then ReDim Preserve items(0 To item_count - ix)
            ' The hidden plug-in and condition names are posted with the form alongside the
            ' selected option.
            s.Append(AddHidden("pi_name", work(0)))
            s.Append(AddHidden("pi_cond_name", work(1)))
            s.Append(HTML_StartCell(trclass(row), 2, 0, False, 0))
            s.Append(FormDropDown(work(4), "pi_condition", items, UBound(items) + 1, 0, False, False))
            s.Append("</td>")

            ' A second line adds a second drop-down, pi_condition2, in its own cell, built with
            ' the same option layout as the first.
            If UBound(item_row) > 0 Then
                work = Split(item_row(1), vbTab)
                item_count = UBound(work) - 5 + 1
                ReDim items(item_count)
                items(0).Name = ""
                items(0).Value = ""
                ix = 0
                If item_count > 0 Then
                    For i = 0 To item_count - 1
                        If UBound(work) < i + 5 Then
                            ix += 1
                            items(i + 1).Name = ""
                            items(i + 1).Value = ""
                        Else
                            items(i + 1).Name = work(i + 5)
                            items(i + 1).Value = work(i + 5)
                        End If
                    Next
                End If
                If ix > 0 Then ReDim Preserve items(0 To item_count - ix)
                s.Append(HTML_StartCell(trclass(row), 3, 0, False, 0))
                s.Append(FormDropDown(work(4), "pi_condition2", items, UBound(items) + 1, 0, False, False))
                s.Append("</td>")
            End If
            s.Append(TriggerFormCondition_EndButtons(row, False))
            ' row is ByRef, so this toggle between 0 and 1 for the two-line case is seen by the
            ' caller.
            If UBound(item_row) > 0 Then row = row Xor 1
        Catch ex
            WriteMon("Error", "Exception building Plug-In conditions(" & Erl.ToString & "): " & ex.Message, "")
        End Try
        Return s.ToString
    End Function
    ''' <summary>
    ''' Renders a plug-in condition whose markup is supplied ready-made in Work.item_row instead of
    ''' as a list of options.
    ''' </summary>
    Private Function DisplayCondition_PlugHTML(ByRef row As Integer, ByRef cd As EventConditionClass, ByRef Work As clsConditionWork) As String
        If Work Is Nothing Then Return ""
        Dim parts() As String
        Dim s As New StringBuilder

        Try
            ' The limit of 3 keeps any tabs after the second one inside parts(2), so the plug-in's
            ' HTML is not cut apart.
            parts = Split(Work.item_row, vbTab, 3)
            ' A line with fewer than two tabs has no HTML part, and the function then returns an
            ' empty fragment.
            If UBound(parts) < 2 Then Return ""
            s.Append(AddHidden("pi_name", Work.PlugName))
            s.Append(AddHidden("pi_cond_name", Work.CondName))
            ' condition_html marks the post as coming from plug-in markup rather than from the
            ' pi_condition drop-downs.
            s.Append(AddHidden("condition_html", True))
            s.Append(HTML_StartCell(trclass(row), 5, 0, False, 0))
            s.Append(parts(2))
            s.Append("</td>")
            s.Append(TriggerFormCondition_EndButtons(row, False))
            row = row Xor 1
        Catch ex As Exception
            WriteMon("Error", "Exception building Plug-In conditions(" & Erl.ToString & "): " & ex.Message, "")
        End Try
        Return s.ToString
    End Function
    ''' <summary>
    ''' cd must not be Nothing, because cd.plugin is read before the Try block begins.
    ''' </summary>
    Private Function EditCondition_PlugHTML(ByRef row As Integer, ByRef cd As EventConditionClass) As String
        Dim parts() As String
        Dim s As New StringBuilder

        ' cd.plugin holds the plug-in name and the condition name separated by Chr(2). Surrounding
        ' spaces are trimmed when each part is used.
        parts = Split(cd.plugin, Chr(2))
        Try
            If UBound(parts) < 1 Then Return ""
            s.Append(AddHidden("pi_name", parts(0).Trim))
            s.Append(AddHidden("pi_cond_name", parts(1).Trim))
            s.Append(AddHidden("condition_html", True))
            ' condition_edit carries cd.cond_order, so the posted form names the existing
            ' condition being edited.
            s.Append(AddHidden("condition_edit", cd.cond_order.ToString))
            s.Append(HTML_StartCell(trclass(row), 5, 0, False, 0))
            ' The plug-in builds its own editing markup from the condition's saved string, through
            ' gHSPI.ConditionUI with -1 as the second argument.
            s.Append(gHSPI.ConditionUI(parts(0).Trim, -1, cd.Save_String))
            s.Append("</td>")
            ' This is the only function here that passes True to TriggerFormCondition_EndButtons.
            s.Append(TriggerFormCondition_EndButtons(row, True))
            row = row Xor 1
        Catch ex As Exception
            WriteMon("Error", "Exception building Plug-In condition for editing(" & Erl.ToString & "): " & ex.Message, "")
        End Try
        Return s.ToString
    End Function
    Friend Function DisplayCondition_SpecialDay(ByRef row As Integer, ByRef cd As EventConditionClass) As String
        Dim sb As New StringBuilder
        Dim cd_parm1 As CD_DAY_IS_TYPE
        Dim cd_parm2, cd_parm3 As Integer
        ' Three drop-downs: ordinal (6 entries), day (9 entries) and month (13 entries).
        Dim items1(5), items2(8), items3(12) As pair
        Dim item_idx As Integer
        Dim ex As Exception = Nothing

        Try
            items1(0).Name = "First"
            items1(0).Value = (1).ToString
            items1(1).Name = "Second"
            items1(1).Value = (2).ToString
            items1(2).Name = "Third"
            items1(2).Value = (3).ToString
            items1(3).Name = "Fourth"
            items1(3).Value = (4).ToString
            items1(4).Name = "Fifth"
            ' Fifth carries code 6 and Last carries code 5, so code order differs from list order.
            ' The Select Case below maps the stored code to a list position.
            items1(4).Value = (6).ToString
            items1(5).Name = "Last"
            items1(5).Value = (5).ToString
            ' Day names come from the current culture. Values 0 to 6 follow DayOfWeek numbering,
            ' with Sunday as 0.
            items2(0).Name = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(DayOfWeek.Sunday)
            items2(0).Value = (0).ToString
            items2(1).Name = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(DayOfWeek.Monday)
            items2(1).Value = (1).ToString
            items2(2).Name = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(DayOfWeek.Tuesday)
            items2(2).Value = (2).ToString
            items2(3).Name = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(DayOfWeek.Wednesday)
            items2(3).Value = (3).ToString
            items2(4).Name = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(DayOfWeek.Thursday)
            items2(4).Value = (4).ToString
            items2(5).Name = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(DayOfWeek.Friday)
            items2(5).Value = (5).ToString
            items2(6).Name = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(DayOfWeek.Saturday)
            items2(6).Value = (6).ToString
            items2(7).Name = "Weekday"
            items2(7).Value = "7"
            items2(8).Name = "Weekend Day"
            items2(8).Value = "8"
            ' item_idx serves first as the month counter, 1 to 12, and is reused below as the
            ' ordinal selection index.
            For item_idx = 1 To 12
                items3(item_idx - 1).Name = CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(item_idx)
                items3(item_idx - 1).Value = item_idx.ToString
            Next
            items3(12).Name = "Any Month"
            ' The integer 13 is converted to the Value field implicitly under Option Strict Off.
            ' Code 13 means any month.
            items3(12).Value = 13

            If Not cd Is Nothing Then
                ' This conversion has no inner Try. A failure reaches the outer handler, which
                ' logs it and returns an empty fragment, because nothing has been appended yet.
                cd_parm1 = CType(cd.cond_parm1, CD_DAY_IS_TYPE)
                If cd_parm1 < 1 Then cd_parm1 = CD_DAY_IS_TYPE.FIRST
                cd_parm2 = CInt(cd.cond_parm2)
                ' Defaults are FIRST, Sunday (0) and January (1). Values above range are not
                ' changed here.
                If cd_parm2 < 0 Then cd_parm2 = 0
                cd_parm3 = CInt(cd.cond_parm3)
                If cd_parm3 < 1 Then cd_parm3 = 1
            Else
                cd_parm1 = CD_DAY_IS_TYPE.FIRST
                cd_parm2 = 0
                cd_parm3 = 1
            End If

            sb.Append(HTML_StartCell(trclass(row), 2, 0, False, 0))
            sb.Append("Special Day conditions:" & vbCrLf)
            sb.Append("</td>")

            sb.Append(HTML_StartCell(trclass(row), 3, 0, False, 0))
            sb.Append("Today is the ")
            ' Reset to 0, so a code matching no Case selects First.
            item_idx = 0
            Select Case cd_parm1
                Case CD_DAY_IS_TYPE.FIRST
                    item_idx = 0
                Case CD_DAY_IS_TYPE.SECOND
                    item_idx = 1
                Case CD_DAY_IS_TYPE.THIRD
                    item_idx = 2
                Case CD_DAY_IS_TYPE.FOURTH
                    item_idx = 3
                Case CD_DAY_IS_TYPE.FIFTH
                    item_idx = 4
                Case CD_DAY_IS_TYPE.LAST
                    item_idx = 5
            End Select
            sb.Append(FormDropDown("", "w_day_is_compare", items1, UBound(items1) + 1, CShort(item_idx), False, False))
            sb.Append(" ")
            ' Day codes equal list positions, so cd_parm2 is used directly as the index. For
            ' example, 7 selects Weekday.
            sb.Append(FormDropDown("", "w_day_is_dow", items2, 9, CShort(cd_parm2), False, False))
            sb.Append(" of ")
            ' Month codes start at 1, so the index is the code minus one. For example, 13 selects
            ' items3(12), Any Month.
            sb.Append(FormDropDown("", "w_day_is_month", items3, 13, cd_parm3 - 1, False, False))
            sb.Append("</td>")

            sb.Append(TriggerFormCondition_EndButtons(row, False))
        Catch ex
            WriteMon("Error", "Exception building Special Day condition(" & Erl.ToString & "): " & ex.Message, "")
        End Try
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Uses its own class table instead of trclass, so row must be 0 or 1. Any other value raises
    ''' an exception, which is logged, and an empty fragment is returned.
    ''' </summary>
    Friend Function DisplayCondition_DayOfWeek(ByRef row As Integer) As String
        Dim sb As New StringBuilder
        Dim classes(1) As String

        classes(0) = "tableroweven"
        classes(1) = "tablerowodd"
        Try
            sb.Append(HTML_StartCell(classes(row), 5, 0, False, 0)) 'condition
            sb.Append("Day of the week is: ")
            ' The checkboxes run Monday through Sunday and are all created with the same arguments
            ' apart from label and field name.
            sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Monday) & " ", "c_mon", "ON", True, False))
            sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Tuesday) & " ", "c_tue", "ON", True, False))
            sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Wednesday) & " ", "c_wed", "ON", True, False))
            sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Thursday) & " ", "c_thur", "ON", True, False))
            sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Friday) & " ", "c_fri", "ON", True, False))
            sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Saturday) & " ", "c_sat", "ON", True, False))
            sb.Append(FormCheckBox(DayOfWeekAbbreviation(DayOfWeek.Sunday) & " ", "c_sun", "ON", True, False))
            sb.Append("</td>")
            sb.Append(TriggerFormCondition_EndButtons(row, False))
        Catch ex As Exception
            WriteMon("Error", "Exception building TIME condition(" & Erl.ToString & "): " & ex.Message, "")
        End Try
        Return sb.ToString
    End Function
End Module
