' Loads a catalog of plug-in packages, either from updater_override.json beside the executable or
' from the update server, and deserializes it into the shared UpdaterPackages object.
' CheckUpdateAvailable, PlugIcon, PlugShopItem and DownloadAndInstall all read that shared list,
' so they only see entries after DownloadUpdates has filled it. DownloadAndInstall takes a zip, by
' download or local copy, into Updates4\Zips, then copies it into a per-package folder. There it
' unzips and installs the files, rescans interfaces and writes a JSON record of the item.
' SetPluginState adds or removes a plug-in from settings, creating a license first when
' registration reports one is needed.
Imports System.IO.Compression
Imports System.Net
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler.Classes

Class UpdaterV2
    Private Const UpdaterV2URL As String = "https://updates.example/updates4/updaterv2.json"
    ''' <summary>
    ''' One catalog entry; Json.NET fills fields by name during deserialization, and any key absent
    ''' from the JSON leaves the default shown here.
    ''' </summary>
    Public Class clsUpdaterItem
        Public PackageName As String = ""
        Public EXEFile As String = ""
        Public ID As String = ""
        Public Version As String = ""
        ''' <summary>
        ''' DownloadAndInstall only accepts items whose UC is 63 or 31.
        ''' </summary>
        Public UC As Integer
        Public ZipFile As String = ""
        Public Author As String = ""
        Public Price As String = ""
        Public IconFile As String = ""
        Public StoreURL As String = ""
        Public ReleaseNotesURL As String = ""
        Public Featured As Boolean
        Public ShortDescription As String = ""
        Public SupportURL As String = "https://support.example"
        Public Tags As New List(Of String)
        ''' <summary>
        ''' config_version and plugin_name are set by DownloadAndInstall just before the item is
        ''' serialized to its JSON record.
        ''' </summary>
        Public hs3ulinekey As String = ""
        Public installed As Boolean
        Public beta As Boolean
        Public config_version As String = ""
        Public plugin_name As String = ""
        Public uline As WebUIInterfaces.clsUpdaterLine
    End Class
    Public Class clsUpdaterPackages
        Public Version As String = "4.0.0.0"
        Public Packages As New List(Of clsUpdaterItem)
    End Class
    ''' <summary>
    ''' Shared catalog, replaced as a whole on each non-empty download; until then Packages is
    ''' empty, so lookups return "" or Nothing.
    ''' </summary>
    Public Shared UpdaterPackages As New clsUpdaterPackages
    Public Shared Function DownloadUpdates() As Boolean
        Try
            Dim wc As New WebClient
            Dim result As String
            ' The local override file takes precedence over the network, so the server is not
            ' contacted while it exists.
            If System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\updater_override.json")) Then
                result = System.IO.File.ReadAllText(Global_Utils.FixPath(gExePath & "\updater_override.json"))
                WriteMon("Warning", "Using updater override file: updater_override.json for updates!", "")
            Else
                ' The request carries the hs4 license ID and the executable version in its query
                ' string, built through UpdatesServerURL.
                result = wc.DownloadString(UpdatesServerURL($"{UpdaterV2URL}?license={clsRegister.GetLicenseID("hs4").ToString()}ver={EXEVersion}"))
            End If
            'JSON from hs.web, dump into updateritem
            If result <> "" Then
                ' An empty result leaves the previous catalog in place; TypeNameHandling.None
                ' ignores any type metadata in the JSON and builds only the declared classes.
                Dim json_settings As New JsonSerializerSettings
                json_settings.TypeNameHandling = TypeNameHandling.None
                UpdaterPackages = JsonConvert.DeserializeObject(Of clsUpdaterPackages)(result, json_settings)
            End If
            'Now process on a different thread, dealing with statuses that have been reported
            Dim mywatch As New Stopwatch
            mywatch.Start()
            ' Polls every 100 ms for up to 40 seconds; if the fetch is still in progress, False is
            ' returned, even though the catalog has already been replaced.
            WebUIInterfaces.StartUpdaterProcess()
            Do
                System.Threading.Thread.Sleep(100)
            Loop While WebUIInterfaces.UpdaterFetchInProgress = True And mywatch.ElapsedMilliseconds < 40000
            If WebUIInterfaces.UpdaterFetchInProgress = True Then
                Return False
            End If
        Catch ex As Exception
            ' Network, file and JSON errors all end here and yield False after a console message.
            Console.WriteLine("Error downloading updates: " & ex.Message)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine("More Info: " & ex.InnerException.Message)
            End If
            Return False
        End Try

        Return True
    End Function
    Public Shared Function CheckUpdateAvailable(ByVal ID As String, ByVal PlugVersion As String, beta As Boolean) As String
        'if there is an update available, return the version, otherwise return ""
        Try
            For Each ui As UpdaterV2.clsUpdaterItem In UpdaterPackages.Packages
                If ui.ID = ID Then
                    ' VB And binds tighter than Or, so this reads (IsBeta And beta) Or Not IsBeta;
                    ' non-beta entries always pass.
                    If ui.Version <> PlugVersion And (IsBeta(ui) And beta Or Not IsBeta(ui)) Then
                        If CompareFileVersion(ui.Version, PlugVersion) = 1 Then
                            Return ui.Version
                        End If
                    End If

                End If
            Next
        Catch ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' True when any tag, lowercased and trimmed, starts with "beta", e.g. " Beta2"; a Nothing list
    ''' or entry ends the scan with False.
    ''' </summary>
    Public Shared Function IsBeta(ByVal ui As clsUpdaterItem) As Boolean

        Try
            For Each t As String In ui.Tags
                If t.ToLower.Trim.StartsWith("beta") Then Return True
            Next
        Catch

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Icon of the first entry with a matching ID, or "" when none matches.
    ''' </summary>
    Public Shared Function PlugIcon(ByVal ID As String) As String
        Try
            For Each ui As UpdaterV2.clsUpdaterItem In UpdaterPackages.Packages
                If ui.ID = ID Then
                    Return ui.IconFile
                End If
            Next
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns the catalog's own instance, so changes made by the caller show up in
    ''' UpdaterPackages.
    ''' </summary>
    Public Shared Function PlugShopItem(ByVal ID As String) As clsUpdaterItem
        Try
            For Each ui As UpdaterV2.clsUpdaterItem In UpdaterPackages.Packages
                If ui.ID = ID Then
                    Return ui
                End If
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns "" in every case except a failed license creation; an unknown ID changes nothing.
    ''' </summary>
    Public Shared Function SetPluginState(ByVal ID As String, ByVal enable As Boolean) As String
        'Access Level 1 plug-ins are free
        Try
            Dim plugin As clsPlugInfo = gHSPI.GetCLSPlugin(ID)

            If plugin IsNot Nothing Then
                If enable Then

                    ''******************** START CODE FOR PLUGINS WITH STACKED LICENSES ***************************
                    If plugin.AccessLevel = 1 Then
                        Try
                            ' Access level 1 is added directly, with any AddPlugin error ignored.
                            gHSPI.pluginSetting.AddPlugin(plugin.PluginName, plugin.InstanceName)
                        Catch ex As Exception
                        End Try
                    ElseIf plugin.AccessLevel > 1 And clsRegister.GetRegistrationStatus(plugin.PluginName, False, False, plugin.HSOwned, plugin.ID) = Enums.REGISTRATION_MODES.License_Needed Then
                        ' Reached only for access levels above 1 whose registration reports
                        ' License_Needed; an empty string from CreatePluginLicense counts as
                        ' success.
                        Dim res As String = clsRegister.CreatePluginLicense(plugin.PluginName)
                        If res = "" Then
                            Try
                                gHSPI.pluginSetting.AddPlugin(plugin.PluginName, plugin.InstanceName)
                            Catch ex As Exception
                            End Try
                        Else
                            Return "There was a problem obtaining a license for this plugin: " & res
                        End If
                    Else
                        Try
                            gHSPI.pluginSetting.AddPlugin(plugin.PluginName, plugin.InstanceName)
                        Catch ex As Exception
                        End Try
                    End If

                    '******************** END CODE FOR PLUGINS WITH STACKED LICENSES ***************************

                Else
                    ' RemovePlugin is not wrapped; if it throws, the outer Catch skips the
                    ' re-initialization below and still returns "".
                    gHSPI.pluginSetting.RemovePlugin(plugin.PluginName, plugin.InstanceName)
                End If

                'Still need to call InitIOPlugins routine, but with new plugin management it doesn't actually init plugs any more, just tracks status
                gHSPI.InitIOPlugins(True, True)
                ' Runs after InitIOPlugins for both enabling and disabling.
                gWebServer.UpdateASPHostAssemblies()
            End If


        Catch Ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Finds the entry matching ID, exact Version string and an allowed UC, then installs it.
    ''' Returns "" on success and a message on known failures.
    ''' </summary>
    Public Shared Function DownloadAndInstall(ByVal id As String, ByVal version As String) As String
        'Get the package and download it
        Try
            Dim f As String = ""
            Dim u As clsUpdaterItem = Nothing
            Dim found As Boolean
            For Each up As UpdaterV2.clsUpdaterItem In UpdaterPackages.Packages
                ' u is assigned on every pass, so after a loop with no match it holds the last
                ' entry; the found flag guards its use.
                u = up
                If up.ID = id And up.Version = version And (up.UC = 63 Or up.UC = 31) Then
                    found = True
                    Exit For
                End If
            Next
            If found = True Then
                WriteMon(ELogType.Info, "Plugin Updater", "Plugin install for " & u.PackageName & " starting...")
                ' Only the file name of ZipFile is kept, so any URL path or folder in it is
                ' dropped from the local zip name.
                f = FixPath(gExePath & "\Updates4\Zips\" & System.IO.Path.GetFileName(u.ZipFile))
                System.IO.Directory.CreateDirectory(FixPath(gExePath & "\Updates4\Zips"))
                If u.ZipFile.Contains("//") Then
                    'download the file to a zip name
                    Try
                        Dim l_WebClient As New System.Net.WebClient
                        l_WebClient.DownloadFile(u.ZipFile, f)
                    Catch ex As Exception
                        Return "Error downloading update, bad or missing zip file: " & ex.Message
                    End Try
                Else
                    'copy the file to a zip name
                    Try
                        Console.WriteLine("source:" & System.IO.Path.GetFileName(f))
                        Console.WriteLine("dest  :" & f)
                        ' File.Copy without overwrite throws when the target zip already exists,
                        ' and that surfaces as the copy error message.
                        System.IO.File.Copy(System.IO.Path.GetFileName(f), f)
                    Catch ex As Exception
                        Return "Error copying local file: " & ex.Message
                    End Try

                End If
                'unzip the file
                Dim destpath As String = ""
                Dim ZipFile As String = ""
                ZipFile = System.IO.Path.GetFileName(u.ZipFile)
                ' No separator is placed between name and version, e.g. PackageName "Foo" with
                ' Version "1.2" gives Updates4\Foo1.2.
                destpath = gExePath & "\Updates4\" & u.PackageName & u.Version
                If Not System.IO.Directory.Exists(FixPath(gExePath & "\Updates4\" & u.PackageName & u.Version)) Then
                    Try
                        System.IO.Directory.CreateDirectory(FixPath(gExePath & "\Updates4\" & u.PackageName & u.Version))
                    Catch ex As Exception
                        WriteMon(ELogType.Error, "Plugin Updater", "Unable to create directory: " & destpath & " :" & ex.Message)
                        Return False
                    End Try
                End If
                Try
                    ' A leftover zip in the package folder is deleted first. The copy then runs
                    ' only when the source in Zips exists, so a missing download gets a clearer
                    ' message.
                    If My.Computer.FileSystem.FileExists(FixPath(destpath & "\" & ZipFile)) Then
                        System.IO.File.Delete(FixPath(destpath & "\" & ZipFile))
                    End If
                    If Not My.Computer.FileSystem.FileExists(FixPath(gExePath & "\Updates4\Zips\" & ZipFile)) Then
                        Return "Installation of package " & u.PackageName & " failed.  The installation file '" & ZipFile & "' does not exist.  Please retry download."
                    End If
                    FileCopy(FixPath(gExePath & "\Updates4\Zips\" & ZipFile), FixPath(destpath & "\" & ZipFile))
                Catch ex As Exception
                    Return "Unable to copy ZIP file " & ZipFile & " :" & ex.Message
                End Try
                Try
                    Zip.Updater_UnZipFile(FixPath(destpath & "\" & ZipFile), "", True, True, "")
                Catch ex As Exception
                    Return "Unzipping package: " & ZipFile & " :" & ex.Message
                End Try

                ' InstallFiles works on the extracted folder, and a False result stops the install
                ' before any cleanup or record writing.
                If UpdaterUtils.InstallFiles(destpath) = False Then
                    Return "Installation of package " & u.PackageName & " failed. Try disabling the plugin first, then re-try the update."
                End If
                ' Failure to delete either zip copy is ignored; installation already succeeded.
                Try
                    System.IO.File.Delete(FixPath(gExePath & "\Updates4\Zips\" & ZipFile))
                    System.IO.File.Delete(FixPath(destpath & "\" & ZipFile))
                Catch ex As Exception

                End Try
                ' The plug-in lookup runs after the interface rescan; if it finds nothing,
                ' plugin_name keeps its catalog value.
                gHSPI.FindInterfaces(True)
                Dim ci As clsPlugInfo = gHSPI.GetCLSPlugin(u.ID)
                Dim json_settings As New JsonSerializerSettings
                ' TypeNameHandling.Auto writes $type only where a value's runtime type differs
                ' from its declared type.
                json_settings.TypeNameHandling = TypeNameHandling.Auto
                Dim s As String
                u.config_version = "3"
                If ci IsNot Nothing Then u.plugin_name = ci.PluginName
                s = JsonConvert.SerializeObject(u, json_settings)
                ' The record is named after EXEFile, e.g. "HSPI_Foo" gives HSPI_Foo.json beside
                ' the executable, overwriting any earlier one.
                System.IO.File.WriteAllText(FixPath(gExePath & "\" & u.EXEFile & ".json"), s)
                WriteMon(ELogType.Info, "Plugin Updater", "Plugin " & u.PackageName & " installed successfully.")
            Else
                Return "Error, package not found!"
            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function
End Class
