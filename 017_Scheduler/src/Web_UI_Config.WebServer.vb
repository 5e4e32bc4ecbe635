' Builds the HTML for the web server settings section of the configuration page and returns it as
' one string. GetConfPage_Webserver may first reload the working settings through
' GetConfTempValues. It then lists the host's IPv4 addresses for a bind-address dropdown. After
' that it appends table rows that pair labels with form controls named with a "ws" prefix, each
' filled from the module-level T-prefixed settings. Some rows appear only when a setting turns
' them on. The page ends with the dynamic DNS section and its last-update status.
Imports System.Web
Imports Scheduler.Classes

Partial Module Web_UI_Config

    ''' <summary>
    ''' The pagetype argument is only passed through to GetConfTempValues. The result is a table
    ''' fragment that closes with "&lt;/table&gt;", not a full page.
    ''' </summary>
    Friend Function GetConfPage_Webserver(ByRef pagetype As Short) As String

        ' Every row is appended to this accumulator in order, and its Value is read once at the
        ' end as the return value.
        Dim stb As New Classes.clsString
        Dim tmp As String
        Dim ipentry As System.Net.IPHostEntry
        ' Grows by one entry for each IPv4 address of the host, then gets two fixed entries
        ' (loopback and "(No Binding)") added after the loop.
        Dim sa As Global_Enums.pair()
        ' Shared Yes/No list for every boolean dropdown: index 0 is YES and index 1 is NO. A
        ' setting that is True therefore selects index 0. The array is reused later, via ReDim,
        ' for the domain-extension list.
        Dim dd(1) As Global_Enums.pair
        Dim ip As Integer
        ' Index in sa of the entry to preselect. It stays -1 until a match is found.
        Dim bindindex As Integer

        Dim domainext As Integer

        Dim row As Integer = 0

        dd(0).Name = "Yes"
        dd(0).Value = "YES"

        dd(1).Name = "No"
        dd(1).Value = "NO"

        ' Any statement that raises an error is skipped and execution carries on with the next
        ' one. A failing lookup or helper call therefore yields a partial page instead of an
        ' exception.
        On Error Resume Next

        ' When bChanged is set and bConfigSaved is not, the reload is skipped, so the values
        ' already held in the T-prefixed variables are shown unchanged. In every other case they
        ' are refreshed first.
        If bChanged = True And bConfigSaved = False Then
        Else
            GetConfTempValues(pagetype)
        End If

        ' Resolves the machine's own host name to get every address assigned to it.
        ipentry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)

        bindindex = -1
        ' Holds the last filled index of sa. Starting at -1 puts the first accepted address at
        ' index 0.
        Dim cc As Integer = -1

        For ip = 0 To ipentry.AddressList.Length - 1

            tmp = Trim(ipentry.AddressList(ip).ToString)
            ' Only InterNetwork (IPv4) addresses are kept. IPv6 and other families never appear in
            ' the dropdown.
            If tmp Is Nothing Or (ipentry.AddressList(ip).AddressFamily <> Net.Sockets.AddressFamily.InterNetwork) Then Continue For

            cc = cc + 1
            ' ReDim Preserve keeps the entries already collected while adding one slot.
            ReDim Preserve sa(cc)
            sa(cc).Name = ipentry.AddressList(ip).ToString
            sa(cc).Value = sa(cc).Name
            ' Records which address matches the configured bind address so the dropdown opens on
            ' it.
            If sa(cc).Value = TwsServerIPBind Then bindindex = cc
        Next

        'Add the localhost
        ReDim Preserve sa(cc + 2)
        ' The two fixed entries go right after the last address. With two IPv4 addresses (cc = 1),
        ' sa holds four items: the addresses at 0 and 1, loopback at 2 and "(No Binding)" at 3.
        ' With none found (cc = -1), loopback lands at 0 and "(No Binding)" at 1.
        sa(cc + 1).Name = "127.0.0.1"
        sa(cc + 1).Value = "127.0.0.1"

        sa(cc + 2).Name = "(No Binding)"
        sa(cc + 2).Value = "(No Binding)"
        ' The loop only matches host addresses, so a loopback bind setting is matched here
        ' instead.
        If TwsServerIPBind = "127.0.0.1" Then bindindex = cc + 1

        ' If the configured address matched nothing, for example an address no longer on this
        ' host, the dropdown falls back to "(No Binding)".
        If bindindex = -1 Then bindindex = cc + 2

        stb.Add(HTML_StartTable(0, 1, 100))

        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell("tableheader", CONF_POWERFAIL, 3, True, 0))
        stb.Add("Web Server Settings")
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        'Server Page Views
        stb.Add("<tr>")
        row = row + 1
        ' Every cell in a row is given the same row number, so row is incremented once per "<tr>"
        ' and the cells of one row share one TROddEven value.
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Server Page Views:")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 6, 2, False, 22))
        ' Shown as plain text only; this value has no form field, so it is never posted back.
        stb.Add(gPageViews.ToString)
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        'Enable Server
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Enable Server for Remote Access: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        ' IIf returns Object, so CInt converts the chosen index. True gives 0 (YES) and False
        ' gives 1 (NO). The count 2 matches the two entries of dd.
        stb.Add(FormDropDown("", "wsEnableServer", dd, 2, CInt(IIf(TwsEnableServer = True, 0, 1)), False, False))
        stb.Add("</td>")

        'enable secure server
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Enable SSL Secure Server: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormDropDown("", "wsEnableSSLServer", dd, 2, CInt(IIf(TwsEnableSSLServer = True, 0, 1)), False, False))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        'server port
        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Server Port:")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        ' The port is rendered as text. Whatever the user types comes back as a string and is not
        ' checked here.
        stb.Add(FormTextBox("", "wsServerPort", CStr(TwsServerPort), 4))
        stb.Add("</td>")

        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("SSL Server Port:")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormTextBox("", "wsServerSSLPort", CStr(TwsSSLServerPort), 4))
        stb.Add("</td>")

        stb.Add("</tr>" & vbCrLf)
        'server bind IP
        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Bind Server to IP Address:<br>(Strongly recommend 'No Binding')")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, True, 0))
        ' UBound(sa) + 1 is the number of entries, including the two fixed ones. bindindex is
        ' always a valid index here because of the fallback above.
        stb.Add(FormDropDown("", "wsServerIPBind", sa, UBound(sa) + 1, bindindex, False, False))
        ' Non-breaking spaces pad the cell so the dropdown column keeps its width.
        stb.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        stb.Add("</td>")

        'SSL Server Cert
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("SSL Server Certificate File:")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormTextBox("", "wsSSLCert", TwsSSLCert, 24))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        'auto refresh
        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Auto Refresh (Seconds 0=No Refresh):")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormTextBox("", "wsAutoRefresh", CStr(TwsAutoRefresh), 3))
        stb.Add("</td>")

        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("SSL Server Certificate Password:")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        ' The password box is filled with the stored certificate password, so it is written into
        ' the page HTML.
        stb.Add(FormPasswordTextBox("", "wsSSLCertPW", TwsSSLCertPW, 24))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        ' This row is built only when auto refresh is above zero. With refresh at 0, the form
        ' contains no wsStatRefresh field at all.
        If TwsAutoRefresh > 0 Then
            stb.Add("<tr>")
            row = row + 1
            stb.Add(HTML_StartCell(TROddEven(row), 8, 2, False, 0))
            stb.Add("Device Status Page uses Page Refresh:")
            stb.Add("</td>")
            stb.Add(HTML_StartCell(TROddEven(row), 2, 2, False, 0))
            stb.Add(FormDropDown("", "wsStatRefresh", dd, 2, CInt(IIf(TwsStatRefresh = True, 0, 1)), False, False))
            stb.Add("</td>")
            stb.Add("</tr>" & vbCrLf)
        End If

        stb.Add("<tr>")
        row = row + 1
        'log server errors
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Log Server Errors: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormDropDown("", "wsLogErrors", dd, 2, CInt(IIf(TwsLogErrors = True, 0, 1)), False, False))
        stb.Add("</td>")

        'log remote logins
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Log Remote Logins: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormDropDown("", "wsLogLogins", dd, 2, CInt(IIf(TwsLogLogins = True, 0, 1)), False, False))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        'log local logins
        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Log Local Logins: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        ' TwsLocalNoLog is numeric, not Boolean. A value of 0 selects YES under "Log Local
        ' Logins", and any other value selects NO.
        stb.Add(FormDropDown("", "wsLocalNoLog", dd, 2, CInt(IIf(TwsLocalNoLog = 0, 0, 1)), False, False))
        stb.Add("</td>")

        'require login for local network
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Require Password for Local Area Logins: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        ' The same numeric mapping applies: TwsLocalNoPass = 0 selects YES for requiring a
        ' password on local logins, and anything else selects NO.
        stb.Add(FormDropDown("", "wsLocalNoPass", dd, 2, CInt(IIf(TwsLocalNoPass = 0, 0, 1)), False, False))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        'force login after inactivity
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Inactivity Logout: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormDropDown("", "wsForceLogin", dd, 2, CInt(IIf(TwsInactivityLogin = True, 0, 1)), False, False))
        stb.Add("</td>")

        'guest viewable events
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Allows Guests to view Events: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormDropDown("", "wsGuestEvents", dd, 2, CInt(IIf(TwsGuestEvents = True, 0, 1)), False, False))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        'enable voice web page
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Enable Voice Web Page: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormDropDown("", "wsVWEnabled", dd, 2, CInt(IIf(TwsVWEnabled = True, 0, 1)), False, False))
        stb.Add("</td>")


        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Show All Devices on Voice Web Page: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormDropDown("", "wsVWDevices", dd, 2, CInt(IIf(TwsVWDevices = True, 0, 1)), False, False))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        'define local area subnets
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Additional Local Area Network Subnets<br>(Separate&nbsp;multiple&nbsp;entries&nbsp;with&nbsp;a&nbsp;comma):")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 6, 2, False, 0))
        ' Free text, with subnets separated by commas as the label asks. The entries are neither
        ' split nor checked when the page is built.
        stb.Add(FormTextBox("", "wsLocalNets", TwsLocalNets, 50))
        stb.Add("</td>")

        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        'enable hack blocking
        stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
        stb.Add("Enable IP Hack Blocking: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
        stb.Add(FormDropDown("", "wsIPBlockEnabled", dd, 2, CInt(IIf(TwsIPBlockEnabled = True, 0, 1)), False, False))
        stb.Add("</td>")

        ' When blocking is on, the block-time field fills the rest of this row. When it is off, a
        ' single explanatory text cell replaces the label and input pair.
        If TwsIPBlockEnabled Then
            'block interval
            stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
            stb.Add("Time to block triggered IP addresses (minutes): ")
            stb.Add("</td>")
            stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
            stb.Add(FormTextBox("", "wsIPBlockTime", TwsIPBlockTime.ToString, 4))
            stb.Add("</td>")
        Else
            stb.Add(HTML_StartCell(TROddEven(row), 5, 2, False, 0))
            stb.Add("BravoBex's Hack-Block protection tracks how often an object (web page, graphic, etc.) is requested of the web server")
            stb.Add(" from an IP address that has not successfully authorized access to the system.  If enabled, and the number of unauthorized")
            stb.Add(" object requests ('hits') that are received within the specified interval exceed the threshold specified, then that IP")
            stb.Add(" address is blocked from communicating with the web server for the block time specified.")
            stb.Add("<br>" & vbCrLf & "&nbsp;&nbsp;&nbsp;&nbsp;")
            stb.Add("*Note: Some browsers, especially on PDAs and SmartPhones, do not cache (store) the security credentials")
            stb.Add(" that you provide to access the system beyond the initial web page, so subsequent web page requests (especially pages")
            stb.Add(" containing many graphic objects) can trigger a block very quickly.  If access to your system from a remote location")
            stb.Add(" stops suddenly, check your BravoBex log when you get back home at the timeframe you accessed the system and look")
            stb.Add(" for a block notification and if there is one, adjust the settings for blocking, or check the settings in your remote")
            stb.Add(" browser to see if security credentials can be cached/stored.")
            stb.Add("</td>")
        End If

        stb.Add("</tr>" & vbCrLf)

        ' The hit-count and interval fields appear only while blocking is enabled, so with
        ' blocking off these values are not posted.
        If TwsIPBlockEnabled Then
            stb.Add("<tr>")
            row = row + 1
            'block failure count
            stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
            stb.Add("Invalid access 'hits' before block imposed: ")
            stb.Add("</td>")
            stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
            stb.Add(FormTextBox("", "wsIPBlockFailCount", TwsIPBlockFailCount.ToString, 4))
            stb.Add("</td>")

            'block interval
            stb.Add(HTML_StartCell(TROddEven(row), 4, 2, False, 0))
            stb.Add("Time between 'hits' to count toward block being imposed (seconds): ")
            stb.Add("</td>")
            stb.Add(HTML_StartCell(TROddEven(row), 1, 2, False, 0))
            stb.Add(FormTextBox("", "wsIPBlockInterval", TwsIPBlockInterval.ToString, 4))
            stb.Add("</td>")

            stb.Add("</tr>" & vbCrLf)
        End If

        'MyBravoBex Connect Settings
        stb.Add("<tr>")
        ' Resetting row restarts the striping for the new section. The header cell uses the fixed
        ' "tableheader" style, not TROddEven.
        row = 1
        stb.Add(HTML_StartCell("tableheader", CONF_POWERFAIL, 3, True, 0))
        stb.Add("MyBravoBex Connect Settings")
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")

        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), CONF_POWERFAIL, 2, False, 0))
        stb.Add("The ""MyBravoBex Connect"" dynamic DNS service will allow you to choose a unique domain name" & _
                " so you can access your BravoBex system remotely using an easy to remember address such" & _
                " as BobSmith.myconnect.example.")
        stb.Add("</td>")

        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), CONF_POWERFAIL, 2, False, 0))
        stb.Add("To obtain this service, click <a href=""http://www.vendor.example/myconnect"" " & _
                "target=""_blank"">here.</a>")
        stb.Add("<br>For information on how to set up this service, click <a " & _
                "href=""http://www.vendor.example/myconnect/howto.html"" target=""_blank"">here.</a>")
        stb.Add("</td>")

        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 8, 2, False, 0))
        stb.Add("MyBravoBex Connect LicenseID (from your confirmation email):")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 2, 2, False, 0))
        stb.Add(FormTextBox("", "wsDomainAccountUser", TwsDomainAccountUser, 50))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 8, 2, False, 0))
        stb.Add("MyBravoBex Connect Password:")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 2, 2, False, 0))
        stb.Add(FormPasswordTextBox("", "wsDomainAccountPass", TwsDomainAccountPass, 24))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 8, 2, False, 0))
        stb.Add("MyBravoBex Connect Domain Name:")
        stb.Add("</td>")


        stb.Add(HTML_StartCell(TROddEven(row), 2, 2, False, 0))
        stb.Add(FormTextBox("", "wsDomainName", TwsDomainName, 20))
        ' ReDim without Preserve discards the Yes/No entries. Only dd(0) is named, and the
        ' dropdown below is told to show a single entry.
        ReDim dd(1)

        dd(0).Name = ".myconnect.example"

        ' The stored domain name is read straight from the settings store, not from TwsDomainName.
        ' Its suffix chooses the selected index: "home.net" gives 1, while "home.com" or any other
        ' ending gives 0.
        tmp = GetConfigSetting("AutoHome", "Settings", "wsDomainName", "")
        If tmp.ToLower.EndsWith(".com") Then
            domainext = 0
        ElseIf tmp.ToLower.EndsWith(".net") Then
            domainext = 1
        Else
            domainext = 0
        End If
        stb.Add(FormDropDown("", "wsDomainExtension", dd, 1, domainext, False, False))

        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 8, 2, False, 0))
        stb.Add("Notification Email address (leave blank for no notification)")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 2, 2, False, 0))
        stb.Add(FormTextBox("", "wsDomainEmailTo", TwsDomainEmailTo, 50))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 8, 2, False, 0))
        stb.Add("Check for an IP address change every")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 2, 2, False, 0))
        stb.Add(FormTextBox("", "wsDYDNSUpdateInterval", TwsDYDNSUpdateInterval.ToString, 6))
        stb.Add("minutes")
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("<tr>")
        row = row + 1
        stb.Add(HTML_StartCell(TROddEven(row), 8, 2, False, 0))
        stb.Add("MyBravoBex Connect Last Update:")
        stb.Add("</td>")
        stb.Add(HTML_StartCell(TROddEven(row), 2, 2, False, 22))
        ' Date.MinValue marks a DNS update that never happened. Any later date is concatenated
        ' with LastWANIP through an implicit date-to-string conversion.
        If DYNDNSLastUpdate > Date.MinValue Then
            tmp = DYNDNSLastUpdate & " IP address: " & LastWANIP
        Else
            tmp = "Never"
        End If
        stb.Add(tmp)
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)

        stb.Add("</table>" & vbCrLf)

        ' The function returns its value by assigning to the function name, handing back
        ' everything appended to stb.
        GetConfPage_Webserver = stb.Value


    End Function

End Module
