' Builds the HTML for the phone menu: one table row of up to four small POST forms (messages,
' caller ID, phonebook, admin), each holding a single button cell. The hidelinks value in the
' Settings section chooses the path. When it is "1", each button appears only if the current
' user's permission_ section enables it. Otherwise all four are emitted unconditionally. For each
' button, the Labels entry serves as both an image file name and a text caption: a user-prefixed
' image is preferred, then a shared image, then a text submit button. The function depends on
' module-level strUserName, gExePath and PluginINI, and on the helpers GetSettingWithFile,
' HTML_StartRow and AddHidden.
Imports Scheduler.Classes

Partial Module Web_UI_Phone

    'INI file for plugins

#Region "Templates - HomeSeer"

#Region "Templates - HomeSeer - Menu"
    ''' <summary>
    ''' Returns a string with the HTML necessary to construct the menu for the current user based on permissions.
    ''' </summary>
    ''' <returns>An HTML string</returns>
    ''' <remarks>The file specifies whether the links should be hidden or not. If the links are hidden then it's for kiosks, 
    ''' etc.; if it's (0) then it's for the admin.</remarks>
    Public Function phoneMenuTP() As String
        ' stringBuilder accumulates the markup that is returned. stringBuilderUser is only scratch
        ' space for disk paths, and it is replaced with a fresh builder after every ToString so
        ' the next path starts empty.
        Dim stringBuilder As New System.Text.StringBuilder
        Dim stringBuilderUser As New System.Text.StringBuilder

        ' namePicLoc is recomputed for each button, so a value left over from an earlier button
        ' never decides a later one.
        Dim namePicLoc As String = ""
        Dim pathImage As String = ""
        Dim picName As String = ""
        ' adminFallback holds the unprefixed image path that is tried when the user-specific file
        ' is missing.
        Dim adminFallback As String = ""

        stringBuilder.Append(vbCrLf)

        ' pathImage is the folder on disk checked for images. The HTML src attributes use the URL
        ' path /images/HomeSeer/ui/ui/Phone/ for the same file names.
        stringBuilderUser.Append(gExePath)
        stringBuilderUser.Append("\html\images\HomeSeer\ui\ui\Phone\")
        pathImage = stringBuilderUser.ToString
        ' Resetting here keeps the folder text from being prefixed twice when the first button
        ' path is built.
        stringBuilderUser = New System.Text.StringBuilder

        stringBuilder.Append("<table>")
        ' This opens the row that the "</tr>" appended after both branches closes. Every form
        ' below lands inside it.
        stringBuilder.Append(HTML_StartRow("", "", CType(0, HTML_Align), "", CType(0, HTML_VertAlign)))
        ' Only the exact value "1" selects the permission-filtered menu. A missing key yields the
        ' default "0", and that value, like any other, falls through to the unfiltered else
        ' branch.
        If GetSettingWithFile("", "Settings", "hidelinks", "0", PluginINI) = "1" Then
            ' The section name comes from the current user, e.g. user "bob" reads section
            ' "permission_bob". Because the default is "0", a user with no such section gets no
            ' messages button here.
            If GetSettingWithFile("", "permission_" & strUserName, "page_answer", "0", PluginINI) = "1" Then '1 = enabled
                ' Unlike the other three buttons, the messages form posts to /hspw with no page
                ' parameter. Clicking either the image input or the text submit button posts this
                ' form.
                stringBuilder.Append("<form method=""post"" action=""/hspw?headstyle=1"">")
                ' picName is overwritten for each button and is reused as both the image file name
                ' and the caption. Example: label "msg.png" for user "bob" first tries pathImage &
                ' "bob_msg.png", then pathImage & "msg.png".
                picName = GetSettingWithFile("", "Labels", "answering", "", PluginINI)

                'User, path to file
                stringBuilderUser.Append(pathImage)
                ' The user name is joined with an underscore in front of the label, giving one
                ' image per user per button.
                stringBuilderUser.Append(strUserName)
                stringBuilderUser.Append("_")
                stringBuilderUser.Append(picName)
                namePicLoc = stringBuilderUser.ToString
                stringBuilderUser = New System.Text.StringBuilder

                'no USER, path to file
                stringBuilderUser.Append(pathImage)
                ' This path has no user prefix, so one shared image serves every user without a
                ' personal copy.
                stringBuilderUser.Append(picName)
                adminFallback = stringBuilderUser.ToString
                stringBuilderUser = New System.Text.StringBuilder

                stringBuilder.Append("<td>")
                'Does file exist? First check USER, then admin
                If My.Computer.FileSystem.FileExists(namePicLoc) Then
                    ' The src is built from the same user_label name that was found on disk, so
                    ' the browser requests the image whose existence was just checked.
                    stringBuilder.Append("<input type=""image"" alt=""Messages"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    stringBuilder.Append(strUserName)
                    stringBuilder.Append("_")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""" name=""pagename"">")
                ElseIf My.Computer.FileSystem.FileExists(adminFallback) Then
                    stringBuilder.Append("<input type=""image"" alt=""Messages"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""" name=""pagename"">")
                Else
                    ' This text-button branch is reached when neither image file exists. When the
                    ' label is empty, adminFallback is just the folder path, which FileExists
                    ' reports as False, and namePicLoc ends in "bob_", so the fixed caption is
                    ' used unless a file named exactly "bob_" exists.
                    If picName <> "" Then 'Use label defined in INI file
                        stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                        stringBuilder.Append(picName)
                        stringBuilder.Append(""">")
                    Else 'Use the default
                        stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Messages"">") 'answering
                    End If
                End If
                stringBuilder.Append("</td>")
                ' Each form carries its own hidden ref_page/hspw pair, because a form posts only
                ' its own fields. It is posted alongside the pagename value of the clicked button.
                stringBuilder.Append(AddHidden("ref_page", "hspw"))
                stringBuilder.Append("</form>")
                stringBuilder.Append(vbCrLf)
            End If

            ' The caller ID button follows the same image/label/default sequence but reads its own
            ' permission key and the callerid label. Its form adds page=callerid to the action.
            If GetSettingWithFile("", "permission_" & strUserName, "page_callerid", "0", PluginINI) = "1" Then '1 = enabled
                stringBuilder.Append("<form method=""post"" action=""/hspw?page=callerid&headstyle=1"">")
                picName = GetSettingWithFile("", "Labels", "callerid", "", PluginINI)

                'User, path to file
                stringBuilderUser.Append(pathImage)
                stringBuilderUser.Append(strUserName)
                stringBuilderUser.Append("_")
                stringBuilderUser.Append(picName)
                namePicLoc = stringBuilderUser.ToString
                stringBuilderUser = New System.Text.StringBuilder

                'No user, path to file
                stringBuilderUser.Append(pathImage)
                stringBuilderUser.Append(picName)
                adminFallback = stringBuilderUser.ToString
                stringBuilderUser = New System.Text.StringBuilder

                ' Each button sits in its own cell, so enabled buttons line up side by side in the
                ' single row.
                stringBuilder.Append("<td>")
                'Does file exist? First check USER, then admin
                If My.Computer.FileSystem.FileExists(namePicLoc) Then
                    ' The alt text stays "Caller ID" whatever the label holds. Only the
                    ' text-button fallback shows the label itself.
                    stringBuilder.Append("<input type=""image"" alt=""Caller ID"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    stringBuilder.Append(strUserName)
                    stringBuilder.Append("_")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""" name=""pagename"">")
                ElseIf My.Computer.FileSystem.FileExists(adminFallback) Then
                    stringBuilder.Append("<input type=""image"" alt=""Caller ID"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""" name=""pagename"">")
                Else
                    If picName <> "" Then 'Use label defined in INI file
                        stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                        stringBuilder.Append(picName)
                        stringBuilder.Append(""">")
                    Else 'Use the default
                        stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Caller ID"">")
                    End If
                End If
                stringBuilder.Append("</td>")
                stringBuilder.Append(AddHidden("ref_page", "hspw"))
                stringBuilder.Append("</form>")
                stringBuilder.Append(vbCrLf)
            End If

            ' For the phonebook button, the alt text "Address Book" and the default caption
            ' "Phonebook" differ, so the wording depends on which fallback is reached.
            If GetSettingWithFile("", "permission_" & strUserName, "page_phonebook", "0", PluginINI) = "1" Then '1 = enabled
                stringBuilder.Append("<form method=""post"" action=""/hspw?page=phonebook&headstyle=1"">")
                ' When this label is set but no matching image exists, its raw value becomes the
                ' visible button text, file extension included, e.g. "book.png".
                picName = GetSettingWithFile("", "Labels", "phonebook", "", PluginINI)

                'User, path to file
                stringBuilderUser.Append(pathImage)
                stringBuilderUser.Append(strUserName)
                stringBuilderUser.Append("_")
                stringBuilderUser.Append(picName)
                namePicLoc = stringBuilderUser.ToString
                stringBuilderUser = New System.Text.StringBuilder

                'No user, path to file
                stringBuilderUser.Append(pathImage)
                stringBuilderUser.Append(picName)
                adminFallback = stringBuilderUser.ToString
                stringBuilderUser = New System.Text.StringBuilder

                stringBuilder.Append("<td>")
                'Does file exist? First check USER, then admin
                If My.Computer.FileSystem.FileExists(namePicLoc) Then
                    stringBuilder.Append("<input type=""image"" alt=""Address Book"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    stringBuilder.Append(strUserName)
                    stringBuilder.Append("_")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""" name=""pagename"">")
                ElseIf My.Computer.FileSystem.FileExists(adminFallback) Then
                    stringBuilder.Append("<input type=""image"" alt=""Address Book"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""" name=""pagename"">")
                Else
                    If picName <> "" Then 'Use label defined in INI file
                        stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                        stringBuilder.Append(picName)
                        stringBuilder.Append(""">")
                    Else 'Use the default
                        stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Phonebook"">")
                    End If
                End If
                stringBuilder.Append("</td>")
                stringBuilder.Append(AddHidden("ref_page", "hspw"))
                stringBuilder.Append("</form>")
                stringBuilder.Append(vbCrLf)
            End If


            ' The admin button appears when any one of the three admin permissions is "1". VB's Or
            ' does not short-circuit, so all three settings are read on every call even when the
            ' first one is already "1".
            If GetSettingWithFile("", "permission_" & strUserName, "page_vboxadmin", "0", PluginINI) = "1" _
                Or GetSettingWithFile("", "permission_" & strUserName, "page_useradmin", "0", PluginINI) = "1" _
                Or GetSettingWithFile("", "permission_" & strUserName, "page_admin", "0", PluginINI) = "1" Then

                ' All three permissions lead to the same adminmenu page. Separating vbox, user and
                ' general admin rights is left to whatever handles that page.
                stringBuilder.Append("<form method=""post"" action=""/hspw?page=adminmenu&headstyle=1"">")
                ' The admin label follows the same rule as the others: if an image named after it
                ' exists it is shown, otherwise it becomes the caption, and when it is empty the
                ' caption is "Admin".
                picName = GetSettingWithFile("", "Labels", "admin", "", PluginINI)

                'User, path to file
                stringBuilderUser.Append(pathImage)
                stringBuilderUser.Append(strUserName)
                stringBuilderUser.Append("_")
                stringBuilderUser.Append(picName)
                namePicLoc = stringBuilderUser.ToString
                stringBuilderUser = New System.Text.StringBuilder

                'No user, path to file
                stringBuilderUser.Append(pathImage)
                stringBuilderUser.Append(picName)
                adminFallback = stringBuilderUser.ToString
                stringBuilderUser = New System.Text.StringBuilder

                stringBuilder.Append("<td>")
                'Does file exist? First check USER, then admin
                If My.Computer.FileSystem.FileExists(namePicLoc) Then
                    stringBuilder.Append("<input type=""image"" alt=""Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    stringBuilder.Append(strUserName)
                    stringBuilder.Append("_")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""" name=""pagename"">")
                ElseIf My.Computer.FileSystem.FileExists(adminFallback) Then
                    stringBuilder.Append("<input type=""image"" alt=""Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""" name=""pagename"">")
                Else
                    If picName <> "" Then 'Use label defined in INI file
                        stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                        stringBuilder.Append(picName)
                        stringBuilder.Append(""">")
                    Else 'Use the default
                        stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Admin"">")
                    End If
                End If
                stringBuilder.Append("</td>")
                stringBuilder.Append(AddHidden("ref_page", "hspw"))
                ' No line break follows this form, unlike the earlier ones. That changes only the
                ' whitespace of the returned markup.
                stringBuilder.Append("</form>")
            End If
        Else 'hidelinks = 0
            ' When hidelinks is anything other than "1", no permission_ keys are read at all.
            ' Every user, including one without a permission section, gets all four buttons in
            ' this fixed order.
            stringBuilder.Append("<form method=""post"" action=""/hspw?headstyle=1"">")
            ' The image and label resolution below matches the filtered branch exactly. A change
            ' to one branch's lookup has to be repeated in the other to keep both menus
            ' consistent.
            picName = GetSettingWithFile("", "Labels", "answering", "", PluginINI)

            'User, path to file
            stringBuilderUser.Append(pathImage)
            stringBuilderUser.Append(strUserName)
            stringBuilderUser.Append("_")
            stringBuilderUser.Append(picName)
            namePicLoc = stringBuilderUser.ToString
            stringBuilderUser = New System.Text.StringBuilder

            'No user, path to file
            stringBuilderUser.Append(pathImage)
            stringBuilderUser.Append(picName)
            adminFallback = stringBuilderUser.ToString
            stringBuilderUser = New System.Text.StringBuilder

            stringBuilder.Append("<td>")
            'Does file exist? First check USER, then admin
            If My.Computer.FileSystem.FileExists(namePicLoc) Then
                stringBuilder.Append("<input type=""image"" alt=""Messages"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                stringBuilder.Append(strUserName)
                stringBuilder.Append("_")
                stringBuilder.Append(picName)
                stringBuilder.Append(""" name=""pagename"">")
            ElseIf My.Computer.FileSystem.FileExists(adminFallback) Then
                stringBuilder.Append("<input type=""image"" alt=""Messages"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                stringBuilder.Append(picName)
                stringBuilder.Append(""" name=""pagename"">")
            Else
                ' A label that is set but has no matching image still changes the caption, so the
                ' INI Labels section can rename buttons without any image files.
                If picName <> "" Then 'Use label defined in INI file
                    stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""">")
                Else 'Use the default
                    stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Messages"">")
                End If
            End If
            stringBuilder.Append("</td>")
            stringBuilder.Append(AddHidden("ref_page", "hspw"))
            stringBuilder.Append("</form>")
            stringBuilder.Append(vbCrLf)

            ' The caller ID form is emitted unconditionally here, with the same action and lookup
            ' as its permission-gated counterpart.
            stringBuilder.Append("<form method=""post"" action=""/hspw?page=callerid&headstyle=1"">")
            picName = GetSettingWithFile("", "Labels", "callerid", "", PluginINI)

            'User, path to file
            stringBuilderUser.Append(pathImage)
            stringBuilderUser.Append(strUserName)
            stringBuilderUser.Append("_")
            stringBuilderUser.Append(picName)
            namePicLoc = stringBuilderUser.ToString
            stringBuilderUser = New System.Text.StringBuilder

            'No user, path to file
            stringBuilderUser.Append(pathImage)
            stringBuilderUser.Append(picName)
            adminFallback = stringBuilderUser.ToString
            stringBuilderUser = New System.Text.StringBuilder

            stringBuilder.Append("<td>")
            'Does file exist? First check USER, then admin
            If My.Computer.FileSystem.FileExists(namePicLoc) Then
                ' The image src repeats the user prefix only in this case. The shared-image case
                ' below omits it, matching the path that FileExists found.
                stringBuilder.Append("<input type=""image"" alt=""Caller ID"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                stringBuilder.Append(strUserName)
                stringBuilder.Append("_")
                stringBuilder.Append(picName)
                stringBuilder.Append(""" name=""pagename"">")
            ElseIf My.Computer.FileSystem.FileExists(adminFallback) Then
                stringBuilder.Append("<input type=""image"" alt=""Caller ID"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                stringBuilder.Append(picName)
                stringBuilder.Append(""" name=""pagename"">")
            Else
                If picName <> "" Then 'Use label defined in INI file
                    stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""">")
                Else 'Use the default
                    stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Caller ID"">")
                End If
            End If
            stringBuilder.Append("</td>")
            stringBuilder.Append(AddHidden("ref_page", "hspw"))
            stringBuilder.Append("</form>")


            ' The phonebook form is emitted unconditionally, using the phonebook label.
            stringBuilder.Append("<form method=""post"" action=""/hspw?page=phonebook&headstyle=1"">")
            picName = GetSettingWithFile("", "Labels", "phonebook", "", PluginINI)

            'User, path to file
            stringBuilderUser.Append(pathImage)
            stringBuilderUser.Append(strUserName)
            stringBuilderUser.Append("_")
            stringBuilderUser.Append(picName)
            namePicLoc = stringBuilderUser.ToString
            stringBuilderUser = New System.Text.StringBuilder

            'No user, path to file
            stringBuilderUser.Append(pathImage)
            stringBuilderUser.Append(picName)
            adminFallback = stringBuilderUser.ToString
            stringBuilderUser = New System.Text.StringBuilder

            stringBuilder.Append("<td>")
            'Does file exist? First check USER, then admin
            If My.Computer.FileSystem.FileExists(namePicLoc) Then
                stringBuilder.Append("<input type=""image"" alt=""Address Book"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                stringBuilder.Append(strUserName)
                stringBuilder.Append("_")
                stringBuilder.Append(picName)
                stringBuilder.Append(""" name=""pagename"">")
            ElseIf My.Computer.FileSystem.FileExists(adminFallback) Then
                stringBuilder.Append("<input type=""image"" alt=""Address Book"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                stringBuilder.Append(picName)
                stringBuilder.Append(""" name=""pagename"">")
            Else
                If picName <> "" Then 'Use label defined in INI file
                    stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""">")
                Else 'Use the default
                    stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Phonebook"">")
                End If
            End If
            stringBuilder.Append("</td>")
            stringBuilder.Append(AddHidden("ref_page", "hspw"))
            stringBuilder.Append("</form>")


            ' The admin form is emitted unconditionally in this branch, so the admin menu link
            ' shows even for users without any admin permission.
            stringBuilder.Append("<form method=""post"" action=""/hspw?page=adminmenu&headstyle=1"">")
            ' The admin label is read fresh here, so a value left from the phonebook button never
            ' leaks into the admin button.
            picName = GetSettingWithFile("", "Labels", "admin", "", PluginINI)

            'User, path to file
            stringBuilderUser.Append(pathImage)
            stringBuilderUser.Append(strUserName)
            stringBuilderUser.Append("_")
            stringBuilderUser.Append(picName)
            namePicLoc = stringBuilderUser.ToString
            stringBuilderUser = New System.Text.StringBuilder

            'No user, path to file
            stringBuilderUser.Append(pathImage)
            stringBuilderUser.Append(picName)
            adminFallback = stringBuilderUser.ToString
            stringBuilderUser = New System.Text.StringBuilder

            stringBuilder.Append("<td>")
            'Does file exist? First check USER, then admin
            If My.Computer.FileSystem.FileExists(namePicLoc) Then
                stringBuilder.Append("<input type=""image"" alt=""Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                stringBuilder.Append(strUserName)
                stringBuilder.Append("_")
                stringBuilder.Append(picName)
                stringBuilder.Append(""" name=""pagename"">")
            ElseIf My.Computer.FileSystem.FileExists(adminFallback) Then
                stringBuilder.Append("<input type=""image"" alt=""Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                stringBuilder.Append(picName)
                stringBuilder.Append(""" name=""pagename"">")
            Else
                ' An empty admin label results in the fixed "Admin" caption, as in the filtered
                ' branch.
                If picName <> "" Then 'Use label defined in INI file
                    stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                    stringBuilder.Append(picName)
                    stringBuilder.Append(""">")
                Else 'Use the default
                    stringBuilder.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Admin"">")
                End If
            End If
            stringBuilder.Append("</td>")
            ' This hidden field is posted with the admin button just as with the others, so every
            ' menu target receives ref_page=hspw.
            stringBuilder.Append(AddHidden("ref_page", "hspw"))
            stringBuilder.Append("</form>")
        End If

        ' Both branches converge here. The row is closed even when the filtered branch emitted no
        ' forms, so the table is always well-formed, if empty.
        stringBuilder.Append("</tr>" & vbCrLf)

        stringBuilder.Append(vbCrLf)

        ' The table wraps the single row. Callers receive the complete table, not a fragment to be
        ' closed later.
        stringBuilder.Append("</table>")

        stringBuilder.Append("" & vbCrLf)
        ' Nothing is cached. Every call re-reads the INI settings and re-checks the image files,
        ' so changes to permissions, labels or images take effect on the next call.
        Return stringBuilder.ToString
    End Function
#End Region
#End Region

End Module
