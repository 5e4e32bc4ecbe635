' Handles post-backs from the registration wizard and the events list page. RegisterPost branches
' on the posted action: it creates the default web user, submits owner details, or registers
' licences for the system or a plugin. Each outcome is reported by filling summary divs and adding
' a "data" page command that names the wizard step to show next. EventsPost enables, disables,
' copies, runs, creates and deletes events and event groups through EventManager, and answers with
' a redirect or refresh command. Every event action catches and discards its exceptions, so a
' failure usually produces no feedback.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports Scheduler.DeviceClass
Imports Scheduler.MyWebPage
Imports Scheduler.Classes
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports System.Web
Imports System.Collections.Specialized
Imports System.Linq
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.Scs.Communication.Messages
Imports System.Text.RegularExpressions

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' The "data" command value names the wizard step to show next. For example, step4 keeps the
    ''' browser on the user step after a failed user creation.
    ''' </summary>
    Private Sub RegisterPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")

        Select Case action
            Case "createwebuser"
                Dim tusername = parts("webuser")
                Dim tpass = parts("webpass")
                Dim tpassc = parts("webpassconfirm")

                ' The password confirmation is checked first. On a mismatch the wizard stays on
                ' step4 and the user list is untouched.
                If tpass <> tpassc Then
                    pageCommands.Add("popwarningmessage", "User passwords Do Not match!")
                    pageCommands.Add("data", "step4")
                    Return
                End If

                ' Both username and password must be non-empty; otherwise the step4 format warning
                ' is shown.
                If Not (StringIsNullOrEmpty(tusername)) And (Not StringIsNullOrEmpty(tpass)) Then
                    Dim u As New Users
                    u.username = tusername
                    u.password = tpass

                    'Set user privileges.
                    If CheckUserOnlyExists(PAGE_NAME) = True Then u.Rights = (PageBuilderAndMenu.clsPageBuilder.eDeviceEditorUserRights.eDER_Settings Or PageBuilderAndMenu.clsPageBuilder.eDeviceEditorUserRights.eDER_Control)
                    ' When the check returns False, the user gets control rights only, without the
                    ' settings right granted on the line above.
                    If CheckUserOnlyExists(PAGE_NAME) = False Then u.Rights = (PageBuilderAndMenu.clsPageBuilder.eDeviceEditorUserRights.eDER_Control)
                    'end of set user privileges.

                    Try
                        ' The placeholder Default and PAGE_NAME entries, and any entry with the
                        ' same name, are removed before adding. The new user therefore replaces
                        ' them rather than colliding on the key, and SaveUsers persists the
                        ' result.
                        UserList.Remove("Default")
                        UserList.Remove(PAGE_NAME)
                        UserList.Remove(u.username)
                        UserList.Add(u.username, u)
                        SaveUsers()

                        ' The same credentials are also kept as speakeruser/speakerpass and
                        ' written to the Settings section.
                        speakeruser = tusername
                        speakerpass = tpass
                        SettingsManager.setVar("Settings", "speakeruser", speakeruser, True, "")
                        SettingsManager.setVar("Settings", "speakerpass", speakerpass, True, "")

                        divToUpdate.Add("step5-summary-txt-4-1", "Default web user added/changed")
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Error adding web user: " & ex.Message)
                        pageCommands.Add("data", "step4")
                        Return
                    End Try
                Else
                    pageCommands.Add("popwarningmessage", "Username or Password formatted incorrectly")
                    pageCommands.Add("data", "step4")
                    Return
                End If
                ' Reached only after the user was saved, moving the wizard on to step5.
                pageCommands.Add("data", "step5")
                Return
            Case "registeruserinfo"
                Dim fname As String = parts("firstname")
                Dim lname As String = parts("lastname")
                Dim Email As String = parts("email")
                Dim notify As String = parts("notify")
                ' A checkbox posts "on" only when ticked, so any other value, including a missing
                ' one, is sent as "no".
                If notify = "on" Then
                    notify = "yes"
                Else
                    notify = "no"
                End If
                ' A missing or empty email keeps the wizard on step3 without calling the
                ' registration service.
                If Email <> "" Then
                    clsRegister.RegisterUserInfo("hs4", "", fname, lname, "", "", "", Email, "", "", "", "", "", notify, clsRegister.GetRegPassword("hs4"), clsRegister.GetLicenseID("hs4").ToString())
                    ' The reply code is read from UserInfoRegistrationStatusText. Code 100 means
                    ' success, 103 and 101 get specific messages, and any other code is shown
                    ' verbatim. The wizard moves to step4 whatever the code.
                    Select Case (clsRegister.UserInfoRegistrationStatusText.Trim)
                        Case "100"
                            divToUpdate.Add("step3-summary-txt", "Registration successful")
                        Case "103"
                            divToUpdate.Add("step3-summary-txt", "Could not register user information, already registered, send an email to support@helpdesk.example to change your information")
                        Case "101"
                            divToUpdate.Add("step3-summary-txt", "Could not register user information, missing license ID, please restart the application and re-enter your licnese information.")
                        Case Else
                            divToUpdate.Add("step3-summary-txt", "Could not register user information, error code: " & clsRegister.UserInfoRegistrationStatusText)
                    End Select
                    pageCommands.Add("data", "step4")
                Else
                    pageCommands.Add("popwarningmessage", "An email address is required!")
                    pageCommands.Add("data", "step3")
                End If
                Return
            Case "register"
                ' The branch is chosen by which fields were posted, in this order. A plugin name
                ' means plugin registration. Otherwise, an old licence id with password means a
                ' token transfer or licence check. Otherwise, a licence id and password without an
                ' upgrade-from id mean a fresh registration. Otherwise, an upgrade-from id with
                ' password means an upgrade registration. Anything else reports a format error on
                ' step4.
                Try
                    Dim sysLicenseid As String = parts("licenseid")
                    Dim sysPass As String = parts("password")
                    Dim upfromlicenseid As String = parts("upfromlicenseid")
                    Dim upfrompass As String = parts("upfrompassword")
                    Dim regoems As String = parts("hs3oldlicenseid")
                    Dim hs3pass As String = parts("hs3oldpassword")
                    Dim plugName As String = parts("plugname")
                    Dim plugId As String = parts("plugid")

                    ' A missing plugin id becomes an empty string, which makes the plugin name
                    ' serve as the id for the registration call.
                    If StringIsNullOrEmpty(plugId) Then
                        plugId = ""
                    End If

                    If Not StringIsNullOrEmpty(plugName) Then
                        If (Not StringIsNullOrEmpty(sysLicenseid)) And (Not StringIsNullOrEmpty(sysPass)) Then
                            Dim tpp = New clsPlugInfo
                            ' Looks for the installed plugin whose name matches case-insensitively
                            ' and stops after the first match. If none matches, no message or step
                            ' command is added.
                            For pi As Integer = 0 To gHSPI.TifList.Count - 1
                                tpp = gHSPI.TifList.GetByIndex(pi)
                                If tpp.PluginName.ToLower = plugName.ToLower Then
                                    Dim pid = plugId
                                    If (pid = "") Then
                                        pid = plugName
                                    End If

                                    ' pid (the plugin id, or its name when no id was posted)
                                    ' identifies the product, while plugId is passed separately
                                    ' and may be empty. Version and access level come from the
                                    ' matched plugin entry.
                                    Dim result = clsRegister.DoRegisterInternet(eHSJSON_Action.register_plugin, pid, sysLicenseid, sysPass, tpp.PlugVersion, "", "", "", "", plugId, CInt(tpp.AccessLevel))
                                    Dim rstatus = clsRegister.GetRegistrationStatus(tpp.PluginName, False, False, tpp.HSOwned, plugId)
                                    ' Success is judged by the registration status read
                                    ' afterwards, not only by the call result. A status other than
                                    ' licensed or trial keeps the wizard on step1, with a specific
                                    ' message when an upgrade source licence is needed.
                                    If rstatus <> REGISTRATION_MODES.REG_LICENSED And rstatus <> REGISTRATION_MODES.REG_TRIAL Then
                                        If result = clsRegister.ProcessRegResponse.fail_cynorel_lic_needed Or result = clsRegister.ProcessRegResponse.fail_hs4_lic_needed Then
                                            divToUpdate.Add("step1-summary-txt", "You are registering an upgrade license, please enter the license ID of the license you are trying to upgrade")
                                        Else
                                            divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                        End If
                                        pageCommands.Add("data", "step1")
                                        Exit For
                                    Else
                                        ' Even with a licensed or trial status, a generic failure
                                        ' from the call is reported on step1. Otherwise step2 is
                                        ' shown with the trial message cleared.
                                        If result = clsRegister.ProcessRegResponse.fail_generic Then
                                            divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                            pageCommands.Add("data", "step1")
                                            Exit For
                                        Else
                                            divToUpdate.Add("trial_message", "")
                                            pageCommands.Add("data", "step2")
                                        End If
                                    End If
                                    Exit For
                                End If
                            Next
                        Else
                            divToUpdate.Add("errormessage", "Unable to register, check license and password")
                        End If
                    ElseIf (Not StringIsNullOrEmpty(regoems)) And (Not StringIsNullOrEmpty(hs3pass)) Then 'reg transfer
                        ' With transfertokens posted, the old credentials are used to transfer
                        ' tokens, and success moves to step5. Without it they are only checked:
                        ' success moves to step4, while failure stays on step3, where the user may
                        ' retry or skip.
                        If Not StringIsNullOrEmpty(parts("transfertokens")) Then
                            If clsRegister.DoRegisterInternet(eHSJSON_Action.transfer_token, "hs4", sysLicenseid, sysPass, "", "", "", regoems, hs3pass, "", 0) = clsRegister.ProcessRegResponse.success Then
                                pageCommands.Add("data", "step5")
                                divToUpdate.Add("step5-summary-txt", "Token transfer successful")
                            Else
                                pageCommands.Add("data", "step4")
                                divToUpdate.Add("step4-summary-txt", "Error with the token transfer: " & clsRegister.LastErrorString)
                            End If
                        Else
                            If clsRegister.DoRegisterInternet(eHSJSON_Action.check_lic, "hs4", sysLicenseid, sysPass, "", "", "", regoems, hs3pass, "", 0) = clsRegister.ProcessRegResponse.success Then
                                pageCommands.Add("data", "step4")
                            Else
                                divToUpdate.Add("step3-summary-txt", clsRegister.LastErrorString & " (You may try again or skip)")
                                pageCommands.Add("data", "step3")
                            End If
                        End If
                    ElseIf (Not StringIsNullOrEmpty(sysLicenseid)) And (Not StringIsNullOrEmpty(sysPass)) And StringIsNullOrEmpty(upfromlicenseid) Then 'register a new install or and upgrade install
                        ' The licence id must pass IsNumeric before any network call. For example,
                        ' "12345" passes and "ABC-1" goes to the format error below.
                        If IsNumeric(sysLicenseid) Then
                            Dim result = clsRegister.DoRegisterInternet(eHSJSON_Action.register, "hs4", sysLicenseid, sysPass, "", "", "", "", "", "", 0)
                            ' An upgrade licence needs the licence it upgrades from. The wizard
                            ' goes to step2 to collect it, with a message naming which earlier
                            ' licence is wanted.
                            If result = clsRegister.ProcessRegResponse.fail_cynorel_lic_needed Or result = clsRegister.ProcessRegResponse.fail_hs4_lic_needed Then
                                pageCommands.Add("data", "step2")
                                If result = clsRegister.ProcessRegResponse.fail_cynorel_lic_needed Then
                                    divToUpdate.Add("step2-summary-txt", "Your license was an upgrade license from CYNOREL so we need the CYNOREL license you are upgrading from")
                                Else
                                    divToUpdate.Add("step2-summary-txt", "Your license was an upgrade license from HS4 so we need the HS4 license you are upgrading from")
                                End If
                            Else
                                Dim hs4status = clsRegister.GetRegistrationStatus("hs4", False, False, False, "")
                                ' Full success needs both a success response and a licensed
                                ' status. A trial status is accepted below even when the response
                                ' was not a success.
                                If result = clsRegister.ProcessRegResponse.success And hs4status = REGISTRATION_MODES.REG_LICENSED Then
                                    divToUpdate.Add("trial_message", "")
                                    ' The MyHSStartStop stop/start pair runs only when
                                    ' gMyHomeSeerEnabled is set, after a licensed registration.
                                    If gMyHomeSeerEnabled Then
                                        'Slight delay here otherwise MyHS will chuck a sad
                                        gPISC_Ref.MyHSStartStop(False)
                                        System.Threading.Thread.Sleep(1000)
                                        gPISC_Ref.MyHSStartStop(True)
                                    End If
                                    ' Over SSL the wizard goes to step3 and empties the system
                                    ' password div; over plain HTTP it goes to step4.
                                    If state._IsSSL Then
                                        'remove password div
                                        divToUpdate.Add("step3-summary-txt", "Registration Successful")
                                        pageCommands.Add("data", "step3")
                                        divToUpdate.Add("systempwdiv", "")
                                    Else
                                        divToUpdate.Add("step4-summary-txt", "Registration Successful")
                                        pageCommands.Add("data", "step4")
                                    End If
                                ElseIf hs4status = REGISTRATION_MODES.REG_TRIAL Then
                                    pageCommands.Add("data", "step4")
                                    divToUpdate.Add("step4-summary-txt", "Registration Successful as Trial")
                                Else
                                    pageCommands.Add("data", "step1")
                                    divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                End If
                            End If
                        Else
                            ' LastErrorString is set here as well, so later reads of it reflect
                            ' the format failure.
                            clsRegister.LastErrorString = "License ID is invalid"
                            divToUpdate.Add("step1-summary-txt", "License ID or Password are not in the correct format.")
                            pageCommands.Add("data", "step1")
                        End If
                    ElseIf (Not StringIsNullOrEmpty(upfromlicenseid)) And (Not StringIsNullOrEmpty(upfrompass)) Then
                        ' Both the new licence and the upgrade-from licence are sent. Only a
                        ' licensed status afterwards counts as success, and every failure stays on
                        ' step2.
                        If IsNumeric(sysLicenseid) Then
                            Dim result = clsRegister.DoRegisterInternet(eHSJSON_Action.register_upgrade, "hs4", sysLicenseid, sysPass, "", upfromlicenseid, upfrompass, "", "", "", 0)
                            If clsRegister.GetRegistrationStatus("hs4", False, False, False, "") <> REGISTRATION_MODES.REG_LICENSED Then
                                If result = clsRegister.ProcessRegResponse.fail_cynorel_lic_needed Or result = clsRegister.ProcessRegResponse.fail_hs4_lic_needed Then
                                    pageCommands.Add("data", "step2")
                                Else
                                    divToUpdate.Add("step2-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                    pageCommands.Add("data", "step2")
                                End If
                            Else
                                If gMyHomeSeerEnabled Then
                                    'Slight delay here otherwise MyHS will chuck a sad
                                    gPISC_Ref.MyHSStartStop(False)
                                    System.Threading.Thread.Sleep(1000)
                                    gPISC_Ref.MyHSStartStop(True)
                                End If
                                pageCommands.Add("data", "step4")
                                divToUpdate.Add("step4-summary-txt", "Registration Successful")
                            End If
                        Else
                            clsRegister.LastErrorString = "License ID is invalid"
                            divToUpdate.Add("step4-summary-txt", "License ID or Password are not in the correct format.")
                            pageCommands.Add("data", "step4")
                        End If
                    Else
                        divToUpdate.Add("step4-summary-txt", "License ID or Password are not in the correct format.")
                        pageCommands.Add("data", "step4")
                    End If

                Catch ex As Exception
                    ' Any exception in the register action is shown as a popup together with the
                    ' last registration error text.
                    pageCommands.Add("popwarningmessage", "Unknown registration error: " & ex.Message & " Error Message: " & clsRegister.LastErrorString)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Refs arrive as strings and go through Convert.ToInt32. A non-numeric ref throws into the
    ''' case's empty Catch, and a missing one converts to 0.
    ''' </summary>
    Private Sub EventsPost(ByRef state As StateObject, ByVal querystring As String)

        ' Stays 0 when the event is not found, so the redirect after deletion then goes to
        ' events.html?grpref=0.
        Dim deletedparentgroup As Integer

        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")

        Select Case action
            Case "show_group_conditions"
                Try
                    ' Both group views simply redirect to the /Events route.
                    pageCommands.Add("newpage", "/Events")
                Catch ex As Exception
                End Try
            Case "show_group_actions"
                Try
                    pageCommands.Add("newpage", "/Events")
                Catch ex As Exception
                End Try
            Case "copy_event"
                Try
                    ' The refresh is requested only if both the copy and the add complete without
                    ' an exception.
                    Dim s = EventManager.GetEvent(Convert.ToInt32(parts("ref")))
                    Dim temp As New EventClass
                    CopyEventClass(temp, s)
                    EventManager.AddEvent(temp)
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception
                End Try
            Case "enable_event"
                Try
                    Try
                        Dim s = EventManager.GetEvent(Convert.ToInt32(parts("ref")))
                        ' Clearing DISABLED enables the event. The event is then fetched again for
                        ' its group ref, and the browser returns to that group's list.
                        s.Misc_Clear(evMISC.DISABLED)
                        Dim tgroup As Integer = EventManager.GetEvent(Convert.ToInt32(parts("ref"))).EvGroup.Ref
                        pageCommands.Add("newpage", "events.html?grpref=" & tgroup.ToString)
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try
            Case "disable_event"
                Try
                    Dim s = EventManager.GetEvent(Convert.ToInt32(parts("ref")))
                    ' Mirrors enable_event, but sets the DISABLED flag.
                    s.Misc_Set(evMISC.DISABLED)
                    Dim tgroup As Integer = EventManager.GetEvent(Convert.ToInt32(parts("ref"))).EvGroup.Ref
                    pageCommands.Add("newpage", "events.html?grpref=" & tgroup.ToString)
                Catch ex As Exception
                End Try
            Case "delete_event"
                Try
                    ' The parent group is captured before RemoveEvent so the redirect can return
                    ' to it. The redirect below runs even when lookup or removal failed.
                    Dim eref As Integer = Convert.ToInt32(parts("eventref_delete"))
                    Dim ev As EventClass = EventManager.GetEvent(eref)
                    If ev IsNot Nothing Then
                        deletedparentgroup = ev.EvGroup.Ref
                    End If
                    EventManager.RemoveEvent(eref)
                Catch ex As Exception
                End Try
                pageCommands.Add("newpage", "events.html?grpref=" & deletedparentgroup.ToString)
            Case "edit_group"
                Try
                    Dim groupname As String = parts("newgroupname")
                    Dim groupId As Integer = Convert.ToInt32(parts("groupid"))
                    ' A blank name only warns; an unknown group id is ignored without any message.
                    If StringIsNullOrEmpty(groupname) Then
                        pageCommands.Add("popwarningmessage", "No group name was entered!")
                    Else
                        Dim s = EventManager.GetEvGroup(groupId)
                        If Not s Is Nothing Then
                            EventManager.RenameGroup(s.Ref, groupname)
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If
                Catch ex As Exception
                End Try
            Case "delete_group"
                Try
                    Dim groupId As Integer = Convert.ToInt32(parts("groupid_delete"))
                    ' Only positive ids are handled. Each event of the group, filtered by "All
                    ' Types", is removed one at a time. A refresh is requested only when at least
                    ' one event was found.
                    If groupId > 0 Then
                        Dim elist As List(Of EventClass) = EventManager.GetEvents(groupId, "All Types")
                        If Not elist Is Nothing Then
                            If elist.Count > 0 Then
                                Try
                                    For Each ev As EventClass In elist
                                        If Not ev Is Nothing Then EventManager.RemoveEvent(ev.evRef)
                                    Next
                                    pageCommands.Add("REFRESH", "TRUE")
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        Dim s = EventManager.GetEvGroup(groupId)

                    End If
                Catch ex As Exception
                End Try
            Case "new_group"
                Try
                    Dim groupname As String = parts("groupname")
                    If StringIsNullOrEmpty(groupname) Then
                        pageCommands.Add("popwarningmessage", "No group name was entered!")
                    Else
                        'add new group, add new event to that group
                        Dim neWGroup As EventGroup = EventManager.GetEvGroup(groupname)
                        ' Group names must be unique; an existing name only produces a warning.
                        If neWGroup IsNot Nothing Then
                            pageCommands.Add("popwarningmessage", "Group name already exists, please choose a different name.")
                        Else
                            neWGroup = New EventGroup
                            neWGroup.Group = groupname
                            EventManager.AddGroup(neWGroup)
                            If neWGroup IsNot Nothing Then
                                ' A new group starts with one event. It gets a fresh ref, a unique
                                ' name based on "New Event", and EDIT_ALL cleared. It is disabled
                                ' when gNewEventDisabled is set and has a configured manual
                                ' trigger appended.
                                Dim tevent As New EventClass
                                tevent.evRef = EventManager.GenEvRef
                                tevent.SetEvGroup = neWGroup.Ref
                                tevent.sType = ""
                                tevent.Name = EventManager.MakeNameUnique("New Event")
                                tevent.Misc_Clear(evMISC.EDIT_ALL)
                                If gNewEventDisabled Then tevent.Misc_Set(evMISC.DISABLED)
                                Dim trig As New EvTrig_MANUAL
                                trig.Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                                tevent.Triggers.Add(trig, -1)

                                EventManager.AddEvent(tevent)
                            End If
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If
                Catch ex As Exception
                End Try
            Case "new_event"
                Try
                    Dim groupid As Integer = Convert.ToInt32(parts("groupid"))
                    Dim neWGroup As EventGroup
                    ' Group id -1 means no group chosen. The event goes into a group named
                    ' "UnNamed", which is created on first use, and a lookup exception counts as
                    ' not found.
                    If groupid = -1 Then
                        Try
                            neWGroup = EventManager.GetEvGroup("UnNamed")
                        Catch ex As Exception
                            neWGroup = Nothing
                        End Try
                        If neWGroup Is Nothing Then
                            neWGroup = New EventGroup
                            neWGroup.Group = "UnNamed"
                            EventManager.AddGroup(neWGroup)
                        End If
                    Else
                        ' For any other id, an unknown group leaves neWGroup Nothing, so no event
                        ' is created.
                        neWGroup = EventManager.GetEvGroup(groupid)
                    End If
                    If neWGroup IsNot Nothing Then
                        Dim tevent As New EventClass
                        tevent.evRef = EventManager.GenEvRef
                        tevent.SetEvGroup = neWGroup.Ref
                        tevent.sType = ""
                        tevent.Name = parts("eventname")
                        ' A name already used by another event is rejected before anything is
                        ' added. An empty name is then replaced with a generated unique one.
                        If EventManager.GetEvent(tevent.Name) IsNot Nothing Then
                            pageCommands.Add("popwarningmessage", "Event name is in use, please choose a different name.")
                            Return
                        End If
                        If StringIsNullOrEmpty(tevent.Name) Then
                            tevent.Name = EventManager.MakeNameUnique("New Event")
                        End If
                        tevent.Misc_Clear(evMISC.EDIT_ALL)
                        If gNewEventDisabled Then tevent.Misc_Set(evMISC.DISABLED)
                        Dim trig As New EvTrig_MANUAL
                        trig.Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                        ' Unlike new_group, this manual trigger is also flagged EDIT_TRIGGER, and
                        ' the browser opens the new event's editor page.
                        trig.Misc_Set(evTrigMISC.EDIT_TRIGGER)
                        tevent.Triggers.Add(trig, -1)

                        EventManager.AddEvent(tevent)
                        pageCommands.Add("newpage", "events.html?ref=" + tevent.evRef.ToString + "&subpage=event.html")
                    End If
                Catch ex As Exception
                End Try
            Case "run_event"
                Try
                    Dim tevent As EventClass = EventManager.GetEvent(Convert.ToInt32(parts("ref")))
                    If tevent IsNot Nothing Then
                        ' The run is logged first. A manual trigger evaluation stamped with the
                        ' current time is then passed to TriggerEvalEnqueue, rather than running
                        ' the event directly.
                        WriteMon("Event", "Event " & EventName(tevent.evRef) & " triggered by the events page 'Run' button.", "", 0, "HomeSeer", 0, True)
                        Dim ee As New clsEventTriggerEval_MANUAL
                        ee.evRef = tevent.evRef
                        ee.TimeVal = Now
                        TriggerEvalEnqueue(ee, False)
                    End If
                Catch ex As Exception
                End Try
        End Select
    End Sub
End Class
