' Builds the HTML for the phone web pages and deletes a user's already-read voice messages.
' EditVBox finds a mailbox through ghsp and PhoneApp.MailBoxes and renders its fields as a form
' that posts back to hspw; the submit button name (AddNewVoiceBox, EditVoiceBox or DeleteVoiceBox)
' tells the handler which action to take. LetterPPC calls LetterInclude once per letter, so the
' pocket PC phone book shows a button only for letters that some address book last name starts
' with. deleteallold sets the module-level strUserName and uses it to find the user's selected
' mailbox in the plugin INI, then may fire a configured event or script. DisplayEmailAddress
' renders a mailto link.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler.Classes


Partial Module Web_UI_Phone

    ''' <summary>
    ''' Returns the mailbox form as one HTML string. An empty strVBox gives a form for a new
    ''' mailbox. Otherwise strVBox is tried first as a mailbox name, then as text against each
    ''' mailbox number. As a last resort the mailbox whose attributes carry bit 8 is shown. On Error
    ''' Resume Next lets the page keep rendering when a lookup or a field read fails.
    ''' </summary>
    Private Function EditVBox(ByRef strVBox As String) As String
        Dim stb As StringBuilder = New StringBuilder
        Dim row As Integer
        Dim strCaption As String = ""
        Dim strPhoneNumber As String = ""
        Dim strPhoneCommand As String = ""
        Dim parsepos As Integer
        Dim mbox As clsMailbox
        On Error Resume Next
        If strVBox = "" Then
            strCaption = "Add New "
            ' MBNew supplies the starting values, including the proposed box number that appears
            ' in the editable Box Number field.
            mbox = ghsp.MBNew()
        Else
            strCaption = "Edit "
            mbox = Nothing
            mbox = ghsp.MBGetByName(strVBox)
            ' we tried to get it by name, which failed. So may have called it by number?
            If mbox Is Nothing Then
                Dim mb As clsMailbox
                For Each mb In PhoneApp.MailBoxes
                    ' Numbers are compared as text, so the request must equal Number.ToString
                    ' exactly to match.
                    If mb.Number.ToString = strVBox Then
                        mbox = mb
                        Exit For
                    End If
                Next
            End If
            If mbox Is Nothing Then
                ' Falls back to the first mailbox flagged as default by bit 8.
                For Each mbox In PhoneApp.MailBoxes
                    If ((mbox.attributes And 8) = 8) Then Exit For
                Next

            End If
            ' pager_number holds the pager number and its dial command, split at the first
            ' semicolon. For "123;,,45", InStr gives 4, so the number is "123" and the command is
            ' the last 4 characters, ",,45". Only an existing mailbox is split; a new one leaves
            ' both fields empty.
            parsepos = InStr(mbox.pager_number, ";")
            strPhoneNumber = Left(mbox.pager_number, parsepos - 1)
            strPhoneCommand = Right(mbox.pager_number, Len(mbox.pager_number) - parsepos)
        End If
        stb = New StringBuilder
        stb.Append(vbCrLf)
        ' The form posts back to hspw and adds headstyle=1 when the current page uses that style.
        stb.Append("<form method=""post"" action=""hspw")
        If intHeadStyle = 1 Then stb.Append("?headstyle=1")
        stb.Append(""">")
        stb.Append(vbCrLf)
        stb.Append(HTML_StartTable(0, 1, 50))
        stb.Append(vbCrLf)
        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableheader", 3))
        stb.Append(strCaption)
        stb.Append("Voice Mailbox")
        If strVBox <> "" Then stb.Append(" - " & WebUtility.HtmlEncode(strVBox))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = 0

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("Mailbox Name")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append(FormTextBox("", "newvboxname", mbox.username, 20))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append("<tr class=" & Chr(34) & "tablecell" & Chr(34) & ">")
        stb.Append("<td></td>")
        stb.Append("<td>Passcode</td>")
        ' The stored passcode is echoed HTML-encoded into a password field, so saving without
        ' changes resubmits it.
        stb.Append("<td><input type=" & Chr(34) & "password" & Chr(34) & " size=" & Chr(34) & "4" & Chr(34) & " name=" & Chr(34) & "passcode" & Chr(34) & " value=" & Chr(34) & WebUtility.HtmlEncode(mbox.passcode) & Chr(34) & " class=" & Chr(34) & "formtext" & Chr(34) & "></td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append("<tr class=" & Chr(34) & "tablecell" & Chr(34) & ">")
        stb.Append("<td></td>")
        stb.Append("<td>Box Number</td>")
        ' A new box gets an editable number plus a hidden mbnumberadd holding the proposed value.
        ' An existing box shows its number as plain text and posts it back only as a hidden
        ' mbnumber, so it cannot be changed on this form.
        If strVBox = "" Then
            stb.Append("<td><input type=" & Chr(34) & "text" & Chr(34) & " size=" & Chr(34) & "45" & Chr(34) & " name=" & Chr(34) & "mbnumber" & Chr(34) & " value=" & Chr(34) & mbox.Number.ToString & Chr(34) & " class=" & Chr(34) & "formtext" & Chr(34) & ">")
            stb.Append(AddHidden("mbnumberadd", mbox.Number.ToString))
            stb.Append("</td>")
        Else
            stb.Append("<td>" & mbox.Number.ToString)
            stb.Append(AddHidden("mbnumber", mbox.Number.ToString))
            stb.Append("</td>")
        End If
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append("<tr class=" & Chr(34) & "tablecell" & Chr(34) & ">")
        ' Bit 8 marks the default mailbox. When it is set, only a note is shown and no checkbox is
        ' posted. Otherwise a mailboxdefault checkbox is offered.
        If (mbox.attributes And 8) = 8 Then
            stb.Append(HTML_StartCell("tablecell"))
            stb.Append("&nbsp;")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecell", 2))
            stb.Append("This is the DEFAULT mailbox.")
            stb.Append("</td>")
        Else
            stb.Append(HTML_StartCell("tablecell"))
            stb.Append("<input class=" & Chr(34) & "formcheckbox" & Chr(34) & " type=" & Chr(34) & "checkbox" & Chr(34) & " ")
            stb.Append("value=" & Chr(34) & "mailboxdefault" & Chr(34) & " name=" & Chr(34) & "mailboxdefault" & Chr(34) & ">")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecell", 2))
            stb.Append("Make this the DEFAULT mailbox")
            stb.Append("</td>")
        End If
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)



        row = row + 1
        stb.Append("<tr class=" & Chr(34) & "tablecell" & Chr(34) & ">")
        stb.Append("<td><input class=" & Chr(34) & "formcheckbox" & Chr(34) & " type=" & Chr(34) & "checkbox" & Chr(34) & " ")
        ' Each option checkbox is checked when its bit is set in attributes; Option Strict Off
        ' turns the nonzero And result into True. Each posts its bit value under its own
        ' attributesN name: 2 leave messages, 4 voice commands, 16 e-mail forward, 128 no voice,
        ' 64 call, 32 page, 256 caller ID.
        If mbox.attributes And &H2 Then stb.Append("checked ")
        stb.Append("value=" & Chr(34) & "2" & Chr(34) & " name=" & Chr(34) & "attributes1" & Chr(34) & "></td>")
        stb.Append("<td colspan=" & Chr(34) & "2" & Chr(34) & ">Callers may leave messages</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("<input class=" & Chr(34) & "formcheckbox" & Chr(34) & " type=" & Chr(34) & "checkbox" & Chr(34) & " ")
        If mbox.attributes And &H4 Then stb.Append("checked ")
        stb.Append("value=" & Chr(34) & "4" & Chr(34) & " name=" & Chr(34) & "attributes2" & Chr(34) & ">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell", 2))
        stb.Append("Enable HomeSeer voice commands")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)


        row = row + 1
        stb.Append("<tr class=" & Chr(34) & "tablecell" & Chr(34) & ">")
        stb.Append("<td></td>")
        stb.Append("<td>Mailbox Greeting (text or wav file)</td>")
        ' The greeting is encoded before going inside the textarea so its text cannot close the
        ' element.
        stb.Append("<td><textarea cols=" & Chr(34) & "45" & Chr(34) & " rows=" & Chr(34) & "6" & Chr(34) & " name=" & Chr(34) & "greeting" & Chr(34) & " class=" & Chr(34) & "formtext" & Chr(34) & ">" & WebUtility.HtmlEncode(mbox.greeting) & "</textarea></td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append("<td class=" & Chr(34) & "tablecolumn" & Chr(34) & " colspan=" & Chr(34) & "3" & Chr(34) & ">Notifications</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("<input class=" & Chr(34) & "formcheckbox" & Chr(34) & " type=" & Chr(34) & "checkbox" & Chr(34) & " ")
        If mbox.attributes And &H10 Then stb.Append("checked ")
        stb.Append("value=" & Chr(34) & "16" & Chr(34) & " name=" & Chr(34) & "attributes3" & Chr(34) & ">")

        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("Forward new voice mail to the following E-mail address(es)")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("<input type=" & Chr(34) & "text" & Chr(34) & " size=" & Chr(34) & "45" & Chr(34) & " name=" & Chr(34) & "email_forward" & Chr(34) & " value=" & Chr(34) & WebUtility.HtmlEncode(mbox.email_forward) & Chr(34) & " class=" & Chr(34) & "formtext" & Chr(34) & ">")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append("<tr class=" & Chr(34) & "tablecell" & Chr(34) & ">")
        stb.Append("<td><input class=" & Chr(34) & "formcheckbox" & Chr(34) & " type=" & Chr(34) & "checkbox" & Chr(34) & " ")
        If mbox.attributes And &H80 Then stb.Append("checked ")
        stb.Append("value=" & Chr(34) & "128" & Chr(34) & " name=" & Chr(34) & "attributes4" & Chr(34) & "></td>")
        stb.Append("<td colspan=" & Chr(34) & "2" & Chr(34) & ">Do not include voice message</td>")
        stb.Append("</tr>" & vbCrLf)

        row = row + 1
        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("<input class=" & Chr(34) & "formcheckbox" & Chr(34) & " type=" & Chr(34) & "checkbox" & Chr(34) & " ")
        If mbox.attributes And &H40 Then stb.Append("checked ")
        stb.Append("value=" & Chr(34) & "64" & Chr(34) & " name=" & Chr(34) & "attributes5" & Chr(34) & ">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("Call the following number")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("<input type=" & Chr(34) & "text" & Chr(34) & " size=" & Chr(34) & "45" & Chr(34) & " name=" & Chr(34) & "cellphone_number" & Chr(34) & " value=" & Chr(34) & WebUtility.HtmlEncode(mbox.cellphone_number) & Chr(34) & " class=" & Chr(34) & "formtext" & Chr(34) & ">")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell", 1, , True))
        stb.Append("Number of messages before notifying")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        ' The threshold is numeric, so its ToString goes into the value attribute without
        ' encoding.
        stb.Append("<input type=" & Chr(34) & "text" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " name=" & Chr(34) & "notify_hi_water" & Chr(34) & " value=" & Chr(34) & mbox.notify_hi_water.ToString & Chr(34) & " class=" & Chr(34) & "formtext" & Chr(34) & ">")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)


        row = row + 1
        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("<input class=" & Chr(34) & "formcheckbox" & Chr(34) & " type=" & Chr(34) & "checkbox" & Chr(34) & " ")
        If mbox.attributes And 32 Then stb.Append("checked ")
        stb.Append("value=" & Chr(34) & "32" & Chr(34) & " name=" & Chr(34) & "attributes6" & Chr(34) & ">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        stb.Append("Send a Page to Pager Number")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecell"))
        ' Only the part of pager_number before the semicolon is shown here; the command part fills
        ' mbcommand below.
        stb.Append("<input type=" & Chr(34) & "text" & Chr(34) & " size=" & Chr(34) & "45" & Chr(34) & " name=" & Chr(34) & "pager_number" & Chr(34) & " value=" & Chr(34) & WebUtility.HtmlEncode(strPhoneNumber) & Chr(34) & " class=" & Chr(34) & "formtext" & Chr(34) & ">")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append("<tr class=" & Chr(34) & "tablecell" & Chr(34) & ">")
        stb.Append("<td></td>")
        stb.Append("<td>Pager Command (" & Chr(34) & "," & Chr(34) & " = 1s Pause)</td>")
        stb.Append("<td><input type=" & Chr(34) & "text" & Chr(34) & " size=" & Chr(34) & "45" & Chr(34) & " name=" & Chr(34) & "mbcommand" & Chr(34) & " value=" & Chr(34) & WebUtility.HtmlEncode(strPhoneCommand) & Chr(34) & " class=" & Chr(34) & "formtext" & Chr(34) & "></td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        row = row + 1
        stb.Append("<tr class=" & Chr(34) & "tablecell" & Chr(34) & ">")
        stb.Append("<td><input class=" & Chr(34) & "formcheckbox" & Chr(34) & " type=" & Chr(34) & "checkbox" & Chr(34) & " ")
        If mbox.attributes And &H100 Then stb.Append("checked ")
        stb.Append("value=" & Chr(34) & "256" & Chr(34) & " name=" & Chr(34) & "attributes7" & Chr(34) & "></td>")
        stb.Append("<td colspan=" & Chr(34) & "2" & Chr(34) & ">Attach Caller ID information</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        ' The Save button's name tells the posted handler whether to add or update. Cancel Changes
        ' posts listmbox instead.
        If strVBox = "" Then
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("", 3, HTML_Align.LEFT))
            stb.Append(FormButton("AddNewVoiceBox", "Save"))
            stb.Append(FormButton("listmbox", "Cancel Changes"))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append(vbCrLf)

            stb.Append(AddHidden("ref_page", "hspw") & vbCrLf)
            stb.Append("</table>" & vbCrLf)

            stb.Append("</form>" & vbCrLf)

        Else
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("", 3, HTML_Align.LEFT))
            stb.Append(FormButton("EditVoiceBox", "Save"))
            stb.Append(FormButton("listmbox", "Cancel Changes"))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append(vbCrLf)

            ' vboxid echoes back the name or number the page was opened with.
            stb.Append(AddHidden("vboxid", strVBox))
            stb.Append(AddHidden("ref_page", "hspw") & vbCrLf)
            stb.Append("</table>" & vbCrLf)
            stb.Append("</form>" & vbCrLf)

            ' Deleting uses a separate form opened after the edit form has closed, so its submit
            ' carries none of the edited fields. The browser confirm dialog must be accepted
            ' before it posts mbnumber and vboxid.
            stb.Append("<form method=""post"" action=""/hspw")
            If intHeadStyle = 1 Then stb.Append("?headstyle=1")
            stb.Append(""" onsubmit=""return confirm('Click OK to confirm deleting this mailbox.')"">")
            stb.Append("<td>")
            stb.Append("<input type=" & Chr(34) & "Submit" & Chr(34) & " class=" & Chr(34) & "formbutton" & Chr(34) & " name=" & Chr(34) & "DeleteVoiceBox" & Chr(34) & " value=" & Chr(34) & "Delete" & Chr(34) & ">")
            stb.Append("</td>")
            stb.Append(AddHidden("mbnumber", mbox.Number.ToString))
            stb.Append(AddHidden("vboxid", strVBox))
            stb.Append(AddHidden("ref_page", "hspw") & vbCrLf)
            stb.Append("</form>")
        End If
        stb.Append(vbCrLf)

        EditVBox = stb.ToString
    End Function

    ''' <summary>
    ''' Deletes every read message in the mailbox the current user last selected, then optionally
    ''' runs the configured after-delete event or script. It returns "Done" on every path, including
    ''' when no mailbox is selected.
    ''' </summary>
    Private Function deleteallold(Optional ByVal lineno As Short = 1) As String
        Dim mbox As clsMailbox
        Dim i As Short
        Dim totalmsgs As Short
        Dim readmsgs As Short
        Dim vboxid As String = ""
        Dim mboxname As String = ""
        Dim msgid As String = ""
        Dim scriptname As String

        ' strUserName is shared module state. The selected mailbox is stored per user under the
        ' key username & "selectmbox" in the plugin INI.
        strUserName = gCurrentUserObj.username
        mboxname = GetSettingWithFile("", "Settings", strUserName & "selectmbox", "", PluginINI)

        If mboxname = "" Then
            deleteallold = "Done"
            Exit Function
        End If

        mbox = ghsp.MBGetByName(mboxname)

        ' The read count is total minus unread. With 10 messages of which 3 are unread, the loop
        ' runs 7 times; it does not run when the difference is zero or less.
        totalmsgs = mbox.total_messages
        readmsgs = mbox.unread_messages
        readmsgs = totalmsgs - readmsgs

        ' Sorting happens before the walk through read messages. MBFirstReadMessage is called on
        ' the first pass and MBNextReadMessage on every later pass.
        ghsp.MBSort()

        For i = 1 To readmsgs

            If i = 1 Then
                msgid = ghsp.MBFirstReadMessage(lineno, mbox)
            Else
                msgid = ghsp.MBNextReadMessage(lineno, mbox)
            End If

            ' An empty id is skipped rather than passed to MBDeleteMessage.
            If msgid <> "" Then
                ghsp.MBDeleteMessage(msgid)
            End If
        Next

        ' If rundelmsgtype is "0", or unset, rundelmsg is treated as an event name. Any other
        ' value treats it as a script, which runs only when the name is not blank after trimming.
        If GetSettingWithFile("", "Settings", "rundelmsg", "", PluginINI) <> "" Then
            If GetSettingWithFile("", "Settings", "rundelmsgtype", "0", PluginINI) = "0" Then
                TriggerEvent_local(GetSettingWithFile("", "Settings", "rundelmsg", "", PluginINI), "", 0, "", False)
            Else
                scriptname = GetSettingWithFile("", "Settings", "rundelmsg", "", PluginINI)
                If Len(Trim(scriptname)) > 0 Then
                    TriggerRunScript(scriptname, True, 1, "", True, "", "", -1, "", Nothing, 0, True)
                End If
            End If
        End If

        deleteallold = "Done"
    End Function

    ''' <summary>
    ''' Returns a mailto link whose target is the whole address. Its visible text is only the part
    ''' before the first @, or the whole string when there is no @. Both are HTML-encoded.
    ''' </summary>
    Public Function DisplayEmailAddress(ByRef strEmail As String) As String
        Dim s As New clsString

        s.Add(vbCrLf)
        s.Add("<a href=""mailto:" & WebUtility.HtmlEncode(strEmail) & """>")
        If InStr(strEmail, "@") > 0 Then
            s.Add(WebUtility.HtmlEncode(Left(strEmail, InStr(strEmail, "@") - 1)))
        Else
            s.Add(WebUtility.HtmlEncode(strEmail))
        End If
        s.Add("</a>")
        s.Add(vbCrLf)

        DisplayEmailAddress = s.value
    End Function

    ''' <summary>
    ''' Returns 1 as soon as any address book entry with a non-blank last name matches strLetter,
    ''' else 0. The letter is trimmed and lower-cased first. "all" matches any such entry. "1"
    ''' matches last names whose first character code is 33 through 64, such as digits, # or @. Any
    ''' other value is compared, case-insensitively, with the first character of the last name.
    ''' </summary>
    Public Function LetterInclude(ByRef strLetter As String) As Short
        Dim contact As clsContact      ' class to interact with an Address Book entry
        Dim ltr As String
        On Error Resume Next

        LetterInclude = 0

        ltr = Trim(LCase(strLetter))
        For Each contact In PhoneApp.AddressBook
            If Len(Trim(contact.Last)) > 0 Then
                If ltr = "all" Then
                    Return 1
                ElseIf ltr = "1" Then
                    Dim number As Short
                    number = Asc((Left(contact.Last, 1)))
                    If number > 32 And number < 65 Then
                        Return 1
                    End If
                Else
                    If LCase(Left(contact.Last, 1)) = ltr Then
                        Return 1
                    End If
                End If
            End If
        Next

    End Function

    ' Display Letters in pocketpc - views
    Public Function LetterPPC() As String
        ' Builds one table of letter buttons for the pocket PC phone book, with a separate post
        ' form per letter that has entries, wrapped into rows of displayperrow buttons.
        Dim i As Short
        Dim j As Short
        Dim element As String
        Dim strLetters As String = ""
        Dim s As New clsString
        Dim returnVar As Short

        ' "1" is the bucket for last names that start with digits or symbols, matching how
        ' LetterInclude treats it.
        strLetters = "1 A B C D E F G H I J K L M N O P Q R S T U V W X Y Z"

        Dim letter() As String
        letter = Split(strLetters, " ")

        Dim displayperrow As Short
        strUserName = gCurrentUserObj.username
        ' The number of buttons per row comes from the touchpad INI and defaults to 5.
        displayperrow = GetSettingWithFile("", "PocketPC", "displayperrow", "5", "hspi_touchpad.ini")

        s.Add("<table>")

        j = 0
        For i = 0 To UBound(letter)
            ' The extra parentheses pass the array element by value, so the ByRef parameter cannot
            ' alter the letter list.
            returnVar = LetterInclude((letter(i)))
            If returnVar = 1 Then

                j = j + 1
                ' j counts the buttons in the open row; a row opens when its first button is
                ' added.
                If j = 1 Then
                    s.Add(HTML_StartRow)
                End If

                s.Add("<form method=" & Chr(34) & "post" & Chr(34) & " action=" & Chr(34) & "/hspw?page=phonebook&headstyle=1" & Chr(34) & ">")
                s.Add("<td>")
                ' Each button posts displayletter, and its hidden lettertab carries the letter to
                ' the phonebook page with headstyle=1.
                s.Add("<input type=" & Chr(34) & "submit" & Chr(34) & " name=" & Chr(34) & "displayletter" & Chr(34) & " value=" & Chr(34) & " " & letter(i) & " " & Chr(34) & ">")
                s.Add("</td>")
                s.Add(AddHidden("ref_page", "hspw"))
                s.Add(AddHidden("lettertab", letter(i)))
                s.Add("</form> ")

                ' close the row when displayperrow references printed
                If Convert.ToDouble(Convert.ToString(j)) = displayperrow Or i = UBound(letter) Then
                    s.Add("</tr>" & vbCrLf)
                    j = 0
                End If

                s.Add(vbCrLf)
            End If
        Next
        ' Closes a final partial row when Z had no entries and so never triggered the close above.
        If j > 0 Then s.Add("</tr>" & vbCrLf)
        s.Add("</table>")
        s.Add(vbCrLf)

        LetterPPC = s.value
    End Function

End Module
