' Handles the form and JSON posts from the web UI's setup pages: saving plugin and device settings
' pages, general actions (update checks and installs, saving settings, log keyword colours,
' creating, renaming and switching configuration files) and category edits. Each handler parses
' its input, picks a branch by an action or button id, changes shared global state (setting
' variables, the log system, the category list, the loaded configuration) and queues commands such
' as REFRESH, newpage or pop-up messages in Me.pageCommands for the browser. Configuration file
' names pass through IsPathInFolder before any file is loaded or moved. PluginPost logs and
' rethrows its errors, while SetupGeneral and SetupCategories swallow them, so a failure there
' simply queues no command.
Imports System.Collections.Specialized
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.HttpUtility
Imports Scheduler.clsJQuery
Imports Scheduler.PageBuilderAndMenu
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports HomeSeer.Jui.Views
Imports System.Linq.Expressions
Imports HomeSeer.Jui.Types
Imports HomeSeer.PluginSdk

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Here the querystring argument is a JSON body, not a URL query; it is turned into
    ''' SettingsPostData and the lower-cased buttonId picks the save path. Both paths rebuild page
    ''' objects from the posted deltas, serialize them to JSON and hand them to the plugin found by
    ''' plugid. If that plugin has no interface the sub returns without saving or reporting
    ''' anything.
    ''' </summary>
    Private Sub PluginPost(ByRef state As StateObject, ByVal querystring As String)
        Try
            ' A post without a buttonId fails at ToLower below, and that error reaches the catch,
            ' which logs it and passes it on.
            Dim postdata As SettingsPostData = JsonConvert.DeserializeObject(querystring, GetType(SettingsPostData))

            Select Case postdata.buttonId.ToLower
                Case "save_plugin_settings"
                    Dim plugin As IPlugin = Nothing
                    plugin = CType(gHSPI.GetV2PluginByID(postdata.plugid).GetInterface(), IPlugin)
                    If plugin IsNot Nothing Then
                        Dim Settings As New SettingsCollection
                        Dim Pages As New Dictionary(Of String, HomeSeer.Jui.Views.Page)
                        For Each ViewChange As JuiViewChange In postdata.changes
                            ' Creates a settings page only on the first change that names a
                            ' PageId, so changes sharing a page end up together; for example
                            ' changes on pages A, A and B give two pages, A holding two deltas.
                            If Not Settings.ContainsPageId(ViewChange.PageId) Then
                                Settings.Add(HomeSeer.Jui.Views.Page.Factory.CreateSettingPage(ViewChange.PageId, ViewChange.PageId))
                            End If
                            Settings(ViewChange.PageId).AddViewDelta(ViewChange.Id, ViewChange.Type, ViewChange.Value)
                        Next
                        Dim jsonpages As String = Settings.ToJsonString
                        ' A False return is turned into an exception so the caller sees the
                        ' failure through the rethrow at the end.
                        If Not plugin.SaveJuiSettingsPages(jsonpages) Then
                            Throw New Exception("Save failed for unknown reason")
                        End If
                    Else
                        Exit Sub
                    End If
                Case "save_device_config"
                    Dim plugin As IPlugin = Nothing
                    plugin = CType(gHSPI.GetV2PluginByID(postdata.plugid).GetInterface(), IPlugin)
                    If plugin IsNot Nothing Then
                        ' The first change's PageId names the one device page that every change is
                        ' added to; an empty change list makes this index fail, which ends in the
                        ' catch and rethrow.
                        Dim pagename As String = postdata.changes(0).PageId
                        Dim Page As HomeSeer.Jui.Views.Page = HomeSeer.Jui.Views.Page.Factory.CreateDeviceConfigPage(pagename.ToString, String.Format("{0} changes", pagename))
                        For Each ViewChange As JuiViewChange In postdata.changes
                            Page.AddViewDelta(ViewChange.Id, ViewChange.Type, ViewChange.Value)
                        Next
                        Dim pageJson As String = Page.ToJsonString
                        ' devRef tells the plugin which device the page of deltas belongs to.
                        If Not plugin.SaveJuiDeviceConfigPage(pageJson, postdata.devRef) Then
                            Throw New Exception("Save failed for unknown reason")
                        End If
                    Else
                        Exit Sub
                    End If
                Case Else
                    Throw New Exception("Invalid action type or malformed data")
            End Select
        Catch ex As Exception
            Console.WriteLine("Error in PluginPost : " & ex.Message)
            ' The error still goes to the caller after being written to the console.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The query string is split into name/value pairs and the action value picks the branch; any
    ''' exception is caught by the outer empty Catch, leaving pageCommands as far as it got.
    ''' </summary>
    Private Sub SetupGeneral(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim sAction As String = parts("action")

        Try
            Select Case sAction
                Case "update_check"
                    Dim sVersion As String = ""
                    ' An empty result means no update is available, so the user is told the
                    ' installed version is current; the page is refreshed in both cases.
                    Dim sUpdate As String = Global_Utils.CheckUpdateAvailable(sVersion)
                    Console.WriteLine("updateavailable:" & sUpdate)
                    If sUpdate = "" Then
                        Me.pageCommands.Add("popmessage", "Latest version is already installed")
                    End If
                    Me.pageCommands.Add("REFRESH", "TRUE")
                Case "release_install"
                    Try
                        ' False asks for the release build (True, in the branch below, for the
                        ' beta); a non-empty return is an error text, and success sends the
                        ' browser to the countdown page with a timeout of 120 and devices.html as
                        ' its target.
                        Dim errMessage As String = Global_Utils.UpdateNow(False)
                        If errMessage <> "" Then
                            Me.pageCommands.Add("popmessage", errMessage)
                        Else
                            Me.pageCommands.Add("newpage", "countdown.html?timeout=120&hidesearch=true&targeturl=devices.html")
                        End If
                    Catch ex As Exception
                    End Try
                Case "install_beta"
                    Try
                        Dim errMessage As String = Global_Utils.UpdateNow(True)
                        If errMessage <> "" Then
                            Me.pageCommands.Add("popmessage", errMessage)
                        Else
                            Me.pageCommands.Add("newpage", "countdown.html?timeout=120&hidesearch=true&targeturl=devices.html")
                        End If
                    Catch ex As Exception
                    End Try
                Case "save_settings"
                    ' Every posted pair is visited, the action key included, but only keys that
                    ' SettingsManager recognises as variables are stored.
                    For i = 0 To (parts.Count - 1)
                        Dim skey As String = parts.GetKey(i)
                        Dim sValue As String = HttpUtility.UrlDecode(parts.Item(skey).Trim)

                        If SettingsManager.checkIsVar(skey) Then

                            ' Checked checkboxes post "on", which is stored as "True".
                            If sValue = "on" Then sValue = "True"
                            Select Case skey
                                Case "gLocationSelection", "gLatitude", "gLongitude"
                                    ' Sunrise and sunset are recomputed after each location field
                                    ' is stored, so a post holding latitude and longitude
                                    ' recomputes more than once.
                                    SettingsManager.setVar("Settings", skey, sValue, True, "")
                                    Global_Utils.GetSunRiseSunSet()
                                Case "gEnableEnergy"
                                    Dim startEnergy As Boolean
                                    ' The energy start runs only on an off-to-on change:
                                    ' gEnableEnergy is tested before setVar stores the posted
                                    ' value, so saving "True" while already on does not start it
                                    ' again.
                                    If Not gEnableEnergy And sValue = "True" Then startEnergy = True
                                    SettingsManager.setVar("Settings", skey, sValue, True, "")
                                    If startEnergy Then
                                        Global_Utils.StartUp_StartEnergy_Real()
                                    End If
                                Case Else
                                    SettingsManager.setVar("Settings", skey, sValue, True, "")
                            End Select
                        End If
                    Next
                    ' if gLocationSelection is not in gLocations (geolocations), set to manual 
                    Dim geoslist As List(Of String) = Global_UtilsHS4.functions.geolocations()
                    ' Looks for a known geolocation whose third and fourth comma fields equal the
                    ' stored longitude and latitude as strings, e.g. an entry ending in
                    ' -71.06,42.36 matches only if gLongitude.ToString is exactly "-71.06"; this
                    ' runs before the sign inversion below.
                    Dim sfound As String = ""
                    For Each sEntry As String In geoslist
                        Dim sParts() As String = sEntry.Split(","c)
                        ' Entries that do not split into exactly four fields are skipped.
                        If Not sParts Is Nothing AndAlso sParts.Length = 4 Then
                            Dim slongitude As String = sParts(2)
                            Dim slatitude As String = sParts(3)
                            If slongitude = gLongitude.ToString And slatitude = gLatitude.ToString Then
                                sfound = sEntry
                                Exit For
                            End If
                        End If
                    Next
                    ' With no matching entry the selection is forced to manual entry and
                    ' persisted, so the dropdown does not claim a place the coordinates no longer
                    ' match.
                    If sfound = "" Then
                        gLocationSelection = "(Manually enter Latitude and Longitude)"
                        SettingsManager.setVar("Settings", "gLocationSelection", gLocationSelection, True, "")
                    End If
                    ' in memory the longitude keeps its sign inverted, as the start reads it (Settings.vb)
                    If parts("gLongitude") IsNot Nothing AndAlso gLongitude <> "" Then gLongitude = If(gLongitude.StartsWith("-"), gLongitude.Substring(1), "-" & gLongitude)
                    ' The page is refreshed after saving whether or not any posted key was a known
                    ' variable.
                    Me.pageCommands.Add("REFRESH", "TRUE")
                Case "remove_log_color"
                    ' The key is the stored pair key (K-number), not the keyword text; SaveKeys
                    ' writes the changed set to storage.
                    Dim sKeyword As String = parts.Item("key")
                    If Not StringIsNullOrEmpty(sKeyword) Then
                        gLogSystem.KeyPairs.Remove(sKeyword)
                        gLogSystem.SaveKeys()
                        Me.pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "add_log_color"
                    Dim sFilter As String = parts("log_color_keyword")
                    Dim sStyle As String = parts("log_color_style")
                    Dim sColor As String = parts("log_color_color")
                    ' And binds tighter than Or, so this reads (no style and no colour) or no
                    ' keyword; keyword "error" with only colour "red" passes.
                    If StringIsNullOrEmpty(sStyle) And StringIsNullOrEmpty(sColor) Or StringIsNullOrEmpty(sFilter) Then
                        Me.pageCommands.Add("popwarningmessage", "Missing input, keyword or style/color.")
                        Exit Select
                    End If
                    Dim pair As New clsLogging.ColorPair
                    ' In VB a missing value compares equal to "", so a missing colour also takes
                    ' the style; when both are given the colour wins, and "ff0000" is stored as
                    ' "#ff0000".
                    If sColor = "" Then
                        pair.ColorStyle = sStyle
                    Else
                        pair.ColorStyle = sColor
                        If Not pair.ColorStyle.StartsWith("#") Then pair.ColorStyle = "#" & pair.ColorStyle
                    End If
                    pair.Filter = sFilter
                    Dim Max As Integer
                    Dim sKey As String = ""
                    ' const, limit to 50 keyword/color-pairs
                    Max = gLogSystem.KeyPairs.Count + 1
                    ' Probes keys upward from count + 1 until a free one is found; with K001 to
                    ' K003 stored the new key is K004, and with only K001 and K005 stored the
                    ' probe starts at 3 and takes K003.
                    While Max < 50
                        ' The "000" format pads to three digits, so 7 gives "K007"; because
                        ' probing stops at 50, new keys reach K049 at most.
                        sKey = "K" & Format(Max, "000")
                        If Not gLogSystem.KeyPairs.ContainsKey(sKey) Then Exit While
                        Max = Max + 1
                    End While
                    If Max >= 50 Then
                        Me.pageCommands.Add("popwarningmessage", "Could not add new keyword/color-style pair - only 50 are allowed.")
                    Else
                        Try
                            gLogSystem.KeyPairs.Add(sKey, pair)
                            gLogSystem.SaveKeys()
                        Catch ex As Exception
                            ' A failed add is only logged; the page refresh below still runs.
                            WriteMon("Error", "Exception adding new keyword/color-style pair: " & ex.Message, "", 0, "HomeSeer", 0, True)
                        End Try
                    End If
                    Me.pageCommands.Add("REFRESH", "TRUE")
                Case "new_config"
                    Dim newconfigfilename As String = parts("newconfigname")
                    ' A missing name ends the sub with no command queued, so the page is not
                    ' refreshed.
                    If newconfigfilename Is Nothing Then Exit Sub
                    ' The name is normalised: "Home.hsd (Import)" loses its marker and trailing
                    ' space, the .hsd extension becomes .json, and a name without .json gets it
                    ' appended; the .hsd check ignores case while the .json check does not, so
                    ' "Home.JSON" becomes "Home.JSON.json".
                    newconfigfilename = newconfigfilename.Replace("(Import)", "").Trim
                    If newconfigfilename.ToLower.EndsWith(".hsd") Then newconfigfilename = Path.GetFileNameWithoutExtension(newconfigfilename) & ".json"
                    If Not newconfigfilename.EndsWith(".json") Then newconfigfilename = newconfigfilename & ".json"
                    Dim newconfigfile As String = FixPath(Path.GetDirectoryName(Global_Vars.gConfigFilename) & "\" & newconfigfilename)
                    ' The new file must resolve inside the current configuration's folder; a name
                    ' such as "..\x" is rejected.
                    If Not IsPathInFolder(FixPath(Path.GetDirectoryName(Global_Vars.gConfigFilename) & "\"), newconfigfile) Then
                        Me.pageCommands.Add("popwarningmessage", "Invalid configuration name, pick a different name")
                    ElseIf File.Exists(newconfigfile) Then
                        Me.pageCommands.Add("popwarningmessage", "New config file already exists, pick a different name")
                    Else
                        gConfigFilename = newconfigfile
                        ' The second argument is True here, for a newly created configuration, and
                        ' False when switching to an existing one.
                        HSDB.LoadConfig(gConfigFilename, True)

                        SettingsManager.setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                        ' Only the file name is persisted, and the in-memory path is rebuilt under
                        ' gExePath\Data from it, so later code finds the configuration there.
                        gConfigFilename = FixPath(gExePath & "\Data\" & Path.GetFileName(gConfigFilename))
                        Me.pageCommands.Add("popsuccessmessage", "New configuration has been created")
                        Me.pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "rename_config"
                    Dim newdbname As String = parts("newname")
                    If newdbname Is Nothing Then Exit Sub
                    Try
                        Dim sFilename As String = Path.GetFileName(gConfigFilename)
                        ' The new path is made by replacing the file-name text inside the full
                        ' path, so C:\app\Data\Home.json renamed to "Garage" becomes
                        ' C:\app\Data\Garage.json.
                        Dim newname As String = gConfigFilename.Replace(sFilename, newdbname & ".json")
                        If Not IsPathInFolder(Path.GetDirectoryName(gConfigFilename), newname) Then
                            Throw New ArgumentException("Invalid configuration name")
                        End If
                        ' Directory.Move moves whatever file or folder sits at that path; on any
                        ' failure in this block the old name stays in gConfigFilename and the
                        ' error is shown in a pop-up.
                        Directory.Move(gConfigFilename, newname)
                        gConfigFilename = newname
                        ' update our open database
                        HSDB.UpdateFolderName(Path.GetFileName(gConfigFilename))

                        SettingsManager.setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                        Me.pageCommands.Add("popsuccessmessage", "Configuration has been renamed")

                    Catch ex As Exception
                        Me.pageCommands.Add("popwarningmessage", "Error with rename: " & ex.Message)
                    End Try
                    ' Refreshes after both a successful and a failed rename.
                    Me.pageCommands.Add("REFRESH", "TRUE")
                Case "switch_config"
                    ' this is a config change
                    Dim newconfigfilename As String = parts("file")
                    If newconfigfilename Is Nothing Then Exit Sub
                    newconfigfilename = newconfigfilename.Replace("(Import)", "").Trim
                    ' Switching looks only in gExePath\Data, and the target may be a file or a
                    ' folder.
                    Dim newconfigfile As String = FixPath(gExePath & "\Data\" & newconfigfilename)
                    ' Targets outside the data folder, or that do not exist, end the sub silently
                    ' with no message or refresh.
                    If Not IsPathInFolder(FixPath(gExePath & "\Data\"), newconfigfile) Then
                        Exit Sub
                    End If
                    If (Not File.Exists(newconfigfile) And Not Directory.Exists(newconfigfile)) Then
                        Exit Sub
                    End If
                    gConfigFilename = newconfigfile
                    HSDB.LoadConfig(gConfigFilename, False)
                    SettingsManager.setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                    gConfigFilename = FixPath(gExePath & "\Data\" & Path.GetFileName(gConfigFilename))
                    Me.pageCommands.Add("popsuccessmessage", "Configuration has been changed")
                    Me.pageCommands.Add("REFRESH", "TRUE")
                Case "cancel"
                    Me.pageCommands.Add("REFRESH", "TRUE")
            End Select
        Catch

        End Try


    End Sub

    ''' <summary>
    ''' Category actions identify categories by GUID, except add, which works by name; any exception
    ''' is swallowed, so a failing action queues nothing.
    ''' </summary>
    Private Sub SetupCategories(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim sAction As String = parts("action")

        Try
            Select Case sAction
                Case "save_category_name"
                    Try
                        ' A missing category_name makes Trim fail; the inner catch swallows that
                        ' and no newpage is queued.
                        Dim sName As String = parts("category_name").Trim
                        If Not StringIsNullOrEmpty(sName) Then
                            gCategories.RenameCategoryUsingGUID(sName, parts("guid"))
                        End If

                        ' Returning to setup.html without the edit parameter leaves edit mode, and
                        ' this happens even when a blank name skipped the rename.
                        Me.pageCommands.Add("newpage", "setup.html")
                    Catch ex As Exception

                    End Try
                Case "edit_category_name"
                    Try
                        ' Reloads the setup page with the category's GUID in the edit parameter.
                        Me.pageCommands.Add("newpage", "setup.html?edit=" & parts("guid"))
                    Catch ex As Exception

                    End Try
                Case "set_image"
                    Dim sGUID = parts("guid")
                    Dim sImage = parts("image")
                    ' Missing parameters compare equal to "" in VB, so the image is set only when
                    ' both GUID and image name are present.
                    If sGUID <> "" And sImage <> "" Then
                        gCategories.SetImageForCategoryByGUID(sImage, sGUID)
                        Me.pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "delete_category"
                    Dim sGUID As String = parts("guid")
                    ' A missing or empty GUID skips the delete and the refresh.
                    If sGUID = "" Then Exit Select
                    gCategories.DeleteCategoryUsingGUID(sGUID)
                    Me.pageCommands.Add("REFRESH", "TRUE")
                Case "add_category"
                    Dim sName As String = parts("name")
                    If sName Is Nothing OrElse sName.Trim = "" Then
                        Me.pageCommands.Add("popwarningmessage", "Category name cannot be blank")
                        Exit Select
                    End If
                    ' The name is looked up before adding, and an empty string from
                    ' AddCategoryByName is treated as failure; the name is stored untrimmed, and a
                    ' new category gets folder.svg as its image.
                    If gCategories.GetCategoryByName(sName) Is Nothing Then
                        If gCategories.AddCategoryByName(sName, "folder.svg") = "" Then
                            Me.pageCommands.Add("popwarningmessage", "Error adding category, does it exist?")
                        Else
                            Me.pageCommands.Add("REFRESH", "TRUE")
                        End If
                    Else
                        Me.pageCommands.Add("popwarningmessage", "Error adding category, it already exists, pick a different name")
                    End If
            End Select

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Both paths are made absolute with GetFullPath, which resolves ".." segments, and the folder
    ''' gets exactly one trailing separator so "Data" does not match "Data2"; for folder
    ''' C:\app\Data, the path C:\app\Data\..\x.json becomes C:\app\x.json and is rejected. An empty
    ''' folder means the current directory, the comparison ignores case, and the folder path itself,
    ''' having no trailing separator, returns False.
    ''' </summary>
    Private Function IsPathInFolder(ByVal sFolder As String, ByVal sPath As String) As Boolean
        If String.IsNullOrEmpty(sFolder) Then sFolder = "."
        Dim sBase As String = Path.GetFullPath(sFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function


End Class
