' Handles the actions posted by two settings pages, one that manages user accounts and one for
' general settings, each reading an "action" value from a URL query string and dispatching on it.
' User actions look up an account by its position in UserList, change its password, rights bits or
' page-access bits, then save all users with SaveUsers. Setting actions write values through
' SettingsManager, manage the web hook list, import events and groups from JSON files, or repair
' device tables. Results go back to the page only through pageCommands entries such as REFRESH or
' popwarningmessage, and both handlers turn any exception into a warning instead of letting it
' escape.
Imports System.Web
Imports Scheduler.Classes
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.HttpUtility
Imports System.Collections.Specialized

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Parses the query string once into a name/value collection and switches on its action value;
    ''' an absent or unknown action matches no case, so nothing changes and no page command is
    ''' added.
    ''' </summary>
    Private Sub SetupUsers(ByRef state As StateObject, ByVal querystring As String)

        Dim parts As NameValueCollection = Nothing
        parts = ParseQueryString(querystring)
        Dim action As String = parts("action")
        Try

            Select Case action
                Case "cancel"
                    ' Cancel discards nothing server-side; it only asks the page to reload so the
                    ' form shows the stored values again.
                    pageCommands.Add("REFRESH", "TRUE")
                Case "save_settings"

                    'need to check all checkbox settings
                    For k As Integer = 0 To parts.Count - 1
                        ' Every posted key is visited, but only keys that SettingsManager
                        ' recognises as variables are written; unrecognised keys are ignored
                        ' without any message.
                        Dim name As String = parts.GetKey(k)
                        Dim val As String = UrlDecode(parts(name).Trim)
                        If SettingsManager.checkIsVar(name) = True Then
                            ' A checked HTML checkbox submits the value "on", so it is turned into
                            ' "True" before storing; unchecked boxes send no key at all and keep
                            ' their stored value.
                            If val = "on" Then val = "True"
                            SettingsManager.setVar("Settings", name, val, True, "")
                        End If

                    Next

                    ' The reload comes after the loop so the page redraws with every saved value.
                    pageCommands.Add("REFRESH", "TRUE")


                ' Accepted but does nothing, so such a click neither saves nor refreshes.
                Case "checkbox_click"

                ' Each of these actions, add_user included, first needs an index that resolves to
                ' an existing user; if the lookup returns Nothing the whole block is skipped, with
                ' no save and no refresh.
                Case "toggle_event_access", "toggle_counters_access", "toggle_log_access", "set_user_admin", "set_user_normal", "set_user_guest", "set_user_local", "delete_user", "add_user", "toggle_camera_access", "toggle_device_control", "toggle_pluginmanagement", "save_pw"

                    ' A missing index converts to 0 and so targets the first user; a non-numeric
                    ' index throws, and the outer Catch reports it as "Action failed".
                    Dim ListID As Integer = Convert.ToInt32(parts("index"))

                    ' The index is a position in UserList, not a user name; the same position is
                    ' passed to RemoveAt when deleting, so both calls must refer to the same
                    ' ordering.
                    Dim u As Users = DirectCast(UserList.GetByIndex(ListID), Users)

                    If u IsNot Nothing Then
                        Select Case action
                            Case "save_pw"
                                'this should be called with a new password in the form of a querystring containing the new password.
                                'the querystring needs at least an "action" parameter and a "password{0}" parameter where {0}
                                'is replaced with the hash table index of the user we want to update.

                                Dim passwordKey As String = "password" & ListID

                                ' The password field name carries the same index as the user, so
                                ' for index 3 the value is read from "password3"; an empty or
                                ' absent field leaves the old password in place, though the users
                                ' are still saved and the page refreshed.
                                Dim newpw As String = parts(passwordKey)
                                If newpw <> "" Then
                                    If Not u Is Nothing Then
                                        u.Password = newpw
                                    End If
                                End If
                            ' The new account's name and password come from the plain "username"
                            ' and "password" fields, not from the indexed user found above.
                            Case "add_user"

                                Dim u_name = parts("username")
                                ' A missing name or password adds a warning and leaves the inner
                                ' Select; the save and refresh after it still run, with nothing
                                ' changed.
                                If StringIsNullOrEmpty(u_name) Or StringIsNullOrEmpty(parts("password")) Then
                                    pageCommands.Add("popwarningmessage", "Missing user or password!")
                                    Exit Select
                                End If

                                'check if user exists
                                'user already exists! Username must be unique.
                                For Each ut As DictionaryEntry In UserList
                                    ' The name check ignores case, so "Admin" and "admin" count as
                                    ' the same user.
                                    If DirectCast(ut.Value, Users).Username.ToLower = u_name.ToLower Then
                                        pageCommands.Add("popwarningmessage", "User already exists!")
                                        ' Exit Sub returns straight away, so this path skips
                                        ' SaveUsers and the refresh; only the warning reaches the
                                        ' page.
                                        Exit Sub
                                    End If
                                Next

                                ' New users start as guests with no extra page-access bits set
                                ' here, and can be promoted afterwards with the set_user actions.
                                Dim tmp_user As New Users
                                tmp_user.Username = u_name
                                tmp_user.Password = parts("password")
                                tmp_user.rights = Classes2.TAccessLevel.User_Guest

                                ' The user name is the list key, so the uniqueness check above
                                ' also keeps this Add from meeting a duplicate key.
                                UserList.Add(tmp_user.UserName, tmp_user)

                            Case "delete_user"
                                'must be at least 1 admin and 1 local user
                                If (u.Rights And TAccessLevel.User_Admin) Then
                                    ' Deleting is refused only when the user holds the admin bit
                                    ' and CheckLastUserRights reports true for that level; the
                                    ' local check below works the same way, so a user who is both
                                    ' must pass both checks.
                                    If CheckLastUserRights(TAccessLevel.User_Admin) Then
                                        pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                        Exit Sub
                                    End If
                                End If

                                If u.Rights And Classes2.TAccessLevel.User_Local Then
                                    If CheckLastUserRights(TAccessLevel.User_Local) Then
                                        pageCommands.Add("popwarningmessage", "Cannot delete the last LOCAL user!")
                                        Exit Sub
                                    End If
                                End If

                                ' Removal is by the same position used for the lookup, not by key.
                                UserList.RemoveAt(ListID)

                            ' The page_access toggles below all follow one pattern: admins are
                            ' refused with a warning, and for anyone else a single bit is flipped;
                            ' if EVENT_ACCESS is set, And Not clears it, otherwise Or sets it, so
                            ' two clicks restore the original state.
                            Case "toggle_event_access"
                                'cant change admin users permissions
                                If u.Rights And Classes2.TAccessLevel.User_Admin Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select

                                End If

                                ' The refused case only leaves the inner Select, so the users are
                                ' still saved and the page refreshed with no change made.
                                If (u.page_access And TPagePrivilege.EVENT_ACCESS) <> 0 Then
                                    u.page_access = u.page_access And Not TPagePrivilege.EVENT_ACCESS
                                Else
                                    u.page_access = u.page_access Or TPagePrivilege.EVENT_ACCESS
                                End If

                            ' Same flip as event access, on the COUNTER_ACCESS bit.
                            Case "toggle_counters_access"
                                'cant change admin users permissions
                                If u.Rights And Classes2.TAccessLevel.User_Admin Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If

                                If (u.page_access And TPagePrivilege.COUNTER_ACCESS) <> 0 Then
                                    u.page_access = u.page_access And Not TPagePrivilege.COUNTER_ACCESS
                                Else
                                    u.page_access = u.page_access Or TPagePrivilege.COUNTER_ACCESS
                                End If

                            ' Same flip, on the LOG_ACCESS bit.
                            Case "toggle_log_access"
                                'cant change admin users permissions
                                If u.Rights And Classes2.TAccessLevel.User_Admin Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If

                                If (u.page_access And TPagePrivilege.LOG_ACCESS) <> 0 Then
                                    u.page_access = u.page_access And Not TPagePrivilege.LOG_ACCESS
                                Else
                                    u.page_access = u.page_access Or TPagePrivilege.LOG_ACCESS
                                End If

                            ' Same flip, on the CAMERA_ACCESS bit.
                            Case "toggle_camera_access"
                                'cant change admin users permissions
                                If u.Rights And Classes2.TAccessLevel.User_Admin Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If

                                If (u.page_access And TPagePrivilege.CAMERA_ACCESS) <> 0 Then
                                    u.page_access = u.page_access And Not TPagePrivilege.CAMERA_ACCESS
                                Else
                                    u.page_access = u.page_access Or TPagePrivilege.CAMERA_ACCESS
                                End If

                            ' Same flip, on the DEVICE_EXECUTE bit.
                            Case "toggle_device_control"
                                'cant change admin users permissions
                                If u.Rights And Classes2.TAccessLevel.User_Admin Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If

                                If (u.page_access And TPagePrivilege.DEVICE_EXECUTE) <> 0 Then
                                    u.page_access = u.page_access And Not TPagePrivilege.DEVICE_EXECUTE
                                Else
                                    u.page_access = u.page_access Or TPagePrivilege.DEVICE_EXECUTE
                                End If

                            ' Same flip, on the PLUGIN_ACCESS bit.
                            Case "toggle_pluginmanagement"
                                'cant change admin users permissions
                                If u.Rights And Classes2.TAccessLevel.User_Admin Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If

                                If (u.page_access And TPagePrivilege.PLUGIN_ACCESS) <> 0 Then
                                    u.page_access = u.page_access And Not TPagePrivilege.PLUGIN_ACCESS
                                Else
                                    u.page_access = u.page_access Or TPagePrivilege.PLUGIN_ACCESS
                                End If

                            ' Admin, normal and guest act as one exclusive level: setting one bit
                            ' clears the other two, while the local bit is left untouched.
                            Case "set_user_admin"
                                If u.rights And TAccessLevel.User_Admin Then
                                    'already admin access level do nothing
                                Else
                                    ' The admin bit is added before the other two are cleared, so
                                    ' the user always holds one level.
                                    u.rights = u.rights Or TAccessLevel.User_Admin
                                    u.rights = u.rights And Not TAccessLevel.User_Normal
                                    u.rights = u.rights And Not TAccessLevel.User_Guest
                                End If

                            ' Demoting an admin is refused when CheckLastUserRights reports the
                            ' admin level is down to its last holder; a guest is promoted without
                            ' that check.
                            Case "set_user_normal"
                                If u.rights And TAccessLevel.User_Normal Then
                                    'already has access level

                                Else
                                    'either an admin or a guest, must make sure we have at least one admin left
                                    If u.rights And TAccessLevel.User_Admin And CheckLastUserRights(TAccessLevel.User_Admin) Then
                                        'cant change rights of admin user that is last of their kind
                                        pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                        ' The refusal only leaves the inner Select, so the
                                        ' unchanged users are still saved and the page refreshed.
                                        Exit Select
                                    End If

                                    ' Normal is set and admin and guest cleared, so a demoted
                                    ' admin keeps any local bit it held.
                                    u.rights = u.rights Or TAccessLevel.User_Normal
                                    u.rights = u.rights And Not TAccessLevel.User_Admin
                                    u.rights = u.rights And Not TAccessLevel.User_Guest
                                End If

                            ' Same rules as set_user_normal, ending with only the guest level set.
                            Case "set_user_guest"
                                If u.rights And TAccessLevel.User_Guest Then
                                    'already has access right
                                Else
                                    'either admin or normal, must make sure guest access would not remove last admin
                                    If u.rights And TAccessLevel.User_Admin And CheckLastUserRights(TAccessLevel.User_Admin) Then
                                        'cant change rights of admin user that is last of their kind
                                        pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                        Exit Select
                                    End If

                                    ' The guest bit is added before admin and normal are cleared,
                                    ' matching the order used for the other levels.
                                    u.rights = u.rights Or TAccessLevel.User_Guest
                                    u.rights = u.rights And Not TAccessLevel.User_Admin
                                    u.rights = u.rights And Not TAccessLevel.User_Normal
                                End If

                            ' The local bit may be given to one admin only: every user's local bit
                            ' is cleared before it is set on this user, so afterwards this user
                            ' alone holds it.
                            Case "set_user_local"
                                If u.rights And TAccessLevel.User_local Then
                                    'already has access right
                                Else
                                    ' A user who is not an admin is refused with a warning and the
                                    ' rights are left unchanged.
                                    If u.rights And TAccessLevel.User_Admin Then
                                        'only admin users may be local
                                        For Each ut As DictionaryEntry In UserList
                                            ' Clearing the bit on all users, this one included,
                                            ' before setting it keeps the local flag on a single
                                            ' user.
                                            CType(ut.Value, Users).rights = CType(ut.Value, Users).rights And Not TAccessLevel.User_Local
                                        Next
                                        u.rights = u.rights Or TAccessLevel.User_Local
                                    Else
                                        pageCommands.Add("popwarningmessage", "Only Admin users may be set to local!")
                                    End If

                                End If
                        End Select

                        ' Every branch that falls through to here saves the whole user list, even
                        ' when the action changed nothing.
                        SaveUsers()
                        pageCommands.Add("REFRESH", "TRUE")

                    End If
            End Select
        Catch ex As Exception
            ' Any exception raised in the handler becomes a warning showing the exception message,
            ' and no refresh is sent.
            pageCommands.Add("popwarningmessage", "Action failed: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Parses the query string the same way as SetupUsers and handles general settings actions; an
    ''' unknown action does nothing.
    ''' </summary>
    Private Sub SetupJustSettings(ByRef state As StateObject, ByVal querystring As String)

        Dim parts As NameValueCollection = Nothing
        parts = ParseQueryString(querystring)
        Dim action As String = parts("action")
        Try
            Select Case action
                Case "delete_webhook"
                    Try
                        ' A missing index, or any failure in the removal, is silently ignored: the
                        ' inner Catch is empty, so no warning and no refresh reach the page.
                        If StringIsNullOrEmpty(parts("index")) Then
                            'missing index
                        Else

                            Dim ListID As Integer = Convert.ToInt32(parts("index"))
                            ' The index selects a hook by position and that hook object is then
                            ' removed; the list is saved right after so the stored hooks match the
                            ' list in memory.
                            WebHookList.Remove(WebHookList(ListID))
                            WebHookSave()
                            pageCommands.Add("REFRESH", "TRUE")
                        End If

                    Catch ex As Exception

                    End Try

                Case "import_events"

                    'import existing HS events
                    Try

                        ' Both JSON files are read from the html folder under gExePath, and each
                        ' missing file stops the import with its own warning before anything is
                        ' changed.
                        Dim group_file As String = FixPath(gExePath & "\html\event_groups.json")
                        If Not File.Exists(group_file) Then

                            pageCommands.Add("popwarningmessage", "Missing event_groups.json file!")
                            Exit Sub
                        End If
                        Dim groupjson As String = File.ReadAllText(group_file)

                        Dim eventfile As String = FixPath(gExePath & "\html\events.json")
                        If Not File.Exists(eventfile) Then
                            pageCommands.Add("popwarningmessage", "Missing events.json file!")
                            Exit Sub
                        End If
                        Dim eventsjson As String = File.ReadAllText(eventfile)

                        ' A file that exists but is empty stops the import the same way.
                        If groupjson = "" Or eventsjson = "" Then
                            pageCommands.Add("popwarningmessage", "JSON files are empty!")
                            Exit Sub
                        End If

                        'import groups first so we can assign all events to them
                        Dim Groups = HSDB.ImportEventGroupsFromCYNOREL(groupjson)
                        ' Groups are parsed first; a Nothing result from either parser ends the
                        ' import before the current events are touched.
                        If Groups Is Nothing Then
                            pageCommands.Add("popwarningmessage", "Failed to load groups!")
                            Exit Sub
                        End If

                        'This will fill the EventList array with all events imported
                        Dim events = HSDB.ImportEventsFromHS3File(eventsjson)
                        ' Events are parsed before any removal, so a bad events file leaves the
                        ' current events in place.
                        If events Is Nothing Then
                            pageCommands.Add("popwarningmessage", "Failed to load events!")
                            Exit Sub
                        End If

                        ' The existing events and groups are replaced only once both files
                        ' have been read.
                        EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
                        ' Groups are stored before the events are added, so the groups exist by
                        ' the time each imported event is added.
                        EventManager.DBSetGroups(Groups.ToArray)

                        For Each item In events
                            EventManager.AddEvent(item)
                        Next

                        ' This message is sent after the last event is added and no refresh is
                        ' requested; an exception anywhere in the import is reported through the
                        ' inner Catch instead.
                        pageCommands.Add("popwarningmessage", "Events have been imported.")

                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Event import failed: " & ex.Message)
                    End Try

                Case "fix_parent_child"

                    'call any functions here to correct problems in devices tables

                    Labs.FixParentChild()

                    ' The message goes out after FixParentChild returns without an exception and
                    ' tells the user to restart and read the startup log.
                    pageCommands.Add("popmessage", "Devices have been repaired, restart system and check startup log for warnings")

                    'settings menu, standard settings
                Case "save_settings"

                    'need to check all checkbox settings
                    For k As Integer = 0 To parts.Count - 1
                        ' Every posted key is visited; a few names get special handling first, and
                        ' the rest go to the generic SettingsManager path below.
                        Dim name As String = parts.GetKey(k)
                        Dim val As String = UrlDecode(parts(name).Trim)

                        Select Case name
                            Case "select_tts_voice"
                                ' The placeholder text "select voice" is treated as no choice, so
                                ' the stored voice only changes when a real name is picked.
                                If val.Trim <> "" And val.Trim.ToLower <> "select voice" Then
                                    SettingsManager.setVar("Settings", "gHSTouchTTSVoice", val, True, "")
                                    'clear last speech file to force a voice change
                                    If HST_Server.last_speech_file <> "" Then
                                        Try
                                            ' The old speech file is deleted so the next speech is
                                            ' made again with the new voice; a failed delete is
                                            ' ignored.
                                            File.Delete(HST_Server.last_speech_file)
                                        Catch

                                        End Try

                                    End If

                                End If
                            ' Each non-empty webhook value adds a new hook of type
                            ' DeviceStatusValue and saves the list at once, so the same URL posted
                            ' twice gives two hooks.
                            Case "webhook"
                                If val.Trim <> "" Then
                                    Dim new_hook = New WebHook With {.HookType = WebHookType.DeviceStatusValue, .url = val}
                                    WebHookList.Add(new_hook)
                                    WebHookSave()
                                End If
                                ' Continue For skips the generic path for webhook;
                                ' select_tts_voice has no such step, so its key also goes through
                                ' the checkIsVar test below.
                                Continue For
                        End Select

                        'to save control ram, many settings are now plain variables
                        If SettingsManager.checkIsVar(name) = True Then
                            ' Checkbox "on" becomes "True", the same as in SetupUsers.
                            If val.ToLower = "on" Then val = "True"
                            Dim oldvalue = SettingsManager.getVar(name)
                            Dim changed As Boolean = False
                            ' The compare is a plain string compare with the stored value, so a
                            ' checkbox that posts "on" over a stored "True" counts as unchanged
                            ' and is not written again.
                            If oldvalue <> val Then changed = True

                            ' Only changed settings are written, so side effects such as
                            ' restarting a service run only when a value actually changes.
                            If changed = True Then
                                Select Case name
                                    ' These HSTouch settings go to the hspi_HSTouch.ini file
                                    ' instead of the default store.
                                    Case "speakeruser", "speakerpass", "weatherapikey", "screenpasscode", "gHSTouchEnabled"
                                        SettingsManager.setVar("Settings", name, val, True, "hspi_HSTouch.ini")
                                    ' IP blocking settings are stored under the IPBlock section,
                                    ' not Settings.
                                    Case "IPBlock_Enabled", "IPBlock_BlockTimeMinutes", "IPBlock_Failures", "IPBlock_Fail_IntervalSeconds"
                                        SettingsManager.setVar("IPBlock", name, val, True, "")
                                    ' Every other setting goes to the Settings section, and a few
                                    ' names then trigger extra work.
                                    Case Else
                                        SettingsManager.setVar("Settings", name, val, True, "")

                                        Select Case name
                                            Case "gMyHomeSeerEnabled", "gWebPageTitle"
                                                'same startup as myhomeseer startup without restart
                                                If gMyHomeSeerEnabled = True Then
                                                    ' Starts or stops the service using the
                                                    ' gMyHomeSeerEnabled global as it stands after the
                                                    ' write above, so a title change also restarts it
                                                    ' when it is enabled.
                                                    gPISC_Ref.MyHSStartStop(True)
                                                Else
                                                    gPISC_Ref.MyHSStartStop(False)
                                                End If
                                            ' When this is true the service is forced off and
                                            ' gMyHomeSeerEnabled is stored as False; when false
                                            ' the service is forced on and stored as True, so
                                            ' saving this setting overrides that flag.
                                            Case "gDisableFindService"
                                                'disable the find service reply function
                                                If val.ToLower = "true" Then
                                                    gMyHomeSeerEnabled = False
                                                    SettingsManager.setVar("Settings", "gMyHomeSeerEnabled", "False", True, "")
                                                    gPISC_Ref.MyHSStartStop(False)
                                                Else
                                                    gMyHomeSeerEnabled = True
                                                    SettingsManager.setVar("Settings", "gMyHomeSeerEnabled", "True", True, "")
                                                    gPISC_Ref.MyHSStartStop(True)
                                                End If
                                            ' The value is inverted: disabling updates calls
                                            ' SetWindowsUpdates(False), and clearing the box calls
                                            ' it with True.
                                            Case "gDisableWindowsUpdates"
                                                If val.ToLower = "true" Then
                                                    SetWindowsUpdates(False)
                                                Else
                                                    SetWindowsUpdates(True)
                                                End If
                                        End Select


                                End Select

                                Select Case name
                                    ' This check runs after the write whatever section the setting
                                    ' went to, and only warns that a restart is needed.
                                    Case "gWebSvrSSLEnabled"

                                        'need to restart system for ssl web server change to work
                                        pageCommands.Add("popmessage", "This setting requires a restart Of the system before it will take affect.")
                                End Select
                            End If
                        Else
                            ' Keys that are not settings variables are only written to the
                            ' console; they never stop the loop.
                            Console.WriteLine("Cannot find setting " & name)
                        End If

                    Next

                    ' The POP client is set up again after the loop so it picks up the mail
                    ' settings that were just saved.
                    If parts("form") = "emailform" Then


                        gPOPMail.InitPOPClient()

                    End If

                    pageCommands.Add("REFRESH", "True")

                ' Cancel saves nothing and only reloads the page.
                Case "cancel"
                    pageCommands.Add("REFRESH", "True")

            End Select
        Catch ex As Exception
            ' Any exception that the inner handlers do not catch ends the action and comes back as
            ' a warning, with no refresh.
            pageCommands.Add("popwarningmessage", "Action failed: " & ex.Message)
        End Try

    End Sub
End Class
