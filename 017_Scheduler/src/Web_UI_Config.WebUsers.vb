' Builds the HTML for the web-user settings page as one table: a Yes/No dropdown for script and
' plug-in access to the user list, one editable row per existing user, and a blank row for adding
' a user, followed by a hidden field. Unless a change is pending but not yet saved, it first calls
' GetConfTempValues so that TwuWULScriptAccess and TwuWebUsers hold the values the rows are drawn
' from. Each per-user control is named with a prefix such as wuUSERNAME, wuUSERPASS, wuUSERRIGHTS
' or wuUSERDELETE followed by the user name, so posted fields can be matched back to users.
Partial Module Web_UI_Config

#Region "Config Page for Web Users"
    Friend Function GetConfPage_Webusers(ByRef pagetype As Short) As String

        Dim sb As New Classes.clsString
        Dim rights As Integer
        Dim line As Integer = 0
        Dim cellclass As String
        Dim Rightsarray() As Global_Enums.pair
        Dim YesNoarray() As Global_Enums.pair

        ReDim YesNoarray(1)
        YesNoarray(0).Name = "Yes"
        YesNoarray(0).Value = "YES"
        YesNoarray(1).Name = "No"
        YesNoarray(1).Value = "NO"

        ' The order matters: indices 0 to 2 are Guest, Normal and Admin, 3 is No Access, and 4 to
        ' 6 repeat the three levels with Local, so adding 4 to a base index selects its Local
        ' variant.
        ReDim Rightsarray(6)
        cellclass = ""

        Rightsarray(0).Name = "Guest"
        Rightsarray(0).Value = "Guest"
        Rightsarray(1).Name = "Normal"
        Rightsarray(1).Value = "Normal"
        Rightsarray(2).Name = "Admin"
        Rightsarray(2).Value = "Admin"
        Rightsarray(3).Name = "No Access"
        Rightsarray(3).Value = "No Access"
        Rightsarray(4).Name = "Guest + Local"
        Rightsarray(4).Value = "Guest + Local"
        Rightsarray(5).Name = "Normal + Local"
        Rightsarray(5).Value = "Normal + Local"
        Rightsarray(6).Name = "Admin + Local"
        Rightsarray(6).Value = "Admin + Local"

        'here we get the post data so that it is not gleaned here again
        GetConfPage_Webusers = ""
        ' With errors resumed, a failing call skips only its own statement, so the page is still
        ' returned, possibly with parts missing.
        On Error Resume Next

        ' While an edit is pending and unsaved, the temporary values are left alone so the unsaved
        ' edits are not reloaded over.
        If bChanged = True And bConfigSaved = False Then
        Else
            Call GetConfTempValues(pagetype)
        End If

        sb.Add(Global_Utils.HTML_StartTable(0, 1, 100))
        sb.Add("<tr>")
        sb.Add(Global_Utils.HTML_StartCell("tableheader", 4, 3))
        sb.Add("Web User Settings")
        sb.Add("</td>")
        sb.Add("</tr>" & vbCrLf)

        sb.Add("<tr>")
        sb.Add(Global_Utils.HTML_StartCell("tablerowodd", 4, 3))
        ' The selected index is 1 when TwuWULScriptAccess is 1 and 0 for any other value.
        sb.Add(Global_Utils.FormDropDown("Allow Scripts and Plug-Ins Access to the User List", "wuWULScriptAccess", YesNoarray, 2, CInt(IIf(TwuWULScriptAccess = 1, 1, 0))))
        sb.Add("</td>")
        sb.Add("</tr>" & vbCrLf)

        If TwuWebUsers.Count > 0 Then
            sb.Add("<tr>")
            sb.Add(Global_Utils.HTML_StartCell("tablecolumn", 4, 3))
            sb.Add(Global_Utils.HTML_StartFont("#FF0000") & "<br>" & vbCrLf & vbCrLf)
            sb.Add("** All User Changes Are Immediately Saved **" & vbCrLf)
            sb.Add("<br>" & vbCrLf & "</font>" & vbCrLf)
            sb.Add("</td>")
            sb.Add("</tr>" & vbCrLf)

            sb.Add("<tr>")
            sb.Add(Global_Utils.HTML_StartCell("tablecolumn", 1, 3))
            sb.Add("User Name")
            sb.Add("</td>")
            sb.Add(Global_Utils.HTML_StartCell("tablecolumn", 1, 3))
            sb.Add("Password")
            sb.Add("</td>")
            sb.Add(Global_Utils.HTML_StartCell("tablecolumn", 1, 3))
            sb.Add("User Rights")
            sb.Add("</td>")
            sb.Add(Global_Utils.HTML_StartCell("tablecolumn", 1, 3))
            sb.Add("Change User")
            sb.Add("</td>")
            sb.Add("</tr>" & vbCrLf)

            ' Starting at 2 gives the first user row the even style, and each row flips it.
            line = 2
            Dim AdminUsers As Short = 0
            ' Counts users with the admin bit set, so the sole admin can be found in the loop
            ' below.
            For Each TwuUser In TwuWebUsers
                If TwuUser.Rights And Users.UserRights.vAdmin Then AdminUsers += 1
            Next
            For Each TwuUser In TwuWebUsers
                If line Mod 2 = 0 Then
                    cellclass = "tableroweven"
                Else
                    cellclass = "tablerowodd"
                End If

                sb.Add("<tr>")
                sb.Add(Global_Utils.HTML_StartCell(cellclass, 1, 3))
                sb.Add(Global_Utils.FormTextBox("", "wuUSERNAME" & TwuUser.username, TwuUser.username, 14))
                sb.Add("</td>")

                sb.Add(Global_Utils.HTML_StartCell(cellclass, 1, 3))
                sb.Add(Web_UI.FormPasswordTextBox("", "wuUSERPASS" & TwuUser.username, TwuUser.password, 14))
                sb.Add("</td>")

                ' Starts at 3 (No Access) and takes the first bit found in the order Guest,
                ' Normal, Admin, then adds 4 for a local connection; for example, Normal plus
                ' local connection gives 1 + 4 = 5, "Normal + Local".
                rights = 3
                If TwuUser.Rights And Users.UserRights.vGuest Then
                    rights = 0
                ElseIf TwuUser.Rights And Users.UserRights.vNormal Then
                    rights = 1
                ElseIf TwuUser.Rights And Users.UserRights.vAdmin Then
                    rights = 2
                End If
                If TwuUser.Rights And Users.UserRights.vLocalConnection Then rights += 4

                sb.Add(Global_Utils.HTML_StartCell(cellclass, 1, 3))
                ' The Boolean True converts to -1 in the bitwise And, so the test is nonzero only
                ' when there is one admin and this user has the admin bit. These rows, like
                ' local-connection users, get the dropdown with two extra arguments.
                If (AdminUsers = 1) And TwuUser.Rights And Users.UserRights.vAdmin Then
                    sb.Add(Global_Utils.FormDropDown("", "wuUSERRIGHTS" & TwuUser.username, Rightsarray, 7, rights, False, True))
                ElseIf TwuUser.Rights And Users.UserRights.vLocalConnection Then
                    sb.Add(Global_Utils.FormDropDown("", "wuUSERRIGHTS" & TwuUser.username, Rightsarray, 7, rights, False, True))
                Else
                    sb.Add(Global_Utils.FormDropDown("", "wuUSERRIGHTS" & TwuUser.username, Rightsarray, 7, rights))
                End If
                sb.Add("</td>")

                sb.Add(Global_Utils.HTML_StartCell(cellclass, 1, 3, True))
                ' Uses the same two tests as the rights dropdown, so these users get a note
                ' instead of a Delete button.
                If (AdminUsers = 1) And TwuUser.Rights And Users.UserRights.vAdmin Then
                    sb.Add("Deleting the last<br>Admin user is not allowed")
                ElseIf TwuUser.Rights And Users.UserRights.vLocalConnection Then
                    sb.Add("Deleting the only<br>Local user is not allowed")
                Else
                    sb.Add(Global_Utils.FormButton("wuUSERDELETE" & TwuUser.username, "Delete", "Delete user " & TwuUser.username))
                End If
                sb.Add("</td>")

                sb.Add("</tr>" & vbCrLf)
                line += 1
            Next
        End If

        ' The new-user row continues the stripe; with no users, line is still 0 and the row is
        ' even.
        If line Mod 2 = 0 Then
            cellclass = "tableroweven"
        Else
            cellclass = "tablerowodd"
        End If

        ' Allow to add a new user
        sb.Add("<tr>")
        sb.Add(Global_Utils.HTML_StartCell(cellclass, 1, 3))
        sb.Add(Global_Utils.FormTextBox("", "wuNEWUSERNAME", "(New User)", 14))
        sb.Add("</td>")

        sb.Add(Global_Utils.HTML_StartCell(cellclass, 1, 3))
        sb.Add(Web_UI.FormPasswordTextBox("", "wuNEWUSERPASS", "", 14))
        sb.Add("</td>")

        ' A new user's rights default to index 0, Guest.
        rights = 0
        sb.Add(Global_Utils.HTML_StartCell(cellclass, 1, 3))
        sb.Add(Global_Utils.FormDropDown("", "wuNEWUSERRIGHTS", Rightsarray, 7, rights))
        sb.Add("</td>")

        sb.Add(Global_Utils.HTML_StartCell(cellclass, 1, 3))
        sb.Add(Global_Utils.FormButton("wuNEWUSERADD", "Add", "Add this New User"))
        sb.Add("</td>")

        sb.Add("</tr>" & vbCrLf)

        line += 1

        sb.Add("</table>" & vbCrLf)
        sb.Add(Global_Utils.AddHidden("stay_on_webusers", "Hello"))
        Return sb.value
    End Function

#End Region

End Module
