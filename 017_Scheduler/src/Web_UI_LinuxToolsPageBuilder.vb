' Serves a system administration page for a Linux controller. GetPage renders one view picked by
' query flags: a password change form, a Linux tools login or command console, or a shutdown or
' restart confirmation dialog. postBackProc handles the form posts those views send back. A tools
' login is checked by an external script; on success the time is stored in last_authorized under a
' key made from the visitor's remote IP and user name, and both the console view and the command
' post accept that stamp for ten minutes. Restart takes two steps: the confirm post redirects to
' GetPage with restart=yes, and GetPage runs the restart script.
Imports System.Text
Imports Scheduler.Classes

Public Class Web_UI_LinuxToolsPageBuilder
    Inherits clsPageBuilder

    Public Const PAGE_NAME As String = "LinuxTools"

    Dim last_authorized As Hashtable = Hashtable.Synchronized(New Hashtable) ' the time of the last tools login of each visitor (address and web user)

    Sub New(pagename As String)
        MyBase.New(pagename)

    End Sub
    ''' <summary>
    ''' Kept on the page instance, not per visitor. Any post carrying a non-empty toolspassword or
    ''' toolsuser overwrites these, and toolsuser is the account name handed to check_passwd at
    ''' login.
    ''' </summary>
    Dim toolspassword As String = ""
    Dim toolsuser As String = "homeseer"

    ''' <summary>
    ''' Builds a single-quoted shell word. Each embedded quote becomes '\'', which closes the quote,
    ''' adds an escaped quote and reopens it, so it's goes out as 'it'\''s'. Nothing becomes an
    ''' empty quoted pair.
    ''' </summary>
    Private Shared Function QuoteArgument(value As String) As String
        If value Is Nothing Then value = ""
        Return "'" & value.Replace("'", "'\''") & "'"
    End Function

    ''' <summary>
    ''' Parses the posted form and runs every matching action in turn. The checks are separate If
    ''' blocks, not an ElseIf chain, so one post can trigger more than one action. Base processing
    ''' always runs last.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String
        Dim parts As Collections.Specialized.NameValueCollection

        parts = System.Web.HttpUtility.ParseQueryString(Data)
        ' In VB a missing field (Nothing) compares equal to "", so a post without these fields
        ' leaves the stored values unchanged.
        If parts("toolspassword") <> "" Then 'Save every time
            toolspassword = parts("toolspassword")
        End If
        If parts("toolsuser") <> "" Then
            toolsuser = parts("toolsuser")
        End If

        If parts("id") = "toolslogin" Then
            Dim pwd As String = parts("toolspassword")
            Dim cmd As New LinuxCommand
            ' Both user and password go through QuoteArgument, so spaces or quotes in them stay
            ' one argument each. An exit code of 0 is taken as an accepted password, and any other
            ' code is rejected.
            Dim ret As Integer = cmd.Execute("./check_passwd", QuoteArgument(toolsuser) & " " & QuoteArgument(pwd), True)
            If ret = 0 Then 'Good to go
                ' This is the only place the stamp is written, so the ten-minute window runs from
                ' login and is not extended by running commands.
                last_authorized(state.remoteip & " " & state.UserName) = Now
                ' Reloads the page with show_tools=yes; the fresh stamp now passes the check in
                ' GetPage and the console is shown.
                pageCommands.Add("newpage", "LinuxTools?show_tools=yes")
            Else
                pageCommands.Add("popmessage", "Password incorrect.")
            End If
        End If
        If parts("pass_submit") = "Submit" Then
            Dim cmd As LinuxCommand
            Dim ret As Integer
            Dim changepass As Boolean = True
            Dim msg As String = ""
            Dim new_pass As String
            Dim new_pass2 As String
            Dim ws_pass As String = ""
            Dim ws_pass2 As String = ""
            Dim ws_user As String = ""
            Dim check_web As Boolean

            new_pass = parts("newpass")
            new_pass2 = parts("new2pass")

            ' The web login fields are rendered only when GetPage found the default web user, so
            ' the presence of webpass is what tells this post whether to validate and save a web
            ' login too.
            If parts("webpass") IsNot Nothing Then
                ws_pass = parts("webpass")
                ws_pass2 = parts("webpass2")
                ws_user = parts("webuser")
                check_web = True
            Else
                check_web = False
            End If

            ' The system password rules are checked first, and a mismatch takes priority: "abc" vs
            ' "abd" reports a mismatch, while "abc" vs "abc" fails the eight-character minimum.
            If new_pass <> new_pass2 Then
                pageCommands.Add("popmessage", "System passwords do not match. Nothing changed")
                changepass = False
            ElseIf new_pass = "" Or new_pass.Length < 8 Then
                pageCommands.Add("popmessage", "System password is too short (8 characters minimum) or not entered. Nothing changed.")
                changepass = False
            End If

            If changepass Then
                If check_web Then
                    'First check web pass
                    If ws_pass <> ws_pass2 Then
                        pageCommands.Add("popmessage", "Web passwords do not match. Nothing changed.")
                        changepass = False
                    ElseIf parts("webpass") = "" Or parts("webuser") = "" Then
                        pageCommands.Add("popmessage", "You must enter both a user name and a password.")
                        changepass = False
                    End If
                End If
                ' Reached only when every check above has left changepass True, so any failed rule
                ' leaves both the system and the web passwords untouched.
                If changepass Then
                    cmd = New LinuxCommand
                    ' The account name is fixed here rather than taken from toolsuser. Success is
                    ' judged from the script's text, not its exit code: if stdout plus stderr
                    ' contains "password changed" in any case, a marker file is written.
                    ret = cmd.Execute("./change_password.sh", "homeseer " & QuoteArgument(parts("oldpass")) & " " & QuoteArgument(parts("newpass")), True)
                    msg = cmd.StandardOutput & " " & cmd.StandardError & " "
                    If msg.ToLower.Contains("password changed") Then
                        IO.File.WriteAllText("/home/homeseer/system_password_changed", "yes")
                    End If
                    'OK, it is all good to save.
                    If check_web Then
                        Dim ws As New Users
                        ws.username = ws_user
                        ws.password = ws_pass
                        ' Rights are reset to admin plus local. The entry is always stored under
                        ' the key "default" whatever name was typed, and Remove runs first so Add
                        ' does not meet an existing key. SaveUsers then persists the list.
                        ws.Rights = USER_ADMIN Or USER_LOCAL 'Reset rights
                        UserList.Remove("default")
                        UserList.Add("default", ws)
                        SaveUsers()
                        msg &= ",Web user information changed successfully"
                    End If
                    ' The popup shows the script's raw output, followed by the web-user note when
                    ' a web login was saved.
                    pageCommands.Add("popmessage", "Result: " & msg)
                End If
            End If
        End If
        If parts("ConfirmShutdownhs") = "Yes" Then
            ' The page div and the tailfile div are queued for update before ShutDown is called,
            ' so the notice is queued ahead of the shutdown.
            Me.divToUpdate.Add(PAGE_NAME, "<br><b>Shutting down HomeSeer, you will no longer have access to this page.</b><br>")
            Me.divToUpdate.Add("tailfile", "")
            gPISC_Ref.ShutDown()
        End If
        If parts("ConfirmShutdowncontroller") = "Yes" Then
            Me.divToUpdate.Add(PAGE_NAME, "<br><b>Shutting down HomeSeer and the controller, you will no longer have access to this page.</b><br>When the LEDs on the system stop flashing you can power off the unit.")
            Me.divToUpdate.Add("tailfile", "")
            gPISC_Ref.ShutDown()
            Dim cmd As New LinuxCommand
            ' Runs after the application shutdown call. It is called with False and its result is
            ' not read, unlike the calls that read output, which pass True.
            cmd.Execute("./shutdown_controller.sh", "", False)
        End If
        If parts("ConfirmRestart") = "Yes" Then
            ' No restart happens here; the redirect lands on GetPage with restart=yes, and that
            ' branch runs the script.
            pageCommands.Add("newpage", "LinuxTools?restart=yes")
        End If

        If parts("id") = "command" Then
            ' Uses the same key and the same ten-minute window as the console view. For a login at
            ' time t, commands are accepted until t+10 minutes; after that the visitor is sent
            ' back to the login view.
            If CDate(last_authorized(state.remoteip & " " & state.UserName)).AddMinutes(10) > Now Then
                Dim cmd2 As String = ""
                cmd2 = parts("commandtext")
                ' The whole command line is quoted as one argument for run_command.sh, so it
                ' reaches the script as a single word.
                cmd2 = QuoteArgument(cmd2)
                Dim cmd As New LinuxCommand
                Dim ret As Integer = cmd.Execute("./run_command.sh", cmd2, True)
                ' Only standard output is shown. It replaces the content of the empty "output" div
                ' that GetPage renders near the end of every page.
                divToUpdate.Add("output", cmd.StandardOutput)
            Else
                pageCommands.Add("newpage", "LinuxTools?show_tools=yes")
            End If

        End If

        Return MyBase.postBackProc(state, Data)
    End Function
    ''' <summary>
    ''' Wraps cmd in single quotes as it stands, without the escaping QuoteArgument does, and passes
    ''' it to run_command_raw.sh. It returns standard output only. In this file it is called only
    ''' with the literal "uname -a".
    ''' </summary>
    Public Function RunLinuxCommand(cmd As String) As String

        cmd = "'" & cmd & "'"
        Dim cmd2 As New LinuxCommand
        Dim ret As Integer = cmd2.Execute("./run_command_raw.sh", cmd, True)
        Return cmd2.StandardOutput
    End Function

    Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String

        Dim stb As New StringBuilder
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        Dim have_web_user As Boolean
        ' An empty query leaves parts as Nothing, which produces the "Missing query" page below.
        If queryString <> "" Then
            parts = System.Web.HttpUtility.ParseQueryString(queryString)
            ' Handled before reset so that nothing else is built. The script is started, the
            ' application shutdown is called, and the visitor gets a 90-second countdown page that
            ' then goes to deviceutility.
            If parts("restart") = "yes" Then
                Dim cmd As New LinuxCommand
                Dim ret As Integer = cmd.Execute("./restart.sh", "", False)
                gPISC_Ref.ShutDown()
                Return RedirectWithCountdown("deviceutility", 90, "Unit is now restarting. When countdown completes you will be redirected to the Device Management page.")

            End If
        End If

        ' Initialize return object
        Me.reset()
        ' reset clears what the builder held from earlier requests. The page is collected in stb
        ' and handed over once through AddBody and BuildPage.
        Me.UsesJqAll = False
        stb.Append(clsPageBuilder.DivStart(PAGE_NAME, ""))


        stb.Append(Me.AddTitleBar("System", state.UserName, False))

        If parts Is Nothing Then
            stb.Append("Missing query")
            stb.Append(DivEnd)
            Me.AddBody(stb.ToString)
            Return Me.BuildPage
        End If

        stb.Append(clsPageBuilder.DivStart("dyndialog", ""))
        stb.Append(clsPageBuilder.DivEnd)

        ' Field names oldpass, newpass and new2pass, and later webuser, webpass and webpass2, must
        ' match what postBackProc reads under pass_submit.
        If parts("change_password") = "yes" Then
            stb.Append("<br>")

            stb.Append("<font color='red'><b>You MUST change the System Password and Create a Web Interface Login to Prevent<br>")
            stb.Append("Unauthorized Access to your system. Follow All Steps Below:</b></font><br><br>")
            stb.Append("<b>System Password </b>(required for access to Linux tools)<br><br>")
            stb.Append("   1) Enter hsthsths3 in the Current Password field.<br>")
            stb.Append("   2) Enter and Confirm your New Password.<br><br>")
            ' The form stays open across both tables up to FormEnd, so the web login rows, when
            ' rendered, post together with the system password fields.
            stb.Append(clsPageBuilder.FormStart("passform", "passform", "post", ""))
            stb.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "", Nothing, -1, -1))
            stb.Append(Web_UI_Util.HTML_StartRow("", "", Nothing, "", Nothing))
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
            stb.Append("Current Password: ")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
            Dim pass_old As New clsJQuery.jqTextBox("oldpass", "password", "", PageName, 20, False)
            pass_old.editable = True
            stb.Append(pass_old.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartRow("", "", Nothing, "", Nothing))
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
            stb.Append("New Password: ")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
            Dim pass As New clsJQuery.jqTextBox("newpass", "password", "", PageName, 20, False)
            pass.editable = True
            stb.Append(pass.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartRow("", "", Nothing, "", Nothing))
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
            stb.Append("Confirm New Password: ")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
            Dim pass2 As New clsJQuery.jqTextBox("new2pass", "password", "", PageName, 20, False)
            pass2.editable = True
            stb.Append(pass2.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)
            'Check for default user
            Try
                Dim de_user As Users
                Dim ws_user As DictionaryEntry

                ' have_web_user becomes True only for an entry named "default" (in any case) that
                ' holds both the ADMIN and LOCAL bits; each bit is tested by masking.
                For Each ws_user In UserList
                    de_user = ws_user.Value
                    If de_user.username.ToLower = "default" And (de_user.Rights And USER_ADMIN) = USER_ADMIN And (de_user.Rights And USER_LOCAL) = USER_LOCAL Then
                        have_web_user = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                ' On error the scan is logged and have_web_user stays False, so the web login
                ' section is simply left out.
                WriteMon("Error", "Looking for users on web user change panel: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            stb.Append("<br><br>")
            If have_web_user Then
                stb.Append("<b>Web Interface Login </b>(required for access to all setup functions)<br><br>")

                stb.Append("   3) Change the Web Username from default to something else.<br>")
                stb.Append("   4) Enter and Confirm your New Password.<br>")
                stb.Append("   5) Click Submit below.<br><br>")
                stb.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "", Nothing, -1, -1))
                stb.Append(Web_UI_Util.HTML_StartRow("", "", Nothing, "", Nothing))
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                stb.Append("New Web Username: ")
                stb.Append("</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                ' Prefilled with "default" so the visitor sees the name that is meant to be
                ' replaced.
                Dim username As New clsJQuery.jqTextBox("webuser", "text", "default", PageName, 20, False)
                username.editable = True
                stb.Append(username.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartRow("", "", Nothing, "", Nothing))
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                stb.Append("New Password: ")
                stb.Append("</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                Dim wd_pass1 As New clsJQuery.jqTextBox("webpass", "password", "", PageName, 20, False)
                wd_pass1.editable = True
                stb.Append(wd_pass1.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartRow("", "", Nothing, "", Nothing))
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                stb.Append("Confirm New Password: ")
                stb.Append("</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                Dim wd_pass2 As New clsJQuery.jqTextBox("webpass2", "password", "", PageName, 20, False)
                wd_pass2.editable = True
                stb.Append(wd_pass2.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If
            stb.Append("</table>" & vbCrLf)
            stb.Append("<br><br>")
            stb.Append("<font color='red'><b>NOTE: Keep the new password safe! If it is lost, there is no way to retrieve it!</b></font></b><br><br>")
            ' Its id and caption produce pass_submit=Submit, which is the exact test postBackProc
            ' uses.
            Dim submit As New clsJQuery.jqButton("pass_submit", "Submit", PageName, True)
            stb.Append(submit.Build)
            stb.Append(clsPageBuilder.FormEnd())
            stb.Append("<br>")
        ElseIf parts("show_tools") = "yes" Then
            ' Same key and window as the command post, so the console and the command handler
            ' agree on who is still logged in.
            If CDate(last_authorized(state.remoteip & " " & state.UserName)).AddMinutes(10) > Now Then
                ' Runs the shell command on every render of the console view.
                stb.Append("Linux version: " & RunLinuxCommand("uname -a"))
                stb.Append("<br><br>")
                stb.Append("Execute a Linux command:<br>")

                stb.Append(clsPageBuilder.FormStart("form", "form", "Post", ""))
                Dim tb As New clsJQuery.jqTextBox("commandtext", "text", "", PAGE_NAME, 40, False)
                tb.editable = True
                stb.Append(tb.Build)
                ' This button posts id=command, which triggers the command branch in postBackProc.
                Dim bb As New clsJQuery.jqButton("command", "Execute Command", PAGE_NAME, True)
                stb.Append(bb.Build)

                stb.Append(clsPageBuilder.FormEnd)

                stb.Append("<b>Some useful commands:</b><br>")
                stb.Append("df -H (Display disk usage)<br>")
                stb.Append("top -b -n 1 (Display memory and process usage)<br>")
                stb.Append("ls -l (Display file directory)<br>")
                stb.Append("<br>")

                stb.Append("<br><br>")
            Else
                ' Login view. The toolsuser and toolspassword values are stored by postBackProc
                ' and then checked when the toolslogin button posts.
                stb.Append("Enter system user to access Linux tools (default is homeseer):<br>")
                Dim t1 As New clsJQuery.jqTextBox("toolsuser", "text", "homeseer", PageName, 20, False)
                stb.Append(t1.Build)
                stb.Append("<br>")
                stb.Append("Enter system password to access Linux tools:<br>")
                Dim t As New clsJQuery.jqTextBox("toolspassword", "password", "", PageName, 20, False)
                stb.Append(t.Build)
                Dim b As New clsJQuery.jqButton("toolslogin", "Login", PageName, False)
                stb.Append("<br>")
                stb.Append(b.Build)
                t.dialogCaption = "System Login"
                t.id = "toolspassword"

            End If
        ElseIf parts("show_shutdown_homeseer") = "yes" Then

            ' Each confirmation view puts a hidden field set to Yes inside a jQuery dialog that
            ' opens on document ready. Pressing Ok posts the form, and postBackProc acts on that
            ' field.
            stb.Append(clsJQuery.DivStart("dyndialog1", "", False, False, "", "", PageName))
            stb.Append(clsPageBuilder.FormStart("shutdownhsconfirm", "controlform", "post", ""))

            stb.Append(clsJQuery.AddDialog("dyndialog1", "", 0, True, Me.PageName, "", "Shutdown " & Global_Vars.sOEMProduct, "Ok", -1, -1, True, False, False))
            stb.Append("<input  name='ConfirmShutdownhs' value='Yes' type='hidden'>")
            stb.Append("Do you wish to shutdown " & Global_Vars.sOEMProduct & "? " & Global_Vars.sOEMProduct & " will be shut down and you will not be able to access it remotely!<br>You can still access the system with SSH.")
            stb.Append(clsPageBuilder.FormEnd())
            stb.Append("</div>")

            stb.Append("<script>")
            stb.Append("$(document).ready(function() {" & vbCrLf)
            stb.Append("$('#dyndialog1').dialog('open');")
            stb.Append("});" & vbCrLf)
            stb.Append("</script>")
        ElseIf parts("show_shutdown_system") = "yes" Then

            ' Same pattern, with ConfirmShutdowncontroller, which also runs the controller
            ' shutdown script.
            stb.Append(clsJQuery.DivStart("dyndialog1", "", False, False, "", "", PageName))
            stb.Append(clsPageBuilder.FormStart("shutdowncontrollerconfirm", "controlform", "post", ""))

            stb.Append(clsJQuery.AddDialog("dyndialog1", "", 0, True, Me.PageName, "", "Shutdown HomeSeer", "Ok", -1, -1, True, False, False))
            stb.Append("<input  name='ConfirmShutdowncontroller' value='Yes' type='hidden'>")
            stb.Append("Do you wish to shutdown the controller? " & Global_Vars.sOEMProduct & " will be shut down as well as the operating system and you will not be able to access it remotely!<br>Check the system LEDs and when they stop flashing or are off, you can safely remove power.")
            stb.Append(clsPageBuilder.FormEnd())
            stb.Append("</div>")

            stb.Append("<script>")
            stb.Append("$(document).ready(function() {" & vbCrLf)
            stb.Append("$('#dyndialog1').dialog('open');")
            stb.Append("});" & vbCrLf)
            stb.Append("</script>")
        ElseIf parts("show_restart_system") = "yes" Then

            ' Same pattern, with ConfirmRestart, which starts the two-step restart through
            ' restart=yes.
            stb.Append(clsJQuery.DivStart("dyndialog1", "", False, False, "", "", PageName))
            stb.Append(clsPageBuilder.FormStart("restartconfirm", "controlform", "post", ""))

            stb.Append(clsJQuery.AddDialog("dyndialog1", "", 0, True, Me.PageName, "", "Restart System", "Ok", -1, -1, True, False, False))
            stb.Append("<input  name='ConfirmRestart' value='Yes' type='hidden'>")
            stb.Append("Do you wish to restart the system? If yes, " & Global_Vars.sOEMProduct & " will be gracefully shut down and the system will restart.<br>It will be about 120 seconds before you can again gain access.")
            stb.Append(clsPageBuilder.FormEnd())
            stb.Append("</div>")

            stb.Append("<script>")
            stb.Append("$(document).ready(function() {" & vbCrLf)
            stb.Append("$('#dyndialog1').dialog('open');")
            stb.Append("});" & vbCrLf)
            stb.Append("</script>")
        Else
            stb.Append("<br>Nothing to do for LinuxTools! No query specified.<br>")
        End If
        ' Always rendered empty; postBackProc fills it with command output through
        ' divToUpdate("output").
        stb.Append(clsPageBuilder.DivStart("output", ""))
        stb.Append(clsPageBuilder.DivEnd)
        ' Closes the PAGE_NAME div opened at the top, which is the div the shutdown posts
        ' overwrite with their notice.
        stb.Append(DivEnd)
        Me.AddBody(stb.ToString)
        Return Me.BuildPage()

    End Function

End Class
