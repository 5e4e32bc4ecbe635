' A watchdog that periodically downloads a stylesheet from the local web server and reboots the
' machine once too many checks in a row have failed. Init must run first: it sets the executable
' directory that the settings and log paths are built from, resolves the host address and reads
' the failure limit. On each tick, CheckFromTimer resolves the address again and calls
' IsWebServerOK, which raises or clears the shared AccessError count. When that count reaches the
' limit, the reboot command runs. Events are appended to hs_sentry.log beside the executable.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Net.Sockets

Public Class Sentry
    Shared gEXEPath As String
    Shared ServerPort As Integer
    ''' <summary>
    ''' Number of consecutive failed checks. It is shared across instances and only a non-empty
    ''' reply resets it to zero.
    ''' </summary>
    Shared AccessError As Integer
    Shared SentryErrorCount As Integer
    Dim HostIP As String
    Dim wd As FileStream = Nothing

    Property CheckInterval() As Integer
        Get
            ' Val returns 0 for non-numeric text. An empty key falls back to 20.
            CheckInterval = Val(Trim(GetINISetting("Settings", "SentryCheckInterval", "20")))
        End Get
        Set(value As Integer)
            'Do nothing for now
        End Set
    End Property

    Public Function GetHostIP() As String
        Dim ipAddress As String = ""
        ' The port is read again on every call, so a changed setting takes effect at the next
        ' check.
        ServerPort = Val(Trim(GetINISetting("Settings", "gWebSvrPort", "80")))
        Dim host As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
        ' The address is chosen in this order: SentryIP if set, then gServerAddressBind if it
        ' contains a dot, then an IPv4 address taken from the host's own address list.
        ipAddress = GetINISetting("Settings", "SentryIP", "")
        If ipAddress = "" Then
            Dim sBindIp = GetINISetting("Settings", "gServerAddressBind", "")
            If sBindIp.Contains(".") Then
                ipAddress = sBindIp
            Else
                ipAddress = GetIPv4_6(host, AddressFamily.InterNetwork).ToString
            End If

        End If
        Return ipAddress
    End Function

    Public Sub Init()
        gEXEPath = Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
        HostIP = GetHostIP()
        SaveToFile(vbCrLf & Now & ":BravoBex HS Sentry Service Started, using IP: " & HostIP)
        SentryErrorCount = Val(Trim(GetINISetting("Settings", "SentryErrorCount", "6")))
    End Sub

    Function GetIPv4_6(ipHostInfo As IPHostEntry, AddrFamily As AddressFamily) As IPAddress
        Dim ipAddress As IPAddress = ipHostInfo.AddressList(0)
        For i As Integer = 0 To UBound(ipHostInfo.AddressList)
            If ipHostInfo.AddressList(i) IsNot Nothing Then
                If ipHostInfo.AddressList(i).AddressFamily = AddrFamily Then
                    If AddrFamily = AddressFamily.InterNetwork Then
                        If IPV4AppearsValid(ipHostInfo.AddressList(i).ToString()) Then
                            ipAddress = ipHostInfo.AddressList(i)
                        End If
                    Else
                        ipAddress = ipHostInfo.AddressList(i)
                        Exit For
                    End If
                End If
            End If
        Next
        Return ipAddress
    End Function

    Private Function IPV4AppearsValid(IPA As String) As Boolean
        If String.IsNullOrEmpty(IPA) Then Return False
        If Not IPA.Contains(".") Then Return False
        If IPA = "0.0.0.0" Then Return False
        If IPA = "127.0.0.0" Then Return False
        If IPA = "127.0.0.1" Then Return False
        Dim Ips As String() = Split(IPA, ".")
        If Ips.Length < 4 Then Return False
        If Ips(0).Trim = "0" Then Return False
        If Ips(0).Trim = "255" Then Return False
        If Ips(0).Trim = "10" Then Return True
        If Ips(0).Trim = "172" Then
            Dim sBlock As Integer = Val(Ips(1).Trim)
            If sBlock >= 16 And sBlock <= 31 Then
                Return True
            End If
        End If
        If Ips(0).Trim = "192" Then
            If Ips(1).Trim = "168" Then
                Return True
            End If
        End If
        Dim Block As Integer = Val(Ips(0).Trim)
        If Block >= 224 And Block < 254 Then Return False
        Return True
    End Function

    Sub CheckFromTimer()
        HostIP = GetHostIP()
        If IsWebServerOK() = False Then
            ' With the default limit of 6, the reboot is attempted on the check that records the
            ' sixth consecutive failure. The count is not reset here, so every later failing check
            ' tries again.
            If AccessError >= SentryErrorCount Then           'Reboot after this number of failed checks
                SaveToFile(vbCrLf & Now & ":Cannot access BravoBex, shutting down system and re-starting...")
                Try
                    Dim LC As New LinuxCommand
                    LC.Execute("reboot", "", False)
                Catch ex As Exception
                    Console.WriteLine("SENTRY Error accessing watchdog: " & ex.Message)
                End Try
            End If
        End If
    End Sub

    Private Function IsWebServerOK() As Boolean
        Dim client As New WebClient
        Dim reply As Byte()
        Dim url As String

        ' Any exception from the download counts as a failure, including a refused connection or
        ' an HTTP error status.
        url = "http://" & HostIP & ":" & ServerPort & "/css/hs.css"

        Try
            reply = client.DownloadData(url)
        Catch ex As Exception
            SaveToFile(vbCrLf & DateTime.Now & ":Error accessing web server: " & ex.Message)
            AccessError += 1
            Return False
        End Try

        ' A body that decodes to empty text returns False but leaves AccessError unchanged.
        If New UTF8Encoding().GetString(reply) <> "" Then
            AccessError = 0
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns "error" when the append fails and an empty string otherwise. The log path depends on
    ''' gEXEPath having been set by Init.
    ''' </summary>
    Function SaveToFile(ByVal data As String) As String

        Dim FN As String = gEXEPath & "/hs_sentry.log"

        Try
            File.AppendAllText(FN, data)
        Catch ex As Exception
            Console.WriteLine("SENTRY error writing file: " & ex.Message)
            Return "error"
        End Try
        Return ""

    End Function

    Private Function GetINISetting(section As String, key As String, default_val As String, Optional FileName As String = "") As String
        GetINISetting = GetSettingWithFile("", section, key, default_val, FileName)
    End Function

    Private Function GetSettingWithFile(loc_Renamed As String, section As String, key As String, default_Renamed As String, FileName As String) As String

        Dim Value As String
        Dim ini As New CiniFile

        If FileName <> "" Then
            ini.INIFile = gEXEPath & "/Config/" & FileName
        Else
            ini.INIFile = gEXEPath & "/Config/settings.ini"
        End If

        Value = ini.GetFile(section, key)
        ' An empty value is treated the same as a missing key and replaced by the default.
        If Value = "" Then Value = default_Renamed
        GetSettingWithFile = Value
    End Function

    Private Sub SaveINISetting(section As String, key As String, ByRef Value As Object, Optional FileName As String = "")
        SaveSettingWithFile("", section, key, Value, FileName)
    End Sub

    Private Sub SaveSettingWithFile(loc_Renamed As String, section As String, key As String, Value As Object, FileName As String)

        Dim sRes As String
        Dim ini As New CiniFile

        ' Any failure while converting or writing is ignored, so the caller gets no signal.
        On Error Resume Next

        sRes = CStr(Value)
        If FileName <> "" Then
            ini.INIFile = gEXEPath & "/Config/" & FileName
        Else
            ini.INIFile = gEXEPath & "/Config/settings.ini"
        End If
        ini.WriteFile(section, key, sRes)

    End Sub

End Class
