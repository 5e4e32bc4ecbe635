' Carries the client side of the touch server: it sends messages to connected clients, turns core
' device events into change notices, answers the commands clients send, and reads and sets
' thermostat devices. Every message ends with the STX mark. Outgoing sends take a snapshot of
' ClientTable from Clients(), so no send runs while the table lock is held. Command handlers get a
' Command_Data holding the sender, id and pipe-separated parms, and most answer the sender as
' "id|result" plus STX, or with ReplySuccess unless the command type is COMMAND_NOACK.
' GetThermostatInfo records a subscription per connection and thermostat under ThermCommandLock,
' and RefreshThermostatInfo reads those records to push THERMCHANGE only to the subscribed
' connections.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Scheduler.Classes

Namespace HSPI_HSTOUCH
Partial Friend Class HSTServer

    ''' <summary>The end mark of every message to and from a client.</summary>
    Friend Const STX As String = ChrW(2)

    ''' <summary>
    ''' The address the server listens on: the server address setting (gServerAddressBind) when it
    ''' holds one, otherwise every address.
    ''' </summary>
    Private Shared Function ListenAddress() As IPAddress
        ' TryParse fills ip only on success; otherwise it stays Nothing and is not returned.
        Dim ip As IPAddress = Nothing
        ' The setting is trimmed before parsing, so surrounding spaces don't defeat it; a value
        ' that is not an IP address, such as a host name or "(no binding)", falls through to
        ' IPAddress.Any.
        If Not String.IsNullOrEmpty(gServerAddressBind) AndAlso IPAddress.TryParse(gServerAddressBind.Trim, ip) Then Return ip
        Return IPAddress.Any
    End Function

#Region "Sending to clients"

    ''' <summary>
    ''' Copies the live clients under the table's SyncRoot so callers can send without holding the
    ''' lock and without the table changing mid-loop. Entries that are not ClientConnection, are
    ''' marked ReadyToRemove or are no longer connected are left out.
    ''' </summary>
    Private Function Clients() As List(Of ClientConnection)
        Dim l As New List(Of ClientConnection)
        SyncLock ClientTable.SyncRoot
            For Each de As DictionaryEntry In ClientTable
                Dim c As ClientConnection = TryCast(de.Value, ClientConnection)
                If c IsNot Nothing AndAlso Not c.ReadyToRemove AndAlso c.Connected Then l.Add(c)
            Next
        End SyncLock
        Return l
    End Function

    ''' <summary>True when destination names this client ("" names every client).</summary>
    Private Shared Function IsDestination(ByVal c As ClientConnection, ByVal destination As String) As Boolean
        ' Empty, blank or "all clients" in any letter case matches every client.
        If String.IsNullOrEmpty(destination) OrElse destination.Trim = "" OrElse destination.Trim.ToLower = "all clients" Then Return True
        ' Destination is a comma list; for example "Kitchen, Den:Tablet" matches either name, and
        ' empty items such as a trailing comma are skipped.
        For Each d As String In destination.Split(","c)
            Dim n As String = d.Trim
            If n = "" Then Continue For
            If String.Equals(c.Name, n, StringComparison.OrdinalIgnoreCase) Then Return True
            ' A client may be named by its instance alone, the part after the colon.
            Dim i As Integer = c.Name.IndexOf(":"c)
            ' IndexOf finds the first colon, so a client named "Den:Tablet" also matches "tablet",
            ' and "a:b:c" matches "b:c".
            If i >= 0 AndAlso String.Equals(c.Name.Substring(i + 1).Trim, n, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Sends a message (with its end mark) to every logged-on client.</summary>
    Friend Sub SendToClients(ByVal msg As String)
        ' Connections that have not logged on are skipped silently.
        For Each c As ClientConnection In Clients()
            If c.IsAuthenticated Then c.SendData(msg)
        Next
    End Sub

    ''' <summary>
    ''' Returns True when at least one authenticated, matching client's SendData reported success;
    ''' False when no client matched or every send failed.
    ''' </summary>
    Private Function SendTo(ByVal destination As String, ByVal msg As String) As Boolean
        Dim sent As Boolean = False
        For Each c As ClientConnection In Clients()
            If Not c.IsAuthenticated Then Continue For
            If IsDestination(c, destination) Then
                If c.SendData(msg) Then sent = True
            End If
        Next
        Return sent
    End Function

    ''' <summary>
    ''' The connected clients by name; with authenticatedOnly only those logged on. Values are the
    ''' client addresses.
    ''' </summary>
    Friend Function ClientList(ByVal authenticatedOnly As Boolean) As SortedList
        ' Keys compare case-insensitively, so names differing only in case collapse into the first
        ' one seen.
        Dim l As New SortedList(StringComparer.OrdinalIgnoreCase)
        For Each c As ClientConnection In Clients()
            If authenticatedOnly AndAlso Not c.IsAuthenticated Then Continue For
            ' Unnamed clients and repeats are skipped; SortedList.Add would throw on a duplicate
            ' key.
            If c.Name = "" OrElse l.ContainsKey(c.Name) Then Continue For
            l.Add(c.Name, c.RemoteIPAddress.ToString)
        Next
        Return l
    End Function

    ''' <summary>Shows a message on the clients named by client ("" all) for duration (d.hh:mm:ss).</summary>
    Friend Sub Broadcast(ByVal msg As String, ByVal duration As String, ByVal client As String)
        ' Null msg or duration become empty fields, so the message always has its three
        ' pipe-separated parts before STX.
        SendTo(client, "BROADCAST|" & If(msg, "") & "|" & If(duration, "") & "|" & STX)
    End Sub

    ''' <summary>
    ''' Asks the clients named by destination to do something (show a screen, set a URL, press an
    ''' element…): CLIENTACTION|type|parm1|parm2.
    ''' </summary>
    Friend Sub ClientAction(ByVal action_type As Integer, ByVal destination As String, ByVal parm1 As String, ByVal parm2 As String)
        ' action_type goes as its decimal text; null parameters become empty fields.
        SendTo(destination, "CLIENTACTION|" & action_type.ToString & "|" & If(parm1, "") & "|" & If(parm2, "") & "|" & STX)
    End Sub

    Friend Sub RestartClientFromAPI(ByVal destination As String)
        ' The destination text itself is part of the message; with an empty destination every
        ' client gets "RESTARTCLIENT|".
        SendTo(destination, "RESTARTCLIENT|" & If(destination, "") & STX)
    End Sub

    ''' <summary>
    ''' Speaks on the clients named by destination: SPEAK|text, or a sound file when txt is
    ''' "FILE:&lt;name&gt;" (the file is then fetched from the web server).
    ''' </summary>
    Friend Sub Speak(ByVal txt As String, ByVal destination As String)
        ' A null text sends nothing.
        If txt Is Nothing Then Exit Sub
        If txt.StartsWith("FILE:", StringComparison.OrdinalIgnoreCase) Then
            ' The prefix test ignores case and the five characters of "FILE:" are cut off, so
            ' "file:chime.wav" plays "chime.wav"; the name is kept in last_speech_file.
            last_speech_file = txt.Substring(5)
            SendTo(destination, "PLAYFILE|" & last_speech_file & STX)
        Else
            ' Plain speech is kept in last_speech_text before it is sent.
            last_speech_text = txt
            SendTo(destination, "SPEAK|" & txt & STX)
        End If
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' A core event (first element its type): device value and text changes go to the clients as
    ''' DEVICECHANGE|ref, value, status text and image (Chr(3) separated); a configuration change
    ''' as CONFIGCHANGE.
    ''' </summary>
    Protected Sub HSEventReal(ByVal parms() As Object)
        If parms Is Nothing OrElse parms.Length = 0 Then Exit Sub
        ' With no clients there is no one to notify, so the device lookups are skipped.
        If ClientTable.Count = 0 Then Exit Sub
        Dim evType As Integer
        Try
            ' A first element that cannot convert to Integer ends the handling without error.
            evType = CInt(parms(0))
        Catch ex As Exception
            Exit Sub
        End Try
        Dim ref As Integer = -1
        Select Case evType
            ' The ref sits at a different index per event type: 4 for value events, 3 for string
            ' changes; a shorter array leaves ref at -1 and the check below ends the handling.
            Case Enums.HSEvent.VALUE_CHANGE, Enums.HSEvent.VALUE_SET
                If parms.Length > 4 Then ref = CInt(parms(4))
            Case Enums.HSEvent.STRING_CHANGE
                If parms.Length > 3 Then ref = CInt(parms(3))
            Case Enums.HSEvent.CONFIG_CHANGE
                ' A configuration change carries no data and goes to every logged-on client.
                SendToClients("CONFIGCHANGE|" & STX)
                Exit Sub
            Case Else
                Exit Sub
        End Select
        If ref < 1 Then Exit Sub
        Dim data As String = DeviceChangeData(ref)
        ' Only the last message is remembered, so a repeat of the same ref, value, status and
        ' image (as when VALUE_SET follows VALUE_CHANGE with the same value) is sent once, while
        ' changes alternating between two devices are all sent.
        If data = LastDeviceChangeData Then Exit Sub
        LastDeviceChangeData = data
        SendToClients("DEVICECHANGE|" & data & STX)
    End Sub

    ''' <summary>
    ''' Each lookup has its own Try, so a failing one leaves its default (0 or "") and the other
    ''' fields are still filled.
    ''' </summary>
    Private Function DeviceChangeData(ByVal ref As Integer) As String
        Dim value As Double = 0, status As String = "", image As String = ""
        Try
            value = hsiface.DeviceValueEx(ref)
        Catch ex As Exception
        End Try
        Try
            Dim st As CAPI.CAPIStatus = hsiface.CAPIGetStatus(ref)
            If st IsNot Nothing Then
                ' The status text is HTML-decoded before it goes out.
                status = Web.HttpUtility.HtmlDecode(st.Status)
                image = st.ImageFile
            End If
        Catch ex As Exception
        End Try
        ' For example ref 12, value 72.5, status "On" and image "on.png" give "12", "72.5", "On",
        ' "on.png" joined by Chr(3); Double.ToString follows the current culture's decimal
        ' separator.
        Return ref.ToString & Chr(3) & value.ToString & Chr(3) & status & Chr(3) & image
    End Function

#End Region

#Region "Open commands"

    ''' <summary>
    ''' Logs the client on: parms user|password. A client that fails stays unauthenticated and is
    ''' told so.
    ''' </summary>
    Protected Sub OtherCommand_Authenticate(ByVal Command_Args As Command_Data)
        Dim f() As String = Split(Command_Args.parms, "|")
        ' The user name is trimmed but the password is not, so spaces in a password are kept.
        Dim user As String = If(f.Length > 0, f(0).Trim, "")
        Dim pass As String = If(f.Length > 1, f(1), "")
        Logon(Command_Args, user, pass)
    End Sub

    ''' <summary>
    ''' As Authenticate, with the password sent as hex text of the encrypted password.
    ''' </summary>
    Protected Sub OtherCommand_AuthenticateENC(ByVal Command_Args As Command_Data)
        Dim f() As String = Split(Command_Args.parms, "|")
        Dim user As String = If(f.Length > 0, f(0).Trim, "")
        Dim pass As String = ""
        If f.Length > 1 AndAlso f(1) <> "" Then
            Try
                ' Any failure to decode or decrypt leaves the password empty instead of ending the
                ' command, and the logon then goes ahead with it.
                Dim raw As String = DecodeHex(f(1), Nothing)
                If raw <> "" Then pass = CryptoAPI.DecryptData(raw, CRYPTO_PW, "", "")
            Catch ex As Exception
                pass = ""
            End Try
        End If
        Logon(Command_Args, user, pass)
    End Sub

    ''' <summary>
    ''' Shared end of both logon commands: it checks the user, sets the connection's state and
    ''' answers.
    ''' </summary>
    Private Sub Logon(ByVal Command_Args As Command_Data, ByVal user As String, ByVal pass As String)
        Dim ok As Boolean = False
        Try
            ' An empty user name is never checked and always fails; an exception from CheckUser
            ' also counts as failure.
            If user <> "" Then ok = CheckUser(user, pass)
        Catch ex As Exception
            ok = False
        End Try
        ' Set on every attempt, so a failed attempt on a connection that was already logged on
        ' logs it off.
        Command_Args.sender.IsAuthenticated = ok
        If ok Then
            Command_Args.sender.user = user
            WriteMon("HSTouch Server", "Client " & Command_Args.sender.Name & " logged on as " & user & ".", "")
            ReplySuccess(Command_Args)
        Else
            Command_Args.sender.user = ""
            WriteMon("HSTouch Server Warning", "Client " & Command_Args.sender.Name & " (" & Command_Args.sender.RemoteIPAddress.ToString & ") failed to log on as " & user & ".", "")
            ' The failure answer is "id|Unauthorized".
            Command_Args.sender.SendData(Command_Args.id & "|Unauthorized" & STX)
        End If
    End Sub

    ''' <summary>The names of the connected clients, Chr(3) separated.</summary>
    Protected Sub OtherCommand_Clients(ByVal Command_Args As Command_Data)
        Dim names As New List(Of String)
        ' ClientList(False) includes clients not logged on; unnamed ones and case-insensitive
        ' duplicates are left out, and the names come sorted.
        For Each k As Object In ClientList(False).Keys
            names.Add(CStr(k))
        Next
        Command_Args.sender.SendData(Command_Args.id & "|" & String.Join(Chr(3), names) & STX)
    End Sub

    ''' <summary>Turns the debug log of the server on or off (parms True/False) and answers with its state.</summary>
    Protected Sub OtherCommand_DebugComm(ByVal Command_Args As Command_Data)
        Dim v As Boolean
        ' Parms that don't parse as a Boolean, including empty ones, leave the flag as it is, so
        ' the command can also just ask for the current state.
        If Boolean.TryParse(If(Command_Args.parms, "").Trim, v) Then gDebugHSTouch = v
        WriteDebug("DebugComm from " & Command_Args.sender.Name & ": " & Command_Args.parms)
        Command_Args.sender.SendData(Command_Args.id & "|" & gDebugHSTouch.ToString & STX)
    End Sub

    ''' <summary>Keeps the connection alive.</summary>
    Protected Sub OtherCommand_Null(ByVal Command_Args As Command_Data)
        ' The command type is trimmed and upper-cased, so "command_noack " also suppresses the
        ' answer.
        If Command_Args.cmd_type.Trim.ToUpper <> "COMMAND_NOACK" Then ReplySuccess(Command_Args)
    End Sub

    ''' <summary>The versions of the program and of the server: program|server.</summary>
    Protected Sub OtherCommand_Versions(ByVal Command_Args As Command_Data)
        Dim own As String = GetType(HSTServer).Assembly.GetName.Version.ToString
        ' When EXEVersion is Nothing the server's own assembly version fills both fields.
        Command_Args.sender.SendData(Command_Args.id & "|" & If(EXEVersion, own) & "|" & own & STX)
    End Sub

    ''' <summary>A phrase the client heard, for voice commands.</summary>
    Protected Sub RecognitionPhrase(ByVal Command_Args As Command_Data)
        ' An empty phrase is answered with "id|error".
        Dim phrase As String = If(Command_Args.parms, "").Trim
        If phrase = "" Then
            Command_Args.sender.SendData(Command_Args.id & "|error" & STX)
            Exit Sub
        End If
        Dim r As Object = Nothing
        Try
            If Command_Args.sender.Speaker IsNot Nothing Then
                ' Without a Speaker, or when recognition throws, r stays Nothing and the answer is
                ' "id|" with an empty result.
                r = Command_Args.sender.Speaker.Recognize(phrase, Command_Args.sender.Name)
            End If
        Catch ex As Exception
            WriteDebug("Recognize failed: " & ex.Message)
        End Try
        Command_Args.sender.SendData(Command_Args.id & "|" & If(r Is Nothing, "", r.ToString) & STX)
    End Sub

#End Region

#Region "Logged on commands"

    ''' <summary>The address of the program's web site: http://address:port/.</summary>
    Protected Sub OtherCommand_GetHSWebSite(ByVal Command_Args As Command_Data)
        Dim host As String = If(String.IsNullOrEmpty(gServerAddressBind) OrElse gServerAddressBind.ToLower = "(no binding)", gHostIP, gServerAddressBind)
        Command_Args.sender.SendData(Command_Args.id & "|http://" & host & ":" & gWebSvrPort.ToString & "/" & STX)
    End Sub

    ''' <summary>RSS data for the client: parms url|table|item|user|password.</summary>
    Protected Sub OtherCommand_RSSData(ByVal Command_Args As Command_Data)
        Dim f() As String = Split(Command_Args.parms, "|")
        ' g returns "" for a missing field, so short parms never index past the array; url, table
        ' and item are trimmed, user and password are not.
        Dim g = Function(i As Integer) If(f.Length > i, f(i), "")
        Dim s As String = ""
        Try
            s = GetRSSData(g(0).Trim, g(1).Trim, g(2).Trim, g(3), g(4))
        Catch ex As Exception
            WriteDebug("RSSData failed: " & ex.Message)
        End Try
        ' A failed fetch answers "id|" with no data.
        Command_Args.sender.SendData(Command_Args.id & "|" & If(s, "") & STX)
    End Sub

    ''' <summary>Runs a script: parms script|function|parameter (function Main when empty).</summary>
    Protected Sub OtherCommand_RunScript(ByVal Command_Args As Command_Data)
        ' The limit of three keeps any later pipes in the parameter: "s.vb|Go|a|b" gives script
        ' "s.vb", function "Go" and parameter "a|b".
        Dim f() As String = Split(Command_Args.parms, "|", 3)
        Dim script As String = If(f.Length > 0, f(0).Trim, "")
        If script = "" Then
            Command_Args.sender.SendData(Command_Args.id & "|error" & STX)
            Exit Sub
        End If
        Dim func As String = If(f.Length > 1 AndAlso f(1).Trim <> "", f(1).Trim, "Main")
        Dim parm As String = If(f.Length > 2, f(2), "")
        Try
            ' The script runs under the sender's name with the "HSTouch " prefix and with the
            ' sender's logged-on user.
            TriggerRunScript(script, False, 0, "", False, "HSTouch " & Command_Args.sender.Name, Command_Args.sender.user, -1, func, parm, 0, True)
        Catch ex As Exception
            ' A failure is only logged; the client still gets the success answer below.
            WriteMon("HSTouch Server Error", "Running script " & script & ": " & ex.Message, "")
        End Try
        If Command_Args.cmd_type.Trim.ToUpper <> "COMMAND_NOACK" Then ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' A file of the web folder (html) for the client, as base 64. Paths outside that folder are
    ''' refused.
    ''' </summary>
    Protected Sub OtherCommand_GetFile(ByVal Command_Args As Command_Data)
        Try
            ' GetFullPath normalises the web folder so the prefix test below compares like with
            ' like.
            Dim baseDir As String = Path.GetFullPath(FixPath(gExePath & "\html\"))
            ' Backslashes become slashes and leading slashes are stripped, so "/img/a.png" and
            ' "\img\a.png" both resolve inside the web folder.
            Dim rel As String = If(Command_Args.parms, "").Trim.Replace("\", "/").TrimStart("/"c)
            Dim full As String = Path.GetFullPath(Path.Combine(baseDir, rel))
            ' GetFullPath has already resolved "..", so "../x.txt" lands outside the folder and
            ' fails the prefix test; such a path, a missing file and a failed read all get the
            ' same empty answer.
            If Not full.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) OrElse Not File.Exists(full) Then
                Command_Args.sender.SendData(Command_Args.id & "|" & STX)
                Exit Sub
            End If
            Command_Args.sender.SendData(Command_Args.id & "|" & Convert.ToBase64String(File.ReadAllBytes(full)) & STX)
        Catch ex As Exception
            WriteDebug("GetFile failed: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|" & STX)
        End Try
    End Sub

    ''' <summary>A picture from a camera (parms its MAC address, id or name), as base 64.</summary>
    Protected Sub OtherCommand_GetImage(ByVal Command_Args As Command_Data)
        ' Only the first pipe field names the camera; Split of "" yields one empty element, so
        ' index 0 always exists.
        Dim key As String = Split(If(Command_Args.parms, ""), "|")(0).Trim
        Dim b() As Byte = Nothing
        Try
            Dim fc As FoscamFinder.CamDesc = Nothing
            ' The first camera source is asked first; manual cameras are searched only when it
            ' finds nothing.
            If FoscamAccess IsNot Nothing Then fc = FoscamAccess.GetCamera(key)
            If fc IsNot Nothing Then
                b = New MyWebDownloadFile().DownloadData(FoscamAccess.GetURL(fc))
            ElseIf ManualCameraAccess IsNot Nothing Then
                Dim mc As ManualCamera.CamDescManual = ManualCameraAccess.GetCamera(key)
                If mc IsNot Nothing Then b = mc.GetMJPEGImage(mc.CamName, 0, 0)
            End If
        Catch ex As Exception
            WriteDebug("GetImage failed: " & ex.Message)
        End Try
        ' An unknown camera or a failed download gives an empty answer.
        Command_Args.sender.SendData(Command_Args.id & "|" & If(b Is Nothing, "", Convert.ToBase64String(b)) & STX)
    End Sub

    ''' <summary>Presses the control button of a device by its label: parms ref|label.</summary>
    Protected Sub DeviceCommand_CAPIHandleButton(ByVal Command_Args As Command_Data)
        Dim f() As String = Split(If(Command_Args.parms, ""), "|")
        ' Val reads a leading number, so "12abc" gives 12 and text with no number gives 0, which
        ' the check below refuses.
        Dim ref As Integer = If(f.Length > 0, CInt(Val(f(0).Trim)), 0)
        Dim label As String = If(f.Length > 1, f(1).Trim, "")
        If ref < 1 OrElse label = "" Then
            Command_Args.sender.SendData(Command_Args.id & "|CAPIHandleButton was not provided with a complete set of parameters." & STX)
            Exit Sub
        End If
        Try
            Dim done As Boolean = False
            Dim ccl() As CAPI.CAPIControl = hsiface.CAPIGetControl(ref)
            If ccl IsNot Nothing Then
                For Each c As CAPI.CAPIControl In ccl
                    ' The label is matched trimmed and without case, and only the first matching
                    ' control is used.
                    If c Is Nothing OrElse Not String.Equals(If(c.Label, "").Trim, label, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' A handler result other than All_Success is logged, but the button still
                    ' counts as pressed and the client gets success.
                    If hsiface.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                        WriteMon("HSTouch Server", "Error, could not control device with ref number " & ref.ToString, "")
                    End If
                    done = True
                    Exit For
                Next
            End If
            If Not done Then
                Command_Args.sender.SendData(Command_Args.id & "|No button " & label & " on device " & ref.ToString & STX)
                Exit Sub
            End If
        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|CAPIHandleButton failed: " & ex.Message & STX)
            Exit Sub
        End Try
        If Command_Args.cmd_type.Trim.ToUpper <> "COMMAND_NOACK" Then ReplySuccess(Command_Args)
    End Sub

#End Region

#Region "Thermostats"

    ''' <summary>
    ''' Any exception from the lookup becomes Nothing, which every caller here checks for.
    ''' </summary>
    Friend Function GetDeviceByRefLocal(ByVal ref As Integer) As DeviceClass
        Try
            Return GetDeviceByRef(ref)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The child of a thermostat of this feature type and sub type (control sub type for a
    ''' control, status sub type for a status); Nothing when it has none.
    ''' </summary>
    Friend Function GetThermChildDevice(ByVal root As DeviceClass, ByVal ftype As EFeatureType, ByVal controlSub As EThermostatControlFeatureSubType, ByVal statusSub As EThermostatStatusFeatureSubType) As DeviceClass
        If root Is Nothing Then Return Nothing
        ' Only one sub type is compared, chosen by ftype; the other argument is ignored, so status
        ' lookups pass Generic for the control sub type and the reverse.
        Dim wantSub As Integer = If(ftype = EFeatureType.ThermostatControl, CInt(controlSub), CInt(statusSub))
        Dim kids() As Integer = Nothing
        Try
            ' A failed or empty child list gives Nothing.
            kids = root.AssociatedDevices(Nothing)
        Catch ex As Exception
        End Try
        If kids Is Nothing Then Return Nothing
        For Each r As Integer In kids
            Dim c As DeviceClass = GetDeviceByRefLocal(r)
            If c Is Nothing Then Continue For
            Dim ti As DeviceTypeInfo_m.DeviceTypeInfo = c.DeviceType_Get(Nothing)
            If ti Is Nothing Then Continue For
            ' The first child in AssociatedDevices order that matches both type and sub type wins.
            If ti.Device_Type = CInt(ftype) AndAlso ti.Device_SubType = wantSub Then Return c
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Prefers the HTML-decoded status text and falls back to the numeric value when the status is
    ''' empty or its lookup throws; that fallback is outside the Try, so its errors reach the
    ''' caller. A missing child gives "".
    ''' </summary>
    Private Function ChildStatus(ByVal c As DeviceClass) As String
        If c Is Nothing Then Return ""
        Try
            Dim st As CAPI.CAPIStatus = hsiface.CAPIGetStatus(c.Ref(Nothing))
            If st IsNot Nothing AndAlso Not String.IsNullOrEmpty(st.Status) Then Return Web.HttpUtility.HtmlDecode(st.Status)
        Catch ex As Exception
        End Try
        Return hsiface.DeviceValueEx(c.Ref(Nothing)).ToString
    End Function

    ''' <summary>The temperature of a thermostat (its general status child), "" when it has none.</summary>
    Friend Function GetTempString(ByVal root As DeviceClass) As String
        Return ChildStatus(GetThermChildDevice(root, EFeatureType.ThermostatStatus, EThermostatControlFeatureSubType.Generic, EThermostatStatusFeatureSubType.Generic))
    End Function

    Friend Function GetHeatSetString(ByVal root As DeviceClass) As String
        Return ChildStatus(GetThermChildDevice(root, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.HeatingSetPoint, EThermostatStatusFeatureSubType.Generic))
    End Function

    Friend Function GetCoolSetString(ByVal root As DeviceClass) As String
        Return ChildStatus(GetThermChildDevice(root, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.CoolingSetPoint, EThermostatStatusFeatureSubType.Generic))
    End Function

    Friend Function GetHeatAutoChangeOverSet(ByVal root As DeviceClass) As Double
        Dim c As DeviceClass = GetThermChildDevice(root, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.AutoChangeoverSetPoint, EThermostatStatusFeatureSubType.Generic)
        ' A missing child gives 0, the same as a set point of 0.
        If c Is Nothing Then Return 0
        Return hsiface.DeviceValueEx(c.Ref(Nothing))
    End Function

    ''' <summary>
    ''' Lists the devices the user's enumerator yields whose API is Thermostat and which are root
    ''' parents; a device whose type lookup throws is skipped.
    ''' </summary>
    Private Function Thermostats(ByVal user As String) As List(Of DeviceClass)
        Dim l As New List(Of DeviceClass)
        Dim de As clsDeviceEnumeration = GetDeviceEnumerator(user)
        If de Is Nothing Then Return l
        For Each dv As DeviceClass In de.LocalCopy
            If dv Is Nothing Then Continue For
            Try
                If dv.DeviceType_Get(Nothing).Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat AndAlso dv.Relationship(Nothing) = Enums.eRelationship.Parent_Root Then l.Add(dv)
            Catch ex As Exception
            End Try
        Next
        Return l
    End Function

    ''' <summary>The thermostats: ref, name, location, location 2 (Chr(3)), records separated by Chr(6).</summary>
    Protected Sub ThermCommand_GetAllThermostats(ByVal Command_Args As Command_Data)
        Dim recs As New List(Of String)
        Try
            ' The catch wraps the whole loop, so records gathered before a failure are still sent.
            For Each dv As DeviceClass In Thermostats(Command_Args.sender.user)
                recs.Add(dv.Ref(Nothing).ToString & Chr(3) & dv.Name(Nothing) & Chr(3) & dv.Location(Nothing) & Chr(3) & dv.Location2(Nothing))
            Next
        Catch ex As Exception
            WriteDebug("GetAllThermostats failed: " & ex.Message)
        End Try
        Command_Args.sender.SendData(Command_Args.id & "|" & String.Join(ChrW(6), recs) & STX)
    End Sub

    ''' <summary>
    ''' Always eight fields in this order: ref, temperature, heat set, cool set, mode set, fan set,
    ''' mode status, fan status; a missing child gives an empty field, so positions never shift.
    ''' </summary>
    Private Function ThermostatInfoText(ByVal root As DeviceClass) As String
        Dim mode As String = ChildStatus(GetThermChildDevice(root, EFeatureType.ThermostatStatus, EThermostatControlFeatureSubType.Generic, EThermostatStatusFeatureSubType.ModeStatus))
        Dim fan As String = ChildStatus(GetThermChildDevice(root, EFeatureType.ThermostatStatus, EThermostatControlFeatureSubType.Generic, EThermostatStatusFeatureSubType.FanModeStatus))
        Dim modeSet As String = ChildStatus(GetThermChildDevice(root, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.ModeSet, EThermostatStatusFeatureSubType.Generic))
        Dim fanSet As String = ChildStatus(GetThermChildDevice(root, EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.FanModeSet, EThermostatStatusFeatureSubType.Generic))
        Return root.Ref(Nothing).ToString & Chr(3) & GetTempString(root) & Chr(3) & GetHeatSetString(root) & Chr(3) & GetCoolSetString(root) & Chr(3) & modeSet & Chr(3) & fanSet & Chr(3) & mode & Chr(3) & fan
    End Function

    ''' <summary>
    ''' A thermostat (parms its ref): ref, temperature, heat set point, cool set point, mode set,
    ''' fan set, mode status, fan status (Chr(3) separated). The client is told of later changes.
    ''' </summary>
    Protected Sub ThermCommand_GetThermostatInfo(ByVal Command_Args As Command_Data)
        ' Val gives 0 for a non-numeric ref, and any ref with no device gets "id|ERROR".
        Dim ref As Integer = CInt(Val(Split(If(Command_Args.parms, ""), "|")(0).Trim))
        Dim root As DeviceClass = GetDeviceByRefLocal(ref)
        If root Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & STX)
            Exit Sub
        End If
        SyncLock ThermCommandLock
            ' One key per connection and thermostat, so asking again replaces the entry instead of
            ' adding another.
            Dim k As String = Command_Args.sender.ConnectionKey.ToString & "_" & ref.ToString
            Dim s As New ThermostatSubscriptionItem
            s.KeyValue = k
            s.ConnectionID = Command_Args.sender.ConnectionID
            s.PluginName = ""
            s.ThermostatNumber = ref
            s.SensorNumber = 0
            ' The subscription is stored before the answer, so a change right after it is not
            ' missed.
            ThermostatSubscriptions(k) = s
        End SyncLock
        Command_Args.sender.SendData(Command_Args.id & "|" & ThermostatInfoText(root) & STX)
    End Sub

    ''' <summary>
    ''' Sets a thermostat: parms ref|what|value, what one of heat, cool, mode, fan, autochangeover
    ''' (the control child of that kind gets the value).
    ''' </summary>
    Protected Sub ThermCommand_ThermostatCommand(ByVal Command_Args As Command_Data)
        Dim f() As String = Split(If(Command_Args.parms, ""), "|")
        ' Fewer than three fields get ERROR without any lookup.
        If f.Length < 3 Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & STX)
            Exit Sub
        End If
        ' An unknown ref leaves root Nothing; GetThermChildDevice then returns Nothing and the
        ' check below answers ERROR.
        Dim root As DeviceClass = GetDeviceByRefLocal(CInt(Val(f(0).Trim)))
        Dim st As EThermostatControlFeatureSubType
        ' Several aliases map to each control kind, compared trimmed and in lower case.
        Select Case f(1).Trim.ToLower
            Case "heat", "heatset", "heatsetpoint" : st = EThermostatControlFeatureSubType.HeatingSetPoint
            Case "cool", "coolset", "coolsetpoint" : st = EThermostatControlFeatureSubType.CoolingSetPoint
            Case "mode", "modeset" : st = EThermostatControlFeatureSubType.ModeSet
            Case "fan", "fanset", "fanmode" : st = EThermostatControlFeatureSubType.FanModeSet
            Case "autochangeover" : st = EThermostatControlFeatureSubType.AutoChangeoverSetPoint
            Case Else
                Command_Args.sender.SendData(Command_Args.id & "|ERROR" & STX)
                Exit Sub
        End Select
        Dim c As DeviceClass = GetThermChildDevice(root, EFeatureType.ThermostatControl, st, EThermostatStatusFeatureSubType.Generic)
        If c Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & STX)
            Exit Sub
        End If
        Try
            ' Val reads the number, so "71.5" gives 71.5 and non-numeric text gives 0.
            Dim value As Double = Val(f(2).Trim)
            Dim ctl As CAPI.CAPIControl = Nothing
            Dim all() As CAPI.CAPIControl = hsiface.CAPIGetControl(c.Ref(Nothing))
            If all IsNot Nothing Then
                For Each x As CAPI.CAPIControl In all
                    If x Is Nothing Then Continue For
                    ' The first control whose range holds the value wins, or one without a range
                    ' whose ControlValue equals it exactly; for example value 71.5 picks a control
                    ' with range 40 to 90, and list order decides when both kinds could match.
                    If x.Range IsNot Nothing AndAlso value >= x.Range.RangeStart AndAlso value <= x.Range.RangeEnd Then ctl = x : Exit For
                    If x.Range Is Nothing AndAlso x.ControlValue = value Then ctl = x : Exit For
                Next
            End If
            If ctl Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR" & STX)
                Exit Sub
            End If
            ' The chosen control gets the requested value, so a ranged control carries the exact
            ' number rather than its own default.
            ctl.ControlValue = value
            ' The handler's result is not read, so the client gets success once the call returns
            ' without an exception.
            hsiface.CAPIControlHandler(ctl)
        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|ERROR " & ex.Message & STX)
            Exit Sub
        End Try
        If Command_Args.cmd_type.Trim.ToUpper <> "COMMAND_NOACK" Then ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' Sends the state of a thermostat (by its ref, the thermostat number) to the clients that
    ''' asked for it: THERMCHANGE|info.
    ''' </summary>
    Friend Sub ThermCommand_RefreshThermostatInfo(ByVal PluginName As String, ByVal ThermNum As Integer, ByVal SensorNum As Integer)
        Dim root As DeviceClass = GetDeviceByRefLocal(ThermNum)
        ' An unknown thermostat ref ends silently.
        If root Is Nothing Then Exit Sub
        ' The message is built once and sent unchanged to every subscriber.
        Dim msg As String = "THERMCHANGE|" & ThermostatInfoText(root) & STX
        Dim targets As New List(Of System.Net.IPEndPoint)
        ' Endpoints are collected under the lock and the sends happen after it is released.
        SyncLock ThermCommandLock
            For Each de As DictionaryEntry In ThermostatSubscriptions
                Dim s As ThermostatSubscriptionItem = CType(de.Value, ThermostatSubscriptionItem)
                If s.ThermostatNumber = ThermNum Then targets.Add(s.ConnectionID)
            Next
        End SyncLock
        For Each c As ClientConnection In Clients()
            ' Clients are matched by ConnectionID equality, so subscriptions left by closed
            ' connections find no live client and send nothing.
            If targets.Exists(Function(t) t IsNot Nothing AndAlso t.Equals(c.ConnectionID)) Then c.SendData(msg)
        Next
    End Sub

#End Region

    ''' <summary>Downloads a picture (or any answer) from a web address; Nothing when it fails.</summary>
    Friend Class MyWebDownloadFile
        Public Function DownloadData(ByVal url As String) As Byte()
            ' An empty address returns Nothing without trying a download.
            If String.IsNullOrEmpty(url) Then Return Nothing
            Try
                Using wc As New WebClient
                    Dim u As New Uri(url)
                    If u.UserInfo <> "" Then
                        Dim p() As String = u.UserInfo.Split(":"c)
                        wc.Credentials = New NetworkCredential(Uri.UnescapeDataString(p(0)), If(p.Length > 1, Uri.UnescapeDataString(p(1)), ""))
                    End If
                    Return wc.DownloadData(u)
                End Using
            Catch ex As Exception
                ' Any failure, including a malformed address, is logged and returns Nothing.
                WriteDebug("Download of " & url & " failed: " & ex.Message)
                Return Nothing
            End Try
        End Function
    End Class

End Class
End Namespace
