' Holds module-level helpers: an update check and installer, inspection of an event's actions,
' hardware and disk queries, a zip builder, a process launcher and small download helpers.
' CheckUpdateAvailable fetches the update control file, saves it as an INI file and fills the
' globals UpdateFile, UpdateFileURL, UpdateFileMD5SUM, ServerFileName and their beta twins.
' UpdateNow reads those globals, so the check must run first. UpdateNow then downloads the
' package, verifies its checksum with MD5Gen and ByteArrayToHex, and hands it to msiexec.
' CreateFromDirectoryLocal relies on GetEntryNames, and NumericComparer passes string pairs to
' StringLogicalComparer.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Management
Imports System.IO.Compression
Imports Scheduler.clsDeviceEnumeration
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui
Imports Scheduler.clsJsonParser
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.UI.WebControls
Imports Scheduler.ThermostatScheduler.clsOutdoorTemp
Imports System.Drawing.Imaging
Imports System.Diagnostics.CodeAnalysis
Imports HomeSeer.PluginSdk.Devices


Partial Module Global_Utils

#Region "Public Global Variables"
#End Region

    ''' <summary>
    ''' Picks the server file name and URL by beta from globals set by CheckUpdateAvailable. Returns
    ''' "" once msiexec has been started, or an error text at the first step that fails. The "" does
    ''' not mean the install succeeded, since the process is not awaited.
    ''' </summary>
    Friend Function UpdateNow(ByVal beta As Boolean) As String
        Dim WR As New clsWebRetrieval
        Dim res As String
        Dim fp As String = ""
        Dim srvFileName As String = ""
        Try
            WR.ByteArray = False
            If beta = True Then
                srvFileName = ServerFileNameBeta
                fp = UpdateFileURLBeta
            Else
                srvFileName = ServerFileName
                fp = UpdateFileURL
            End If

            Console.WriteLine($"Downloading update file {FixPath(gExePath & "/" & srvFileName)}")
            WR.FileName = FixPath(gExePath & "/" & srvFileName)
            WR.Host = fp.Substring(0, fp.IndexOf("/", 7))
            WR.Port = 80
            WR.Strip_Tags = False
            WR.WebPage = fp.Substring(fp.IndexOf("/", 7))
            WR.GetURL()
        Catch ex As Exception
            Console.WriteLine($"Error downloading file: {ex.Message}")
            Return "Error downloading file: " & ex.Message
        End Try

        ' Blocks the caller with no timeout, polling every 10 ms. Application here is the module's
        ' own class, which pumps messages only when a Windows Forms message loop is running.
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop Until WR.Finished

        Try
            ' The retrieval reports failure as a string result starting with "ERROR". Any other
            ' result type is taken as a finished download.
            If WR.ReturnValue IsNot Nothing Then
                If TypeOf WR.ReturnValue Is String Then
                    res = WR.ReturnValue
                    If res.StartsWith("ERROR") Then
                        Return "Error downloading update file(" & fp & ": " & res & ")"
                    End If
                End If
            End If
        Catch ex As Exception
            'download should have thrown error earlier
        End Try

        ' The checksum is checked only for the non-beta package and only when the control file
        ' gave MD5SUM. MD5Gen returns uppercase hex or "" when the file cannot be read, and ""
        ' never equals a non-empty sum, so an unreadable file is reported as a mismatch.
        If Not beta AndAlso Not String.IsNullOrEmpty(UpdateFileMD5SUM) Then
            Dim fileSum As String = MD5Gen(FixPath(gExePath & "/" & srvFileName))
            If Not String.Equals(fileSum, UpdateFileMD5SUM.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Console.WriteLine($"Update file checksum does not match for {FixPath(gExePath & "/" & srvFileName)}")
                Return "Error downloading update file(" & fp & ": checksum does not match)"
            End If
        End If

        Try
            ' Clears the previous install log, which msiexec rewrites through the /Log switch
            ' below.
            File.Delete($"{gExePath}\html\hs4update.txt")
        Catch ex As Exception
            'this may fail if a user has logged in over remote desktop
            'and the files are locked. But later when the service is run
            'it will re-logon with local credentials. and will be allowed
            'write to the original file. if the file is openable here.
        End Try

        'stop ixtenor
        KillUnmanagedProcess("IxteNor", 0, 0)

        'now install
        Dim appComponent As New ProcessStartInfo()
        appComponent.FileName = "msiexec"
        ' /i installs the downloaded package, /quiet shows no UI, /forcerestart restarts the
        ' machine afterwards, and /Log writes the installer log to html\hs4update.txt.
        appComponent.Arguments = $"/i ""{gExePath}\{srvFileName}"" /quiet /forcerestart /Log ""{gExePath}\html\hs4update.txt"""
        Process.Start(appComponent)
        Return ""

    End Function

    ''' <summary>
    ''' Clears the four update globals first, so a failed check leaves no stale offer. Returns the
    ''' newer version or "". error_message is written only on the failure paths and is otherwise
    ''' left as the caller passed it.
    ''' </summary>
    Friend Function CheckUpdateAvailable(ByRef error_message As String) As String

        Dim res As String
        UpdateFile = ""
        UpdateAvailable = ""
        UpdateAvailableBeta = ""
        UpdateFileBeta = ""

        Dim update_control_filename As String = "hs4update.txt"

        WriteMon("Info", "Checking for updates...", "", 0, "HomeSeer", 0, True)

        Try
            ' The query string carries the license ID and the running version. The URL passes
            ' through UpdaterUtils.UpdatesServerURL before use.
            Dim update_url = UpdaterUtils.UpdatesServerURL("https://updatercontrol.example/updates4/" & update_control_filename & "?license=" & clsRegister.GetLicenseID("hs4").ToString() & "&ver=" & EXEVersion)
            Dim wc2 As New WebClient
            res = wc2.DownloadString(update_url)
        Catch ex As Exception
            error_message = "Error downloading updates file"
            WriteMon("Error", "Downloading update control file", "", 0, "HomeSeer", 0, True)
            Return ""
        End Try

        ' The server signals failure in the body with an "ERROR" prefix, not through the request
        ' failing.
        If res.StartsWith("ERROR") Then
            error_message = "Error downloading updates file: " & res
            WriteMon("Error", "Downloading update control file: " & res, "", 0, "HomeSeer", 0, True)
            Return ""
        End If

        ' The body is written to the Updates4 folder so CiniFile can read it, and every key comes
        ' from the [HS4] section.
        File.WriteAllText(FixPath(gExePath & "\Updates4\" & update_control_filename), res)
        Dim IniFile = FixPath(gExePath & "\Updates4\" & update_control_filename)

        Dim sVersion As String = ""

        Dim CIni As New CiniFile

        CIni.INIFile = IniFile
        Dim section = "HS4"
        sVersion = CIni.GetFile(section, "Version")
        UpdateFile = CIni.GetFile(section, "FilePath")
        UpdateFileURL = CIni.GetFile(section, "URL")
        ' The [APPDIR] placeholder in the file path is replaced with the program folder.
        UpdateFile = UpdateFile.Replace("[APPDIR]", FixPath(gExePath))
        UpdateFileMD5SUM = CIni.GetFile(section, "MD5SUM")
        ServerFileName = CIni.GetFile(section, "ServerFileName")
        ReleaseNotesURL = CIni.GetFile(section, "ReleaseNotesURL")

        'check beta
        UpdateFileBeta = CIni.GetFile(section, "FilePathBeta")
        UpdateFileURLBeta = CIni.GetFile(section, "URLBeta")
        ServerFileNameBeta = CIni.GetFile(section, "ServerFileNameBeta")
        ReleaseNotesURLBeta = CIni.GetFile(section, "ReleaseNotesURLBeta")


        WriteMon("Info", "Latest update available is: " & sVersion, "", 0, "HomeSeer", 0, True)

        If sVersion <> "" Then
            ' UpdateAvailable is set only when CompareFileVersion returns true for the offered and
            ' running versions.
            If CompareFileVersion(sVersion, EXEVersion) Then

                UpdateAvailable = sVersion

                ' A missing file path or URL is logged and put in error_message, but the version
                ' is still returned.
                If UpdateAvailable = "" Or UpdateFile = "" Or UpdateFileURL = "" Then
                    error_message = "Error downloading updates file, version, URL or file specification missing in control file."
                    WriteMon("Error", "Error downloading updates file, version, URL or file specification missing in control file.", "", 0, "HomeSeer", 0, True)
                End If
            End If
        End If

        'try to get beta version - ok to fail if there is none posted
        sVersion = CIni.GetFile(section, "VersionBeta")
        ' The beta version is recorded without being compared to the running version. The log line
        ' below may show an empty version.
        If sVersion <> "" Then
            UpdateAvailableBeta = sVersion
        End If

        WriteMon("Info", "Latest BETA update available is: " & sVersion, "", 0, "HomeSeer", 0, True)
        Return UpdateAvailable

    End Function

    ''' <summary>
    ''' Keeps digits and "-", turns the last other character into the current culture's decimal
    ''' separator, and drops the rest. For "1,234.56" the last non-digit is "." at index 5, so the
    ''' "," is dropped and the result is "1234.56", or "1234,56" where "," is the separator. The
    ''' result is a string, not a Double.
    ''' </summary>
    Public Function ToDouble(aString As String) As String
        Dim result As String = ""
        Dim sepChar As String = ""
        Dim ci As New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name)

        ' In VB, comparing a string to Nothing is also true for "", so both null and empty input
        ' return "".
        If aString = Nothing Then Return result

        sepChar = ci.NumberFormat.NumberDecimalSeparator
        Dim lastSep As Integer = -1
        For i As Integer = 0 To aString.Length - 1
            If Not Char.IsNumber(aString(i)) AndAlso aString(i) <> "-"c Then lastSep = i
        Next
        For i As Integer = 0 To aString.Length - 1
            Dim aChar As Char = aString(i)
            If Char.IsNumber(aChar) OrElse aChar = "-"c Then
                result = result & aChar
            ElseIf i = lastSep Then
                result = result & sepChar
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Capitalises the first letter of each word through StrConv, with locale 0.
    ''' </summary>
    Public Function ToProper(aString As String) As String
        Return StrConv(aString, VbStrConv.ProperCase, 0)
    End Function
    ''' <summary>
    ''' Returns "" when the assembly has no file-version attribute.
    ''' </summary>
    Public Function GetAssemblyFileVersion() As String
        For Each a As System.Attribute In System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(False)
            If TypeOf (a) Is System.Reflection.AssemblyFileVersionAttribute Then
                Return (CType(a, System.Reflection.AssemblyFileVersionAttribute)).Version
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns true when the event has a wait longer than 5 seconds or a speak action with
    ''' audio_wait set. The event's own actions are searched first. Global actions are searched only
    ''' when a global-actions entry was seen and no wait was found yet. A missing event or any error
    ''' gives false.
    ''' </summary>
    Public Function EventContainsWaitAction(ByRef ei As EventItem) As Boolean
        Dim act As EvAct_BASE
        Dim ev As EventClass
        Dim hasWait As Boolean
        Dim hasGlobalActions As Boolean

        Try
            ' A deleted event either throws here or returns Nothing, and both paths lead to the
            ' return of false below.
            ev = EventManager.GetEvent(ei.evref)
        Catch ex As Exception
            ev = Nothing
            WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", it was deleted", "", 0, "HomeSeer", 0, True)
        End Try
        If ev Is Nothing Then Return False

        hasWait = False
        hasGlobalActions = False
        Try
            Dim waitAction As EvACT_WAIT
            Dim speakAction As EvACT_SPEAK
            For Each act In ev.GetEventActions()
                If act IsNot Nothing Then
                    If act.Action_Type = ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then
                        hasGlobalActions = True
                    End If
                    If act.Action_Type = ACTION_TYPE.ACTION_WAIT Then
                        waitAction = Nothing
                        Try
                            waitAction = CType(act, EvACT_WAIT)
                        Catch ex As Exception
                            waitAction = Nothing
                        End Try
                        If waitAction Is Nothing Then Continue For
                        ' The limit is strict: a wait of exactly 5 seconds does not count, while
                        ' 5.5 seconds does.
                        If waitAction.WaitPeriod.TotalSeconds > 5 Then
                            hasWait = True
                            Exit For
                        End If
                    End If
                    If act.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                        speakAction = Nothing
                        Try
                            speakAction = CType(act, EvACT_SPEAK)
                        Catch ex As Exception
                            speakAction = Nothing
                        End Try
                        If speakAction IsNot Nothing AndAlso speakAction.audio_wait Then
                            hasWait = True
                            Exit For
                        End If
                    End If
                End If
            Next

            If hasGlobalActions AndAlso Not hasWait Then
                For Each act In ev.GetEventGlobalActions()
                    If act IsNot Nothing Then
                        If act.Action_Type = ACTION_TYPE.ACTION_WAIT Then
                            waitAction = Nothing
                            Try
                                waitAction = CType(act, EvACT_WAIT)
                            Catch ex As Exception
                                waitAction = Nothing
                            End Try
                            If waitAction Is Nothing Then Continue For
                            If waitAction.WaitPeriod.TotalSeconds > 5 Then
                                hasWait = True
                                Exit For
                            End If
                        End If
                        If act.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                            speakAction = Nothing
                            Try
                                speakAction = CType(act, EvACT_SPEAK)
                            Catch ex As Exception
                                speakAction = Nothing
                            End Try
                            If speakAction IsNot Nothing AndAlso speakAction.audio_wait Then
                                hasWait = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            Return hasWait
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns true when the baseboard maker equals "microsoft corporation", ignoring case. With
    ''' several boards, the last one decides. Only ManagementException is caught, returning the
    ''' result so far; other errors propagate.
    ''' </summary>
    Public Function DetectVirtualMachine() As Boolean
        Dim isVM As Boolean = False
        Dim searcher As ManagementObjectSearcher
        Try
            searcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BaseBoard")
            For Each mo As ManagementObject In searcher.Get()
                isVM = mo("Manufacturer").ToString().ToLower() = "microsoft corporation".ToLower()
            Next
            Return isVM
        Catch ex As ManagementException
            Return isVM
        End Try
    End Function

    ''' <summary>
    ''' Returns the last listed baseboard maker in lowercase, or "" on a WMI error.
    ''' </summary>
    Public Function MotherboardMFG() As String
        Dim mfg As String = ""
        Dim searcher As ManagementObjectSearcher
        Try
            searcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BaseBoard")
            For Each mo As ManagementObject In searcher.Get()
                mfg = mo("Manufacturer").ToString().ToLower()
            Next
            Return mfg
        Catch ex As ManagementException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Scans gHSPI.TifList in index order and returns the first entry whose ID matches. It returns
    ''' Nothing when nothing matches or when any step throws, for example on an entry that is not a
    ''' clsPlugInfo.
    ''' </summary>
    Public Function GetPluginByID(id As String) As clsPlugInfo
        Try
            Dim pi As clsPlugInfo = Nothing
            For i As Integer = 0 To gHSPI.TifList.Count - 1
                pi = CType(gHSPI.TifList.GetByIndex(i), clsPlugInfo)
                If pi.ID = id Then
                    Return pi
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the voice commands before queuing the save, so the commands are refreshed even
    ''' though the save itself happens later.
    ''' </summary>
    Public Sub SaveDevice(dv As DeviceClass)
        gSpeech.CreateVoiceCommands()
        HSDB.QueueDeviceSave(DBDoWhat.SaveDevice, dv)
    End Sub

    ''' <summary>
    ''' FileMode.Append creates the file when it is missing and writes after any existing content.
    ''' </summary>
    Public Sub AppendAllBytes(path As String, bytes As Byte())
        Using stream As New FileStream(path, FileMode.Append)
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Zips every file under the source folder, subfolders included, that passes filter. A file
    ''' that cannot be added is logged and skipped, so the archive is still produced. An empty path
    ''' is rejected like a null one, and an existing destination is overwritten.
    ''' </summary>
    Public Sub CreateFromDirectoryLocal(sourceDirectoryName As String, destinationArchiveFileName As String, compressionLevel As System.IO.Compression.CompressionLevel, includeBaseDirectory As Boolean, entryNameEncoding As System.Text.Encoding, filter As Predicate(Of String))
        If String.IsNullOrEmpty(sourceDirectoryName) Then
            Throw New ArgumentNullException("sourceDirectoryName")
        End If
        If String.IsNullOrEmpty(destinationArchiveFileName) Then
            Throw New ArgumentNullException("destinationArchiveFileName")
        End If
        ' Entry names are computed for every file, filtered or not, so files(i) and entryNames(i)
        ' stay aligned by index.
        Dim files As String() = Directory.GetFiles(sourceDirectoryName, "*", SearchOption.AllDirectories)
        Dim entryNames As String() = GetEntryNames(files, sourceDirectoryName, includeBaseDirectory)
        Using fs As New FileStream(destinationArchiveFileName, FileMode.Create)
            Using archive As New ZipArchive(fs, ZipArchiveMode.Create)
                For i As Integer = 0 To files.Length - 1
                    If filter(files(i)) Then
                        Try
                            archive.CreateEntryFromFile(files(i), entryNames(i), compressionLevel)
                        Catch ex As Exception
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "A file cannot be accessed and will be skipped. If this is a plugin owned file the plugin author needs to implement the backup HSEvent: " & ex.Message)
                        End Try
                    End If
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Strips the source folder and its separator from each path. For "C:\data" and
    ''' "C:\data\a\b.txt", length is 7+1, giving "a\b.txt". With includeBaseName the folder becomes
    ''' "C:\", length 3 with no +1, giving "data\a\b.txt".
    ''' </summary>
    Private Function GetEntryNames(names As String(), sourceFolder As String, includeBaseName As Boolean) As String()
        If names Is Nothing OrElse names.Length = 0 Then
            Return New String() {}
        End If
        If includeBaseName Then
            sourceFolder = Path.GetDirectoryName(sourceFolder)
        End If
        Dim length As Integer = If(String.IsNullOrEmpty(sourceFolder), 0, sourceFolder.Length)
        ' One is added for the separator only when the folder does not already end in one, so
        ' "C:\" and "C:\data\" strip correctly.
        If length > 0 AndAlso sourceFolder IsNot Nothing AndAlso sourceFolder(length - 1) <> Path.DirectorySeparatorChar AndAlso sourceFolder(length - 1) <> Path.AltDirectorySeparatorChar Then
            length += 1
        End If
        Dim result As String() = New String(names.Length - 1) {}
        For i As Integer = 0 To names.Length - 1
            result(i) = names(i).Substring(length)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the file's MD5 as 32 uppercase hex characters, or "" if the file cannot be opened or
    ''' read.
    ''' </summary>
    Public Function MD5Gen(filename As String) As String
        Try
            Dim md5Hasher As MD5 = MD5.Create()
            Dim fs As FileStream = File.OpenRead(filename)
            Dim hash As Byte() = md5Hasher.ComputeHash(fs)
            fs.Close()
            Return ByteArrayToHex(hash)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits, so {10, 255} gives "0AFF". A null array ends in
    ''' the catch and gives "".
    ''' </summary>
    Public Function ByteArrayToHex(barray As Byte()) As String
        Try
            Dim result As String = ""
            For i As Integer = 0 To barray.Length - 1
                result &= barray(i).ToString("x2").ToUpper()
            Next
            Return result
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' TotalFreeSpace throws for a drive that is not ready, and the catch then returns the drives
    ''' listed so far. So one such drive ends the listing early.
    ''' </summary>
    Public Function DriveFreeSpace() As List(Of DriveSpace)
        Dim drives As New List(Of DriveSpace)
        Try
            Dim di As DriveInfo
            For Each di In DriveInfo.GetDrives()
                Dim ds As New DriveSpace
                ds.drive = di.Name
                ds.space = di.TotalFreeSpace
                drives.Add(ds)
            Next
            Return drives
        Catch ex As Exception
            Return drives
        End Try
    End Function

    ''' <summary>
    ''' Finds the drive whose name equals the root of the program folder, ignoring case. For
    ''' gExePath "C:\HS4" the root "C:\" matches the drive named "C:\". Returns -1 when no drives
    ''' were listed and 0 when none matches.
    ''' </summary>
    Public Function GetFreeDiskSpace() As Long
        Dim space As Long
        Dim drives As List(Of DriveSpace) = DriveFreeSpace()
        Dim app_path As String = FixPath(gExePath)
        Console.WriteLine("app_path: " & app_path)
        If drives.Count > 0 Then
            For Each ds As DriveSpace In drives
                Console.WriteLine("Drive: " & ds.drive & " Space: " & ds.space.ToString())
                If String.Equals(ds.drive, Path.GetPathRoot(Path.GetFullPath(FixPath(gExePath))), StringComparison.OrdinalIgnoreCase) Then
                    space = ds.space
                    Exit For
                End If
            Next
        Else
            Return -1
        End If
        Return space
    End Function

    ''' <summary>
    ''' Writes the NoAutoUpdate policy value: 0 when enable is true, 1 when it is false. The key
    ''' must be writable under HKLM, and every failure is silently ignored.
    ''' </summary>
    Public Sub SetWindowsUpdates(enable As Boolean)
        Try
            Using key As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU")
                If enable Then
                    key.SetValue("NoAutoUpdate", 0, Microsoft.Win32.RegistryValueKind.DWord)
                Else
                    key.SetValue("NoAutoUpdate", 1, Microsoft.Win32.RegistryValueKind.DWord)
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The caller sets file, params and directory before LaunchAppThread runs, and the method reads
    ''' them without locking.
    ''' </summary>
    Public Class clsLaunchApp
        Public file As String
        Public params As String
        Public directory As String
        Public DefPri As System.Diagnostics.ProcessPriorityClass
        Sub New()
            DefPri = ProcessPriorityClass.BelowNormal
        End Sub

        <MTAThread>
        Public Sub LaunchAppThread()
            Dim objProcessInfo As New ProcessStartInfo()
            Dim ps As Process
            Dim arg As String = ""

            Try

                arg = file

                If Not directory Is Nothing Then
                    ' The directory is prepended only when file has no "\", "/" or ":", meaning it
                    ' is a bare name. Directory "C:\scripts" and file "run.bat" give
                    ' "C:\scripts\run.bat". An empty directory leaves the file as it is.
                    If Not (InStr(arg, "\") > 0 Or InStr(arg, "/") > 0 Or InStr(arg, ":") > 0) Then
                        If directory.Trim.EndsWith("\") Then
                            arg = directory & file
                        Else
                            If directory <> "" Then arg = directory & "\" & file
                        End If
                    End If
                End If

                ' The program writes paths with "\"; the system is given its own separator.
                objProcessInfo.FileName = arg.Replace("\"c, IO.Path.DirectorySeparatorChar)
                If Not params Is Nothing Then objProcessInfo.Arguments = params

                ' With no directory given, the process starts in the scripts folder under the
                ' program folder.
                If directory Is Nothing Then
                    objProcessInfo.WorkingDirectory = FixPath(gExePath & "\scripts").Replace("\"c, IO.Path.DirectorySeparatorChar)
                Else
                    objProcessInfo.WorkingDirectory = directory.Replace("\"c, IO.Path.DirectorySeparatorChar)
                End If

                ps = Process.Start(objProcessInfo)
                ' The process ID is stored in IxteNorProcessID when params mention IxteNor or when
                ' file ends in \HS2SENTRY.EXE, ignoring case.
                If (params IsNot Nothing AndAlso params.Contains("IxteNor")) OrElse file.ToUpper.EndsWith("\HS2SENTRY.EXE") Then
                    IxteNorProcessID = ps.Id
                End If
            Catch ex As Exception
                WriteMon("Warning", "Starting application " & file & " :" & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End Sub
    End Class

    Private Class webhookpostdata
        Public type As String = ""
        Public data As New webhookdevice
    End Class

    Private Class webhookdevice
        Public ref As Integer
        Public name As String = ""
        Public location As String = ""
        Public location2 As String = ""
        Public value As Double
        Public status As String
        Public last_change As Date
    End Class

    Public Class DateWildcards
        Public AnyDay As Boolean
        Public AnyMonth As Boolean
        Public AnyYear As Boolean
    End Class

    ''' <summary>
    ''' Runs GetURLReal on its own thread. The caller sets the fields, calls GetURL, polls done,
    ''' then reads rval. The thread is created with the instance, and a .NET thread cannot be
    ''' started twice, so each instance serves one request.
    ''' </summary>
    Public Class GetURLHelper
        Private urlthread As New System.Threading.Thread(AddressOf GetURLProc)
        Public host_str As String
        Public page As String
        Public strip_tags As Boolean
        Public port As Integer
        Public done As Boolean = False
        Public rval As String
        Public UTF8 As Boolean = False

        Public Sub GetURL()
            urlthread.Name = "GetURL Helper"
            urlthread.Start()
        End Sub

        Private Sub GetURLProc()
            rval = GetURLReal(host_str, page, strip_tags, port, UTF8)
            ' done is set only after rval has been assigned, so a caller that sees done can read
            ' the result.
            done = True
        End Sub
    End Class

    Public Class SearchResult
        Public WhereFrom As String = ""
        Public dv As DeviceClass = Nothing
        Public ev As EventClass = Nothing
    End Class

    ''' <summary>
    ''' Inside the module this class hides the Windows Forms Application, so calls such as the one
    ''' in UpdateNow pump messages only when a message loop exists.
    ''' </summary>
    Public Class Application
        Public Shared Sub DoEvents()
            If System.Windows.Forms.Application.MessageLoop Then System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class

    ''' <summary>
    ''' Downloads a URL into data asynchronously. busy stays true from DownloadData until the
    ''' completion handler runs or starting the download fails.
    ''' </summary>
    Private Class MyWebDownloadFile

        Dim WithEvents wc As WebClient
        Public data() As Byte = Nothing
        Public busy As Boolean = False
        Public Sub Cancel()
            wc.CancelAsync()
        End Sub
        Public Sub DownloadData(url As String)
            Try
                busy = True

                Dim FileNameAttr As String = url
                Dim i As Integer

                Dim bAuth As Boolean
                Dim sAuthUser As String = ""
                Dim sAuthPass As String = ""
                Dim sTemp As String

                If InStr(UCase(FileNameAttr), "HTTP") = 0 Then
                    FileNameAttr = "HTTP://" & FileNameAttr
                End If

                i = InStr(FileNameAttr, "//")
                sTemp = Mid(FileNameAttr, i + 2)

                i = InStr(sTemp, "@")
                If i = 0 Then
                    bAuth = False
                Else
                    bAuth = True
                    sTemp = Mid(sTemp, 1, i - 1)

                    sAuthUser = MidString(sTemp, 1, ":")
                    sAuthPass = MidString(sTemp, 2, ":")
                    i = InStr(FileNameAttr, "@")
                    FileNameAttr = Mid(FileNameAttr, 1, InStr(FileNameAttr, "//") + 1) & Mid(FileNameAttr, i + 1)
                End If

                If bAuth = True Then
                    wc.Credentials = New System.Net.NetworkCredential(sAuthUser, sAuthPass, "")
                End If

                Dim uri As New System.Uri(FileNameAttr)

                wc.DownloadDataAsync(uri)

            Catch ex As Exception
                busy = False
            End Try
        End Sub
        Public Sub New()
            wc = New WebClient
            AddHandler wc.DownloadDataCompleted, AddressOf DownloadCompleted
        End Sub

        ''' <summary>
        ''' Reading e.Result throws when the download failed or was cancelled. The catch then clears
        ''' busy and leaves data as it was.
        ''' </summary>
        Private Sub DownloadCompleted(sender As Object, e As DownloadDataCompletedEventArgs)
            Try
                data = e.Result
                busy = False
            Catch ex As Exception
                busy = False
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A non-generic IComparer for sorts over object collections. Two strings are ordered by
    ''' StringLogicalComparer, and every other pair gives -1.
    ''' </summary>
    Public Class NumericComparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
            Implements IComparer.Compare

            If TypeOf (x) Is String AndAlso TypeOf (y) Is String Then
                Return StringLogicalComparer.Compare(DirectCast(x, String), DirectCast(y, String))
            End If
            Return -1

        End Function

    End Class
    <SuppressMessage("ReSharper", "UnusedType.Global")>
    <SuppressMessage("ReSharper", "InconsistentNaming")>
    Partial Public Class StringLogicalComparer
    End Class

End Module
