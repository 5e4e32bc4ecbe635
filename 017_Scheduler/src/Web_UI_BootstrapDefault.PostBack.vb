' Routes a web form post-back to the code for the requested page. It records the posting user and
' strips a leading slash from the page name. A built-in page is then dispatched by file name, and
' a post under a plugin root is forwarded to that plugin. Search-button posts and the two camera
' tab ids are checked first; each ends early with a redirect. Handlers answer by adding entries to
' pageCommands, which the base class postBackProc turns into the response. When a handler sets
' RawData, that text replaces the response and is then cleared.
Imports HomeSeer.PluginSdk
Imports System.Web
Imports HomeSeer.Web
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder


    ''' <summary>
    ''' Returns the response text for the post. Built-in pages reach the base postBackProc at the
    ''' end, while a registered plugin page returns the plugin's own PostBackProc result.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, QueryString As String) As String
        ' Stored in shared Functions state before any dispatch, so every handler called below sees
        ' the current poster.
        Functions.user = state.UserName
        Dim page As String = state.htmlpage
        Dim pagematch As Boolean = True

        ' get just the page and not any relative path
        If page.Contains("/") Then
            ' A page counts as built-in only when its sole slash is the leading one.
            ' "/events.html" gives True and page "events.html". "myplugin/config.html" gives False
            ' and page "config.html", which sends the post to the plugin branch.
            pagematch = page.LastIndexOf("/") = 0
            page = page.Substring(page.LastIndexOf("/") + 1)
        End If
        If pagematch Then

            Dim parts As Specialized.NameValueCollection = Nothing
            ' ParseQueryString URL-decodes the values and yields Nothing for absent keys, which
            ' the null checks below rely on.
            parts = HttpUtility.ParseQueryString(QueryString)
            If Not Global_Utils.StringIsNullOrEmpty(parts.Item("name")) Then
                If parts("name") = "search_button" Then
                    Dim S As String
                    S = parts("search_data")
                    ' An empty search box does not redirect; the post falls through to normal page
                    ' dispatch.
                    If Not Global_Utils.StringIsNullOrEmpty(S) Then
                        DoGlobalSearch(S)
                        ' The search text is URL-encoded again because it goes back into a query
                        ' string for the results page.
                        Me.pageCommands.Add("newpage", "search.html?search_data=" & HttpUtility.UrlEncode(S))
                        postBackProc = MyBase.postBackProc(state, QueryString)
                        Exit Function
                    End If
                End If
            End If


            If Not Global_Utils.StringIsNullOrEmpty(parts.Item("id")) Then
                ' Camera tab clicks are recognised by element id on any built-in page. They
                ' redirect to the matching cameras tab and skip the per-page handlers.
                Select Case parts("id")
                    Case "recordings-tab-md"
                        Me.pageCommands.Add("newpage", "cameras.html?tab=recordings")
                        postBackProc = MyBase.postBackProc(state, QueryString)
                        Exit Function
                    Case "live-tab-md"
                        Me.pageCommands.Add("newpage", "cameras.html?tab=live")
                        postBackProc = MyBase.postBackProc(state, QueryString)
                        Exit Function
                    Case Else
                End Select
            End If


            ' Pages are matched case-insensitively. A page not listed here only gets the base
            ' class handling at the end.
            Select Case page.ToLower()

                '!!!!!USER ADMINISTRATION!!!!!!
                Case "newpass.html"
                    NewPassPost(state, QueryString)
                Case "backup.html"
                    BackupPost(state, QueryString)
                Case "system.html"
                    SystemPost(state, QueryString)
                Case "editscript.html"
                    EditScriptPost(state, QueryString)
                Case "register.html"
                    RegisterPost(state, QueryString)
                Case "wizard_settings.html"
                    WizardSettingsPost(state, QueryString)
                Case "wizard_myhs.html"
                    WizardMyHSPost(state, QueryString)
                Case "events.html"
                    EventsPost(state, QueryString)
                Case "event.html", "group_conditions.html"
                    ' Only this case and plugwrapper.html catch handler exceptions here. The
                    ' exception message becomes the whole response, and the base postBackProc is
                    ' skipped.
                    Try
                        EventPost(state, QueryString)
                    Catch ex As Exception
                        Return ex.Message
                    End Try
                Case "plugins.html"
                    PluginsPost(state, QueryString)
                Case "shop.html"
                    ShopPost(state, QueryString)
                Case "cameras.html"
                    CamerasPost(state, QueryString)
                Case "recordings.html"
                    RecordingsPost(state, QueryString)

                Case "log.html"
                    LogPost(state, QueryString)
                Case "timerscounters.html"
                    TimersCountersPost(state, QueryString)
                Case "energy.html"
                    EnergyPost(state, QueryString)
                Case "runscript.html"
                    RunscriptPost(state, QueryString)
                Case "plugwrapper.html"
                    Try
                        PluginPost(state, QueryString)
                    Catch ex As Exception
                        Return ex.Message
                    End Try

                '!!!!!DEVICE CONTROL!!!!!!
                Case "devices.html"
                    DevicesPost(state, QueryString)
                Case "devprop.html"
                    DevpropPost(state, QueryString)

                '!!!!!SETTINGS!!!!!!
                Case "setup.html"
                    ' The setup tab is kept in shared Functions state. A change_tab post updates
                    ' it first, so the switch below dispatches to the newly selected tab. A
                    ' refresh post adds a REFRESH command but still reaches the current tab's
                    ' handler.
                    Select Case parts.Item("action")
                        Case "change_tab"
                            If Not parts.Item("id") Is Nothing Then
                                Functions.setup_tab_selected_id = parts.Item("id")
                            End If
                        Case "refresh"
                            pageCommands.Add("REFRESH", "TRUE")
                    End Select


                    Select Case Functions.setup_tab_selected_id
                        Case "categories"
                            SetupCategories(state, QueryString)
                        Case "cameras"
                            SetupCameras(state, QueryString)
                        Case "users"
                            SetupUsers(state, QueryString)
                        Case "general"
                            SetupGeneral(state, QueryString)
                        ' These tabs share one generic settings handler.
                        Case "network", "email", "voice", "labs", "labsform", "custom"
                            SetupJustSettings(state, QueryString)
                        Case Else

                    End Select

            End Select

        Else
            ' Forwarded to a plugin? Find out the plugin root
            ' Requested point at a plugin page?
            Dim pluginRoot = state.htmlpage.Split("/"c)(0)

            ' The plugin root is the first path segment, for example "myplugin" for
            ' "myplugin/config.html". The post reaches the plugin only when the plugin is found
            ' and has registered that page name.
            Dim plugin As IPlugin = Nothing
            Try
                plugin = gHSPI.GetV2PluginByID(pluginRoot).GetInterface
                If plugin IsNot Nothing Then
                    If gWebServer.CheckPluginPageRegistered(plugin.Id, page) Then
                        Dim l = QueryString.Length
                        ' The plugin's reply is returned as is, bypassing the base postBackProc
                        ' and RawData handling below.
                        Return plugin.PostBackProc(page, QueryString, state.UserName, state.UserRights)
                    Else
                        ' An unregistered page is marked not found, but the post still falls
                        ' through to the base handling below.
                        state.returnErrorCode = "404"
                    End If
                End If
            Catch ex As Exception
                ' Any exception during plugin lookup or the plugin's own post handling is reported
                ' as 404 instead of propagating.
                state.returnErrorCode = "404"
            End Try
            ' End of plugin processing check

        End If


        ' The base class builds the response from the accumulated commands. RawData replaces it
        ' when set and is cleared, so the next post starts without it.
        postBackProc = MyBase.postBackProc(state, QueryString) : If RawData IsNot Nothing Then postBackProc = RawData : RawData = Nothing

    End Function


    ''' <summary>
    ''' Shutdown only sets the global gStartShutdown flag. Restart sends the browser to a 90-second
    ''' countdown page that then targets devices.html.
    ''' </summary>
    Private Sub NewPassPost(ByRef state As StateObject, querystring As String)
        Dim parts As Specialized.NameValueCollection

        parts = HttpUtility.ParseQueryString(querystring)

        Select Case parts("action")
            Case "shutdown_hs"
                Global_Vars2.gStartShutdown = True
            Case "restart_system"
                Me.pageCommands.Add("newpage", "countdown.html?timeout=90&hidesearch=true&targeturl=devices.html&restart_only=true")
        End Select
    End Sub

    Private Sub LinuxToolsPost(ByRef state As StateObject, querystring As String)
        Dim parts As Specialized.NameValueCollection


        parts = HttpUtility.ParseQueryString(querystring)
        Select Case parts.Item("action")
            Case "ftp_enable"

            Case "ftp_disable"


        End Select
    End Sub


End Class
