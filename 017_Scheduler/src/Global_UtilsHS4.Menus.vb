' Shared helpers that assemble data for the web interface: plugin menu groups built from the
' registered link tables, the tab list for a device or feature page, the valid remote speaker
' clients, the known cameras, and information about recorded captures. Menus come from gRegLinks
' and gRegConfLinks and are grouped per plugin in a sorted table before being turned into top
' items with sub items. Device tabs combine three fixed tabs with tabs from plugins held by gHSPI.
' Camera and recording data come from the HSTouch server objects, the hspi_HSTouch.ini settings
' file and JSON files in html\captures. Each function catches its own exceptions and returns
' whatever it has gathered so far, or a default value.
Imports System.Net.Mail
Imports System.Data
Imports HomeSeerAPI
Imports System.Web

Imports System.IO
Imports System.Linq
Imports Scheduler.clsJSONDateTime
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk

Partial Module Global_UtilsHS4
    Partial Public Class functions

        ''' <summary>
        ''' Builds plugin menus and if list_only returns a sorted list of those with submenus
        ''' </summary>
        ''' <param name="list_only">default false when false return a list of those with submenus, if true list of top menu items</param>
        ''' <param name="plug_name">plugin_name (default is blank) used if list_olny is true</param>
        ''' <returns></returns>
        Public Shared Function plugin_menu_items(Optional ByVal list_only As Boolean = False, Optional ByVal plug_name As String = "") As List(Of plug_menu_top_item)
            ' The result list is created before the Try so the caller gets a list even when
            ' building fails or there are no registered links; it is never Nothing.
            Dim s_l_plugin_sub_item As New List(Of plug_menu_top_item)
            Try
                Dim pLink As String = ""
                Dim pLinkText As String = ""
                Dim pLinkLink As String = ""
                Dim pLinkInstance As String = ""
                Dim pi_list As List(Of plug_menu_info) = Nothing
                Dim pi_item As plug_menu_info
                ' Groups menu entries per plugin, keyed by the trimmed, lowercased plugin name,
                ' with a List(Of plug_menu_info) as each value. Because SortedList orders by key,
                ' this alphabetical order becomes the order of the returned top items in both
                ' modes.
                Dim pi_all As Collections.SortedList
                pi_all = New Collections.SortedList
                ' With no registered links and no config links, nothing is built and the empty
                ' list at the end is returned.
                If gRegLinks.Count > 0 Or (gRegConfLinks IsNot Nothing AndAlso gRegConfLinks.Count > 0) Then
                    For i As Integer = 0 To gRegLinks.Count - 1
                        Try
                            If gRegLinks(i) Is Nothing Then Continue For

                            Try
                                ' A link whose plugin name cannot be read or is blank is skipped,
                                ' since the plugin name is the grouping key.
                                pLink = gRegLinks(i).wpdObj.plugInName.Trim
                            Catch ex As Exception
                                pLink = ""
                            End Try
                            If String.IsNullOrEmpty(pLink) Then Continue For
                            If String.IsNullOrEmpty(pLink.Trim) Then Continue For

                            Try
                                pLinkInstance = gRegLinks(i).wpdObj.PluginID
                                ' The ID is only used as the top item's id in list_only mode; a
                                ' plugin without an ID falls back to its name, so the id is never
                                ' blank for a named plugin.
                                If pLinkInstance = "" Then pLinkInstance = pLink
                            Catch ex As Exception

                            End Try


                            Try
                                pLinkText = gRegLinks(i).wpdObj.linktext
                            Catch ex As Exception
                                ' If the text cannot be read, a readable placeholder is used so
                                ' the entry still appears. The check below still drops entries
                                ' whose text is empty or whitespace.
                                pLinkText = "(No Link Text for " & gRegLinks(i).wpdObj.plugInName & ")"
                            End Try

                            Try

                                pLinkLink = gRegLinks(i).wpdObj.link

                            Catch ex As Exception
                                pLinkLink = ""
                            End Try

                            If String.IsNullOrEmpty(pLinkText) Then Continue For
                            If String.IsNullOrEmpty(pLinkText.Trim) Then Continue For


                            ' A registered link with text but no target is logged as a warning and
                            ' left out of the menu.
                            If String.IsNullOrEmpty(pLinkLink) Then
                                WriteMon("WARNING", "Plug-in: " & pLink & " provided no link for registered link name: " & pLinkText, "", 0, "HomeSeer", 0, True)
                                Continue For
                            End If
                            If String.IsNullOrEmpty(pLinkLink.Trim) Then Continue For
                            If Not Left(pLinkLink.Trim, 1) = "\" And Not Left(pLinkLink.Trim, 1) = "/" And Not Left(pLinkLink.Trim.ToLower, 5) = "http:" And Not Left(pLinkLink.Trim.ToLower, 6) = "https:" Then pLinkLink = "/" & pLinkLink

                            ' With a non-blank instance "A", "/myplug_page" becomes
                            ' "/myplug_page?instance=A".
                            If Not gRegLinks(i).wpdObj.plugInInstance.Trim = "" Then pLinkLink = pLinkLink + "?instance=" + gRegLinks(i).wpdObj.plugInInstance.Trim
                            pi_item = New plug_menu_info
                            pi_item.sLink = pLinkLink
                            pi_item.sPlug = pLink
                            pi_item.sText = pLinkText
                            pi_item.id = pLinkInstance ' just used for top menu level

                            Try
                                'make sure we do not break things
                                'if key does not exists skip this section
                                pi_list = Nothing
                                ' The list taken from the table is the same object that is stored
                                ' there, so the Insert or Add below updates the stored group in
                                ' place. A failed lookup just starts a new list.
                                If pi_all.ContainsKey(pLink.Trim.ToLower) Then
                                    pi_list = pi_all.Item(pLink.Trim.ToLower)
                                End If
                            Catch
                                pi_list = Nothing
                            End Try
                            If pi_list Is Nothing Then
                                pi_list = New List(Of plug_menu_info)
                            End If

                            Try
                                ' Links with JUIPageType 0 go to the front of the group and later
                                ' ones go to the end. Item 0 decides the group's plugin name and
                                ' id when the top items are built. If the page type cannot be
                                ' read, the item is appended.
                                If gRegLinks(i).wpdObj.JUIPageType = 0 Then
                                    pi_list.Insert(0, pi_item)
                                Else
                                    pi_list.Add(pi_item)
                                End If
                            Catch
                                pi_list.Add(pi_item)
                            End Try

                            Try
                                ' add new pi_list to pi_all
                                If Not pi_all.Contains(pLink.Trim.ToLower) Then
                                    pi_all.Add(pLink.Trim.ToLower, pi_list)
                                End If
                            Catch
                                'may occur if exists already
                            End Try

                        Catch ex As Exception
                            fDEBUG_SERVER("Exception in PlugIn_Menu: " & ex.Message)

                        End Try
                    Next
                    ' do a pass for v5 new plugin system and add any missing plugs etc

                    If gRegConfLinks IsNot Nothing AndAlso gRegConfLinks.Count > 0 Then
                        Dim DEReg As DictionaryEntry
                        Dim RLReg As RegLinks
                        Dim DEEnum As Collections.IDictionaryEnumerator = gRegConfLinks.GetEnumerator
                        While DEEnum.MoveNext
                            DEReg = DEEnum.Current
                            RLReg = CType(DEReg.Value, RegLinks)
                            If RLReg IsNot Nothing Then
                                pi_item = New plug_menu_info()
                                Try
                                    ' The link is used exactly as registered. Unlike the first
                                    ' pass, no leading slash or instance query is added.
                                    pi_item.sLink = RLReg.wpdObj.link
                                    pi_item.sPlug = RLReg.wpdObj.plugInName
                                    ' Config pages always get the fixed text "Config". The id is
                                    ' the plugin ID, or the plugin name when that is empty, as for
                                    ' the links above.
                                    pi_item.sText = "Config"
                                    pi_item.id = RLReg.wpdObj.PluginID
                                    If pi_item.id = "" Then pi_item.id = pi_item.sPlug.Trim
                                Catch
                                    ' If any field cannot be read, that config entry is skipped.
                                    Continue While
                                End Try

                                'old way just looks for any of the plug name key for adding subitems in order to add plugin specific conf item later
                                Try
                                    'make sure we do not break things
                                    'if key does not exists skip this section
                                    pi_list = Nothing
                                    If pi_all.ContainsKey(pi_item.sPlug.Trim.ToLower) Then
                                        pi_list = pi_all.Item(pi_item.sPlug.Trim.ToLower)
                                    End If
                                Catch
                                    pi_list = Nothing
                                End Try
                                If pi_list Is Nothing Then
                                    pi_list = New List(Of plug_menu_info)
                                End If
                                'dont' add the same dup menu items if for some reason plugins added the menu items before the v5 congif page

                                Dim dup As Boolean = False
                                ' The first pass prefixed relative links with "/". The duplicate
                                ' test compares against "/" plus this raw link, so a plugin that
                                ' already registered the same page as an ordinary link does not
                                ' get a second entry.
                                For Each li In pi_list
                                    If li IsNot Nothing Then
                                        If li.sLink = "/" & pi_item.sLink Then
                                            dup = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                If dup = False Then
                                    ' The config entry is put first in its group, so its id, which
                                    ' is the plugin ID or else the plugin name, becomes the
                                    ' group's id.
                                    pi_list.Insert(0, pi_item)

                                    Try
                                        ' add new pi_list to pi_all
                                        If Not pi_all.Contains(pi_item.sPlug.Trim.ToLower) Then
                                            pi_all.Add(pi_item.sPlug.Trim.ToLower, pi_list)
                                        End If
                                    Catch
                                        'may occur if exists already
                                    End Try
                                End If
                            End If
                        End While
                    End If
                    ' In list_only mode only the single group whose plugin name matches plug_name
                    ' is returned, with all of its entries in stored order. Otherwise every group
                    ' is returned.
                    If list_only Then
                        For i As Integer = 0 To pi_all.Count - 1
                            pi_list = pi_all.GetByIndex(i)
                            If pi_list Is Nothing Then Continue For
                            If pi_list.Count < 1 Then Continue For
                            ' The group's plugin name and id are taken from its first entry, which
                            ' is the config entry or a JUIPageType 0 link when one exists.
                            pi_item = pi_list.Item(0)
                            pLink = pi_item.sPlug
                            If Not String.IsNullOrEmpty(pLink.Trim) Then

                                ' The match ignores case but not surrounding spaces. With the
                                ' default empty plug_name, no non-blank name matches, so the
                                ' result is an empty list.
                                If pi_item.sPlug.ToLower = plug_name.ToLower Then
                                    Dim spi As New plug_menu_top_item
                                    spi.sub_menu_text = pLink
                                    spi.sub_menu_id = pi_item.id
                                    For Each pi_item In pi_list
                                        If pi_item IsNot Nothing Then
                                            Dim psub As New plug_menu_sub_item()
                                            psub.link = pi_item.sLink
                                            psub.text = pi_item.sText
                                            spi.sub_menu_items.Add(psub)

                                        End If
                                    Next
                                    s_l_plugin_sub_item.Add(spi)
                                    ' At most one group can match, because the keys are unique
                                    ' lowercased names, so the search stops at the first hit.
                                    Exit For 'found it so way up early 
                                End If


                            End If
                        Next

                    Else

                        ' Every group with a non-blank plugin name on its first entry becomes one
                        ' top item, in the table's alphabetical order.
                        For i As Integer = 0 To pi_all.Count - 1
                            pi_list = pi_all.GetByIndex(i)
                            If pi_list Is Nothing Then Continue For
                            If pi_list.Count < 1 Then Continue For
                            pi_item = pi_list.Item(0)
                            Try
                                pLink = pi_item.sPlug
                            Catch ex As Exception
                            End Try
                            If Not String.IsNullOrWhiteSpace(pLink) Then
                                Dim spi As New plug_menu_top_item
                                spi.sub_menu_text = pLink
                                ' In this mode the top item's id is the plugin name, not the
                                ' plugin ID that the list_only branch uses.
                                spi.sub_menu_id = pLink
                                Dim pset As plug_menu_sub_item = Nothing

                                For Each pi_item In pi_list
                                    If pi_item IsNot Nothing Then
                                        Dim psub As New plug_menu_sub_item()
                                        psub.link = pi_item.sLink
                                        psub.text = pi_item.sText
                                        ' make sure pset is the last one item if found more than once
                                        If pi_item.sText.ToLower = "settings" Then
                                            pset = psub
                                        Else
                                            spi.sub_menu_items.Add(psub)
                                        End If
                                    End If
                                Next
                                If pset IsNot Nothing Then
                                    spi.sub_menu_items.Add(pset)
                                End If
                                s_l_plugin_sub_item.Add(spi)
                            End If
                        Next

                    End If
                    ' Both modes return here after building. The Return after the Try covers the
                    ' empty-input and exception cases.
                    Return s_l_plugin_sub_item
                End If
            Catch ex As Exception
                ' A failure while building is logged, and the list is returned with whatever it
                ' held at that point.
                WriteMon(Logging.ELogType.Error, "HomeSeer", "Building plugin menus: " & ex.Message)
            End Try
            Return s_l_plugin_sub_item
        End Function

        ''' <summary>
        ''' Return a list of tabs to add to indicated device in order to add plugin config tabs where applicable
        ''' </summary>
        ''' <param name="ref">The device reference</param>
        ''' <returns></returns>
        Public Shared Function device_tabs(ref As String, Optional newdev As Boolean = False, Optional ByVal featureref As String = "") As List(Of tabitem)
            ' Tabs are returned in display order: the fixed tabs first, then the owning plugin's
            ' tab, then tabs from other plugins.
            Dim sl_tabitem As New List(Of tabitem)
            Try

                Dim ti As tabitem
                ' A feature page (featureref given) has no Settings tab and names its second tab
                ' "Feature" in the singular. The tab ids stay the same in both cases.
                If featureref = "" Then
                    ' Plugins dont get settings for extra devices configured within the plugin should we need to add it would have to be sub sections
                    ti = New tabitem
                    ti.name = "Settings"
                    ti.id = "settings"
                    sl_tabitem.Add(ti)
                End If

                ti = New tabitem
                ti.id = "features"
                If featureref <> "" Then
                    ti.name = "Feature"
                Else
                    ti.name = "Features"
                End If

                sl_tabitem.Add(ti)

                ti = New tabitem
                ti.name = "Status/Graphics"
                ti.id = "status"
                sl_tabitem.Add(ti)


                ' The device is looked up by the feature reference when one is given, otherwise by
                ' the device reference. A non-numeric reference makes Convert.ToInt32 throw. The
                ' outer Catch then returns only the fixed tabs added so far.
                Dim dv As Classes.DeviceClass
                If featureref <> "" Then
                    dv = GetDeviceByRef(Convert.ToInt32(featureref))
                Else
                    dv = GetDeviceByRef(Convert.ToInt32(ref))
                End If
                ' The interface name of the device, or "" when the device is not found, identifies
                ' the owning plugin and is excluded in the loop over other plugins.
                Dim dev_iface As String = If(dv IsNot Nothing, dv.HSInterface, "")

                ' handle Plugin Tabs
                ' first add V5 plugins if they have the device ref in the config pages

                If dv IsNot Nothing Then
                    Dim pl As ModernPluginHolder
                    Try
                        ' The owning plugin is first looked for among the newer plugin holders. A
                        ' lookup failure is treated as not found, and the legacy path below is
                        ' used.
                        pl = gHSPI.GetV2PluginByID(dev_iface)
                    Catch
                        pl = Nothing
                    End Try

                    If pl IsNot Nothing Then
                        ' The owning plugin gets a tab if it supports device config and has a page
                        ' for the device reference. On a feature page, it also gets one if it
                        ' supports feature config and has a page for the feature reference.
                        If (pl.SupportsConfigDevice() AndAlso pl.HasJuiDeviceConfigPage(CInt(ref))) Or (featureref <> "" AndAlso pl.PluginInterface.SupportsConfigFeature AndAlso pl.HasJuiDeviceConfigPage(CInt(featureref))) Then
                            ti = New tabitem
                            ti.name = pl.Name()
                            ti.id = pl.PluginId
                            ' selected is stored as the lowercase text "false", not as a Boolean.
                            ti.selected = False.ToString.ToLower
                            ti.is_plugin_tab = True
                            sl_tabitem.Add(ti)
                        End If
                    Else
                        ' Without a newer holder, every plugin in IOobjs is asked for its legacy
                        ' config output for this device. A tab is added for each plugin whose
                        ' output is not empty. The call passes the current user's name and rights
                        ' and the newdev flag.
                        Dim pl3 As AbstractPluginHolder
                        Dim p As Integer = 0
                        Do While p < gHSPI.IOobjs.Count
                            pl3 = gHSPI.IOobjs.Values(p)
                            If pl3 IsNot Nothing Then
                                If Not gHSPI.GetPlugConfigDevice(pl3.PluginName, pl3.InstanceName, dv, state.UserName, state.UserRights, newdev) = "" Then
                                    ti = New tabitem
                                    ti.name = pl3.Name()
                                    ' Legacy tabs take their id from the plugin name with spaces
                                    ' turned into underscores, for example "My Plugin" becomes
                                    ' "My_Plugin". They also carry the extra legacy flag.
                                    ti.id = pl3.Name.Replace(" ", "_")
                                    ti.is_plugin_tab = True
                                    ti.is_cynorel_plugin_tab = True
                                    sl_tabitem.Add(ti)
                                End If
                            End If
                            p += 1
                        Loop
                    End If

                End If


                ' The second pass offers tabs from plugins other than the owner, namely those with
                ' a non-empty ID that support config on all devices and have a page for this
                ' device reference. An error for one plugin is written to the console, and the
                ' loop goes on to the next plugin.
                Dim i As Integer = 0
                Dim pi As AbstractPluginHolder
                Do While i < gHSPI.IOobjs.Count
                    pi = gHSPI.IOobjs.Values(i)

                    Try
                        If pi IsNot Nothing AndAlso (pi.PluginId <> "" And pi.PluginId <> dev_iface) Then
                            If pi.SupportsConfigDeviceAll And pi.HasJuiDeviceConfigPage(CInt(ref)) Then
                                ti = New tabitem
                                ti.name = pi.Name()
                                ti.id = pi.PluginId
                                ti.selected = False.ToString.ToLower
                                ti.is_plugin_tab = True
                                sl_tabitem.Add(ti)

                            End If

                        End If

                    Catch ex As Exception
                        'no need to worry
                        Console.WriteLine("Error creaating tab for plugin: " & ex.Message)
                    End Try
                    i += 1
                Loop

            Catch ex As Exception
                Dim s As String = ex.Message
            End Try

            Return sl_tabitem
        End Function

        ''' <summary>
        ''' Returns "hostname:instance" for each remote speech host marked valid. An error stops the
        ''' scan, and the entries gathered so far are returned.
        ''' </summary>
        Public Shared Function speaker_client_list() As List(Of String)
            Dim sl As New List(Of String)

            Try
                Dim h As RemoteHost
                For i As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                    h = clsREMSpeech.RemoteHostsList(i)
                    If h.valid Then
                        sl.Add(h.hostname & ":" & h.instance)
                    End If
                Next
            Catch
            End Try
            Return sl
        End Function

        Public Shared Function camera_list() As List(Of cam)
            Dim s_l_cams As New List(Of cam)

            ' If the remote connection exists but has no subscription data yet, a request is made
            ' before the data is read.
            If myhs IsNot Nothing AndAlso myhs.MyHSConnection IsNot Nothing Then
                If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                    myhs.MyHSConnection.SubscriptionRequest(True)
                End If
                If myhs.MyHSConnection.SubscriptionReturn IsNot Nothing Then
                    Dim cams = myhs.MyHSConnection.SubscriptionReturn.Cameras
                End If
            End If


            Try

                ' Cameras are listed only when the HSTouch server has a Foscam finder. Discovered
                ' cameras come first, then manual cameras. An error anywhere ends the listing and
                ' returns the cameras gathered so far.
                If HST_Server.FoscamAccess IsNot Nothing Then
                    If HST_Server.FoscamAccess.CamList.Count > 0 Then
                        Dim CamList As Collections.IDictionaryEnumerator
                        Dim loopCam As DictionaryEntry
                        Dim EachCam As HSPI_HSTOUCH.FoscamFinder.CamDesc
                        CamList = HST_Server.FoscamAccess.CamList.GetEnumerator

                        While CamList.MoveNext
                            loopCam = CamList.Current
                            EachCam = CType(loopCam.Value, HSPI_HSTOUCH.FoscamFinder.CamDesc)
                            Dim camF As New cam
                            camF.ismanual = False
                            camF.name = EachCam.CamName
                            camF.mac = EachCam.CamMAC
                            camF.model = EachCam.CamModel.ToString
                            camF.ip = EachCam.CamIP
                            Try
                                ' The flag for this camera is read from hspi_HSTouch.ini by MAC
                                ' address. If the stored value does not convert to a Boolean, the
                                ' default of the cam object is kept.
                                camF.myhscam = Convert.ToBoolean(GetSettingWithFile("", "Cameras", "myhscam_" & EachCam.CamMAC, "False", "hspi_HSTouch.ini"))
                            Catch
                            End Try
                            ' Credentials are looked up by MAC address first and then by camera
                            ' name, so settings stored under either key are found.
                            camF.user = GetSettingWithFile("", "Cameras", "user_" & EachCam.CamMAC, "", "hspi_HSTouch.ini")
                            If camF.user = "" Then
                                camF.user = GetSettingWithFile("", "Cameras", "user_" & EachCam.CamName, "", "hspi_HSTouch.ini")

                            End If
                            camF.pass = GetSettingWithFile("", "Cameras", "pass_" & EachCam.CamMAC, "", "hspi_HSTouch.ini")
                            If camF.pass = "" Then
                                camF.pass = GetSettingWithFile("", "Cameras", "pass_" & EachCam.CamName, "", "hspi_HSTouch.ini")

                            End If
                            s_l_cams.Add(camF)
                        End While

                    End If

                    ' Manual cameras are reloaded on every call, so edits to their stored
                    ' definitions show up without a restart.
                    HST_Server.ManualCameraAccess.LoadCameras()
                    For e As Integer = 0 To HST_Server.ManualCameraAccess.CamList.Count - 1
                        Dim EachCam As HSPI_HSTOUCH.ManualCamera.CamDescManual
                        EachCam = CType(HST_Server.ManualCameraAccess.CamList.GetByIndex(e), HSPI_HSTOUCH.ManualCamera.CamDescManual)
                        Dim camF As New cam
                        camF.ismanual = True
                        camF.camurl = EachCam.CamURL
                        camF.stream = EachCam.CamURLStream
                        camF.name = EachCam.CamName
                        camF.myhscam = EachCam.MyHSCam
                        ' Pan/tilt support is judged only from the pan-down start URL. A camera
                        ' with other pan URLs but no pan-down start URL is reported as not
                        ' supporting it.
                        If EachCam.CamURLPanDownStart = "" Then
                            camF.supports_pantilt = False
                        Else
                            camF.supports_pantilt = True
                        End If
                        camF.pan_down_start = EachCam.CamURLPanDownStart
                        camF.pan_down_stop = EachCam.CamURLPanDownStop
                        camF.pan_left_start = EachCam.CamURLPanLeftStart
                        camF.pan_left_stop = EachCam.CamURLPanLeftStop
                        camF.pan_right_start = EachCam.CamURLPanRightStart
                        camF.pan_right_stop = EachCam.CamURLPanRightStop
                        camF.pan_up_start = EachCam.CamURLPanUpStart
                        camF.pan_up_stop = EachCam.CamURLPanUpStop
                        ' A hex-encoded copy of the name is provided next to the plain name for
                        ' use in places where the raw name cannot be used as is.
                        camF.namehex = EncodeHex(EachCam.CamName, Nothing)
                        s_l_cams.Add(camF)
                    Next
                End If

            Catch
            End Try
            Return s_l_cams
        End Function

        Public Shared Function video_to_play() As String
            ' The file name is cached in _video_to_play. Once it is set, later calls return it
            ' without looking at recordings again. While it is empty, the first recording is taken
            ' when there is one, and "" is returned when there is none.
            If _video_to_play = "" Then
                If recordings IsNot Nothing AndAlso recordings.Count > 0 Then
                    _video_to_play = recordings(0).Filename
                End If

            End If
            Return _video_to_play
        End Function
        Public Shared Function latest_recording_date() As Date
            Try
                ' Returns the StartTime of the first entry from recordings_list, so the result
                ' depends on that list's order. An empty list or an error gives the current time.
                Dim sl As List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc) = recordings_list(Nothing)
                If sl IsNot Nothing AndAlso sl.Count >= 1 Then
                    Return sl(0).StartTime
                End If
            Catch
            End Try
            Return Date.Now()
        End Function

        ''' <summary>
        '''  Gets a list from disk of all recording dates
        ''' </summary>
        Public Shared Function available_recordings_dates() As String
            ' Builds one "[year,month,day]" array per distinct capture date, for use in a
            ' "disable:" setting whose first element is true.
            Dim s As String = ""
            Try
                Dim ds As New Dictionary(Of String, String)
                Dim d As HSPI_HSTOUCH.FoscamFinder.FileDesc

                ' Each .json file in html\captures is read as a capture description. A file that
                ' cannot be read or parsed is skipped by the inner Catch.
                Dim flist = System.IO.Directory.EnumerateFiles(Global_Utils.FixPath(gExePath & "\html\captures"), "*.json")
                ' The serializer settings skip null and default values while reading and resolve
                ' type names automatically.
                Dim setting As New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.Auto, .NullValueHandling = NullValueHandling.Ignore, .DefaultValueHandling = DefaultValueHandling.Ignore}
                For Each file In flist
                    Try
                        d = JsonConvert.DeserializeObject(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)(System.IO.File.ReadAllText(file), setting)
                        ' A date is only listed when the capture file named in the description
                        ' still exists next to it, so descriptions left behind by deleted captures
                        ' do not add dates.
                        If System.IO.File.Exists(FixPath(gExePath & "\html\captures\" & d.Filename)) Then
                            Try
                                ' The month is written as zero-based. A capture whose StartTime
                                ' has Month 3 and Day 15 gives "[year,2,15]". The dictionary keeps
                                ' each such string only once.
                                Dim x As String = "[" & d.StartTime.Year.ToString & "," & (d.StartTime.Month - 1.ToString) & "," & d.StartTime.Day.ToString() & "]"
                                If Not ds.ContainsKey(x) Then
                                    ds.Add(x, x)
                                End If
                            Catch
                            End Try
                        End If
                    Catch
                    End Try
                Next
                ' The result has the form "disable: [true,[y,m,d],[y,m,d]]", with the date arrays
                ' in the order they were collected.
                s = "disable: [true," & String.Join(",", ds.Select(Function(x) x.Key)) & "]"
            Catch

            End Try
            ' When the outer block fails, for example because the captures folder cannot be
            ' listed, the fallback "disable: []" is returned.
            If s = "" Then s = "disable: []"
            Return s
        End Function


    End Class

End Module
