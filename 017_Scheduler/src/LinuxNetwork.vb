' Reads and writes the Linux host's time zone and its NetworkManager wired and Wi-Fi connection
' settings, holding them in shared global settings that a web settings page shows.
' LoadSettingsFromSystem fills those globals from /etc/timezone and the two connection files.
' Along the way it splits each stored "address/prefix,gateway" entry into a separate address,
' dotted mask and gateway. The three Post...Change functions serve the page: with post False the
' Wi-Fi and Ethernet ones say whether a field should be shown, and with post True they act on the
' new value and may queue a restart notice on the page. The two mask converters map between dotted
' masks and slash prefixes.
Imports System.IO

Public Class LinuxNetwork

    ''' <summary>
    ''' Set by GetWIFISettingsFromFile according to whether the ifconfig output mentions wlan0.
    ''' PostWIFISettingsChange uses it to decide whether the non-IP Wi-Fi fields are shown.
    ''' </summary>
    Public Shared WIFI_Installed As Boolean = False
    ''' <summary>
    ''' These start False and are set True together only by a static-address post in
    ''' PostEthernetSettingsChange. Nothing in this class sets them back, so the current address,
    ''' gateway and mask are passed to SaveEthernetSetting at most once per process.
    ''' </summary>
    Private Shared found_gateway, found_netmask, found_ipaddress As Boolean

    ''' <summary>
    ''' The order is time zone, then Ethernet, then Wi-Fi. An exception that escapes one reader
    ''' skips the readers after it and is reported once through WriteMon. Exceptions already caught
    ''' inside a reader do not stop the sequence.
    ''' </summary>
    Public Shared Sub LoadSettingsFromSystem()
        Try
            GetTimeZoneSetting()
            Call GetEthernetSettingsFromFile()
            GetWIFISettingsFromFile()
        Catch ex As Exception
            Call WriteMon(CStr(4), "Loading Linux network settings from system: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    Private Shared Sub GetTimeZoneSetting()
        Try
            ' If the file can't be read, the empty catch leaves gLocationTimeZone at its previous
            ' value. Both line-break characters are removed, so "Europe/London" followed by a
            ' newline becomes "Europe/London".
            gLocationTimeZone = File.ReadAllText("/etc/timezone")
            gLocationTimeZone = gLocationTimeZone.Replace(vbCr, "")
            gLocationTimeZone = gLocationTimeZone.Replace(vbLf, "")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only a post for gLocationTimeZone does anything. Every path returns True, and any failure is
    ''' reported through WriteMon rather than passed to the caller.
    ''' </summary>
    Public Shared Function PostTimeZoneChange(ByVal varName As String, ByVal value As String, post As Boolean, ByRef page As Web_UI_BootstrapDefault) As Boolean
        If post Then
            If varName = "gLocationTimeZone" Then
                Try
                    Dim zoneInfoDir As String = Path.GetFullPath("/usr/share/zoneinfo")
                    Dim zoneFile As String = zoneInfoDir
                    If value <> "" Then
                        ' GetFullPath resolves ".." segments, so "America/Chicago" becomes
                        ' /usr/share/zoneinfo/America/Chicago and passes. A value that climbs out
                        ' of the zoneinfo directory fails the prefix check. The appended separator
                        ' stops the directory itself, or a sibling such as zoneinfo2, from
                        ' matching. The throw happens before anything is written.
                        zoneFile = Path.GetFullPath(Path.Combine(zoneInfoDir, value))
                        If Not zoneFile.StartsWith(zoneInfoDir & Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
                            Throw New ArgumentException("Unknown time zone: " & value)
                        End If
                    End If
                    ' /etc/timezone is written before /etc/localtime is replaced, so a failed copy
                    ' still leaves the new name in /etc/timezone. An empty value writes an empty
                    ' file and skips the copy.
                    File.WriteAllText("/etc/timezone", value)
                    If value <> "" Then
                        Console.WriteLine("Copy: /usr/share/zoneinfo/" & value)
                        File.Copy(zoneFile, "/etc/localtime", True)
                    End If
                    If Not (page Is Nothing) Then
                        page.pageCommands.Add("popmessage", "The system will need to be restarted before any Time Zone changes will take affect.")
                    End If
                Catch ex As Exception
                    Call WriteMon("Error", "Setting system timezone: " & ex.Message, "", 0, "HomeSeer", 0, True)
                End Try
            End If
            ' The same True is returned whether the change succeeded or not.
            Return True
        Else

        End If
        Return True
    End Function

    ''' <summary>
    ''' With post True, the value is stored through setVar and the Wi-Fi connection file is
    ''' rewritten, then False is returned. With post False, the result tells the page whether the
    ''' field named by varName is shown.
    ''' </summary>
    Public Shared Function PostWIFISettingsChange(ByVal varName As String, ByVal value As String, post As Boolean, ByRef page As Web_UI_BootstrapDefault) As Boolean
        If post Then
            Call setVar("Settings", varName, value, False, "")
            If gWIFIDHCP Then
            End If

            Call SaveWIFISettings()
            ' The setting and value arguments are not read inside SaveWIFIIPSetting; it rebuilds
            ' the connection entries from the current Wi-Fi globals.
            Call SaveWIFIIPSetting(varName, value)
            Call SaveEthernetSetting(varName, value, page)


            page.pageCommands.Add("popmessage", "The system will need to be restarted before any WIFI settings will take affect.")
            Return False
        Else
            ' The three static-IP fields depend only on gWIFIDHCP and are not gated by
            ' WIFI_Installed. Every other Wi-Fi field is shown only when wlan0 was detected at
            ' load time.
            Select Case varName

                Case "gWIFIIPAddress", "gWIFIIPSubnetMask", "gWIFIIPGateway" ' only show if we are not using DHCP
                    If gWIFIDHCP = True Then
                        Return False
                    Else
                        Return True
                    End If

                Case Else

                    If WIFI_Installed Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        End If
        Return True
    End Function

    Private Shared Sub SaveWIFISettings()

    End Sub

    ''' <summary>
    ''' This follows the same pattern as PostWIFISettingsChange: with post True it stores the value
    ''' through setVar and returns False, and with post False it reports field visibility.
    ''' </summary>
    Public Shared Function PostEthernetSettingsChange(ByVal varName As String, ByVal value As String, post As Boolean, ByRef page As Web_UI_BootstrapDefault) As Boolean
        If post Then
            Call setVar("Settings", varName, value, False, "")

            ' On the first static-address post, the current address, gateway and mask are passed
            ' along as well as the changed field. The flags then block that extra pass on later
            ' posts. With DHCP on, the flags stay False.
            If gEthDHCP = False Then
                If found_ipaddress = False Then
                    Call SaveEthernetSetting("gIPAddress", gIPAddress, page)
                End If
                If found_gateway = False Then
                    Call SaveEthernetSetting("gIPGateway", gIPGateway, page)
                End If
                If found_netmask = False Then
                    Call SaveEthernetSetting("gIPSubnetMask", gIPSubnetMask, page)
                End If

                found_ipaddress = True
                found_gateway = True
                found_netmask = True
            End If

            ' This runs on every post, after the one-time extra pass, so the changed field is
            ' always passed along last.
            Call SaveEthernetSetting(varName, value, page)
            page.pageCommands.Add("popmessage", "The system will need to be restarted before any Ethernet settings will take affect.")
            Return False
        Else
            Select Case varName

                ' With DHCP on, these four address fields are hidden. Every other Ethernet field
                ' is always shown.
                Case "gIPAddress", "gIPSubnetMask", "gIPGateway", "gIPDNS" ' only show if we are not using DHCP
                    If gEthDHCP = True Then
                        Return False
                    Else
                        Return True
                    End If

                Case Else

                    Return True
            End Select
        End If
        Return True
    End Function


    ''' <summary>
    ''' This writes into the same connection file that GetWIFISettingsFromFile reads, using the same
    ''' section and key names.
    ''' </summary>
    Private Shared Sub SaveWIFIIPSetting(ByVal setting As String, ByVal value As String)
        Dim fileName As String = "/etc/NetworkManager/system-connections/Wi-Fi connection 1" 'Check for WIFI
        Dim settings As New CiniFile
        settings.INIFile = fileName
        ' SSID, key-mgmt and psk are written only when both the SSID and the passphrase are
        ' non-empty. Otherwise the credentials already in the file are left as they are.
        If gWIFISSID <> "" And gWIFIPhrase <> "" Then
            settings.WriteFile("802-11-wireless", "ssid", gWIFISSID)
            settings.WriteFile("802-11-wireless-security", "key-mgmt", gWIFISecurity)
            settings.WriteFile("802-11-wireless-security", "psk", gWIFIPhrase)
        End If

        ' Only the method key changes for DHCP. Any address1 and dns entries already in the file
        ' are left in place.
        If gWIFIDHCP Then
            'ipv4
            settings.WriteFile("ipv4", "method", "auto")
        Else
            settings.WriteFile("ipv4", "method", "manual")

            'ipv4

            Dim newfullip As String = gWIFIIPAddress
            Select Case gWIFIIPSubnetMask
                Case "255.255.255.255"
                    newfullip &= "/32"
                Case "255.255.255.0"
                    newfullip &= "/24"
                Case "255.255.0.0"
                    newfullip &= "/16"
                Case "255.0.0.0"
                    newfullip &= "/8"
                Case Else
                    newfullip &= ConvertMask(gWIFIIPSubnetMask)
            End Select

            newfullip &= "," & gWIFIIPGateway
            settings.WriteFile("ipv4", "address1", newfullip)
            settings.WriteFile("ipv4", "dns", gWIFIIPDNS)


        End If
    End Sub

    ''' <summary>
    ''' This needs an exact dotted string with no trimming. Masks that are not contiguous or not
    ''' listed return "". It is the inverse of ConvertMaskFromSlash.
    ''' </summary>
    Private Shared Function ConvertMask(ByVal subnetmask As String) As String
        Dim conv As String = ""
        Try
            Select Case subnetmask
                Case "255.255.255.255"
                    conv = "/32"
                Case "255.255.255.254"
                    conv = "/31"
                Case "255.255.255.252"
                    conv = "/30"
                Case "255.255.255.248" '248
                    conv = "/29"
                Case "255.255.255.240" '240
                    conv = "/28"
                Case "255.255.255.224" '224
                    conv = "/27"
                Case "255.255.255.192" '192
                    conv = "/26"
                Case "255.255.255.128" '128
                    conv = "/25"
                Case "255.255.255.0"
                    conv = "/24"
                Case "255.255.254.0"
                    conv = "/23"
                Case "255.255.252.0"
                    conv = "/22"
                Case "255.255.248.0"
                    conv = "/21"
                Case "255.255.240.0"
                    conv = "/20"
                Case "255.255.224.0"
                    conv = "/19"
                Case "255.255.192.0"
                    conv = "/18"
                Case "255.255.128.0"
                    conv = "/17"
                Case "255.255.0.0"
                    conv = "/16"
                Case "255.254.0.0"
                    conv = "/15"
                Case "255.252.0.0"
                    conv = "/14"
                Case "255.248.0.0"
                    conv = "/13"
                Case "255.240.0.0"
                    conv = "/12"
                Case "255.224.0.0"
                    conv = "/11"
                Case "255.192.0.0"
                    conv = "/10"
                Case "255.128.0.0"
                    conv = "/9"
                Case "255.0.0.0"
                    conv = "/8"
                Case "254.0.0.0"
                    conv = "/7"
                Case "252.0.0.0"
                    conv = "/6"
                Case "248.0.0.0"
                    conv = "/5"
                Case "240.0.0.0"
                    conv = "/4"
                Case "224.0.0.0"
                    conv = "/3"
                Case "192.0.0.0"
                    conv = "/2"
                Case "128.0.0.0"
                    conv = "/1"
                Case "0.0.0.0"
                    conv = "/0"
            End Select
        Catch ex As Exception

        End Try

        ' Callers append this result directly to an address, so the "" case adds no prefix at all.
        Return conv


    End Function

    Private Shared Function ConvertMaskFromSlash(ByVal slashmask As String) As String
        Dim conv As String = ""
        ' Only surrounding whitespace is forgiven here. The dotted-mask direction does no
        ' trimming.
        slashmask = slashmask.Trim

        Try
            Select Case slashmask

                Case "/32"
                    conv = "255.255.255.255"
                Case "/31"
                    conv = "255.255.255.254"
                Case "/30"
                    conv = "255.255.255.252"
                Case "/29"
                    conv = "255.255.255.248"
                Case "/28"
                    conv = "255.255.255.240"
                Case "/27"
                    conv = "255.255.255.224"
                Case "/26"
                    conv = "255.255.255.192"
                Case "/25"
                    conv = "255.255.255.128"
                Case "/24"
                    conv = "255.255.255.0"
                Case "/23"
                    conv = "255.255.254.0"
                Case "/22"
                    conv = "255.255.252.0"
                Case "/21"
                    conv = "255.255.248.0"
                Case "/20"
                    conv = "255.255.240.0"
                Case "/19"
                    conv = "255.255.224.0"
                Case "/18"
                    conv = "255.255.192.0"
                Case "/17"
                    conv = "255.255.128.0"
                Case "/16"
                    conv = "255.255.0.0"
                Case "/15"
                    conv = "255.254.0.0"
                Case "/14"
                    conv = "255.252.0.0"
                Case "/13"
                    conv = "255.248.0.0"
                Case "/12"
                    conv = "255.240.0.0"
                Case "/11"
                    conv = "255.224.0.0"
                Case "/10"
                    conv = "255.192.0.0"
                Case "/9"
                    conv = "255.128.0.0"
                Case "/8"
                    conv = "255.0.0.0"
                Case "/7"
                    conv = "254.0.0.0"
                Case "/6"
                    conv = "252.0.0.0"
                Case "/5"
                    conv = "248.0.0.0"
                Case "/4"
                    conv = "240.0.0.0"
                Case "/3"
                    conv = "224.0.0.0"
                Case "/2"
                    conv = "192.0.0.0"
                Case "/1"
                    conv = "128.0.0.0"
                Case "/0"
                    conv = "0.0.0.0"
            End Select
        Catch ex As Exception

        End Try

        Return conv

    End Function

    Private Shared Sub SaveEthernetSetting(ByVal setting As String, ByVal value As String, ByRef page As Web_UI_BootstrapDefault)

    End Sub

    Private Shared Sub GetWIFISettingsFromFile()
        Dim lcommand As New LinuxCommand
        ' If wlan0 is absent, the method returns before opening the connection file, so the Wi-Fi
        ' globals keep their previous values.
        lcommand.Execute("ifconfig", "", True)
        If lcommand.StandardOutput.Contains("wlan0") Then
            WIFI_Installed = True
        Else
            WIFI_Installed = False
            Exit Sub
        End If

        Dim fileName As String = "/etc/NetworkManager/system-connections/Wi-Fi connection 1" 'Check for WIFI
        Dim settings As New CiniFile
        settings.INIFile = fileName
        gWIFISSID = settings.GetFile("802-11-wireless", "ssid")
        gWIFIPhrase = settings.GetFile("802-11-wireless-security", "psk")
        ' When the wireless section has no security entry, the network is treated as open
        ' ("none"). Otherwise the key-mgmt value from the security section is used.
        If settings.GetFile("802-11-wireless", "security") = "" Then
            gWIFISecurity = "none"
        Else
            gWIFISecurity = settings.GetFile("802-11-wireless-security", "key-mgmt")
        End If

        ' Any method other than "manual", including a missing one, counts as DHCP. The Ethernet
        ' reader works the other way: only "auto" counts as DHCP.
        If settings.GetFile("ipv4", "method") = "manual" Then
            gWIFIDHCP = False
        Else
            gWIFIDHCP = True
        End If

        Dim tempfull As String = settings.GetFile("ipv4", "address1")
        Try
            If tempfull <> "" Then
                gWIFIIPAddress = tempfull.Split(",")(0)

                ' The text after the "/" is the prefix length, and it is replaced just below by
                ' its dotted form.
                gWIFIIPSubnetMask = gWIFIIPAddress.Substring(gWIFIIPAddress.IndexOf("/") + 1)

                ' Prefixes 8, 16, 24 and 32 are turned into dotted masks here. Any other prefix,
                ' such as "23", is turned into a dotted mask by ConvertMaskFromSlash.
                Select Case gWIFIIPSubnetMask
                    Case "8"
                        gWIFIIPSubnetMask = "255.0.0.0"
                    Case "16"
                        gWIFIIPSubnetMask = "255.255.0.0"
                    Case "24"
                        gWIFIIPSubnetMask = "255.255.255.0"
                    Case "32"
                        gWIFIIPSubnetMask = "255.255.255.255"
                    Case Else
                        gWIFIIPSubnetMask = ConvertMaskFromSlash("/" & gWIFIIPSubnetMask)
                End Select

                ' With no "/" this Substring throws, and the catch keeps whatever fields were
                ' already assigned above. With no "," the gateway is left empty.
                gWIFIIPAddress = gWIFIIPAddress.Substring(0, gWIFIIPAddress.IndexOf("/"))
                gWIFIIPGateway = If(tempfull.Contains(","), tempfull.Split(",")(1), "")

                gWIFIIPDNS = settings.GetFile("ipv4", "dns").Replace(";", "")
            Else
                ' When there is no address1 entry, fixed fallback values are used so that the
                ' static fields on the page are never blank.
                gWIFIIPAddress = "192.168.1.2"
                gWIFIIPSubnetMask = "255.255.255.0"
                gWIFIIPGateway = "192.168.1.1"
                gWIFIIPDNS = "8.8.8.8"
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The DHCP flag is read outside the Try. An exception from opening or reading the file here is
    ''' caught by LoadSettingsFromSystem, which then skips the Wi-Fi reader.
    ''' </summary>
    Private Shared Sub GetEthernetSettingsFromFile()

        Dim fileName As String = "/etc/NetworkManager/system-connections/Wired connection 1"
        Dim settings As New CiniFile
        settings.INIFile = fileName

        If settings.GetFile("ipv4", "method") = "auto" Then
            gEthDHCP = True
        Else
            gEthDHCP = False
        End If

        Dim tempfull As String = settings.GetFile("ipv4", "address1")
        Try
            If tempfull <> "" Then
                gIPAddress = tempfull.Split(",")(0)

                gIPSubnetMask = gIPAddress.Substring(gIPAddress.IndexOf("/") + 1)

                Select Case gIPSubnetMask
                    Case "8"
                        gIPSubnetMask = "255.0.0.0"
                    Case "16"
                        gIPSubnetMask = "255.255.0.0"
                    Case "24"
                        gIPSubnetMask = "255.255.255.0"
                    Case "32"
                        gIPSubnetMask = "255.255.255.255"
                    Case Else
                        gIPSubnetMask = ConvertMaskFromSlash("/" & gIPSubnetMask)
                End Select

                ' An entry with no "/" throws here, just as in the Wi-Fi reader. The empty catch
                ' then keeps the partly assigned address and mask.
                gIPAddress = gIPAddress.Substring(0, gIPAddress.IndexOf("/"))
                gIPGateway = If(tempfull.Contains(","), tempfull.Split(",")(1), "")

                gIPDNS = settings.GetFile("ipv4", "dns").Replace(";", "")
            Else
                gIPAddress = "192.168.1.2"
                gIPSubnetMask = "255.255.255.0"
                gIPGateway = "192.168.1.1"
                gIPDNS = "8.8.8.8"
            End If
        Catch ex As Exception

        End Try


    End Sub

End Class
