' Fetches the updater control list from the update server, parses its comma-separated rows into
' UpdatesFileLines, and runs a background worker that downloads, unpacks and installs the rows
' queued in DownloadParts. GetUpdatesFile stores the raw text in UpdaterData, which
' LoadUpdatesFile then splits, trims and filters, optionally pulling in remote rows named by '@'
' lines. InitUpdater starts the worker once, and UpdaterStartDownloads signals
' MREV_StartDownloading to wake it. For each queued row the worker calls DownloadUpdate and then
' UpdateSingleComponent, which hands the unpacked package folder to InstallFiles to execute its
' install.txt command rows. Only rows whose download failed are put back in the queue, and the
' pending flags of the displayed updater lines are recomputed from what remains.
Option Explicit On

Imports System
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Data.SqlClient
Imports Scheduler.WebUIInterfaces
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Runtime.InteropServices
Imports HomeSeer.PluginSdk

''' <summary>
''' Module-level fields below are shared by the page code and the download worker thread; inside
''' this module DownloadParts is only cleared or refilled while DownloadPartsLock is held.
''' </summary>
Module UpdaterUtils

    ''' <summary>
    ''' Column indexes of one comma-separated control row, used as words(Part_Entry.X) after a Split
    ''' on ','. Code that reads Reg_Name or a later column needs at least 13 fields or the index
    ''' throws; the placeholder rows built in LoadUpdatesFile have 15 fields, so they can be indexed
    ''' up to InfoFile.
    ''' </summary>
    Public Enum Part_Entry
        Name = 0
        Filename = 1
        Path = 2
        Version = 3
        ProductType = 4
        Source = 5
        FTP_Host = 6
        FTP_Path = 7
        FTP_File = 8
        Update_Type = 9
        Cost = 10
        Provider = 11
        Reg_Name = 12
        Icon = 13
        InfoFile = 14
        SKU = 15
        More_Info = 16
    End Enum

    ''' <summary>
    ''' One queued download: update holds the full control row text, which the worker splits on
    ''' commas, and ULineKey is the key used to look up the matching display line in colUpdaterLines
    ''' after the package is installed.
    ''' </summary>
    Public Class DownloadPart
        Public update As String = ""
        Public ULineKey As String = ""
    End Class
#Region "Constants"

    ''' <summary>
    ''' Product bit flags, each a distinct power of two so they can be combined; InstallFiles tests
    ''' PROD_WINDOWS and PROD_LINUX as bits of the numeric flags column of an install.txt row.
    ''' </summary>
    Public Const PROD_STANDARD = 1
    Public Const PROD_PROSW = 2
    Public Const PROD_PROHW = 4
    Public Const PROD_HOMETROLLER = 8
    Public Const PROD_WINDOWS = 16
    Public Const PROD_LINUX = 32

    ''' <summary>
    ''' Values of the Update_Type column, compared as strings; after a successful install, rows
    ''' typed PART_TYPE_SCRIPT or PART_TYPE_OTHER also get their version written to
    ''' ScriptVersions.txt.
    ''' </summary>
    Public Const PART_TYPE_EXE = "1"
    Public Const PART_TYPE_INSTALLER = "2"
    Public Const PART_TYPE_SCRIPT = "3"
    Public Const PART_TYPE_PLUGIN = "4"
    Public Const PART_TYPE_OTHER = "5"

    ''' <summary>
    ''' Field indexes within the first, header line of the control file; NeedNewNotices compares
    ''' field UPDATE_NOTICES of the current and the previous header.
    ''' </summary>
    Public Const UPDATE_NAME As Short = 0
    Public Const UPDATE_UPDATER_VERSION As Short = 1
    Public Const UPDATE_SERIAL_NUMBER As Short = 2
    Public Const UPDATE_NOTICES As Short = 3

    ''' <summary>
    ''' Win32 values used by AddNewFont: the broadcast window handle and font-change message for
    ''' PostMessage, and the registry hive and string value type for the fonts key.
    ''' </summary>
    Private Const HWND_BROADCAST = &HFFFF&
    Private Const WM_FONTCHANGE = &H1D
    Private Const MAX_PATH = 260

    Private Const HKEY_LOCAL_MACHINE = &H80000002
    Private Const REG_SZ = 1
#End Region

#Region "Variables"

    ''' <summary>
    ''' Set True by UpdaterStartDownloads and again by the worker when it wakes, cleared by
    ''' CancelDownload and at the end of each run; the worker reads it only before each part, so a
    ''' cancel takes effect between parts.
    ''' </summary>
    Public DownloadInProgress As Boolean
    ''' <summary>
    ''' Worker thread started by InitUpdater; kept so a later call can see whether it is still alive
    ''' and avoid starting a second one.
    ''' </summary>
    Dim UpdaterThread As Thread
    ''' <summary>
    ''' Parsed rows of the current control file, filled by LoadUpdatesFile; LastUpdatesFileLines
    ''' holds the previous set for NeedNewNotices to compare against.
    ''' </summary>
    Public UpdatesFileLines() As String
    Public LastUpdatesFileLines() As String

#End Region

#Region "Functions and Subs"

    ''' <summary>
    ''' ANSI entry point; the [INF] install command calls it to copy a driver INF and does not check
    ''' its return value.
    ''' </summary>
    Public Declare Function SetupCopyOEMInf Lib "setupapi.dll" Alias "SetupCopyOEMInfA" (ByVal SourceInfFileName As String, ByVal OEMSourceMediaLocation As String, ByVal OEMSourceMediaType As Integer, ByVal CopyStyle As Integer, ByVal DestinationInfFileName As String, ByVal DestinationInfFileNameSize As Integer, ByRef RequiredSize As Integer, ByVal DestinationInfFileNameComponent As String) As Integer
    ''' <summary>
    ''' AddFontResource returns the number of fonts added and zero on failure; AddNewFont treats
    ''' zero as an error.
    ''' </summary>
    Private Declare Function AddFontResource Lib "gdi32" Alias "AddFontResourceA" (ByVal lpFilename As String) As Integer

    Private Declare Function GetLastError Lib "kernel32" Alias "GetLastError" () As Integer
    ''' <summary>
    ''' PostMessage only queues the message and returns, so the font-change broadcast does not wait
    ''' on any window.
    ''' </summary>
    Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' Registry calls used by AddNewFont to open the fonts key, write one value and close the
    ''' handle.
    ''' </summary>
    Private Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpData As Object, ByVal cbData As Integer) As Integer
    Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer

    'Communication and synchronization objects
    Public MREV_StartDownloading As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Comma-separated rows whose first field is a package name; IsPendingInstall matches that
    ''' field ignoring case.
    ''' </summary>
    Public PendingParts As New List(Of String)
    ''' <summary>
    ''' Rows queued for the worker. The worker enumerates and rebuilds this list while holding
    ''' DownloadPartsLock, and changing a List while it is being enumerated throws, so any other
    ''' code that changes it must take the same lock.
    ''' </summary>
    Public DownloadParts As New List(Of DownloadPart)
    Public DownloadPartsLock As New Object
    Public NewNotices As Boolean = False
    ''' <summary>
    ''' Raw control text saved by GetUpdatesFile, always ending in CRLF; LoadUpdatesFile parses it
    ''' when it is given an empty file name.
    ''' </summary>
    Dim UpdaterData As String = ""

    ''' <summary>
    ''' Doubles every backslash and leaves all other characters alone, e.g. C:\hs becomes C:\\hs.
    ''' </summary>
    Public Function FixMessage(ByVal mess As String) As String
        Dim msg As String
        msg = Replace(mess, "\", "\\")

        Return msg
    End Function

    ''' <summary>
    ''' Returns an empty string when the control text was fetched and parsed into UpdatesFileLines,
    ''' and an error text otherwise. GetUpdatesFile itself returns an empty string on success, so
    ''' any non-empty result from it is an error message passed straight back to the caller.
    ''' </summary>
    Public Function Download_and_Load_Control_File() As String
        Dim InFile As String = ""
        Dim control_file_name As String
        Dim control_file_emailformat As Boolean
        Try

            InFile = GetUpdatesFile(gExePath)
            If StringIsNullOrEmpty(InFile) = False Then
                Return InFile
            End If

            ' An override file beside the program takes priority: its name is passed to
            ' LoadUpdatesFile, which reads it under gExePath; an empty name makes LoadUpdatesFile
            ' parse UpdaterData instead.
            If My.Computer.FileSystem.FileExists(FixPath(gExePath & "\updater_override.txt")) = True Then
                control_file_name = "\updater_override.txt"
                WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "Using updater override file: updater_override.txt for updates!")
            Else
                control_file_name = ""
            End If
            ' control_file_emailformat is never assigned here, so it is False and LoadUpdatesFile
            ' does not expand '@' remote rows; such rows are kept as ordinary lines.
            LoadUpdatesFile(control_file_name, UpdatesFileLines, control_file_emailformat, "", "")
        Catch ex2 As Exception
            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Processing updates: " & ex2.Message)
            Return "Exception in Download and Loading of Control File: " & ex2.Message
        End Try
        ' Assigning the function name leaves an empty result, the success value that callers test
        ' for.
        Download_and_Load_Control_File = ""
    End Function

    ''' <summary>
    ''' Maps the registered edition to a display name; any edition other than the professional one,
    ''' including unknown values, reads as Standard.
    ''' </summary>
    Friend Function Edition() As String
        Dim _edition As clsRegister.editions
        _edition = clsRegister.GetHSEdition

        Select Case _edition
            Case clsRegister.editions.HS4STANDARD
                Edition = "Standard"
            Case clsRegister.editions.HS4PRO
                Edition = "Professional"
            Case Else
                Edition = "Standard"
        End Select

    End Function


    ''' <summary>
    ''' Returns False only when both header lines exist, both have at least four comma fields and
    ''' their notices fields match after trimming; a missing array, a short header or any exception
    ''' counts as new notices.
    ''' </summary>
    Public Function NeedNewNotices() As Boolean
        Dim NoticesField() As String
        Dim LastNoticesField() As String

        If UpdatesFileLines Is Nothing Or LastUpdatesFileLines Is Nothing Then Return True

        Try
            NoticesField = Split(LastUpdatesFileLines(0), ",")
            LastNoticesField = Split(UpdatesFileLines(0), ",")
            ' UBound below 3 means fewer than four fields, so index UPDATE_NOTICES would not
            ' exist; e.g. a header 'Updates,3,123' has UBound 2 and the result is True.
            If (UBound(NoticesField) < 3) Or (UBound(LastNoticesField) < 3) Then Return True
            'compare the notices field in both files,
            If LastNoticesField(UPDATE_NOTICES).Trim = NoticesField(UPDATE_NOTICES).Trim Then Return False
            Return True
        Catch ex As Exception
            Return True
        End Try

    End Function


    'The boolean parameter is passed to the remote server to indicate if including remote updates is desireable.
    '  This prevents an endless loop when one remote update server requests updates from another.
    Friend Function LoadUpdatesFile(ByVal fname As String, ByRef FileLines() As String, ByRef Get_Remote_Updates As Boolean, ByVal SingleLine As String, ByVal update_name As String) As Boolean
        ' Builds FileLines from one of three sources: a file under gExePath when fname is set, the
        ' downloaded UpdaterData when fname is empty, or just SingleLine when that is given. Every
        ' row goes through the same steps: tabs removed, outer spaces trimmed, '@' rows optionally
        ' replaced by remote content, comment rows dropped and each field trimmed. The result is
        ' always True; an exception in one row is logged and the loop moves to the next row.
        Dim Line As String = ""
        Dim rows() As String
        Dim line_count As Integer = 0
        Dim row_idx As Integer = 0
        Dim col_idx As Short

        Dim result As String = ""
        Dim uri As Uri = Nothing
        Dim filename As String = ""
        Dim path_segments() As String = Nothing
        ' Template for placeholder rows; 'for ' is replaced below by the update name plus a space,
        ' or removed, e.g. update_name 'Weather' gives 'Plug-in information Weather is temporarily
        ' unavailable'.
        Dim msg As String = "Plug-in information for is temporarily unavailable"
        ' FileLines starts as a one-slot array, so when no row is kept the caller still gets
        ' FileLines(0), holding Nothing.
        ReDim FileLines(0)

        If update_name <> "" Then
            msg = msg.Replace("for ", update_name & " ")
        Else
            msg = msg.Replace("for ", "")
        End If

        If SingleLine = "" Then
            'read the file
            If fname <> "" Then
                ' A file is split on CR only; the LF left at the start of each piece is whitespace
                ' and is removed by the Trim in the loop.
                rows = My.Computer.FileSystem.ReadAllText(FixPath(gExePath & fname)).Split(Chr(13))
            Else
                ' UpdaterData is split on both CR and LF with empty entries dropped, so blank
                ' lines never reach the loop from this source.
                rows = UpdaterData.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            End If

        Else
            ReDim rows(0)
            rows(0) = SingleLine
        End If

        For row_idx = 0 To UBound(rows)
            Line = rows(row_idx)
            Try
                Line = Replace(Line, vbTab, "").Trim
                ' Expansion of '@url' rows happens only when Get_Remote_Updates is True; otherwise
                ' the row falls through and is kept as typed.
                If Line.StartsWith("@") And Get_Remote_Updates Then
                    'This is a defined remote updates file
                    'Download, check, filter, and insert that file's rows into this file's
                    Dim remote_control_file As String = Line.Trim.Substring(1)
                    Try
                        Try
                            ' Text that is not an absolute URI throws here; the row then becomes a
                            ' U1 placeholder whose Name column carries the message and whose
                            ' InfoFile column names a help page, so an entry still appears in the
                            ' list.
                            uri = New Uri(remote_control_file)
                        Catch

                            uri = Nothing
                            Line = "(U1) " & msg & ",,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
                        End Try
                        If uri IsNot Nothing Then
                            path_segments = uri.Segments
                            filename = ""
                            ' The last URI segment is used only in the failure message, e.g. a URL
                            ' ending in /a/list.txt has segments '/', 'a/' and 'list.txt', giving
                            ' 'list.txt'.
                            If path_segments IsNot Nothing AndAlso path_segments.Length > 0 Then
                                filename = path_segments(path_segments.Length - 1)
                                If filename Is Nothing Then
                                    filename = ""
                                End If
                            End If
                            If uri.Scheme = Uri.UriSchemeHttp OrElse uri.Scheme = Uri.UriSchemeHttps Then
                                ' gRemoteTimeout is narrowed to 5 for this one request and put
                                ' back right after it, so other requests keep their own timeout.
                                Dim ts As Integer = gRemoteTimeout
                                gRemoteTimeout = 5
                                result = (New hswebrequest).URLAction(remote_control_file, "GET", "", "", True)
                                gRemoteTimeout = ts
                                ' A response that starts with 'unable' or 'error', or contains
                                ' '404' or 'timed out' anywhere, ignoring case, counts as a
                                ' failure and becomes a U2 placeholder, naming the file and host
                                ' when a file name is known and only the host otherwise.
                                If result.Trim.ToLower.StartsWith("unable") Or result.Trim.ToLower.StartsWith("error") Or result.Trim.ToLower.Contains("404") Or result.Trim.ToLower.Contains("timed out") Then
                                    Line = "(U2) " & msg
                                    If String.IsNullOrEmpty(filename.Trim) Then
                                        Line &= " (from " & uri.Host & "),,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
                                    Else
                                        Line &= ".<br>" & vbCrLf & "(" & filename & " from " & uri.Host & "),,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
                                    End If
                                    WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "An item in the Updater is temporarily unavailable: " & result & " Item: " & remote_control_file)
                                    AddStatusText("An item in the Updater is temporarily unavailable: " & result, "#000080")
                                Else
                                    ' On success the whole trimmed response replaces the '@' row;
                                    ' it then passes through the same comment filter and field
                                    ' trimming as a local row.
                                    Line = result.Trim
                                    ' Be extra sure to remove the comment char from the beginning, as disabling the item on the remote server won't remove the comment character
                                    If Line.StartsWith("%") Or Line.StartsWith("'%") Then
                                        Line = ""
                                    End If
                                End If
                            ElseIf uri.Scheme = Uri.UriSchemeFtp Then
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "FTP is not supported for remote updates")
                                AddStatusText("FTP is not supported for remote updates", "#000080")
                                Line = ""
                            Else
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error accessing remote update, unknown protocol: " & Line)
                                AddStatusText("Error accessing remote update, unknown protocol: " & Line, "#FF0000")
                                Line = ""
                            End If
                        End If
                    Catch
                        ' Any other exception in the remote branch yields a U3 placeholder, so the
                        ' three tags tell apart a bad URI (U1), an error reply (U2) and an
                        ' unexpected failure (U3).
                        Line = "(U3) " & msg & ",,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
                    End Try
                End If
                ' A row starting with the quote-percent HS marker has its leading quote dropped,
                ' so a commented marker row is kept as a live one instead of being filtered out
                ' below.
                If Left(Line, 6) = "'%<HS " Then Line = Mid(Line, 2)
                ' Operator precedence makes this (not empty And not starting with a quote) Or
                ' starting with two quotes, so rows with one leading quote are dropped while rows
                ' starting with two quotes are kept.
                If Not Line = "" And Not Line.StartsWith("'") Or Line.StartsWith("''") Then
                    ' The array grows to line_count+1 slots while the row is stored at
                    ' line_count-1, so one slot past the last row always stays Nothing, e.g. three
                    ' kept rows give FileLines(0) to FileLines(3) with FileLines(3) holding
                    ' Nothing.
                    line_count = line_count + 1
                    ReDim Preserve FileLines(line_count)
                    Dim words() As String = Split(Line.Replace(vbTab, ""), ",")
                    ' Fields are trimmed only when the row has a comma, e.g. 'a , b' rejoins as
                    ' 'a,b'; a row without commas is stored as already trimmed.
                    If UBound(words) > 0 Then
                        'just trim the words...
                        For col_idx = 0 To UBound(words)
                            words(col_idx) = words(col_idx).Trim
                        Next
                        Line = Join(words, ",")
                    End If
                    FileLines(line_count - 1) = Line
                End If
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error accessing remote update: " & Line & ", " & ex.Message)
                AddStatusText("Error accessing remote update: " & Line & ", " & ex.Message, "#FF0000")
            End Try

        Next

        Return True
    End Function

    ''' <summary>
    ''' Matches pname against the first comma field of each PendingParts entry, ignoring case and
    ''' outer spaces. A Nothing list is replaced by an empty one first, so later readers always find
    ''' a list; empty entries are skipped.
    ''' </summary>
    Friend Function IsPendingInstall(ByVal pname As String) As Boolean
        ' returns true if pname has been downloaded and is pending for install
        Dim parts() As String
        If StringIsNullOrEmpty(pname) Then Return False
        If PendingParts Is Nothing Then PendingParts = New List(Of String)
        If PendingParts.Count < 1 Then Return False
        For Each entry As String In PendingParts
            If StringIsNullOrEmpty(entry) Then Continue For
            parts = Split(entry, ",")
            Try
                If parts(0).Trim.ToLower = pname.Trim.ToLower Then
                    Return True
                End If
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function


    ''' <summary>
    ''' Looks up sName in Updates3\ScriptVersions.txt, whose lines are 'name||version' as written by
    ''' UpdateScriptsVersion; the match is exact and case-sensitive on the trimmed line, e.g.
    ''' 'Backup||1.0.2' returns '1.0.2'. Blank lines and lines without '||' are skipped, and a
    ''' missing file or no match gives an empty string.
    ''' </summary>
    Friend Function GetScriptsVersion(gExePath As String, sName As String) As String
        Dim scriptdata As String = ""
        ' With On Error Resume Next a failing statement is skipped rather than thrown, so read or
        ' index errors never escape to the caller.
        On Error Resume Next
        scriptdata = GetFile(gExePath & "\Updates3\ScriptVersions.txt")
        If scriptdata = "" Then Return ""
        Dim scripts() As String = Split(scriptdata, vbCrLf)
        Dim row_idx As Short

        For row_idx = 0 To UBound(scripts)
            Dim row_data() As String
            If scripts(row_idx).Trim = "" Then
                Continue For
            End If
            If InStr(scripts(row_idx), "||") = 0 Then
                Continue For
            End If
            row_data = Split(scripts(row_idx).Trim, "||")
            If sName = row_data(0) Then
                Return row_data(1)
            End If
        Next
        Return ""

    End Function

    Friend Function GetFileVersion(fname As String) As String
        Dim ver As String = ""
        If fname = "" Then Return ""
        Try
            If File.Exists(fname) = True Then
                Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(fname)
                ver = myFileVersionInfo.FileMajorPart & "." & myFileVersionInfo.FileMinorPart & "." & myFileVersionInfo.FileBuildPart & "." & myFileVersionInfo.FilePrivatePart
            End If

        Catch ex As Exception
        End Try
        Return ver
    End Function

    ' compares installed file version to the file version in the updater control file. Returns True
    ' if the version in this_ver is older than the file version in installed ver.
    Friend Function OlderVersion(ByVal this_Ver As String, ByVal installed_Ver As String) As Boolean
        ' Compares part by part numerically and returns at the first position that differs, True
        ' when this_Ver has the smaller part. Empty input, a different number of parts and equal
        ' versions all end at the oldversion label with False, e.g. ('1.2.9','1.2.10') gives True
        ' and ('1.2','1.2.0') gives False.
        Dim idx As Short
        Dim this_version() As String
        Dim installed_version() As String

        On Error Resume Next

        If Len(this_Ver) = 0 Or Len(installed_Ver) = 0 Then GoTo oldversion
        this_version = Split(this_Ver, ".")
        installed_version = Split(installed_Ver, ".")
        If UBound(this_version) <> UBound(installed_version) Then GoTo oldversion
        For idx = 0 To UBound(installed_version)
            If (Val(this_version(idx)) > Val(installed_version(idx))) Then
                ' installed has a lower version in this position.
                Return False
            End If
            If (Val(this_version(idx)) < Val(installed_version(idx))) Then
                ' installed has a higher version in this position.
                Return True
            End If
            ' if this entry is higher than the installed version, return false
            If this_version(idx).PadLeft(10, "0"c) > installed_version(idx).PadLeft(10, "0"c) Then Return False
            If this_version(idx).PadLeft(10, "0"c) < installed_version(idx).PadLeft(10, "0"c) Then Return True
        Next
oldversion:
        Return False
    End Function

    ''' <summary>
    ''' Returns an anchor whose click opens HTMLFile in a new fixed-size popup with most browser
    ''' chrome hidden; its href does nothing by itself. An empty HTMLFile gives an empty string, and
    ''' an empty LinkText gives an anchor with no visible text.
    ''' </summary>
    Friend Function Updater_Hyperlink_Window(ByRef HTMLFile As String, ByVal LinkText As String) As String
        If StringIsNullOrEmpty(HTMLFile) Then Return ""
        If StringIsNullOrEmpty(LinkText) Then LinkText = ""
        Return "<style=""font-size:8pt;"">" & "<a onClick=""window.open('" & HTMLFile & "', '_blank', 'width=550,height=400,top=0,left=0,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');""" &
               " href=""javascript://"">" & LinkText & "</a>" & vbCrLf
    End Function

    ''' <summary>
    ''' Builds an anchor to URL that opens in one named target window, so repeated links reuse the
    ''' same browser window; link text and an optional image with the given size and border may both
    ''' appear inside it. An empty URL gives an empty string.
    ''' </summary>
    Friend Function Updater_Hyperlink(ByRef URL As String, ByVal LinkText As String, ByVal ImageFile As String, ByVal ImageWidth As Integer, ByVal ImageHeight As Integer, ByVal ImageBorder As Integer) As String
        If StringIsNullOrEmpty(URL) Then Return ""
        If StringIsNullOrEmpty(LinkText) Then LinkText = ""
        Dim hyperlink As String = "<a href='"
        hyperlink &= URL & "' target='HomeSeerStore'>"
        If Not StringIsNullOrEmpty(LinkText) Then hyperlink &= LinkText
        If Not StringIsNullOrEmpty(ImageFile) Then
            hyperlink &= "<img src='" & ImageFile & "' width='" & ImageWidth.ToString & "' height='" & ImageHeight.ToString & "'"
            hyperlink &= " border='" & ImageBorder.ToString & "'>"
        End If
        hyperlink &= "</a>" & vbCrLf
        Return hyperlink

    End Function
    ''' <summary>
    ''' Unlike IsPendingInstall, this compares the first field of each queued DownloadParts row
    ''' case-sensitively and skips rows without a comma; ResetDownloadPendings calls it while
    ''' holding DownloadPartsLock.
    ''' </summary>
    Friend Function IsDownloadPending(ByVal pname As String) As Boolean
        ' returns true if pname has been downloaded and is pending for install
        Dim parts() As String

        If StringIsNullOrEmpty(pname) Then Return False
        If DownloadParts Is Nothing Then Return False
        If DownloadParts.Count < 1 Then Return False
        For Each entry As DownloadPart In DownloadParts
            If StringIsNullOrEmpty(entry.update) OrElse Not entry.update.Contains(",") Then Continue For
            parts = Split(entry.update, ",")
            Try
                If parts(0).Trim = pname.Trim Then
                    Return True
                End If
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Creates Updates3 and Updates3\Zips under gExePath when missing; DownloadUpdate saves
    ''' packages into Zips, and WebClient.DownloadFile throws when the target folder does not exist.
    ''' Dir with the Directory attribute returns an empty string for a missing folder; creation
    ''' errors are swallowed.
    ''' </summary>
    Friend Sub UpdaterPrepForUpdates()
        If Dir(FixPath(gExePath & "\Updates3"), FileAttribute.Directory) = "" Then
            'This is the first time we've seen Updater3 saveplace, 
            'insure the directory structure
            Try
                MkDir(FixPath(gExePath & "\Updates3"))
            Catch ex As Exception

            End Try
        End If
        If Dir(FixPath(gExePath & "\Updates3\Zips"), FileAttribute.Directory) = "" Then
            'This is the first time we've seen Updater3 saveplace, 
            Try
                'or else the download will fail silently
                MkDir(FixPath(gExePath & "\Updates3\Zips"))
            Catch ex As Exception

            End Try
        End If

    End Sub
    ''' <summary>
    ''' Marks a run active, then sets the manual-reset event so the worker blocked in WaitOne wakes;
    ''' if the worker has not been started yet, the event simply stays set until it waits on it.
    ''' </summary>
    Sub UpdaterStartDownloads()
        DownloadInProgress = True
        MREV_StartDownloading.Set()
    End Sub
    Friend Sub UpdaterStopDownloading()
        CancelDownload()
    End Sub

    ''' <summary>
    ''' Starts the worker when none exists or the previous one has ended, so calling it again while
    ''' the worker runs does nothing. The thread name carries the start time down to ten-thousandths
    ''' of a second.
    ''' </summary>
    Public Sub InitUpdater()
        Dim start_up As Boolean = False
        If UpdaterThread Is Nothing Then
            start_up = True
        ElseIf Not UpdaterThread.IsAlive Then
            start_up = True
        End If
        If start_up = True Then
            UpdaterThread = New Thread(AddressOf UpdaterDownloadProc)
            UpdaterThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Updater Download"
            UpdaterThread.Start()
        End If
    End Sub
    ''' <summary>
    ''' Only clears DownloadInProgress; the worker finishes the part in hand, then leaves its loop.
    ''' Parts not yet reached are not re-queued, since only earlier download failures are put back
    ''' into DownloadParts.
    ''' </summary>
    Public Sub CancelDownload()
        DownloadInProgress = False
        WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Cancelling the download process, this may take a moment to complete.")
        AddStatusText("Cancelling the download process, this may take a moment to complete.", "#008000")
    End Sub

    ''' <summary>
    ''' Endless worker loop: it waits on MREV_StartDownloading, resets it so the next run needs a
    ''' new signal, then handles every queued row in order under DownloadPartsLock. For each row it
    ''' unloads the matching plugin if loaded, downloads, installs, re-renders the row's display
    ''' line, rescans interfaces and reloads the plugin. Rows whose download failed are put back
    ''' into DownloadParts for a later run; all others are removed.
    ''' </summary>
    Public Sub UpdaterDownloadProc()
        Dim RemainingDownloadParts As New List(Of DownloadPart)
        Dim line() As String
        Dim DLCount As Integer 'statistics only

        While True
            MREV_StartDownloading.WaitOne()
            MREV_StartDownloading.Reset()
            DownloadInProgress = True
            AddStatusText("Starting download and install of updates", "#008000")
            WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Starting download of updates")
            'Download Loop
            Dim ReInitPlugin As Boolean
            ' A single part is counted as two so its progress shows 50 rather than 100 before it
            ' is done; with four parts the bar reads 25, 50, 75 and 100 as each part starts, since
            ' CInt(100 / 4 * PCount) is computed before the part runs.
            Dim DownloadPartsCount As Integer = DownloadParts.Count
            If DownloadPartsCount = 1 Then
                DownloadPartsCount = 2
            End If

            Dim PCount As Integer = 1

            Try

                ' The lock is held for the whole run, so any other code taking DownloadPartsLock
                ' waits until every part is finished.
                SyncLock DownloadPartsLock
                    For Each part As DownloadPart In DownloadParts
                        ProgressBarValue = CInt(100 / DownloadPartsCount * PCount)
                        ProgressBarValueValid = True
                        ReInitPlugin = False

                        If DownloadInProgress = False Then
                            ' User has requested Cancel. Stop downloading and process any that we have gotten.
                            WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "Downloading of updates has been cancelled")
                            AddStatusText("Warning, Downloading of updates has been cancelled", "#D58000")
                            Exit For
                        End If
                        ' Blank rows are skipped but still advance PCount. Reading the Reg_Name
                        ' column needs at least 13 fields; a shorter row throws, and the outer
                        ' Catch turns that into a warning that ends the loop for this run.
                        If Not part.update.Trim = "" Then
                            line = Split(part.update, ",")

                            If line(Part_Entry.Reg_Name).Trim = "" Then
                                WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "Update is not configured properly in updater.txt file, missing interface name.")
                            End If

                            ' Shutdown the plugin if it is running
                            If gHSPI.PluginIsLoaded(line(Part_Entry.Reg_Name).Trim, "") Then
                                WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "Plugin is loaded, unloading before updating.")
                                gHSPI.ShutdownPluginAndDisable(line(Part_Entry.Reg_Name).Trim, "")
                                ReInitPlugin = True
                            End If

                            WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Downloading update: " & line(Part_Entry.Name).Trim())
                            AddStatusText("Downloading update: " & line(Part_Entry.Name).Trim(), "#000080")
                            ' Only a download failure re-queues the part; a failed install is
                            ' logged, and the part is then removed with the rest when the run
                            ' ends.
                            If DownloadUpdate(part.update) = True Then
                                DLCount = DLCount + 1
                                WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Installing package " & line(Part_Entry.Name).Trim())
                                AddStatusText("Installing package " & line(Part_Entry.Name).Trim(), "#008000")
                                If UpdateSingleComponent(part.update) = False Then
                                    'Install Failed
                                    WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Install/Update of package " & line(Part_Entry.Name).Trim() & " failed.")
                                    AddStatusText("Install/Update of package " & line(Part_Entry.Name).Trim() & " failed.", "#008000")
                                Else
                                    WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Install/Update of package " & line(Part_Entry.Name).Trim() & " was successful.")
                                    AddStatusText("Install/Update of package " & line(Part_Entry.Name).Trim() & " was successful.", "#008000")
                                End If
                                'This will remove the (s) is ULine after installing it
                                Dim ULine As clsUpdaterLine = Nothing
                                ' After a download the part's updater line is rebuilt from its
                                ' checkbox, name and remaining markup and stored in DivsToUpdate
                                ' under 'ULine_' plus its key, with DivsToUpdate locked while
                                ' adding.
                                ULine = colUpdaterLines(part.ULineKey)
                                If ULine IsNot Nothing Then
                                    SyncLock DivsToUpdate
                                        DivsToUpdate.Add("ULine_" & ULine.Key, BuildUpdaterPage_Render_Control_Line_Checkbox(ULine.Key, ULine.LineSource, ULine.rcol) &
                                                         BuildUpdaterPage_Render_Name(ULine.LineSource, ULine.rcol) & ULine.RestOfLine & vbCrLf)
                                    End SyncLock
                                End If
                            Else
                                RemainingDownloadParts.Add(part)
                            End If
                            ' Interfaces are rescanned after every non-blank part, even one whose
                            ' download failed, before the plugin is started again under the same
                            ' Reg_Name.
                            gHSPI.FindInterfaces(True)
                            If ReInitPlugin = True Then
                                WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
                                gHSPI.InitSingleIOPlugin(line(Part_Entry.Reg_Name).Trim, "")
                            End If
                        End If
                        PCount = PCount + 1
                    Next
                End SyncLock

            Catch ex As Exception
                WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "When attemtping to download and unstall updates, you may re-try the operation. " & ex.Message)
            End Try

            ' The bar is forced to 100 even after a cancel or an exception, marking the run as
            ' finished.
            ProgressBarValue = 100
            ProgressBarValueValid = True

            SyncLock DownloadPartsLock

                ' With no failed downloads the queue is emptied, every line's pending flag cleared
                ' and refresh flags raised for the pending, installed and updater views; Continue
                ' While inside SyncLock still releases the lock before the next wait.
                If RemainingDownloadParts.Count < 1 Then
                    DownloadParts.Clear()
                    ResetDownloadPendings(True)
                    RefreshPendingDownloadTable = True
                    RefeshInstalledInterfacesTable = True
                    RefreshUpdater = True
                    DownloadInProgress = False
                    Continue While
                End If

                ' Otherwise the queue is rebuilt from only the failed parts, with CR, LF and tabs
                ' stripped from their rows, and each line's pending flag is recomputed from that
                ' list by name.
                DownloadParts.Clear()
                Try

                    For Each update As DownloadPart In RemainingDownloadParts
                        If Not StringIsNullOrEmpty(update.update) Then
                            update.update = update.update.Replace(vbCrLf, "").Replace(vbTab, "")
                            DownloadParts.Add(update)
                        End If
                    Next
                Catch ex As Exception
                End Try

                RemainingDownloadParts.Clear()

                ResetDownloadPendings(False)
            End SyncLock
            DownloadInProgress = False
        End While

    End Sub

    ''' <summary>
    ''' Walks colUpdaterLines by index. With AllFalse every line's IsDownloadPending is cleared;
    ''' otherwise each line is recomputed with IsDownloadPending on its Name column, and lines
    ''' lacking LineSource, key or name keep their old flag. The worker calls this while it holds
    ''' DownloadPartsLock.
    ''' </summary>
    Private Sub ResetDownloadPendings(ByVal AllFalse As Boolean)
        Dim ULine As clsUpdaterLine = Nothing

        If colUpdaterLines Is Nothing OrElse colUpdaterLines.Count < 1 Then Exit Sub
        For i As Integer = 0 To colUpdaterLines.Count - 1
            ULine = colUpdaterLines.GetByIndex(i)

            If ULine Is Nothing Then Continue For
            If AllFalse = True Then
                ULine.IsDownloadPending = False
            Else
                If Not ULine.LineSource Is Nothing AndAlso Not StringIsNullOrEmpty(ULine.Key) AndAlso Not StringIsNullOrEmpty(ULine.LineSource(Part_Entry.Name)) Then
                    ULine.IsDownloadPending = IsDownloadPending(ULine.LineSource(Part_Entry.Name))
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Downloads the package named in FTP_File into Updates3\Zips and returns True on success. A
    ''' row whose FTP_Host is exactly 'local' skips the download and returns True, so that package
    ''' must already sit in Zips under its FTP_File name for UpdateSingleComponent to find it.
    ''' </summary>
    Friend Function DownloadUpdate(ByVal item As String) As Boolean
        Dim err As String = ""
        Dim words() As String
        Dim URL As String
        Dim DestinationFile As String

        DownloadUpdate = False
        words = Split(item, ",")
        If words(Part_Entry.FTP_Host) = "local" Then
            WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "Using local file: " & words(Part_Entry.FTP_File))
            AddStatusText("Using local file: " & words(Part_Entry.FTP_File), "#FF0000")
            Return True
        End If
        ' GetDownloadURL joins the file, host and path columns into one address; its own comments
        ' give the rules for separators and absolute URLs.
        URL = GetDownloadURL(words(Part_Entry.FTP_File).Trim, words(Part_Entry.FTP_Host).Trim, words(Part_Entry.FTP_Path).Trim)

        'set the destination filename
        If words(Part_Entry.FTP_File).Trim.StartsWith("/") Or words(Part_Entry.FTP_File).Trim.StartsWith("\") Then
            DestinationFile = gExePath & "\Updates3\Zips\" & Mid(words(Part_Entry.FTP_File).Trim, 2)
        ElseIf words(Part_Entry.FTP_File).ToLower.StartsWith("http:") Then
            DestinationFile = gExePath & "\Updates3\Zips\" & Path.GetFileName(words(Part_Entry.FTP_File).Trim)
        Else
            DestinationFile = gExePath & "\Updates3\Zips\" & words(Part_Entry.FTP_File).Trim
        End If

        Try
            Dim wc As New System.Net.WebClient
            ' Any download exception is logged with the Filename column and leads to a False
            ' return after the status message below.
            wc.DownloadFile(URL, FixPath(DestinationFile))
        Catch ex As Exception
            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error downloading package " & words(Part_Entry.Filename).Trim & ":" & ex.Message)
            err = "error"
        End Try
        If err = "" Then
            WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Update " & words(Part_Entry.Filename).Trim & " downloaded successfully")
            AddStatusText("Update " & words(Part_Entry.Filename).Trim & " downloaded successfully", "#008000")
        Else
            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error saving the downloaded file: " & err)
            AddStatusText("Error saving the downloaded file: " & err, "#FF0000")
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' Calls GetURLHelper.GetURL and then spins, pumping window messages every 10 ms, until the
    ''' helper sets done; only then does it return, with the helper's rval as the result.
    ''' </summary>
    Public Function UpdaterGetURL(ByVal host_str As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, Optional ByVal UTF8 As Boolean = False) As String
        Dim getter As New GetURLHelper
        getter.host_str = host_str
        getter.page = page
        getter.strip_tags = strip_tags
        getter.port = port
        getter.UTF8 = UTF8

        getter.GetURL()

        Do
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop While getter.done = False

        UpdaterGetURL = getter.rval
        getter = Nothing

    End Function

    ''' <summary>
    ''' A URL of the update server that the code names, sent instead to the server of the setting
    ''' updatesserver ([Settings], e.g. http://127.0.0.1:8742) when that is set: its scheme, host and
    ''' port take the place of the named ones, path and query stay.
    ''' </summary>
    Friend Function UpdatesServerURL(ByVal url As String) As String
        Dim server As String = GetSettingWithFile("", "Settings", "updatesserver", "", "").Trim
        ' Without an updatesserver setting the URL is returned unchanged.
        If server = "" Then Return url
        Try
            ' TrimEnd keeps a single slash at the join, e.g. a server value ending in '/' plus a
            ' URL whose path and query are '/updates3/x.txt?lic=5' gives the server followed by
            ' '/updates3/x.txt?lic=5'. A URL that does not parse is returned as given.
            Return server.TrimEnd("/"c) & New Uri(url).PathAndQuery
        Catch ex As Exception
            Return url
        End Try
    End Function

    ''' <summary>
    ''' Downloads the control file named by the updatesfilename setting, default updater.txt, first
    ''' over HTTPS and then over HTTP when the reply is empty or lacks the marker text. On success
    ''' the text goes into UpdaterData and an empty string is returned; otherwise the result is
    ''' 'Unable to access server' or the server's own text starting with 'ERROR', which
    ''' Download_and_Load_Control_File passes on.
    ''' </summary>
    Friend Function GetUpdatesFile(ByVal save_path As String) As String
        Dim retval As String = ""
        Dim wc As New System.Net.WebClient
        Dim control_file_name As String = ""
        control_file_name = GetSettingWithFile("", "Settings", "updatesfilename", "updater.txt", "")

        Try
            retval = wc.DownloadString(UpdatesServerURL("https://updatercontrol.homeseer.com/updates3/" & control_file_name & "?lic=" & clsRegister.GetLicenseID("hs4").ToString & "ver=" & EXEVersion))

        Catch ex As Exception
            retval = ""
        End Try

        'Just in case the result is OK but no data
        If retval = "" Or Not retval.Contains("HomeSeer Updates File") = True Then
            Try
                retval = wc.DownloadString(UpdatesServerURL("http://updatercontrol.homeseer.com/updates3/" & control_file_name & "?lic=" & clsRegister.GetLicenseID("hs4").ToString & "ver=" & EXEVersion))
            Catch ex As Exception
                retval = ""
            End Try
        End If

        If retval = "" Then Return "Unable to access server"
        If Left(retval, 5) = "ERROR" Then Return retval

        UpdaterData = retval
        ' LoadUpdatesFile splits this text on CR and LF, so the added CRLF only guarantees that
        ' the last row is terminated.
        If Not Right(UpdaterData, 2) = vbCrLf Then UpdaterData &= vbCrLf

        Return ""

    End Function


    ''' <summary>
    ''' Clears attributes such as read-only first so WriteAllText can replace the file; returns the
    ''' exception text on failure and an empty string otherwise.
    ''' </summary>
    Private Function SaveToFile(ByVal fname As String, ByVal data As String) As String
        Try
            fname = FixPath(fname)
            If File.Exists(fname) = True Then
                File.SetAttributes(fname, FileAttributes.Normal)
            End If
            File.WriteAllText(fname, data)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Extracts every entry of a zip into a destination folder and returns an empty string, or the
    ''' first error text, which is also shown through AddStatusText. An empty destination means the
    ''' zip's own folder, text without ':\' is taken relative to the zip's folder, and text with
    ''' ':\' is used as is. IgnoreZipDirs flattens all entries into that folder, OverWrite allows
    ''' replacing existing files, and a non-empty password is applied to the stream.
    ''' </summary>
    Friend Function UpdaterUnZipFile(ByVal filename As String, Optional ByVal destination As String = "", Optional ByVal IgnoreZipDirs As Boolean = False, Optional ByVal OverWrite As Boolean = False, Optional ByVal password As String = "") As String
        Dim FDir As String = ""
        Dim DDir As String = ""
        Dim fname As String = ""

        Dim slentry As ZipInputStream
        Dim zentry As ZipEntry
        Dim outputwriter As BinaryWriter

        Dim blocksize As Integer = 2048
        ' buffer(2048) has 2049 slots; each Read asks for up to buffer.Length bytes and only the
        ' blocksize bytes actually read are written.
        Dim buffer(2048) As Byte
        Dim TotalInflated As Long

        If My.Computer.FileSystem.FileExists(filename) = False Then
            AddStatusText("Bad filename of " & filename & " passed to UnZip function.", "#FF0000")
            Return ("Bad filename of " & filename & " passed to UnZip function.")
        End If
        Try
            FDir = Path.GetDirectoryName(filename)
            If destination.Trim = "" Then
                DDir = FDir
            Else
                ' Appending a backslash before GetDirectoryName makes it return the folder itself
                ' instead of its parent, e.g. 'out' becomes 'out\' and yields 'out'. Names
                ' starting with '.' and other relative names are both joined under the zip's
                ' folder.
                If Left(destination.Trim, 1) = "." Then
                    If Right(destination.Trim, 1) = "\" Then
                        DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim)
                    Else
                        DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim & "\")
                    End If
                ElseIf InStr(destination, ":\") = 0 Then
                    If Right(destination.Trim, 1) = "\" Then
                        DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim)
                    Else
                        DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim & "\")
                    End If
                Else
                    If Right(destination.Trim, 1) = "\" Then
                        DDir = Path.GetDirectoryName(destination.Trim)
                    Else
                        DDir = Path.GetDirectoryName(destination.Trim & "\")
                    End If
                End If
            End If

        Catch ex As Exception
            AddStatusText("Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message, "#FF0000")
            Return "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message
        End Try

        Try
            If Directory.Exists(DDir) = False Then Directory.CreateDirectory(DDir)
        Catch ex As Exception
            AddStatusText("Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message, "#FF0000")
            Return "Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message
        End Try

        ' DDir must end in a backslash because each entry's folder is appended to it directly.
        If Right(DDir, 1) <> "\" Then DDir = DDir & "\"

        Try
            ' If the zip cannot be opened the function returns before any entry is read, so
            ' nothing is written.
            slentry = New ZipInputStream(File.OpenRead(filename))
        Catch ex As Exception
            AddStatusText("Error setting up input stream for " & filename & ", " & ex.Message, "#FF0000")
            Return "Error setting up input stream for " & filename & ", " & ex.Message
        End Try
        Try
            If password <> "" Then slentry.Password = password
        Catch ex As Exception
            AddStatusText("Error setting password for zip, " & ex.Message, "#FF0000")
            Return "Error setting password for zip, " & ex.Message
        End Try

        Try
            zentry = slentry.GetNextEntry()
            Do Until zentry Is Nothing
                ' With IgnoreZipDirs every entry lands directly in DDir; otherwise the entry's own
                ' folder, e.g. 'bin' for 'bin/a.dll', is recreated below DDir.
                If IgnoreZipDirs Then
                    FDir = ""
                Else
                    FDir = Path.GetDirectoryName(zentry.Name)
                End If
                fname = Path.GetFileName(zentry.Name)
                If Directory.Exists(DDir & FDir) = False Then
                    Try
                        Directory.CreateDirectory(DDir & FDir)
                    Catch ex As Exception
                        slentry.Close()
                        AddStatusText("Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message, "#FF0000")
                        Return ("Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message)
                    End Try
                End If

                ' Folder entries and names with no file part only create folders; a thumbs.db
                ' entry is skipped entirely.
                If fname <> "" And zentry.IsDirectory = False Then
                    If LCase(fname) = "thumbs.db" Then GoTo EndLoop
                    'unzip it if it does not exist, or if it does exist and
                    'OverWrite is set
                    Try
                        ' An existing file is replaced only when OverWrite is set; otherwise the
                        ' entry is skipped without reading its data, and GetNextEntry moves past
                        ' it.
                        If My.Computer.FileSystem.FileExists(DDir & FDir & "\" & fname) Then
                            If OverWrite Then
                                outputwriter = New BinaryWriter(File.Create(DDir & FDir & "\" & fname))
                            Else
                                GoTo EndLoop
                            End If
                        Else
                            outputwriter = New BinaryWriter(File.Create(DDir & FDir & "\" & fname))
                        End If
                    Catch ex As Exception
                        slentry.Close()
                        AddStatusText("Error creating zip output file (" & DDir & FDir & "\" & fname & "), " & ex.Message, "#FF0000")
                        Return ("Error creating zip output file (" & DDir & FDir & "\" & fname & "), " & ex.Message)
                    End Try

                    blocksize = 2048
                    TotalInflated = 0

                    Try
                        Do
                            Try
                                blocksize = slentry.Read(buffer, 0, buffer.Length)
                            Catch ex As Exception
                                slentry.Close()
                                AddStatusText("Zip Read exception: " & ex.Message, "#FF0000")
                                Return ("Zip Read exception: " & ex.Message)
                            End Try
                            TotalInflated = TotalInflated + blocksize
                            ' Read returns 0 at the end of the current entry, which ends the copy
                            ' for that file; TotalInflated counts the bytes written.
                            If (blocksize <= 0) Then Exit Do
                            outputwriter.Write(buffer, 0, blocksize)
                        Loop
                        outputwriter.Close()
                    Catch ex As Exception
                        AddStatusText("Error processing file " & zentry.Name & ", size is " & blocksize.ToString & ", and error is " & ex.Message, "#FF0000")
                        Return ("Error processing file " & zentry.Name & ", size is " & blocksize.ToString & ", and error is " & ex.Message)
                    End Try

                    'Set the create date of the file accordingly, so no new files will be chosen later
                    Try
                        ' Any error while setting the times aborts the whole extraction and
                        ' returns its message, leaving later entries unextracted.
                        Dim x As New FileInfo(DDir & FDir & "\" & fname)
                        x.LastWriteTime = zentry.DateTime
                        x.CreationTime = zentry.DateTime
                    Catch ex As Exception
                        AddStatusText("Error setting creation date for file '" & zentry.Name & "', error is " & ex.Message, "#FF0000")
                        Return ("Error setting creation date for file '" & zentry.Name & "', error is " & ex.Message)
                    End Try

                End If
EndLoop:
                Try
                    zentry = slentry.GetNextEntry()
                Catch ex As Exception
                    AddStatusText("Error in UnZipFile: " & ex.Message, "#FF0000")
                    Return ("Error in UnZipFile: " & ex.Message)
                End Try
            Loop
        Catch ex As Exception
            AddStatusText("Error unzipping " & filename & ", " & ex.Message, "#FF0000")
            Return ("Error unzipping " & filename & ", " & ex.Message)
        End Try
        slentry.Close()

        Return ""

    End Function

    ''' <summary>
    ''' Writes the bytes with VB file-number I/O after clearing any read-only attribute; returns the
    ''' exception text on failure and an empty string otherwise.
    ''' </summary>
    Private Function SaveToFileByte(ByVal fname As String, ByVal data() As Byte) As String
        Dim t As Integer
        fname = FixPath(fname)
        Try
            t = FreeFile()
            If My.Computer.FileSystem.FileExists(fname) = True Then
                File.SetAttributes(fname, FileAttributes.Normal)
            End If

            FileOpen(t, fname, OpenMode.Binary, OpenAccess.Write)
            FilePut(t, data)
            FileClose(t)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Print writes data without adding a line break, so callers such as UpdateScriptsVersion put
    ''' vbCrLf in front of each record themselves. The path is used as given, not passed through
    ''' FixPath, and the file number is closed on both the success and the error path.
    ''' </summary>
    Public Function AppendToFile(ByVal fname As String, ByVal data As String) As String
        Dim t As Integer
        Try
            t = FreeFile()
            If My.Computer.FileSystem.FileExists(fname) = True Then
                File.SetAttributes(fname, FileAttributes.Normal)
            End If

            FileOpen(t, fname, OpenMode.Append)
            Print(t, data)
            FileClose(t)
        Catch ex As Exception
            FileClose(t)
            Return ex.Message
        End Try
        Return ""
    End Function

    'Gets the full url to the file for download
    Public Function GetDownloadURL(ByVal fname As String, ByVal fhost As String, ByVal fpath As String) As String

        On Error Resume Next
        'Check for absolute url, in which case just return it and move along
        If fname.ToLower.StartsWith("http:") Then Return fname
        If fhost.ToLower.StartsWith("http:") Then
            If fpath.Trim = "" Then
                'destination file is in same dir as host
                If fhost.Trim.EndsWith("\") Or fhost.Trim.EndsWith("/") Then
                    If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                        Return fhost.Trim & Mid(fname.Trim, 2)
                    Else
                        Return fhost.Trim & fname.Trim
                    End If
                Else
                    If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                        Return fhost.Trim & fname.Trim
                    Else
                        Return fhost.Trim & "/" & fname.Trim
                    End If
                End If
            Else
                Dim tstring As String
                tstring = fhost.Trim & fpath.Trim & fname.Trim
                tstring = Replace(tstring, "//", "/")
                tstring = Replace(tstring, "\\", "\", 2)
                tstring = Replace(tstring, "\/", "\")
                tstring = Replace(tstring, "/\", "\")
                Return tstring
            End If

        End If

        'no absolute URL specifiec, so build the URL
        If fhost.Trim.Length > 0 Then
            fhost = "http://" & fhost
        Else
            fhost = UpdatesServerURL("http://updater.homeseer.com")
        End If

        'define the path
        If fpath.Trim.Length > 0 Then
            If fpath.Trim.StartsWith("/") Or fpath.Trim.StartsWith("\") Then
                If fhost.Trim.Length > 0 Then
                    If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then
                        fpath = Mid(fpath.Trim, 2)
                    End If
                End If
            Else
                If Not fhost.Trim.EndsWith("/") And Not fhost.Trim.EndsWith("\") Then
                    fhost = fhost.Trim & "/"
                End If
            End If
        End If

        'define the filename
        If fname.Trim.Length > 0 Then
            If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                If fpath.Trim.Length > 0 Then
                    'remove leadng / at beginning of filename
                    If fpath.Trim.EndsWith("/") Or fpath.Trim.EndsWith("\") Then
                        fname = Mid(fname.Trim, 2)
                    End If
                End If
            Else
                If fpath.Trim.Length > 0 Then
                    If Not fpath.Trim.EndsWith("/") And Not fpath.Trim.EndsWith("\") Then
                        fpath = fpath.Trim & "/"
                    End If
                Else
                    If Not fhost.Trim.EndsWith("/") And Not fhost.Trim.EndsWith("\") Then
                        fhost = fhost.Trim & "/"
                    End If
                End If
            End If
        End If
        Return fhost.Trim & fpath.Trim & fname.Trim
    End Function

    ''' <summary>
    ''' Treats destdir as relative to gExePath: when gExePath appears in it, that many leading
    ''' characters are cut, then one leading backslash, and the rest is rejoined under gExePath,
    ''' e.g. 'C:\hs\html\x' with gExePath 'C:\hs' becomes 'html\x' and then 'C:\hs\html\x'. Returns
    ''' True when the folder exists or was created, False after logging a creation error.
    ''' </summary>
    Public Function MyMkDir(ByVal destdir As String) As Boolean
        Dim shortdest As String = ""

        If InStr(LCase(destdir), LCase(gExePath)) > 0 Then
            shortdest = Microsoft.VisualBasic.Right(destdir, Microsoft.VisualBasic.Len(destdir) - Len(gExePath))
        Else
            shortdest = destdir
        End If

        If Left(shortdest, 1) = "\" Then shortdest = Microsoft.VisualBasic.Right(shortdest, Microsoft.VisualBasic.Len(shortdest) - 1)
        If IO.Directory.Exists(FixPath(gExePath & "\" & shortdest)) = False Then
            Try
                IO.Directory.CreateDirectory(FixPath(gExePath & "\" & shortdest))
                MyMkDir = True
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Unable to create directory " & gExePath & "\" & shortdest & " :" & ex.Message)
                AddStatusText("Error, unable to create directory " & gExePath & "\" & shortdest & " :" & ex.Message, "#FF0000")
                MyMkDir = False
            End Try
        Else
            Return True
        End If

    End Function


    ''' <summary>
    ''' Installs one downloaded package row: makes Updates3\&lt;Name&gt;&lt;Version&gt;, copies the
    ''' zip from Updates3\Zips into it, expands it there and runs InstallFiles on that folder. Name
    ''' and Version are joined without a separator, e.g. 'Backup' and '1.2' give Updates3\Backup1.2.
    ''' On success both zip copies are deleted and script or other-type packages get their version
    ''' recorded; each failure is logged and returns False.
    ''' </summary>
    Public Function UpdateSingleComponent(ByVal update_item As String) As Boolean
        Dim dname As String = ""
        Dim fname As String

        Dim parms() As String = Split(update_item, ",")
        fname = parms(Part_Entry.FTP_File).Trim
        dname = gExePath & "\Updates3\" & parms(Part_Entry.Name).Trim & parms(Part_Entry.Version).Trim

        'make the packages dir in the Updates3 directory, using the name of the package as its name
        If IO.Directory.Exists(FixPath(gExePath & "\Updates3\" & parms(Part_Entry.Name).Trim & parms(Part_Entry.Version).Trim)) = False Then
            Try
                IO.Directory.CreateDirectory(FixPath(gExePath & "\Updates3\" & parms(Part_Entry.Name).Trim & parms(Part_Entry.Version).Trim))
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Unable to create directory: " & dname & " :" & ex.Message)
                AddStatusText("Unable to create directory: " & dname & " :" & ex.Message, "#FF0000")
                Return False
            End Try
        End If

        Try
            ' A zip left in the package folder by an earlier attempt is removed before the fresh
            ' copy; a missing source in Zips means DownloadUpdate left no file there, so the
            ' install stops with False.
            If My.Computer.FileSystem.FileExists(FixPath(dname & "\" & fname)) Then File.Delete(FixPath(dname & "\" & fname))
            If Not My.Computer.FileSystem.FileExists(FixPath(gExePath & "\Updates3\Zips\" & fname)) Then
                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation of package " & parms(Part_Entry.Name).Trim & " failed.  The installation file '" & fname & "' does not exist.  Please retry download.")
                AddStatusText("Installation of package " & parms(Part_Entry.Name).Trim & " failed.  The installation file '" & fname & "' does not exist.  Please retry download.", "#FF0000")
                Return False
            End If
            FileCopy(FixPath(gExePath & "\Updates3\Zips\" & fname), FixPath(dname & "\" & fname))
        Catch ex As Exception
            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Unable to copy ZIP file " & fname & " :" & ex.Message)
            AddStatusText("Unable to copy ZIP file " & fname & " :" & ex.Message, "#FF0000")
            Return False
        End Try
        'At this point, the ZIP file is all in place, so we can extract it for the installer.
        Try
            ' InstallFiles reads install.txt straight from dname, so the package must leave that
            ' file at the top level of the folder.
            Zip.Updater_UnZipFile(FixPath(dname & "\" & fname), "", True, True, "")
        Catch ex As Exception
            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Unzipping package: " & fname & " :" & ex.Message)
            AddStatusText("Unzipping package: " & fname & " :" & ex.Message, "#FF0000")
            Return False
        End Try
        If Not InstallFiles(dname) Then
            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation of package " & parms(Part_Entry.Name).Trim & " failed. Try disabling the plugin first, then re-try the update.")
            AddStatusText("Installation of package " & parms(Part_Entry.Name).Trim & " failed. Try disabling the plugin first, then re-try the update.", "#D58000")
            Return False
        Else
            'Remove the zip files so we don't try to re-install them in the future.
            Try
                File.Delete(FixPath(gExePath & "\Updates3\Zips\" & fname))
                File.Delete(FixPath(dname & "\" & fname))
            Catch ex As Exception
                'I wouldn't even bother, it is nice to remove them to so that we don't get them at next startup, but it is not a showstopper.
            End Try

            ' Update the component version in the updater \updates3 folder
            If parms(Part_Entry.Update_Type).Trim = PART_TYPE_SCRIPT Or parms(Part_Entry.Update_Type).Trim = PART_TYPE_OTHER Then
                ' Recording these versions is what lets GetScriptsVersion report the installed
                ' version of a script or other-type package later.
                UpdateScriptsVersion(parms(Part_Entry.Name).Trim, parms(Part_Entry.Version).Trim)
            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Rewrites ScriptVersions.txt by deleting it and appending every surviving line again through
    ''' AppendToFile, each preceded by CRLF, with sVer swapped in for the line whose name equals
    ''' sName; a name not found is added at the end. Blank lines and lines without '||' are dropped.
    ''' E.g. A||1 and B||2 updated with B and 3 become A||1 and B||3, and the file always starts
    ''' with an empty line, which GetScriptsVersion skips.
    ''' </summary>
    Private Sub UpdateScriptsVersion(ByVal sName As String, ByVal sVer As String)
        Dim scriptdata As String = ""
        On Error Resume Next
        scriptdata = GetFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"))
        If scriptdata = "" Then
            AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbCrLf & sName & "||" & sVer)
        Else
            File.Delete(FixPath(gExePath & "\Updates3\ScriptVersions.txt"))
            Dim scripts() As String = Split(scriptdata, vbCrLf)
            Dim row_idx As Short
            Dim found As Boolean = False

            For row_idx = 0 To UBound(scripts)
                Dim row_data() As String
                If scripts(row_idx).Trim = "" Then
                    Continue For
                End If
                If InStr(scripts(row_idx), "||") = 0 Then
                    Continue For
                End If
                row_data = Split(scripts(row_idx).Trim, "||")
                If sName = row_data(0) Then
                    ' found our script in the old file
                    AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbCrLf & row_data(0) & "||" & sVer)
                    found = True
                Else
                    ' copy old line
                    AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbCrLf & scripts(row_idx))
                End If
            Next
            If found = False Then
                ' si not in our file, add it
                AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbCrLf & sName & "||" & sVer)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Executes the install.txt of an unpacked package folder row by row and returns True when
    ''' every row is processed without an abort. A row reads 'source,command[\subpath],value,...';
    ''' the command before the first backslash selects the action, and the part after it becomes
    ''' spath, a folder relative to gExePath. Rows starting with ':' are labels that end a skipped
    ''' 64-bit section, and rows without a comma are ignored. Aborting rows jump to InstallFailure
    ''' with the result already set to False.
    ''' </summary>
    Public Function InstallFiles(ByRef wdir As String) As Boolean
        Dim dir_struct As New Collection
        Dim spath As String
        Dim ssource As String
        Dim file_to_copy As String
        Dim module_name As String = ""
        Dim xrow() As String
        Dim row_idx As Short
        Dim mrow_idx As Short
        Dim ipos As Short
        Dim ipos2 As Short
        Dim filedata As String = ""
        Dim comp_version As Integer
        Dim backup_dir As String = ""
        Dim row_type As String = ""
        Dim bFileExist As Boolean
        Dim ssname As String
        Dim sdname As String
        Dim sfilename As String
        Dim sdata As String = ""
        Dim idsk As Short
        Dim idx2 As Short
        Dim found As Boolean
        Dim HSVerParts() As String
        Dim ChkVerParts() As String
        Dim local_copyd As String = ""
        Dim installer_params As String = ""
        Dim sspath As String = ""
        Dim filedata_rows() As String
        Dim in_64bit_section As Boolean
        Dim IgnoreLocalCopyFail As Boolean = False
        Dim debug_line As String = ""

        ' Bit flags of the numeric value column; COPYALL calls RegisterActiveX with True before a
        ' copy, while INSTALLNULL and NOINSTALL call it with False after.
        Const OICF_NOINSTALL = &H1
        Const OICF_INSTALLNULL = &H2
        Const OICF_COPYALL = &H4

        Try
            'open up the install.txt file and process it
            filedata = GetFile(FixPath(wdir & "\install.txt"))
            If filedata = "" Then
                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Unable to open install.txt file for update " & wdir)
                AddStatusText("Unable to open install.txt file for update " & wdir, "#FF0000")
                InstallFiles = False
                GoTo InstallFailure
            End If
            filedata_rows = Split(filedata, vbCrLf)


            For row_idx = 0 To UBound(filedata_rows)
                ' Add parameter rows to dir_struct or lines starting with ":" (labels)
                If InStr(filedata_rows(row_idx), ",") > 0 Or filedata_rows(row_idx).Trim.StartsWith(":") Then
                    dir_struct.Add(filedata_rows(row_idx))
                End If
            Next

            Dim driverdir As String = ""
            Dim driverfilename As String = ""
            For mrow_idx = 1 To dir_struct.Count
                debug_line = dir_struct(mrow_idx)
                xrow = Split(dir_struct(mrow_idx), ",")
                If Left(System.Convert.ToString(xrow(0)), 1) = ":" Then
                    ' A label ends a skipped section only when it matches, ignoring case, the
                    ' label stored by the [IS64BIT] or [ISNOT64BIT] row that opened the section;
                    ' other labels change nothing.
                    If in_64bit_section AndAlso local_copyd.Trim.ToUpper = Mid(xrow(0).Trim, 2).ToUpper Then
                        in_64bit_section = False
                    End If
                    Continue For
                End If

                If Not in_64bit_section Then
                    ssource = xrow(0)
                    ' Val reads the leading number of column 2, e.g. ' 72' gives 72 and text
                    ' without digits gives 0. Column 1 is split at its first backslash, so '.\bin'
                    ' gives row_type '.' and spath 'bin\', while '[INI]' gives row_type '[INI]'
                    ' and an empty spath.
                    comp_version = CInt(Val(xrow(2)))
                    file_to_copy = FixPath(wdir & "\" & ssource)
                    'ssource is file to copy
                    ipos = InStr(1, xrow(1), "\")
                    If ipos = 0 Then
                        row_type = xrow(1)
                        spath = ""
                    Else
                        row_type = Mid(xrow(1), 1, ipos - 1)
                        spath = Mid(xrow(1), ipos + 1) & "\"
                    End If
                Else
                    ' Inside a skipped 64-bit section every non-label row is passed over.
                    Continue For
                End If

                Select Case row_type
                    ' Sets IgnoreLocalCopyFail for all later rows from column 0 when that is not
                    ' blank, else from column 2; only 'TRUE' in any letter case turns it on,
                    ' anything else turns it off.
                    Case "[LOCALCOPYNONFATAL]"
                        'parse the filter row
                        If xrow(2) Is Nothing Then
                            If UBound(xrow) >= 2 Then xrow(2) = ""
                        End If
                        If Not xrow(0) Is Nothing Then
                            If Not xrow(0).Trim = "" Then
                                Select Case xrow(0).Trim.ToUpper
                                    Case "TRUE"
                                        IgnoreLocalCopyFail = True
                                    Case "FALSE"
                                        IgnoreLocalCopyFail = False
                                    Case Else
                                        IgnoreLocalCopyFail = False
                                End Select
                            Else
                                Select Case xrow(2).Trim.ToUpper
                                    Case "TRUE"
                                        IgnoreLocalCopyFail = True
                                    Case "FALSE"
                                        IgnoreLocalCopyFail = False
                                    Case Else
                                        IgnoreLocalCopyFail = False
                                End Select

                            End If
                        Else
                            Select Case xrow(2).Trim.ToUpper
                                Case "TRUE"
                                    IgnoreLocalCopyFail = True
                                Case "FALSE"
                                    IgnoreLocalCopyFail = False
                                Case Else
                                    IgnoreLocalCopyFail = False
                            End Select
                        End If
                        'this section exists to properly ignore failures of files that are opened by HomeSeer and not open
                    Case "[CHECKVERSION]"
                        'Check the version of the program's executable (BravoBex.exe) to make sure it is greater than specified version
                        sdata = GetVersionInfo(FixPath(gExePath & "\BravoBex.exe"))
                        If InStr(sdata, ".") = 0 Then
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "HomeSeer version is invalid - cannot proceed: " & sdata)
                            AddStatusText("HomeSeer version is invalid - cannot proceed: " & sdata, "#FF0000")
                            Return False
                        End If
                        HSVerParts = Split(sdata, ".")
                        If InStr(System.Convert.ToString(xrow(2)), ".") = 0 Then
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Invalid comparison version provided for CHECKVERSION (" & xrow(2) & ") Cannot continue.")
                            AddStatusText("Invalid comparison version provided for CHECKVERSION (" & xrow(2) & ") Cannot continue.", "#FF0000")
                            Return False
                        End If
                        ChkVerParts = Split(System.Convert.ToString(xrow(2)), ".")
                        If UBound(HSVerParts) < 3 Then
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Invalid HomeSeer file version information. (Less than 3 decimals)  Cannot continue.")
                            AddStatusText("Invalid HomeSeer file version information. (Less than 3 decimals)  Cannot continue.", "#FF0000")
                            Return False
                        End If
                        If UBound(ChkVerParts) < 3 Then
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Invalid check version information. (Less than 3 decimals)  Cannot continue.")
                            AddStatusText("Invalid check version information. (Less than 3 decimals)  Cannot continue.", "#FF0000")
                            Return False
                        End If

                        If CompareFileVersion(System.Convert.ToString(xrow(2)), sdata) > 0 Then
                            ' CheckVersion string > HomeSeer's version
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "This package requires version " & xrow(2) & " of HomeSeer, and you have version " & sdata & " so the installation will not continue.")
                            AddStatusText("This package requires version " & xrow(2) & " of HomeSeer, and you have version " & sdata & " so the installation will not continue.", "#D58000")
                            Return False
                        End If

                    ' No prompt is shown; an ASK row is only logged, as an error when column 2 is
                    ' empty and as a warning otherwise, and processing continues with the next
                    ' row.
                    Case "[ASK]", "[ASKN]", "[ASKY]"
                        If System.Convert.ToString(xrow(2)).Trim.Length = 0 Then
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Invalid ASK statement in install.txt.")
                            AddStatusText("ERROR: Invalid ASK statement in install.txt.", "#FF0000")
                        Else
                            WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "[ASK] not supported in install.txt file")
                        End If

                    ' When the process bitness matches the row, judged by IntPtr.Size being 8 for
                    ' a 64-bit process, and column 0 holds a label, every following row is skipped
                    ' up to that label, so the row acts as a conditional jump. On a mismatch the
                    ' row is ignored and the rows after it run.
                    Case "[IS64BIT]", "[ISNOT64BIT]"
                        If System.Convert.ToString(xrow(2)).Trim.Length = 0 Then
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Invalid 64BIT statement in install.txt.")
                            AddStatusText("ERROR: Invalid 64BIT statement in install.txt.", "#FF0000")
                            Continue For
                        End If

                        Dim request64bit As Boolean = False

                        Select Case row_type
                            Case "[IS64BIT]"
                                If IntPtr.Size = 8 Then
                                    request64bit = True
                                End If
                            Case "[ISNOT64BIT]"
                                If IntPtr.Size < 8 Then
                                    request64bit = True
                                End If
                        End Select

                        If Not request64bit Then
                            Continue For 'no processing rights for you until further notice
                        End If

                        ' The label is kept in local_copyd until a matching label row clears
                        ' in_64bit_section; an empty label logs an error and skips nothing.
                        local_copyd = xrow(0).Trim
                        If Not String.IsNullOrEmpty(local_copyd) Then
                            in_64bit_section = True
                        Else
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "64BIT statement in install.txt is missing a destination parameter.")
                            AddStatusText("ERROR: 64BIT statement in install.txt is missing a destination parameter.", "#FF0000")
                        End If

                    Case "[INF]"
                        ' Runs only on NT-family Windows; column 3 is appended directly to
                        ' gExePath as the driver folder, so it must start with a backslash, and
                        ' column 2 names the INF inside that folder.
                        If IsNT() = False Then
                            'do nothing
                        Else
                            'The machine is running Windows 2000 or newer, so do the driver install process
                            driverdir = gExePath & xrow(3) 'driver directory that will ultimately contain the INF
                            driverfilename = gExePath & xrow(3) & "\" & xrow(2)
                            WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Installing driver files....")
                            AddStatusText("Installing driver files....", "#008000")
                            SetupCopyOEMInf(driverfilename, driverdir, 1, 12, 0, 0, 0, 0)
                        End If

                    Case "[MSGBOX]"
                        WriteMon(Logging.ELogType.Warning, "Warning", "[MSGBOX] not supported in install.txt file")

                    Case "[ISINSTALLER]"
                        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Executing installer: " & file_to_copy)
                        AddStatusText("Executing installer: " & file_to_copy, "#000080")
                        ' Runs the package file with fixed silent switches and waits for it to
                        ' exit before the next row is processed.
                        Shell(file_to_copy & " /s /v/qn", AppWinStyle.NormalFocus, True)

                    Case "[INSTALLER]" 'legacy support
                        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Executing installer and waiting for it to finish: " & file_to_copy)
                        AddStatusText("Executing installer and waiting for it to finish: " & file_to_copy, "#000080")

                        ' Every %HSPATH% in column 2, in any letter case, is replaced by gExePath;
                        ' the position found in the upper-cased copy is applied to the original
                        ' text, and 8 is the token's length, e.g. '/dir=%hspath%\x' becomes
                        ' '/dir=' plus gExePath plus '\x'.
                        installer_params = xrow(2).Trim

                        If String.IsNullOrEmpty(installer_params) Then
                            installer_params = ""
                        Else

                            'get rid of tags here
                            While InStr(installer_params.ToUpper, "%HSPATH%") > 0
                                ipos2 = InStr(installer_params.ToUpper, "%HSPATH%")
                                installer_params = Left(installer_params, ipos2 - 1) & gExePath & Mid(installer_params, ipos2 + 8)
                            End While

                        End If

                        ' An .msi file is run through msiexec with the quoted path and any
                        ' parameters, from the package folder, and waited on; any other file is
                        ' started with the parameters and also waited on.
                        If file_to_copy.Trim.ToLower.EndsWith(".msi") Then
                            Dim processinfo As New System.Diagnostics.ProcessStartInfo

                            processinfo.FileName = "msiexec"
                            processinfo.WorkingDirectory = wdir
                            processinfo.UseShellExecute = True
                            If String.IsNullOrEmpty(installer_params.Trim) Then
                                processinfo.Arguments = " /package """ & file_to_copy & """"
                            Else
                                processinfo.Arguments = " /package """ & file_to_copy & """ " & installer_params
                            End If

                            Process.Start(processinfo).WaitForExit()

                        Else
                            Shell(file_to_copy & " " & installer_params, AppWinStyle.NormalFocus, True)

                        End If

                    ' Same %HSPATH% substitution as [INSTALLER], but the installer is started
                    ' without waiting, so later rows may run while it is still going.
                    Case "[INSTALLER_NOWAIT]" 'the early days of CYNOREL appear to be like this
                        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Executing installer and not waiting: " & file_to_copy)
                        AddStatusText("Executing installer and not waiting: " & file_to_copy, "#000080")

                        'get rid of tags here
                        installer_params = System.Convert.ToString(xrow(2)).Trim
                        While InStr(installer_params.ToUpper, "%HSPATH%") > 0
                            ipos2 = InStr(installer_params.ToUpper, "%HSPATH%")
                            installer_params = Left(installer_params, ipos2 - 1) & gExePath & Mid(installer_params, ipos2 + 8)
                        End While

                        Shell(file_to_copy & " " & installer_params, AppWinStyle.NormalFocus, False)
                    Case "[INIADD]"
                        ' Appends column 4 to the current value of key column 3 in section column
                        ' 0, in the settings file of column 5 when given; rows are split on
                        ' commas, so a comma in the value is written as '%2C'. Nothing happens if
                        ' the value already contains that text anywhere, e.g. existing 'a,b' with
                        ' ',c' becomes 'a,b,c', while adding 'b' to 'ab' is skipped.
                        ssname = xrow(0)
                        sdname = xrow(3)
                        sfilename = Replace(xrow(4), "%2C", ",") ' may add entries to a multi-entry ini setting
                        If UBound(xrow) >= 5 Then
                            sspath = xrow(5).Trim
                        Else
                            sspath = ""
                        End If
                        sdata = GetSettingWithFile("", ssname, sdname, "", sspath)
                        If InStr(1, sdata, sfilename) <> 0 Then
                            'already exists. processed 22 jun 09
                            Continue For
                        End If
                        ' 22-jun-2009 removed the code that was allowing it to make bad control
                        '     files for browser defaults and not handle them as it probably should. If the line
                        '     is bad, the updater should perhaps not accept it, at least not blindly.
                        SaveSettingWithFile("", ssname, sdname, sdata & sfilename, sspath)

                    Case "[INIADDPARM]"
                        ' Differs from [INIADD] only in inserting the comma itself between the old
                        ' value and the new one, with no comma when the old value is empty.
                        ssname = xrow(0)
                        sdname = xrow(3)
                        sfilename = Replace(xrow(4), "%2C", ",") ' may add entries to a multi-entry ini setting
                        If UBound(xrow) >= 5 Then
                            sspath = xrow(5).Trim
                        Else
                            sspath = ""
                        End If
                        sdata = GetSettingWithFile("", ssname, sdname, "", sspath)
                        If InStr(1, sdata, sfilename) <> 0 Then
                            'already exists. processed 22 jun 09
                            Continue For
                        End If
                        If sdata.Trim.Length = 0 Then
                            SaveSettingWithFile("", ssname, sdname, sfilename, sspath)
                        Else
                            SaveSettingWithFile("", ssname, sdname, sdata & "," & sfilename, sspath)
                        End If

                    Case "[INI]"
                        ' Overwrites the key with the value unconditionally, in the file of column
                        ' 5 when one is given.
                        ssname = xrow(0)
                        sdname = xrow(3)
                        sfilename = Replace(xrow(4), "%2C", ",") ' may add entries to a multi-entry ini setting
                        If UBound(xrow) >= 5 Then
                            SaveSettingWithFile("", ssname, sdname, sfilename, xrow(5).Trim)
                        Else
                            SaveSettingWithFile("", ssname, sdname, sfilename, "")
                        End If
                    Case "[DELFILES]"
                        ' The folder is column 2 when the command had no subpath, else gExePath
                        ' plus the subpath; a result not containing gExePath anywhere is put under
                        ' it. Only top-level files are deleted, each with three tries and a 5
                        ' second wait after every failure, so one locked file costs about 15
                        ' seconds and is then left. Errors here only reach the console.
                        Try
                            If spath = "" Then
                                spath = xrow(2)
                                If Not Right(spath, 1) = "\" Then
                                    spath = spath & "\"
                                End If
                            Else
                                spath = gExePath & "\" & spath
                            End If
                            If InStr(LCase(spath), LCase(gExePath)) = 0 Then
                                spath = gExePath & "\" & spath
                            End If
                            spath = FixPath(spath)

                            'Get files in dir, delete each file.
                            If IO.Directory.Exists(FixPath(spath)) Then
                                For Each foundFile As String In My.Computer.FileSystem.GetFiles(FixPath(spath), FileIO.SearchOption.SearchTopLevelOnly, "*.*")
                                    For attempt As Integer = 0 To 2
                                        Try
                                            File.Delete(FixPath(foundFile))
                                            Exit For
                                        Catch ex As Exception
                                            WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "Unable to delete the destination file: " & foundFile & ", waiting then will retry")
                                            Thread.Sleep(5000)
                                        End Try
                                    Next

                                Next
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Error, processing DELEFILES: " & ex.Message)
                        End Try

                    Case "[DELALL]"
                        ' Resolves the folder the same way as [DELFILES] but removes it with all
                        ' its contents, including the folder itself; a missing folder is skipped.
                        If spath = "" Then
                            spath = xrow(2)
                            If Not Right(spath, 1) = "\" Then
                                spath = spath & "\"
                            End If
                        Else
                            spath = gExePath & "\" & spath
                        End If
                        If InStr(LCase(spath), LCase(gExePath)) = 0 Then
                            spath = gExePath & "\" & spath
                        End If
                        If IO.Directory.Exists(FixPath(spath)) = False Then Continue For
                        Dim di As New IO.DirectoryInfo(FixPath(spath))
                        di.Delete(True)
                    Case "[UNZIP]" 'old style unzip, creates directories embedded in the zip file
                        ' The source name must contain '.zip' somewhere, in any case, or the
                        ' install aborts. A '.\' prefix on the folder is stripped before it is
                        ' joined under gExePath, and a failure to create the folder is logged
                        ' without stopping.
                        If InStr(ssource.ToLower, ".zip") = 0 Then
                            'Error, extracting non-zip file
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error unzipping file: " & ssource & ".  It does not appear to be a zip archive.")
                            AddStatusText("Error unzipping file: " & ssource & ".  It does not appear to be a zip archive.", "#FF0000")
                            InstallFiles = False
                            Err.Clear()
                            GoTo InstallFailure
                        End If
                        file_to_copy = FixPath(wdir & "\" & ssource)
                        If spath = "" Then
                            spath = xrow(2)
                            'spath was not previously terminated here and needs to be terminated 
                            If spath.EndsWith("\") = False Then
                                spath &= "\"
                            End If
                        Else
                            spath = gExePath & "\" & spath
                            'spath doesn't need to be terminated here
                        End If

                        If spath.StartsWith(".\") Then
                            spath = spath.Substring(2)
                        End If


                        If InStr(spath.ToLower, gExePath.ToLower) = 0 Then
                            spath = gExePath & "\" & spath
                        End If

                        If Not Directory.Exists(FixPath(spath)) Then
                            Try
                                Directory.CreateDirectory(FixPath(spath))
                            Catch ex2 As Exception
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installing package, problem creating directory: " & ex2.Message)
                            End Try
                        End If

                        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Extracting files from zip file: " & FixPath(wdir & "\" & ssource) & " Destination: " & FixPath(spath))
                        AddStatusText("Extracting files from zip file: " & ssource, "#000080")
                        ' Compared with [UNZIPOVER], this call passes False rather than True as
                        ' its fourth argument.
                        Zip.Updater_UnZipFile(FixPath(wdir & "\" & ssource), FixPath(spath), False, False, "")
                        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Extraction Complete.")
                        AddStatusText("Extraction Complete.", "#000080")

                    Case "[UNZIPOVER]"
                        If InStr(LCase(ssource), ".zip") = 0 Then
                            'Error, extracting non-zip file
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error unzipping file: " & ssource & ".  It does not appear to be a zip archive.")
                            AddStatusText("Error unzipping file: " & ssource & ".  It does not appear to be a zip archive.", "#FF0000")
                            InstallFiles = False
                            GoTo InstallFailure
                        End If
                        file_to_copy = FixPath(wdir & "\" & ssource)
                        If spath = "" Then
                            spath = xrow(2)
                            'spath was not previously terminated here and needs to be terminated 
                            If Not Right(spath, 1) = "\" Then
                                spath = spath & "\"
                            End If
                        Else
                            spath = gExePath & "\" & spath
                            'spath doesn't need to be terminated here
                        End If
                        If InStr(spath.ToLower, gExePath.ToLower) = 0 Then
                            spath = gExePath & "\" & spath
                        End If

                        ' [UNZIPOVER] creates its folder through MyMkDir and aborts when that
                        ' fails, where [UNZIP] only logs the failure.
                        If Dir(FixPath(spath), FileAttribute.Directory) = "" Then
                            If MyMkDir(FixPath(spath)) = False Then
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error creating directory " & FixPath(spath))
                                AddStatusText("Error creating directory " & FixPath(spath), "#FF0000")
                                InstallFiles = False
                                GoTo InstallFailure
                            End If
                        End If
                        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Extracting files from zip file: " & ssource)
                        AddStatusText("Extracting files from zip file: " & ssource, "#000080")
                        Zip.Updater_UnZipFile(FixPath(wdir & "\" & ssource), FixPath(spath), False, True, "")
                        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Extraction Complete.")
                        AddStatusText("Extraction Complete.", "#000080")

                    Case "."
                        ' Copies the packaged file to gExePath\spath\source. Bit 64 of
                        ' comp_version skips the copy when the packaged file's version is not
                        ' newer than the installed one; bit 32 (PROD_LINUX) deletes an existing
                        ' target and copies nothing; bit 16 (PROD_WINDOWS) leaves an existing
                        ' target alone.
                        module_name = gExePath & "\" & spath & ssource
                        If (comp_version And 64) <> 0 Then
                            'this section figures out if the file needs to be copied or not
                            Dim fileinfo_installed As FileVersionInfo
                            Dim fileinfo_to_copy As FileVersionInfo
                            fileinfo_installed = FileVersionInfo.GetVersionInfo(module_name) 'file on disk
                            fileinfo_to_copy = FileVersionInfo.GetVersionInfo(file_to_copy) 'file to copy (in temp dir)
                            If Not fileinfo_installed Is Nothing And Not fileinfo_to_copy Is Nothing Then
                                If CompareFileVersion(fileinfo_to_copy.FileVersion, fileinfo_installed.FileVersion) <= 0 Then
                                    'if result is 0 then equal, if result is <0 then the file to copy is older than the installed file
                                    'in this case, we do not copy because our version of the file is equal or newer
                                    Continue For
                                End If
                            End If
                        End If
                        bFileExist = False

                        If Not Dir(FixPath(module_name), FileAttribute.Normal) = "" Then
                            'file exists, so we consider it a failure to overwrite the file unless we are exempted later
                            bFileExist = True
                        End If
                        ' Check if we are A) in Linux B) in Windows with an existing file (abort case) or c) in Windows and need to keep going
                        'Delete the file if it exists and in Linux, do not copy
                        If (comp_version And PROD_LINUX) <> 0 Then
                            If bFileExist Then
                                WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Deleting file: " & module_name)
                                AddStatusText("Deleting file: " & module_name, "#000080")
                                Kill(FixPath(module_name))
                            End If
                            Continue For
                        End If
                        'Warn and skip the file if we're in windows and it exists.
                        If comp_version And PROD_WINDOWS And bFileExist Then
                            WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "File exists, not overwriting: " & module_name)
                            AddStatusText("File exists, not overwriting: " & module_name, "#D58000")
                            Continue For
                        End If

                        If Dir(FixPath(gExePath & "\" & spath), FileAttribute.Directory) = "" Then
                            WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Making dir: " & FixPath(gExePath & "\" & spath))
                            AddStatusText("Making dir: " & FixPath(gExePath & "\" & spath), "#000080")
                            ' MyMkDir resolves spath relative to gExePath, the same folder checked
                            ' just above.
                            If MyMkDir(FixPath(spath)) = False Then
                                InstallFiles = False
                                GoTo InstallFailure
                            End If
                        End If

                        If (comp_version And OICF_COPYALL) <> 0 Then
                            RegisterActiveX(module_name, True)
                        End If
                        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Copying file: " & FixPath(module_name))
                        AddStatusText("Copying file: " & FixPath(module_name), "#000080")

                        If Not System.IO.File.Exists(file_to_copy) Then
                            'file wasn't downloaded, or would not download
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Package file not found: " & FixPath(file_to_copy))
                            AddStatusText("Error, package file not found: " & FixPath(file_to_copy), "#FF0000")
                            Return False
                        End If
                        ' The attribute checks on source and target abort the install; a read-only
                        ' target only has that attribute cleared so it can be replaced.
                        idsk = GetAttr(file_to_copy)
                        If (idsk And 222) > 0 Then
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "File " & file_to_copy & " is hidden, system, or a directory and cannot be copied.")
                            AddStatusText("File " & file_to_copy & " is hidden, system, or a directory and cannot be copied.", "#FF0000")
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation aborted.")
                            AddStatusText("Installation aborted.", "#FF0000")
                            InstallFiles = False
                            GoTo InstallFailure
                        End If
                        If File.Exists(module_name) Then
                            idsk = GetAttr(module_name)
                            If (idsk And 222) > 0 Then
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "File " & module_name & " is hidden, system, or a directory and cannot be over-written.")
                                AddStatusText("File " & module_name & " is hidden, system, or a directory and cannot be over-written.", "#FF0000")
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation aborted.")
                                AddStatusText("Installation aborted.", "#FF0000")
                                InstallFiles = False
                                Err.Clear()
                                GoTo InstallFailure
                            End If
                            If (idsk And 1) = 1 Then
                                File.SetAttributes(FixPath(module_name), FileAttributes.Normal)
                            End If
                        End If
                        ' The old target is deleted first with errors ignored; if the copy still
                        ' fails, the target's attributes are reset and the copy retried once
                        ' before the install returns False.
                        Try
                            If File.Exists(FixPath(module_name)) Then
                                Kill(FixPath(module_name))
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            FileCopy(FixPath(file_to_copy), FixPath(module_name))
                        Catch ex As Exception
                            Try
                                File.SetAttributes(FixPath(module_name), FileAttributes.Normal)
                                FileCopy(FixPath(file_to_copy), FixPath(module_name))
                            Catch ex2 As Exception
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Copying source to " & FixPath(module_name) & ", detailed error: " & ex.Message)
                                AddStatusText("Copying source to " & FixPath(module_name) & ", detailed error: " & ex.Message, "#FF0000")
                                Return False
                            End Try

                        End Try

                        If (comp_version And OICF_INSTALLNULL) <> 0 Then
                            RegisterActiveX(module_name, False)
                        End If

                        ' If we are instructed to run the script installer. this could be a seperate "[]" process but we assume it is here for now
                        If (comp_version And 8) <> 0 Then
                            WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Running script install, please wait...")
                            AddStatusText("Running script install, please wait...", "#000080")
                            hsiface.InstallScript(ssource, "")
                        End If

                        If (comp_version And OICF_NOINSTALL) <> 0 Then
                            RegisterActiveX(module_name, False)
                        End If
                    Case "[LOCALCOPY]"
                        ' Only copies a file locally, relative to gExePath. Does not touch filename or extension.
                        file_to_copy = FixPath(gExePath & "\" & xrow(0))
                        module_name = FixPath(gExePath & "\" & xrow(2))
                        comp_version = CInt(Val(xrow(3).Trim))

                        bFileExist = My.Computer.FileSystem.FileExists(module_name)

                        'local files only update if they do not exist
                        If comp_version And PROD_WINDOWS And bFileExist Then
                            WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "File exists, not overwriting: " & module_name)
                            AddStatusText("File exists, not overwriting: " & module_name, "#D58000")
                        Else
                            found = False
                            ' basically strips off the filename so we can find the current destination dir name
                            For idx2 = module_name.Length To 1 Step -1
                                If Mid(module_name, idx2, 1) = "\" Or Mid(module_name, idx2, 1) = "/" Then
                                    found = True
                                    spath = module_name.Substring(0, idx2 - 1)
                                    ssource = Mid(module_name, idx2 + 1)
                                    Exit For
                                End If
                            Next
                            If Not found Then
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Destination apparently did not include a filename.")
                                AddStatusText("Destination apparently did not include a filename.", "#FF0000")
                                InstallFiles = False
                                GoTo InstallFailure
                            End If


                            If Dir(FixPath(spath), FileAttribute.Directory) = "" Then
                                WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Making dir: " & FixPath(spath))
                                AddStatusText("Making dir: " & FixPath(spath), "#000080")
                                If MyMkDir(FixPath(spath)) = False Then
                                    InstallFiles = False
                                    GoTo InstallFailure
                                End If
                            End If

                            If (comp_version And OICF_COPYALL) <> 0 Then
                                RegisterActiveX(module_name, True)
                            End If
                            WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Copying file: " & file_to_copy & " to " & module_name)
                            AddStatusText("Copying file: " & file_to_copy & " to " & module_name, "#000080")

                            idsk = GetAttr(file_to_copy) 'file_to_copy is the download name
                            If (idsk And 222) > 0 Then
                                If IgnoreLocalCopyFail Then
                                    WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "File " & file_to_copy & " is hidden, system, or a directory and cannot be copied.")
                                    AddStatusText("File " & file_to_copy & " is hidden, system, or a directory and cannot be copied.", "#FF0000")
                                    WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Package Installation aborted.")
                                    AddStatusText("Package Installation aborted.", "#FF0000")
                                    InstallFiles = False
                                    GoTo InstallFailure
                                End If
                            End If
                            If bFileExist Then
                                idsk = GetAttr(module_name)
                                If (idsk And 222) > 0 Then
                                    If IgnoreLocalCopyFail Then
                                        WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "File " & module_name & " is hidden, system, or a directory and cannot be over-written.")
                                        AddStatusText("File " & module_name & " is hidden, system, or a directory and cannot be over-written.", "#FF0000")
                                        WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation aborted.")
                                        AddStatusText("Installation aborted.", "#FF0000")
                                        InstallFiles = False
                                        GoTo InstallFailure
                                    End If
                                End If
                                'Is Readonly enabled?
                                If (idsk And 1) = 1 Then
                                    'removing read-only attibutes
                                    File.SetAttributes(module_name, FileAttributes.Normal)
                                End If
                            End If
                            Try
                                ' A missing source is only logged, as a warning when
                                ' IgnoreLocalCopyFail is set and as an error otherwise, and the
                                ' install goes on. Any other copy error gets one retry after
                                ' clearing the target's attributes; if that fails too,
                                ' IgnoreLocalCopyFail decides between continuing with a warning
                                ' and aborting.
                                FileCopy(FixPath(file_to_copy), FixPath(module_name))
                            Catch exf As FileNotFoundException
                                If IgnoreLocalCopyFail = True Then
                                    WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "File is missing: " & file_to_copy)
                                    AddStatusText("File is missing: " & file_to_copy, "#D58000")
                                Else
                                    WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "File is missing: " & file_to_copy)
                                    AddStatusText("File is missing: " & file_to_copy, "#FF0000")
                                End If
                            Catch ex As Exception
                                File.SetAttributes(FixPath(module_name), FileAttributes.Normal)
                                Err.Clear()
                                Try
                                    FileCopy(FixPath(file_to_copy), FixPath(module_name))
                                Catch ex2 As Exception
                                    If IgnoreLocalCopyFail = True Then
                                        WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "Copying file to " & module_name & ", encountered error: " & Err.Description)
                                        AddStatusText("Copying file to " & module_name & ", encountered error: " & Err.Description, "#D58000")
                                        WriteMon(Logging.ELogType.Warning, "HomeSeer Updater", "Localcopy non-fatal is set, installation will continue.")
                                        AddStatusText("Localcopy non-fatal is set, installation will continue.", "#D58000")
                                    Else
                                        WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Copying file to " & module_name & ", Detailed error: " & Err.Description)
                                        AddStatusText("Copying file to " & module_name & ", Detailed error: " & Err.Description, "#FF0000")
                                        WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation aborted.")
                                        AddStatusText("Installation aborted.", "#FF0000")
                                        InstallFiles = False
                                        Err.Clear()
                                        GoTo InstallFailure
                                    End If
                                End Try
                            End Try

                        End If


                        ' These registration and script steps run even when the copy above was
                        ' skipped because the target existed with bit 16 set.
                        If (comp_version And OICF_INSTALLNULL) <> 0 Then
                            RegisterActiveX(module_name, False)
                        End If

                        ' If we are instructed to run the script installer. this could be a seperate "[]" process but we assume it is here for now
                        ' this is currently only valid for import/export plugin files.
                        If (comp_version And 8) <> 0 Then
                            WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "Running script install, please wait...")
                            AddStatusText("Running script install, please wait...", "#000080")
                            hsiface.InstallScript(ssource, "")
                        End If

                        If (comp_version And OICF_NOINSTALL) <> 0 Then
                            RegisterActiveX(module_name, False)
                        End If
                    Case "[WINSYS]"
                        ' Targets the Windows system folder and is skipped where GetSysPath
                        ' returns nothing; an existing file is copied out as a backup first and,
                        ' with bit 16 set, left unchanged.
                        If GetSysPath() = "" Then Continue For ' no Windows system folder here
                        module_name = GetSysPath() & "\" & ssource
                        If Not Dir(FixPath(module_name), FileAttribute.Normal) = "" Then
                            'file exists, so we consider it a failure to overwrite the file unless we are exempted
                            FileCopy(FixPath(module_name), FixPath(backup_dir & "\" & ssource))
                            bFileExist = True
                        Else
                            bFileExist = False
                        End If
                        ' Testing for the existence of the DLL so that should it already exist, we handle it appropriattly
                        If comp_version And PROD_WINDOWS And bFileExist Then
                            Continue For
                        End If
                        Err.Clear()
                        FileCopy(FixPath(file_to_copy), FixPath(module_name))
                        If Not Err.Number = 0 Then
                            'problem installing file
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error installing file: " & ssource & " , is file open?")
                            AddStatusText("Error installing file: " & ssource & " , is file open?", "#FF0000")
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Detailed error: " & Err.Description)
                            AddStatusText("Detailed error: " & Err.Description, "#FF0000")
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation aborted, try restarting your system and re-running the update.")
                            AddStatusText("Installation aborted, try restarting your system and re-running the update.", "#FF0000")
                            InstallFiles = False
                            Err.Clear()
                            GoTo InstallFailure
                        End If
                        If (comp_version And OICF_COPYALL) <> 0 Then
                            RegisterActiveX(module_name, True)
                        End If
                        If (comp_version And OICF_INSTALLNULL) <> 0 Then
                            RegisterActiveX(module_name, False)
                        End If
                        If (comp_version And OICF_NOINSTALL) <> 0 Then
                            RegisterActiveX(module_name, False)
                        End If
                    Case "[FONT]"
                        ' Copies into the Windows fonts folder only when no file of that name is
                        ' there, then registers it with AddNewFont, using column 2 as the font
                        ' name; if the file is still missing after the copy, the install aborts.
                        If GetWinFont() = "" Then Continue For ' no Windows fonts folder here
                        module_name = GetWinFont() & "\" & ssource
                        If My.Computer.FileSystem.FileExists(FixPath(module_name)) Then
                            FileCopy(FixPath(module_name), FixPath(backup_dir & "\" & ssource))
                            bFileExist = True
                        Else
                            bFileExist = False
                        End If
                        comp_version = CInt(Val(xrow(3)))
                        ' Testing for the existence of the File so that should it already exist, we handle it appropriattly
                        If bFileExist = False Then
                            Err.Clear()
                            FileCopy(FixPath(file_to_copy), FixPath(module_name))
                            If Err.Number <> 0 Then
                                'problem installing file
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error installing file: " & ssource & " , is file open?")
                                AddStatusText("Error installing file: " & ssource & " , is file open?", "#FF0000")
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Detailed error: " & Err.Description)
                                AddStatusText("Detailed error: " & Err.Description, "#FF0000")
                                WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation aborted, try restarting your system and re-running the update.")
                                AddStatusText("Installation aborted, try restarting your system and re-running the update.", "#FF0000")
                                InstallFiles = False
                                Err.Clear()
                                GoTo InstallFailure
                            End If
                        End If
                        If My.Computer.FileSystem.FileExists(FixPath(module_name)) Then
                            AddNewFont(xrow(2).Trim, ssource.Trim)
                        Else
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error installing font file: " & ssource & ", because the file does not seem to exist.")
                            AddStatusText("Error installing font file: " & ssource & ", because the file does not seem to exist.", "#FF0000")
                            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Installation aborted, try restarting your system and re-running the update.")
                            AddStatusText("Installation aborted, try restarting your system and re-running the update.", "#FF0000")
                            InstallFiles = False
                            Err.Clear()
                            GoTo InstallFailure
                        End If

                    Case Else
                        ' Unknown commands are printed to the console and skipped; they do not
                        ' abort the install.
                        Console.WriteLine("Error, Unknown updater command: " & row_type)
                End Select
            Next
            InstallFiles = True

        Catch ex As Exception
            ' debug_line holds the raw row being processed, so the log names the install.txt row
            ' that threw.
            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error processing updater.txt on line: " & debug_line & " Error: " & ex.Message & "->" & ex.StackTrace)
            InstallFiles = False
        End Try
InstallFailure:

    End Function


    ''' <summary>
    ''' Loads the font file from the fonts folder into the session's font table, records it under
    ''' the machine fonts registry key as 'name file (TrueType)' with the file name as data so it is
    ''' found after a reboot, and broadcasts a font-change message. A zero from AddFontResource
    ''' stops before the registry step.
    ''' </summary>
    Public Sub AddNewFont(ByRef FontName As String, ByRef FileName As String)
        Dim ret As Integer
        Dim sErrMsg As String = ""
        Dim sSource As String
        Dim hKey As Integer
        Dim dwErrCode As Integer

        '// Get fonts folder
        sSource = GetWinFont() & "\" & FileName

        '//Add newfont to system font resource
        ret = AddFontResource(sSource)
        '//Get Last error info
        dwErrCode = GetLastError()
        ' The error code is read right after AddFontResource, before any other API call can
        ' overwrite it.
        sErrMsg = GetLastErrorStr(dwErrCode)
        If ret = 0 Then
            '// if error occured
            WriteMon(Logging.ELogType.Error, "HomeSeer Updater", "Error Occured When Calling AddFontResource: " & sErrMsg)
            AddStatusText("Error Occured When Calling AddFontResource: " & sErrMsg, "#FF0000")
            Exit Sub
        End If

        '//Write font info to registry so it will surive after reboot
        Call RegOpenKey(HKEY_LOCAL_MACHINE, "software\microsoft\windows\currentversion\fonts", hKey)
        ' The value name combines FontName and FileName, so installing the same file under another
        ' font name adds a second value rather than replacing the first.
        Call RegSetValueEx(hKey, FontName & " " & FileName & " (TrueType)", 0, REG_SZ, FileName, Len(FileName))

        RegCloseKey(hKey)

        '//Let all window to catch font change message.
        PostMessage(HWND_BROADCAST, WM_FONTCHANGE, 0, 0)

        WriteMon(Logging.ELogType.Info, "HomeSeer Updater", "New font " & FontName & " (" & FileName & ") added successfully.")
        AddStatusText("New font " & FontName & " (" & FileName & ") added successfully.", "#008000")
    End Sub

    ''' <summary>
    ''' Buffer and Pos are Static, so they keep their values between calls; the result is the first
    ''' Pos characters of Buffer when Pos is nonzero and 'Unknown error.' otherwise.
    ''' </summary>
    Public Function GetLastErrorStr(ByRef dwErrCode As Integer) As String
        On Error Resume Next

        Static Buffer As String = Space(256 + 1)
        Static Pos As Integer
        Dim strError As String

        If Pos Then
            strError = Left(Buffer, Pos)
        Else
            strError = "Unknown error."
        End If
        GetLastErrorStr = strError
    End Function

#End Region

End Module
