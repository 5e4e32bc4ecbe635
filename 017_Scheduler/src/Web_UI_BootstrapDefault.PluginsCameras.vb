' Handles form posts from the plugin, recordings and camera pages, each reading an "action" value
' from the query string and running one branch of a Select Case. Branches change plugin,
' recording-file or snapshot state and then reply only by adding entries to pageCommands (refresh,
' newpage, pop messages) or divToUpdate (HTML fragments), which the inherited page builder sends
' back to the browser. Recording deletes go through CaptureFilePath, so they only touch files that
' resolve inside the captures folder. Snapshot refreshes hold camlock while fetching, writing and
' optionally resizing a per-camera JPEG in the snapshots folder.
Imports HomeSeerAPI
Imports System.Management
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Color
Imports System.Drawing.Point
Imports System.Drawing.Image
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.HttpUtility



Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Resolves a caller-supplied capture file name to an absolute path and returns it only if it
    ''' lies under html\captures; otherwise it returns "". For example "a.mp4" gives
    ''' &lt;exe&gt;\html\captures\a.mp4, while a name containing ..\ that resolves above the folder
    ''' gives "", and callers skip the delete.
    ''' </summary>
    Private Function CaptureFilePath(ByVal fileName As String) As String
        Dim baseDir As String = Path.GetFullPath(FixPath(gExePath & "\html\captures\"))
        ' The trailing separator makes the prefix test exact, so a sibling folder such as
        ' captures2 cannot pass the StartsWith check.
        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseDir &= Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(FixPath(gExePath & "\html\captures\" & fileName))
        ' The comparison ignores case, so a path that differs from the base folder only in letter
        ' case is still accepted.
        If fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return fullPath
        Return ""
    End Function

#Region "HTML_POST_FUNCS"


    ''' <summary>
    ''' Dispatches plugin-management actions from the plugins page; plugins are located either by
    ''' "hs3index" (a position in gHSPI.TifList) or by "plugid" (the plugin's ID).
    ''' </summary>
    Private Sub PluginsPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim action As String

        action = parts("action")


        Select Case action
            Case "sync_packages"
                Dim tNow As DateTime = Date.Now
                ' The last download time is moved one hour into the past rather than cleared, and
                ' the page is then told to refresh.
                Global_UtilsHS4.functions.last_updater_download_time = tNow.Subtract(new TimeSpan(1, 0, 0))
                Me.pageCommands.Add("refresh", "true")


            Case "select_plugin_port"
                Try
                    Dim index As String = parts("index")
                    If StringIsNullOrEmpty(index) Then
                    Else
                        Dim value As String = parts("value")
                        If Not StringIsNullOrEmpty(value) Then
                            ' CInt throws on a non-numeric index; the surrounding Catch swallows
                            ' it, and the refresh at the end of this branch is then skipped too.
                            Dim plugin As Classes.clsPlugInfo = gHSPI.TifList.GetByIndex(CInt(index))

                            Dim iface As IPlugInAPI = gHSPI.gPlugins(plugin.PluginName)

                            If Not iface Is Nothing Then

                                'example, Homeseer plugin port format is COMPort_<plugin name>:<instancename>

                                plugin.PortName = value
                                ' The setting key is "COMPort_" + plugin name + ":" + instance
                                ' name, so a plugin "X" with no instance is saved under
                                ' "COMPort_X:". It is written only when gPlugins returns a live
                                ' interface for the plugin.
                                SaveConfigSetting("HomeSeer", "Settings", "COMPort_" & plugin.PluginName & ":" & plugin.InstanceName, value, False, "")
                                pageCommands.Add("popmessage", "Port saved. Please restart the plugin to use the new port")
                            End If


                        End If

                    End If
                    ' The refresh is queued whether or not a port was saved, as long as no
                    ' exception occurred first.
                    Me.pageCommands.Add("refresh", "true")

                Catch ex As Exception

                End Try

            Case "plug_add_instance" 'adds a plugin instance using the selected instance-capable plugin

                Try
                    Dim index As String = parts("hs3index")

                    If StringIsNullOrEmpty(index) Then

                    Else

                        Dim plugin_selected As Classes.clsPlugInfo = gHSPI.TifList.GetByIndex(Convert.ToInt32(index))

                        If Not plugin_selected Is Nothing Then

                            Dim instance_name As String = parts("instance_name")

                            If Not StringIsNullOrEmpty(instance_name) Then
                                ' A colon is rejected because instance names are joined to plugin
                                ' names with ":" in keys such as the COM port setting above.
                                If instance_name.Contains(":") Then
                                    Me.pageCommands.Add("popwarningmessage", "Instance name cannot contain "":""")
                                Else
                                    Try
                                        'add instance name to setting class string.

                                        gHSPI.pluginSettingInstances.AddPlugin(plugin_selected.PluginName, instance_name)
                                        ' The interface count is captured first so the full
                                        ' FindInterfaces rescan only runs when FindInterfacesCount
                                        ' reports that adding the instance changed the number of
                                        ' interfaces.
                                        Dim iface_count As Integer = gHSPI.gIFCount
                                        gHSPI.FindInterfacesCount()
                                        If gHSPI.gIFCount <> iface_count Then
                                            gHSPI.FindInterfaces(True)
                                        End If

                                    Catch ex As Exception
                                        ' A failure from AddPlugin or the rescan is shown as a
                                        ' warning, but the page refresh below is still queued.
                                        Me.pageCommands.Add("popwarningmessage", ex.Message)
                                    End Try

                                    Me.pageCommands.Add("refresh", "true")
                                End If
                            Else
                                Me.pageCommands.Add("popwarningmessage", "Instance name cannot be blank.")
                                ' Leaves the whole Sub at once, so no refresh is queued after the
                                ' blank-name warning.
                                Return
                            End If
                        End If
                    End If

                Catch ex As Exception
                End Try

            Case "plug_install"
                ' Installation is handed to ShopPost with the same state and query string.
                Call ShopPost(state, querystring)
                Exit Select

            Case "plug_remove" 'removes instance or plugin
                ' A plugin is looked up by plugid and version first; hs3index is used only when
                ' plugid is empty.
                Dim plugid As String = parts("plugid")
                Dim plugversion As String = parts("version")
                Dim v3index As String = parts("hs3index")
                Dim plugin_removed As Classes.clsPlugInfo = Nothing
                If plugid <> "" Then
                    plugin_removed = gHSPI.GetCLSPlugin(plugid, plugversion, "", False)
                Else
                    If Not StringIsNullOrEmpty(parts("hs3index")) Then
                        plugin_removed = gHSPI.TifList.GetByIndex(Convert.ToInt32(parts("hs3index")))
                    End If
                End If
                If Not plugin_removed Is Nothing Then

                    If plugin_removed.ID <> "" Then

                        ' A plugin with an ID is first set to disabled through UpdaterV2; its
                        ' returned message is not shown.
                        Dim result = UpdaterV2.SetPluginState(plugin_removed.ID, False) 'gently stop the plugin first

                    End If

                    ' The plugin is shut down and disabled before its instance entry or files are
                    ' removed.
                    gHSPI.ShutdownPluginAndDisable(plugin_removed.PluginName, plugin_removed.InstanceName)


                    ' A non-empty InstanceName means only that instance entry is removed from
                    ' pluginSettingInstances; an empty one means the whole plugin is uninstalled.
                    If plugin_removed.InstanceName <> "" Then
                        'remove the instance
                        gHSPI.pluginSettingInstances.RemovePlugin(plugin_removed.PluginName, plugin_removed.InstanceName)
                        Me.pageCommands.Add("popsuccessmessage", "Plugin instance removed successfully")
                    Else
                        'uninstall the plugin
                        gHSPI.UninstallPlugin(plugin_removed)
                        Me.pageCommands.Add("popsuccessmessage", "Plugin uninstalled successfully")
                    End If

                    Me.pageCommands.Add("refresh", "true")
                End If


            Case "register_plugin"

                ' Navigates to the registration page, passing plugid and plugname through from the
                ' posted values.
                Me.pageCommands.Add("newpage", "register.html?plugid=" & parts("plugid") & "&plugname=" & parts("plugname"))
            Case "enable_plugin"

                Dim success As String = ""
                success = UpdaterV2.SetPluginState(parts("plugid"), True)
                ' SetPluginState returns a message string; a popup is shown only when that string
                ' is non-empty.
                If success <> "" Then Me.pageCommands.Add("popsuccessmessage", success)
                Me.pageCommands.Add("refresh", "true")
            Case "disable_plugin"
                Dim success As String = ""
                success = UpdaterV2.SetPluginState(parts("plugid"), False)
                If success <> "" Then Me.pageCommands.Add("popsuccessmessage", success)

                Me.pageCommands.Add("refresh", "true")
            ' Toggles a plugin on or off. The way it toggles depends on whether the plugin is
            ' loaded remotely, was chosen by index only, or was chosen by ID.
            Case "change_plugin_state"
                Dim success As String = ""
                Dim plugid As String = parts("plugid")
                Dim index As String = parts("hs3index")
                Dim plugin_stopped As Classes.clsPlugInfo = Nothing
                If StringIsNullOrEmpty(plugid) Then
                    If StringIsNullOrEmpty(index) Then
                        Me.pageCommands.Add("popwarningmessage", "Cannot find selected plugin, try a page refresh")
                        ' With neither plugid nor hs3index there is nothing to act on, so the Sub
                        ' returns without queuing a refresh.
                        Return
                    End If
                    plugin_stopped = gHSPI.TifList.GetByIndex(Convert.ToInt32(index))

                Else
                    ' Linear search of TifList by ID. The variable is reset to Nothing after each
                    ' miss, so it is Nothing after the loop when no entry matches.
                    For i = 0 To gHSPI.TifList.Count - 1
                        plugin_stopped = gHSPI.TifList.GetByIndex(i)
                        If plugin_stopped.ID = plugid Then Exit For
                        plugin_stopped = Nothing
                    Next
                End If
                ' If the ID search found nothing, hs3index is tried as a fallback whenever it was
                ' posted.
                If plugin_stopped Is Nothing And Not StringIsNullOrEmpty(parts("hs3index")) Then
                    plugin_stopped = gHSPI.TifList.GetByIndex(Convert.ToInt32(parts("hs3index")))
                End If

                If plugin_stopped Is Nothing Then
                Else

                    ' A remotely loaded plugin is stopped by shutting down its IO and
                    ' disconnecting its client. Each step has its own Try, so a failed shutdown
                    ' still attempts the disconnect.
                    Dim v3plugin = gHSPI.pluginSetting.PluginIsLoadedRemotely(plugin_stopped)
                    If v3plugin Then
                        Dim phold As AbstractPluginHolder = gHSPI.GetPluginHolderByID(plugin_stopped.ID)
                        Try
                            phold.ShutdownIO()
                        Catch ex As Exception
                            ' The shutdown failure is logged through WriteMon, while a disconnect
                            ' failure is ignored.
                            WriteMon("Warning", "Problem shutting down plugin Msg-A:" & plugin_stopped.PluginName & ":" & ex.Message, "", 0, "HomeSeer", 0, True)
                        End Try
                        Try
                            phold.client.Disconnect()
                        Catch

                        End Try



                    ElseIf StringIsNullOrEmpty(plugid) Then

                    'careful check on this plugin
                    If gHSPI.pluginSetting.PluginSetToLoad(plugin_stopped.PluginName, plugin_stopped.InstanceName) Then
                        ' A plugin chosen by index that is currently set to load is removed from
                        ' pluginSetting, which turns it off.
                        gHSPI.pluginSetting.RemovePlugin(plugin_stopped.PluginName, plugin_stopped.InstanceName)
                        'disable and remove from TIF List
                    Else
                        ' Otherwise it is added back to pluginSetting. AccessLevel 1 is added
                        ' directly, and so is any level that is not in the over-use case below.
                        If plugin_stopped.AccessLevel = 1 Then
                            'free plugin
                            Try
                                gHSPI.pluginSetting.AddPlugin(plugin_stopped.PluginName, plugin_stopped.InstanceName)
                            Catch ex As Exception
                                Me.pageCommands.Add("popwarningmessage", ex.Message)
                            End Try

                        ElseIf plugin_stopped.AccessLevel > 1 And clsRegister.GetRegistrationStatus(plugin_stopped.PluginName, False, False, plugin_stopped.HSOwned, plugin_stopped.ID) = Enums.REGISTRATION_MODES.REG_OVERUSE Then
                            Dim license = clsRegister.CreatePluginLicense(plugin_stopped.PluginName)
                            If license = "" Then
                                Try
                                    gHSPI.pluginSetting.AddPlugin(plugin_stopped.PluginName, plugin_stopped.InstanceName)
                                Catch ex As Exception
                                    Me.pageCommands.Add("popwarningmessage", ex.Message)
                                End Try

                            Else
                                ' A non-empty license result is an error text and is shown instead
                                ' of adding the plugin.
                                Me.pageCommands.Add("popwarningmessage", "There was a problem obtaining a license for this plugin: " & license)
                            End If

                        Else
                            'paid plugin
                            Try
                                gHSPI.pluginSetting.AddPlugin(plugin_stopped.PluginName, plugin_stopped.InstanceName)
                            Catch ex As Exception
                                Me.pageCommands.Add("popwarningmessage", ex.Message)
                            End Try

                        End If

                        End If

                        ' After either toggle in the index-only branch, IO plugins are
                        ' re-initialised and the web server's hosted assemblies are updated so the
                        ' change takes effect.
                        gHSPI.InitIOPlugins(True, True)

                        gWebServer.UpdateASPHostAssemblies()
                    Else
                        ' With a plugid, the plugin is disabled if a V2 plugin with that ID exists
                        ' or its instance-less entry is set to load; otherwise it is enabled.
                        If gHSPI.GetV2PluginByID(plugid) IsNot Nothing OrElse (plugin_stopped IsNot Nothing AndAlso gHSPI.pluginSetting.PluginSetToLoad(plugin_stopped.PluginName, "")) Then
                            success = UpdaterV2.SetPluginState(plugid, False)
                        Else
                            success = UpdaterV2.SetPluginState(plugid, True)
                        End If

                        If success <> "" Then
                            ' This branch uses "popmessage" rather than "popsuccessmessage" and
                            ' shows only a non-empty result.
                            Me.pageCommands.Add("popmessage", success)
                        End If
                    End If

                End If

                ' Queued after every path through this action except the early return above.
                Me.pageCommands.Add("refresh", "true")

        End Select

    End Sub

    ''' <summary>
    ''' Handles actions from the standalone recordings page: deleting a recording, changing the
    ''' viewed date and playing a file.
    ''' </summary>
    Private Sub RecordingsPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim action As String

        action = parts("action")


        Select Case action
            ' A recording is the .mp4 plus .json and .jpg files with the same base name. For
            ' example "cam1.mp4" also removes "cam1.json" and "cam1.jpg". Each delete has its own
            ' Try, so a missing side file does not stop the others.
            Case "delete_video"
                Try
                    Dim target As String = CaptureFilePath(parts("file"))
                    If target <> "" Then File.Delete(target)
                Catch ex As Exception

                End Try


                Try
                    Dim target As String = CaptureFilePath(parts("file").Replace(".mp4", ".json"))
                    If target <> "" Then File.Delete(target)
                Catch ex As Exception

                End Try

                Try
                    Dim target As String = CaptureFilePath(parts("file").Replace(".mp4", ".jpg"))
                    If target <> "" Then File.Delete(target)
                Catch ex As Exception

                End Try

                ' The remembered playing video is cleared so a page reload does not try to show
                ' the deleted file.
                Global_UtilsHS4.functions._video_to_play = ""
                ' The reload keeps the date the user was viewing.
                Me.pageCommands.Add("newpage", "recordings.html?viewdate=" & parts("date"))
            Case "apply_date"
                Try
                    Dim date_captures As String = parts("date")

                    ' An empty or missing date leaves the page as it is.
                    If Not StringIsNullOrEmpty(date_captures) Then
                        Me.pageCommands.Add("newpage", "recordings.html?viewdate=" & date_captures)

                    End If

                Catch ex As Exception

                End Try

            Case "play"
                Dim video_file = parts("file")
                Dim date_captured = parts("date")
                ' The chosen file is stored in shared state so later page builds know which video
                ' is playing, and only the iframe div is replaced in place.
                Global_UtilsHS4.functions._video_to_play = video_file
                ' The file name is HTML-encoded before being placed in the iframe src attribute,
                ' which points at the /captures/ web folder.
                divToUpdate.Add("video_to_play", "<iframe class='embed-responsive' src='/captures/" & HttpUtility.HtmlEncode(video_file) & "'></iframe>")

        End Select

    End Sub

    ''' <summary>
    ''' Handles actions from the cameras page: recording, pan control, recording management (same as
    ''' RecordingsPost but returning to the cameras page's recordings tab) and snapshot refresh.
    ''' </summary>
    Private Sub CamerasPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim action As String

        action = parts("action")
        Select Case action
            Case "record"

                Try
                    ' Recording is refused only when both keeping and uploading recordings are
                    ' off; either setting alone allows it.
                    If Not gKeepRecordings And Not gUploadRecordings Then
                        Me.divToUpdate.Add("message", "Cannot record, enable 'Save Recordings Locally' in Setup")
                    Else
                        ' Starts a fixed 10-second capture for the posted camera ID.
                        HST_Server.FoscamAccess.StartVideoCapture(parts("camid"), 10, "From Camera View")
                        Me.divToUpdate.Add("message", "10 Second Recording Started...")
                    End If
                Catch ex As Exception

                End Try
            Case "pan", "panstop"
                Try
                    Console.WriteLine("PAN:" & parts("direction"))
                    ' The whole parsed query, including direction and camera values, is passed to
                    ' PanCamera for both pan and panstop.
                    clsJSON.PanCamera(parts)
                Catch ex As Exception

                End Try
            Case "delete_video"
                Try
                    Dim target As String = CaptureFilePath(parts("file"))
                    If target <> "" Then File.Delete(target)
                Catch ex As Exception

                End Try

                Try
                    Dim target As String = CaptureFilePath(parts("file").Replace(".mp4", ".json"))
                    If target <> "" Then File.Delete(target)
                Catch ex As Exception

                End Try

                Try
                    Dim target As String = CaptureFilePath(parts("file").Replace(".mp4", ".jpg"))
                    If target <> "" Then File.Delete(target)
                Catch ex As Exception

                End Try

                Global_UtilsHS4.functions._video_to_play = ""
                ' Returns to the cameras page with the recordings tab selected and the same date.
                Me.pageCommands.Add("newpage", "cameras.html?tab=recordings&viewdate=" & parts("date"))

            Case "apply_date"
                Try
                    Dim date_captures As String = parts("date")

                    If Not StringIsNullOrEmpty(date_captures) Then
                        Me.pageCommands.Add("newpage", "cameras.html?tab=recordings&viewdate=" & date_captures)

                    End If

                Catch ex As Exception

                End Try

            Case "play"
                Dim video_file = parts("file")
                Dim date_captured = parts("date")
                Global_UtilsHS4.functions._video_to_play = video_file

                divToUpdate.Add("video_to_play", "<iframe class='embed-responsive' src='/captures/" & HttpUtility.HtmlEncode(video_file) & "'></iframe>")

            ' Refreshes the snapshot file for the camera whose MAC or ID is posted in "camid",
            ' optionally resizing it to the posted width or height.
            Case "updatecam"
                Dim width As Integer = 0
                Dim height As Integer = 0

                Try
                    ' If parsing fails, the values parsed so far are kept and the rest stay 0, and
                    ' 0 means "no resize in that dimension".
                    width = Convert.ToInt32(parts("width"))
                    height = Convert.ToInt32(parts("height"))
                Catch ex As Exception
                End Try

                Dim mac As String = parts("camid")
                Dim camfilename As String = ""

                ' camlock serialises snapshot work, because all requests write into the same
                ' snapshots folder under per-camera file names.
                SyncLock camlock
                    ' Creates the snapshots folder on first use; CreateDirectory does nothing if
                    ' it already exists.
                    Directory.CreateDirectory(FixPath(gExePath & "\html\snapshots"))

                    Dim fbytes() As Byte


                    If Not HST_Server Is Nothing AndAlso Not HST_Server.FoscamAccess Is Nothing Then
                        Try
                            If HST_Server.FoscamAccess.CamList.Count > 0 Then
                                Dim ienum As IDictionaryEnumerator = HST_Server.FoscamAccess.CamList.GetEnumerator
                                While ienum.MoveNext
                                    Dim kv As DictionaryEntry = ienum.Current
                                    Dim cam As HSPI_HSTOUCH.FoscamFinder.CamDesc = DirectCast(kv.Value, HSPI_HSTOUCH.FoscamFinder.CamDesc)

                                    If cam.CamMAC = mac Then
                                        camfilename = cam.CamMAC & ".jpg"
                                        ' Cameras set to use FFMPEG write their own snapshot file
                                        ' from RTSP, so the loop exits without writing bytes here.
                                        If cam.CamUseFFMPEGForSnapshot Then
                                            cam.CreateSnapshotFileUsingRTSP(camfilename)
                                            Exit While
                                        ElseIf cam.CamHasMJPEGStream Then
                                            ' Otherwise bytes come from the MJPEG stream if the
                                            ' camera has one, or else from a download of the
                                            ' camera's snapshot URL.
                                            fbytes = cam.GetMJPEGImage("", 0, 0)
                                        Else
                                            Dim wc As New HSPI_HSTOUCH.HSTServer.MyWebDownloadFile
                                            fbytes = wc.DownloadData(HST_Server.FoscamAccess.GetURL(cam))
                                        End If

                                        Dim cammac As String = cam.CamMAC


                                        Try
                                            ' The file is named <MAC>.jpg, which is the same name
                                            ' the resize step below reads back.
                                            File.WriteAllBytes(FixPath(gExePath & "\html\snapshots\" & camfilename), fbytes)
                                        Catch ex As Exception
                                            Console.WriteLine("Error writing camera image to disk: " & ex.Message)
                                        End Try
                                        Exit While
                                    End If
                                End While
                            End If


                            ' Manual cameras are then searched by CamID. This loop runs even when
                            ' the first list already had a match.
                            Dim ienum2 As IDictionaryEnumerator = HST_Server.ManualCameraAccess.CamList.GetEnumerator
                            While ienum2.MoveNext
                                Dim kv As DictionaryEntry = ienum2.Current
                                Dim cam As HSPI_HSTOUCH.ManualCamera.CamDescManual = DirectCast(kv.Value, HSPI_HSTOUCH.ManualCamera.CamDescManual)

                                If cam.CamID = mac Then
                                    ' Manual cameras with an MJPEG stream or with no URL are read
                                    ' through GetMJPEGImage by camera name; others are downloaded
                                    ' from their URL.
                                    If cam.CamHasMJPEGStream() Or cam.CamURL = "" Then
                                        fbytes = cam.GetMJPEGImage(cam.CamName, 0, 0)
                                    Else
                                        Dim wc As New HSPI_HSTOUCH.HSTServer.MyWebDownloadFile
                                        fbytes = wc.DownloadData(HST_Server.ManualCameraAccess.GetURL(cam.CamName))
                                    End If

                                    Dim cammac As String = cam.CamID
                                    camfilename = cam.CamID & ".jpg"
                                    Try
                                        File.WriteAllBytes(FixPath(gExePath & "\html\snapshots\" & camfilename), fbytes)
                                    Catch ex As Exception
                                        Console.WriteLine("Error writing camera image to disk: " & ex.Message)
                                    End Try


                                    Exit While
                                End If
                            End While

                        Catch ex As Exception
                            ' Any lookup or fetch failure is only written to the console; the
                            ' resize step below still runs on whatever file already exists.
                            Console.WriteLine("Error getting camera image: " & ex.Message)
                        End Try
                    End If

                    ' Backslashes are changed to the platform separator. If no camera matched,
                    ' camfilename is empty, so the path is the snapshots folder itself, and
                    ' File.Exists returns False for a folder, so nothing is resized.
                    Dim camfile As String = FixPath(gExePath & "\html\snapshots\" & camfilename).Replace("\"c, Path.DirectorySeparatorChar)

                    If System.IO.File.Exists(camfile) Then
                        Try
                            ' Resizing happens only when the client asked for a width or a height.
                            If width <> 0 Or height <> 0 Then


                                Dim img As New System.Drawing.Bitmap(camfile)
                                Dim imgw As Integer = img.Width
                                Dim imgh As Integer = img.Height
                                ' Height takes precedence and the aspect ratio is kept. For
                                ' example a 640x480 image with height 240 gives width 240 / 480 *
                                ' 640 = 320, and any posted width is then ignored.
                                If height <> 0 Then
                                    width = height / imgh * imgw
                                ElseIf width <> 0 Then
                                    ' Width alone scales the height the same way; for example
                                    ' width 320 on 640x480 gives height 240.
                                    height = width / imgw * imgh
                                End If
                                Dim ThumbNail As New Bitmap(width, height)

                                Using g As Graphics = Graphics.FromImage(ThumbNail)
                                    g.DrawImage(img, 0, 0, width, height)
                                End Using

                                ' The source Bitmap keeps the file open, so it must be disposed
                                ' before the file can be deleted and overwritten.
                                img.Dispose()
                                Try
                                    ' The original file is deleted and the thumbnail is saved
                                    ' under the same name, so the page keeps using one URL per
                                    ' camera.
                                    File.Delete(camfile)
                                Catch ex As Exception
                                    Console.WriteLine("Error, unable to delete snapshot file: " & ex.Message)
                                End Try


                                ' The save format follows the file extension and falls back to
                                ' JPEG. Names built above always end in .jpg.
                                Dim ext As String = Path.GetExtension(camfile).ToLower()

                                If ext = ".jpg" Then
                                    ThumbNail.Save(camfile, System.Drawing.Imaging.ImageFormat.Jpeg)
                                ElseIf ext = ".png" Then
                                    ThumbNail.Save(camfile, System.Drawing.Imaging.ImageFormat.Png)
                                ElseIf ext = ".gif" Then
                                    ThumbNail.Save(camfile, System.Drawing.Imaging.ImageFormat.Gif)
                                ElseIf ext = ".bmp" Then
                                    ThumbNail.Save(camfile, System.Drawing.Imaging.ImageFormat.Bmp)
                                Else
                                    ThumbNail.Save(camfile, System.Drawing.Imaging.ImageFormat.Jpeg)
                                End If

                                ThumbNail.Dispose()
                            End If
                        Catch ex As Exception
                            ' Resize or save failures are only logged, so a failed resize leaves
                            ' either the original file or no file at all.
                            Console.WriteLine("Error resizing camera snapshot image: " & ex.Message)
                        End Try
                    End If

                End SyncLock

        End Select
    End Sub

#End Region


End Class
