' Builds and serves the plug-in management page: a table of installed and remotely connected
' plug-ins with enable, instance, COM port, version, update and license controls, followed by a
' sliding updater listing parsed from a downloaded control file. GetPage renders the first view,
' starts the background control-file download and registers an AJAX poll that posts action=update
' back to postBackProc. postBackProc handles each button, checkbox and dialog submit by changing
' plug-in settings or the pending-download list, and answers with HTML fragments keyed by element
' id (divToUpdate) and client commands (pageCommands). The download thread and the poll share
' state only through shared fields: status lines, the progress value, refresh flags, and
' colUpdaterLines, the sorted list of parsed control-file lines keyed like "U0012" that the
' renderers and the Install_/Remove_ handlers look up.
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.clsJQuery
Imports System.Web.UI.WebControls

''' <summary>
''' One page object serves both the full page (GetPage) and its AJAX postbacks (postBackProc); the
''' updater data and refresh flags are Shared, so every page object in the process reads and clears
''' the same values.
''' </summary>
Friend Class WebUIInterfaces
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Only forwards the page name to the base page builder, which uses it as the postback target
    ''' of the controls built here.
    ''' </summary>
    Public Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Fragments queued from outside a postback, keyed by element id; postBackProc copies them into
    ''' divToUpdate under a lock on this collection and then clears it, so each fragment is sent to
    ''' the browser once.
    ''' </summary>
    Public Shared DivsToUpdate As New clsKeyValueCollection

    ''' <summary>
    ''' Set by the download thread when the pending-updates table must be rebuilt; the next postback
    ''' clears it before rebuilding, so one flag raise gives one rebuild.
    ''' </summary>
    Public Shared RefreshPendingDownloadTable As Boolean
    ''' <summary>
    ''' Raised at the end of each control-file download so the next poll redraws the installed
    ''' plug-ins table with fresh update-available columns.
    ''' </summary>
    Public Shared RefeshInstalledInterfacesTable As Boolean
    ''' <summary>
    ''' Raised after the control file is parsed; the next postback reloads the whole sliding-tab
    ''' content from Generate_Updater.
    ''' </summary>
    Public Shared RefreshUpdater As Boolean
    ''' <summary>
    ''' Percentage shown in the "pbdownload" progress bar; the download thread writes 0 at start and
    ''' 100 at the end.
    ''' </summary>
    Public Shared ProgressBarValue As Integer
    ''' <summary>
    ''' True while ProgressBarValue has not yet been sent; the poll sends it once, clears the flag
    ''' and skips the plug-in status refresh on that tick.
    ''' </summary>
    Public Shared ProgressBarValueValid As Boolean
    ''' <summary>
    ''' Re-entry guard for the action=update branch of this page object, so overlapping poll
    ''' requests do not process the status and line queues twice at once.
    ''' </summary>
    Private UpdateBusy As Boolean

    ''' <summary>
    ''' Written after every download attempt, successful or not; Date.MinValue means no attempt has
    ''' finished since start-up.
    ''' </summary>
    Private Shared Control_Last_Downloaded As Date = Date.MinValue 'date when control file was last downloaded
    ''' <summary>
    ''' HTML error text from the last download attempt, emptied again after a successful parse.
    ''' </summary>
    Private Shared Updater_Control_Download_Last_Status As String = "" 'message shown when a problem exists
    ''' <summary>
    ''' Running log of updater progress messages; the poll only ever sends its last entry to the
    ''' "statustext_content" div.
    ''' </summary>
    Private Shared StatusText As New List(Of String)
    ''' <summary>
    ''' Raised by each writer of StatusText.
    ''' </summary>
    Private Shared StatusText_New As Boolean = True 'when true, at least one new status text is available
    ''' <summary>
    ''' Handle of the most recent downloader thread, replaced each time StartUpdaterProcess starts
    ''' one.
    ''' </summary>
    Private Shared Control_Download_Thread As System.Threading.Thread
    ''' <summary>
    ''' True from the moment a download thread is requested until that thread finishes;
    ''' StartUpdaterProcess reads it under UpdaterFetchLock so at most one download runs at a time.
    ''' </summary>
    Public Shared UpdaterFetchInProgress As Boolean
    ''' <summary>
    ''' Lock object guarding the check-and-set of UpdaterFetchInProgress in StartUpdaterProcess.
    ''' </summary>
    Private Shared ReadOnly UpdaterFetchLock As New Object
    ''' <summary>
    ''' Cleared by GetPage on every full page load and set by Generate_Updater once the listing HTML
    ''' has been produced.
    ''' </summary>
    Private Shared LoadedUpdaterSlidingTab As Boolean
    Private Shared relid As Integer
    Public Enum UpdaterPageMode
        All
        HomeSeer
        ThirdParty
        Installed
    End Enum

    ''' <summary>
    ''' One parsed line of the updater control file, stored in colUpdaterLines under Key; it keeps
    ''' both the split fields and pre-rendered HTML so a single table row can be redrawn from a
    ''' postback without re-parsing the file.
    ''' </summary>
    Friend Class clsUpdaterLine
        Public Index As Integer
        Public Invalid As Boolean
        Public STDHeader As String = "" 'implies this line contains a MAIN HEADER
        ''' <summary>
        ''' -2 marks a line never assigned a header; the loader gives lines before the first "%"
        ''' header -1 and numbers the first header 0.
        ''' </summary>
        Public STDHeaderID As Integer = -2
        Public SubCatHeader As String = "" 'implies that this line contains a SUB CATEGORY
        Public SubCatHeaderID As Integer
        ''' <summary>
        ''' Read by ValidForProduct: bit 1, bit 8 or bit 2 must match the running edition, and bit
        ''' 16 must also be set, otherwise the line is hidden.
        ''' </summary>
        Public ProductMask As Integer 'bit flag for web, free, lite, standard, pro 
        Public IsDownloadPending As Boolean
        Public RestOfLine As String = "" 'second half of line - everything after the name column
        ''' <summary>
        ''' Background toggle captured before the line was rendered; passed back into the row
        ''' renderers when the row is redrawn.
        ''' </summary>
        Public rcol As Boolean 'toggle for cell background color
        Public Key As String = "" 'key for sorted list of updates
        ''' <summary>
        ''' Comma-split fields of the control-file line; field 0 is the display name and the
        ''' pending-download match key, 1 the file name, 3 the available version, 4 the product
        ''' mask, 9 the package type, 12 the plug-in name lookup column.
        ''' </summary>
        Public LineSource() As String 'the original line parsed (already replaced strings)
        Public RawLine As String = "" 'the original line not parsed - raw from the control file
        Public filename As String = "" 'for exe/dll files
        Public version As String = "" 'for exe/dll files
    End Class

    ''' <summary>
    ''' Holds only lines that passed ValidForProduct when loaded; it is cleared and refilled by each
    ''' control-file parse, so keys held by the browser stay valid only until the next parse.
    ''' </summary>
    Friend Shared colUpdaterLines As New SortedList 'for updater lists
    ''' <summary>
    ''' Keys of updater lines whose row must be redrawn; the action=update poll dequeues until empty
    ''' and re-renders each row.
    ''' </summary>
    Private Shared UpdatedLinesQueue As New Queue

    ''' <summary>
    ''' Cart link template taken from a "%&lt;HS type=carturl&gt;" line of the control file;
    ''' "&lt;SKU&gt;" inside it is replaced by a line's product id in the cost cell.
    ''' </summary>
    Friend Shared Cart_URL As String = ""

    ''' <summary>
    ''' Handles every AJAX post from this page: each form field is inspected independently inside
    ''' its own Try so one failing control does not stop the others, then the action-driven
    ''' branches, pending refresh flags and queued fragments are applied, and finally the base class
    ''' serialises divToUpdate and pageCommands into the response.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        Dim parts As Collections.Specialized.NameValueCollection
        ' Data arrives URL-encoded like "id=Remove_UU0012&other=..."; ParseQueryString gives a
        ' name/value collection in posted order.
        parts = System.Web.HttpUtility.ParseQueryString(Data)

        If parts.Count > 0 Then
            For i As Integer = 0 To parts.Count - 1
                Try
                    Dim key As String = parts.GetKey(i)
                    ' Values are trimmed so the exact comparisons below ("checked", "tab_open",
                    ' "registeronline") ignore stray whitespace.
                    Dim value As String = parts(key).Trim

                    ' A field with no name is ignored; every check below depends on the key text.
                    If key Is Nothing Then Continue For

                    Select Case key
                        ' Opening the updater sliding tab loads its full listing lazily, because
                        ' the initial page only contains an empty tab.
                        Case "slidingtabTopLevel"
                            If value = "tab_open" Then
                                divToUpdate.Add("slidingtabTopLevel_content", Generate_Updater())
                            End If
                    End Select

                    ' Key "comport_2" selects plug-in index 2 in TifList; the chosen port is
                    ' stored on the plug-in info and persisted under
                    ' "COMPort_<plug-in>:<instance>", the same key BuildRow reads to preselect the
                    ' drop list.
                    If key.StartsWith("comport") Then
                        Dim plugin As Integer = Convert.ToInt32(key.Substring(key.IndexOf("_") + 1))
                        Dim value1 As String = value
                        Dim piLocal As clsPlugInfo = gHSPI.TifList.GetByIndex(plugin)
                        piLocal.PortName = value1
                        Call SaveConfigSetting("HomeSeer", "Settings", "COMPort_" & piLocal.PluginName & ":" & piLocal.InstanceName, value1)
                    End If

                    ' Key "enabled_3" or "enabled_3_action" both give index 3: the text after the
                    ' first underscore is taken and any "_action" suffix is removed before
                    ' conversion.
                    If key.StartsWith("enabled") Then
                        Dim plugin As Integer = Convert.ToInt32(key.Substring(key.IndexOf("_") + 1).Replace("_action", ""))
                        Dim pi As clsPlugInfo = Nothing
                        Try
                            ' An index no longer present in TifList leaves pi as Nothing, so the
                            ' whole enable/disable block is skipped but the page refresh below is
                            ' still sent.
                            pi = gHSPI.TifList.GetByIndex(plugin)
                        Catch ex As Exception
                        End Try
                        If Not pi Is Nothing Then
                            Select Case value
                                Case "checked"
                                    ' Access level 1 plug-ins need no license and are added to the
                                    ' load list directly.
                                    If pi.AccessLevel = 1 Then
                                        Try
                                            gHSPI.pluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                                        Catch ex As Exception
                                            pageCommands.Add("popmessage", ex.Message)
                                        End Try
                                    ElseIf pi.AccessLevel > 1 And clsRegister.GetRegistrationStatus(pi.PluginName, , , pi.HSOwned, pi.ID) = Enums.REGISTRATION_MODES.Expired Then
                                        Dim result As String = clsRegister.CreatePluginLicense(pi.PluginName)
                                        If result = "" Then
                                            Try
                                                gHSPI.pluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                                            Catch ex As Exception
                                                pageCommands.Add("popmessage", ex.Message)
                                            End Try
                                        Else
                                            pageCommands.Add("popmessage", "There was a problem obtaining a license for this plugin: " & result)
                                        End If
                                    Else
                                        Try
                                            gHSPI.pluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                                        Catch ex As Exception
                                            pageCommands.Add("popmessage", ex.Message)
                                        End Try
                                    End If
                                ' Unchecking only removes the plug-in from the load list; the
                                ' InitIOPlugins call that follows is what actually stops it.
                                Case "unchecked"
                                    gHSPI.pluginSetting.RemovePlugin(pi.PluginName, pi.InstanceName)
                            End Select

                            'Start or Stop plug-in
                            gHSPI.InitIOPlugins(True, True)
                            'update list of LAN ip addresses
                            Call gWebServer.UpdateASPHostAssemblies()
                        End If
                        ' A full refresh is requested so every row reflects the new enabled state
                        ' and its status div.
                        pageCommands.Add("refresh", "true")
                    End If

                    ' All three prefixes are nine characters long including the underscore
                    ' ("register_", "regremot_"), so Substring(9) leaves the plug-in index, e.g.
                    ' "register_4" gives "4".
                    If key.StartsWith("register") Or key.StartsWith("regremot") Or key.StartsWith("regup") Then
                        Dim id As String = key.Substring(9)
                        Dim sb As New Text.StringBuilder
                        ' Builds a registration dialog whose hidden fields action=registeronline
                        ' and item=<index> make its submit come back into the registeronline
                        ' branch below with licid and password.
                        sb.Append(FormStart("register", "controlform", "post"))
                        sb.Append("<input name='action' value='registeronline' type='hidden'>")
                        sb.Append("<input name='item' value='" & id & "' type='hidden'>")
                        sb.Append(FormTextBox("License ID:", "licid", "", 20))
                        sb.Append("<br>")
                        sb.Append(FormTextBox("Password:", "password", "", 20))
                        sb.Append("<br>")
                        Dim btn As New jqButton("buy", "Purchase", Me.PageName, True)
                        btn.url = "https://shop.vendor.example/collections/plug-ins"
                        btn.urlNewWindow = True
                        sb.Append("<br><div style='text-align:center; width:100%'>" & btn.Build & "</div>")
                        sb.Append(AddDialog("textinputdialog", "", 0, True, Me.PageName, "", "Registration Information", "Submit"))
                        sb.Append(FormEnd())
                        ' The dialog HTML replaces the placeholder div "textinputdialog" that
                        ' GetPage emits, and the opendialog command then shows it.
                        divToUpdate.Add("textinputdialog", sb.ToString)
                        pageCommands.Add("opendialog", "textinputdialog")
                    End If


                    ' Handles the submit of either registration dialog; registeronlineup is the
                    ' second step that also carries the old license and password.
                    If (key = "action" And value = "registeronline") Or (key = "action" And value = "registeronlineup") Then
                        Dim item As String = parts("item")
                        Dim license As String = parts("licid")
                        Dim pass As String = parts("password")
                        Dim licenseup As String = ""
                        Dim passup As String = ""

                        If value = "registeronlineup" Then
                            licenseup = parts("licidup")
                            passup = parts("passup")
                        End If

                        ' The item is the TifList index written into the dialog's hidden field; a
                        ' non-numeric value skips registration silently.
                        If IsNumeric(item) Then
                            Dim pi1 As clsPlugInfo = Nothing
                            Try
                                pi1 = gHSPI.TifList.GetByIndex(Convert.ToInt32(item))
                            Catch ex As Exception
                            End Try
                            If Not pi1 Is Nothing Then
                                'check for an upgrade, homeseer v1 to v2 for example.
                                Dim regResult As Integer
                                ' The upgrade form adds the old license id and password as extra
                                ' arguments; otherwise only the new credentials and the plug-in
                                ' version are sent.
                                If value = "registeronlineup" Then
                                    regResult = clsRegister.DoRegisterInternetOld(pi1.PluginName, license, pass, pi1.PlugVersion, licenseup, passup)
                                Else
                                    regResult = clsRegister.DoRegisterInternetOld(pi1.PluginName, license, pass, pi1.PlugVersion)
                                End If
                                ' Result 101 sends the browser to the registration user-info page.
                                If regResult = 101 Then
                                    pageCommands.Add("newpage", "registration?page=userinfo_emailneeded")
                                ElseIf regResult = 300 Then
                                    Dim sb As New Text.StringBuilder
                                    sb.Append(FormStart("regup", "controlform", "post"))
                                    sb.Append("<br>" & "Please enter the License ID and password of the")
                                    sb.Append("<br>" & "product you are upgrading<br><br>")
                                    sb.Append("<input name='action' value='registeronlineup' type='hidden'>")
                                    sb.Append("<input name='item' value='" & item & "' type='hidden'>")
                                    sb.Append("<input name='license' value='" & license & "' type='hidden'>")
                                    sb.Append("<input name='pass' value='" & pass & "' type='hidden'>")

                                    sb.Append(FormTextBox("Old License to Upgrade:", "licidup", "", 20))
                                    sb.Append("<br><br>")
                                    sb.Append(FormTextBox("Old Password to Upgrade:", "passup", "", 20))
                                    sb.Append("<br>")

                                    sb.Append(AddDialog("textinputdialog", "", 0, True, Me.PageName, "", "Need Old License", "Submit"))

                                    sb.Append(FormEnd())

                                    divToUpdate.Add("textinputdialog", sb.ToString)
                                    pageCommands.Add("opendialog", "textinputdialog")
                                Else
                                    ' Any other result is judged by re-reading the registration
                                    ' status: Trial or Licensed with an empty LastErrorString
                                    ' counts as success and refreshes the page, anything else
                                    ' reports LastErrorString.
                                    Dim regstatus As Enums.REGISTRATION_MODES = clsRegister.GetRegistrationStatus(pi1.PluginName, , , pi1.HSOwned)
                                    If (regstatus = Enums.REGISTRATION_MODES.Trial Or regstatus = Enums.REGISTRATION_MODES.Licensed) And clsRegister.LastErrorString = "" Then
                                        'success
                                        Me.pageCommands.Add("refresh", "true")
                                    Else
                                        Me.pageCommands.Add("popmessage", "Registration failed: " & clsRegister.LastErrorString)
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' Buttons post their control id as the value of the "id" field; each prefix
                    ' below selects an action and carries a numeric index after the first
                    ' underscore.
                    If key = "id" Then
                        ' Queues the actual download and install of everything in the pending
                        ' list.
                        If value.Trim = "Start_Download" Then
                            UpdaterStartDownloads()
                        End If
                        ' StartsWith also catches "brefresh2", the second refresh button on the
                        ' opened tab; StartUpdaterProcess does nothing if a download is already
                        ' running, but the spinner still replaces the listing until RefreshUpdater
                        ' redraws it.
                        If value.Trim.StartsWith("brefresh") Then
                            StartUpdaterProcess()
                            StatusText.Add("Refreshing...")
                            Dim spinner1 As New jqSpinner("Wait", "Wait", "")
                            divToUpdate.Add("slidingtabTopLevel_content", spinner1.Build)
                        End If

                        ' "disconnect_5" indexes the IOobjs values, matching the j index used when
                        ' the remote-plug-in row was built.
                        If value.StartsWith("disconnect") Then
                            Dim iPI As Integer = Convert.ToInt32(value.Substring(value.IndexOf("_") + 1))
                            Dim myIO As AbstractPluginHolder = gHSPI.IOobjs.Values.Item(iPI)
                            ' Shutdown, disconnect and removal are each wrapped separately so a
                            ' failure in one step still lets the later steps run.
                            If Not myIO Is Nothing Then
                                Try
                                    myIO.ShutdownIO()
                                Catch
                                End Try
                                Try
                                    myIO.client.Disconnect()
                                Catch
                                End Try
                                Try
                                    gHSPI.IOobjs.RemoveAt(iPI)
                                    ' The three-second pause follows the removal before the
                                    ' installed table is rebuilt.
                                    System.Threading.Thread.Sleep(3000)
                                Catch
                                End Try
                                divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table())
                            End If
                        End If

                        ' Opens a naming dialog; its hidden fields action=newinstance and
                        ' index=<n> are handled after the field loop, where the name is validated
                        ' and the instance added.
                        If value.StartsWith("addinstance") Then
                            Dim iPI As Integer = Convert.ToInt32(value.Substring(value.IndexOf("_") + 1))
                            Dim pi As clsPlugInfo = gHSPI.TifList.GetByIndex(iPI)
                            If Not pi Is Nothing Then
                                Dim sb As New Text.StringBuilder()
                                sb.Append(FormStart("newinstance", "controlform", "post"))
                                sb.Append("<input name='action' value='newinstance' type='hidden'>")
                                sb.Append("<input name='index' value='" & iPI.ToString & "' type='hidden'>")
                                sb.Append(FormTextBox("Instance Name:", "instance_name", "", 40))
                                ' The dialog posts to "interfaces" rather than Me.PageName.
                                sb.Append(AddDialog("textinputdialog", "", 0, True, "interfaces", "", "Name Instance", "Submit"))
                                sb.Append(FormEnd())
                                divToUpdate.Add("textinputdialog", sb.ToString)
                                pageCommands.Add("opendialog", "textinputdialog")
                            End If
                        End If


                        ' Removes the instance named on plug-in info index n from the instance
                        ' settings and redraws only the installed table.
                        If value.StartsWith("deleteinstance") Then
                            Dim iPI As Integer = Convert.ToInt32(value.Substring(value.IndexOf("_") + 1))
                            Dim pi As clsPlugInfo = gHSPI.TifList.GetByIndex(iPI)
                            If Not pi Is Nothing Then
                                gHSPI.pluginSettingInstances.RemovePlugin(pi.PluginName, pi.InstanceName)
                                divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table())
                            End If
                        End If

                    End If

                    ' Checked against the value of any field, so the Uninstall buttons built in
                    ' BuildRow trigger it whatever field name they post under.
                    If value.StartsWith("Uninstall_") Then
                        'get the plug-in number to uninstall

                        Dim iPI As Integer = Convert.ToInt32(value.Substring(value.IndexOf("_") + 1))
                        ' The index is the TifList position used when BuildRow named the button.
                        Dim pi As clsPlugInfo = gHSPI.TifList.GetByIndex(iPI)
                        If Not pi Is Nothing Then
                            'disable the plug-in if it is enabled
                            gHSPI.ShutdownPluginAndDisable(pi.PluginName, pi.InstanceName)
                            'uninstall the plug
                            gHSPI.UninstallPlugin(pi)
                            ' Plug-in is shut down and disabled before files are removed, and the
                            ' page is then reloaded to drop its row.
                            pageCommands.Add("refresh", "true")
                        End If
                    End If

                    'remove update from pending updates
                    If value.StartsWith("Remove_U") Then
                        ' Handles the Remove buttons of the pending-updates table, whose ids are
                        ' "Remove_U" plus the line key, e.g. "Remove_UU0012".
                        Dim posted_key As String = ""
                        Dim p_UL As clsUpdaterLine = Nothing
                        Try
                            ' "Remove_U" is eight characters, so "Remove_UU0012" yields "U0012"; a
                            ' shorter value throws and leaves the key empty.
                            posted_key = value.Substring(8)
                        Catch ex As Exception
                            posted_key = ""
                        End Try
                        ' Only a five-character key like "U0012" is looked up; anything else is
                        ' ignored.
                        If Not String.IsNullOrEmpty(posted_key) AndAlso posted_key.Length = 5 Then
                            'have key
                            p_UL = Nothing
                            Try
                                ' A key missing from colUpdaterLines (for instance after a
                                ' re-parse renumbered lines) throws here and leaves p_UL as
                                ' Nothing.
                                p_UL = colUpdaterLines.Item(posted_key)
                            Catch ex As Exception
                                p_UL = Nothing
                            End Try
                            If Not p_UL Is Nothing Then
                                'have line from which this key was derived
                                If IsDownloadPending(p_UL.LineSource(0)) Then
                                    ' Download parts are matched by the first comma field of their
                                    ' stored line text against the line's display name, trimmed on
                                    ' both sides; only the first match is removed.
                                    For Each dl_pt As UpdaterUtils.DownloadPart In DownloadParts
                                        If Not StringIsNullOrEmpty(dl_pt.update) Then
                                            Dim parts1 As String() = dl_pt.update.Split(New Char() {","c})
                                            If Not StringIsNullOrEmpty(parts1(0)) Then
                                                If parts1(0).Trim = p_UL.LineSource(0).Trim Then
                                                    'found it.  remove it
                                                    DownloadParts.Remove(dl_pt)
                                                    ' Leaving the loop right after Remove is required:
                                                    ' continuing a For Each over a List after it was
                                                    ' modified throws.
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Clearing the flag keeps Generate_Pending_Download, which
                                    ' lists lines by this flag, in step with DownloadParts.
                                    p_UL.IsDownloadPending = False
                                End If
                            End If
                            'rebuild pending updates here
                            divToUpdate.Add("pending_updates", Generate_Pending_Download)
                            ' The installed table is redrawn too, because its Update column shows
                            ' the same pending state as a checked box.
                            divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table)
                            ' Replaces the updater row "ULine_<key>" with freshly rendered
                            ' checkbox, name and stored remaining cells so its Install box appears
                            ' unchecked.
                            divToUpdate.Add("ULine_" & p_UL.Key.ToString, BuildUpdaterPage_Render_Control_Line_Checkbox(p_UL.Key, p_UL.LineSource, p_UL.rcol) & BuildUpdaterPage_Render_Name(p_UL.LineSource, p_UL.rcol) & p_UL.RestOfLine & vbCrLf)
                        End If
                    End If

                    'enable developer mode
                    If key.StartsWith("checkdeveloper") Then
                        ' The checkbox posts "checked" or "unchecked"; anything other than
                        ' "unchecked" turns developer mode on. The value is read back by the
                        ' installed table and by BuildRow's version column.
                        If value = "unchecked" Then
                            SaveConfigSetting("HomeSeer", "Settings", "PluginDebug", "False")
                        Else
                            SaveConfigSetting("HomeSeer", "Settings", "PluginDebug", "True")
                        End If

                    End If


                    ' Handles Install checkboxes from both the updater listing ("Install_U0012")
                    ' and the installed table's Update column ("Install_U00121", key plus a
                    ' trailing "1").
                    If key.StartsWith("Install_U") Then

                        Dim posted_key As String = ""
                        Dim p_UL As clsUpdaterLine = Nothing

                        Try
                            ' Dropping the eight-character "Install_" prefix and keeping five
                            ' characters gives "U0012" from both "Install_U0012" and
                            ' "Install_U00121".
                            posted_key = key.Substring(8)
                            posted_key = posted_key.Substring(0, 5)
                        Catch ex As Exception
                            posted_key = ""
                        End Try

                        If Not String.IsNullOrEmpty(posted_key) AndAlso posted_key.Length = 5 Then
                            'have key
                            p_UL = Nothing
                            Try
                                p_UL = colUpdaterLines.Item(posted_key)
                            Catch ex As Exception
                                p_UL = Nothing
                            End Try

                            If Not p_UL Is Nothing Then
                                'have line from which this key was derived
                                If value = "checked" Then
                                    ' Only queues a download when none exists for this name, so
                                    ' repeated "checked" posts do not duplicate the part.
                                    If Not UpdaterUtils.IsDownloadPending(p_UL.LineSource(0)) Then
                                        Dim s As String = ""
                                        ' The stored update text is the original fields rejoined
                                        ' with commas, with line breaks and tabs stripped, so its
                                        ' first field is the display name the removal code matches
                                        ' on.
                                        s = Join(p_UL.LineSource, ",").Replace(vbCrLf, "").Replace(vbTab, "")
                                        Dim dl_pt As New UpdaterUtils.DownloadPart
                                        dl_pt.update = s
                                        dl_pt.ULineKey = p_UL.Key
                                        DownloadParts.Add(dl_pt)
                                        p_UL.IsDownloadPending = True
                                        ' Opens the updater tab so the user sees the pending list
                                        ' that now contains this package.
                                        Me.pageCommands.Add("slidingtabopen", "slidingtabTopLevel")
                                    End If
                                ElseIf value = "unchecked" Then
                                    ' Unchecking mirrors the Remove button: the first download
                                    ' part whose first field equals the line's name is removed.
                                    If UpdaterUtils.IsDownloadPending(p_UL.LineSource(0)) Then
                                        For Each dl_pt As UpdaterUtils.DownloadPart In UpdaterUtils.DownloadParts
                                            If Not StringIsNullOrEmpty(dl_pt.update) Then
                                                Dim parts1 As String() = dl_pt.update.Split(New Char() {","c})
                                                If Not StringIsNullOrEmpty(parts1(0)) Then
                                                    If parts1(0).Trim = p_UL.LineSource(0).Trim Then
                                                        'found it.  remove it
                                                        UpdaterUtils.DownloadParts.Remove(dl_pt)
                                                        ' Exit immediately after Remove so the For Each does
                                                        ' not continue over the modified list.
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' The pending table rebuilt after this block lists lines
                                        ' by this flag.
                                        p_UL.IsDownloadPending = False
                                    End If
                                End If
                            End If
                            'rebuild pending updates here
                            divToUpdate.Add("pending_updates", Generate_Pending_Download)
                        End If

                    End If


                Catch ex As Exception
                    ' Errors from one field are logged and the loop moves on to the next field.
                    WriteMon("Error", "In Web_UI_Interfaces page postback: " & ex.Message)
                End Try

            Next
        End If

        ' Static, so the index of the last status line sent survives between postbacks to this
        ' page object; -1 means nothing sent yet.
        Static LastStatusLine As Integer = -1
        ' Submit of the Add-instance dialog built by the addinstance handler.
        If parts("action") = "newinstance" Then
            ' The hidden index field is converted implicitly from its string value to the TifList
            ' position.
            Dim index As Integer = parts("index")
            Dim instanceName As String = parts("instance_name")
            ' An empty name is rejected before any setting is written.
            If instanceName = "" Then
                pageCommands.Add("popmessage", "A plug-in instance must be named.")
            ElseIf instanceName.Contains(":") Then
                ' Colons are rejected; this class builds setting keys such as the COM port key as
                ' "<plug-in>:<instance>".
                pageCommands.Add("popmessage", "Instance name cannot contain "":""")
            Else
                ' The instance is registered under the plug-in name found at that index; AddPlugin
                ' errors such as duplicate names come back as a popup.
                Dim pi As clsPlugInfo = gHSPI.TifList.GetByIndex(index)
                If Not pi Is Nothing Then
                    Try
                        gHSPI.pluginSettingInstances.AddPlugin(pi.PluginName, instanceName)
                    Catch ex As Exception
                        pageCommands.Add("popmessage", ex.Message)
                    End Try
                    divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table())
                End If
            End If
        ElseIf parts("action") = "update" Then
            ' The AJAX poll registered in GetPage posts action=update at the page refresh
            ' interval; UpdateBusy skips a tick while a previous one on this object is still
            ' running.
            If Not UpdateBusy Then
                UpdateBusy = True
                Try
                    ' A pending progress value takes the whole tick; plug-in status divs are
                    ' refreshed only on ticks without one.
                    If ProgressBarValueValid Then
                        propertySet.Add("pbdownload", "progressbar=" & ProgressBarValue.ToString)
                        ProgressBarValueValid = False
                    Else
                        ' Rewrites each enabled plug-in's "plugstatus<n>" div.
                        UpdatePluginStatusDiv()
                    End If

                    'process the status text
                    If Not StatusText Is Nothing Then
                        ' Only the newest status entry is sent, and only when the list's last
                        ' index differs from the one sent before; e.g. with three entries the
                        ' index is 2, and nothing is sent again until a fourth entry arrives.
                        If StatusText.Count > 0 Then
                            Dim current_line As Integer = StatusText.Count - 1
                            If current_line <> LastStatusLine Then
                                'only update the last line of text
                                Dim s As String = StatusText(StatusText.Count - 1)
                                divToUpdate.Add("statustext_content", s)
                                LastStatusLine = current_line
                            End If
                        End If
                    End If
                    'process updated updater line display
                    Try

                        ' Each queued key redraws one updater row; the loop runs until the queue
                        ' is empty, so every key queued before this tick is handled once.
                        If UpdatedLinesQueue.Count > 0 Then
                            Do 'iterate through the lines causing this refresh
                                Dim myKey As String
                                Dim pUL As clsUpdaterLine = Nothing
                                ' Dequeue returns Object and is converted to String;
                                ' colUpdaterLines lookup by a key that no longer exists yields
                                ' Nothing and the key is just dropped.
                                myKey = UpdatedLinesQueue.Dequeue
                                pUL = colUpdaterLines.Item(myKey)
                                If Not pUL Is Nothing Then

                                    ' Lines not valid for the current edition get an empty row so
                                    ' they disappear from the listing.
                                    If ValidForProduct(pUL.ProductMask) Then
                                        divToUpdate.Add("ULine_" & pUL.Key, BuildUpdaterPage_Render_Control_Line_Checkbox(pUL.Key, pUL.LineSource, pUL.rcol) & BuildUpdaterPage_Render_Name(pUL.LineSource, pUL.rcol) & pUL.RestOfLine & vbCrLf)
                                    Else
                                        divToUpdate.Add("ULine_" & pUL.Key, "")
                                    End If
                                    ' If the redrawn line is in the pending list, the pending
                                    ' table is rebuilt as well.
                                    If UpdaterUtils.IsDownloadPending(pUL.LineSource(0)) Then
                                        divToUpdate.Add("pending_updates", Generate_Pending_Download)
                                    End If
                                End If
                            Loop Until UpdatedLinesQueue.Count = 0
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "processing plugin update: " & ex.Message)
                    End Try
                Catch ex As Exception
                End Try

                ' Released after the work so the next poll tick on this object can run.
                UpdateBusy = False
            End If
        End If

        ' Each flag is cleared before its fragment is added, so one raise from the download thread
        ' produces one redraw.
        If RefreshPendingDownloadTable Then
            RefreshPendingDownloadTable = False
            divToUpdate.Add("pending_updates", Generate_Pending_Download())
        End If

        If RefeshInstalledInterfacesTable Then
            RefeshInstalledInterfacesTable = False
            divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table())
        End If

        If RefreshUpdater Then
            RefreshUpdater = False
            divToUpdate.Add("slidingtabTopLevel_content", Generate_Updater)
        End If

        'add other forced divs
        SyncLock DivsToUpdate
            ' Fragments queued by other code are moved into this response and the collection
            ' emptied inside the same lock, so none is lost or sent twice.
            If Not DivsToUpdate Is Nothing Then
                Dim d As clsKeyValue = Nothing
                For Each d In DivsToUpdate.col
                    divToUpdate.Add(d.Key, d.Value)
                Next
                DivsToUpdate.col.Clear()
            End If
        End SyncLock

        ' The base implementation turns the accumulated divToUpdate, propertySet and pageCommands
        ' into the postback response.
        Return MyBase.postBackProc(state, Data)
    End Function

    ''' <summary>
    ''' Queues the first updater line whose field 12 equals plugin_name, ignoring case, for
    ''' download, exactly as the Install checkbox does; returns False when no loaded line matches.
    ''' </summary>
    Public Shared Function AddPluginToDownload(ByVal plugin_name As String) As Boolean
        Dim pUL As clsUpdaterLine = Nothing
        For i As Integer = 0 To colUpdaterLines.Count - 1
            pUL = colUpdaterLines.GetByIndex(i)
            ' LineSource(12) throws for lines with fewer than 13 fields; nothing here catches it.
            If pUL.LineSource(12).ToLower = plugin_name.ToLower Then
                Dim s As String = ""
                s = Join(pUL.LineSource, ",").Replace(vbCrLf, "").Replace(vbTab, "")
                Dim dl_pt As New UpdaterUtils.DownloadPart
                dl_pt.update = s
                dl_pt.ULineKey = pUL.Key
                DownloadParts.Add(dl_pt)
                pUL.IsDownloadPending = True

                ' Stops at the first match, so later lines with the same plug-in name are not
                ' queued.
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Renders the full page: header or back button, the admin check, the error and content divs,
    ''' the installed plug-ins table, progress bar and status line, and the collapsed updater tab
    ''' whose content is loaded on open.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Dim stb As New Text.StringBuilder

        ' Flags are reset on each full load because the fresh HTML already reflects current data;
        ' a flag left raised would redraw parts needlessly on the first poll.
        LoadedUpdaterSlidingTab = False

        RefreshUpdater = False
        RefreshPendingDownloadTable = False
        RefeshInstalledInterfacesTable = False

        Try
            'check for the control file and download it, if needed
            StartUpdaterProcess()

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            ' Without a query string parts stays Nothing, which the backto check below handles.
            If queryString <> "" Then
                parts = System.Web.HttpUtility.ParseQueryString(queryString)
            End If

            ' Clears any body and header left in this page object from an earlier request before
            ' the new page is assembled.
            reset()
            UsesJqAll = False
            UsesjqCheckBox = True
            Me.UsesjqBlockUI = True
            Me.UsesjqDynSpinner = True
            ' A "backto" parameter adds a Back button in place of the title bar, but only when
            ' IsLocalUrl accepts it as a relative URL.
            If (Not parts Is Nothing AndAlso parts("backto") <> "" AndAlso IsLocalUrl(parts("backto"))) Then
                Dim cynorel As String = Web_UI_Util.JustHS3Header("CYNOREL Plugins")
                cynorel &= "<div class='BackButton'>"
                Dim back As New jqButton("back", "Back", "interfaces", False)
                back.url = parts("backto")
                cynorel &= back.Build
                cynorel &= "</div>"
                AddHeader(cynorel)
            Else
                ' Normal entry shows the standard title bar with the logged-in user's name.
                stb.Append(AddTitleBar("Interfaces and Add Ons", state.UserName))
            End If

            If CheckUserAccess(enumUserAccess.AdministratorLevel) Or CheckUserAccess(enumUserAccess.SuperUser) Then
                stb.Append("<b>Only admin users have access to this page</b>")
                AddBody(stb.ToString)
                Return BuildPage()
            End If


            ' The element ids emitted here are the targets used by divToUpdate keys in
            ' postBackProc; renaming one breaks the matching update.
            stb.Append(DivStart("errormessage", "class='errormessage'"))
            stb.Append(DivEnd)

            stb.Append(DivStart("contentdiv", ""))

            ' Interval in milliseconds at which the browser fires the refresh that the AJAX
            ' handler below turns into an action=update post.
            Me.RefreshIntervalMilliSeconds = 2000

            'Call this page's postback sub when a refresh event happens
            stb.Append(AddAjaxHandlerPost("action=update", "Interfaces"))

            ' Empty host for the registration, upgrade and instance dialogs that postbacks inject
            ' and then open.
            stb.Append("<div id='textinputdialog'>" + vbCrLf)
            stb.Append("</div>" + vbCrLf)

            ' Target of every "installed_interfaces" redraw.
            stb.Append("<div id='installed_interfaces'>" & vbCrLf)
            stb.Append(Generate_Installed_Interfaces_Table())
            stb.Append("</div>" & vbCrLf)

            stb.Append(DivStart("statustext", "class='updaterstatus'"))
            stb.Append(HTML_StartTable())
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell())
            stb.Append("<div>" & vbCrLf)
            ' Progress bar id "pbdownload" is what the poll sets through propertySet with
            ' "progressbar=<value>".
            Dim pb As New jqProgressBar("pbdownload", 0)
            pb.className = "update_progress"
            stb.Append(pb.Build)
            stb.Append("</div>" & vbCrLf)
            stb.Append("</td>")
            stb.Append(HTML_StartCell())
            stb.Append("<div id='statustext_content'>" & vbCrLf)
            stb.Append("</div>" & vbCrLf)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append("</table>" & vbCrLf)
            stb.Append(DivEnd)

            ' The updater tab sits in its own full-width table below the status line.
            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table"))
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("GroupSelectCell"))
            stb.Append(updater())
            stb.Append("</td>")


            stb.Append("</tr>" & vbCrLf)

            stb.Append("</table>" & vbCrLf)
            stb.Append(DivEnd)

            ' The body must be complete before BuildPage wraps it with the page header and
            ' scripts.
            AddBody(stb.ToString)

            Return BuildPage()

        Catch ex As Exception
            Call WriteMon("Error", "Building page: " & ex.Message)
            ' Any exception yields the literal text "error" after logging instead of a partial
            ' page.
            Return "error"
        End Try

    End Function

    Private Shared Function IsLocalUrl(url As String) As Boolean
        If String.IsNullOrEmpty(url) Then Return False
        If url.StartsWith("//") OrElse url.StartsWith("/\") OrElse url.StartsWith("\") Then Return False
        Return Uri.IsWellFormedUriString(url, UriKind.Relative)
    End Function

    ''' <summary>
    ''' Refreshes the status div of every plug-in that is set to load; the div id
    ''' "plugstatus&lt;n&gt;" uses the same TifList index BuildRow used when it created the div.
    ''' </summary>
    Private Sub UpdatePluginStatusDiv()
        Dim plug As clsPlugInfo = Nothing
        For plugin As Integer = 0 To gHSPI.TifList.Count - 1
            plug = gHSPI.TifList.GetByIndex(plugin)
            If gHSPI.pluginSetting.PluginSetToLoad(plug.PluginName, plug.InstanceName) Then
                Dim s As String = PluginStatus(plug, plug.InstanceName)
                divToUpdate.Add("plugstatus" & plugin.ToString, s)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns an HTML colored label for a plug-in's interface status; InstanceName overrides the
    ''' plug-in's own instance when non-empty.
    ''' </summary>
    Public Function PluginStatus(Plug As clsPlugInfo, InstanceName As String) As String
        PluginStatus = ""
        Dim iStatus As IPlugInAPI.strInterfaceStatus

        ' A non-empty ID selects status lookup by ID; otherwise the lookup is by plug-in name and
        ' instance.
        If Plug.ID <> "" Then ' V3 plugins are a new ID value
            iStatus = gHSPI.InterfaceStatus(Plug.ID)
        Else ' try for old plugins
            If InstanceName <> "" Then
                iStatus = gHSPI.InterfaceStatus(Plug.PluginName, InstanceName)
            Else
                iStatus = gHSPI.InterfaceStatus(Plug.PluginName, Plug.InstanceName)
            End If
        End If

        ' A missing message is turned into an empty string so the concatenations below never add
        ' null text.
        If iStatus.sStatus Is Nothing Then iStatus.sStatus = ""

        ' Codes 0 to 4 map to OKAY, INFO, WARNING, CRITICAL and FATAL; any other code shows the
        ' raw number and message, e.g. 7 gives "Status=7, Msg=...".
        Select Case iStatus.intStatus
            Case 0 '                    ok
                PluginStatus = "<FONT COLOR='#00CC00'>OKAY</FONT>"
            Case 1 '                    info
                PluginStatus = "<FONT COLOR='#000099'>INFO: " & iStatus.sStatus & "</FONT>"
            Case 2 '                    warning
                PluginStatus = "<FONT COLOR='#FF9900'>WARNING: " & iStatus.sStatus & "</FONT>"
            Case 3 '                    critical
                PluginStatus = "<FONT COLOR='#FF0000'>CRITICAL: " & iStatus.sStatus & "</FONT>"
            Case 4 '                    fatal
                PluginStatus = "<FONT COLOR='#FF0000'>**FATAL**: " & iStatus.sStatus & "</FONT>"
            Case Else '                 other
                PluginStatus = " <FONT COLOR='#99CC00'>Status=" & iStatus.intStatus.ToString & ", Msg=" & iStatus.sStatus & "</FONT>"
        End Select
    End Function

    ''' <summary>
    ''' Builds the installed plug-ins table as a WebControls Table and renders it to HTML inside a
    ''' form: a title row with the developer-mode switch, a column-heading row, one row per known
    ''' plug-in plus rows for extra instances, and a separate section for remote connections that
    ''' are not set to load here.
    ''' </summary>
    Private Function Generate_Installed_Interfaces_Table() As String

        Dim stb As New Text.StringBuilder

        Dim tblInterfaces As New Web.UI.WebControls.Table
        tblInterfaces.CssClass = "full_width_table"

        Dim row As New System.Web.UI.WebControls.TableRow
        Dim cell As New System.Web.UI.WebControls.TableCell
        cell.Text = "Installed Plug-ins/CYNOREL Plugin Management"

        ' CBool throws if the stored setting is not a valid Boolean text; the default "False" is
        ' used when it is absent.
        Dim DebugChecked As Boolean = CBool(GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False"))
        Dim check As New jqCheckBox("checkdeveloper", "Developer Mode", "interfaces", True, False)
        check.toolTip = "Plugins display a console window for extra logging information and connection timeouts for plugins extended"
        check.checked = DebugChecked
        check.labelStyle = "font-size:8pt;"
        cell.Text &= "&nbsp&nbsp&nbsp&nbsp" & check.Build
        cell.CssClass = "tableheader"
        ' The title spans all eight data columns of the rows below.
        cell.ColumnSpan = 8
        row.Cells.Add(cell)
        tblInterfaces.Rows.Add(row)

        row = New System.Web.UI.WebControls.TableRow
        cell = New System.Web.UI.WebControls.TableCell
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Plug-In"
        row.Cells.Add(cell)

        cell = New System.Web.UI.WebControls.TableCell
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Instance"
        row.Cells.Add(cell)

        cell = New System.Web.UI.WebControls.TableCell
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Enable"
        row.Cells.Add(cell)

        cell = New System.Web.UI.WebControls.TableCell
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "COM Port"
        row.Cells.Add(cell)

        cell = New System.Web.UI.WebControls.TableCell
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Version"
        row.Cells.Add(cell)


        cell = New System.Web.UI.WebControls.TableCell
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Update"
        row.Cells.Add(cell)

        cell = New System.Web.UI.WebControls.TableCell
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "License (click to change)"
        row.Cells.Add(cell)

        cell = New System.Web.UI.WebControls.TableCell
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Plug-in Status"
        row.Cells.Add(cell)

        tblInterfaces.Rows.Add(row)


        Dim Plug As clsPlugInfo = Nothing
        Dim sLink As String = ""
        Dim sText As String = ""
        Dim stbInstances As New Text.StringBuilder
        'check for new plugins
        Dim olditems As Integer = gHSPI.gIFCount
        ' The plug-in list is rescanned only when the interface count has changed since the last
        ' scan, keeping normal redraws cheap.
        gHSPI.FindInterfacesCount()
        If gHSPI.gIFCount <> olditems Then
            gHSPI.FindInterfaces(True)
        End If

        ' x starts at 0, so the built-in first row is built with index 0 and no plug-in info;
        ' BuildRow treats Plug Nothing with that instance name as the built-in entry.
        Dim x As Integer
        tblInterfaces.Rows.Add(BuildRow(Nothing, x, "HSTouch"))

        'add loaded plug-ins
        Try
            ' x is each plug-in's TifList position, which also becomes the numeric suffix of its
            ' control ids (enabled_, comport_, Uninstall_, plugstatus) that postBackProc converts
            ' back to the same index.
            For x = 0 To gHSPI.TifList.Count - 1
                Plug = gHSPI.TifList.GetByIndex(x)
                tblInterfaces.Rows.Add(BuildRow(Plug, x, ""))


                'add multiple instances for multiinstance plug-ins
                For j As Integer = 0 To gHSPI.IOobjs.Count - 1
                    ' For plug-ins that run several instances in one process, each named local
                    ' instance gets its own extra row built with the same index.
                    Dim myIOObject As AbstractPluginHolder = gHSPI.IOobjs.Values(j)
                    If myIOObject.PluginName = Plug.PluginName And Not myIOObject.IsRemotePlugin Then
                        If Plug.SupportsMultipleInstancesSingleEXE Then
                            If Not myIOObject.InstanceName = "" Then
                                tblInterfaces.Rows.Add(BuildRow(Plug, x, myIOObject.InstanceName))
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Displaying available interfaces: " & ex.Message)
        End Try

        'add remote plug-ins that are not loaded here
        Try
            ' A first pass only decides whether any connection is not set to load locally, so the
            ' "Remote Plug-Ins" heading appears only when at least one such row follows.
            Dim bAny As Boolean
            For j As Integer = 0 To gHSPI.IOobjs.Count - 1
                Dim myIOObject As AbstractPluginHolder = gHSPI.IOobjs.Values(j)
                If Not gHSPI.pluginSetting.PluginSetToLoad(myIOObject.PluginName, myIOObject.InstanceName) Then
                    bAny = True
                End If
            Next
            If bAny Then
                row = New System.Web.UI.WebControls.TableRow
                cell = New System.Web.UI.WebControls.TableCell
                cell.CssClass = "tableheader"
                cell.Text = "Remote Plug-Ins"
                ' Seven spanned columns plus one empty cell keep the heading as wide as the eight
                ' data columns.
                cell.ColumnSpan = 7
                row.Cells.Add(cell)

                cell = New System.Web.UI.WebControls.TableCell
                cell.CssClass = "tableheader"
                row.Cells.Add(cell)
                tblInterfaces.Rows.Add(row)
                ' From here x counts remote rows, used as the suffix of the regremot_ buttons.
                x = 0

                Dim reglink As Web_Server.RegLinks
                For j As Integer = 0 To gHSPI.IOobjs.Count - 1
                    Dim myIOObject As AbstractPluginHolder = gHSPI.IOobjs.Values(j)
                    ' Each remote connection that is not set to load locally gets a row; the
                    ' matching plug-in info is found by case-insensitive name for the license
                    ' column.
                    If Not gHSPI.pluginSetting.PluginSetToLoad(myIOObject.PluginName, "") Then
                        For x = 0 To gHSPI.TifList.Count - 1
                            Plug = gHSPI.TifList.GetByIndex(x)
                            If Plug.PluginName.ToLower = myIOObject.PluginName.ToLower Then
                                Exit For
                            End If
                        Next
                        row = New System.Web.UI.WebControls.TableRow
                        cell = New System.Web.UI.WebControls.TableCell
                        cell.CssClass = "tablecell"
                        Dim registerNeeded As String = ""
                        ' If a configuration link is registered for this exact plug-in and
                        ' instance, the name becomes a link to it, with "?instance=<name>" added
                        ' for named instances.
                        For Each entry As DictionaryEntry In gRegConfLinks
                            reglink = entry.Value
                            If Not reglink Is Nothing Then
                                If reglink.wpdObj.plugInName = myIOObject.PluginName And reglink.wpdObj.plugInInstance = myIOObject.InstanceName Then
                                    sLink = reglink.wpdObj.link
                                    sText = reglink.wpdObj.linktext
                                    If sLink.Trim.Length > 0 Then
                                        registerNeeded = sLink
                                        If myIOObject.InstanceName <> "" Then
                                            cell.Text = "<a href=""" & registerNeeded & "?instance=" & myIOObject.InstanceName & """ target='_blank'>" & myIOObject.PluginName & "</a>"
                                        Else
                                            cell.Text = "<a href=""" & registerNeeded & """ target='_blank'>" & myIOObject.PluginName & "</a>"
                                        End If
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        ' Without such a link the connection's Name is shown as plain text.
                        If cell.Text = "" Then
                            cell.Text = myIOObject.Name
                        End If
                        row.Cells.Add(cell)

                        cell = New System.Web.UI.WebControls.TableCell
                        cell.CssClass = "tablecell"
                        cell.Text = myIOObject.InstanceName
                        row.Cells.Add(cell)

                        cell = New System.Web.UI.WebControls.TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                        ' Only unnamed connections get a Disconnect button, whose id
                        ' "disconnect_<j>" indexes IOobjs in postBackProc.
                        If myIOObject.InstanceName = "" Then
                            Dim check1 As New jqButton("disconnect_" & j.ToString, "Disconnect", "interfaces", False)
                            check1.functionToCallOnClick = jqBlockUI.functionDisplayMessage("Disconnecting plugin " & myIOObject.PluginName & "...")
                            cell.Text = check1.Build
                        Else
                            cell.Text = "N/A"
                        End If
                        row.Cells.Add(cell)

                        cell = New System.Web.UI.WebControls.TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                        cell.Text = "N/A"
                        row.Cells.Add(cell)

                        cell = New System.Web.UI.WebControls.TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                        cell.Text = "N/A"
                        row.Cells.Add(cell)

                        cell = New System.Web.UI.WebControls.TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                        cell.Text = "N/A"
                        row.Cells.Add(cell)

                        cell = New System.Web.UI.WebControls.TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

                        ' License text follows the same rules as BuildRow's license column,
                        ' reading the registration status by the connection's plug-in name.
                        If myIOObject.AccessLevel = 1 Then
                            cell.Text = "Included"
                        Else
                            Select Case clsRegister.GetRegistrationStatus(myIOObject.PluginName, , , Plug.HSOwned)
                                Case Enums.REGISTRATION_MODES.Expired
                                    ' An expired license shows "Included during Trial" while the
                                    ' registration status queried with the key "hs4" is Trial.
                                    If clsRegister.GetRegistrationStatus("hs4") = Enums.REGISTRATION_MODES.Trial Then
                                        cell.Text = "Included during Trial"
                                    Else
                                        cell.Text = "<b>Enable to obtain a license</b>"
                                    End If
                                Case Enums.REGISTRATION_MODES.Licensed
                                    cell.Text = "<b>Licensed</b>"
                                    cell.Text &= " (License ID " & clsRegister.GetLicenseID(Plug.PluginName).ToString & ")"
                                Case Enums.REGISTRATION_MODES.Trial
                                    cell.Text = "<b>Trial with " & clsRegister.DaysLeftOnTrial(Plug.PluginName).ToString & " days left</b>"
                                    Dim rbtn As New jqButton("regremot_" & x.ToString, "Register Online", PageName, False)
                                    rbtn.style = "font-size: .80em !important;"
                                    cell.Text &= rbtn.Build
                                Case Enums.REGISTRATION_MODES.Unregistered
                                    cell.Text = "<b>No License or trial expired</b>"
                                    Dim rbtn As New jqButton("regremot_" & x.ToString, "Register Online", PageName, False)
                                    rbtn.style = "font-size: .80em !important;"
                                    cell.Text &= rbtn.Build
                                Case Else
                                    cell.Text = "Unknown"
                            End Select
                        End If
                        row.Cells.Add(cell)

                        cell = New System.Web.UI.WebControls.TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                        Dim iStatus As IPlugInAPI.strInterfaceStatus
                        ' Status is looked up by plug-in id when one exists, otherwise by name and
                        ' instance, as in PluginStatus, but colored through the cell's ForeColor
                        ' instead of font tags.
                        If myIOObject.PluginId <> "" Then ' V3 plugins are a new ID value
                            iStatus = gHSPI.InterfaceStatus(myIOObject.PluginId)
                        Else ' try for old plugins
                            iStatus = gHSPI.InterfaceStatus(myIOObject.PluginName, myIOObject.InstanceName)
                        End If
                        If iStatus.sStatus Is Nothing Then iStatus.sStatus = ""
                        Select Case iStatus.intStatus
                            Case 0 '                    ok
                                cell.Text = "OK"
                                cell.ForeColor = Drawing.Color.Green
                            Case 1 '                    info
                                cell.Text = "INFO: " & iStatus.sStatus
                                cell.ForeColor = Drawing.Color.Navy
                            Case 2 '                    warning
                                cell.ForeColor = Drawing.Color.Orange
                                cell.Text = "WARNING: " & iStatus.sStatus
                            Case 3 '                    critical
                                cell.ForeColor = Drawing.Color.Red
                                cell.Text = "CRITICAL: " & iStatus.sStatus
                            Case 4 '                    fatal
                                cell.ForeColor = Drawing.Color.Red
                                cell.Text = "**FATAL**: " & iStatus.sStatus
                            Case Else '                 other
                                cell.ForeColor = Drawing.Color.YellowGreen
                                cell.Text = "Status=" & iStatus.intStatus.ToString & ", Msg=" & iStatus.sStatus
                        End Select
                        ' A remote connection with a known address shows it under the status.
                        If myIOObject.ipaddress <> "" Then
                            cell.Text &= "<br>IP:" & myIOObject.ipaddress
                        End If
                        row.Cells.Add(cell)

                        tblInterfaces.Rows.Add(row)
                        x += 1

                    End If
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Displaying remotely connected interfaces: " & ex.Message)
        End Try

        ' The Table control renders itself to HTML through an HtmlTextWriter over a StringWriter.
        Dim sw As New System.IO.StringWriter
        Dim hw As New System.Web.UI.HtmlTextWriter(sw)
        tblInterfaces.RenderControl(hw)


        ' Wrapping the table in a form lets its checkboxes and drop lists post their values.
        stb.Append(FormStart("interfaceEnableDisable", "InterfaceEnableDisable", "post"))

        stb.Append(sw.ToString)

        stb.Append(FormEnd)
        Return stb.ToString

    End Function

    ''' <summary>
    ''' Builds one eight-cell row: name (linked when enabled and a link exists), instance controls,
    ''' enable switch, COM port, version, update checkbox, license and live status. x is the
    ''' plug-in's TifList index and becomes the suffix of each control id; returns Nothing after
    ''' logging if any step throws.
    ''' </summary>
    Private Function BuildRow(Plug As clsPlugInfo, x As Integer, InstanceName As String) As System.Web.UI.WebControls.TableRow
        Try

            Dim row As New System.Web.UI.WebControls.TableRow
            Dim cell As New System.Web.UI.WebControls.TableCell

            Dim stbInstances As New Text.StringBuilder

            Dim bEnabled As Boolean = False

            row = New System.Web.UI.WebControls.TableRow

            'add plugin here
            cell = New System.Web.UI.WebControls.TableCell
            cell.CssClass = "tablecell"
            cell.Wrap = False


            ' The built-in entry is recognised by its instance name alone and has no plug-in info,
            ' so it is never marked enabled.
            If InstanceName = "HSTouch" Then
                cell.Text = "HSTouch (Built-In)"
            Else
                ' bEnabled decides the name link, the switch's initial state and whether a live
                ' status div is created.
                If gHSPI.pluginSetting.PluginSetToLoad(Plug.PluginName, Plug.InstanceName) Then bEnabled = True
                cell.Text = Plug.PluginName
            End If

            ' Only enabled plug-ins get a link to their registered configuration page, matched on
            ' both plug-in name and instance.
            If bEnabled Then
                'link if enabled
                Dim reglink As Web_Server.RegLinks
                Dim registerNeeded As String = ""
                For Each entry As DictionaryEntry In gRegConfLinks
                    reglink = entry.Value
                    If Not reglink Is Nothing Then
                        If Plug.PluginName = reglink.wpdObj.plugInName And Plug.InstanceName = reglink.wpdObj.plugInInstance Then
                            registerNeeded = reglink.wpdObj.link
                            Exit For
                        End If
                    End If
                Next

                If registerNeeded <> "" Then
                    If Plug.InstanceName <> "" Then
                        cell.Text = "<a href=""" & registerNeeded & "?instance=" & Plug.InstanceName & """ target='_blank'>" & Plug.PluginName & "</a>"
                    Else
                        cell.Text = "<a href=""" & registerNeeded & """ target='_blank'>" & Plug.PluginName & "</a>"
                    End If
                End If
            End If
            row.Cells.Add(cell)

            'instances appear here
            cell = New System.Web.UI.WebControls.TableCell
            cell.CssClass = "tablecell"

            ' The instance cell varies by plug-in kind: single-process multi-instance,
            ' multi-instance main entry, multi-instance named entry, or single instance.
            If Not Plug Is Nothing Then
                If Plug.SupportsMultipleInstances Then
                    ' Plug-ins running many instances in one process show Uninstall plus either
                    ' the instance name of this row or a note that instances are set up in the
                    ' plug-in's own configuration.
                    If Plug.SupportsMultipleInstancesSingleEXE Then
                        Dim inst_tbl As New Web.UI.WebControls.Table
                        Dim inst_row As Web.UI.WebControls.TableRow
                        Dim inst_cell As Web.UI.WebControls.TableCell
                        inst_row = New Web.UI.WebControls.TableRow
                        inst_cell = New Web.UI.WebControls.TableCell
                        inst_cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
                        'advanced version...
                        Dim btnrem As New jqButton("Uninstall_" & x.ToString, "Uninstall", "interfaces", False)
                        btnrem.imagePathNormal = "images/HomeSeer/ui/Delete.png"
                        btnrem.toolTip = "Uninstall this plug-In"
                        inst_cell.Text &= btnrem.Build
                        inst_row.Cells.Add(inst_cell)

                        inst_cell = New Web.UI.WebControls.TableCell
                        inst_cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
                        If InstanceName <> "" Then
                            inst_cell.Text = InstanceName
                        Else
                            inst_cell.Text = "See plug-in config"
                        End If
                        inst_row.Cells.Add(inst_cell)

                        inst_tbl.Rows.Add(inst_row)

                        Dim sw As New System.IO.StringWriter
                        inst_tbl.RenderControl(New System.Web.UI.HtmlTextWriter(sw))
                        cell.Text = sw.ToString
                    Else
                        ' The unnamed main entry of a multi-instance plug-in offers Add (opens the
                        ' naming dialog) and Uninstall.
                        If Plug.InstanceName = "" Then 'plugin instances table in "instance" cell
                            Dim inst_tbl As New Web.UI.WebControls.Table
                            Dim inst_row As Web.UI.WebControls.TableRow
                            Dim inst_cell As Web.UI.WebControls.TableCell
                            inst_row = New Web.UI.WebControls.TableRow
                            inst_cell = New Web.UI.WebControls.TableCell
                            inst_cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
                            Dim Add As New jqButton("addinstance_" & x.ToString, "Add", "interfaces", False)
                            Add.functionToCallOnClick = "$.blockUI({ message: '<h2><img src=" & Chr(34) & "/images/HomeSeer/ui/spinner.gif" & Chr(34) & " /> Wait...</h2>' });"
                            Add.imagePathNormal = "images/HomeSeer/ui/Add.png"
                            Add.toolTip = "Add a new instance of this plugin"
                            inst_cell.Text = Add.Build
                            Dim btnrem As New jqButton("Uninstall_" & x.ToString, "Uninstall", "interfaces", False)
                            btnrem.imagePathNormal = "images/HomeSeer/ui/Delete.png"
                            btnrem.toolTip = "Uninstall this plug-In"
                            inst_cell.Text &= btnrem.Build
                            inst_row.Cells.Add(inst_cell)

                            inst_cell = New Web.UI.WebControls.TableCell
                            inst_cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
                            inst_cell.Text = ""
                            inst_row.Cells.Add(inst_cell)
                            inst_tbl.Rows.Add(inst_row)
                            Dim sw As New System.IO.StringWriter
                            inst_tbl.RenderControl(New System.Web.UI.HtmlTextWriter(sw))
                            cell.Text = sw.ToString
                        Else
                            ' An entry that already has an instance name offers only Delete for
                            ' that instance.
                            Dim inst_tbl As New Web.UI.WebControls.Table
                            Dim inst_row As Web.UI.WebControls.TableRow
                            Dim inst_cell As Web.UI.WebControls.TableCell
                            inst_row = New Web.UI.WebControls.TableRow
                            inst_cell = New Web.UI.WebControls.TableCell
                            inst_cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
                            Dim delete As New jqButton("deleteinstance_" & x.ToString, "Delete", "interfaces", False)
                            delete.functionToCallOnClick = "$.blockUI({ message: '<h2><img src=" & Chr(34) & "/images/HomeSeer/ui/spinner.gif" & Chr(34) & " /> Wait...</h2>' });"
                            delete.imagePathNormal = "images/HomeSeer/ui/Delete.png"
                            delete.toolTip = "Delete this instance"
                            inst_cell.Text = delete.Build
                            inst_row.Cells.Add(inst_cell)

                            inst_cell = New Web.UI.WebControls.TableCell
                            inst_cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
                            inst_cell.Text = Plug.InstanceName
                            inst_row.Cells.Add(inst_cell)
                            inst_tbl.Rows.Add(inst_row)
                            Dim sw As New System.IO.StringWriter
                            inst_tbl.RenderControl(New System.Web.UI.HtmlTextWriter(sw))
                            cell.Text = sw.ToString
                        End If
                    End If
                Else
                    ' Single-instance plug-ins only get an Uninstall button.
                    Dim inst_tbl As New Web.UI.WebControls.Table
                    Dim inst_row As Web.UI.WebControls.TableRow
                    Dim inst_cell As Web.UI.WebControls.TableCell
                    inst_row = New Web.UI.WebControls.TableRow
                    inst_cell = New Web.UI.WebControls.TableCell
                    inst_cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
                    Dim btnrem As New jqButton("Uninstall_" & x.ToString, "Uninstall", "interfaces", False)
                    btnrem.imagePathNormal = "images/HomeSeer/ui/Delete.png"
                    btnrem.toolTip = "Uninstall this Plug-In"
                    inst_cell.Text = btnrem.Build
                    inst_row.Cells.Add(inst_cell)
                    inst_tbl.Rows.Add(inst_row)
                    Dim sw As New System.IO.StringWriter
                    inst_tbl.RenderControl(New System.Web.UI.HtmlTextWriter(sw))
                    cell.Text = sw.ToString

                End If
            End If

            row.Cells.Add(cell)

            'enable / disable checkbox
            cell = New System.Web.UI.WebControls.TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            ' The builder is reused for the switch HTML and emptied first.
            stbInstances.Length = 0

            If Not Plug Is Nothing Then
                ' A plug-in loaded from another machine shows text instead of a switch, since
                ' enabling it here does not apply.
                If gHSPI.pluginSetting.PluginIsLoadedRemotely(Plug) Then
                    cell.Text = "Loaded Remotely"
                Else
                    ' Only rows without an instance name get the switch; extra instance rows just
                    ' say "Enabled". The switch id "enabled_<x>" is parsed back to the index in
                    ' postBackProc.
                    If InstanceName = "" Then 'plugin instances table in "instance" cell
                        Dim f As New jqCheckBox("enabled_" & x.ToString, "", "interfaces", True, False)
                        f.sliderStyle = True
                        If bEnabled Then
                            f.checked = True
                            f.functionToCallOnClick = jqBlockUI.functionDisplayMessage("Disabling plugin " & Plug.PluginName & "...")
                        Else
                            ' The blocking message shown while waiting says a license is being
                            ' obtained when the same condition as postBackProc's licensing branch
                            ' holds, so the message matches what will happen.
                            If Plug.AccessLevel > 1 And clsRegister.GetRegistrationStatus(Plug.PluginName, , , Plug.HSOwned) = Enums.REGISTRATION_MODES.Expired Then
                                f.functionToCallOnClick = jqBlockUI.functionDisplayMessage("Initializing plugin " & Plug.PluginName & ", obtaining a license...")
                            Else
                                f.functionToCallOnClick = jqBlockUI.functionDisplayMessage("Initializing plugin " & Plug.PluginName & "...")
                            End If
                        End If
                        stbInstances.Append(f.Build)
                        cell.Text = stbInstances.ToString
                    Else
                        ' Extra instance rows say "Enabled" without checking state; they are only
                        ' built for instances that exist.
                        cell.Text = "Enabled"
                    End If
                End If

            Else
                ' The built-in entry points to setup instead of offering a switch.
                If InstanceName = "HSTouch" Then
                    cell.Text = "See Setup"
                End If
            End If

            row.Cells.Add(cell)

            'comm port selection for plugins that use ports
            cell = New System.Web.UI.WebControls.TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            If Not Plug Is Nothing Then
                ' A COM port selector only appears on the main row of plug-ins that use a port;
                ' rows with no plug-in info leave the cell empty.
                If Plug.HSCOMPort And InstanceName = "" Then
                    Dim COMPortSetting As String = ""
                    ' The stored port defaults to "COM1" when nothing was saved, so COM1 is
                    ' preselected if present.
                    COMPortSetting = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & Plug.PluginName.Trim & ":" & Plug.InstanceName, "COM1")
                    Dim dropl As New jqDropList("comport_" & x.ToString, Me.PageName, False)

                    ' An empty first item lets no port be selected.
                    dropl.AddItem("Select Port", "", False)


                    ' Lists the serial ports present on this machine; blank or null names are
                    ' skipped and the saved port is marked selected with a case-insensitive
                    ' compare.
                    For Each s As String In My.Computer.Ports.SerialPortNames
                        If Not s Is Nothing Then
                            If Not String.IsNullOrEmpty(s.Trim) Then
                                Dim bDeft As Boolean = False
                                If s.Trim.ToUpper = COMPortSetting.ToUpper Then bDeft = True
                                dropl.AddItem(s, s, bDeft)
                            End If
                        End If
                    Next
                    cell.Text = dropl.Build
                Else
                    cell.Text = "N/A"
                End If
            End If

            row.Cells.Add(cell)


            'display current version if present
            cell = New System.Web.UI.WebControls.TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            If Not Plug Is Nothing Then

                ' The version cell normally shows the cached PlugVersion; an unreadable setting
                ' counts as developer mode off.
                Dim debug_enabled As Boolean = False
                Try
                    debug_enabled = Convert.ToBoolean(GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False"))
                Catch ex As Exception
                    debug_enabled = False
                End Try

                ' In developer mode the version is re-read from the plug-in file on every render,
                ' so rebuilt plug-ins show their new version without restart.
                If debug_enabled = True Then
                    Try
                        'Only look up every time if Plugin Debugging is on to prevent constant access to the plugin DLL files data.
                        Plug.PlugVersion = GetVersionInfo(FixPath(gExePath & "\" & Plug.FileName))
                    Catch ex As Exception
                    End Try
                End If
                ' This version is also the one compared against the control file in the Update
                ' column.
                cell.Text = Plug.PlugVersion

            End If

            row.Cells.Add(cell)

            'Display update available for the plug in or checkbox to install if it is the first update
            cell = New System.Web.UI.WebControls.TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            If Not Plug Is Nothing Then
                Dim upd As clsUpdaterLine = Nothing
                ' An update is offered when CheckUpdateAvailable finds a control-file line for
                ' this file name with a newer version.
                upd = CheckUpdateAvailable(Plug.FileName, Plug.PlugVersion)
                ' Instance rows never get the update box; only the plug-in's own unnamed row does.
                If upd Is Nothing Or Not Plug.InstanceName = "" Or Not InstanceName = "" Then
                    cell.Text = "N/A"
                Else
                    ' The trailing "1" keeps this box's id distinct from the updater listing's
                    ' "Install_<key>" box; postBackProc reads only five key characters, so both
                    ' reach the same line.
                    Dim c1 As New jqCheckBox("Install_" & upd.Key & "1", "", "interfaces", True, False)
                    If IsDownloadPending(upd.LineSource(0).Trim) Then
                        c1.checked = True
                    End If
                    ' The available version from field 3 is shown next to the box.
                    cell.Text = c1.Build & "(" & upd.LineSource(3) & ")"
                End If
            End If
            row.Cells.Add(cell)

            'display plug-in active licensing
            cell = New System.Web.UI.WebControls.TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            ' License status is shown only on the main row; instance rows share the plug-in's
            ' license.
            If InstanceName <> "" Then
                cell.Text = "N/A"
            Else
                ' Access level 1 means the plug-in needs no license.
                If Plug.AccessLevel = 1 Then
                    cell.Text = "Included"
                Else
                    Select Case clsRegister.GetRegistrationStatus(Plug.PluginName, , , Plug.HSOwned)
                        Case Enums.REGISTRATION_MODES.Expired
                            ' An expired license is shown as included while the "hs4" registration
                            ' is in trial, or when the plug-in is loaded remotely; otherwise
                            ' enabling the plug-in obtains a license through postBackProc.
                            If clsRegister.GetRegistrationStatus("hs4") = Enums.REGISTRATION_MODES.Trial Then
                                cell.Text = "Included during Trial"
                            Else
                                If gHSPI.pluginSetting.PluginIsLoadedRemotely(Plug) Then
                                    cell.Text = "Included"
                                Else
                                    cell.Text = "<b>Enable to obtain a license</b>"
                                End If
                            End If
                        Case Enums.REGISTRATION_MODES.Licensed
                            cell.Text = "<b>Licensed</b>"
                            ' A license id of 0 is left out of the text.
                            Dim lic As Integer = clsRegister.GetLicenseID(Plug.PluginName)
                            If lic <> 0 Then
                                cell.Text &= " (License ID " & lic.ToString & ")"
                            End If
                        Case Enums.REGISTRATION_MODES.Trial
                            cell.Text = "<b>Trial with " & clsRegister.DaysLeftOnTrial(Plug.PluginName).ToString & " days left.</b>"
                            Dim rbtn As New jqButton("register_" & x.ToString, "Register Online", PageName, False)
                            rbtn.style = "font-size: .80em !important;"
                            cell.Text &= rbtn.Build
                            ' Access level 3 plug-ins fall back to a reduced version after trial,
                            ' and are shown as running that way when unregistered.
                            If Plug.AccessLevel = 3 Then cell.Text &= "<br><b> Will convert to LITE version after trial."
                        Case Enums.REGISTRATION_MODES.Unregistered
                            cell.Text = "<b>No License or trial expired</b>"
                            Dim rbtn As New jqButton("register_" & x.ToString, "Register Online", PageName, False)
                            rbtn.style = "font-size: .80em !important;"
                            cell.Text &= rbtn.Build
                            If Plug.AccessLevel = 3 Then cell.Text &= "<br><b> Enabled as LITE version."
                        Case Else
                            cell.Text = "Unknown"
                    End Select
                End If
            End If
            row.Cells.Add(cell)

            'plug-in status
            cell = New System.Web.UI.WebControls.TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

            ' Enabled plug-ins get a "plugstatus<x>" div that UpdatePluginStatusDiv rewrites on
            ' each poll tick; disabled ones show static text.
            If Not Plug Is Nothing Then
                If bEnabled Then
                    cell.Text = "<DIV ID=plugstatus" & x.ToString & ">"
                    cell.Text &= PluginStatus(Plug, InstanceName)
                    cell.Text &= "</DIV>"
                Else
                    cell.Text = "Disabled"
                End If
            End If
            row.Cells.Add(cell)
            Return row

        Catch ex As Exception
            Call WriteMon("Error", "In BuildRow: " & ex.Message & "->" & ex.StackTrace)
            ' Returning Nothing lets the caller go on; the exception and stack trace are logged.
            Return Nothing
        End Try

    End Function

#Region "Updater"

    ''' <summary>
    ''' Emits the collapsed top-level updater tab; its content is empty until opening it posts
    ''' slidingtabTopLevel=tab_open, which postBackProc answers with Generate_Updater.
    ''' </summary>
    Private Function updater() As String
        Dim stb As New Text.StringBuilder

        stb.Append("<div id='updater' class='interfaces_table'>" & vbCrLf)
        'Updater
        Dim sliding_tab As New clsJQuery.jqSlidingTab("slidingtabTopLevel", "interfaces", False)
        ' No GET is issued on open or close; loading is driven only by the postback.
        sliding_tab.callGetOnOpenClose = False
        Dim sp1 As New clsJQuery.jqSpinner("Wait", "Wait...", "")
        ' A spinner is the placeholder content until the listing arrives.
        sliding_tab.tab.fa = sp1.Build
        ' The closed and open tab headings each carry their own refresh button ("brefresh" and
        ' "brefresh2"); postBackProc matches both by prefix.
        Dim updatebutton As New jqButton("brefresh", "Update Listing", "interfaces", False)
        updatebutton.toolTip = "Downloads latest update file from update server"
        sliding_tab.tab.tabName.Unselected = "Additional Interfaces" & "&nbsp;&nbsp;&nbsp;" & updatebutton.Build
        Dim updatebutton2 As New jqButton("brefresh2", "Update Listing", "interfaces", False)
        updatebutton2.toolTip = "Downloads latest update file from update server"
        sliding_tab.tab.tabName.Selected = "Additional Interfaces" & "&nbsp;&nbsp;&nbsp;" & updatebutton2.Build
        sliding_tab.tab.ID = "toplevel"
        stb.Append(sliding_tab.Build)

        stb.Append("</div>" & vbCrLf)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Rebuilds the updater listing, pending table and installed table together.
    ''' </summary>
    Private Sub topLevelOpen()

        divToUpdate.Add("slidingtabTopLevel_content", Generate_Updater)
        divToUpdate.Add("pending_updates", Generate_Pending_Download)
        divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table)

    End Sub

    ''' <summary>
    ''' Makes sure the updater is initialised, then starts a background download of the control file
    ''' unless one is already running; callers return at once and learn about the result through
    ''' StatusText, the progress bar and the refresh flags.
    ''' </summary>
    Public Shared Sub StartUpdaterProcess()
        InitUpdater()
        'check for updater to download information file
        SyncLock UpdaterFetchLock
            ' The check and the set happen inside the lock, so two simultaneous requests cannot
            ' both start a thread.
            If Not UpdaterFetchInProgress Then
                UpdaterFetchInProgress = True
                ' The thread name includes the short start time so several runs can be told apart.
                Control_Download_Thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Check_Updater_Lines_Status_and_Download_Proc))
                Control_Download_Thread.Name = "Updater_Control_File_Downloader_" & Now.ToShortTimeString
                Control_Download_Thread.Start()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on the downloader thread: downloads and parses the control file, records an HTML error
    ''' or clears the status, rebuilds colUpdaterLines and raises the flags that make the next poll
    ''' redraw the listing and installed table, then clears UpdaterFetchInProgress.
    ''' </summary>
    Private Shared Sub Check_Updater_Lines_Status_and_Download_Proc()
        'this updates the text in the Updater_Control_Download_Last_Status global variable.  
        'this is expected to be empty if no problem occurred.

        Dim stb As New Text.StringBuilder
        Dim loc_status As String = ""
        ' Set again here as well as in StartUpdaterProcess.
        UpdaterFetchInProgress = True

        Try

            ' Progress restarts at 0 and is marked unsent so the next poll resets the bar.
            ProgressBarValue = 0
            ProgressBarValueValid = True
            StatusText.Add("Downloading control file...")
            ' An empty result means the download and parse succeeded; any other text is the error
            ' to show.
            loc_status = Download_and_Load_Control_File()

            ' On failure the error is wrapped in red bold HTML, stored as the last status and
            ' added to the status log so the poll shows it.
            If Not StringIsNullOrEmpty(loc_status) Then
                stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)
                stb.Append("<b>" & vbCrLf)
                stb.Append("The updater control file failed to be downloaded or parsed.  The error returned is: ")
                stb.Append(loc_status)
                stb.Append("</b>" & vbCrLf)
                stb.Append("</font>" & vbCrLf)

                Updater_Control_Download_Last_Status = stb.ToString
                StatusText.Add(stb.ToString)
                stb.Clear()
                StatusText_New = True
                Control_Last_Downloaded = Now
            Else
                'we have updater lines to display.  Clear the status text...
                StatusText.Clear()
                ' Success clears the error text and prepares the pending-download state.
                StatusText_New = True
                Updater_Control_Download_Last_Status = ""
                Control_Last_Downloaded = Now
                UpdaterPrepForUpdates()
            End If
            ' Repeats the clearing of the error text when the load succeeded.
            If StringIsNullOrEmpty(loc_status) Then Updater_Control_Download_Last_Status = ""

            ' The collection is recreated if it was ever set to Nothing.
            If colUpdaterLines Is Nothing Then
                colUpdaterLines = New SortedList
            End If

            ' The listing is rebuilt even after a failed download, from whatever control-file
            ' lines are currently held.
            BuildUpdaterPage_Load_Updater_Lines_to_Collection()
            ' These flags make the next postback redraw the listing and installed table from the
            ' new collection.
            RefreshUpdater = True
            ProgressBarValue = 100
            ProgressBarValueValid = True
            ' The installed table is redrawn because its Update column depends on the freshly
            ' parsed versions.
            RefeshInstalledInterfacesTable = True

            StatusText.Add("Done processing update information.")

        Catch ex As Exception
            WriteMon("Error", "Processing update information: " & ex.Message)
            Updater_Control_Download_Last_Status = ex.Message
            AddStatusText("Error processing update information: " & ex.Message, "#FF0000")
        End Try

        ' Outside the Try and after a catch-all Catch, so it is cleared on every path and a later
        ' refresh can start a new download.
        UpdaterFetchInProgress = False

    End Sub

    ''' <summary>
    ''' Returns the first loaded line whose field 12 matches the plug-in name, ignoring case, or
    ''' Nothing; lines too short to have field 12 are skipped.
    ''' </summary>
    Public Shared Function GetPluginUline(ByVal plugin_name As String) As clsUpdaterLine
        Try
            Dim pUL As clsUpdaterLine = Nothing
            For i As Integer = 0 To colUpdaterLines.Count - 1
                pUL = colUpdaterLines.GetByIndex(i)
                Try
                    ' Each line is checked inside its own Try so one short line does not end the
                    ' search.
                    If pUL.LineSource(12).ToLower = plugin_name.ToLower Then
                        Return pUL
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the first line whose field 1 equals the file name, ignoring case, and returns it only
    ''' if CompareFileVersion(installed, available) returns -1; otherwise it returns Nothing without
    ''' looking at later lines for the same file.
    ''' </summary>
    Public Shared Function CheckUpdateAvailable(ByVal filename As String, ByVal version As String) As clsUpdaterLine
        Try
            Dim pUL As clsUpdaterLine = Nothing
            For i As Integer = 0 To colUpdaterLines.Count - 1
                pUL = colUpdaterLines.GetByIndex(i)
                Try
                    ' Per-line exceptions, for example a line with fewer than four fields, skip
                    ' that line and continue.
                    If pUL.LineSource(1).ToLower = filename.ToLower Then
                        If CompareFileVersion(version, pUL.LineSource(3)) = -1 Then
                            Return pUL
                        Else
                            Return Nothing
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks a line up by the trimmed file name stored at parse time, ignoring case; Nothing when
    ''' no line matches.
    ''' </summary>
    Private Function GetULineByFilename(ByVal filename As String) As clsUpdaterLine
        Dim pUL As clsUpdaterLine = Nothing
        For i As Integer = 0 To colUpdaterLines.Count - 1
            pUL = colUpdaterLines.GetByIndex(i)
            If pUL.filename.ToLower = filename.ToLower Then
                Return pUL
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts newValue at insertIndex, growing the array by one. Example: {a,b,c} with index 1 and
    ''' x becomes {a,x,b,c}: the array is resized to four slots, c and b are shifted one place right
    ''' starting from the end, then x is written into slot 1.
    ''' </summary>
    Private Shared Sub InsertArrayElement(Of T)(ByRef sourceArray() As T, ByVal insertIndex As Integer, ByVal newValue As T)

        ' Validate insertIndex, and clip insertIndex if needed:
        If insertIndex < 0 Then insertIndex = 0
        ' Out-of-range indexes are clipped to 0 or to Length, so a large index appends at the end.
        If insertIndex > sourceArray.Length Then insertIndex = sourceArray.Length

        ' Increment dimension of sourceArray:
        '    w/ Preserve keyword to maintain current array data
        ReDim Preserve sourceArray(sourceArray.Length)

        ' Start w/ last element and shift elements which follow insertion point:
        For ndx As Integer = sourceArray.Length - 2 To insertIndex Step -1
            ' Shifting runs from the end backwards so no element is overwritten before it has been
            ' copied.
            sourceArray(ndx + 1) = sourceArray(ndx)
        Next ndx

        ' Insert new element:
        sourceArray(insertIndex) = newValue

    End Sub

    ''' <summary>
    ''' Appends a status line, wrapped in a font tag when a color is given; empty text is ignored.
    ''' </summary>
    Friend Shared Sub AddStatusText(s As String, Color As String)
        If Not StringIsNullOrEmpty(s) Then
            If StringIsNullOrEmpty(Color) Then
                StatusText.Add(s)
            Else
                StatusText.Add(Web_UI_Util.HTML_StartFont(Color) & s & "</font>")
            End If
            StatusText_New = True
        End If
    End Sub

    ''' <summary>
    ''' True only when the control-file lines array exists and has at least one entry.
    ''' </summary>
    Private Shared Function GotUpdaterLines() As Boolean
        Dim bNone As Boolean = False
        If UpdatesFileLines Is Nothing Then
            bNone = True
        Else
            If UpdatesFileLines.Count < 1 Then
                bNone = True
            End If
        End If
        Return Not bNone
    End Function

    ''' <summary>
    ''' Builds the pending-downloads table from lines flagged IsDownloadPending, each with a Remove
    ''' button, ending with either a Download and Install button or a "nothing pending" row.
    ''' </summary>
    Private Shared Function Generate_Pending_Download() As String
        If colUpdaterLines Is Nothing Then Return "No information is available to display."
        If colUpdaterLines.Count < 1 Then Return "No information is available to display."

        Dim sb As New Text.StringBuilder
        Dim pUL As clsUpdaterLine = Nothing
        Dim bAny As Boolean = False
        Dim bInst As Boolean = False
        Dim bRefresh As Boolean = False

        ' A missing download list is created so the Remove and Install handlers always have a list
        ' to work on.
        If DownloadParts Is Nothing Then DownloadParts = New List(Of UpdaterUtils.DownloadPart)

        'TABLE TITLE
        sb.Append(HTML_StartTable(0, 0, 100) & vbCrLf) 'main title table
        sb.Append(HTML_StartRow() & vbCrLf)

        sb.Append(HTML_StartCell("tablepending",  , HTML_Align.CENTER) & vbCrLf)
        sb.Append("Pending Updates/Installs")
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("tablepending",  , HTML_Align.CENTER) & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        'COL Names
        sb.Append(HTML_StartRow() & vbCrLf)

        sb.Append(HTML_StartCell("tablecolumn",  , HTML_Align.CENTER) & vbCrLf)
        sb.Append("Package")
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("tablecolumn",  , HTML_Align.LEFT) & vbCrLf)
        sb.Append("Actions")
        sb.Append("</td>" & vbCrLf)

        sb.Append("</tr>" & vbCrLf & vbCrLf) 'end row

        'first pass, refresh is out of date install file.  if not, display what is pending to be displayed
        'second pass, get information to display for any pending donwnloads

        Dim Q As Integer
        ' Lines are listed in key order, which is control-file order.
        For Q = 0 To colUpdaterLines.Count - 1
            pUL = colUpdaterLines.GetByIndex(Q)
            If Not pUL Is Nothing Then
                ' Invalid lines, lines without fields, without key or without a name cannot be
                ' matched to a download part, so they are skipped.
                If pUL.Invalid Then Continue For
                If pUL.LineSource Is Nothing Then Continue For
                If StringIsNullOrEmpty(pUL.Key) Then Continue For
                If StringIsNullOrEmpty(pUL.LineSource(0)) Then Continue For

                If bInst Then
                    pUL.IsDownloadPending = IsDownloadPending(pUL.LineSource(0))
                End If

                ' The flag, not DownloadParts, decides which lines appear; the Install and Remove
                ' handlers keep both in step.
                If pUL.IsDownloadPending Then
                    bAny = True
                    If Not bRefresh Then
                        bRefresh = True
                    End If

                    sb.Append(HTML_StartRow() & vbCrLf)

                    sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT) & vbCrLf)
                    sb.Append(pUL.LineSource(0) & vbCrLf)
                    sb.Append("</td>" & vbCrLf)

                    sb.Append(HTML_StartCell("tablecell",  , HTML_Align.CENTER) & vbCrLf)
                    ' Button id "Remove_U" plus the key, e.g. "Remove_UU0012", is what
                    ' postBackProc cuts back to "U0012".
                    Dim btn As New jqButton("Remove_U" & pUL.Key, "Remove", "interfaces", False)
                    sb.Append(btn.Build)
                    sb.Append("</td>" & vbCrLf)

                    sb.Append("</tr>" & vbCrLf & vbCrLf) 'end row
                End If

            End If
        Next

        ' With nothing pending only a spanning message is shown, and no download button is
        ' offered.
        If Not bAny Then 'no downloads pending
            sb.Append(HTML_StartRow() & vbCrLf)
            sb.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.LEFT, True) & vbCrLf)
            sb.Append("No packages are waiting to be downloaded at this time." & vbCrLf)
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)

        Else
            ' The single "Start_Download" button starts downloading all pending packages at once.
            sb.Append(HTML_StartRow() & vbCrLf)
            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT) & vbCrLf)
            Dim btn As New jqButton("Start_Download", "Download and Install", "interfaces", False)
            sb.Append(btn.Build)
            sb.Append("</td>" & vbCrLf)
            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT) & vbCrLf)
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)
        End If
        sb.Append("</table>" & vbCrLf & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Produces the full updater tab content: the pending table, featured products, then one
    ''' sliding tab per main header containing nested tabs per sub-category; returns a red wait
    ''' message while no lines are loaded.
    ''' </summary>
    Private Shared Function Generate_Updater() As String

        Dim sb As New Text.StringBuilder
        Dim pUL As clsUpdaterLine = Nothing 'updater line from downloaded 

        Dim bNone As Boolean = False
        If colUpdaterLines Is Nothing Then
            bNone = True
        Else
            If colUpdaterLines.Count < 1 Then
                bNone = True
            End If
        End If

        ' An empty collection usually means the download thread has not finished; RefreshUpdater
        ' will redraw once it has.
        If bNone Then
            sb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)
            sb.Append("Please wait for the updater control file failed to be downloaded or parsed.<br>" & vbCrLf & vbCrLf)
            sb.Append("</font>" & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)
            Return sb.ToString
        End If

        sb.Append("<br>" & vbCrLf & vbCrLf)

        '###################################################################

        sb.Append(FormStart("Updater_Form", "Updater_Form") & vbCrLf)

        Dim curheader As Integer = -1
        Dim added_header_sliding_tab As Boolean = False
        Dim iCounterLines As Integer = -1

        'UPTODATE_TABLE
        sb.Append(DivStart("pending_updates", ""))
        ' The pending table gets its own "pending_updates" div so it can be redrawn alone after
        ' Install or Remove clicks.
        sb.Append(Generate_Pending_Download())
        sb.Append(DivEnd)

        sb.Append("<hr noshade>")

        '##################################################################
        sb.Append(DivStart("featured_products", ""))
        ' Featured products HTML is fetched from the update server on every call; a failed fetch
        ' leaves the div empty.
        sb.Append(Generate_Featured_Products)
        sb.Append(DivEnd)

        '##################################################################

        Dim loop_lines As Integer
        'now loop all of the lines, displaying headers and sub-headers as we go
        For loop_lines = 0 To colUpdaterLines.Count - 1
            pUL = colUpdaterLines.GetByIndex(loop_lines)
            If pUL Is Nothing Then Continue For
            ' Lines with neither a main header nor a sub-category do not appear in the tabbed
            ' listing.
            If StringIsNullOrEmpty(pUL.STDHeader) And StringIsNullOrEmpty(pUL.SubCatHeader) Then Continue For
            iCounterLines += 1

            ' Header ids increase through the file and the list is in file order, so each header's
            ' lines form one run and each header tab is emitted once when the id changes.
            If pUL.STDHeaderID <> curheader Then

                curheader = pUL.STDHeaderID

                Try
                    sb.Append(Generate_Updater_HeadTab(curheader))
                Catch ex As Exception
                    WriteMon("Updater Error", "Generate_Updater: " & ex.Message)
                End Try

                added_header_sliding_tab = True

            End If
        Next

        ' When no line passed the filter, content for header id -1 (lines before the first main
        ' header) is emitted without a tab.
        If Not added_header_sliding_tab Then
            sb.Append(Generate_Updater_HeadTab_Content(-1) & vbCrLf)
        End If

        sb.Append(FormEnd() & vbCrLf)

        ' Marks that the listing HTML has been produced since the last full page load.
        LoadedUpdaterSlidingTab = True
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Returns the featured-products HTML fetched over HTTP on port 80, or an empty string after
    ''' logging if the request throws.
    ''' </summary>
    Private Shared Function Generate_Featured_Products() As String
        Dim sFeatured As String
        Try
            sFeatured = UpdaterGetURL("updater.vendor.example", "/updates3/featured.html", False, 80)
        Catch ex As Exception
            WriteMon("Error", "Getting featured products: " & ex.Message)
            Return ""
        End Try
        Return sFeatured
    End Function

    ''' <summary>
    ''' Builds one collapsible tab titled with the main header's name, whose content lists its
    ''' sub-category tabs; returns an error text for a negative id or empty collection, and an empty
    ''' string if no line belongs to the header.
    ''' </summary>
    Private Shared Function Generate_Updater_HeadTab(iHeader As Integer) As String

        Dim sb As New Text.StringBuilder
        Dim pUL As clsUpdaterLine = Nothing

        ' Negative ids never get a tab; Generate_Updater only passes -1 to the content builder
        ' directly.
        If iHeader < 0 Then Return "Invalid Header ID passed to Generate Updater HeadTab"

        Dim bErr As Boolean = False
        If colUpdaterLines Is Nothing Then
            bErr = True
        Else
            If colUpdaterLines.Count < 1 Then bErr = True
        End If

        If bErr Then
            Return "No Data Generate_Updater_HeadTab " & iHeader.ToString
        End If

        Dim pSL As clsJQuery.jqSlidingTab = Nothing
        Dim sName As String = ""
        Dim bAny As Boolean = False

        For loop_lines = 0 To colUpdaterLines.Count - 1
            pUL = colUpdaterLines.GetByIndex(loop_lines)
            If pUL Is Nothing Then Continue For
            ' A line counts only if it has both a main header and a sub-category.
            If StringIsNullOrEmpty(pUL.STDHeader) Or StringIsNullOrEmpty(pUL.SubCatHeader) Then Continue For

            If pUL.STDHeaderID = iHeader Then
                ' The tab is created from the first matching line, which supplies its title.
                If Not bAny Then
                    bAny = True
                    pSL = New clsJQuery.jqSlidingTab("Header_" & iHeader.ToString, "interfaces", False)
                    pSL.callGetOnOpenClose = False
                    sName = ""
                    sName &= pUL.STDHeader
                    pSL.tab.ID = "Tab_Header_" & iHeader.ToString
                    pSL.tab.name = "Tab Header " & iHeader.ToString
                    pSL.tab.tabName.Unselected = sName
                End If

                'now get content for this tab
                Try
                    ' Content is assigned again for every matching line; the last assignment is
                    ' what Build renders.
                    pSL.tab.fa = Generate_Updater_HeadTab_Content(iHeader) & vbCrLf
                Catch ex As Exception
                    WriteMon("Updater Error", "Generate_Updater_HeadTab: " & ex.Message)
                End Try

            End If

        Next

        ' No tab is emitted when the header has no qualifying lines.
        If bAny Then
            sb.Append(pSL.Build & vbCrLf)
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Emits one sub-category tab for each distinct sub-category id met under the header, in file
    ''' order.
    ''' </summary>
    Private Shared Function Generate_Updater_HeadTab_Content(iHeader As Integer) As String

        Dim sb As New Text.StringBuilder
        Dim pUL As clsUpdaterLine = Nothing

        Dim bErr As Boolean = False
        If colUpdaterLines Is Nothing Then
            bErr = True
        Else
            If colUpdaterLines.Count < 1 Then bErr = True
        End If

        If bErr Then
            Return "No Data Generate_Updater_HeadTab_Content " & iHeader.ToString
        End If

        ' Tracks the last sub-category so consecutive lines of the same one produce only one tab.
        Dim LastHead As Integer = -1

        For loop_lines = 0 To colUpdaterLines.Count - 1
            pUL = colUpdaterLines.GetByIndex(loop_lines)
            If pUL Is Nothing Then Continue For
            If StringIsNullOrEmpty(pUL.SubCatHeader) Then Continue For

            If pUL.STDHeaderID = iHeader Then
                ' Sub-category ids also increase through the file, so a change of id means a new
                ' sub-category has started.
                If pUL.SubCatHeaderID <> LastHead Then
                    LastHead = pUL.SubCatHeaderID
                    Try
                        sb.Append(Generate_Updater_SubTab(LastHead))
                    Catch ex As Exception
                        WriteMon("Updater Error", "Generate_Updater_HeadTab_Content: " & ex.Message)
                    End Try
                End If
            End If

        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the collapsible tab for one sub-category from the first line carrying that id, with
    ''' the package table as its content.
    ''' </summary>
    Private Shared Function Generate_Updater_SubTab(iSubHead As Integer) As String

        Dim sb As New Text.StringBuilder
        Dim pUL As clsUpdaterLine = Nothing

        If iSubHead < 0 Then Return "Invalid Sub-Header ID passed to Generate Updater SubTab"

        Dim bErr As Boolean = False
        If colUpdaterLines Is Nothing Then
            bErr = True
        Else
            If colUpdaterLines.Count < 1 Then bErr = True
        End If

        If bErr Then
            Return "No Data Generate_Updater_SubTab " & iSubHead.ToString
        End If

        Dim pSL As clsJQuery.jqSlidingTab = Nothing
        Dim sName As String = ""

        For loop_lines = 0 To colUpdaterLines.Count - 1
            pUL = colUpdaterLines.GetByIndex(loop_lines)
            If pUL Is Nothing Then Continue For
            If StringIsNullOrEmpty(pUL.SubCatHeader) Then Continue For
            ' The first matching line supplies the title; the content builder then collects all
            ' lines of the sub-category.
            If pUL.SubCatHeaderID = iSubHead Then
                'sliding tab - non AJAXed
                pSL = New clsJQuery.jqSlidingTab("SubCat_" & iSubHead.ToString, "interfaces", False)
                pSL.callGetOnOpenClose = False
                sName = ""
                sName &= pUL.SubCatHeader
                pSL.tab.ID = "Tab_SubCat_" & iSubHead.ToString
                pSL.tab.name = "Tab SubCat " & iSubHead.ToString
                pSL.tab.tabName.Unselected = sName
                Try
                    pSL.tab.fa = Generate_Updater_SubTab_Content(iSubHead)
                Catch ex As Exception
                    WriteMon("Updater Error", "Generate_Updater_SubTab: " & ex.Message)
                End Try
                ' One tab per sub-category, so the search stops at the first match.
                Exit For
            End If
        Next
        If Not pSL Is Nothing Then
            sb.Append(pSL.Build & vbCrLf)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the package table for one sub-category: a heading row followed by one row per line,
    ''' each row holding the install checkbox, icon, name and the cells pre-rendered at parse time.
    ''' </summary>
    Private Shared Function Generate_Updater_SubTab_Content(iSubHead As Integer) As String

        Dim sb As New Text.StringBuilder
        Dim pUL As clsUpdaterLine = Nothing
        If iSubHead < 0 Then Return "Invalid Sub-Header ID passed to Generate Updater SubTab/Content"

        Dim bErr As Boolean = False
        If colUpdaterLines Is Nothing Then
            bErr = True
        Else
            If colUpdaterLines.Count < 1 Then bErr = True
        End If

        If bErr Then
            Return "No Data Generate_Updater_SubTab_Content " & iSubHead.ToString
        End If


        Dim bHaveTableStarted As Boolean = False
        For loop_lines = 0 To colUpdaterLines.Count - 1
            pUL = colUpdaterLines.GetByIndex(loop_lines)
            If pUL Is Nothing Then Continue For
            If StringIsNullOrEmpty(pUL.SubCatHeader) Then Continue For
            If pUL.LineSource Is Nothing Then Continue For
            If StringIsNullOrEmpty(pUL.LineSource(0)) Then Continue For
            If StringIsNullOrEmpty(pUL.Key) Then Continue For

            If pUL.SubCatHeaderID = iSubHead Then

                ' Invalid placeholder lines are shown regardless of edition so the user sees the
                ' parse or wait message.
                If pUL.Invalid = True OrElse ValidForProduct(pUL.ProductMask) = True Then 'display line
                    '##########################################################################
                    'This is where the line in the control file exists, in relevant column order.
                    '"Execute File","Version","Update Type","CPU Platform","File Size",
                    '"Build Date","property_status","property_location1",
                    '"property_location2","scripts_status","scripts_location1","scripts_location2"
                    '"HTM_file_to_show"

                    If bHaveTableStarted = False Then
                        'start new table
                        bHaveTableStarted = True
                        sb.Append(HTML_StartTable(0, 0, 100) & vbCrLf)
                        sb.Append(BuildUpdaterPage_Updater_Column_Headings() & vbCrLf)
                    End If

                    Try
                        sb.Append(HTML_StartRow() & vbCrLf)
                        ' The row id "ULine_<key>" is the target postBackProc uses to redraw a
                        ' single line.
                        sb.Append("<tr id='ULine_" & pUL.Key & "'>" & vbCrLf)
                        sb.Append(BuildUpdaterPage_Render_Control_Line_Checkbox(pUL.Key, pUL.LineSource, pUL.rcol) &
                                  BuildUpdaterPage_Render_Name(pUL.LineSource, pUL.rcol) &
                                  pUL.RestOfLine & vbCrLf)
                        sb.Append("</tr>" & vbCrLf & vbCrLf)
                    Catch ex As Exception
                        WriteMon("Updater Error", "Generate_Updater_SubTab_Content: " & ex.Message)
                    End Try
                    '###########################################################################
                End If
            End If
        Next

        ' The closing tag is emitted only if a table was started, so an empty sub-category
        ' produces no markup.
        If bHaveTableStarted Then
            'end table for this header
            sb.Append("</table>" & vbCrLf & vbCrLf)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Heading row for a package table; its eight cells line up with the checkbox, icon, name and
    ''' five RestOfLine cells of each row.
    ''' </summary>
    Private Shared Function BuildUpdaterPage_Updater_Column_Headings() As String
        Dim sb As New Text.StringBuilder

        sb.Append(HTML_StartRow() & vbCrLf)

        sb.Append(HTML_StartCell("updatertable",  , HTML_Align.LEFT) & vbCrLf)
        sb.Append("Install" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable",  , HTML_Align.LEFT) & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable",  , HTML_Align.LEFT, , 20) & vbCrLf)
        sb.Append("Name" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable",  , HTML_Align.LEFT) & vbCrLf)
        sb.Append("Type" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable",  , HTML_Align.LEFT, , , ) & vbCrLf)
        sb.Append("Installed" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable",  , HTML_Align.LEFT, , , ) & vbCrLf)
        sb.Append("Available" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable",  , HTML_Align.LEFT, , , ) & vbCrLf)
        sb.Append("Cost" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable",  , HTML_Align.LEFT, , , ) & vbCrLf)
        sb.Append("Provider" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append("</tr>" & vbCrLf & vbCrLf) 'end the row
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Decides whether a product mask applies to the running edition. Example: mask 17 on the
    ''' "standard" edition passes (bit 1 and bit 16 set); mask 1 fails there because bit 16 is
    ''' clear; mask 18 on an edition other than the two named ones passes through bit 2 and bit 16.
    ''' </summary>
    Friend Shared Function ValidForProduct(ByVal product As Integer) As Boolean
        Dim bIsValid As Boolean = False

        ' The edition string is compared trimmed and lower-case, so stored case and spaces do not
        ' matter.
        If UpdaterUtils.Edition.Trim.ToLower = "standard" Then 'standard is not web, free, lite or pro
            If (product And 1) = 1 Then bIsValid = True 'check standard (value 1)
        ElseIf UpdaterUtils.Edition.Trim.ToLower = "hometroller" Then
            If (product And 8) = 8 Then bIsValid = True 'check hometroller
        ElseIf (product And 2) = 2 Then 'check pro/lite
            bIsValid = True
        End If

        'check web
        If (product And 16) <> 16 Then
            ' Bit 16 is required for every edition; without it the line is hidden whatever the
            ' edition bits say.
            bIsValid = False 'check webonly  (if not hidden)
        End If

        Return bIsValid

    End Function

    ''' <summary>
    ''' Parses the downloaded control-file lines into colUpdaterLines: "%" lines set the current
    ''' main header or sub-category, a "%&lt;HS ...&gt;" tag can make the line a sub-category or set
    ''' the cart link, lines beginning with two apostrophes hold a note for a later waiting message,
    ''' and product lines valid for this edition are stored with their rendered cells.
    ''' </summary>
    Friend Shared Sub BuildUpdaterPage_Load_Updater_Lines_to_Collection()

        Dim parts() As String = Nothing
        Dim puL As clsUpdaterLine = Nothing

        Dim STDheader As String = ""
        Dim STDHeaderID As Integer = -1
        Dim SubCatHeader As String = ""
        ' Sub-category ids start at 1 so the first sub-category gets 2; main header ids start at
        ' -1 so the first gets 0.
        Dim SubCatHeaderID As Integer = 1
        Dim rest_no_name As String = ""
        Dim header_type As String = ""
        Dim rcol As Boolean
        Dim key As String = ""

        If colUpdaterLines Is Nothing Then
            colUpdaterLines = New SortedList
        End If

        ' The collection is emptied before the early exits below, so too short a file leaves the
        ' listing empty rather than stale.
        colUpdaterLines.Clear()


        If UpdatesFileLines Is Nothing Then Exit Sub
        ' At least four lines are required; parsing starts at index 2, so the first two lines are
        ' never read as packages.
        If UpdatesFileLines.Length < 4 Then Exit Sub

        Dim w As clsJQuery.jqSpinner = New clsJQuery.jqSpinner("ServerWait", "Waiting for Server...", "")
        Dim st As String = ""
        ' The loop index becomes part of the key, so keys match line positions in the file and
        ' skipped blank lines leave gaps.
        For loop_lines = 2 To UBound(UpdatesFileLines)
            If StringIsNullOrEmpty(UpdatesFileLines(loop_lines)) Then Continue For

            ' Four-digit padding, e.g. 7 becomes "U0007", keeps the SortedList in file order and
            ' every key exactly five characters for the postback handlers.
            key = "U" & loop_lines.ToString("0000")

            rest_no_name = ""
            header_type = ""
            puL = New clsUpdaterLine
            puL.RawLine = UpdatesFileLines(loop_lines)
            parts = Split(UpdatesFileLines(loop_lines), ",")
            ' A non-header line with fewer than ten comma fields cannot be rendered, so its fields
            ' are replaced by a placeholder record and it is marked Invalid.
            If UBound(parts) < 9 And Not UpdatesFileLines(loop_lines).TrimStart.StartsWith("%") Then 'invalid formatted line
                ' A line starting with "@" becomes a spinner row whose message is prefixed by any
                ' note kept from a preceding two-apostrophe line.
                If parts(0).StartsWith("@") Then
                    puL.Invalid = True
                    If st <> "" Then
                        w.Message = st & " Waiting for Server..."
                    Else
                        w.Message = "Waiting for Server..."
                    End If
                    ' The placeholder supplies values for every field the renderers read, with the
                    ' spinner HTML as the name.
                    parts = (w.Build & ",,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,incorrectformat.htm").Split(",")
                Else
                    puL.Invalid = True
                    parts = "Plug-in information is not formatted correctly,,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,incorrectformat.htm".Split(",")
                End If
                ' The kept note is used once and then cleared.
                st = ""
            Else
                puL.Invalid = False
            End If

            'STD HEADER OR SUB CAT
            If UpdatesFileLines(loop_lines).Trim.StartsWith("%") Then 'this is a STD HEADER Or SUBCAT
                ' By default a "%" line is a main header whose title is everything after the "%".
                rest_no_name = Mid(UpdatesFileLines(loop_lines).Trim, 2)
                header_type = "STD" 'tagged for processing

                ' "%<HS " followed later by ">" starts a directive tag; without a recognised type
                ' the line sets no header at all.
                If Mid(UpdatesFileLines(loop_lines).TrimStart.ToUpper, 2, 4) = "<HS " And InStr(UpdatesFileLines(loop_lines), ">") > 0 Then
                    header_type = ""
                    ' For "%<HS type=subcat>Lighting" the "<" is at position 2 and ">" at 17, so
                    ' the tag text from position 6 with length 11 is "type=subcat".
                    Dim stag As String = Mid(UpdatesFileLines(loop_lines).Trim, 6, InStr(UpdatesFileLines(loop_lines).Trim, ">") - 6)
                    ' The title is the text after ">", e.g. "Lighting".
                    rest_no_name = Mid(UpdatesFileLines(loop_lines).Trim, InStr(UpdatesFileLines(loop_lines).Trim, ">") + 1)

                    If stag.Trim <> "" Then
                        'v4.1.6.0 - there maybe other direcives in the future. ';' is the directive seperator, 
                        'v4.2.0.0 - a type directive can be added to a category line and if it equals SubCat it will become a SubCat
                        '   if something else, it will ignore that value (for now).  Only scripts:cart=<publisher provided url> will display
                        '   a Buy Now for that script
                        Dim kvpair As String

                        ' Directives are separated by ";" and written key=value; keys and values
                        ' are compared trimmed and upper-case, and only TYPE is acted on.
                        For Each kvpair In stag.Split(";")
                            If InStr(kvpair, "=") Then
                                Dim kvparts() As String = kvpair.Trim.Split("=")
                                Dim k As String = kvparts(0).Trim.ToUpper
                                If k = "TYPE" Then
                                    Dim v As String = kvparts(1).Trim.ToUpper
                                    If v = "SUBCAT" Then
                                        header_type = "SUBCAT"
                                    ElseIf v = "CARTURL" Then
                                        ' For type=carturl the rest of the line after ">" becomes
                                        ' the shared cart template, and the line adds no header.
                                        Cart_URL = Mid(UpdatesFileLines(loop_lines).Trim, InStr(UpdatesFileLines(loop_lines).Trim, ">") + 1)
                                        header_type = ""
                                    End If
                                End If
                            End If

                        Next

                    End If
                End If

                ' Only recognised header lines change the current header; each new one increments
                ' its id and later product lines inherit the current name and id.
                If header_type <> "" Then
                    If header_type = "STD" Then
                        ' A new main header does not reset the sub-category, so lines after it
                        ' keep the previous sub-category until a new one appears.
                        STDHeaderID += 1
                        STDheader = rest_no_name
                    ElseIf header_type = "SUBCAT" Then
                        SubCatHeaderID += 1
                        SubCatHeader = rest_no_name
                    End If
                End If

            Else 'this is a regular line in the control file
                ' Two apostrophes mark a note line: its text is kept for the next "@" waiting row
                ' and the line is not stored.
                If UpdatesFileLines(loop_lines).Trim.StartsWith("''") Then
                    st = UpdatesFileLines(loop_lines).Trim.Substring(2)
                Else

                    Dim iProd As Integer
                    'updater line for a product
                    Try
                        ' Val reads the leading number from field 4; a value that cannot convert
                        ' leaves iProd at its previous value, 0 on the first pass.
                        iProd = Convert.ToInt32(Val(parts(4).Trim)) '4 is the product line
                    Catch ex As Exception
                    End Try

                    puL.ProductMask = iProd

                    ' Lines for other editions are never stored, so keys of hidden lines do not
                    ' exist in the collection.
                    If ValidForProduct(iProd) Then
                        puL.IsDownloadPending = IsDownloadPending(parts(0).Trim)
                        ' The background toggle is captured before rendering, because the render
                        ' call below flips it through ByRef.
                        puL.rcol = rcol
                        ' The type, installed version, available version, cost and provider cells
                        ' are rendered once here and reused for every later redraw of the row.
                        puL.RestOfLine = BuildUpdaterPage_Render_Control_Line(parts, rcol)
                        puL.Key = key
                        puL.STDHeader = STDheader
                        puL.STDHeaderID = STDHeaderID
                        puL.SubCatHeader = SubCatHeader
                        puL.SubCatHeaderID = SubCatHeaderID
                        puL.Index = loop_lines
                        puL.LineSource = parts
                        puL.filename = parts(1).Trim
                        puL.version = parts(3).Trim
                        ' Add throws on a duplicate key; keys are unique because each comes from a
                        ' different line index.
                        colUpdaterLines.Add(key, puL)
                    End If

                End If


            End If

        Next

    End Sub

    ''' <summary>
    ''' Renders the first two cells of an updater row: the install checkbox ("Install_&lt;key&gt;",
    ''' checked when a download is pending) or "Pending Install" text, then the package icon. An
    ''' empty key returns an error text instead of cells.
    ''' </summary>
    Public Shared Function BuildUpdaterPage_Render_Control_Line_Checkbox(ByVal Item_Key As String,
                                                                ByRef item_parts() As String,
                                                                ByRef rcol As Boolean) As String
        Dim sb As New Text.StringBuilder

        Dim result As Boolean

        If String.IsNullOrEmpty(Item_Key) Then
            Return "Invalid Item Key Provided to the render procedure."
        End If

        Try
            'first the checkbox ---------------------------------------------
            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT, , , "style='border-style:solid;'") & vbCrLf)

            If result = True Then 'EOL
                sb.Append(AddNBSP(2) & vbCrLf)
            Else
                ' A package already waiting to install shows text so it cannot be queued again.
                If IsPendingInstall(item_parts(0).Trim) Then
                    sb.Append("Pending Install" & vbCrLf)
                Else
                    ' The checkbox id carries the five-character key that the Install_U handler
                    ' cuts back out.
                    Dim cb As New jqCheckBox("Install_" & Item_Key, "", "interfaces", True, False)
                    If IsDownloadPending(item_parts(0).Trim) Then
                        cb.checked = True
                    End If
                    sb.Append(cb.Build)
                End If
            End If

            sb.Append("</td>" & vbCrLf)

            Dim icon_url As String = ""

            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT, , , "style='border-style:solid;'") & vbCrLf)
            ' Field 13 is used as the icon only when present and starting with "http:"; otherwise
            ' a fixed blank icon from the update server is shown.
            If UBound(item_parts) < 13 Then
                icon_url = "http://updater.vendor.example/Updates3/icons/blank.gif"
            Else
                If Not item_parts(13).Trim.Length = 0 Then
                    ' The scheme test is case-insensitive on the trimmed field.
                    If item_parts(13).Trim.ToLower.StartsWith("http:") Then
                        icon_url = item_parts(13).Trim
                    Else
                        icon_url = "http://updater.vendor.example/Updates3/icons/blank.gif"
                    End If
                Else
                    icon_url = "http://updater.vendor.example/Updates3/icons/blank.gif"
                End If
            End If
            ' With a URL always chosen above, the image tag branch is the one taken.
            If Not StringIsNullOrEmpty(icon_url) Then
                sb.Append("<img src='" & icon_url & "'  style='border-width:0px;height:32px;width:32px;' />")
            Else
                sb.Append("&nbsp;" & vbCrLf)
            End If
            sb.Append("</td>" & vbCrLf) 'left form of the cell

        Catch ex As Exception
            WriteMon("Error", "Render_Control_Line at " & Erl.ToString & " Ex=" & ex.Message)
        End Try

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Renders the name cell from field 0, adding a "Release Info" link when a field 14 exists.
    ''' </summary>
    Public Shared Function BuildUpdaterPage_Render_Name(ByRef item_parts() As String,
                                                                ByRef rcol As Boolean) As String
        Dim sb As New Text.StringBuilder

        sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT, , , "style='border-style:solid;'") & vbCrLf)

        sb.Append("<style=""font-family:Verdana;font-size:10pt;"">")
        ' Field 0 doubles as the download match key, so the shown name is the same text the
        ' pending-download code compares.
        sb.Append(item_parts(0).Trim) 'this is the name column

        sb.Append("<br>" & vbCrLf & vbCrLf)
        ' Needs at least fifteen fields for the link.
        If UBound(item_parts) >= 14 Then
            sb.Append("<a href='" & item_parts(14) & "' rel='#overlay' target='_blank' >Release Info")
            sb.Append("</a>")
        End If

        sb.Append("</td>" & vbCrLf) 'right form of the name cell


        Return sb.ToString
    End Function

    ''' <summary>
    ''' Renders the five trailing cells of an updater row (type, installed version, available
    ''' version, cost with an optional buy link, provider) and flips rcol for the next row.
    ''' </summary>
    Private Shared Function BuildUpdaterPage_Render_Control_Line(ByRef item_parts() As String,
                                                                ByRef rcol As Boolean) As String
        Dim sb As New Text.StringBuilder

        Dim product_id As String = ""
        Dim file_version As String = ""
        Dim plug_auth As String = ""
        Dim plug_product As String = ""
        Dim plug_file As String = ""

        Try
            product_id = ""
            ' Field 15, when present, is the product id inserted into the cart link.
            If UBound(item_parts) >= 15 Then
                product_id = item_parts(15).Trim
            Else
                product_id = ""
            End If
        Catch ex As Exception
            product_id = ""
        End Try

        Try

            file_version = item_parts(3)
            If StringIsNullOrEmpty(file_version) Then file_version = ""

            plug_product = item_parts(9).Trim
            ' Types "5" and "3" get their installed version from the scripts folder by package
            ' name; every other type reads the version of the file named in field 1 under the
            ' program path.
            If plug_product = "5" Or plug_product = "3" Then 'script
                plug_auth = GetScriptsVersion(FixPath(gExePath), item_parts(0).Trim)
            Else
                plug_auth = GetFileVersion(FixPath(gExePath & "\" & item_parts(1).Trim))
            End If
            If StringIsNullOrEmpty(plug_auth) Then plug_auth = ""

            ' Maps the numeric type in field 9 to a label; unlisted codes show "Unknown".
            Select Case item_parts(9).Trim
                Case "1" 'EXE
                    plug_file = "EXE"
                Case "2" 'installer
                    plug_file = "Installer"
                Case "3" '   scripts
                    plug_file = "Script"
                Case "4" '   plug-in
                    plug_file = "Plug-in"
                Case "5" '   other
                    plug_file = "Other"
                Case Else
                    plug_file = "Unknown"
            End Select

            ' Flipped through ByRef so the caller's toggle alternates from row to row.
            rcol = Not rcol

            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT, , , "style='border-style:solid;'") & vbCrLf)
            sb.Append(plug_file & vbCrLf)
            sb.Append("</td>" & vbCrLf) 'END OF CELL

            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT, , , "style='border-style:solid;'") & vbCrLf)
            If Not String.IsNullOrEmpty(plug_auth) Then
                sb.Append(plug_auth & vbCrLf)
            End If
            sb.Append("</td>" & vbCrLf) 'shows current version number

            'available version
            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT, , , "style='border-style:solid;'") & vbCrLf)
            If Not String.IsNullOrEmpty(file_version) Then
                sb.Append(file_version & vbCrLf)
            End If

            sb.Append("</td>" & vbCrLf) 'end available version

            'start cost cell
            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT, , , "style='border-style:solid;'") & vbCrLf)
            Dim EOL As Boolean = False

            ' A cost needs at least eleven fields; shorter lines show "Unknown".
            If UBound(item_parts) >= 10 Then
                If UpdaterUtils.Edition.Trim.ToLower = "standard" Or UpdaterUtils.Edition.Trim.ToLower = "hometroller" Then
                    sb.Append(item_parts(10).Trim & vbCrLf)
                Else
                    ' On editions other than the two named ones, field 5 above 1 shows the cost,
                    ' otherwise "Included", and included packages never get a buy link.
                    If Val(item_parts(5).Trim) > 1 Then
                        sb.Append(item_parts(10).Trim & vbCrLf)
                    Else
                        sb.Append("Included" & vbCrLf)
                        EOL = True
                    End If
                End If
            Else
                sb.Append("Unknown" & vbCrLf)
            End If

            'shopping cart buy now maybe
            If EOL = False And product_id.Length > 2 And Not Cart_URL = "" Then
                ' A buy link is added only when the package is not included, the product id has
                ' more than two characters and a cart template was read from the control file.
                sb.Append("<br>" & vbCrLf & vbCrLf)
                ' "<SKU>" in the template is replaced with the product id, e.g. id "ABC123" is
                ' substituted wherever "<SKU>" appears.
                sb.Append(UpdaterUtils.Updater_Hyperlink(Cart_URL.Replace("<SKU>", product_id), "", "/images/HomeSeer/ui/buy-now-70x13.png", 70, 13, 0) & vbCrLf)
            End If

            sb.Append("</td>" & vbCrLf) 'end cost cell

            'provider link
            sb.Append(HTML_StartCell("tablecell",  , HTML_Align.LEFT, , , "style='border-style:solid;'") & vbCrLf)
            ' Field 11 names the provider; lines without it show "Unknown".
            If UBound(item_parts) >= 11 Then
                sb.Append(item_parts(11).Trim & vbCrLf)
            Else
                sb.Append("Unknown" & vbCrLf)
            End If
            sb.Append("</td>" & vbCrLf) 'end provider link


        Catch ex As Exception
            WriteMon("Error", "Render_Control_Line at " & Erl.ToString & " Ex=" & ex.Message)
        End Try

        Return sb.ToString
    End Function


#End Region 'End UPDATER Region


End Class
