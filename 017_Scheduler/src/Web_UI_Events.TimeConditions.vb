' Builds the HTML table cells for editing an event's time condition and its
' weekday/weekend-days-between condition, and the table row that shows one event on a device page.
' The two condition builders share a pattern: fill drop-down pairs, work out the selected index,
' emit cells, then append the shared end buttons. Any exception inside them is logged and the
' partial HTML built so far is returned. The time builder reads and rewrites the shared
' gTimeCondSelect field. The event row appends each event reference to the shared FullEvList.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.Web
Imports System.Text
Imports Scheduler.Classes

Partial Module Web_UI_Events

#Region "Editing Events - Conditions"

   Friend Function DisplayCondition_Time(ByRef row As Integer) As String
      Dim sb As New StringBuilder
      Dim DropArray() As pair
      Dim index As Integer

      Try

         ' The Value of each pair is the stored condition code and the list position is the
         ' drop-down index, so the two differ by one; "None" uses 99 instead.
         ReDim DropArray(13)
         DropArray(0).Name = "None"
         DropArray(0).Value = "99"
         DropArray(1).Name = "Before sunset"
         DropArray(1).Value = "0"
         DropArray(2).Name = "After sunset"
         DropArray(2).Value = "1"
         DropArray(3).Name = "Before sunrise"
         DropArray(3).Value = "2"
         DropArray(4).Name = "After sunrise"
         DropArray(4).Value = "3"
         DropArray(5).Name = "Minutes Before Sunset"
         DropArray(5).Value = "4"
         DropArray(6).Name = "Minutes After Sunset"
         DropArray(6).Value = "5"
         DropArray(7).Name = "Minutes Before Sunrise"
         DropArray(7).Value = "6"
         DropArray(8).Name = "Minutes After Sunrise"
         DropArray(8).Value = "7"
         DropArray(9).Name = "At"
         DropArray(9).Value = "8"
         DropArray(10).Name = "Before"
         DropArray(10).Value = "9"
         DropArray(11).Name = "After"
         DropArray(11).Value = "10"
         DropArray(12).Name = "Day time (sunrise to sunset)"
         DropArray(12).Value = "11"
         DropArray(13).Name = "Night time (sunset to sunrise)"
         DropArray(13).Value = "12"

         sb.Append(HTML_StartCell(trclass(row), 2, 0, False, 0))

         ' Turns the stored condition code into a drop-down index. For example, stored 8 ("At")
         ' becomes 9, and stored 99 ("None") becomes 0. The result is written back to the shared
         ' field, so this must run once per render.
         If gTimeCondSelect < 0 Then
            gTimeCondSelect = 0
         ElseIf gTimeCondSelect > 50 Then
            gTimeCondSelect = 0
         Else
            gTimeCondSelect += 1
         End If

         sb.Append(FormDropDown("Time Condition:", "time_cond", DropArray, 14, gTimeCondSelect, True, False))

         sb.Append("</td>")
         sb.Append(HTML_StartCell(trclass(row), 3, 0, False, 0))

         ' Cases are drop-down indexes, not stored codes. Index 12 is day time and index 13 is
         ' night time, so neither needs a time box.
         Select Case gTimeCondSelect
            Case 0, 1, 2, 3, 4, 12, 13
               sb.Append("&nbsp;")

            Case 5
               'Minutes Before Sunset
               sb.Append(FormTextBox("(hours:minutes) Before Sunset:", "time", "0:15", 10))

            Case 6
               'Minutes After Sunset
               sb.Append(FormTextBox("(hours:minutes) After Sunset:", "time", "0:15", 10))

            Case 7
               'Minutes Before Sunrise
               sb.Append(FormTextBox("(hours:minutes) Before Sunrise:", "time", "0:15", 10))

            Case 8
               'Minutes After Sunrise
               sb.Append(FormTextBox("(hours:minutes) After Sunrise:", "time", "0:15", 10))

            ' Indexes 9 to 11 (At, Before, After) take a clock time. The label shows the current
            ' culture's short time pattern and the box is prefilled with the current time.
            Case 9, 10, 11
               sb.Append(FormTextBox("(" & CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern & ") Time:", "time", Now.ToShortTimeString, 10))
            Case Else
               sb.Append("&nbsp;")
         End Select

         sb.Append("</td>")

         sb.Append(TriggerFormCondition_EndButtons(row, False))

      Catch ex As Exception
         WriteMon("Error", "Exception building TIME condition(" & Erl() & "): " & ex.Message, "")
      End Try

      Return sb.ToString

   End Function

   ''' <summary>
   ''' Renders the "there are N weekdays/weekend days between date A and date B" editor from an
   ''' existing condition, or with defaults when cd is Nothing.
   ''' </summary>
   Friend Function DisplayCondition_WBetween(ByRef row As Integer, ByRef cd As EventConditionClass) As String
      Dim sb As New StringBuilder
      Dim t As CD_DAYS_BETWEEN
      Dim c As COND_DATE
      Dim dy As Integer
      Dim DropArray() As pair
      Dim DropArray2() As pair
      Dim dta, dtb As Date
      Dim sda, sdb As String

      Try

         ReDim DropArray(1)
         DropArray(0).Name = "Weekdays"
         DropArray(0).Value = "1"
         DropArray(1).Name = "Weekend Days"
         DropArray(1).Value = "2"

         ReDim DropArray2(2)
         DropArray2(0).Name = "Exactly"
         DropArray2(0).Value = "0"
         DropArray2(1).Name = "More Than"
         DropArray2(1).Value = "1"
         DropArray2(2).Name = "Less Than"
         DropArray2(2).Value = "2"

         ' Parsing the short date string drops the time part, so both dates default to today at
         ' midnight.
         dta = Date.Parse(Now.ToShortDateString)
         dtb = Date.Parse(Now.ToShortDateString)

         If Not cd Is Nothing Then
            Try
               ' cond_parm1 holds the day kind (1 or 2), cond_parm2 the comparison (0 to 2) and
               ' cond_parm3 the day count. Out-of-range low values fall back to weekdays and
               ' "exactly".
               t = CType(cd.cond_parm1, CD_DAYS_BETWEEN)
               If t < 1 Then
                  t = CD_DAYS_BETWEEN.WEEKDAYS_BETWEEN
               End If

               c = CType(cd.cond_parm2, COND_DATE)
               If c < 0 Then
                  c = COND_DATE.AT
               End If

               dy = cd.cond_parm3
               If cd.cond_value1 Is Nothing Then cd.cond_value1 = ""
               If cd.cond_value2 Is Nothing Then cd.cond_value2 = ""
               ' A non-empty value that does not parse as a date is kept as raw text in sda/sdb,
               ' so wildcard entries using M, D or Y come back unchanged in the text box.
               If cd.cond_value1 <> "" AndAlso Not Date.TryParse(cd.cond_value1, dta) Then sda = cd.cond_value1 Else dta = Date.Parse(cd.cond_value1)
               If cd.cond_value2 <> "" AndAlso Not Date.TryParse(cd.cond_value2, dtb) Then sdb = cd.cond_value2 Else dtb = Date.Parse(cd.cond_value2)

            Catch ex As Exception
               ' Any failure while reading the stored condition resets every field, including the
               ' stored date strings, to defaults.
               t = CD_DAYS_BETWEEN.WEEKDAYS_BETWEEN
               c = COND_DATE.AT
               dy = 0
               cd.cond_value1 = ""
               cd.cond_value2 = ""
            End Try
         Else
            t = CD_DAYS_BETWEEN.WEEKDAYS_BETWEEN
            c = COND_DATE.AT
            dy = 0
         End If

         sb.Append(HTML_StartCell(trclass(row), 5, 0, False, 0))
         sb.Append("Weekdays or Weekend Days between two dates: (Use M, D, or Y to wildcard Month, Day or Year)<br>" & vbCrLf & vbCrLf)
         sb.Append("There are ")
         sb.Append(FormDropDown("", "w_between_compare", DropArray2, 3, CShort(c), False, False))
         sb.Append(" ")
         sb.Append(FormTextBox("", "w_between_value", dy.ToString, 3))
         sb.Append(" ")
         ' The day-kind values start at 1 and the list starts at 0, so t - 1 picks the entry. For
         ' example, weekend days (2) selects index 1.
         sb.Append(FormDropDown("", "w_between_cond", DropArray, 2, t - 1, False, False))
         sb.Append(" between (" & CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & ") ")
         ' If() shows the unparsed wildcard text when present, otherwise the parsed date in short
         ' form.
         sb.Append(FormTextBox("", "w_between_dateA", If(sda, dta.ToShortDateString), 10))
         sb.Append(" and ")
         sb.Append(FormTextBox("", "w_between_dateB", If(sdb, dtb.ToShortDateString), 10))
         sb.Append(" (Starting date is not included.)")

         sb.Append("</td>")
         sb.Append(TriggerFormCondition_EndButtons(row, False))

      Catch ex As Exception
         WriteMon("Error", "Exception building Weekdays/Weekend Days Between condition(" & Erl() & "): " & ex.Message, "")
      End Try

      Return sb.ToString

   End Function

   ''' <summary>
   ''' Builds one table row for an event on a device page: a post form with note link,
   ''' bulk-operation checkbox and run button, then name, trigger and action cells. With On Error
   ''' Resume Next, a failing step is skipped and the rest of the row is still built.
   ''' </summary>
   Friend Function DisplayDeviceRefEventRow(ByRef ev As EventClass, ByRef evnum As Integer, ByRef rowcolor As String, ByRef dvRef As DeviceClass)
      Dim acts As EventActionClass
      Dim numacts As Integer
      Dim trig As String
      Dim misc As String = ""
      Dim ftag As String = ""
      Dim retval As clsString
      Dim thecmd As String

      On Error Resume Next

      retval = New clsString

      ftag = rowcolor

      retval.Add("<tr>")

      'if event is disabled, then show that in the name cell:

      If (ev.misc And 32) <> 0 Then
         ftag = "tablecelldisabled"
      End If

      'add note link before name

      retval.Add("<form method=""post"" name=""chkOPForm" & ev.evref & """>")
      retval.Add(HTML_StartCell(rowcolor, 1, 3, True, 0))

      ' The note popup is the same for both icons; only the image changes with whether a user note
      ' exists.
      thecmd = "window.open('swpb?operation=eventnote&title=Event%20Note&dvevref=" & ev.evref.ToString & "', '_blank', 'width=600,height=200,top=0,left=0,location=no,menubar=no,resizable=yes,scrollbars=no,status=no,titlebar=yes,toolbar=no');"
      If ev.UserNote.Trim = "" Then
         retval.Add("<a onClick=""" & thecmd & """ href=""javascript://""><img src=""/images/BravoBex/note.gif"" alt=""Display or Edit User Note for " & HttpUtility.HtmlAttributeEncode(ev.Name) & """ border=""0""></a>")
      Else
         retval.Add("<a onClick=""" & thecmd & """ href=""javascript://""><img src=""/images/BravoBex/note-filled.gif"" alt=""Display or Edit User Note for " & HttpUtility.HtmlAttributeEncode(ev.Name) & """ border=""0""></a>")
      End If


      'add checkbox for OP
      retval.Add("<input class=""formcheckbox"" type=""checkbox"" name=""chkOP" & ev.evref & """ value=""" & ev.evref & """ onClick=""buildList(this);"">" & vbCrLf)

      'are we doing global op yet?
      If Len(FullEvList) = 0 Then
         FullEvList = ev.evref.ToString
      Else
         FullEvList &= "," & ev.evref.ToString
      End If

      ' Name suffix from flags: misc bit 8 alone gives " (M)", together with misc2 bit 1 gives "
      ' (B)", and misc2 bit 1 alone gives " (P)".
      If (ev.misc And 8) <> 0 Then
         misc = " (M)"
         If (ev.misc2 And 1) <> 0 Then
            misc = " (B)"
         End If

      Else
         If (ev.misc2 And 1) <> 0 Then
            misc = " (P)"
         Else
            misc = ""
         End If
      End If

      ' A DTMF suffix is added only when the string is longer than one character.
      If Len(ev.dtmf) > 1 Then misc &= " (DTMF=" & ev.dtmf & ")"

      retval.Add(FormGraphicInputButton("", "/images/BravoBex/button_run.gif", "Run", "Run " & ev.Name, ""))
      ' The hidden fields tell the post handler which event to run and where to return. bookmark
      ' matches the "bm" anchor written in the name cell.
      retval.Add(AddHidden("bookmark", Trim(Str(evnum))))
      retval.Add(AddHidden("ref_page", "evdr"))
      If dvRef IsNot Nothing Then
         retval.Add(AddHidden("dvRef", CStr(dvRef.ref)))
      End If

      retval.Add(AddHidden("run_event", ev.Name))
      retval.Add("</td>")

      retval.Add("</form>" & vbCrLf)

      'event name, triggers, actions
      retval.Add(HTML_StartCell(ftag, 1, 0, False, 0))

      retval.Add("<a name=""bm" & Trim(Str(evnum)) & """></a>")

      retval.Add(AddLink("evnm" & Trim(Str(evnum)), HttpUtility.HtmlEncode(ev.Name & misc), Nothing, 0, 0, ""))

      retval.Add("</td>")

      trig = FormatTrigger(ev, "trig" & Trim(Str(evnum)), False)

      retval.Add("<td class=""" & rowcolor & """>" & trig & "</td>")

      retval.Add(HTML_StartCell(ftag, 1, 2, True, 0))

      If ev.actions.Count = 0 Then
         retval.Add(AddLink("actn" & Trim(Str(evnum)), "Add Actions", Nothing, 0, 0, ""))
      Else
         retval.Add(HTML_StartTable(0, 0, 100))
         numacts = 1

         ' Action links carry a 1-based action_index, so the first action is 1.
         For Each acts In ev.actions
            retval.Add(FormatAction(acts, "actn" & Trim(Str(evnum)) & "&action_index=" & CStr(numacts), ev))
            numacts += 1
         Next
         retval.Add("</table>" & vbCrLf)
      End If

      retval.Add("</td>")
      retval.Add("</tr>" & vbCrLf & vbCrLf)

      Return retval.value

   End Function

#End Region

End Module
