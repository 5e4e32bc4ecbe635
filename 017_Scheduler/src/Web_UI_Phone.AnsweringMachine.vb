' Builds the HTML for a voicemail web page. It checks the user's page permission, picks a mailbox,
' turns each message into a call-log record, and renders either a compact list or a full
' answering-machine panel driven by generated JavaScript. The mailbox comes from an optional scan
' for unread messages, else from a per-user setting in the plugin INI, else from the default
' mailbox; the fallback choice is written back to that setting. Messages are keyed by a sortable
' timestamp string, so both layouts number them oldest first. In the full layout the client
' functions depend on the column order of a server-written JavaScript array, and they send actions
' to the server by pointing a sound element at action URLs.
Option Strict Off
Option Explicit On

Imports System.Text

Imports Scheduler.Classes
Imports HomeSeerAPI

Partial Module Web_UI_Phone

    ''' <summary>
    ''' Returns an HTML fragment for the voicemail page. intStart is only read here: it seeds the
    ''' selected-message counter when oldest-first display is on, and it sets the curPos hidden
    ''' field. Page security, the mailbox choice and the module-level flags intUsePPC,
    ''' gDisplayOldestVMFirst, gPhoneEditAfterAdd and intHeadStyle decide which markup is produced.
    ''' </summary>
    Private Function answeringMachine(ByRef intStart As Short) As String
        'convert system.collection list to collection based list.

        Dim boolPhoneBook As Boolean
        Dim objMsg As clsMessageFile
        Dim strCallTime As String = "", strCallFrom As String = "", strCallStat As String = "", strDate As String = ""
        Dim strCallLength As String = "", strCallNumber As String = "", strCallNumberType As String = "", strImage As String = ""
        Dim strVisReadImage As String = "", strVisUnReadImage As String = ""
        Dim strSelectedVoiceMailBox As String = ""
        ' Holds the "|"-separated fields of an address-book record returned by CheckAddressBook.
        Dim astrDisplay() As String
        Dim sb As New System.Text.StringBuilder
        Dim objMailBox As clsMailbox
        Dim objCall As clsCallLog
        ' Keys are fixed-width timestamp strings and values are clsCallLog records, so iterating
        ' by index yields messages in time order.
        Dim sortList As New SortedList
        ' A 1-based copy of sortList's values; both layouts and the JavaScript counter use its
        ' numbering.
        Dim funkyCollection As New Microsoft.VisualBasic.Collection
        Dim sortMBList As New SortedList
        Dim intLength As Short, intAlreadyRead As Short, Iterate3 As Short, intNewCount As Short, intTotalCount As Short
        Dim intSeconds As Short, intMinuites As Short, intHours As Short

        Dim strSectionColor As String = ""
        ' With On Error Resume Next, a statement that raises a run-time error is skipped and
        ' execution continues with the next one, so the function still returns whatever HTML has
        ' been built.
        On Error Resume Next
        Dim strPageFeature As String
        Dim intPageSecurity As Integer

        ' strUserName is not declared here. It is set from the current web user and used both in
        ' the denial text and as the prefix of per-user INI keys such as "selectmbox" and
        ' "ppcshowanswer".
        strUserName = gCurrentUserObj.username

        strPageFeature = "page_answer"

        ' A security level of 0 for the "page_answer" feature means no access; any other value
        ' lets the page render.
        intPageSecurity = GetPageSecurity(strPageFeature)
        sb = New Text.StringBuilder

        ' A denied user gets only a one-row table naming them, and nothing below runs.
        If intPageSecurity = 0 Then
            sb.Append(vbNewLine)
            sb.Append("<table>")
            sb.Append("<tr class=""tableheader"">")
            sb.Append("<td>Security Check</td>")
            sb.Append("</tr>" & vbNewLine)
            sb.Append(vbNewLine)
            sb.Append("<tr class=""tablerowodd"">")
            sb.Append("<td>You (" & strUserName & ") do not have access to this page.<br>Contact your system administrator if you should have access to this page.</td>")
            sb.Append("</tr>" & vbNewLine)
            sb.Append(vbNewLine)
            sb.Append("</table>")
            sb.Append(vbNewLine)
            Return sb.ToString
        End If

        ' Optional selection by unread messages: when gFirstEmptyMailbox is set, the code may jump
        ' straight to MailboxSelected with a mailbox chosen here, bypassing the saved per-user
        ' choice.
        If gFirstEmptyMailbox Then
            ' sFirstEmptyMailbox acts as a one-shot switch. A non-blank value is cleared and this
            ' request falls through to the saved setting, so the next request performs the scan
            ' again.
            If sFirstEmptyMailbox Is Nothing Then sFirstEmptyMailbox = ""
            If sFirstEmptyMailbox.Trim <> "" Then
                sFirstEmptyMailbox = ""
            Else
                ' If the default mailbox has unread messages, it is used directly through the Else
                ' branch below.
                objMailBox = ghsp.MBGetDefault()
                If objMailBox.unread_messages <= 0 Then
                    ' Scans the mailboxes in list order. Example: with boxes A (empty), B (3 read)
                    ' and C (2 unread), B is remembered as the first box with any messages, then
                    ' C's unread count triggers the jump. If C had no unread messages, B would be
                    ' shown after the loop.
                    sortMBList = GetMBList(True)
                    If sortMBList.Count > 0 Then
                        Dim intBoxNumber, intFirstEmpty As Integer
                        intFirstEmpty = -1
                        For intBoxNumber = 0 To sortMBList.Count - 1
                            objMailBox = sortMBList.GetByIndex(intBoxNumber)
                            ' Only the first mailbox that holds messages is recorded, because
                            ' intFirstEmpty is set only while it is still -1.
                            If objMailBox.total_messages > 0 And intFirstEmpty < 0 Then intFirstEmpty = intBoxNumber
                            If objMailBox.unread_messages > 0 Then GoTo MailboxSelected
                        Next
                        ' If no mailbox holds any message, nothing is chosen here and the
                        ' saved-setting path below runs.
                        If intFirstEmpty > -1 Then
                            objMailBox = sortMBList.GetByIndex(intFirstEmpty)
                            GoTo MailboxSelected
                        End If
                    End If
                Else
                    GoTo MailboxSelected
                End If
            End If
        End If

        ' The per-user key is the user name plus "selectmbox" in the plugin INI's Settings
        ' section; an empty value means no choice has been saved.
        strSelectedVoiceMailBox = GetSettingWithFile("", "Settings", strUserName & "selectmbox", "", PluginIni)

        ghsp.MBSort()

        ' A blank or unknown saved name falls back to the default mailbox, and that mailbox's name
        ' is written back so later requests read a valid choice.
        If Trim(strSelectedVoiceMailBox) = "" Then
            objMailBox = ghsp.MBGetDefault()
            SaveSettingWithFile("", "Settings", strUserName & "selectmbox", objMailBox.username, PluginIni)
            strSelectedVoiceMailBox = objMailBox.username
        Else
            objMailBox = ghsp.MBGetByName(strSelectedVoiceMailBox)
            If objMailBox Is Nothing Then
                objMailBox = ghsp.MBGetDefault()
                SaveSettingWithFile("", "Settings", strUserName & "selectmbox", objMailBox.username, PluginIni)
                strSelectedVoiceMailBox = objMailBox.username
            End If
        End If

' Both paths meet here with objMailBox set. After a jump, strSelectedVoiceMailBox keeps its empty
' starting value, so the mailbox label below reads "Default".
MailboxSelected:
        intTotalCount = objMailBox.total_messages
        intNewCount = objMailBox.unread_messages
        intAlreadyRead = intTotalCount - intNewCount

        ' An empty mailbox still gets one placeholder record named "No Messages", keyed by the
        ' current time. Both layouts therefore have one entry to render, and later code recognises
        ' the placeholder by that caller name.
        If intTotalCount = 0 Then
            objCall = New clsCallLog
            objCall.CallFrom = "No Messages"
            objCall.NumType = "Number"
            sortList.Add(Format(Now, "yyyyMMddHHmmssff"), objCall)
        Else
            ' Messages are read by 1-based index from 1 to total_messages.
            For Iterate3 = 1 To intTotalCount
                objCall = New clsCallLog

                ' Each message supplies the file name, date, line, caller ID, length and read flag
                ' copied into the record.
                objMsg = objMailBox.messages.Item(Iterate3)
                objCall.FileName = objMsg.FileName
                objCall.CallDateTime = objMsg.mdate
                objCall.LineNum = objMsg.LineNum
                ' CheckAddressBook receives the trimmed caller-ID number. An empty result means
                ' the number was not found; otherwise the result is a "|"-separated record.
                objCall.CallNumber = CheckAddressBook(objMsg.CIDNumber.Trim)
                ' For an unknown caller, the caller-ID name and formatted number are shown, the
                ' type is labelled "Number", and there is no display image.
                If objCall.CallNumber = "" Then
                    objCall.CallFrom = objMsg.CIDName
                    objCall.CallNumber = formatPhone(objMsg.CIDNumber)
                    objCall.NumType = "Number"
                    objCall.InPBook = False
                    objCall.Display = ""
                Else
                    ' Record fields as used here: 0 and 1 are joined with a space to form the
                    ' caller name, 2 is the number-type label, 3 the number, and 4 the display
                    ' image path.
                    astrDisplay = Strings.Split(objCall.CallNumber, "|")
                    objCall.CallFrom = astrDisplay(0) & " " & astrDisplay(1)
                    objCall.CallNumber = astrDisplay(3)
                    objCall.NumType = astrDisplay(2)
                    objCall.InPBook = True
                    objCall.Display = astrDisplay(4)
                End If
                ' Double quotes are stripped from the caller name, which is later placed inside
                ' HTML and inside JavaScript string literals.
                objCall.CallFrom = Replace(objCall.CallFrom, """", "")
                ' The length is held in a Short, so it covers up to 32767.
                intLength = CShort(objMsg.length)
                sb = New System.Text.StringBuilder

                ' The length is treated as whole seconds. Example: 3725 gives hours Int(1.03)=1,
                ' minutes Int(125/60)=2 and seconds 125-120=5, written "1:02:05". An input of 45
                ' gives "0:45".
                intHours = CShort(Int(intLength / 3600))
                intMinuites = CShort(Int((intLength - (intHours * 3600)) / 60))
                intSeconds = CShort(intLength - (intHours * 3600) - (intMinuites * 60))

                ' Hours appear only when non-zero and are not zero-padded. Minutes are padded to
                ' two digits when non-zero and printed as a single "0" when zero.
                If intHours > 0 Then
                    sb.Append(intHours)
                    sb.Append(":")
                End If
                If intMinuites > 0 Then
                    If intMinuites < 10 Then
                        sb.Append("0")
                    End If
                    sb.Append(intMinuites)
                Else
                    sb.Append("0")
                End If
                sb.Append(":")
                If intSeconds < 10 Then
                    sb.Append("0")
                End If
                sb.Append(intSeconds)

                objCall.Length = sb.ToString
                sb = New System.Text.StringBuilder
                ' "R" and "U" are the status codes the JavaScript compares against to toggle the
                ' read and unread buttons.
                If objMsg.HasBeenRead Then
                    objCall.Status = "R"
                Else
                    objCall.Status = "U"
                End If
                ' The "yyyyMMddHHmmssff" key is fixed-width, so SortedList's string order matches
                ' chronological order down to hundredths of a second. SortedList.Add raises an
                ' error on a repeated key; under On Error Resume Next, that record is not added.
                sortList.Add(Format(objMsg.mdate, "yyyyMMddHHmmssff"), objCall)
            Next
        End If

        ' Empties the collection by repeatedly removing its first (1-based) item.
        While funkyCollection.Count > 0
            funkyCollection.Remove(1)
        End While

        ' Copies the records in key order, so item 1 is the oldest message and item Count the
        ' newest.
        For Iterate3 = 0 To sortList.Count - 1
            funkyCollection.Add(sortList.GetByIndex(Iterate3)) 'Create new record at the end of the new collection.

        Next

        sb = New System.Text.StringBuilder

        ' intUsePPC = 1 selects a compact layout with a mailbox dropdown and one table row per
        ' message; any other value renders the full answering-machine panel.
        If intUsePPC = 1 Then
            ' Lists the mailboxes for the dropdown; each option's value and text are the mailbox
            ' user name.
            sortMBList = GetMBList(False)
            sb.Append(vbNewLine)
            sb.Append("<br>")
            sb.Append("<table width=""100%"">")
            sb.Append(HTML_StartRow)
            sb.Append("<td  colspan=""5"" bgcolor=""")
            ' Colors for the compact layout come from the PocketPC section of hspi_touchpad.ini,
            ' defaulting to "#ffffff".
            sb.Append(GetSettingWithFile("", "PocketPC", "titleColor", "#ffffff", "hspi_touchpad.ini"))
            sb.Append(""">")
            sb.Append("<font size=""4""><b>Messages</b></font></td>")
            sb.Append("</tr>" & vbNewLine)
            sb.Append(vbNewLine)
            sb.Append(HTML_StartRow)
            ' The dropdown posts back to the answer page with headstyle=1, and the option matching
            ' the saved mailbox name is marked selected.
            sb.Append("<form method=""post"" action=""/hspw?page=answer&headstyle=1"">")
            sb.Append("<td  colspan=""5"">")
            sb.Append(vbNewLine)
            sb.Append("<select name=""vboxnmuber"">")
            sb.Append(vbNewLine)
            Dim objtem As Collections.DictionaryEntry
            For Each objtem In sortMBList
                objMailBox = objtem.Value
                sb.Append("<option ")
                If strSelectedVoiceMailBox = objMailBox.username Then
                    sb.Append("selected ")
                End If
                sb.Append("value=""")
                sb.Append(objMailBox.username)
                sb.Append(""">")
                sb.Append(objMailBox.username)
                sb.Append("</option>")
                sb.Append(vbNewLine)
            Next
            sb.Append("</select><input type=""submit"" name=""changebox"" value=""Change"">")
            sb.Append("</td>")
            sb.Append(vbNewLine)
            sb.Append("<input type=""hidden""  name=""ref_page"" value=""hspw"">")
            sb.Append("</form>")
            sb.Append("</tr>" & vbNewLine)
            sb.Append("</table>")
            sb.Append(vbNewLine)
            sb.Append("<table>")
            sb.Append(vbNewLine)

            If intTotalCount = 0 Then
                sb.Append("<tr><td colspan=""5"">No Messages</td></tr>")
                sb.Append(vbNewLine)
            Else
                ' For the placeholder record, two blank lines take the place of the date and time.
                For Iterate3 = 1 To funkyCollection.Count
                    objCall = funkyCollection.Item(Iterate3)
                    sb.Append("<tr valign=""top"" bgcolor=""")
                    sb.Append(GetSettingWithFile("", "PocketPC", "tablecell", "#ffffff", "hspi_touchpad.ini"))
                    sb.Append(""">")
                    sb.Append("<td>")
                    If objCall.CallFrom = "No Messages" Then
                        sb.Append(" ")
                        sb.Append("<br>")
                        sb.Append(" ")
                        sb.Append("<br>")
                    Else
                        ' The date is written as weekday, abbreviated month, day and year with
                        ' commas removed; the time uses the long-time pattern.
                        sb.Append(Replace(Format(objCall.CallDateTime, "ddd, MMM d, yyyy"), ",", ""))
                        sb.Append("<br>")
                        sb.Append(FormatDateTime(objCall.CallDateTime, vbLongTime))
                        sb.Append("<br>")
                    End If
                    ' The caller name and number are HTML-encoded. The play link passes the
                    ' message file name to the vmailplay action.
                    sb.Append(System.Net.WebUtility.HtmlEncode(objCall.CallFrom))
                    sb.Append("<br>")
                    sb.Append(objCall.NumType)
                    sb.Append(": ")
                    sb.Append(System.Net.WebUtility.HtmlEncode(objCall.CallNumber))
                    sb.Append("</td>")
                    sb.Append("<td>")
                    sb.Append("<a href=""/hspw?doaction=vmailplay&message_file=")
                    sb.Append(objCall.FileName)
                    sb.Append(""">")
                    sb.Append("<img border=""0"" src=""/images/HomeSeer/ui/ui/Phone/ppc_playlocal.gif"">")
                    sb.Append("</a>")
                    sb.Append("</td>")
                    sb.Append("</tr>" & vbNewLine)
                    sb.Append(vbNewLine)
                    ' The caller-image row appears only when the record has a display image and
                    ' the per-user "ppcshowanswer" setting converts to True.
                    If objCall.Display <> "" Then
                        If CBool(GetSettingWithFile("", "Settings", strUserName & "ppcshowanswer", "", PluginIni)) Then
                            sb.Append("<tr bgcolor=""")
                            sb.Append(strSectionColor)
                            sb.Append(""">")
                            sb.Append("<td colspan=""2"">")
                            sb.Append("<img src=""")
                            sb.Append(objCall.Display)
                            sb.Append(""">")
                            sb.Append("</td>")
                            sb.Append("</tr>" & vbNewLine)
                        End If
                    End If
                Next
            End If
            sb.Append("</table>")

        Else

            ' Full layout: inline styles, then a script holding aCallerArray and its handler
            ' functions, then a table whose span ids and form fields those functions read and
            ' write.
            sb.Append(vbNewLine)
            sb.Append("<style>")
            sb.Append(vbNewLine)
            sb.Append(".messagetext {font-size : 12pt; color: white; }")
            sb.Append(vbNewLine)
            sb.Append("td {padding-left : 3px; padding-right : 3px; font-family : Verdana, Arial, sans-serif; font-size : 8pt; }")
            sb.Append(vbNewLine)
            sb.Append("</style>")
            sb.Append(vbNewLine)
            sb.Append("<script type=""text/javascript"">")
            sb.Append(vbNewLine)
            ' Each message becomes a ten-element array: 0 date, 1 time, 2 caller, 3 number, 4
            ' status R/U, 5 file name, 6 length, 7 number type, 8 "Yes"/"No" for address book, 9
            ' image path. The client functions index these positions, so the order written below
            ' must not change.
            sb.Append("var aCallerArray = new Array( ")
            For Iterate3 = 1 To funkyCollection.Count
                objCall = funkyCollection.Item(Iterate3)
                ' In VB, And binds tighter than Or. This therefore picks item 1 (the oldest) when
                ' gDisplayOldestVMFirst is set and the last item (the newest) otherwise. That
                ' record fills the panel's initial text and button visibility.
                If gDisplayOldestVMFirst And Iterate3 = 1 Or (Not gDisplayOldestVMFirst And Iterate3 = funkyCollection.Count) Then
                    If intTotalCount = 0 Then
                        strCallFrom = "No Messages"
                    Else
                        ' Names longer than 25 characters are cut to 24 characters plus "...".
                        ' Example: a 30-character name becomes 27 characters.
                        If Len(objCall.CallFrom) > 25 Then
                            strCallFrom = Strings.Left(objCall.CallFrom, 24) & "..."
                        Else
                            strCallFrom = objCall.CallFrom
                        End If
                    End If
                    strCallNumber = objCall.CallNumber
                    If strCallFrom = "No Messages" Then
                        strDate = ""
                        strCallTime = ""
                    Else
                        strDate = Replace(Format(objCall.CallDateTime, "ddd, MMM d, yyyy"), ",", "")
                        strCallTime = FormatDateTime(objCall.CallDateTime, vbLongTime)
                    End If
                    strCallStat = objCall.Status
                    strCallLength = objCall.Length
                    strCallNumberType = objCall.NumType
                    boolPhoneBook = objCall.InPBook
                    strImage = objCall.Display
                    ' A read message hides the "mark read" button and shows "mark unread"; an
                    ' unread message gets the reverse. playMe applies the same rule on the client.
                    If strCallStat = "R" Then
                        strVisReadImage = "none"
                        strVisUnReadImage = ""
                    Else
                        strVisReadImage = ""
                        strVisUnReadImage = "none"
                    End If

                End If
                sb.Append("new Array(""")
                ' The placeholder record gets single spaces in its date and time columns.
                If objCall.CallFrom = "No Messages" Then
                    sb.Append(" ")
                    sb.Append(""",""")
                    sb.Append(" ")
                    sb.Append(""",""")
                Else
                    sb.Append(Replace(Format(objCall.CallDateTime, "ddd, MMM d, yyyy"), ",", ""))
                    sb.Append(""",""")
                    sb.Append(FormatDateTime(objCall.CallDateTime, vbLongTime))
                    sb.Append(""",""")
                End If
                If Len(objCall.CallFrom) > 25 Then
                    ' JsText escapes the caller name and number so that quotes, backslashes, angle
                    ' brackets and line breaks cannot end the JavaScript string or the script
                    ' block. The "..." is appended after escaping.
                    sb.Append(JsText(Strings.Left(objCall.CallFrom, 24)))
                    sb.Append("...")
                Else
                    sb.Append(JsText(objCall.CallFrom))
                End If
                sb.Append(""",""")
                sb.Append(JsText(objCall.CallNumber))
                sb.Append(""",""")
                sb.Append(objCall.Status)
                sb.Append(""",""")
                sb.Append(objCall.FileName)
                sb.Append(""",""")
                sb.Append(objCall.Length)
                sb.Append(""",""")
                sb.Append(objCall.NumType)
                sb.Append(""",""")
                If objCall.InPBook Then
                    sb.Append("Yes")
                Else
                    sb.Append("No")
                End If
                sb.Append(""",""")
                sb.Append(objCall.Display)
                sb.Append(""")")
                ' Commas go only between elements, because the elements are arguments of a new
                ' Array(...) call.
                If Iterate3 < funkyCollection.Count Then
                    sb.Append(",")
                End If
                sb.Append(vbNewLine)
            Next
            sb.Append(");")
            objMailBox = Nothing
            sb.Append(vbNewLine)

            ' htmlText escapes &, < and > before the caller name and number are written into
            ' innerHTML.
            sb.Append("function htmlText(s) {" & vbNewLine)
            sb.Append("return String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;');" & vbNewLine)
            sb.Append("}" & vbNewLine)

            ' dialthisnumber reads the current 1-based position from the currentPlaying span and
            ' takes column 3. After confirmation, it requests the dialnum action through the
            ' playMessage element's src.
            sb.Append("function dialthisnumber()" & vbNewLine)
            sb.Append("{" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML;" & vbNewLine)
            sb.Append("strNumb = aCallerArray[intMessage-1][3];" & vbNewLine)
            sb.Append("intAnswer = confirm('Click Ok to dial ' + strNumb + '.\n Please pick up the phone to talk to this caller.');" & vbNewLine)
            sb.Append("if (intAnswer) " & vbNewLine)
            sb.Append("{ playMessage.src='/hspw?no_page_gen=1&doaction=dialnum&number=' + strNumb;}" & vbNewLine)
            sb.Append("else" & vbNewLine)
            sb.Append("{ return false; }" & vbNewLine)
            sb.Append("}" & vbNewLine)

            ' nextMessage and prevMessage wrap around using the total written at build time.
            ' Example with 5 messages: next from "05" gives 6, which exceeds 5, so the result is
            ' "01"; previous from "01" gives 0, so the result is "05". The string "05" minus 1
            ' still evaluates to 4 in JavaScript.
            sb.Append("function nextMessage() {" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML;" & vbNewLine)
            sb.Append("intMessage ++;" & vbNewLine)
            sb.Append("if (intMessage > ")
            sb.Append(intTotalCount.ToString)
            sb.Append(") {" & vbNewLine)
            sb.Append("intMessage = 1;}" & vbNewLine)
            sb.Append("if (intMessage.toString().length < 2) {" & vbNewLine)
            sb.Append("intMessage = '0' + intMessage; }" & vbNewLine)
            sb.Append("currentPlaying.innerHTML = intMessage;" & vbNewLine)
            sb.Append("playMe(intMessage);" & vbNewLine)
            sb.Append("}" & vbNewLine)
            ' playMe copies row intMessage-1 into the panel spans and stores the position in the
            ' curPos hidden field. It hides the address-book button when the caller is listed or
            ' has no number, hides the dial button when there is no number, and shows the image
            ' only when column 9 is non-empty.
            sb.Append("function playMe(intMessage) {" & vbNewLine)
            sb.Append("messagestatus.curPos.value = intMessage; " & vbNewLine)
            sb.Append("strDate = aCallerArray[intMessage-1][0];" & vbNewLine)
            sb.Append("strTime = aCallerArray[intMessage-1][1];" & vbNewLine)
            sb.Append("strName = aCallerArray[intMessage-1][2];" & vbNewLine)
            sb.Append("strNumb = aCallerArray[intMessage-1][3];" & vbNewLine)
            sb.Append(" strInPBk = aCallerArray[intMessage-1][8];" & vbNewLine)
            ' Column 8 is the literal "Yes" or "No" written by the server, so the comparison is
            ' against that text.
            sb.Append("if (strInPBk == 'Yes' || strNumb == '') { " & vbNewLine)
            sb.Append("phoneBook.style.display='none'; " & vbNewLine)
            sb.Append("} else {" & vbNewLine)
            sb.Append(" phoneBook.style.display='';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("if (strNumb == '') {" & vbNewLine)
            sb.Append("dialnumber.style.display='none'; " & vbNewLine)
            sb.Append("} else {" & vbNewLine)
            sb.Append("dialnumber.style.display=''; " & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append(" strStat = aCallerArray[intMessage-1][4];" & vbNewLine)
            sb.Append(" strFile = aCallerArray[intMessage-1][5];" & vbNewLine)
            sb.Append(" strLeng = aCallerArray[intMessage-1][6];" & vbNewLine)
            sb.Append(" strCallType = aCallerArray[intMessage-1][7];" & vbNewLine)
            sb.Append("strImage = aCallerArray[intMessage-1][9];" & vbNewLine)
            sb.Append(" if (strImage != '') {" & vbNewLine)
            sb.Append("displayImage.src=strImage;" & vbNewLine)
            sb.Append("displayImage.style.display='';" & vbNewLine)
            sb.Append("} else {" & vbNewLine)
            sb.Append("displayImage.style.display='none';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("callerinfo.innerHTML = htmlText(strName);" & vbNewLine)
            sb.Append("callernumber.innerHTML = htmlText(strNumb);" & vbNewLine)
            sb.Append("calldt.innerHTML = strDate;" & vbNewLine)
            sb.Append("calllong.innerHTML = strLeng;" & vbNewLine)
            sb.Append("calltm.innerHTML = strTime;" & vbNewLine)
            sb.Append("callnumtype.innerHTML = strCallType;" & vbNewLine)
            ' Same rule as the server side: status "R" shows only the mark-unread button.
            sb.Append("if (strStat == 'R') { " & vbNewLine)
            sb.Append("imageread.style.display='none';" & vbNewLine)
            sb.Append("imageunread.style.display='';" & vbNewLine)
            sb.Append("} else { " & vbNewLine)
            sb.Append("imageread.style.display='';" & vbNewLine)
            sb.Append("imageunread.style.display='none';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("}" & vbNewLine)

            sb.Append("function prevMessage() {" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML;" & vbNewLine)
            sb.Append("intMessage --;" & vbNewLine)
            sb.Append("if (intMessage < 1) {" & vbNewLine)
            sb.Append("intMessage = ")
            sb.Append(intTotalCount.ToString)
            sb.Append(";}" & vbNewLine)
            sb.Append("if (intMessage.toString().length < 2) {" & vbNewLine)
            sb.Append("intMessage = '0' + intMessage; }" & vbNewLine)
            sb.Append("currentPlaying.innerHTML = intMessage;" & vbNewLine)
            sb.Append("playMe(intMessage);" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append(vbNewLine)

            ' msieversion returns the major version number following "MSIE " in the user agent, or
            ' 0 when absent. Example: "MSIE 8.0;" yields the text between "MSIE " and the next
            ' dot, "8", so the result is 8.
            sb.Append("function msieversion() {    							                " & vbNewLine)
            sb.Append("var ua=window.navigator.userAgent;				                	" & vbNewLine)
            sb.Append("var msie=ua.indexOf('MSIE ');	                			    	" & vbNewLine)
            sb.Append("if (msie > 0){							                            " & vbNewLine)
            sb.Append("    return parseInt(ua.substring(msie+5, ua.indexOf('.', msie)));	" & vbNewLine)
            sb.Append("} else {			                                					" & vbNewLine)
            sb.Append("      return 0;                         								" & vbNewLine)
            sb.Append("}		                                    						" & vbNewLine)
            sb.Append("}		                                    						" & vbNewLine)
            sb.Append(vbNewLine)

            ' With a non-zero MSIE version, playback goes through the bgsound element. Other
            ' browsers get a hidden autoplay embed in playerHolder that points at the same
            ' vmailplay URL.
            sb.Append("function startplay() {" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML;" & vbNewLine)
            sb.Append("strFile = aCallerArray[intMessage-1][5];" & vbNewLine)
            sb.Append("if (msieversion()!=0){")
            sb.Append("playMessage.src='/hspw?doaction=vmailplay&message_file=' + strFile;" & vbNewLine)
            sb.Append("} else {" & vbNewLine)
            sb.Append("document.getElementById('playerHolder').innerHTML = '<embed hidden=True id=player autoplay=true src=""/hspw?doaction=vmailplay&message_file=' + strFile + '"">';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("}" & vbNewLine)
            ' stopplay blanks both players. If the current message was unread, it marks it "R" in
            ' the array only, swaps the buttons and lowers the New counter by one, padded to two
            ' digits. It relies on the intMessage global left by the last handler.
            sb.Append("function stopplay() {" & vbNewLine)
            sb.Append("playMessage.src='/hspw?doaction=vmailplay&message_file=';" & vbNewLine)
            sb.Append("strStat = aCallerArray[intMessage-1][4];" & vbNewLine)
            sb.Append("if (strStat == 'U') {" & vbNewLine)
            sb.Append("aCallerArray[intMessage-1][4] = 'R';" & vbNewLine)
            sb.Append("imageread.style.display='none';" & vbNewLine)
            sb.Append("imageunread.style.display='';" & vbNewLine)
            sb.Append("intNew = currentNew.innerHTML;" & vbNewLine)
            sb.Append("intNew --;" & vbNewLine)
            sb.Append("if (intNew.toString().length == 1) {" & vbNewLine)
            sb.Append("intNew = '0' + intNew " & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("currentNew.innerHTML = intNew;" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("document.getElementById('playerHolder').innerHTML = '';")
            sb.Append("}" & vbNewLine)
            ' phonebookadd refuses when the number is empty. Otherwise, after confirmation, the
            ' action depends on gPhoneEditAfterAdd as it stood when the page was built.
            sb.Append("function phonebookadd() {" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML;" & vbNewLine)
            sb.Append("strName = aCallerArray[intMessage-1][2];" & vbNewLine)
            sb.Append("strNumb = aCallerArray[intMessage-1][3];" & vbNewLine)
            sb.Append("if (strNumb.toString().length == 0) { " & vbNewLine)
            sb.Append("alert('The phone number is not available for ' + strName + '.  You can not add this caller to the address book.'); " & vbNewLine)
            sb.Append("} else {" & vbNewLine)
            sb.Append("intAnswer = confirm('Click Ok to add ' + strName + ' to the HomeSeer Phone address book.\n The phone number is ' + strNumb + '.');" & vbNewLine)
            sb.Append("if (intAnswer) {" & vbNewLine)
            ' When set, an edit window opens with the name and number; otherwise the addpb action
            ' is requested in the background.
            If gPhoneEditAfterAdd Then
                sb.Append("window.open('/hspw?page=addphonebook2&name=' + strName + '&number=' + strNumb, 'Edit');" & vbNewLine)
            Else
                sb.Append("playMessage.src='/hspw?no_page_gen=1&doaction=addpb&name=' + strName + '&number=' + strNumb; " & vbNewLine)
            End If
            sb.Append("} else { " & vbNewLine)
            sb.Append("return false; " & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("}" & vbNewLine)
            ' setread and setunread change column 4, swap the buttons, move the New counter by
            ' one, and send mbread or mbunread with the file name, so the page and the server
            ' agree without a reload.
            sb.Append("function setread() {" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML;" & vbNewLine)
            sb.Append("aCallerArray[intMessage-1][4] ='R';" & vbNewLine)
            sb.Append("strFile = aCallerArray[intMessage-1][5];" & vbNewLine)
            sb.Append("imageread.style.display='none';" & vbNewLine)
            sb.Append("imageunread.style.display='';" & vbNewLine)
            sb.Append("intNew = currentNew.innerHTML;" & vbNewLine)
            sb.Append("intNew --;" & vbNewLine)
            sb.Append("if (intNew.toString().length == 1)" & vbNewLine)
            sb.Append("{ intNew = '0' + intNew }" & vbNewLine)
            sb.Append("currentNew.innerHTML = intNew;" & vbNewLine)
            sb.Append("playMessage.src='/hspw?doaction=mbread&playfile=' + strFile;" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("function setunread() {" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML;" & vbNewLine)
            sb.Append("aCallerArray[intMessage-1][4] ='U';" & vbNewLine)
            sb.Append("strFile = aCallerArray[intMessage-1][5];" & vbNewLine)
            sb.Append("imageread.style.display='';" & vbNewLine)
            sb.Append("imageunread.style.display='none';" & vbNewLine)
            sb.Append("intNew = currentNew.innerHTML;" & vbNewLine)
            sb.Append("intNew ++;" & vbNewLine)
            sb.Append("if (intNew.toString().length == 1)" & vbNewLine)
            sb.Append("{ intNew = '0' + intNew }" & vbNewLine)
            sb.Append("currentNew.innerHTML = intNew;" & vbNewLine)
            sb.Append("playMessage.src='/hspw?doaction=mbunread&playfile=' + strFile;" & vbNewLine)
            sb.Append("}" & vbNewLine)
            ' setcurrent copies the current file name into the msgfile hidden field. Both delete
            ' buttons call it before their confirm, so the posted form names the message.
            sb.Append("function setcurrent() {" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML;" & vbNewLine)
            sb.Append("strFile = aCallerArray[intMessage-1][5];" & vbNewLine)
            sb.Append("messagestatus.msgfile.value=strFile;" & vbNewLine)
            sb.Append("}" & vbNewLine)
            ' playServer requests playspkr for the current file and, like stopplay, marks an
            ' unread message read on the page.
            sb.Append("function playServer() {" & vbNewLine)
            sb.Append("intMessage = currentPlaying.innerHTML; " & vbNewLine)
            sb.Append("strFile = aCallerArray[intMessage-1][5]; " & vbNewLine)
            sb.Append("playMessage.src='/hspw?no_page_gen=1&doaction=playspkr&playfile=' + strFile;" & vbNewLine)
            sb.Append("strStat = aCallerArray[intMessage-1][4];" & vbNewLine)
            sb.Append("if (strStat == 'U') {" & vbNewLine)
            sb.Append("aCallerArray[intMessage-1][4] = 'R';" & vbNewLine)
            sb.Append("imageread.style.display='none';" & vbNewLine)
            sb.Append("imageunread.style.display='';" & vbNewLine)
            sb.Append("intNew = currentNew.innerHTML;" & vbNewLine)
            sb.Append("intNew --;" & vbNewLine)
            sb.Append("if (intNew.toString().length == 1) {" & vbNewLine)
            sb.Append("intNew = '0' + intNew;" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("currentNew.innerHTML = intNew;" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("}" & vbNewLine)
            ' The stop, pause and unpause handlers only request their server action and leave the
            ' page state unchanged.
            sb.Append("function stopServer() {" & vbNewLine)
            sb.Append("playMessage.src='/hspw?no_page_gen=1&doaction=stopspkr';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("function pauseServer() {" & vbNewLine)
            sb.Append("playMessage.src='/hspw?no_page_gen=1&doaction=pausespkr';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("function unpauseServer() {" & vbNewLine)
            sb.Append("playMessage.src='/hspw?no_page_gen=1&doaction=unpause';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            ' playAllNewServer requests playallnew, marks every row read in the array and sets the
            ' New counter to "00". The loop bound is the total written at build time.
            sb.Append("function playAllNewServer() {" & vbNewLine)
            sb.Append("playMessage.src='/hspw?no_page_gen=1&doaction=playallnew';" & vbNewLine)
            sb.Append("intTotal = ")
            sb.Append(intTotalCount)
            sb.Append(";")
            sb.Append(vbNewLine)
            sb.Append("for(i=0; i<intTotal; i++)" & vbNewLine)
            sb.Append("{" & vbNewLine)
            sb.Append("aCallerArray[i][4] = 'R';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("currentNew.innerHTML = '00';" & vbNewLine)
            sb.Append("}" & vbNewLine)
            sb.Append("</script>" & vbNewLine)
            ' The panel is a table over a background image. The first row of spacer images fixes
            ' the seven column widths (100, 43, 20, 5, 180, 125 and 27 pixels).
            sb.Append("<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""background-repeat : no-repeat; background-image: url(/images/HomeSeer/ui/ui/Phone/answeringmachine.gif);"">")
            sb.Append(HTML_StartRow)
            sb.Append("<td align=""left"" valign=""top""><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""100"" height=""25"" alt="""" border=""0""></td>")
            sb.Append("<td align=""left"" valign=""top""><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""43"" height=""1"" alt="""" border=""0""></td>")
            sb.Append("<td align=""left"" valign=""top""><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""20"" height=""1"" alt="""" border=""0""></td>")
            sb.Append("<td align=""left"" valign=""top""><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""1"" alt="""" border=""0""></td>")
            sb.Append("<td align=""left"" valign=""top""><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""180"" height=""1"" alt="""" border=""0""></td>")
            sb.Append("<td align=""left"" valign=""top""><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""125"" height=""1"" alt="""" border=""0""></td>")
            sb.Append("<td align=""left"" valign=""top""><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""27"" height=""1"" alt="""" border=""0""></td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr valign=""top"">")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""33"" alt="""" border=""0""></td>")
            sb.Append("<td colspan=""2"" align=""right""><input type=""image"" alt=""Click to go to the next message."" ")
            ' With no messages, the next and previous buttons get no handler, since the array
            ' holds only the placeholder.
            If intTotalCount > 0 Then
                sb.Append("onclick=""nextMessage()"" ")
            End If
            sb.Append("name=""playnext"" src=""/images/HomeSeer/ui/ui/Phone/next.gif"">&nbsp;</td>")
            ' The span ids callerinfo, callnumtype, callernumber, calldt, calltm and calllong are
            ' the names playMe writes to. Their first contents are the values captured for the
            ' initial record.
            sb.Append("<td colspan=""3"" rowspan=""3"">")
            sb.Append("<table border=""0"" cellpadding=""0"" cellspacing=""0"">")
            sb.Append(HTML_StartRow)
            sb.Append("<td width=""75px"" align=""right"" class=""messagetext"">Caller:</td>")
            sb.Append("<td class=""messagetext"">")
            sb.Append(" <span id=""callerinfo"">")
            sb.Append(System.Net.WebUtility.HtmlEncode(strCallFrom))
            sb.Append("</span>")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)

            sb.Append(HTML_StartRow)
            sb.Append("<td align=""right"" class=""messagetext"">")
            sb.Append("<span id=""callnumtype"">")
            sb.Append(strCallNumberType)
            sb.Append("</span>:")
            sb.Append("</td>")
            sb.Append("<td class=""messagetext"">")
            sb.Append("<span id=""callernumber"">")
            sb.Append(System.Net.WebUtility.HtmlEncode(strCallNumber))
            sb.Append("</span>")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)

            sb.Append(HTML_StartRow)
            sb.Append("<td align=""right"" class=""messagetext"">Called:</td>")
            sb.Append("<td class=""messagetext"">")
            sb.Append("<span id=""calldt"">")
            sb.Append(strDate)
            sb.Append("</span>")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)

            sb.Append(HTML_StartRow)
            sb.Append("<td align=""right"" class=""messagetext"">Time:</td>")
            sb.Append("<td class=""messagetext"">")
            sb.Append("<span id=""calltm"">")
            sb.Append(strCallTime)
            sb.Append("</span>")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)

            sb.Append(HTML_StartRow)
            sb.Append("<td align=""right"" class=""messagetext"">Length:</td>")
            sb.Append("<td class=""messagetext"">")
            sb.Append("<span id=""calllong"">")
            sb.Append(strCallLength)
            sb.Append("</span>")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("</table>")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr valign=""top"">")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""26"" alt="""" border=""0""></td>")
            sb.Append("<td colspan=""2"" align=""right""><input type=""image"" alt=""Click to go to the previous message."" ")
            If intTotalCount > 0 Then
                sb.Append("onclick=""prevMessage()"" ")
            End If
            sb.Append("name=""playprev"" src=""/images/HomeSeer/ui/ui/Phone/prev.gif"">&nbsp;</td>")
            sb.Append("<td></td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr valign=""top"">")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""38"" alt="""" border=""0""></td>")
            sb.Append("<td></td>")
            sb.Append("<td align=""right""></td>")
            sb.Append("<td></td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr valign=""top"">")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""55"" alt="""" border=""0""></td>")
            sb.Append("<td></td>")
            sb.Append("<td></td>")
            sb.Append("<td style=""font-size : 10pt;"" colspan=""2"">")
            sb.Append("<span id=""currentPlaying"" style=""color: Red;"">")
            ' currentPlaying holds the 1-based position that the handlers read. It starts at
            ' intStart when oldest-first display is on, and otherwise at the total count, which is
            ' the newest message's position.
            If gDisplayOldestVMFirst Then
                sb.Append(DoubleDigit(intStart))
            Else
                sb.Append(DoubleDigit(intTotalCount))
            End If
            sb.Append("</span> Selected<br>")
            ' currentNew starts at the unread count; the client handlers raise and lower it.
            sb.Append("<span id=""currentNew"" style=""color: Red;"">")
            sb.Append(DoubleDigit(intNewCount))
            sb.Append("</span> New<br>")
            sb.Append("<span style=""color: Red;"">")
            sb.Append(DoubleDigit(intTotalCount))
            sb.Append("</span> Total - Mailbox: ")
            If strSelectedVoiceMailBox = "" Then
                sb.Append("Default")
            Else
                sb.Append(strSelectedVoiceMailBox)
            End If
            sb.Append("</td>")
            sb.Append("<td rowspan=""3"" align=""center"" valign=""middle"">")
            sb.Append("<span>")
            sb.Append("<img id=""displayImage"" src=""")
            sb.Append(strImage)
            sb.Append(""" style=""display:")
            ' An empty image path hides the image element; playMe later toggles the same style.
            If strImage = "" Then
                sb.Append("none")
            End If
            sb.Append(";"" border=""0"">")
            sb.Append("</span>")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr valign=""top"">")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""27"" alt="""" border=""0""></td>")
            sb.Append("<td></td>")
            sb.Append("<td></td>")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/browser_ops.gif"" alt="""" border=""0""></td>")
            sb.Append("<td colspan=""4"" align=""left"">")
            sb.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/play.gif"" border=""0"" onclick=""startplay();"" alt=""Play current message via the browser."" name=""play"">")
            sb.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/stop.gif"" border=""0"" onclick=""stopplay()"" name=""stop"" alt=""Stop the message currently playing via the browser."">")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr valign=""top"">")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""27"" alt="""" border=""0""></td>")
            sb.Append("<td></td>")
            sb.Append("<td></td>")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/speaker_ops.gif"" alt="""" border=""0""></td>")
            sb.Append("<td colspan=""5"" align=""left"">")
            sb.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/play.gif"" border=""0"" onclick=""playServer()"" alt=""Play current message via whole house speakers."" name=""play"">")
            sb.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/playall.gif"" border=""0"" onclick=""playAllNewServer()"" name=""playall"" alt=""Play all messages"">")
            sb.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/pause.gif"" border=""0"" onclick=""pauseServer()"" ondblclick=""unpauseServer()"" alt=""Click once to pause the current message playing via whole house speakers.  Double click to unpause the current message."" name=""pause"">")
            sb.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/stop.gif"" border=""0"" onclick=""stopServer()"" name=""stop"" alt=""Stop the message currently playing via whole house speakers."">")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr valign=""top"">")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""27"" alt="""" border=""0""></td>")
            sb.Append("<td colspan=""2"" align=""right"">")
            ' The address-book button is hidden when there is no number or the caller is already
            ' in the address book, matching playMe's rule.
            sb.Append("<span id=""phoneBook"" style=""display='")
            If strCallNumber = "" Or boolPhoneBook Then
                sb.Append("none")
            End If
            sb.Append("'"">")
            sb.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/small_blue_book.gif"" border=""0"" onclick=""phonebookadd()"" alt=""Add this caller to the HomeSeer Phone Address Book"" name=""addpbook""></span>")
            sb.Append("</td>")
            ' An image input submits its form along with its name. The read, unread and dial
            ' buttons return false so they do not submit, and the delete buttons submit only when
            ' confirm returns true.
            sb.Append("<form method=""post"" name=""messagestatus"" action=""/hspw")
            If intHeadStyle = 1 Then sb.Append("?headstyle=1")
            sb.Append(""">")
            sb.Append("<td colspan=""5"" align=""left"">")
            sb.Append("<span id=""dialnumber"" style=""display:")
            If strCallNumber = "" Then
                sb.Append("none")
            End If
            sb.Append(";"">")
            sb.Append("<input type=""image"" name=""dialnumber"" onclick=""dialthisnumber();return false;"" src=""/images/HomeSeer/ui/ui/Phone/tel8.gif"" border=""0"" alt=""Dial the currently selected number"">")
            sb.Append("</span>")
            sb.Append("<span id=""imageread"" style=""display:")
            sb.Append(strVisReadImage)
            sb.Append(";""><input type=""image"" onclick=""setread(); return false;"" src=""/images/HomeSeer/ui/ui/Phone/read.gif"" border=""0"" name=""statusread"" alt=""Mark message read.""></span>")
            sb.Append("<span id=""imageunread"" style=""display:")
            sb.Append(strVisUnReadImage)
            sb.Append(";""><input type=""image"" onclick=""setunread(); return false;"" src=""/images/HomeSeer/ui/ui/Phone/unread.gif"" border=""0"" name=""statusunread"" alt=""Mark message unread.""></span>")
            sb.Append("<input type=""image"" onclick=""setcurrent();return confirm('Click OK to confirm deleting this message.');"" src=""/images/HomeSeer/ui/ui/Phone/delete.gif"" border=""0"" alt=""Delete this message."" name=""deletemsg"">")
            sb.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/deleteall.gif"" border=""0"" name=""delalloldmsg"" onclick=""setcurrent();return confirm('Click OK to confirm deleting all old messages.');"" alt=""Delete all read messages."">")
            ' The mailbox-change button is offered only when there is more than one mailbox.
            If PhoneApp.MailBoxes.Count > 1 Then
                sb.Append("&nbsp;&nbsp;")
                sb.Append("<input type=""image"" alt=""Change voice mailboxes."" src=""/images/HomeSeer/ui/ui/Phone/box8.gif"" border=""0"" name=""voiceboxchoose"">")
            End If
            sb.Append("</td>" & vbNewLine)
            ' msgfile is filled by setcurrent before a delete. curPos starts at intStart and is
            ' updated by playMe. ref_page names the referring page.
            sb.Append(AddHidden("msgfile", "") & vbNewLine)
            sb.Append(AddHidden("curPos", intStart.ToString))
            sb.Append(AddHidden("ref_page", "hspw"))
            sb.Append("</form>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr valign=""top"">")
            sb.Append("<td><img src=""/images/HomeSeer/ui/ui/Phone/blank.gif"" width=""5"" height=""25"" alt="""" border=""0""></td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("</table>" & vbNewLine)
            ' playMessage is the element whose src the handlers set for every server action;
            ' playerHolder receives the embed used for non-IE playback.
            sb.Append("<bgsound id=""playMessage""></bgsound>" & vbNewLine)
            sb.Append("<div id='playerHolder'></div>" & vbNewLine)
        End If

        Return sb.ToString

    End Function

    Private Function JsText(ByVal strValue As String) As String
        If strValue Is Nothing Then Return ""
        Dim sbOut As New StringBuilder(strValue.Length)
        For Each ch As Char In strValue
            Dim intCode As Integer = AscW(ch)
            ' Escaping <, > and & as well keeps the output from closing the surrounding script
            ' element. All other characters are copied unchanged.
            If intCode < 32 OrElse intCode = &H2028 OrElse intCode = &H2029 OrElse "\""'<>&".IndexOf(ch) >= 0 Then
                sbOut.Append("\u")
                sbOut.Append(intCode.ToString("x4"))
            Else
                sbOut.Append(ch)
            End If
        Next
        Return sbOut.ToString
    End Function

End Module
