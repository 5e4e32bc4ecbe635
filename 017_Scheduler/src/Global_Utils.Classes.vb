Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Scheduler.Classes
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Routines of the utility module that its other pieces call: fetching a web page, the device
''' search, and the list of connected speaker clients.
''' </summary>
Partial Module Global_Utils

#Region "Web pages"

    ''' <summary>
    ''' Fetches a page: host is a host name, optionally with "http://" or "https://" and
    ''' "user:password@" in front, page the path (with its query). Returns the page's text (tags
    ''' removed when strip_tags is set; read as UTF-8 when UTF8 is set, otherwise as Latin-1), or
    ''' "ERROR: " and the reason.
    ''' </summary>
    Public Function GetURLReal(ByVal host As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, Optional ByVal UTF8 As Boolean = False) As String
        Try
            Dim url As Uri = BuildURL(host, page, port)
            Using wc As New WebClient
                If url.UserInfo <> "" Then
                    Dim parts As String() = Uri.UnescapeDataString(url.UserInfo).Split(New Char() {":"c}, 2)
                    wc.Credentials = New NetworkCredential(parts(0), If(parts.Length > 1, parts(1), ""))
                End If
                wc.Encoding = If(UTF8, Encoding.UTF8, Encoding.GetEncoding(28591))
                Dim s As String = wc.DownloadString(url)
                If strip_tags Then s = StripTags(s)
                Return s
            End Using
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The URL of host (with or without scheme and user information), port (left out when it is
    ''' the scheme's own or 0) and page.
    ''' </summary>
    Friend Function BuildURL(ByVal host As String, ByVal page As String, ByVal port As Integer) As Uri
        If host Is Nothing Then host = ""
        If page Is Nothing Then page = ""
        host = host.Trim
        Dim scheme As String = "http://"
        If host.ToLower.StartsWith("https://") Then
            scheme = "https://"
            host = host.Substring(8)
        ElseIf host.ToLower.StartsWith("http://") Then
            host = host.Substring(7)
        End If
        host = host.TrimEnd("/"c)
        Dim b As New UriBuilder(scheme & host)
        If port > 0 AndAlso Not (port = 80 AndAlso scheme = "http://") AndAlso Not (port = 443 AndAlso scheme = "https://") Then b.Port = port
        Dim q As Integer = page.IndexOf("?"c)
        If q >= 0 Then
            b.Path = page.Substring(0, q)
            b.Query = page.Substring(q + 1)
        Else
            b.Path = page
        End If
        Return b.Uri
    End Function

#End Region

#Region "Search"

    ''' <summary>
    ''' Adds a label ("Name, ") to the fields a search result was found in.
    ''' </summary>
    Public Sub SearchWhereFrom(ByVal result As SearchResult, ByVal label As String)
        If result Is Nothing Then Exit Sub
        If result.WhereFrom Is Nothing Then result.WhereFrom = ""
        result.WhereFrom &= label
    End Sub

    ''' <summary>
    ''' Searches the devices (or only dv when it is given) for LookFor in their name, locations,
    ''' type, address, code, interface, voice command and status text. Returns a SortedList keyed
    ''' "Location_Location2_Name_Ref" to a SearchResult whose WhereFrom names the matching fields.
    ''' </summary>
    Public Function SearchDevices(ByVal LookFor As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal RegExpression As Boolean = False, Optional ByVal dv As DeviceClass = Nothing) As SortedList
        Dim ret As New SortedList
        If LookFor Is Nothing OrElse LookFor.Trim = "" Then Return ret
        Dim devices As New List(Of DeviceClass)
        If dv IsNot Nothing Then
            devices.Add(dv)
        Else
            Dim en As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
            If en Is Nothing Then Return ret
            Do While Not en.Finished
                Dim d As DeviceClass = en.GetNext
                If d IsNot Nothing Then devices.Add(d)
            Loop
        End If
        For Each d As DeviceClass In devices
            Try
                Dim r As New SearchResult
                Dim fields As String(,) = {{"Name, ", d.HSName}, {"Location, ", d.HSLocation}, {"Location2, ", d.HSLocation2},
                                           {"Type, ", d.HSDevice_Type_String}, {"Address, ", d.HSAddress}, {"Code, ", d.HSCode},
                                           {"Interface, ", d.HSInterface}, {"Voice Command, ", d.HSVoiceCommand}, {"Status, ", d.HSdevString}}
                For i As Integer = 0 To fields.GetUpperBound(0)
                    If SearchUtil(LookFor, fields(i, 1), CaseSensitive, RegExpression) Then SearchWhereFrom(r, fields(i, 0))
                Next
                If r.WhereFrom.EndsWith(", ") Then r.WhereFrom = r.WhereFrom.Substring(0, r.WhereFrom.Length - 2)
                If r.WhereFrom.Trim = "" Then Continue For
                r.dv = d
                Dim key As String = If(d.HSLocation, "") & "_" & If(d.HSLocation2, "") & "_" & If(d.HSName, "") & "_" & d.HSRef.ToString
                If Not ret.ContainsKey(key) Then ret.Add(key, r)
            Catch ex As Exception
                WriteMon("Error", "Exception searching device " & d.HSRef.ToString & ": " & ex.Message, "", 0, "BravoBex", 0, True)
            End Try
        Next
        Return ret
    End Function

#End Region

#Region "Speaker clients"

    ''' <summary>
    ''' The speaker clients connected now (host, instance and address of each).
    ''' </summary>
    Public Function GetSpeakerClientList() As List(Of clsSpeakerClientInfo)
        Dim l As New List(Of clsSpeakerClientInfo)
        Try
            Dim hosts As RemoteHost() = clsREMSpeech.RemoteHostsList
            If hosts Is Nothing Then Return l
            For Each h As RemoteHost In hosts
                If h Is Nothing OrElse Not h.valid Then Continue For
                l.Add(New clsSpeakerClientInfo With {.Host = If(h.hostname, ""), .Instance = If(h.instance, ""), .IPAddress = If(h.ipaddr, "")})
            Next
        Catch ex As Exception
            WriteMon("Error", "Listing the speaker clients: " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
        Return l
    End Function

#End Region

End Module

''' <summary>
''' Limits of the device codes (house code letter and device number).
''' </summary>
Friend NotInheritable Class Device_Constants
    Friend Const MAX_DEVICE_CODES As Integer = 999
    Private Sub New()
    End Sub
End Class

''' <summary>
''' Sunrise, sunset and solar noon of today for a place (the NOAA solar position equations, with the
''' standard 0.833 degrees of refraction and sun radius for rise and set). Longitude and TimeZone
''' count west of Greenwich as positive (TimeZone in hours of standard time); DaySavings adds the
''' hour of daylight saving time. Where the sun does not rise, sunrise and sunset are both solar
''' noon; where it does not set, they are the start and the end of the day.
''' </summary>
Public Class clsSunrise
    Public Latitude As Double
    Public Longitude As Double
    Public TimeZone As Double
    Public DaySavings As Boolean
    ''' <summary>
    ''' The day calculated for; today when not set.
    ''' </summary>
    Public Day As Date = Date.Today

    Public Sunrise As Date
    Public Sunset As Date
    Public SolarNoon As Date

    Public Sub CalculateSun()
        Dim d As Date = Day.Date
        Dim gamma As Double = 2 * Math.PI / If(Date.IsLeapYear(d.Year), 366, 365) * (d.DayOfYear - 1)
        Dim eqTime As Double = 229.18 * (0.000075 + 0.001868 * Math.Cos(gamma) - 0.032077 * Math.Sin(gamma) -
                                         0.014615 * Math.Cos(2 * gamma) - 0.040849 * Math.Sin(2 * gamma))
        Dim decl As Double = 0.006918 - 0.399912 * Math.Cos(gamma) + 0.070257 * Math.Sin(gamma) -
                             0.006758 * Math.Cos(2 * gamma) + 0.000907 * Math.Sin(2 * gamma) -
                             0.002697 * Math.Cos(3 * gamma) + 0.00148 * Math.Sin(3 * gamma)
        Dim lat As Double = Latitude * Math.PI / 180
        Dim eastLongitude As Double = -Longitude
        ' Minutes after local midnight: UTC minus the zone's standard offset (west positive), plus
        ' the daylight saving hour.
        Dim toLocal As Double = -TimeZone * 60 + If(DaySavings, 60, 0)

        Dim noon As Double = 720 - 4 * eastLongitude - eqTime + toLocal
        Dim cosHA As Double = Math.Cos(90.833 * Math.PI / 180) / (Math.Cos(lat) * Math.Cos(decl)) - Math.Tan(lat) * Math.Tan(decl)
        Dim rise As Double
        Dim setting As Double
        If cosHA > 1 Then
            rise = noon
            setting = noon
        ElseIf cosHA < -1 Then
            rise = 0
            setting = 24 * 60 - 1
        Else
            Dim haMinutes As Double = 4 * Math.Acos(cosHA) * 180 / Math.PI
            rise = noon - haMinutes
            setting = noon + haMinutes
        End If
        SolarNoon = d.AddMinutes(noon)
        Sunrise = d.AddMinutes(rise)
        Sunset = d.AddMinutes(setting)
    End Sub
End Class

''' <summary>
''' Fetches a web page on a thread of its own: set Host (with its scheme), Port and WebPage, then
''' GetURL; Finished turns True when it is done. ReturnValue is the page's text (tags removed with
''' Strip_Tags), its bytes with ByteArray, or "" when FileName is set and the page was saved to
''' that file; "ERROR: " and the reason when it failed.
''' </summary>
Public Class clsWebRetrieval
    Public Host As String = ""
    Public Port As Integer = 80
    Public WebPage As String = ""
    Public Strip_Tags As Boolean
    Public ByteArray As Boolean
    Public FileName As String = ""
    Public ReturnValue As Object
    Private mFinished As Boolean

    Public ReadOnly Property Finished As Boolean
        Get
            Return mFinished
        End Get
    End Property

    Public Sub GetURL()
        mFinished = False
        Dim t As New Thread(AddressOf Fetch)
        t.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Web Retrieval"
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Fetch()
        Try
            Dim url As Uri = BuildURL(Host, WebPage, Port)
            Using wc As New WebClient
                If Not String.IsNullOrEmpty(FileName) Then
                    wc.DownloadFile(url, FileName.Replace("\"c, Path.DirectorySeparatorChar))
                    ReturnValue = ""
                ElseIf ByteArray Then
                    ReturnValue = wc.DownloadData(url)
                Else
                    Dim s As String = wc.DownloadString(url)
                    If Strip_Tags Then s = StripTags(s)
                    ReturnValue = s
                End If
            End Using
        Catch ex As Exception
            ReturnValue = "ERROR: " & ex.Message
        End Try
        mFinished = True
    End Sub
End Class

''' <summary>
''' Zips or unzips on a thread of its own (ThreadObject); Finished turns True when it is done and
''' ZipError is "" on success or the reason it failed.
''' Zip: ToZip (a folder, whose files are zipped with their sub-folders, or one file), ZipFileName,
''' Level (0-9), Pass (password, "" for none), RemoveBase (entry names start below the folder zipped
''' instead of carrying its full path) and Flatten (entries by file name only).
''' Unzip: Filename, Destination (the zip's folder when ""), IgnoreZipDirs (every file straight into
''' Destination), OverWrite (replace existing files; otherwise they are kept) and Password.
''' </summary>
Public Class clsZipAction
    Public ToZip As String = ""
    Public ZipFileName As String = ""
    Public Level As Short = 6
    Public Pass As String = ""
    Public RemoveBase As Boolean = True
    Public Flatten As Boolean

    Public Filename As String = ""
    Public Destination As String = ""
    Public IgnoreZipDirs As Boolean
    Public OverWrite As Boolean
    Public Password As String = ""

    Public ZipError As String = ""
    Public Finished As Boolean
    Public ThreadObject As Thread

    Private Shared Function Native(ByVal p As String) As String
        If p Is Nothing Then Return ""
        Return p.Trim.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    Public Sub Start_ZipFile()
        Finished = False
        ZipError = ""
        ThreadObject = New Thread(AddressOf ZipProc) With {.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Zip", .IsBackground = True}
        ThreadObject.Start()
    End Sub

    Public Sub Start_UnZipFile()
        Finished = False
        ZipError = ""
        ThreadObject = New Thread(AddressOf UnZipProc) With {.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_UnZip", .IsBackground = True}
        ThreadObject.Start()
    End Sub

    Private Sub ZipProc()
        Try
            Dim src As String = Native(ToZip).TrimEnd(Path.DirectorySeparatorChar)
            Dim target As String = Native(ZipFileName)
            Dim files As New List(Of String)
            Dim baseDir As String
            If Directory.Exists(src) Then
                files.AddRange(Directory.GetFiles(src, "*", SearchOption.AllDirectories))
                baseDir = src
            ElseIf File.Exists(src) Then
                files.Add(src)
                baseDir = Path.GetDirectoryName(src)
            Else
                ZipError = "Error, nothing to zip: " & ToZip
                Exit Sub
            End If
            Using zs As New ZipOutputStream(File.Create(target))
                zs.SetLevel(Math.Max(0, Math.Min(9, CInt(Level))))
                If Not String.IsNullOrEmpty(Pass) Then zs.Password = Pass
                For Each f As String In files
                    If String.Equals(Path.GetFullPath(f), Path.GetFullPath(target), StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim name As String
                    If Flatten Then
                        name = Path.GetFileName(f)
                    ElseIf RemoveBase Then
                        name = f.Substring(baseDir.Length).TrimStart(Path.DirectorySeparatorChar)
                    Else
                        name = Path.GetFullPath(f).Substring(Path.GetPathRoot(Path.GetFullPath(f)).Length)
                    End If
                    Dim entry As New ZipEntry(ZipEntry.CleanName(name)) With {.DateTime = File.GetLastWriteTime(f)}
                    zs.PutNextEntry(entry)
                    Using fs As FileStream = File.OpenRead(f)
                        fs.CopyTo(zs)
                    End Using
                    zs.CloseEntry()
                Next
                zs.Finish()
            End Using
        Catch ex As Exception
            ZipError = "Error zipping " & ToZip & ": " & ex.Message
        Finally
            Finished = True
        End Try
    End Sub

    Private Sub UnZipProc()
        Try
            Dim zipPath As String = Native(Filename)
            Dim dest As String = Native(Destination)
            If dest = "" Then dest = Path.GetDirectoryName(Path.GetFullPath(zipPath))
            Directory.CreateDirectory(dest)
            Using zf As New ZipFile(zipPath)
                If Not String.IsNullOrEmpty(Password) Then zf.Password = Password
                For Each entry As ZipEntry In zf
                    If Not entry.IsFile Then Continue For
                    Dim name As String = entry.Name.Replace("/"c, Path.DirectorySeparatorChar)
                    If IgnoreZipDirs Then name = Path.GetFileName(name)
                    Dim outFile As String = Path.GetFullPath(Path.Combine(dest, name))
                    ' An entry may not leave the destination folder.
                    If Not outFile.StartsWith(Path.GetFullPath(dest), StringComparison.OrdinalIgnoreCase) Then Continue For
                    If File.Exists(outFile) AndAlso Not OverWrite Then Continue For
                    Directory.CreateDirectory(Path.GetDirectoryName(outFile))
                    Using zin As Stream = zf.GetInputStream(entry), fout As FileStream = File.Create(outFile)
                        zin.CopyTo(fout)
                    End Using
                    File.SetLastWriteTime(outFile, entry.DateTime)
                Next
            End Using
        Catch ex As Exception
            ZipError = "Error unzipping " & Filename & ": " & ex.Message
        Finally
            Finished = True
        End Try
    End Sub
End Class

''' <summary>
''' An FTP client for FTPFile: connects to host:port as username (Login), works in a folder
''' (ChangeDirectory) and lists, deletes, renames, uploads and downloads files there.
''' MessageString is the server's last answer (or the reason a request failed); flag_bool is True
''' while logged in.
''' </summary>
Public Class clsFTP
    Private ReadOnly mHost As String
    Private ReadOnly mPort As Integer
    Private ReadOnly mUser As String
    Private ReadOnly mPassword As String
    Private mDir As String = "/"
    Private mBinary As Boolean = True

    Public MessageString As String = ""
    Public flag_bool As Boolean

    Public Sub New(ByVal host As String, ByVal path As String, ByVal username As String, ByVal password As String, ByVal port As Integer)
        mHost = If(host, "").Trim
        If mHost.ToLower.StartsWith("ftp://") Then mHost = mHost.Substring(6)
        mHost = mHost.TrimEnd("/"c)
        mPort = If(port > 0, port, 21)
        mUser = If(username, "")
        mPassword = If(password, "")
    End Sub

    Private Function Url(ByVal name As String) As Uri
        Dim dir As String = mDir
        If Not dir.EndsWith("/") Then dir &= "/"
        Return New Uri("ftp://" & mHost & ":" & mPort.ToString & dir & If(name, ""))
    End Function

    Private Function Request(ByVal target As Uri, ByVal method As String) As FtpWebRequest
        Dim r As FtpWebRequest = DirectCast(WebRequest.Create(target), FtpWebRequest)
        r.Method = method
        r.Credentials = New NetworkCredential(If(mUser = "", "anonymous", mUser), mPassword)
        r.UseBinary = mBinary
        r.KeepAlive = False
        r.Timeout = 30000
        Return r
    End Function

    ''' <summary>
    ''' Runs a request without data; True when the server accepted it.
    ''' </summary>
    Private Function Command(ByVal target As Uri, ByVal method As String, Optional ByVal renameTo As String = Nothing) As Boolean
        Try
            Dim r As FtpWebRequest = Request(target, method)
            If renameTo IsNot Nothing Then r.RenameTo = renameTo
            Using resp As FtpWebResponse = DirectCast(r.GetResponse(), FtpWebResponse)
                MessageString = resp.StatusDescription
            End Using
            Return True
        Catch ex As WebException
            Dim resp As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
            MessageString = If(resp IsNot Nothing, resp.StatusDescription, ex.Message)
            Return False
        Catch ex As Exception
            MessageString = ex.Message
            Return False
        End Try
    End Function

    Public Function Login() As Boolean
        flag_bool = Command(Url(""), WebRequestMethods.Ftp.PrintWorkingDirectory)
        Return flag_bool
    End Function

    Public Function ChangeDirectory(ByVal dir As String) As Boolean
        If String.IsNullOrEmpty(dir) Then Return True
        Dim previous As String = mDir
        Dim d As String = dir.Replace("\"c, "/"c)
        mDir = If(d.StartsWith("/"), d, If(mDir.EndsWith("/"), mDir, mDir & "/") & d)
        If Command(Url(""), WebRequestMethods.Ftp.ListDirectory) Then Return True
        mDir = previous
        Return False
    End Function

    Public Sub SetBinaryMode(ByVal binary As Boolean)
        mBinary = binary
    End Sub

    ''' <summary>
    ''' The names in the folder that match mask (* and ? as wildcards).
    ''' </summary>
    Public Function GetFileList(ByVal mask As String) As String()
        Dim l As New List(Of String)
        Using resp As FtpWebResponse = DirectCast(Request(Url(""), WebRequestMethods.Ftp.ListDirectory).GetResponse(), FtpWebResponse)
            Using sr As New StreamReader(resp.GetResponseStream())
                Do
                    Dim line As String = sr.ReadLine()
                    If line Is Nothing Then Exit Do
                    line = line.Trim
                    If line <> "" AndAlso (String.IsNullOrEmpty(mask) OrElse line Like mask) Then l.Add(line)
                Loop
            End Using
            MessageString = resp.StatusDescription
        End Using
        Return l.ToArray
    End Function

    Public Function DeleteFile(ByVal name As String) As Boolean
        Return Command(Url(name), WebRequestMethods.Ftp.DeleteFile)
    End Function

    Public Function RenameFile(ByVal fromName As String, ByVal toName As String) As Boolean
        Return Command(Url(fromName), WebRequestMethods.Ftp.Rename, toName)
    End Function

    ''' <summary>
    ''' Uploads a local file, under its own name or remoteName.
    ''' </summary>
    Public Sub UploadFile(ByVal localFile As String, Optional ByVal remoteName As String = "")
        Dim local As String = localFile.Replace("\"c, Path.DirectorySeparatorChar)
        If String.IsNullOrEmpty(remoteName) Then remoteName = Path.GetFileName(local)
        Dim r As FtpWebRequest = Request(Url(remoteName), WebRequestMethods.Ftp.UploadFile)
        Using fs As FileStream = File.OpenRead(local), rs As Stream = r.GetRequestStream()
            fs.CopyTo(rs)
        End Using
        Using resp As FtpWebResponse = DirectCast(r.GetResponse(), FtpWebResponse)
            MessageString = resp.StatusDescription
        End Using
    End Sub

    ''' <summary>
    ''' Downloads a file of the folder to a local file.
    ''' </summary>
    Public Sub DownloadFile(ByVal remoteName As String, ByVal localFile As String)
        Dim local As String = localFile.Replace("\"c, Path.DirectorySeparatorChar)
        Using resp As FtpWebResponse = DirectCast(Request(Url(remoteName), WebRequestMethods.Ftp.DownloadFile).GetResponse(), FtpWebResponse)
            Using rs As Stream = resp.GetResponseStream(), fs As FileStream = File.Create(local)
                rs.CopyTo(fs)
            End Using
            MessageString = resp.StatusDescription
        End Using
    End Sub

    Public Sub CloseConnection()
        flag_bool = False
    End Sub
End Class
