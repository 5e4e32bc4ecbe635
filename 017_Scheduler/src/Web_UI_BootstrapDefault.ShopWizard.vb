' Handles form posts from three web pages: the plugin shop, the MyHS account wizard and the
' first-run settings wizard. Each handler parses the raw query string into name/value pairs and
' branches on its "action" value. It does the work through shared global objects: the plugin
' manager, the registration client, the user list and the settings store. It replies only by
' adding entries to pageCommands (refresh, new page, popup text, or the next wizard step under
' "data") and to divToUpdate (text for named page elements). The MyHS wizard keeps the login from
' "myhslogin" in MyHSUserNameCurrent and MyHSPasswordCurrent, so later account actions reuse it
' until "finish" clears it.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Data.SQLite
Imports System.IO
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports System.Security.Cryptography
Imports HomeSeer.PluginSdk.Logging

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "HomeSeer UI"

#End Region
    ''' <summary>
    ''' An action value that matches no case, or is absent, adds nothing to pageCommands, so the
    ''' page gets no refresh or message.
    ''' </summary>
    Private Sub ShopPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing

        ' Indexing the parsed collection with a missing key yields Nothing, and VB string
        ' comparison treats Nothing as equal to "", so checks like plugid <> "" also catch absent
        ' keys.
        parts = HttpUtility.ParseQueryString(querystring)

        Dim postaction As String = parts("action")
        Select Case postaction
            Case "show_beta_plugins"
                Try
                    ' The toggle is applied only when the post comes from the element with id
                    ' showbetaplugins. If Convert.ToBoolean rejects the value, the empty Catch
                    ' swallows the error and the refresh below is skipped.
                    If (parts("id") = "showbetaplugins") Then
                        gShowBetaPlugins = Convert.ToBoolean(parts("value"))
                        ' The raw posted text, not the parsed Boolean, is what gets stored in the
                        ' config.
                        SaveConfigSetting("HomeSeer", "Settings", "gShowBetaPlugins", parts("value"))
                    End If
                    pageCommands.Add("refresh", "true")
                Catch ex As Exception

                End Try
            Case "sync_packages"
                ' Backdates the recorded updater download time by one hour (TimeSpan of 0 days, 1
                ' hour, 0 minutes, 0 seconds), so anything comparing it with the current time sees
                ' it as at least an hour old.
                functions.last_updater_download_time = DateTime.Now.Subtract(New TimeSpan(0, 1, 0, 0))
                pageCommands.Add("refresh", "true")
            Case "plug_remove"
                Dim plugid As String = parts("plugid")
                Dim version = parts("version")
                Dim package_name As String = parts("package_name")

                ' Either a plugin id or a package name is enough to look the plugin up; with both
                ' empty the post does nothing, not even a refresh.
                If plugid <> "" Or package_name <> "" Then
                    Dim p As clsPlugInfo = gHSPI.GetCLSPlugin(plugid, version, package_name)
                    If p Is Nothing Then
                        ' When the first lookup finds nothing, the same lookup is repeated with
                        ' the extra True argument before the plugin is reported as not found.
                        p = gHSPI.GetCLSPlugin(plugid, version, package_name, True)
                    End If
                    If Not p Is Nothing Then
                        ' Order matters here: the stored state is set to disabled first, then the
                        ' running instance is shut down, and only then is it uninstalled. The
                        ' download time is backdated afterwards, as in "sync_packages".
                        UpdaterV2.SetPluginState(p.ID, False)
                        gHSPI.ShutdownPluginAndDisable(p.PluginName, p.InstanceName)
                        gHSPI.UninstallPlugin(p)
                        functions.last_updater_download_time = DateTime.Now.Subtract(New TimeSpan(0, 1, 0, 0))
                        pageCommands.Add("popsuccessmessage", "Plugin removed successfully")
                        pageCommands.Add("refresh", "true")
                    Else
                        pageCommands.Add("popwarningmessage", "Plugin cannot be removed, not found")
                        pageCommands.Add("refresh", "true")
                    End If
                End If
            Case "plug_install"
                Console.WriteLine("Plugin install")

                'plugin updater v2

                Dim plugid As String = parts("plugid")
                Dim filename As String = parts("hs3ulinekey")
                Dim version As String = parts("version")

                ' A plugid selects the newer install path, which always ends in Exit Sub, so the
                ' line-key path below runs only when plugid is empty.
                If plugid <> "" Then
                    Dim to_enable As Boolean
                    ' Only the plugid is used for this lookup, while version is passed on to the
                    ' installer.
                    Dim pi As clsPlugInfo = gHSPI.GetCLSPlugin(plugid)
                    If Not pi Is Nothing Then
                        ' to_enable records that the plugin was running, so it is restarted after
                        ' the install whether the install succeeded or not.
                        If gHSPI.PluginIsLoaded(pi.PluginName, pi.InstanceName) Then
                            WriteMon(ELogType.Info, "HomeSeer Updater", "Plugin is loaded, unloading before updating.")
                            'plugin is running, unload
                            gHSPI.ShutdownPluginAndDisable(pi.PluginName, pi.InstanceName)
                            to_enable = True
                        End If
                    End If

                    ' The installer reports failure as error text; an empty string means success.
                    ' For example, "" leads to the success popup and the "/interfaces" page, while
                    ' any other text is shown to the user and the page is refreshed.
                    Dim err = UpdaterV2.DownloadAndInstall(plugid, version)
                    If err <> "" Then
                        pageCommands.Add("popmessage", err)
                        If to_enable Then
                            WriteMon(ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
                            ' pi is set here, because to_enable only becomes True inside the
                            ' branch where pi was found.
                            gHSPI.InitSingleIOPlugin(pi.PluginName, pi.InstanceName)
                        End If
                        pageCommands.Add(clsPageBuilder.CommandString.REFRESH.ToString, "TRUE")
                    Else
                        If to_enable Then
                            WriteMon(ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
                            gHSPI.InitSingleIOPlugin(pi.PluginName, pi.InstanceName)
                        End If
                        pageCommands.Add("popsuccessmessage", "Plugin installed successfully")
                        pageCommands.Add("newpage", "/interfaces")
                    End If
                    Exit Sub
                End If

                'plugin updater v1

                If filename <> "" Then
                    ' changestate plays the same role as to_enable above: it marks that a running
                    ' plugin was shut down and must be re-initialized on every later exit path.
                    Dim changestate As Boolean = False
                    Dim shutdown_plugname As String

                    Try
                        ' InitializingPlugins stays True for the whole install and is reset on
                        ' each way out: the early Exit Sub, the normal end and the Catch.
                        gHSPI.InitializingPlugins = True
                        Dim uline As WebUIInterfaces.clsUpdaterLine = Nothing

                        ' filename is the key of a line in colUpdaterLines, not a file path. When
                        ' the lookup gives Nothing, the whole block is skipped and no message or
                        ' refresh is queued.
                        uline = CType(WebUIInterfaces.colUpdaterLines(filename), WebUIInterfaces.clsUpdaterLine)

                        If uline IsNot Nothing Then
                            ' A running executable is matched back to its plugin by exe name so it
                            ' can be shut down before its files are replaced; if no plugin
                            ' matches, the install is abandoned.
                            If IsEXERunning(uline.filename) Then
                                WriteMon(ELogType.Info, "HomeSeer Updater", "Plugin is loaded, unloading before updating.")
                                'plugin is running, unload
                                Dim piunld As clsPlugInfo
                                piunld = gHSPI.GetCLSPluginByEXEName(uline.filename)
                                If piunld Is Nothing Then
                                    pageCommands.Add("popwarningmessage", "Error installing plugin, an existing version is running but it cannot be found to shut it down.")
                                    gHSPI.InitializingPlugins = False
                                    Exit Sub

                                Else
                                    shutdown_plugname = piunld.PluginName
                                    gHSPI.ShutdownPluginAndDisable(shutdown_plugname)
                                End If
                                changestate = True
                            End If

                            ' Installation has two stages: the raw updater line is first
                            ' downloaded and then applied with UpdateSingleComponent. Each stage's
                            ' failure gets its own warning.
                            If UpdaterUtils.DownloadUpdate(uline.RawLine) = True Then
                                'we have updated, need to unload now

                                If UpdaterUtils.UpdateSingleComponent(uline.RawLine) = False Then
                                    pageCommands.Add("popwarningmessage", "Error installing plugin, check log for messages")
                                    pageCommands.Add(clsPageBuilder.CommandString.REFRESH.ToString, "TRUE")
                                Else

                                    ' The plugin list is rescanned so the newly installed
                                    ' component shows up on the interfaces page the user is sent
                                    ' to.
                                    gHSPI.FindInterfaces(True)

                                    pageCommands.Add("popsuccessmessage", "Plugin installed successfully")
                                    pageCommands.Add("newpage", "/interfaces")

                                    ' A JSON record of the install is written next to the
                                    ' executable under the exe name plus ".json". For example, an
                                    ' EXEFile of "HSPI_X.exe" gives gExePath\HSPI_X.exe.json.
                                    ' TypeNameHandling.Auto adds type names where the runtime type
                                    ' differs from the declared one, so the stored uline can be
                                    ' read back as its own type.
                                    Dim jsset As New JsonSerializerSettings()
                                    jsset.TypeNameHandling = TypeNameHandling.Auto

                                    Dim ui As New UpdaterV2.clsUpdaterItem
                                    ui.config_version = "3"
                                    ' The first entry of LineSource is used as the package name.
                                    ui.PackageName = uline.LineSource(0)
                                    ui.EXEFile = uline.filename
                                    ui.uline = uline
                                    ' A sub-category header of " Beta Plugins " trims and
                                    ' lowercases to "beta plugins", which contains "beta", so the
                                    ' record gets the Beta tag.
                                    If uline.SubCatHeader.Trim.ToLower.Contains("beta") Then
                                        ui.Tags.Add("Beta")
                                    End If

                                    Dim serialized As String = JsonConvert.SerializeObject(ui, jsset)
                                    System.IO.File.WriteAllText(FixPath(gExePath & "\" & ui.EXEFile & ".json"), serialized)
                                End If

                                ' The plugin that was shut down earlier is started again even when
                                ' UpdateSingleComponent failed.
                                If changestate = True Then
                                    WriteMon(ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
                                    gHSPI.InitSingleIOPlugin(shutdown_plugname)
                                End If
                            Else
                                'errors downloading!
                                pageCommands.Add("popwarningmessage", "Error downloading, plugin check log for messages")
                                If changestate = True Then
                                    WriteMon(ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
                                    gHSPI.InitSingleIOPlugin(shutdown_plugname)
                                End If
                                pageCommands.Add(clsPageBuilder.CommandString.REFRESH.ToString, "TRUE")

                            End If
                        End If
                        gHSPI.InitializingPlugins = False

                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Error installing plugin: " & ex.Message)
                        If changestate = True Then
                            WriteMon(ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
                            gHSPI.InitSingleIOPlugin(shutdown_plugname)
                        End If
                        gHSPI.InitializingPlugins = False
                    End Try

                Else
                    ' Reached when the post carries neither a plugid nor a line key.
                    pageCommands.Add("popwarningmessage", "Error installing plugin, check log for messages")
                    pageCommands.Add(clsPageBuilder.CommandString.REFRESH.ToString, "TRUE")
                End If
            Case "select_search"
                Dim s As String = parts("search")
                ' An absent "search" key keeps the previous filter but still refreshes, while
                ' "search=" with no value sets the filter to an empty string.
                If s IsNot Nothing Then
                    functions.selected_plugin_search = s
                End If
                pageCommands.Add(clsPageBuilder.CommandString.REFRESH.ToString, "TRUE")
            Case "clear_search"
                Try
                    functions.selected_plugin_search = ""
                    pageCommands.Add(clsPageBuilder.CommandString.REFRESH.ToString, "TRUE")
                Catch ex As Exception

                End Try
        End Select
    End Sub


    ''' <summary>
    ''' Creates a local user from MyHS credentials with Rights fixed at 8 and stores it in UserList
    ''' under its username. It reports USER_ADD_FAIL when either input is empty or anything throws,
    ''' and USER_EXISTS when a match exists and overwrite is False.
    ''' </summary>
    Private Function AddMyHSUserToHS(user As String, pass As String, ByVal overwrite As Boolean) As UserAddError
        Try
            If user <> "" And pass <> "" Then
                ' Both the name and the password are passed to the existence check.
                If CheckUserExists(user, pass) = False Then
                    'Add user

                    ' Create  myhs user
                    Dim user2Add = New Users()
                    user2Add.username = user
                    user2Add.password = pass
                    user2Add.Rights = 8
                    UserList.Add(user2Add.username, user2Add)

                    ' The user list is saved right after each change.
                    SaveUsers()
                    Return UserAddError.USER_ADD_OK
                Else
                    If overwrite = True Then
                        Try
                            ' Removal has its own Try so that a failed removal does not stop the
                            ' replacement user from being added.
                            UserList.Remove(user)
                        Catch ex As Exception

                        End Try

                        ' Create  myhs user
                        Dim user2Add = New Users()
                        user2Add.username = user
                        user2Add.password = pass
                        user2Add.Rights = 8
                        UserList.Add(user2Add.username, user2Add)

                        SaveUsers()
                    Else
                        Return UserAddError.USER_EXISTS
                    End If
                End If
            Else
                Return UserAddError.USER_ADD_FAIL
            End If

        Catch ex As Exception
            Return UserAddError.USER_ADD_FAIL
        End Try

    End Function


    ''' <summary>
    ''' The "data" command tells the page which wizard step to show next, and divToUpdate fills each
    ''' step's summary text. The license ID and registration password are read before every action,
    ''' even when the action does not use them.
    ''' </summary>
    Private Sub WizardMyHSPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim postaction As String = parts("action")

        Dim mhsid As String = CStr(clsRegister.GetLicenseID("hs4"))
        Dim mhspassword As String = clsRegister.GetRegPassword("hs4")

        Select Case postaction
            Case "finish"
                ' Clears the stored login so it does not stay in memory after the wizard ends.
                MyHSUserNameCurrent = ""
                MyHSPasswordCurrent = ""
            Case "addusertohs"
                Try
                    Dim newmyhsuser As String = parts("myhsusernamenew")
                    Dim newmyhspass As String = parts("myhspasswordnew")

                    ' With overwrite False, an existing user is left untouched. Both an added user
                    ' and an existing one move on to step 8, while empty input sends the user back
                    ' to step 7.
                    Dim r = AddMyHSUserToHS(newmyhsuser, newmyhspass, False)
                    Select Case r
                        Case = UserAddError.USER_ADD_OK
                            divToUpdate.Add("step9-summary-txt-7", "New MyHS user was added to HomeSeer")
                            pageCommands.Add("data", "8")
                        Case = UserAddError.USER_EXISTS
                            divToUpdate.Add("step9-summary-txt-7", "New MyHS user was not added to HomeSeer since the user already exists")
                            pageCommands.Add("data", "8")
                        Case = UserAddError.USER_ADD_FAIL
                            divToUpdate.Add("step7-summary-txt", "Missing input, please try again")
                            pageCommands.Add("data", "7")
                    End Select
                Catch ex As Exception

                End Try
            Case "postregisteraccount"
                Try
                    ' Opens the account registration page in a new tab, passing this system's
                    ' license ID and registration password as query parameters.
                    pageCommands.Add("newpagetab", "https://account.example/register?license=" & mhsid & "&pass=" & mhspassword)
                Catch ex As Exception

                End Try
            Case "postcloudtransfer"
                Dim fromid As String = parts("fromlicenseid")
                Dim frompass As String = parts("frompassword")
                Dim changesec As Boolean
                ' Asks the service to move services from the license given in the form to this
                ' one. On success the wizard goes to step 8; otherwise it goes back to step 5 with
                ' the registration client's last error text.
                If clsRegister.DoRegisterInternet(mdlComm.eHSJSON_Action.service_transfer, "hs4", mhsid, mhspassword, "", "", "", fromid, frompass, "", 0, changesec) = clsRegister.ProcessRegResponse.success Then
                    pageCommands.Add("data", "8")
                    divToUpdate.Add("step9-summary-txt-5", "System services were transfered from license " & fromid)
                Else
                    pageCommands.Add("data", "5")
                    divToUpdate.Add("step5-summary-txt", "Error with the token transfer: " & clsRegister.LastErrorString)
                End If
            Case "postaddsystemtoaccount"
                Try
                    ' Links this license to the MyHS account logged in at "myhslogin". On success,
                    ' the same credentials also become a local user, replacing any user of that
                    ' name, and the result of that add is not checked.
                    If clsRegister.DoRegisterInternet(mdlComm.eHSJSON_Action.account_link, "hs4", mhsid, mhspassword, "", "", "", "", "", "", 0, False, MyHSUserNameCurrent, MyHSPasswordCurrent) = clsRegister.ProcessRegResponse.success Then
                        AddMyHSUserToHS(MyHSUserNameCurrent, MyHSPasswordCurrent, True)

                        pageCommands.Add("data", "5")
                        divToUpdate.Add("step9-summary-txt-4", "This system was added to your MyHS account")
                    Else
                        pageCommands.Add("data", "4")
                        divToUpdate.Add("step4-summary-txt", "An error occurred adding the system: " & clsRegister.LastErrorString)
                    End If
                Catch ex As Exception

                End Try
            Case "postreplaceprimary"
                Try
                    ' Makes this system the account's primary one. On success it continues at step
                    ' 5 like a successful link; on failure it returns to step 3 rather than step
                    ' 4.
                    If clsRegister.DoRegisterInternet(mdlComm.eHSJSON_Action.change_primary, "hs4", mhsid, mhspassword, "", "", "", "", "", "", 0, False, MyHSUserNameCurrent, MyHSPasswordCurrent) = clsRegister.ProcessRegResponse.success Then
                        AddMyHSUserToHS(MyHSUserNameCurrent, MyHSPasswordCurrent, True)

                        pageCommands.Add("data", "5")
                        divToUpdate.Add("step9-summary-txt-4", "The primary system on your MyHS account was changed to this system.")
                    Else
                        pageCommands.Add("data", "3")
                        divToUpdate.Add("step3-summary-txt", "An error occurred: " & clsRegister.LastErrorString)
                    End If
                Catch ex As Exception

                End Try
            Case "myhslogin"
                ' The credentials are kept before the service call so the link and primary-change
                ' actions can reuse them in later posts.
                MyHSUserNameCurrent = parts("myhsusernamecurrent")
                MyHSPasswordCurrent = parts("myhspasswordcurrent")

                Try
                    Dim response As New clsHSJSON.clsResponse.clsSubscription()

                    ' Only fail_generic counts as a login error here; every other result code goes
                    ' on to read the subscription data that the call fills into response.
                    If clsRegister.DoRegisterInternet(mdlComm.eHSJSON_Action.login_my_homeseer, "hs4", "", "", "", "", "", "", "", "", 0, False, MyHSUserNameCurrent, MyHSPasswordCurrent, response) = clsRegister.ProcessRegResponse.fail_generic Then
                        pageCommands.Add("data", "2")
                        divToUpdate.Add("step2-summary-txt", "Login error. Please check your MyHS username and password.")
                    Else
                        If Not response Is Nothing Then
                            Try
                                MyHSHasSubscription = response.HasSubscription
                                MyHSReachedSystemLimit = response.AtSystemLimit
                                MyHSPrimaryLicense = response.PrimaryLicense
                                ' Routing: a subscription under its system limit goes to step 4, a
                                ' reached limit goes to step 9 with an explanation, and anything
                                ' else (no subscription) goes to step 3. For example,
                                ' HasSubscription True with AtSystemLimit True goes to step 9.
                                If MyHSHasSubscription = True And MyHSReachedSystemLimit = False Then
                                    pageCommands.Add("data", "4")
                                ElseIf MyHSReachedSystemLimit Then
                                    divToUpdate.Add("step9-summary-txt-3", "Your MyHS plan has reached its license limit. Upgrade your MyHS plan or remove an existing license from the account. Contact support if you have any questions.")
                                    pageCommands.Add("data", "9")
                                Else
                                    pageCommands.Add("data", "3")
                                End If
                            Catch ex As Exception
                                Console.WriteLine("Error in myhslogin post: " & ex.Message)
                            End Try
                        Else
                            ' No subscription data means the login cannot be judged, so the wizard
                            ' stays on step 2 without a message.
                            pageCommands.Add("data", "2")
                        End If

                    End If

                Catch ex As Exception
                    ' A failure to reach the service is logged, and the user is kept on the login
                    ' step with a generic message.
                    WriteMon(ELogType.Error, "HomeSeer", "Error connecting to the MyHS service: " & ex.Message)
                    pageCommands.Add("data", "2")
                    divToUpdate.Add("step2-summary-txt", "An error occurred please try again.")
                End Try

            Case Else
                'unmatched
        End Select
    End Sub

    ''' <summary>
    ''' The location must be chosen before any other setting is saved; the temperature scale and
    ''' password flags are optional and change only when they are posted.
    ''' </summary>
    Private Sub WizardSettingsPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim postaction As String = parts("action")
        Select Case postaction
            Case "settings"

                Dim nopw As String = parts("gNoPW192")

                Dim tempf As String = parts("temp_scale")

                Dim clocklocation As String = parts("selectlocation")
                Dim cl() As String

                Try
                    ' The selected location is comma-separated, with longitude in field 2 and
                    ' latitude in field 3. For example, "a,b,12.5,45.1" sets gLongitude from
                    ' "12.5" and gLatitude from "45.1". A value with fewer fields throws, and the
                    ' inner Catch swallows it so the wizard still moves on.
                    If StringIsNullOrEmpty(clocklocation) = False AndAlso clocklocation <> "-1" Then
                        cl = clocklocation.Split(",")
                        Try
                            gLongitude = cl(2)
                            gLatitude = cl(3)
                            ' Sunrise and sunset are recalculated once the new coordinates are in
                            ' place.
                            GetSunRiseSunSet()
                        Catch
                        End Try
                    Else
                        ' An empty value or the "-1" placeholder keeps the user on step1, with
                        ' nothing saved.
                        pageCommands.Add("popwarningmessage", "Please select a location from the list")
                        pageCommands.Add("data", "step1")
                        Exit Sub

                    End If

                    ' Only the exact strings "True" and "False" change a flag; any other value
                    ' leaves the stored setting as it was.
                    If StringIsNullOrEmpty(parts("gNoPW192")) = False AndAlso parts("gNoPW192") = "True" Then
                        gNoPW192 = True
                        SettingsManager.setVar("Settings", "gNoPW192", True)
                    ElseIf StringIsNullOrEmpty(parts("gNoPW192")) = False AndAlso parts("gNoPW192") = "False" Then
                        gNoPW192 = False
                        SettingsManager.setVar("Settings", "gNoPW192", False)
                    End If

                    If StringIsNullOrEmpty(parts("temp_scale")) = False AndAlso parts("temp_scale") = "True" Then
                        gGlobalTempScaleF = True
                        SettingsManager.setVar("Settings", "gGlobalTempScaleF", True)
                    ElseIf StringIsNullOrEmpty(parts("temp_scale")) = False AndAlso parts("temp_scale") = "False" Then
                        gGlobalTempScaleF = False
                        SettingsManager.setVar("Settings", "gGlobalTempScaleF", False)
                    End If
                    ' The first-time startup flag is cleared only after the location check has
                    ' passed, and the wizard then moves to step2.
                    SettingsManager.setVar("Settings", "gFirstTimeStartup", False)
                    pageCommands.Add("data", "step2")
                Catch ex As Exception
                    ' Any error while saving keeps the user on step1 with the exception message
                    ' shown.
                    pageCommands.Add("popwarningmessage", "An error occurred please try again: " & ex.Message)
                    pageCommands.Add("data", "step1")
                End Try

        End Select
    End Sub
End Class
