' Accepts speaker clients, either through the remoting service or in process, checks them against
' UserList and a local-subnet rule, and keeps each connection in a slot of the shared
' RemoteHostsList array, marked by its valid flag. Speech, audio, media and status requests name
' their targets as a comma-separated host:instance list. GetHostsList parses that list and
' GetRemoteHost resolves it to live slots. Each call to a client proxy is wrapped in a
' ClientQueueItem and made by the single ClientThreadProc thread, while the requester waits on the
' item's event with a timeout. Recognition and grammar calls bypass the queue and go straight to
' the slot's clsVR object.
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service
''' <summary>
''' Inheriting ScsService gives Connect the inherited CurrentClient, the client whose service call
''' is being run. Connect takes that client's callback proxy and ClientId from it.
''' </summary>
Public Class clsREMSpeech
    Inherits ScsService
    Implements ISpeechAPI

    ''' <summary>
    ''' Shared by every instance. The array starts with 101 slots, indices 0 to 100. A slot counts
    ''' as in use only while valid is True. Freed slots are reused, and Connect and ConnectLocal
    ''' grow the array by one slot at a time when no slot is free.
    ''' </summary>
    Public Shared RemoteHostsList(100) As RemoteHost
    Public Shared clientProxy As IFromSpeaker


    Public Function GetTestNumber() As Integer Implements ISpeechAPI.GetTestNumber
        Return 1971
    End Function


    Public Function version() As Integer Implements ISpeechAPI.version
        version = 10
    End Function

    ''' <summary>
    ''' Counts only slots with valid set. Freed slots stay in the array, so 101 slots with 3
    ''' connected clients gives 3.
    ''' </summary>
    Public Function RemoteHostsListCount() As Integer

        Dim i As Integer, rCount As Integer = 0
        For i = 0 To UBound(RemoteHostsList)
            If RemoteHostsList(i).valid = True Then
                rCount += 1
            End If
        Next
        Return rCount

    End Function

    ''' <summary>
    ''' Frees the first slot whose clientID equals id, without checking valid. It logs, clears
    ''' client, shuts down and drops vr, then reports the host as disconnected with state 0.
    ''' DisconnectLocal, Client_Disconnected and the worker thread call it when a client goes away
    ''' or a proxy call fails. No match does nothing, and all errors are swallowed.
    ''' </summary>
    Public Sub RemoveHostByClientID(ByVal id As Long)

        Dim i As Integer

        Try
            For i = 0 To UBound(RemoteHostsList)
                If RemoteHostsList(i).clientID = id Then
                    WriteMon("Speaker", "Speaker host disconnected, Name: " & RemoteHostsList(i).hostname & " IP address: " & RemoteHostsList(i).ipaddr)
                    RemoteHostsList(i).valid = False
                    RemoteHostsList(i).client = Nothing
                    ' Guarded because an earlier removal of this same slot sets vr to Nothing.
                    If RemoteHostsList(i).vr IsNot Nothing Then
                        RemoteHostsList(i).vr.Shutdown()
                    End If
                    RemoteHostsList(i).vr = Nothing

                    ' A failure while reporting the disconnect is ignored, so the slot stays freed
                    ' either way.
                    Try

                        SetSpeakerConnectEvent(RemoteHostsList(i).hostname, RemoteHostsList(i).instance, 0, RemoteHostsList(i).ipaddr)
                    Catch ex As Exception

                    End Try

                    ' Stops at the first hit; any later slot with the same ID is left untouched.
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Frees every slot whose hostname and instance match case-insensitively, without checking
    ''' valid and without stopping at the first hit, and raises a state-0 connect event for each.
    ''' Unlike RemoveHostByClientID it does not shut down vr, so Connect and ConnectLocal call
    ''' vr.Shutdown themselves before calling it.
    ''' </summary>
    Public Sub RemoveHost(ByVal host As String, ByVal instance As String)

        Dim i As Integer

        Try
            For i = 0 To UBound(RemoteHostsList)
                If RemoteHostsList(i).hostname.ToUpper = host.ToUpper And RemoteHostsList(i).instance.ToUpper = instance.ToUpper Then
                    RemoteHostsList(i).valid = False
                    RemoteHostsList(i).client = Nothing
                    Try

                        SetSpeakerConnectEvent(host, instance, 0, RemoteHostsList(i).ipaddr)
                    Catch ex As Exception

                    End Try

                End If
            Next
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' In-process counterpart of Connect: the caller passes its own IFromSpeaker callback in
    ''' hostapi. On success it returns the new client ID as text, which the caller later passes to
    ''' DisconnectLocal. Otherwise it returns "Not Authorized", an explanatory message for an empty
    ''' user name, the exception text, or an empty string when hostapi is Nothing.
    ''' </summary>
    Public Function ConnectLocal(ByVal hostname As String, ByVal instance As String, ByVal ipaddr As String, ByVal user As String, ByVal pw As String, ByVal hostapi As IFromSpeaker) As String Implements ISpeechAPI.ConnectLocal
        Dim i As Integer
        Dim client As IFromSpeaker
        Dim NewHost As RemoteHost
        Dim DE As DictionaryEntry
        Dim tUser As Users
        Dim allow_con As Boolean = False

        Try

            If hostapi Is Nothing Then Return ""

            If String.IsNullOrEmpty(user) Then
                WriteMon("Error", "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified.")
                Return "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified."
            End If

            ' Credentials pass only when some UserList entry has exactly this user name and
            ' password and its Rights bitmask contains the USER_NORMAL or USER_ADMIN bit. An entry
            ' with the right password but neither bit set is rejected.
            For Each DE In UserList
                tUser = DE.Value
                If tUser.username = user And tUser.password = pw And ((tUser.Rights And USER_NORMAL) = USER_NORMAL Or (tUser.Rights And USER_ADMIN) = USER_ADMIN) Then
                    allow_con = True
                    Exit For
                End If
            Next

            ' With gNoPW192 set, a caller on the same subnet as gHostIP is admitted even if its
            ' credentials failed; the prefix length comes from gHostSubnetMask. Unlike Connect,
            ' this method does not consult the gWebSubnets list.
            If gNoPW192 Then
                If SameSubnet(gHostIP, NetMask2IPPrefix(gHostSubnetMask), ipaddr) Then allow_con = True
            End If

            If allow_con = False Then
                WriteMon("Warning", "Speaker host connection refused from " & ipaddr & " User: " & user & " User does not exist, does not have adequate rights, or the password is incorrect.")
                Return "Not Authorized"
            End If

            ' IDs come from the per-instance counter local_clientid, which starts at 10000. The
            ' first authorised local client gets 10000, the next 10001, and so on.
            NewHost = New RemoteHost
            NewHost.client = hostapi
            NewHost.clientID = local_clientid
            local_clientid += 1
            NewHost.ipaddr = ipaddr
            ' Names are stored upper-case so that later lookups can compare them with host.ToUpper
            ' and instance.ToUpper.
            NewHost.hostname = hostname.ToUpper
            NewHost.instance = instance.ToUpper

            ' A live slot with the same hostname, instance and IP address is removed first, so a
            ' reconnecting local client replaces its old entry instead of appearing twice. Its vr
            ' is shut down here because RemoveHost does not do that.
            For i = 0 To UBound(RemoteHostsList)
                If RemoteHostsList(i).valid Then
                    If RemoteHostsList(i).hostname.ToUpper = NewHost.hostname.ToUpper And RemoteHostsList(i).instance.ToUpper = NewHost.instance.ToUpper And RemoteHostsList(i).ipaddr = NewHost.ipaddr Then
                        RemoteHostsList(i).vr.Shutdown()
                        RemoveHost(RemoteHostsList(i).hostname, RemoteHostsList(i).instance)
                    End If
                End If
            Next

            ' allow_con is reused here as a "slot found" flag. Each pass takes the first free
            ' slot. If none is free, the array grows by one empty RemoteHost and the scan repeats.
            ' Example: with all 101 slots valid, UBound becomes 101 and the next pass reaches slot
            ' 101.
            Do

                allow_con = False

                For i = 0 To UBound(RemoteHostsList)
                    If RemoteHostsList(i).valid = False Then
                        RemoteHostsList(i).client = NewHost.client
                        RemoteHostsList(i).clientID = NewHost.clientID
                        RemoteHostsList(i).hostname = NewHost.hostname.Trim.ToUpper
                        RemoteHostsList(i).ipaddr = NewHost.ipaddr.Trim
                        RemoteHostsList(i).instance = NewHost.instance
                        ' The clsVR is keyed by the caller's original-case "hostname:instance",
                        ' such as "Kitchen:Default", while the slot holds the upper-case names.
                        ' valid is set only after vr is created and initialised, and every lookup
                        ' skips slots whose valid is False.
                        RemoteHostsList(i).vr = New clsVR(hostname & ":" & instance)

                        RemoteHostsList(i).vr.InitVoiceRec(hostname & ":" & instance)

                        RemoteHostsList(i).valid = True
                        allow_con = True
                        Exit For
                    End If
                Next

                If allow_con Then Exit Do

                'if we dont have any free entries add some  REDIM! 
                i = UBound(RemoteHostsList)
                ReDim Preserve RemoteHostsList(i + 1)
                RemoteHostsList(i + 1) = New RemoteHost

            Loop

            ' Stops the client-speech timer. Only SpeakFromClient turns it back on, so items
            ' already in ClientSpeechQ wait until the next SpeakFromClient call.
            ClientSpeechTimer.Enabled = False

            WriteMon("Speaker", "Speaker host added, Name: " & hostname & " Instance: " & instance & " IP address: " & NewHost.ipaddr)

            ' send host device update
            SetSpeakerConnectEvent(NewHost.hostname, NewHost.instance, 1, NewHost.ipaddr)

            Return NewHost.clientID.ToString

        Catch ex As Exception

            ' Any exception, for example from a Nothing hostname, is logged and its message is
            ' returned in place of a client ID.
            WriteMon("Error", "Speaker host attempted to connect: " & ex.Message)
            Return ex.Message

        End Try

    End Function
    ''' <summary>
    ''' Frees the slot for an ID that ConnectLocal returned; unknown IDs are ignored.
    ''' </summary>
    Public Sub DisconnectLocal(ByVal client_id As Long) Implements ISpeechAPI.DisconnectLocal

        Try

            RemoveHostByClientID(client_id)

        Catch ex2 As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Entry point for clients that connect through the remoting service. It validates the
    ''' caller-supplied IP text first, then the credentials, then the subnet rules. It then takes
    ''' the proxy and ID from the inherited CurrentClient and fills a slot the same way ConnectLocal
    ''' does. It returns an empty string on success and the refusal or error text otherwise.
    ''' </summary>
    Public Function Connect(ByVal hostname As String, ByVal instance As String, ByVal ipaddr As String, ByVal user As String, ByVal pw As String) As String Implements ISpeechAPI.Connect
        Dim i As Integer
        Dim client As IScsServiceClient
        Dim NewHost As RemoteHost
        Dim DE As DictionaryEntry
        Dim tUser As Users
        Dim allow_con As Boolean = False
        Dim IPA As System.Net.IPAddress = Nothing

        Try
            ' A Nothing address becomes an empty string, so TryParse fails cleanly and the message
            ' concatenation below still works.
            If ipaddr Is Nothing Then ipaddr = ""
            If Not System.Net.IPAddress.TryParse(ipaddr, IPA) Then
                WriteMon("Error", "A speaker client connection was attempted from an invalid IP address: " & ipaddr)
                Return "A speaker client connection was attempted from an invalid IP address: " & ipaddr
            End If

            If String.IsNullOrEmpty(user) Then
                WriteMon("Error", "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified.")
                Return "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified."
            End If

            For Each DE In UserList
                tUser = DE.Value
                If tUser.username = user And tUser.password = pw And ((tUser.Rights And USER_NORMAL) = USER_NORMAL Or (tUser.Rights And USER_ADMIN) = USER_ADMIN) Then
                    allow_con = True
                    Exit For
                End If
            Next

            ' With gNoPW192 set, the caller is admitted when it is on gHostIP's subnet. Otherwise
            ' it is admitted when it falls in any entry of the comma-separated gWebSubnets list.
            ' FixSubnet converts each entry, and its values at cSubNet_const and
            ' cNetworkPrefix_const are passed to SameSubnet. A match admits the caller even if its
            ' credentials failed. An exception here refuses the connection and returns its
            ' message.
            If gNoPW192 Then
                Try
                    Dim filterid As Short = 0
                    If Not SameSubnet(gHostIP, NetMask2IPPrefix(gHostSubnetMask), ipaddr) Then
                        If Not gWebSubnets Is Nothing Then
                            If gWebSubnets.Trim <> "" Then
                                Dim sSubNets() As String = Split(gWebSubnets, ",")
                                Dim xsubnet As Array
                                For filterid = 0 To UBound(sSubNets)
                                    xsubnet = FixSubnet(sSubNets(filterid))
                                    If SameSubnet(xsubnet(cFixSubnetEnums.cSubNet_const), xsubnet(cFixSubnetEnums.cNetworkPrefix_const), ipaddr) Then
                                        allow_con = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Else
                        allow_con = True
                    End If
                Catch ex As Exception
                    WriteMon("Error", "Error determining local subnet status of " & ipaddr & " in Speaker Connect, " & ex.Message)
                    Return "Error determining local subnet status of " & ipaddr & " in Speaker Connect, " & ex.Message
                End Try

            End If

            If allow_con = False Then 
                WriteMon("Warning", "Speaker host connection refused from " & ipaddr & " User: " & user & " User does not exist, does not have adequate rights, or the password is incorrect.")
                Return "Not Authorized"
            End If


            NewHost = New RemoteHost

            ' The proxy and ClientId come from the client whose Connect call is being served, so
            ' commands later reach that same client.
            client = CurrentClient

            NewHost.client = client.GetClientProxy(Of IFromSpeaker)()
            NewHost.clientID = client.ClientId
            ' Subscribing to Disconnected means a dropped link frees the slot through
            ' Client_Disconnected, which uses the same ClientId stored here.
            AddHandler client.Disconnected, AddressOf Client_Disconnected
            NewHost.ipaddr = ipaddr
            NewHost.hostname = hostname.ToUpper
            NewHost.instance = instance.ToUpper
            ' Unlike ConnectLocal, a live slot is replaced when hostname and instance match,
            ' whatever its IP address. The same name connecting from a new address therefore takes
            ' over the old entry.
            For i = 0 To UBound(RemoteHostsList)
                If RemoteHostsList(i).valid Then
                    If RemoteHostsList(i).hostname.ToUpper = NewHost.hostname.ToUpper And RemoteHostsList(i).instance.ToUpper = NewHost.instance.ToUpper Then
                        RemoteHostsList(i).vr.Shutdown()
                        RemoveHost(RemoteHostsList(i).hostname, RemoteHostsList(i).instance)
                    End If
                End If
            Next

            ' Same first-free-slot search and one-slot growth as in ConnectLocal.
            Do

                allow_con = False

                For i = 0 To UBound(RemoteHostsList)
                    If RemoteHostsList(i).valid = False Then
                        RemoteHostsList(i).client = NewHost.client
                        RemoteHostsList(i).clientID = NewHost.clientID
                        RemoteHostsList(i).hostname = NewHost.hostname.Trim.ToUpper
                        RemoteHostsList(i).ipaddr = NewHost.ipaddr.Trim
                        RemoteHostsList(i).instance = NewHost.instance

                        RemoteHostsList(i).vr = New clsVR(hostname & ":" & instance)
                        RemoteHostsList(i).vr.InitVoiceRec(hostname & ":" & instance)

                        RemoteHostsList(i).valid = True
                        allow_con = True
                        Exit For
                    End If
                Next

                If allow_con Then Exit Do

                'if we dont have any free entries add some  REDIM! 
                i = UBound(RemoteHostsList)
                ReDim Preserve RemoteHostsList(i + 1)
                RemoteHostsList(i + 1) = New RemoteHost

            Loop

            ClientSpeechTimer.Enabled = False

            WriteMon("Speaker", "Speaker host added, Name: " & hostname & " Instance: " & instance & " IP address: " & NewHost.ipaddr)


            ' send host device update
            SetSpeakerConnectEvent(NewHost.hostname, NewHost.instance, 1, NewHost.ipaddr)

        Catch ex As Exception

            WriteMon("Error", "Speaker host attempted to connect: " & ex.Message)
            Return ex.Message

        End Try

        ' Reached only after a successful connection, so an empty string means success.
        Return ""

    End Function

    ''' <summary>
    ''' Runs when a service client's link drops. sender is converted to IScsServiceClient, its slot
    ''' is freed, and the client is then told to disconnect. A sender of another type throws, and
    ''' that exception is only logged.
    ''' </summary>
    Private Sub Client_Disconnected(sender As Object, e As EventArgs)
        Dim icli As IScsServiceClient
        Try
            icli = sender
            RemoveHostByClientID(icli.ClientId)
            icli.Disconnect()
            icli = Nothing
        Catch ex As Exception
            WriteMon("Warning", "In detection of speaker client disconnect: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Matches hostname and instance case-insensitively among valid slots. An exception during the
    ''' scan yields True, so an unreadable state counts as connected.
    ''' </summary>
    Public Function IsHostConnected(ByVal host As String, ByVal instance As String) As Boolean Implements ISpeechAPI.IsHostConnected

        Dim i As Integer

        Try

            For i = 0 To UBound(RemoteHostsList)
                If RemoteHostsList(i).valid Then
                    If RemoteHostsList(i).hostname.ToLower = host.ToLower And RemoteHostsList(i).instance.ToLower = instance.ToLower Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception

            Return True 'if we had an error here we dont want to default to false, we'll just assume that we are connected
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Queues cmd_vr_changed for rh and waits up to SPEAKER_CLIENT_CALL_TIMEOUT for the worker to
    ''' call the client's VRChanged. An rh whose valid is False is ignored.
    ''' </summary>
    Public Sub VRChanged(ByVal rh As RemoteHost) Implements ISpeechAPI.VRChanged

        If rh.valid Then
            Try
                Dim cqi As New ClientQueueItem
                cqi.i_rh = rh
                cqi.i_cmd = ClientCommands.cmd_vr_changed
                ClientQueue.Enqueue(cqi)
                AREV_ClientCommand.Set()
                cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)

            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Function GetHostsList(ByVal host_instance As String) As Collection Implements ISpeechAPI.GetHostsList
        Dim L As New Collection
        Dim H As HostItem
        Dim S As String = ""
        Dim sa() As String

        Try

            Dim sarr() = Split(host_instance, ",")
            For Each S In sarr
                H = New HostItem
                If S <> "" Then
                    If InStr(S, ":") Then
                        sa = S.Split(":")
                        H.host = sa(0).Trim.ToUpper
                        H.instance = sa(1)

                        L.Add(H)

                    Else
                        H.host = S.Trim.ToUpper
                        H.instance = "*"
                        L.Add(H)
                    End If
                Else
                    H.host = "*"
                    H.instance = "*"
                    L.Add(H)
                End If

            Next

        Catch ex As Exception

            WriteMon("Error", "In GetHostList: " & ex.Message)

        End Try

        Return L


    End Function

    ''' <summary>
    ''' Shows the fan-out pattern most command methods below share. It parses host_instance,
    ''' resolves each item to live slots with GetRemoteHost, then queues one ClientQueueItem per
    ''' slot and waits for each in turn. A client named twice, as in "kitchen,kitchen:Default", gets
    ''' the command twice. Three unresponsive clients can block the caller for up to 60 s.
    ''' </summary>
    Public Sub SetSpeaker(ByVal speaker_name As String, ByVal host_instance As String) Implements ISpeechAPI.SetSpeaker
        Dim L As Collection
        Dim RH As RemoteHost
        Dim H As HostItem
        L = GetHostsList(host_instance)

        For Each H In L
            For Each RH In GetRemoteHost(H.host, H.instance)
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = RH
                    cqi.i_txt = speaker_name
                    cqi.i_cmd = ClientCommands.cmd_set_speaker
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception

                End Try
            Next
        Next


    End Sub

    ''' <summary>
    ''' Returns the value from the last client processed. A client that times out leaves
    ''' result_integer at 0, and with no matching client the result is also 0.
    ''' </summary>
    Public Function SetSpeakingSpeed(ByVal speed As Integer, ByVal host_instance As String) As Integer Implements ISpeechAPI.SetSpeakingSpeed
        Dim L As Collection
        Dim RH As RemoteHost
        Dim H As HostItem
        L = GetHostsList(host_instance)
        Dim return_val As Integer

        For Each H In L
            For Each RH In GetRemoteHost(H.host, H.instance)
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = RH
                    cqi.i_integer = speed
                    cqi.i_cmd = ClientCommands.cmd_set_speaking_speed
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    return_val = cqi.result_integer
                Catch ex As Exception

                End Try
            Next
        Next

        Return return_val

    End Function

    ''' <summary>
    ''' Same pattern with no payload; the worker calls PauseAudio on each client.
    ''' </summary>
    Public Sub PauseAudio(ByVal host_instance As String) Implements ISpeechAPI.PauseAudio
        Dim L As Collection
        Dim RH As RemoteHost
        Dim H As HostItem
        L = GetHostsList(host_instance)


        For Each H In L
            For Each RH In GetRemoteHost(H.host, H.instance)
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = RH
                    cqi.i_cmd = ClientCommands.cmd_pause_audio
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception

                End Try
            Next
        Next

    End Sub
    ''' <summary>
    ''' Counterpart of PauseAudio, dispatched as cmd_unpause_audio.
    ''' </summary>
    Public Sub UnPauseAudio(ByVal host_instance As String) Implements ISpeechAPI.UnPauseAudio
        Dim L As Collection
        Dim RH As RemoteHost
        Dim H As HostItem
        L = GetHostsList(host_instance)


        For Each H In L
            For Each RH In GetRemoteHost(H.host, H.instance)
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = RH
                    cqi.i_cmd = ClientCommands.cmd_unpause_audio
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception

                End Try
            Next
        Next

    End Sub


    ''' <summary>
    ''' Same pattern as PauseAudio, dispatched as cmd_mute_audio.
    ''' </summary>
    Public Sub MuteAudio(ByVal host_instance As String) Implements ISpeechAPI.MuteAudio
        Dim L As Collection
        Dim RH As RemoteHost
        Dim H As HostItem
        L = GetHostsList(host_instance)


        For Each H In L
            For Each RH In GetRemoteHost(H.host, H.instance)
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = RH
                    cqi.i_cmd = ClientCommands.cmd_mute_audio
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception

                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' Same pattern, dispatched as cmd_unmute_audio.
    ''' </summary>
    Public Sub UnMuteAudio(ByVal host_instance As String) Implements ISpeechAPI.UnMuteAudio
        Dim L As Collection
        Dim RH As RemoteHost
        Dim H As HostItem
        L = GetHostsList(host_instance)


        For Each H In L
            For Each RH In GetRemoteHost(H.host, H.instance)
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = RH
                    cqi.i_cmd = ClientCommands.cmd_unmute_audio
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception

                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' The state text is handed unchanged to each client's SetVRState.
    ''' </summary>
    Public Sub SetVRState(ByVal state As String, ByVal host_instance As String) Implements ISpeechAPI.SetVRState
        Dim L As Collection
        Dim RH As RemoteHost
        Dim H As HostItem
        L = GetHostsList(host_instance)


        For Each H In L
            For Each RH In GetRemoteHost(H.host, H.instance)
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = RH
                    cqi.i_txt = state
                    cqi.i_cmd = ClientCommands.cmd_set_vr_state
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception

                End Try
            Next
        Next
    End Sub


    ''' <summary>
    ''' Returns every valid slot that matches one host and instance pair. "localhost" in any case
    ''' stands for gThisHostName. A host matches by upper-case hostname or by exact IP text, an
    ''' instance matches after upper-casing, and "*" in either position matches anything. Example:
    ''' ("Kitchen", "*") returns every valid KITCHEN slot, and ("*", "default") returns the DEFAULT
    ''' instance on every host.
    ''' </summary>
    Public Function GetRemoteHost(ByVal host As String, ByVal instance As String) As Collection

        Dim i As Integer
        Dim c As New Collection
        Dim p As RemoteHost
        Dim gotone As Boolean

        If LCase(host) = "localhost" Then host = gThisHostName

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    gotone = False
                    ' The four tests only ever set gotone and never clear it, so a slot that
                    ' passes any of them is added exactly once.
                    If host = "*" And instance = "*" Then gotone = True
                    If host = "*" And p.instance = instance.ToUpper Then gotone = True
                    If (p.hostname = host.ToUpper Or p.ipaddr = host) And instance = "*" Then gotone = True
                    If (p.hostname = host.ToUpper Or p.ipaddr = host) And p.instance = instance.ToUpper Then gotone = True
                    If gotone Then c.Add(p)
                End If
            Catch ex As Exception

            End Try

        Next

        GetRemoteHost = c

    End Function

    ''' <summary>
    ''' Queues the text and target list and starts a 10 ms timer that passes the text to
    ''' hsiface.Speak. The client's call therefore returns without waiting for the speech.
    ''' </summary>
    Public Sub SpeakFromClient(ByVal txt As String, ByVal host As String) Implements ISpeechAPI.SpeakFromClient
        Dim k As New ClientSpeechItem

        k.txt = txt
        k.host = host
        ClientSpeechQ.Enqueue(k)
        ClientSpeechTimer.Interval = 10
        ClientSpeechTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' Targets host_Specified, or gDefaultSpeakerClients when that is blank, and queues one command
    ''' per matching client: a message, text to speak, or a wave file. When wait is set it blocks up
    ''' to 60 s per client, one client after another. The result reflects the last client handled.
    ''' When no client matches, Speak is never assigned and returns the enum's default value. fsize
    ''' is used only for wave files.
    ''' </summary>
    Public Function Speak(ByVal txt As String, ByVal wait As Boolean, ByVal host_Specified As String, ByVal mtype As speak_type_values, ByVal showballoon As Boolean, Optional ByVal fsize As Integer = 0) As speak_error_values Implements ISpeechAPI.Speak
        Dim L As Collection = Nothing
        Dim RH As RemoteHost
        Dim H As HostItem
        Dim Lx As Collection

        Dim testall As Boolean = False

        Try

            ' Both strings are normalised to "" so that the Trim calls below never run on Nothing.
            If String.IsNullOrEmpty(gDefaultSpeakerClients) Then gDefaultSpeakerClients = ""

            If String.IsNullOrEmpty(host_Specified) Then host_Specified = ""

            If host_Specified.Trim <> "" Then
                L = GetHostsList(host_Specified)
            Else
                L = GetHostsList(gDefaultSpeakerClients)
            End If

        Catch ex As Exception

            ' After a failure here L stays Nothing, so L.Count below throws and the outer handler
            ' returns SPEAK_SPEAK_FAILED.
            WriteMon("Error", "In REMSpeech Speak, host list processing: " & ex.Message)
            Speak = speak_error_values.SPEAK_SPEAK_FAILED

        End Try

        ' Added a loop here so if the speak specifies a remote HOST and the remote Instance is set to * we will send speech down all the clients..


        Dim goodone As Boolean

        Try
            testall = True
            If L.Count = 1 Then
                H = CType(L(1), HostItem)
                If H.host.Trim = "*" And H.instance.Trim = "*" Then testall = False
            End If
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)

                For Each RH In Lx

                    Try
                        goodone = False
                        If testall Then
                            If H.host.Trim = "*" And H.instance.Trim = "*" Then
                                goodone = True
                            ElseIf H.host.Trim = "*" Then
                                If H.instance.Trim.ToLower = RH.instance.Trim.ToLower Then
                                    goodone = True
                                End If
                            ElseIf H.instance.Trim = "*" Then
                                If H.host.Trim.ToLower = RH.hostname.Trim.ToLower Then
                                    goodone = True
                                End If
                            Else
                                If H.host.Trim.ToLower = RH.hostname.Trim.ToLower Then
                                    If H.instance.Trim.ToLower = RH.instance.Trim.ToLower Then
                                        goodone = True
                                    End If
                                End If
                            End If
                        Else
                            goodone = True
                        End If

                        If Not goodone Then Continue For

                        Select Case mtype
                            Case speak_type_values.SPEAK_TYPE_MESSAGE
                                Dim cqi As New ClientQueueItem
                                cqi.i_rh = RH
                                cqi.i_txt = txt
                                cqi.i_boolean = showballoon
                                cqi.i_cmd = ClientCommands.cmd_send_message
                                ClientQueue.Enqueue(cqi)
                                AREV_ClientCommand.Set()
                                If wait Then
                                    ' Waits 60 000 ms rather than SPEAKER_CLIENT_CALL_TIMEOUT, and
                                    ' only when wait is set; otherwise the loop moves on as soon
                                    ' as the item is queued.
                                    cqi.MREV_CommandCompleted.WaitOne(60000, False)
                                End If
                            Case speak_type_values.SPEAK_TYPE_TTS

                                ' SpeakingCount is raised before queuing, so IsSpeaking reports
                                ' busy straight away. It is lowered later by SpeakDone or WaveDone
                                ' from the client, by IsSpeaking when the client reports idle, or
                                ' by the rollback below. Setting LastBusyCheck to Now delays the
                                ' first IsSpeaking probe by about 2 s.
                                SyncLock RH.Lock
                                    RH.SpeakingCount += 1
                                    RH.LastBusyCheck = Now()
                                End SyncLock
                                ' The second argument of SetAudioEvent is 0 for speech and 100 for
                                ' wave files everywhere in this class; the busy-off calls use the
                                ' same values.
                                SetAudioEvent(True, 0, RH.hostname, RH.instance)

                                Dim cqi As New ClientQueueItem
                                cqi.i_rh = RH
                                cqi.i_cmd = ClientCommands.cmd_speak
                                cqi.i_txt = txt
                                ClientQueue.Enqueue(cqi)
                                AREV_ClientCommand.Set()
                                If wait Then
                                    cqi.MREV_CommandCompleted.WaitOne(60000, False)
                                End If

                            Case speak_type_values.SPEAK_TYPE_WAV

                                SyncLock RH.Lock
                                    RH.SpeakingCount += 1
                                    RH.LastBusyCheck = Now()
                                End SyncLock

                                SetAudioEvent(True, 100, RH.hostname, RH.instance)

                                Dim cqi As New ClientQueueItem
                                cqi.i_rh = RH
                                cqi.i_cmd = ClientCommands.cmd_wave

                                Dim tt As String = txt

                                ' A path under the program folder is sent relative to it, with one
                                ' leading slash removed. Example: if FixPath(gExePath) is
                                ' "C:\App", then "C:\App\wave\bell.wav" is sent as
                                ' "wave\bell.wav". Any other path is sent unchanged.
                                If tt.StartsWith(FixPath(gExePath)) Then
                                    tt = tt.Replace(FixPath(gExePath), "")
                                    If tt.StartsWith("\") Or tt.StartsWith("/") Then
                                        tt = tt.Substring(1)
                                    End If
                                End If
                                cqi.i_txt = tt

                                cqi.i_integer = fsize

                                ClientQueue.Enqueue(cqi)
                                AREV_ClientCommand.Set()
                                If wait Then
                                    cqi.MREV_CommandCompleted.WaitOne(60000, False)
                                End If

                        End Select
                        ' Overwritten for each client, so a failure on an earlier client followed
                        ' by a success on a later one still returns SPEAK_SPEAK_OK.
                        Speak = speak_error_values.SPEAK_SPEAK_OK
                    Catch ex As Exception
                        WriteMon("Error", "In REMSpeech Speak: " & ex.Message)
                        ' Undoes the count increase and busy event made above for speech and wave
                        ' commands; a message command changed no count, so nothing is undone for
                        ' it.
                        If mtype = speak_type_values.SPEAK_TYPE_TTS Then
                            RH.SpeakingCount -= 1
                            SetAudioEvent(False, 0, RH.hostname, RH.instance)
                        ElseIf mtype = speak_type_values.SPEAK_TYPE_WAV Then
                            RH.SpeakingCount -= 1
                            SetAudioEvent(False, 100, RH.hostname, RH.instance)
                        End If
                        Speak = speak_error_values.SPEAK_SPEAK_FAILED
                    End Try
                Next
            Next


        Catch ex As Exception

            WriteMon("Error", "In REMSpeech Speak, Client Processing: " & ex.Message)
            Return speak_error_values.SPEAK_SPEAK_FAILED

        End Try

    End Function

    ''' <summary>
    ''' A client calls this when a wave file finishes. For the first valid slot matching host and
    ''' instance case-insensitively, it turns the wave busy event (100) off and removes one item
    ''' from SpeakingCount, never going below 0.
    ''' </summary>
    Public Sub WaveDone(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.WaveDone

        Dim i As Integer
        Dim p As RemoteHost

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname.ToLower = host.ToLower And p.instance.ToLower = instance.ToLower Then
                        SetAudioEvent(False, 100, p.hostname, p.instance)

                        SyncLock p.Lock
                            If p.SpeakingCount > 0 Then
                                p.SpeakingCount -= 1
                            End If
                        End SyncLock
                        Exit For
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Clears all pending speech for the first matching slot, with one busy-off event (0) and one
    ''' decrement per counted item. Example: SpeakingCount 3 gives three SetAudioEvent(False, 0,
    ''' ...) calls and ends at 0. A count of 0 does nothing.
    ''' </summary>
    Public Sub SpeakDone(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SpeakDone

        Dim i As Integer
        Dim p As RemoteHost

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname.ToLower = host.ToLower And p.instance.ToLower = instance.ToLower Then
                        SyncLock p.Lock
                            If p.SpeakingCount > 0 Then
                                ' need to account for the last phrase in the speaking count
                                Do
                                    SetAudioEvent(False, 0, p.hostname, p.instance)
                                    If p.SpeakingCount > 0 Then p.SpeakingCount -= 1
                                Loop Until p.SpeakingCount <= 0
                            End If
                        End SyncLock

                        Exit For
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Returns True as soon as any targeted client has a SpeakingCount above 0, but checks with
    ''' that client itself at most about every 2 s. When the last check is more than 2 s old
    ''' (DateDiff counts whole-second boundaries), the worker asks the client IsBusy. An idle answer
    ''' clears the count and returns False at once, without looking at further clients. With no busy
    ''' client, or on an error, the result is False.
    ''' </summary>
    Public Function IsSpeaking(ByVal host As String) As Boolean Implements ISpeechAPI.IsSpeaking

        Dim H As HostItem
        Dim Lx As Collection
        Dim RH As RemoteHost

        Try

            Lx = GetHostsList(host)
            For Each H In Lx

                For Each RH In GetRemoteHost(H.host, H.instance)

                    If RH.SpeakingCount > 0 Then
                        If DateDiff(DateInterval.Second, RH.LastBusyCheck, Now) > 2 Then
                            RH.LastBusyCheck = Now()
                            ' we have an active host that is reporting speaking status active, lets check with the actual host to see if it is REALLY active
                            Dim cqi As New ClientQueueItem
                            cqi.i_rh = RH
                            cqi.i_cmd = ClientCommands.cmd_is_busy
                            ClientQueue.Enqueue(cqi)
                            AREV_ClientCommand.Set()
                            cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                            ' A timed-out probe leaves result_boolean False and is handled like an
                            ' idle answer. Example: a count of 2 produces two off events, a count
                            ' of 0, and a False result.
                            If Not cqi.result_boolean Then
                                ' stopped speaking without telling us .. so clear the status
                                Do
                                    SetAudioEvent(False, 0, RH.hostname, RH.instance)
                                    RH.SpeakingCount -= 1
                                Loop Until RH.SpeakingCount <= 0
                                Return False

                            Else
                                ' Moving LastBusyCheck 10 s into the past makes the next call
                                ' probe the client again, instead of trusting the count for
                                ' another 2 s.
                                RH.LastBusyCheck = Now.AddSeconds(-10)
                                Return True
                            End If

                        Else
                            ' The client was checked within the last 2 s, so the count is trusted
                            ' without a probe.
                            Return True
                        End If
                    End If
                Next
            Next

        Catch ex As Exception
            WriteMon("Error", "In IsSpeaking: " & ex.Message)
        End Try


        Return False

    End Function

    ''' <summary>
    ''' Queues cmd_stop_speaking for every target without waiting, so this returns before the
    ''' clients are told. The worker still handles the items in queue order.
    ''' </summary>
    Public Sub StopSpeaking(ByVal host_instance As String) Implements ISpeechAPI.StopSpeaking
        Dim L As Collection
        Dim H As HostItem
        L = GetHostsList(host_instance)
        Dim RH As RemoteHost

        For Each H In L
            For Each RH In GetRemoteHost(H.host, H.instance)

                Try

                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = RH
                    cqi.i_cmd = ClientCommands.cmd_stop_speaking
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()

                Catch ex As Exception

                End Try

            Next
        Next
    End Sub


    ''' <summary>
    ''' This method and the recognition methods below find the slot by exact equality between the
    ''' stored upper-case names and the upper-cased arguments. They call its clsVR directly on the
    ''' caller's thread instead of through ClientQueue. This one returns the menu from the first
    ''' match, or an empty string when nothing matches or every attempt throws.
    ''' </summary>
    Public Function GetAttentionMenu(ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.GetAttentionMenu
        Dim i As Integer
        Dim p As RemoteHost

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname = host.ToUpper And p.instance = instance.ToUpper Then
                        Return p.vr.BuildAttentionMenu
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Forwards the four words to the first matching slot's clsVR and returns its result, or an
    ''' empty string when no slot matches.
    ''' </summary>
    Public Function CreateGrammar(ByVal host As String, ByVal instance As String, ByVal AttentionWord As String, ByVal YesWord As String, ByVal NoWord As String, ByVal IgnoreWord As String) As String Implements ISpeechAPI.CreateGrammar
        Dim i As Integer
        Dim p As RemoteHost

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname = host.ToUpper And p.instance = instance.ToUpper Then
                        Return p.vr.CreateGrammar(AttentionWord, YesWord, NoWord, IgnoreWord)
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Sets vr.mDoIt to False on every matching slot; the scan does not stop at the first one.
    ''' </summary>
    Public Sub Reset_mDoIt(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.Reset_mDoIt
        Dim i As Integer
        Dim p As RemoteHost

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname = host.ToUpper And p.instance = instance.ToUpper Then
                        p.vr.mDoIt = False
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Returns the first matching slot's GetCommandMenuData, or an empty string.
    ''' </summary>
    Public Function GetCommandMenu(ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.GetCommandMenu
        Dim i As Integer
        Dim p As RemoteHost
        Dim t As String = ""

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname = host.ToUpper And p.instance = instance.ToUpper Then
                        t = p.vr.GetCommandMenuData
                        Exit For
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        Return t

    End Function

    ''' <summary>
    ''' Hands all four phrase strings to the first matching slot's clsVR; no match does nothing.
    ''' </summary>
    Public Sub SetAttentionPhrases(ByVal attstr As String, ByVal attackstr As String, ByVal ignorestr As String, ByVal ignoreackstr As String, ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SetAttentionPhrases
        Dim i As Integer
        Dim p As RemoteHost

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname = host.ToUpper And p.instance = instance.ToUpper Then
                        p.vr.SetAttentionPhrases(attstr, attackstr, ignorestr, ignoreackstr)
                        Exit For
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' host and instance go to the vr in the caller's casing, not in the stored upper-case form.
    ''' </summary>
    Public Sub SetLastVR(ByVal raw_phrase As String, ByVal parsed_phrase As String, ByVal id As Integer, ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SetLastVR
        Dim i As Integer
        Dim p As RemoteHost

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname = host.ToUpper And p.instance = instance.ToUpper Then
                        p.vr.SetLastVR(raw_phrase, parsed_phrase, id, host, instance)
                        Exit For
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' The vr receives its source as "host:instance" built from the arguments in their original
    ''' case, such as "kitchen:default". That can differ in case from the key the vr was created
    ''' with. Returns an empty string when no slot matches.
    ''' </summary>
    Public Function Recognize(ByVal raw_phrase As String, ByVal parsed_phrase As String, ByVal id As Integer, ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.Recognize
        Dim i As Integer
        Dim p As RemoteHost

        Dim t As String = ""
        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname = host.ToUpper And p.instance = instance.ToUpper Then
                        t = p.vr.Recognize(raw_phrase, parsed_phrase, id, host & ":" & instance)
                        Exit For
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        Return t

    End Function


    ''' <summary>
    ''' Uses fname as a full path when it exists (tested after trimming and FixPath), and otherwise
    ''' looks under gExePath\wave. A missing file makes FileDateTime throw. The exception is
    ''' swallowed and the function returns Date's default value, Date.MinValue.
    ''' </summary>
    Public Function GetFileDate(ByVal fname As String) As Date Implements ISpeechAPI.GetFileDate

        Dim tstr As String = ""
        Dim tfname As String = ""

        If IO.File.Exists(FixPath(fname.Trim)) Then
            tfname = fname
        Else
            tfname = gExePath & "\wave\" & fname
        End If

        Try
            Return FileDateTime(tfname)
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns fsize bytes starting at the 1-based position start as a string. Code page 1252 gives
    ''' one character per byte, so callers can read a file piece by piece. The whole file is read on
    ''' every call. Example: start 1 with fsize 4096 returns bytes 0 to 4095.
    ''' </summary>
    Public Function GetFilePart(ByVal fname As String, ByVal start As System.Int32, ByVal fsize As System.Int32) As String Implements ISpeechAPI.GetFilePart
        Dim tfile As System.Int32
        Dim bytdata As Byte() = Nothing
        Dim tstr As String = ""
        tfile = FreeFile()


        tstr = GetWaveFilePath(fname)


        Try

            bytdata = System.IO.File.ReadAllBytes(tstr)
            ' fsize 0 gives an empty array and an empty string. A start of 0, a range past the end
            ' of the file, or an unreadable path throws, and the method returns an empty string.
            Dim returnData(fsize - 1) As Byte
            Array.Copy(bytdata, (start - 1), returnData, 0, fsize)
            Return System.Text.Encoding.GetEncoding(1252).GetString(returnData)
        Catch ex As Exception

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Sends the file name and its size to every targeted client, waiting up to 20 s for each.
    ''' FileLen throws for a missing file and the outer handler logs it, so a size of 0 here means
    ''' an empty file.
    ''' </summary>
    Public Sub MEDIAPlay(ByVal filename As String, ByVal host_instance As String) Implements ISpeechAPI.MEDIAPlay

        Dim L As Collection
        Dim H As HostItem
        Dim fsize As Integer
        Dim Lx As Collection
        Dim RH As RemoteHost


        Try
            fsize = FileLen(filename)

            If fsize = 0 Then
                WriteMon("Error", "File not found or file is 0 length in Media Play: " & filename)
                Exit Sub
            End If

            If Not My.Computer.FileSystem.FileExists(filename) Then
                WriteMon("Error", "MEDIAPlay cannot find file " & filename)
                Exit Sub
            End If


            L = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)

                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_txt = filename
                        cqi.i_integer = fsize
                        cqi.i_cmd = ClientCommands.cmd_media_play
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception

            WriteMon("Error", "Playing media on Media Player, " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' operation goes in i_integer and p in i_txt. The result comes from the last client processed
    ''' and is empty if none matched or the last one timed out.
    ''' </summary>
    Public Function MEDIAFunction(ByVal operation As media_operation_values, ByVal p As String, ByVal host_instance As String) As String Implements ISpeechAPI.MEDIAFunction
        Dim L As Collection
        Dim RH As RemoteHost
        Dim H As HostItem
        Dim Lx As Collection
        Dim res As String = ""

        Try

            L = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)

                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_integer = operation
                        cqi.i_txt = p
                        cqi.i_cmd = ClientCommands.cmd_media_function
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        res = cqi.result_string
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception

            WriteMon("Error", "Executing Media Player function" & ex.Message)
            Return ""

        End Try

        Return res

    End Function


    ''' <summary>
    ''' Asks only the first client resolved from host_instance and returns its reply; later targets
    ''' are never asked. A timeout returns 0. With no match or an outer error the function ends
    ''' without a Return, so it also yields 0.
    ''' </summary>
    Public Function GetVolume(ByVal host_instance As String) As Integer Implements ISpeechAPI.GetVolume

        Try
            Dim H As HostItem
            Dim Lx As Collection
            Dim RH As RemoteHost

            Dim L As Collection = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)
                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_get_volume
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_integer
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception
            WriteMon("Error", "Executing GetVolume function" & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Same first-client-only query as GetVolume; no match, a timeout or an error gives False.
    ''' </summary>
    Public Function GetMuteStatus(ByVal host_instance As String) As Boolean Implements ISpeechAPI.GetMuteStatus

        Try
            Dim H As HostItem
            Dim Lx As Collection
            Dim RH As RemoteHost

            Dim L As Collection = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)
                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_get_mute_status
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_boolean
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception
            WriteMon("Error", "Executing GetMuteStatus function" & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Same first-client-only query; no match, a timeout or an error gives False.
    ''' </summary>
    Public Function GetListenStatus(ByVal host_instance As String) As Boolean Implements ISpeechAPI.GetListenStatus

        Try
            Dim H As HostItem
            Dim Lx As Collection
            Dim RH As RemoteHost
            Dim L As Collection = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)
                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_get_listen_status
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_boolean
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception
            WriteMon("Error", "Executing GetListenStatus function" & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Same first-client-only query; no match, a timeout or an error gives 0.
    ''' </summary>
    Public Function GetPauseStatus(ByVal host_instance As String) As Integer Implements ISpeechAPI.GetPauseStatus

        Try
            Dim H As HostItem
            Dim Lx As Collection
            Dim RH As RemoteHost

            Dim L As Collection = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)
                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_get_pause_status
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_integer
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception
            WriteMon("Error", "Executing GetPauseStatus function" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same first-client-only query; a timeout gives the item's initial "", and no match or an
    ''' error returns "".
    ''' </summary>
    Public Function GetVoiceName(ByVal host_instance As String) As String Implements ISpeechAPI.GetVoiceName

        Try
            Dim H As HostItem
            Dim Lx As Collection
            Dim RH As RemoteHost


            Dim L As Collection = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)
                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_get_voice_name
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_string
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception
            WriteMon("Error", "Executing GetVoiceName function" & ex.Message)
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' vol is passed to every targeted client as given, with no range check here.
    ''' </summary>
    Public Sub SetVolume(ByVal vol As Integer, ByVal host_instance As String) Implements ISpeechAPI.SetVolume

        Try
            Dim L As Collection
            Dim RH As RemoteHost
            Dim H As HostItem
            Dim Lx As Collection

            L = GetHostsList(host_instance)


            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)

                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_set_volume
                        cqi.i_integer = vol
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception

            WriteMon("Error", "Executing SetVolume function" & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Dispatched by the worker as the client's StartListen.
    ''' </summary>
    Public Sub StartListening(ByVal host_instance As String) Implements ISpeechAPI.StartListening
        Try
            Dim L As Collection
            Dim RH As RemoteHost
            Dim H As HostItem
            Dim Lx As Collection

            L = GetHostsList(host_instance)
            For Each H In L

                Lx = GetRemoteHost(H.host, H.instance)

                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_start_listening
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception

            WriteMon("Error", "Executing Startlistening function" & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Dispatched by the worker as the client's StopListen.
    ''' </summary>
    Public Sub StopListening(ByVal host_instance As String) Implements ISpeechAPI.StopListening
        Try

            Dim L As Collection
            Dim RH As RemoteHost
            Dim H As HostItem
            Dim Lx As Collection

            L = GetHostsList(host_instance)
            For Each H In L

                Lx = GetRemoteHost(H.host, H.instance)

                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_stop_listening
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception

            WriteMon("Error", "Executing StopListening function" & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Sends the voice only to the first resolved client. It returns 1 once that call has been
    ''' waited for, even after a timeout, and ignores the client's own reply in result_integer. An
    ''' outer error returns 0, and with no match the function ends with the default 0.
    ''' </summary>
    Public Function SetVoice(ByVal voice As String, ByVal host_instance As String) As Integer Implements ISpeechAPI.SetVoice
        Try
            Dim H As HostItem
            Dim Lx As Collection
            Dim RH As RemoteHost

            Dim L As Collection = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)
                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_txt = voice
                        cqi.i_cmd = ClientCommands.cmd_set_voice
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return 1
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception

            WriteMon("Error", "Executing SetVoice function" & ex.Message)
            Return 0
        End Try


    End Function
    ''' <summary>
    ''' Sends mode to every target. The function has no Return, so callers always get 0.
    ''' </summary>
    Public Function SetListenMode(ByVal mode As Integer, ByVal host_instance As String) As Integer Implements ISpeechAPI.SetListenMode
        Try

            Dim L As Collection
            Dim RH As RemoteHost
            Dim H As HostItem
            Dim Lx As Collection

            L = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)
                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_integer = mode
                        cqi.i_cmd = ClientCommands.cmd_set_listen_mode
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception

            WriteMon("Error", "Executing SetListenMode function" & ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Same first-client-only query; no match, a timeout or an error gives 0.
    ''' </summary>
    Public Function GetListenMode(ByVal host_instance As String) As Integer Implements ISpeechAPI.GetListenMode

        Try
            Dim H As HostItem
            Dim Lx As Collection
            Dim RH As RemoteHost

            Dim L As Collection = GetHostsList(host_instance)
            For Each H In L
                Lx = GetRemoteHost(H.host, H.instance)
                For Each RH In Lx
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = RH
                        cqi.i_cmd = ClientCommands.cmd_get_listen_mode
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_integer
                    Catch ex As Exception

                    End Try
                Next
            Next

        Catch ex As Exception
            WriteMon("Error", "Executing GetListenMode function" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' One request for the worker thread. The requester fills i_rh, i_cmd and whatever inputs the
    ''' command needs, then reads the matching result field once MREV_CommandCompleted is set. A
    ''' wait that times out leaves the results at their initial values: "", False and 0.
    ''' </summary>
    Private Class ClientQueueItem
        Public MREV_CommandCompleted As New System.Threading.ManualResetEvent(False)
        Public i_rh As RemoteHost
        Public i_cmd As ClientCommands
        Public i_txt As String = ""
        Public i_integer As Integer
        Public i_boolean As Boolean
        Public result_string As String = ""
        Public result_boolean As Boolean
        Public result_integer As Integer

    End Class
    ''' <summary>
    ''' Holds text and a target list in ClientSpeechQ between SpeakFromClient and the timer handler.
    ''' </summary>
    Private Class ClientSpeechItem
        Public txt As String
        Public host As String
    End Class
    ''' <summary>
    ''' Selects which proxy method ClientThreadProc calls. The enum is private, so its numbers
    ''' matter only inside this class.
    ''' </summary>
    Private Enum ClientCommands

        cmd_speak = 1
        cmd_wave = 2
        cmd_vr_changed = 3
        cmd_set_speaker = 4
        cmd_pause_audio = 5
        cmd_unpause_audio = 6
        cmd_mute_audio = 7
        cmd_unmute_audio = 8
        cmd_set_vr_state = 9
        cmd_send_message = 10
        cmd_is_busy = 11
        cmd_media_play = 12
        cmd_media_function = 13
        cmd_stop_speaking = 14
        cmd_get_volume = 15
        cmd_get_mute_status = 16
        cmd_get_listen_status = 17
        cmd_get_pause_status = 18
        cmd_get_voice_name = 19
        cmd_set_volume = 20
        cmd_start_listening = 21
        cmd_stop_listening = 22
        cmd_set_voice = 23
        cmd_set_listen_mode = 24
        cmd_get_listen_mode = 25
        cmd_set_speaking_speed = 26

    End Enum

    ''' <summary>
    ''' The only code that calls client proxy methods; New creates and starts it.
    ''' </summary>
    Private ClientThread As Threading.Thread
    ''' <summary>
    ''' Auto-reset: several Set calls before the worker wakes collapse into one wake-up. That loses
    ''' nothing, because the worker drains the whole queue each time it wakes.
    ''' </summary>
    Private AREV_ClientCommand As New Threading.AutoResetEvent(False)
    ''' <summary>
    ''' All access goes through this synchronized wrapper around ClientQueue_real, created in New,
    ''' so many caller threads can enqueue while the worker dequeues.
    ''' </summary>
    Dim ClientQueue As Queue
    Dim ClientQueue_real As New Queue
    ''' <summary>
    ''' Time in milliseconds that most callers wait for a queued command before they carry on; Speak
    ''' with wait set uses 60 000 ms instead.
    ''' </summary>
    Private Const SPEAKER_CLIENT_CALL_TIMEOUT As Integer = 20000

    ''' <summary>
    ''' Hands ClientSpeechQ items to hsiface.Speak one per tick. As a System.Timers.Timer it raises
    ''' Elapsed on a thread-pool thread.
    ''' </summary>
    Private WithEvents ClientSpeechTimer As System.Timers.Timer = New System.Timers.Timer

    ''' <summary>
    ''' Belongs to each instance, unlike the shared RemoteHostsList, and only ConnectLocal draws IDs
    ''' from it.
    ''' </summary>
    Private local_clientid As Long = 10000
    ''' <summary>
    ''' Wraps the queue, fills every slot of the shared RemoteHostsList with a new RemoteHost, and
    ''' starts the worker. Because the list is shared, constructing another instance replaces all
    ''' existing slots, including connected ones.
    ''' </summary>
    Public Sub New()

        Dim i As Integer

        ClientQueue = Queue.Synchronized(ClientQueue_real)

        For i = 0 To UBound(RemoteHostsList)
            RemoteHostsList(i) = New RemoteHost
        Next

        ClientThread = New Threading.Thread(AddressOf ClientThreadProc)
        ClientThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Speech Queue"
        ClientThread.Start()

    End Sub

    ''' <summary>
    ''' Loops for the life of the process. It wakes on AREV_ClientCommand, or after 500 ms without
    ''' one, and then drains ClientQueue one item at a time. For each item it makes the proxy call,
    ''' stores the result, and sets MREV_CommandCompleted after either a successful or a failed
    ''' call, which releases the waiting caller.
    ''' </summary>
    Private Sub ClientThreadProc()

        Do

            ' The 500 ms timeout means a queued item is still picked up within half a second even
            ' if its Set was absorbed by an earlier wake-up.
            AREV_ClientCommand.WaitOne(500, False)

            Do

                ' Count is checked before Dequeue because Dequeue on an empty queue throws. Only
                ' this thread dequeues, so the item cannot disappear in between.
                If ClientQueue.Count > 0 Then

                    Dim cqi As ClientQueueItem = ClientQueue.Dequeue
                    Try

                        ' If the slot's client was cleared after the item was queued, for example
                        ' by RemoveHost, the slot is freed by ID and the caller released at once
                        ' with default results.
                        If cqi.i_rh.client Is Nothing Then
                            RemoveHostByClientID(cqi.i_rh.clientID)
                            cqi.MREV_CommandCompleted.Set()

                        Else
                            Try

                                Select Case cqi.i_cmd
                                    Case ClientCommands.cmd_speak
                                        cqi.i_rh.client.SpeakText(cqi.i_txt, False)
                                    Case ClientCommands.cmd_wave

                                        cqi.i_rh.client.PlayWaveFile(cqi.i_txt, cqi.i_integer)

                                    Case ClientCommands.cmd_vr_changed

                                        cqi.i_rh.client.VRChanged()

                                    Case ClientCommands.cmd_set_speaker

                                        cqi.i_rh.client.SetSpeaker(cqi.i_txt)


                                    Case ClientCommands.cmd_pause_audio
                                        cqi.i_rh.client.PauseAudio()
                                    Case ClientCommands.cmd_unpause_audio
                                        cqi.i_rh.client.UnPauseAudio()

                                    Case ClientCommands.cmd_mute_audio
                                        cqi.i_rh.client.MuteAudio()

                                    Case ClientCommands.cmd_unmute_audio
                                        cqi.i_rh.client.UnMuteAudio()

                                    Case ClientCommands.cmd_set_vr_state
                                        cqi.i_rh.client.SetVRState(cqi.i_txt)
                                    Case ClientCommands.cmd_send_message
                                        cqi.i_rh.client.SendMessage(cqi.i_txt, cqi.i_boolean)

                                    Case ClientCommands.cmd_is_busy
                                        Dim tempbool As Boolean = cqi.i_rh.client.IsBusy()
                                        cqi.result_boolean = tempbool

                                    Case ClientCommands.cmd_media_play
                                        cqi.i_rh.client.MEDIAPlay(cqi.i_txt, cqi.i_integer)

                                    Case ClientCommands.cmd_media_function
                                        Dim res As String = ""
                                        res = cqi.i_rh.client.MEDIAFunction(cqi.i_integer, cqi.i_txt)
                                        cqi.result_string = res


                                    Case ClientCommands.cmd_stop_speaking

                                        cqi.i_rh.client.StopSpeaking()
                                    Case ClientCommands.cmd_get_volume

                                        cqi.result_integer = cqi.i_rh.client.GetVolume()
                                    Case ClientCommands.cmd_get_mute_status
                                        cqi.result_boolean = cqi.i_rh.client.GetMuteStatus()
                                    Case ClientCommands.cmd_get_listen_status

                                        cqi.result_boolean = cqi.i_rh.client.GetListenStatus()
                                    Case ClientCommands.cmd_get_pause_status
                                        cqi.result_integer = cqi.i_rh.client.GetPauseStatus()
                                    Case ClientCommands.cmd_get_voice_name
                                        cqi.result_string = cqi.i_rh.client.GetVoiceName()

                                    Case ClientCommands.cmd_set_volume
                                        cqi.i_rh.client.SetVolume(cqi.i_integer)
                                    Case ClientCommands.cmd_start_listening
                                        cqi.i_rh.client.StartListen()

                                    Case ClientCommands.cmd_stop_listening

                                        cqi.i_rh.client.StopListen()

                                    Case ClientCommands.cmd_set_voice

                                        cqi.result_integer = cqi.i_rh.client.SetVoice(cqi.i_txt)

                                    Case ClientCommands.cmd_set_listen_mode

                                        cqi.i_rh.client.SetListenMode(cqi.i_integer)

                                    Case ClientCommands.cmd_get_listen_mode
                                        cqi.result_integer = cqi.i_rh.client.GetListenMode()

                                    Case ClientCommands.cmd_set_speaking_speed

                                        cqi.result_integer = cqi.i_rh.client.SetSpeakingSpeed(cqi.i_integer)

                                End Select
                                cqi.MREV_CommandCompleted.Set()

                            Catch ex As Exception
                                ' A proxy call that throws is treated as a lost client: the slot
                                ' is freed and the caller released with default results.
                                Try
                                    RemoveHostByClientID(cqi.i_rh.clientID)

                                Catch

                                End Try
                                cqi.MREV_CommandCompleted.Set()
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Loop Until ClientQueue.Count = 0
        Loop

    End Sub

    ''' <summary>
    ''' Stops the timer first so only one item is handled per tick. It passes that item to
    ''' hsiface.Speak without waiting and restarts the timer while items remain, so with the 10 ms
    ''' interval SpeakFromClient sets, items go out one about every 10 ms. Dequeue on an empty queue
    ''' throws, and that exception is ignored.
    ''' </summary>
    Private Sub ClientSpeechTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles ClientSpeechTimer.Elapsed
        ClientSpeechTimer.Enabled = False

        Try
            Dim C As ClientSpeechItem = ClientSpeechQ.Dequeue()
            hsiface.Speak(C.txt, False, C.host)

        Catch ex As Exception

        End Try

        If ClientSpeechQ.Count > 0 Then ClientSpeechTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' Synchronized because SpeakFromClient enqueues on service threads while the timer handler
    ''' dequeues on thread-pool threads.
    ''' </summary>
    Private ClientSpeechQ As Queue = Queue.Synchronized(New Queue)



    ''' <summary>
    ''' Passes the phrase, the caller's host and instance, and the fixed source text "speaker" to
    ''' the first matching slot's clsVR.RecognizeRaw. Returns its result, or an empty string when no
    ''' slot matches.
    ''' </summary>
    Public Function RecognizeRaw(ByVal phrase As String, ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.RecognizeRaw
        Dim i As Integer
        Dim p As RemoteHost
        Dim t As String = ""

        For i = 0 To UBound(RemoteHostsList)
            Try
                p = RemoteHostsList(i)
                If p.valid Then
                    If p.hostname = host.ToUpper And p.instance = instance.ToUpper Then
                        Dim tHost As String = ""
                        t = p.vr.RecognizeRaw(phrase, host, instance, tHost, "", "speaker")
                        Exit For
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        Return t

    End Function

End Class
