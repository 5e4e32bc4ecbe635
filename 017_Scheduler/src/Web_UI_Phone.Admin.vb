' Renders the HTML for two admin pages of the phone plug-in's web UI and decides who may see them.
' adminOpts builds the options form from global flags and from values read out of the plug-in INI
' through GetSettingWithFile. adminUsers builds a sorted radio list of users for editing. Access
' for adminOpts comes from GetPageSecurity, while adminUsers repeats the same test inline: first
' an INI entry in section "permission_<user>", then bit 2 of the user's Rights in UserList. Both
' pages set the shared strUserName from gCurrentUserObj before the check, and both show a
' "Security Check" table instead of the form when access is 0.
#Const UI = True

Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Newtonsoft

Partial Module Web_UI_Phone

#Region "Admin Page"
    ''' <summary>
    ''' Builds and returns the options page as one HTML string. Any nonzero result from
    ''' GetPageSecurity shows the full editable form; this function makes no read-only distinction.
    ''' </summary>
    Private Function adminOpts() As String
        Dim objStringBuilder As New System.Text.StringBuilder
        Dim strOptionName As String
        Dim strOptionValue As String
        Dim strPageName As String
        Dim pair As Pair
        Dim aPair() As Pair
        Dim pageRight As Short

        '********************************************************************************************************************
        ' Get Current User 
        '********************************************************************************************************************
        strUserName = gCurrentUserObj.username

        '********************************************************************************************************************
        'Get Page Security Level for the Configuration Page
        '********************************************************************************************************************
        ' Check user security
        strPageName = "page_admin"
        ' GetPageSecurity also refreshes strUserName. It can return values other than 0 and 1: an
        ' INI value of 2 with no Rights bit gives 2, and that still shows the form here.
        pageRight = Web_UI_Phone.GetPageSecurity(strPageName)

        '********************************************************************************************************************
        'Test For SECURITY VIOLATION - NO ACCESS TO PAGE
        '********************************************************************************************************************
        If pageRight = 0 Then
            'Security Violation
            objStringBuilder.Append(vbCrLf)
            ' Denied-access table; the user name is inserted into the text exactly as stored.
            objStringBuilder.Append("<table>")
            objStringBuilder.Append("<tr class=""tableheader"">")
            objStringBuilder.Append("<td>Security Check</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append("<tr class=""tablerowodd"">")
            objStringBuilder.Append("<td>You (" & strUserName & ") do not have access to this page.<br>Contact your system administrator if you should have access to this page.</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append("</table>")
            objStringBuilder.Append(vbCrLf)
            'Security Violation
        Else '(HAS SECURITY, READ-ONLY OR MODIFY)
            ' we have security, let's display the page

            objStringBuilder.Append(vbCrLf)
            ' The table opened here is closed only at the very end, after the second form is
            ' closed.
            objStringBuilder.Append(HTML_StartTable(0, 0, 100, "", "full_width_table"))
            objStringBuilder.Append(vbCrLf)
            ' This first form holds only the hidden ref_page field and is closed at once. All
            ' option fields belong to the second form, opened next and closed just before the
            ' table ends.
            objStringBuilder.Append("<form method=""post"" action=""hspw")
            ' With intHeadStyle = 1 the post goes to "hspw?headstyle=1"; any other value posts to
            ' plain "hspw".
            If intHeadStyle = 1 Then objStringBuilder.Append("?headstyle=1") 'Pointing to FRAME not root
            objStringBuilder.Append(""">")
            objStringBuilder.Append(AddHidden("ref_page", "hspw"))
            objStringBuilder.Append("</form>")
            objStringBuilder.Append("<form method=""post"" action=""hspw")
            If intHeadStyle = 1 Then objStringBuilder.Append("?headstyle=1") 'Pointing to FRAME not root
            objStringBuilder.Append(""">")
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td colspan=""3"" class=""tableheader"">Messages</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            ' ReDim gives two entries, index 0 and 1, matching the count 2 passed to FormDropDown.
            ' The selected index is 0 when the global flag is True and 1 otherwise, so
            ' gDisplayOldestVMFirst = False preselects "Newest".
            ReDim aPair(1)
            aPair(0).Name = "Oldest"
            aPair(0).Value = "True"
            aPair(1).Name = "Newest"
            aPair(1).Value = "False"
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append(HTML_StartCell("tablecell", 2))
            objStringBuilder.Append("Initial Message Display on Answering Machine")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append(HTML_StartCell("tablecell"))
            objStringBuilder.Append(FormDropDown("", "mdisplayoldest", aPair, 2, IIf(gDisplayOldestVMFirst = True, 0, 1), False, False))
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)

            ' The same two-entry array is overwritten with Yes/No. It is reused unchanged by the
            ' next dropdown as well, so both rows post "True" or "False".
            aPair(0).Name = "Yes"
            aPair(0).Value = "True"
            aPair(1).Name = "No"
            aPair(1).Value = "False"
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append(HTML_StartCell("tablecell", 2))
            objStringBuilder.Append("Edit Address Book Entries After Adding from Answering Machine or Caller-ID:")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append(HTML_StartCell("tablecell"))
            objStringBuilder.Append(FormDropDown("", "phoneeditafteradd", aPair, 2, IIf(gPhoneEditAfterAdd = True, 0, 1), False, False))
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)

            ' No pair reset here: the firstemptybox dropdown relies on the Yes/No values set for
            ' the previous row.
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append(HTML_StartCell("tablecell", 2))
            objStringBuilder.Append("Set initial mailbox display on Answering Machine to first mailbox with unread messages (Default mailbox first):")
            objStringBuilder.Append("</td>")

            objStringBuilder.Append(HTML_StartCell("tablecell"))
            objStringBuilder.Append(FormDropDown("", "firstemptybox", aPair, 2, IIf(gFirstEmptyMailbox = True, 0, 1), False, False))
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)

            objStringBuilder.Append(HTML_StartRow())
            strOptionValue = GetSettingWithFile("", "Settings", "rundelmsgtype", "0", PluginINI)
            objStringBuilder.Append("<td class=""tablecell"">Run on Delete Message</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" size=""35"" class=""formtext"" name=""rundelmsg"" value=""")
            ' Only double quotes become &quot;, which keeps a stored command containing quotes
            ' from ending the value attribute early.
            objStringBuilder.Append(Replace(GetSettingWithFile("", "Settings", "rundelmsg", "", PluginINI), """", "&quot;"))
            ' Both radios share the name rundelmsgtype, so at most one posts: 0 for Event, 1 for
            ' Script.
            objStringBuilder.Append("""> <input type=""radio"" class=""formradio"" value=""0"" ")
            If Convert.ToDouble(strOptionValue) = 0 Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("name=""rundelmsgtype"">Event <input type=""radio"" class=""formradio"" value=""1"" ")
            If Convert.ToDouble(strOptionValue) = 1 Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("name=""rundelmsgtype"">Script - hs.RunEx")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append(HTML_StartRow())
            ' Same pattern as the delete row, using the keys runplaymsg and runplaymsgtype.
            strOptionValue = GetSettingWithFile("", "Settings", "runplaymsgtype", "0", PluginINI)
            objStringBuilder.Append("<td class=""tablecell"">Run on Play Message</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" size=""35"" class=""formtext"" name=""runplaymsg"" value=""")
            objStringBuilder.Append(Replace(GetSettingWithFile("", "Settings", "runplaymsg", "", PluginINI), """", "&quot;"))
            objStringBuilder.Append("""> <input type=""radio"" class=""formradio"" value=""0"" ")
            If Convert.ToDouble(strOptionValue) = 0 Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("name=""runplaymsgtype"">Event <input type=""radio"" class=""formradio"" value=""1"" ")
            If Convert.ToDouble(strOptionValue) = 1 Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("name=""runplaymsgtype"">Script - hs.RunEx")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append(HTML_StartRow())
            ' Same pattern, using the keys runreadmsg and runreadmsgtype.
            strOptionValue = GetSettingWithFile("", "Settings", "runreadmsgtype", "0", PluginINI)
            objStringBuilder.Append("<td class=""tablecell"">Run on Mark Message Read</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" size=""35"" class=""formtext"" name=""runreadmsg"" value=""")
            objStringBuilder.Append(Replace(GetSettingWithFile("", "Settings", "runreadmsg", "", PluginINI), """", "&quot;"))
            objStringBuilder.Append("""> <input type=""radio"" class=""formradio"" value=""0"" ")
            If Convert.ToDouble(strOptionValue) = 0 Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("name=""runreadmsgtype"">Event <input type=""radio"" class=""formradio"" value=""1"" ")
            If Convert.ToDouble(strOptionValue) = 1 Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("name=""runreadmsgtype"">Script - hs.RunEx")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append(HTML_StartRow())
            ' Same pattern, using the keys rununreadmsg and rununreadmsgtype.
            strOptionValue = GetSettingWithFile("", "Settings", "rununreadmsgtype", "0", PluginINI)
            objStringBuilder.Append("<td class=""tablecell"">Run on Mark Message Unread</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" size=""35"" class=""formtext"" name=""rununreadmsg"" value=""")
            objStringBuilder.Append(Replace(GetSettingWithFile("", "Settings", "rununreadmsg", "", PluginINI), """", "&quot;"))
            objStringBuilder.Append("""> <input type=""radio"" class=""formradio"" value=""0"" ")
            If Convert.ToDouble(strOptionValue) = 0 Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("name=""rununreadmsgtype"">Event <input type=""radio"" class=""formradio"" value=""1"" ")
            If Convert.ToDouble(strOptionValue) = 1 Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("name=""rununreadmsgtype"">Script - hs.RunEx")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td colspan=""3"" class=""tableheader"">Address Book Misc Fields Labels</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            ' Each of the five Misc rows reads its label from section MiscFields under key MiscN,
            ' with "" as the default. The label is placed into the value attribute as stored.
            strOptionValue = GetSettingWithFile("", "MiscFields", "Misc1", "", PluginINI)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"">Misc1</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" class=""formtext"" name=""misc1label"" value=""")
            objStringBuilder.Append(strOptionValue)
            objStringBuilder.Append("""><input type=""checkbox"" name=""misc1type"" ")
            ' The checkbox is checked only when MiscNtype is exactly the string "1"; when checked
            ' it posts value 1.
            If GetSettingWithFile("", "MiscFields", "Misc1type", "", PluginINI) = "1" Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("value=""1"">Textarea")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            strOptionValue = GetSettingWithFile("", "MiscFields", "Misc2", "", PluginINI)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"">Misc2</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" class=""formtext"" name=""misc2label"" value=""")
            objStringBuilder.Append(strOptionValue)
            objStringBuilder.Append("""><input type=""checkbox"" name=""misc2type"" ")
            If GetSettingWithFile("", "MiscFields", "Misc2type", "", PluginINI) = "1" Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("value=""1"">Textarea")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            strOptionValue = GetSettingWithFile("", "MiscFields", "Misc3", "", PluginINI)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"">Misc3</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" class=""formtext"" name=""misc3label"" value=""")
            objStringBuilder.Append(strOptionValue)
            objStringBuilder.Append("""><input type=""checkbox"" name=""misc3type"" ")
            If GetSettingWithFile("", "MiscFields", "Misc3type", "", PluginINI) = "1" Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("value=""1"">Textarea")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            strOptionValue = GetSettingWithFile("", "MiscFields", "Misc4", "", PluginINI)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"">Misc4</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" class=""formtext"" name=""misc4label"" value=""")
            objStringBuilder.Append(strOptionValue)
            objStringBuilder.Append("""><input type=""checkbox"" name=""misc4type"" ")
            If GetSettingWithFile("", "MiscFields", "Misc4type", "", PluginINI) = "1" Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("value=""1"">Textarea")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            strOptionValue = GetSettingWithFile("", "MiscFields", "Misc5", "", PluginINI)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"">Misc5</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2""><input type=""text"" class=""formtext"" name=""misc5label"" value=""")
            objStringBuilder.Append(strOptionValue)
            objStringBuilder.Append("""><input type=""checkbox"" name=""misc5type"" ")
            If GetSettingWithFile("", "MiscFields", "Misc5type", "", PluginINI) = "1" Then objStringBuilder.Append("checked ")
            objStringBuilder.Append("value=""1"">Textarea")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            ' Misc6 has no editable label or type here; the row only shows fixed text.
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"">Misc6</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2"">Display Image</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)

            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td colspan=""3"" class=""tableheader"">Last Caller Message</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            ' The Last Caller template is placed into the textarea as stored, with no decoding.
            strOptionValue = GetSettingWithFile("", "LastCaller", "message", "", PluginINI)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"">Edit Message@</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2"">")
            objStringBuilder.Append("<textarea name=""lastcallmessagestring"" class=""formtext"" rows=""6"" cols=""50"">")
            objStringBuilder.Append(strOptionValue)
            objStringBuilder.Append("</textarea>")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"" colspan=""3"">")
            ' Legend for the field marked "@"; it lists the placeholders shown for that template.
            objStringBuilder.Append("@ Available Variables<br>")
            objStringBuilder.Append("#CallerIDTimeDate# - Last Call Date & Time<br>")
            objStringBuilder.Append("#CallerIDName# - Caller Name<br>")
            objStringBuilder.Append("#CallerIDNumber# - Last Caller Number<br>")
            objStringBuilder.Append("#CallerAnnounceText# - The Announcement text from the Address Book<br>")
            objStringBuilder.Append("#CallerDisplayImage# - The Display Image from the Address Book<br>")
            ' The example text names the line number as the argument, here 1.
            objStringBuilder.Append("Script Example to speak the info for line 1:<br>&nbsp;&nbsp;&nbsp;&nbsp;hs.Speak(hs.LastCallerInfo(1))")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)

            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td colspan=""3"" class=""tableheader"">Last Voice Mail Message</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            ' The voice mail template is URL-decoded as UTF-8 before display, so a stored
            ' "%23Status%23" appears as "#Status#". The Last Caller template above is not decoded.
            strOptionValue = System.Web.HttpUtility.UrlDecode(GetSettingWithFile("", "LastVoiceMail", "message", "", PluginINI), System.Text.Encoding.UTF8)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"">Edit Message*</td>")
            objStringBuilder.Append("<td class=""tablecell"" colspan=""2"">")
            objStringBuilder.Append("<textarea name=""vmailmessagestring"" class=""formtext"" rows=""6"" cols=""50"">")
            objStringBuilder.Append(strOptionValue)
            objStringBuilder.Append("</textarea>")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"" colspan=""3"" align=""center"">")
            ' This single submit button posts every field of the second form, including all
            ' sections above it; the voice mail legend follows it.
            objStringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""adminoptionssave"" value=""Save Options"">")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)

            objStringBuilder.Append(HTML_StartRow())
            objStringBuilder.Append("<td class=""tablecell"" colspan=""3"">")
            ' Legend for the field marked "*"; it lists the placeholders for the voice mail
            ' template.
            objStringBuilder.Append("* Available Variables<br>")
            objStringBuilder.Append("#CallDate# - Message Date<br>")
            objStringBuilder.Append("#CallTime# - Message Time<br>")
            objStringBuilder.Append("#CallDateTime# - Message Date & Time<br>")
            objStringBuilder.Append("#CallFrom# - Message From Caller<br>")
            objStringBuilder.Append("#CallNumber# - Message From Number<br>")
            objStringBuilder.Append("#Status# - Last Voice Mail Read Status<br>")
            objStringBuilder.Append("#FileName# - Last Voice Mail Filename<br>")
            objStringBuilder.Append("#Length# - Length of last Voice Mail<br>")
            objStringBuilder.Append("#InPBook# - Caller In HomeSeer Address Book (yes, no)<br>")
            objStringBuilder.Append("#NumType# - Call Number Phone Type (Home, Work, Cell, etc.)<br>")
            objStringBuilder.Append("#Display# - Image name to display<br>")
            objStringBuilder.Append("#MailBox# - Mailbox Name<br><br>")
            objStringBuilder.Append("Script Example to speak the info:<br>&nbsp;&nbsp;&nbsp;&nbsp;hs.Speak(hs.LastVoiceMailInfo)")
            objStringBuilder.Append("</td>")
            objStringBuilder.Append("</tr>" & vbCrLf)
            objStringBuilder.Append(vbCrLf)
            ' This hidden ref_page sits inside the second form, so it is sent with
            ' "adminoptionssave" on submit.
            objStringBuilder.Append(AddHidden("ref_page", "hspw"))
            objStringBuilder.Append("</form>")
            objStringBuilder.Append("</table>")
            objStringBuilder.Append(vbCrLf)
        End If

        ' Returns either the denial table or the full form; nothing is written directly to a
        ' response here.
        Return objStringBuilder.ToString
    End Function

    ''' <summary>
    ''' Returns the permissions that the current user has for the specified page
    ''' </summary>
    ''' <param name="PageName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPageSecurity(ByRef PageName As String) As Short
        ' 0 means no permission is recorded for this user on this page.
        Dim intUserPageSetting As Short = 0 ' denotes that there is no security assigned to a user for this page
        Dim temppair As DictionaryEntry

        '********************************************************************************************************************
        ' Get Current User 
        '********************************************************************************************************************
        strUserName = gCurrentUserObj.username

        ' check to see if the user was granted page level security for this page
        intUserPageSetting = Val(GetSettingWithFile("", "permission_" & strUserName, PageName, "0", PluginINI).Trim)

        ' The INI value under section "permission_<user>" and key PageName is trimmed and parsed
        ' with Val, with "0" as the default; "abc" parses as 0. Only exactly 1 returns at once;
        ' anything else falls through to the group-rights check.
        If intUserPageSetting = 1 Then
            Return intUserPageSetting
        Else
            'Test if NEW User has ADMIN page rights
            Dim User As Users

            ' check to see if the user was part of a group with access

            For Each temppair In UserList
                ' Every UserList value must be a Users object; anything else makes DirectCast
                ' throw.
                User = DirectCast(temppair.Value, Users)
                ' The match ignores case and surrounding spaces, so " Admin" matches "admin".
                If strUserName.ToLower.Trim = User.username.ToLower.Trim Then
                    ' see if this group has access to the page
                    If (User.Rights And 2) = 2 Then
                        ' Bit 2 of Rights grants full access. For example, Rights 3 (binary 11)
                        ' And 2 gives 2, so 1 is returned; Rights 1 gives 0, and the loop keeps
                        ' scanning later entries.
                        Return 1 ' user is a member of a group that has write access, make them admin
                    End If
                End If
            Next

            ' Reached when no matching user has bit 2. The INI value is returned unchanged, so 0
            ' denies access and any other number, such as 2, still counts as access to callers
            ' that test only for 0.
            Return intUserPageSetting

        End If
    End Function

    ''' <summary>
    ''' Builds the user-selection page. Access is decided inline from the "page_useradmin" INI entry
    ''' plus the Rights bit 2 test, and the same loop fills the sorted user list. The function
    ''' either returns the page, the denial table, or the error message from ErrOut.
    ''' </summary>
    Private Function adminUsers() As String

        Dim temppair As DictionaryEntry
        Dim user As Users
        Dim sortlist As SortedList
        Dim i, intUserPageSetting As Int16
        Dim s As clsString
        ' Any runtime error from here on jumps to ErrOut, including a duplicate key in
        ' sortlist.Add. In that case the partial HTML is discarded and only the error text is
        ' returned.
        On Error GoTo ErrOut

        ' Keys are usernames, so reading the list by index yields users in sorted name order.
        sortlist = New SortedList

        '********************************************************************************************************************
        ' Get Current User 
        '********************************************************************************************************************
        strUserName = gCurrentUserObj.username

        '********************************************************************************************************************
        'Get Page Security Level for the Configuration Page
        '********************************************************************************************************************
        ' This page is special we want to see if the person logged on is part of the admin group here called Administrator
        ' we really need to do the check in the edit user page, as opposed to here, but we may as well do it here too
        ' This is a SPECIAL CASE/KLUDGE need to figure out a beter way to do this check 

        intUserPageSetting = Val(GetSettingWithFile("", "permission_" & strUserName, "page_useradmin", "0", PluginINI).Trim)

        'Test if person logged on is part of an admin group
        For Each temppair In UserList
            ' Every user is added to sortlist whether or not it matches. For that reason this loop
            ' visits all entries, unlike GetPageSecurity, which returns on the first match with
            ' bit 2.
            user = DirectCast(temppair.Value, Users)
            sortlist.Add(user.username, user)
            ' The match ignores case and trimming. A matching user with bit 2 in Rights overrides
            ' an INI value of 0, but a user without the bit keeps whatever the INI gave.
            If strUserName.ToLower.Trim = user.username.ToLower.Trim Then ' found user in list
                ' see if this group has access to the page
                If (user.Rights And 2) = 2 Then
                    ' group has write privileges to this page or groups/rights page
                    intUserPageSetting = 1 ' full access
                End If
            End If
        Next

        ' The output is accumulated through s.Add and read back through s.value at the end.
        s = New clsString

        '********************************************************************************************************************
        'Test For SECURITY VIOLATION - NO ACCESS TO PAGE
        '********************************************************************************************************************
        If intUserPageSetting = 0 Then
            'Security Violation
            s.Add(vbCrLf)
            ' Same denied-access markup as adminOpts, with the user name inserted as stored.
            s.Add("<table>")
            s.Add("<tr class=""tableheader"">")
            s.Add("<td>Security Check</td>")
            s.Add("</tr>" & vbCrLf)
            s.Add(vbCrLf)
            s.Add("<tr class=""tablerowodd"">")
            s.Add("<td>You (" & strUserName & ") do not have access to this page.<br>Contact your system administrator if you should have access to this page.</td>")
            s.Add("</tr>" & vbCrLf)
            s.Add(vbCrLf)
            s.Add("</table>")
            s.Add(vbCrLf)
        Else '(HAS SECURITY, READ-ONLY OR MODIFY)
            ' Here the form wraps the table: it is opened before the table starts and closed after
            ' the table ends.
            s.Add("<form method=""post"" action=""hspw")
            If intHeadStyle = 1 Then s.Add("?headstyle=1") 'Pointing to FRAME not root
            s.Add(""">")
            s.Add(HTML_StartTable(0, 0, 100, "", "full_width_table"))
            ' we have security, let's display the page


            s.Add(HTML_StartRow())
            s.Add("<td class=""tableheader"" colspan=""2"">HomeSeer Users</td>")
            s.Add("</tr>" & vbCrLf)
            s.Add(vbCrLf)
            s.Add("<tr class=""tablecolumn"">")
            s.Add("<td>Select</td>")
            s.Add("<td>User</td>")
            s.Add("</tr>" & vbCrLf)
            s.Add(vbCrLf)
            ' Rows come out in the sorted key order of sortlist, not in UserList order.
            For i = 0 To sortlist.Count - 1
                user = DirectCast(sortlist.GetByIndex(i), Users)
                s.Add("<tr ")
                ' i Mod 2 is used as a Boolean, so the class names swap by index: row 0 gets
                ' "tablerowodd" and row 1 gets "tableroweven".
                If i Mod 2 Then
                    s.Add("class=""tableroweven"">")
                Else
                    s.Add("class=""tablerowodd"">")
                End If
                ' All radios share the name hsusername and carry the username as value. None is
                ' preselected, so submitting without a choice posts no hsusername field.
                s.Add("<td><input type=""radio"" name=""hsusername"" value=""" & user.username & """ class=""formradio""></td>")
                s.Add("<td>" & user.username & "</td>")
                s.Add("</tr>" & vbCrLf)
                s.Add(vbCrLf)
            Next

            s.Add(HTML_StartRow())
            s.Add("<td colspan=""2"" align=""center"">")
            ' The button name edithsuser identifies this submit; the selected hsusername is sent
            ' with it.
            s.Add("<input type=""submit"" class=""formbutton"" name=""edithsuser"" value=""Edit User"">")
            s.Add("</td>")
            s.Add("</tr>" & vbCrLf)
            s.Add(vbCrLf)

            s.Add("</table>")
            ' ref_page goes inside the form so that it is posted together with the selection.
            s.Add(AddHidden("ref_page", "hspw"))
            s.Add("</form>")
        End If

        ' Reached only when no error occurred.
        Return s.value

' Error exit for the On Error handler above.
ErrOut:
        ' Returns fixed text followed by Err.Number and Err.Description instead of the page, so
        ' the caller gets a message rather than HTML for the form.
        Return "Access to Usernames via plug-ins and scripts has been turned off.<br>" & _
            "Plugins can not set user access until Username access is turned on.<br>" & _
            "HomeSeer Phone will now allow access to all pages by all users.<br>" & _
            "adminUsers experienced error " & Err.Number.ToString & ", " & Err.Description
    End Function

#End Region

End Module
