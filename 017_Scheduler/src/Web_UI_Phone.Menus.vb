' Built always: the phone pages call these menus (the file was under #If hs3App).
Imports System.Math
Imports HomeSeerAPI
Imports HSCF
Imports System.Text

Imports System.Runtime.Serialization.Formatters.Binary

Partial Module Web_UI_Phone

    ''' <summary>
    ''' Holds the user whose permission_&lt;name&gt; INI section, and whose
    ''' &lt;name&gt;_&lt;label&gt; images, the admin button bar and the pocket-PC menu use. It must
    ''' be set before either is called. phoneMenu reads gCurrentUserObj instead.
    ''' </summary>
    ' Public strUserName As String ' declared in Web_UI_Phone.vb

    ''' <summary>
    ''' All settings, labels and per-user permissions are read from this INI file through
    ''' GetSettingWithFile.
    ''' </summary>
    ' Const PluginINI As String = "HSPhone.ini" ' declared in Web_UI_Phone.vb

    Function phoneAdminMenu(ByVal page As String) As String
        ' Builds the admin link bar as one string of AddFuncLink links, one per admin area. The
        ' link for the current page gets True as its third argument, which marks it as selected.
        Dim stb As Classes.clsString
        Dim row As Short
        Dim intPageID As Short = 0

        stb = New Classes.clsString

        stb.Add(vbCrLf)

        row = 0

        ' Page titles arrive with a "Page - " prefix. Removing it lets the Select Case below match
        ' the bare title after trimming and lower-casing.
        page = Replace(page, "Page - ", "")

        ' Several titles share an ID so a sub-page selects its parent link. "mailbox", "mailbox
        ' admin" and "edit voice mailbox" give 1; "user admin" and "permissions" give 2; "options"
        ' and "settings" give 4; "caller id options" gives 8. Any other title leaves intPageID at
        ' 0, so no link is selected.
        Select Case page.Trim.ToLower
            Case "mailbox admin"
                intPageID = 1
            Case "user admin"
                intPageID = 2
            Case "mailbox"
                intPageID = 1
            Case "options"
                intPageID = 4
            Case "settings"
                intPageID = 4
            Case "edit voice mailbox"
                intPageID = 1
            Case "permissions"
                intPageID = 2
            Case "caller id options"
                intPageID = 8
        End Select

        stb.Add(vbCrLf)
        ' Each link tests intPageID for equality with its own ID. For example, "Page -
        ' Permissions" becomes "permissions", which is ID 2, so only the User Admin link is passed
        ' True.
        stb.Add(AddFuncLink("/hspw?page=mailbox", "Mailbox Admin", IIf(intPageID = 1, True, False)))

        stb.Add(vbCrLf)
        stb.Add(AddFuncLink("/hspw?page=adminusers", "User Admin", IIf(intPageID = 2, True, False)))

        stb.Add(vbCrLf)
        ' This link targets a gotocalleridoptions query key rather than page=, unlike the other
        ' three links here.
        stb.Add(AddFuncLink("/hspw?gotocalleridoptions=nothing", "CID Options", IIf(intPageID = 8, True, False)))

        stb.Add(vbCrLf)
        stb.Add(AddFuncLink("/hspw?page=admin", "Settings", IIf(intPageID = 4, True, False)))

        stb.Add(vbCrLf)

        Return stb.value


    End Function

    ''' <summary>
    ''' Builds the main link bar (Messages, Caller ID, Address Book, Admin) for the user held in
    ''' gCurrentUserObj. The links are appended back to back with no separator between them.
    ''' </summary>
    Function phoneMenu(ByVal page As String) As String
        Dim stb As Classes.clsString
        Dim i As Short
        Dim TopHeading As String = ""
        Dim intPageID As Short = 0

        stb = New Classes.clsString

        stb.Add(vbCrLf)

        ' Only the "Phone - " prefix is stripped here, so titles carrying the "Page - " prefix
        ' that phoneAdminMenu handles would not match any case below.
        page = Replace(page, "Phone - ", "")

        ' These IDs differ from the ones in phoneAdminMenu. 1 is Messages, 2 is Caller ID, 4
        ' covers the phone book and entry pages, and 8 groups the admin-side pages. "admin" maps
        ' to 0, the same as any unlisted title, so on that page no link is selected and the Admin
        ' link is still shown.
        Select Case page.Trim.ToLower
            Case "new entry"
                intPageID = 4
            Case "admin"
                intPageID = 0
            Case "user admin"
                intPageID = 8
            Case "messages"
                intPageID = 1
            Case "caller id"
                intPageID = 2
            Case "caller id options"
                intPageID = 8
            Case "mailbox"
                intPageID = 8
            Case "edit entry"
                intPageID = 4
            Case "mailbox admin"
                intPageID = 8
            Case "options"
                intPageID = 8
            Case "phone book"
                intPageID = 4
            Case "address book"
                intPageID = 4
            Case "edit voice mailbox"
                intPageID = 8
            Case "settings"
                intPageID = 8
            Case "permissions"
                intPageID = 8
        End Select

        'Adding the top links
        TopHeading = gCurrentUserObj.username
        ' The user name becomes part of the permission_<name> INI section that every permission
        ' lookup below reads.
        i = 0

        'Get the action from the configuration options...
        If (GetSettingWithFile("", "Settings", "hidelinks", "0", PluginINI) = "1") Then
            If (GetSettingWithFile("", "permission_" & TopHeading, "page_answer", "0", PluginINI) = "1") Then
                stb.Add(AddFuncLink("/hspw", "Messages", IIf(intPageID = 1, True, False)))
                i = 1
            End If

            If (GetSettingWithFile("", "permission_" & TopHeading, "page_callerid", "0", PluginINI) = "1") Then
                ' The Caller ID link tests bit 2 instead of testing for equality. Among the IDs
                ' assigned above (0, 1, 2, 4, 8), only 2 has that bit set; for example 8 And 2 =
                ' 0. The result is therefore the same as an equality test.
                stb.Add(AddFuncLink("/hspw?page=callerid", "Caller ID", IIf((intPageID And 2) = 2, True, False)))
                i = 1
            End If

            If (GetSettingWithFile("", "permission_" & TopHeading, "page_phonebook", "0", PluginINI) = "1") Then
                stb.Add(AddFuncLink("/hspw?page=phonebook", "Address Book", IIf(intPageID = 4, True, False)))
                i = 1
            End If

            ' Admin appears when the user holds any one of the three admin permissions. Or does
            ' not short-circuit, so all three INI lookups always run.
            If ((GetSettingWithFile("", "permission_" & TopHeading, "page_vboxadmin", "0", PluginINI) = "1") Or
                (GetSettingWithFile("", "permission_" & TopHeading, "page_useradmin", "0", PluginINI) = "1") Or
                (GetSettingWithFile("", "permission_" & TopHeading, "page_admin", "0", PluginINI) = "1")) Then
                ' The Admin link is left out while an ID 8 page is shown. Because of this guard,
                ' the IIf inside it can only pass False.
                If intPageID <> 8 Then
                    stb.Add(AddFuncLink("/hspw?page=adminmenu", "Admin", IIf(intPageID = 8, True, False)))
                End If
            End If

        Else
            ' Without hidelinks, the three user links are emitted no matter what permissions the
            ' user has.
            stb.Add(AddFuncLink("/hspw", "Messages", IIf(intPageID = 1, True, False)))
            stb.Add(AddFuncLink("/hspw?page=callerid", "Caller ID", IIf((intPageID And 2) = 2, True, False)))
            stb.Add(AddFuncLink("/hspw?page=phonebook", "Address Book", IIf(intPageID = 4, True, False)))

            If (intPageID <> 8) Then
                stb.Add(AddFuncLink("/hspw?page=adminmenu", "Admin", IIf(intPageID = 8, True, False)))
            End If


        End If

        Return stb.value
    End Function

    ''' <summary>
    ''' Builds the admin button bar for strUserName as a one-row HTML table of POST forms for
    ''' Mailbox Admin, User Admin and Settings. Each button uses the first option that applies: a
    ''' per-user image, a shared image, a text button with the configured label, or a text button
    ''' with a built-in caption.
    ''' </summary>
    Public Function phoneAdminMenuTP() As String
        Dim sb As New System.Text.StringBuilder
        Dim temp_sb As New System.Text.StringBuilder
        Dim strLabel As String = ""
        ' This is the disk folder checked for button images. The src attributes below use the URL
        ' /images/HomeSeer/ui/ui/Phone/, so both must refer to the same folder or a found image
        ' will not load.
        Dim strImagePath As String = gExePath & "\html\images\HomeSeer\ui\ui\Phone\"
        Dim fullimagename As String
        Dim imagename As String

        temp_sb = New System.Text.StringBuilder

        sb.Append(vbCrLf)

        sb.Append("<table>")
        sb.Append(HTML_StartRow("", "", Nothing, "", Nothing))

        'Get the action from the configuration options...
        If (GetSettingWithFile("", "Settings", "hidelinks", "0", PluginINI) = "1") Then
            If (GetSettingWithFile("", "permission_" & strUserName, "page_vboxadmin", "0", PluginINI) = "1") Then
                sb.Append("<form method=""post"" action=""/hspw?page=mailbox&headstyle=1"">")

                ' The label from the Labels section also serves as the image file name. For
                ' example, user "bob" with label "mbox.gif" checks ...\Phone\bob_mbox.gif first,
                ' then ...\Phone\mbox.gif.
                strLabel = GetSettingWithFile("", "Labels", "mailbox", "", PluginINI)
                temp_sb.Append(strImagePath)
                temp_sb.Append(strUserName)
                temp_sb.Append("_")
                temp_sb.Append(strLabel)
                fullimagename = temp_sb.ToString

                temp_sb = New System.Text.StringBuilder
                temp_sb.Append(strImagePath)
                temp_sb.Append(strLabel)
                imagename = temp_sb.ToString

                ' temp_sb is replaced after each path is built so the next path starts empty.
                ' Without the reset, the next button's path would be appended onto this one.
                temp_sb = New System.Text.StringBuilder
                sb.Append("<td>")
                If (My.Computer.FileSystem.FileExists(fullimagename)) Then
                    sb.Append("<input type=""image"" alt=""Mailbox Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    sb.Append(strUserName)
                    sb.Append("_")
                    sb.Append(strLabel)
                    sb.Append(""" name=""pagename"">")
                ElseIf (My.Computer.FileSystem.FileExists(imagename)) Then
                    sb.Append("<input type=""image"" alt=""Mailbox Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    sb.Append(strLabel)
                    sb.Append(""" name=""pagename"">")
                Else
                    ' When no image exists, a non-empty label becomes the button caption. An empty
                    ' label falls back to the built-in caption "Mailbox Admin".
                    If Not strLabel = "" Then
                        sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                        sb.Append(strLabel)
                        sb.Append(""">")
                    Else
                        sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Mailbox Admin"">")
                    End If
                End If
                sb.Append("</td>")
                ' Each form posts ref_page=hspw as a hidden field, alongside the headstyle=1 query
                ' in its action.
                sb.Append(AddHidden("ref_page", "hspw"))
                sb.Append("</form>")
                sb.Append(vbCrLf)

            End If

            ' Unlike the other two buttons, this one's visibility comes from
            ' GetPageSecurity("page_useradmin") returning 1, not from reading the permission_
            ' section directly.
            If (GetPageSecurity("page_useradmin") = 1) Then
                sb.Append("<form method=""post"" action=""/hspw?page=adminusers&headstyle=1"">")

                ' The "users" label key is used here, with the same image-then-label fallback as
                ' above and a default caption of "User Admin".
                strLabel = GetSettingWithFile("", "Labels", "users", "", PluginINI)
                temp_sb.Append(strImagePath)
                temp_sb.Append(strUserName)
                temp_sb.Append("_")
                temp_sb.Append(strLabel)
                fullimagename = temp_sb.ToString

                temp_sb = New System.Text.StringBuilder
                temp_sb.Append(strImagePath)
                temp_sb.Append(strLabel)
                imagename = temp_sb.ToString

                temp_sb = New System.Text.StringBuilder
                sb.Append("<td>")
                If (My.Computer.FileSystem.FileExists(fullimagename)) Then
                    sb.Append("<input type=""image"" alt=""Users Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    sb.Append(strUserName)
                    sb.Append("_")
                    sb.Append(strLabel)
                    sb.Append(""" name=""pagename"">")
                ElseIf (My.Computer.FileSystem.FileExists(imagename)) Then
                    sb.Append("<input type=""image"" alt=""Users Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    sb.Append(strLabel)
                    sb.Append(""" name=""pagename"">")
                Else
                    If Not strLabel = "" Then
                        sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                        sb.Append(strLabel)
                        sb.Append(""">")
                    Else
                        sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""User Admin"">")
                    End If
                End If
                sb.Append("</td>")
                sb.Append(AddHidden("ref_page", "hspw"))
                sb.Append("</form>")
                sb.Append(vbCrLf)

            End If

            ' The Settings button reads the "Settings" label key, and its default caption is
            ' "Settings".
            If (GetSettingWithFile("", "permission_" & strUserName, "page_admin", "0", PluginINI) = "1") Then
                sb.Append("<form method=""post"" action=""/hspw?page=admin&headstyle=1"">")

                strLabel = GetSettingWithFile("", "Labels", "Settings", "", PluginINI)
                temp_sb.Append(strImagePath)
                temp_sb.Append(strUserName)
                temp_sb.Append("_")
                temp_sb.Append(strLabel)
                fullimagename = temp_sb.ToString

                temp_sb = New System.Text.StringBuilder
                temp_sb.Append(strImagePath)
                temp_sb.Append(strLabel)
                imagename = temp_sb.ToString

                temp_sb = New System.Text.StringBuilder
                sb.Append("<td>")
                If (My.Computer.FileSystem.FileExists(fullimagename)) Then
                    sb.Append("<input type=""image"" alt=""Settings"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    sb.Append(strUserName)
                    sb.Append("_")
                    sb.Append(strLabel)
                    sb.Append(""" name=""pagename"">")
                ElseIf (My.Computer.FileSystem.FileExists(imagename)) Then
                    sb.Append("<input type=""image"" alt=""Settings"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                    sb.Append(strLabel)
                    sb.Append(""" name=""pagename"">")
                Else
                    If Not strLabel = "" Then
                        sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                        sb.Append(strLabel)
                        sb.Append(""">")
                    Else
                        sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Settings"">")
                    End If
                End If
                sb.Append("</td>")
                sb.Append(AddHidden("ref_page", "hspw"))
                ' No line break follows this form, unlike the first two. This only changes the
                ' layout of the HTML source.
                sb.Append("</form>")

            End If
        Else
            ' This branch emits the same three buttons with the same label and image lookups, but
            ' none of them is gated by a permission.
            sb.Append("<form method=""post"" action=""/hspw?page=mailbox&headstyle=1"">")

            strLabel = GetSettingWithFile("", "Labels", "mailbox", "", PluginINI)
            temp_sb.Append(strImagePath)
            temp_sb.Append(strUserName)
            temp_sb.Append("_")
            temp_sb.Append(strLabel)
            fullimagename = temp_sb.ToString

            temp_sb = New System.Text.StringBuilder
            temp_sb.Append(strImagePath)
            temp_sb.Append(strLabel)
            imagename = temp_sb.ToString

            temp_sb = New System.Text.StringBuilder
            sb.Append("<td>")
            If (My.Computer.FileSystem.FileExists(fullimagename)) Then
                sb.Append("<input type=""image"" alt=""Mailbox Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                sb.Append(strUserName)
                sb.Append("_")
                sb.Append(strLabel)
                sb.Append(""" name=""pagename"">")
            ElseIf (My.Computer.FileSystem.FileExists(imagename)) Then
                sb.Append("<input type=""image"" alt=""Mailbox Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                sb.Append(strLabel)
                sb.Append(""" name=""pagename"">")
            Else
                If Not strLabel = "" Then
                    sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                    sb.Append(strLabel)
                    sb.Append(""">")
                Else
                    sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Mailbox Admin"">")
                End If
            End If
            sb.Append("</td>")
            sb.Append(AddHidden("ref_page", "hspw"))
            sb.Append("</form>")

            ' temp_sb was replaced at the end of the previous block, so this path is built from an
            ' empty builder.
            sb.Append("<form method=""post"" action=""/hspw?page=adminusers&headstyle=1"">")

            strLabel = GetSettingWithFile("", "Labels", "users", "", PluginINI)
            temp_sb.Append(strImagePath)
            temp_sb.Append(strUserName)
            temp_sb.Append("_")
            temp_sb.Append(strLabel)
            fullimagename = temp_sb.ToString

            temp_sb = New System.Text.StringBuilder
            temp_sb.Append(strImagePath)
            temp_sb.Append(strLabel)
            imagename = temp_sb.ToString

            temp_sb = New System.Text.StringBuilder
            sb.Append("<td>")
            If (My.Computer.FileSystem.FileExists(fullimagename)) Then
                sb.Append("<input type=""image"" alt=""User Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                sb.Append(strUserName)
                sb.Append("_")
                sb.Append(strLabel)
                sb.Append(""" name=""pagename"">")
            ElseIf (My.Computer.FileSystem.FileExists(imagename)) Then
                sb.Append("<input type=""image"" alt=""User Admin"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                sb.Append(strLabel)
                sb.Append(""" name=""pagename"">")
            Else
                If Not strLabel = "" Then
                    sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                    sb.Append(strLabel)
                    sb.Append(""">")
                Else
                    sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""User Admin"">")
                End If
            End If
            sb.Append("</td>")
            sb.Append(AddHidden("ref_page", "hspw"))
            sb.Append("</form>")

            ' The last button is the same Settings form as in the permission branch, without the
            ' permission check.
            sb.Append("<form method=""post"" action=""/hspw?page=admin&headstyle=1"">")

            strLabel = GetSettingWithFile("", "Labels", "Settings", "", PluginINI)
            temp_sb.Append(strImagePath)
            temp_sb.Append(strUserName)
            temp_sb.Append("_")
            temp_sb.Append(strLabel)
            fullimagename = temp_sb.ToString

            temp_sb = New System.Text.StringBuilder
            temp_sb.Append(strImagePath)
            temp_sb.Append(strLabel)
            imagename = temp_sb.ToString

            temp_sb = New System.Text.StringBuilder
            sb.Append("<td>")
            If (My.Computer.FileSystem.FileExists(fullimagename)) Then
                sb.Append("<input type=""image"" alt=""Settings"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                sb.Append(strUserName)
                sb.Append("_")
                sb.Append(strLabel)
                sb.Append(""" name=""pagename"">")
            ElseIf (My.Computer.FileSystem.FileExists(imagename)) Then
                sb.Append("<input type=""image"" alt=""Settings"" class=""menuimage"" src=""/images/HomeSeer/ui/ui/Phone/")
                sb.Append(strLabel)
                sb.Append(""" name=""pagename"">")
            Else
                If Not strLabel = "" Then
                    sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""")
                    sb.Append(strLabel)
                    sb.Append(""">")
                Else
                    sb.Append("<input type=""submit"" class=""formbutton"" name=""pagename"" value=""Settings"">")
                End If
            End If
            sb.Append("</td>")
            sb.Append(AddHidden("ref_page", "hspw"))
            sb.Append("</form>")

        End If
        ' Closes the single row opened by HTML_StartRow, then closes the table.
        sb.Append("</tr>" & vbCrLf)
        sb.Append(vbCrLf)
        sb.Append("</table>")
        sb.Append(vbCrLf)
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Builds the pocket-PC menu as nested full-width tables with a fixed background colour,
    ''' holding image buttons for answer, caller ID and phone book. Unlike the other menus, it
    ''' ignores hidelinks and always checks the user's permission keys, so a user with none of them
    ''' gets an empty row.
    ''' </summary>
    Public Function phoneMenuPPC() As String
        Dim sb As New Classes.clsString

        sb.Add("<table cellspacing=""0"" width=""100%"">")
        sb.Add("<tr bgcolor=""#C2C5D4"">")
        sb.Add("<td>")
        sb.Add("<table cellpadding=""3"" cellspacing=""0"" width=""100%"">")
        sb.Add("<tr bgcolor=""#C2C5D4"">")

        ' Each button is its own POST form with a fixed ppc_*.gif image. A missing permission key
        ' defaults to "0", which hides the button.
        If (GetSettingWithFile("", "permission_" & strUserName, "page_answer", "0", PluginINI) = "1") Then
            sb.Add("<form method=""post"" action=""/hspw?page=answer&headstyle=1"">")
            sb.Add("<td>")
            sb.Add("<input type=""image"" name=""answer"" border=""0"" src=""/images/HomeSeer/ui/ui/Phone/ppc_answer.gif"">")
            sb.Add("</td>")
            ' The hidden ref_page field is written out literally here, while phoneAdminMenuTP uses
            ' AddHidden for it.
            sb.Add("<input type=""hidden""  name=""ref_page"" value=""hspw"">")
            sb.Add("</form>")
        End If

        If (GetSettingWithFile("", "permission_" & strUserName, "page_callerid", "0", PluginINI) = "1") Then
            sb.Add("<form method=""post"" action=""/hspw?page=callerid&headstyle=1"">")
            sb.Add("<td>")
            sb.Add("<input type=""image"" name=""callerid"" border=""0"" src=""/images/HomeSeer/ui/ui/Phone/ppc_callerid.gif"">")
            sb.Add("</td>")
            sb.Add("<input type=""hidden""  name=""ref_page"" value=""hspw"">")
            sb.Add("</form>")
        End If

        If (GetSettingWithFile("", "permission_" & strUserName, "page_phonebook", "0", PluginINI) = "1") Then
            ' The phone book button posts to page=ppcbook, a different page from the
            ' page=phonebook link that phoneMenu uses.
            sb.Add("<form method=""post"" action=""/hspw?page=ppcbook&headstyle=1"">")
            sb.Add("<td>")
            sb.Add("<input type=""image"" name=""pbook"" border=""0"" src=""/images/HomeSeer/ui/ui/Phone/ppc_phonebook.gif"">")
            sb.Add("</td>")
            sb.Add("<input type=""hidden""  name=""ref_page"" value=""hspw"">")
            sb.Add("</form>")
        End If

        sb.Add("</tr>" & vbCrLf)
        sb.Add("</table>")
        sb.Add("</td>")
        sb.Add("</tr>" & vbCrLf)
        sb.Add("</table>")

        ' The result is returned by assigning to the function name. Setting sb to Nothing
        ' afterwards does not change the string already assigned.
        phoneMenuPPC = sb.value
        sb = Nothing
    End Function

End Module
