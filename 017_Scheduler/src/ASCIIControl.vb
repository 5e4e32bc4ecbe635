' Runs a line-based TCP command server for device status and control. Init starts a thread that
' opens the listener. Accepts and reads then continue through async callbacks, and each accepted
' client is kept in a shared list with its own ClientState buffer. Complete commands, which end in
' CR, go to ProcessCommand. It requires an AU login on each connection before any other command,
' and it replies through SendToClient with text ending in CR LF. DeviceChange pushes change
' notices to every connected client and prunes dead ones, and the clients list is locked wherever
' it is changed or walked.
Imports System.Management
Imports System.Threading
Imports System.Threading.Thread
Imports HomeSeerAPI

Public Class ASCIIControl
    ''' <summary>
    ''' Default port, used when the stored setting yields 0.
    ''' </summary>
    Private Const PORT_NUM As Integer = 11000
    Public ASCIIPortNumber As Integer
    Protected ListenerThread As System.Threading.Thread
    Protected Listener As System.Net.Sockets.TcpListener
    ''' <summary>
    ''' Keys are remote endpoint strings (address:port), so authorization belongs to one connection,
    ''' not to the whole host; the values hold just the address.
    ''' </summary>
    Private AuthorizedIPS As New SortedList
    ''' <summary>
    ''' Shared by the accept and read callbacks, DeviceChange and Shutdown, and always used under
    ''' SyncLock clients.
    ''' </summary>
    Private clients As New ArrayList   ' collection of tcpclients

    ''' <summary>
    ''' Returns an empty string at once; the listener is built on the new thread, so startup errors
    ''' appear only in the monitor log.
    ''' </summary>
    Public Function Init() As String
        Me.ListenerThread = New System.Threading.Thread(AddressOf Me.ConnectionListener)
        Me.ListenerThread.Name = "Connection Listener Thread"
        Me.ListenerThread.Start()
        Return ""
    End Function

    ''' <summary>
    ''' Closes the clients over a ToArray copy while holding the lock, then aborts the thread and
    ''' stops the listener. Failures in either block are swallowed, so shutdown always proceeds.
    ''' Stopping the listener makes the pending accept callback fail and end.
    ''' </summary>
    Public Sub Shutdown()
        Try
            SyncLock clients
                For Each c As System.Net.Sockets.TcpClient In clients.ToArray()
                    If c IsNot Nothing Then c.Close()
                Next
                clients.Clear()
            End SyncLock
        Catch ex As Exception
        End Try
        Try
            Me.ListenerThread.Abort()
            Me.Listener.Stop()
            Me.Listener = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the port from settings, starts listening and posts the first async accept. The thread
    ''' then ends, and DoAcceptClient keeps the accept loop alive.
    ''' </summary>
    Protected Sub ConnectionListener()
        Try
            Try
                ASCIIPortNumber = Convert.ToInt32(GetSettingWithFile("", "Settings", "gASCIIPort", PORT_NUM.ToString(), ""))
            Catch ex As Exception

            End Try
            ' An Integer compared with Nothing is compared with 0. A stored 0, or a failed
            ' conversion while the field is still 0, therefore falls back to PORT_NUM (11000).
            If ASCIIPortNumber = Nothing Then ASCIIPortNumber = PORT_NUM

            Me.Listener = New System.Net.Sockets.TcpListener(ListenAddress(), ASCIIPortNumber)
            ' Lets the port be shared instead of bound exclusively.
            Me.Listener.ExclusiveAddressUse = False

            Me.Listener.Start()
            Me.Listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf Me.DoAcceptClient), Nothing)
            WriteMon("Info", "ASCII listener started on port " & ASCIIPortNumber, "", 0, "HomeSeer", 0, True)
        Catch ex As Exception
            WriteMon("Error", "Exception in client listener: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub


    ''' <summary>
    ''' Accept callback: it registers the new client, re-arms the accept for the next connection,
    ''' then starts the first read.
    ''' </summary>
    Private Sub DoAcceptClient(ByVal result As IAsyncResult)
        Dim client As System.Net.Sockets.TcpClient

        Try
            client = Me.Listener.EndAcceptTcpClient(result)
            SyncLock clients
                clients.Add(client)
            End SyncLock
        Catch ex As Exception
            ' A failed EndAccept, for example after Shutdown stops the listener, returns without
            ' re-arming, which ends the accept loop.
            Exit Sub
        End Try
        Try
            ' Re-armed before reading starts, so other clients can connect while this one is
            ' served.
            Listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf Me.DoAcceptClient), client)
        Catch ex As Exception
        End Try

        Try
            ' Each connection gets its own 4096-byte buffer and command accumulator, which pass
            ' through every read callback.
            Dim state As New ClientState
            state.Client = client
            client.GetStream.BeginRead(state.Buffer, 0, state.Buffer.Length, New AsyncCallback(AddressOf Me.DoReadData), state)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Read callback: it appends the received chunk to the client's pending command, runs the
    ''' command once a CR arrives, then posts the next read.
    ''' </summary>
    Private Sub DoReadData(ByVal result As IAsyncResult)

        Dim client As System.Net.Sockets.TcpClient = Nothing
        Dim state As ClientState
        Dim bytesread As Integer
        Try
            state = CType(result.AsyncState, ClientState)
            client = state.Client
            If Not client.Connected Then
                Exit Sub
            End If
            bytesread = client.GetStream.EndRead(result)

            If bytesread > 0 Then
                ' Text can arrive split across reads, so it accumulates here. For example, "GS"
                ' followed by ",12" plus CR LF becomes "GS,12" plus CR after LF removal, and is
                ' processed once.
                state.Command += System.Text.Encoding.Default.GetString(state.Buffer, 0, bytesread)
                System.Console.WriteLine("Received: " & state.Command)
                ' LF is dropped so that both CR and CR LF line endings work; only the CR marks the
                ' end of a command.
                state.Command = state.Command.Replace(Convert.ToChar(10), "")

                If state.Command.EndsWith(Convert.ToChar(13)) Then
                    ProcessCommand(state.Command, client)
                    state.Command = ""
                End If
            Else
                ' Zero bytes means the peer closed. Its authorization is dropped, the client is
                ' closed and removed, and no further read is posted.
                System.Console.WriteLine(client.Client.RemoteEndPoint.ToString + " Disconnected")
                RemoveAuthorization(client)
                client.Close()
                SyncLock clients
                    clients.Remove(client)
                End SyncLock
                Exit Sub
            End If


            ' The next read is posted only after this chunk is handled, so each client has one
            ' outstanding read at a time.
            client.GetStream.BeginRead(state.Buffer, 0, state.Buffer.Length, New AsyncCallback(AddressOf Me.DoReadData), state)
        Catch ex As Exception
            ' Any failure in the read path treats the connection as dead and cleans it up the same
            ' way as a disconnect.
            If client IsNot Nothing Then
                RemoveAuthorization(client)
                client.Close()
                SyncLock clients
                    clients.Remove(client)
                End SyncLock
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removing a key that is absent does nothing, and other failures, such as a socket with no
    ''' endpoint, are swallowed.
    ''' </summary>
    Private Sub RemoveAuthorization(ByVal client As System.Net.Sockets.TcpClient)
        Try
            AuthorizedIPS.Remove(client.Client.RemoteEndPoint.ToString)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds "ref,parent,status,name,location2,location" for one device. For a child device,
    ''' parent is its first associated device; otherwise it is 0. Text fields escape their commas,
    ''' so a name "Hall, Lamp" becomes "Hall\, Lamp". Any failure returns "error", which the
    ''' all-devices listing skips.
    ''' </summary>
    Private Function GetDeviceStatusString(ByRef dv As DeviceClass) As String
        Dim ret As String
        Dim assoc As String = "0"
        Dim cs As CAPI.CAPIStatus

        Try
            If dv.HSRelationship = Enums.eRelationship.Child Then
                assoc = dv.HSAssociatedDevices(0).ToString
            End If

            cs = CAPICode.CAPIGetStatus(dv.HSRef)

            ret = dv.HSRef.ToString & "," & assoc & "," & EscapeChar(cs.Status) & "," & EscapeChar(dv.HSName) & "," & EscapeChar(dv.HSLocation2) & "," & EscapeChar(dv.HSLocation)
        Catch ex As Exception
            Return "error"
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Builds "ref,Label=value" entries and uses "Label=start-&gt;end" for ranged controls. For
    ''' example, ref 7 with On at 100 and a range control Dim from 1 to 99 gives
    ''' "7,On=100,Dim=1-&gt;99". It returns "none" for a device without controls and "error" on
    ''' failure.
    ''' </summary>
    Private Function GetDeviceControl(ByRef dv As DeviceClass) As String
        Dim ret As String = ""
        Dim cs As List(Of CAPI.CAPIControl)

        Try
            If dv.VSPairs.CountControl > 0 Then
                cs = CAPICode.CAPIGetAllControls(dv, True)

                ret = dv.HSRef.ToString
                If cs.Count = 0 Then Return "none"

                For Each c As CAPI.CAPIControl In cs
                    If c.Range IsNot Nothing Then
                        ret += "," & EscapeChar(c.Label) & "=" & c.Range.RangeStart.ToString & "->" & c.Range.RangeEnd.ToString
                    Else
                        ret += "," & EscapeChar(c.Label) & "=" & c.ControlValue.ToString
                    End If
                Next

                Return ret
            End If
            Return "none"
        Catch ex As Exception
            Return "error"
        End Try

    End Function

    ''' <summary>
    ''' Only commas are escaped; a backslash already in the text is left as it is.
    ''' </summary>
    Private Function EscapeChar(ByVal sIn As String) As String
        Return sIn.Replace(",", "\,")
    End Function

    ''' <summary>
    ''' Sends "DC,ref,new,old" to every connected client, then removes null or disconnected entries,
    ''' all under the list lock.
    ''' </summary>
    Public Sub DeviceChange(ByRef dv As DeviceClass, newval As Double, oldval As Double)
        ' broadcast device changes to all clients
        Dim c As System.Net.Sockets.TcpClient
        SyncLock clients
            For Each c In clients
                If Not c Is Nothing Then
                    If c.Connected Then
                        SendToClient("DC," & dv.HSRef.ToString & "," & newval.ToString & "," & oldval.ToString, c)
                    End If
                End If
            Next
            Try
                Dim i As Integer
                ' Walks backward so that RemoveAt does not shift entries still to be checked.
                For i = clients.Count - 1 To 0 Step -1
                    c = CType(clients(i), System.Net.Sockets.TcpClient)
                    If c Is Nothing OrElse Not c.Connected Then
                        clients.RemoveAt(i)
                    End If
                Next
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Handles one CR-terminated command. Its first two letters, in any case, pick the action, and
    ''' comma-separated fields follow.
    ''' </summary>
    Private Sub ProcessCommand(ByVal sCommand As String, ByRef client As System.Net.Sockets.TcpClient)
        Dim dv As DeviceClass
        Dim c As CAPI.CAPIControl
        ' sAddress is the bare IP used in log messages; sConnectionKey adds the port and serves as
        ' the authorization key.
        Dim sAddress As String = CType(CType(client.Client.RemoteEndPoint, Net.IPEndPoint).Address, Net.IPAddress).ToString
        Dim sConnectionKey As String = client.Client.RemoteEndPoint.ToString
        sCommand = sCommand.Replace(Convert.ToChar(13), "")


        Try

            ' Every command except AU needs this connection to be authorized first. A command
            ' shorter than two characters throws and is answered with "error, bad format".
            Select Case sCommand.Substring(0, 2).ToUpper
                Case "AU" 'authorize
                Case Else
                    If Not AuthorizedIPS.ContainsKey(sConnectionKey) Then
                        WriteMon("Warning", "ASCII command rejected, IP " & sAddress & " not authorized", "", 0, "HomeSeer", 0, True)
                        SendToClient("error, not authorized", client)
                        Exit Sub
                    End If
            End Select

            'will process the incoming command
            Select Case sCommand.Substring(0, 2).ToUpper
                ' Ends this connection's authorization, so later commands need AU again.
                Case "LO" 'logoff 
                    Try
                        AuthorizedIPS.Remove(sConnectionKey)
                        SendToClient("ok", client)
                    Catch ex As Exception
                        SendToClient("error, no IP", client)
                    End Try
                ' The format is AU,user,password. The user must pass CheckUser and hold access 2
                ' or 8 through CheckUserAccess. A missing field throws and is answered as a format
                ' error. A repeated AU on an authorized connection fails the Add silently and
                ' still answers ok.
                Case "AU" 'authorize
                    Try
                        Dim parts() As String
                        Dim sUsername As String
                        Dim sPassword As String
                        If sCommand.Contains(",") Then
                            parts = sCommand.Split(",")
                            sUsername = parts(1)
                            sPassword = parts(2)
                            If CheckUser(sUsername, sPassword) Then
                                If CheckUserAccess(2, sUsername) Or CheckUserAccess(8, sUsername) Then
                                    Try
                                        AuthorizedIPS.Add(sConnectionKey, sAddress)
                                    Catch ex As Exception
                                    End Try
                                    WriteMon("Info", "ASCII connection authorization OK from IP: " & sAddress & " for user " & sUsername, "", 0, "HomeSeer", 0, True)
                                    SendToClient("ok", client)
                                Else
                                    WriteMon("Info", "ASCII connection authorization FAILED, wrong user rights from IP: " & sAddress & " for user " & sUsername, "", 0, "HomeSeer", 0, True)
                                    SendToClient("error, no rights", client)
                                End If
                            Else
                                WriteMon("Info", "ASCII connection authorization FAILED, no user or bad pass from IP: " & sAddress & " for user " & sUsername, "", 0, "HomeSeer", 0, True)
                                SendToClient("error, no user or bad pass", client)
                            End If
                        Else
                            SendToClient("error, format error", client)
                        End If
                    Catch ex As Exception
                        SendToClient("error, format error", client)
                    End Try
                ' GC,ref returns one device's controls, and an unknown ref gets no reply. A plain
                ' GC joins every device that has controls with "|".
                Case "GC" 'get device control[s]
                    If sCommand.Contains(",") Then
                        dv = GetDeviceByRef(Convert.ToInt32(sCommand.Split(",")(1)))
                        If dv Is Nothing Then Exit Sub
                        SendToClient(GetDeviceControl(dv), client)
                    Else
                        Dim dent As DictionaryEntry
                        Dim sAll = ""
                        Dim s As String = ""
                        For Each dent In DeviceListSync
                            dv = CType(dent.Value, DeviceClass)
                            If Not dv Is Nothing Then
                                s = GetDeviceControl(dv)
                                If s <> "error" And s <> "none" Then
                                    If sAll = "" Then
                                        sAll = s
                                    Else
                                        sAll += "|" & s
                                    End If
                                End If
                            End If
                        Next
                        SendToClient(sAll, client)
                    End If
                Case "VR" 'version request
                    SendToClient(EXEVersion, client)
                ' GS,ref returns one status line, or "error" for an unknown ref. A plain GS joins
                ' every device's status with "|" and skips devices whose status failed.
                Case "GS" 'get status
                    If sCommand.Contains(",") Then
                        dv = GetDeviceByRef(Convert.ToInt32(sCommand.Split(",")(1)))
                        If dv Is Nothing Then
                            SendToClient("error", client)
                            Exit Sub
                        End If
                        SendToClient(GetDeviceStatusString(dv), client)
                    Else

                        Dim dent As DictionaryEntry
                        Dim sAll = ""
                        Dim s As String = ""
                        For Each dent In DeviceListSync
                            dv = CType(dent.Value, DeviceClass)
                            If Not dv Is Nothing Then
                                s = GetDeviceStatusString(dv)
                                If s <> "error" Then
                                    If sAll = "" Then
                                        sAll = s
                                    Else
                                        sAll += "|" & s
                                    End If
                                End If
                            End If
                        Next
                        SendToClient(sAll, client)
                    End If
                ' For CV,ref,value, the device is looked up by "K" plus ref, and the value must
                ' match one of its controls before the control handler runs. A non-numeric or
                ' missing field throws and gets "error, bad format".
                Case "CV" 'control value, set a device to a control value, must be a match in the controls list for the device
                    Dim parts() As String = sCommand.Split(",")
                    Dim refstr As String = parts(1)
                    Dim ctrlval As Double = Convert.ToDouble(parts(2))
                    dv = DeviceListSync.Item("K" & refstr)
                    If dv Is Nothing Then
                        SendToClient("error", client)
                        Exit Sub
                    End If
                    c = GetDeviceCAPIControlMatch(dv, ctrlval)

                    If c Is Nothing Then
                        SendToClient("error", client)
                        Exit Sub
                    End If
                    ' The matched control carries the requested value into the handler.
                    c.ControlValue = ctrlval

                    If Not CAPICode.CAPIControlHandler(c) = CAPI.CAPIControlResponse.All_Success Then
                        SendToClient("error", client)
                    Else
                        SendToClient("ok", client)
                    End If
                ' For CL,ref,label, a control is matched by its label. Unlike CV, no reply is sent
                ' when the device or the label is not found.
                Case "CL" 'control label, set a device to a control Label, must be a match in the controls list for the device
                    Dim parts() As String = sCommand.Split(",")
                    Dim refstr As String = parts(1)

                    dv = DeviceListSync.Item("K" & refstr)
                    If dv Is Nothing Then Exit Sub
                    c = GetDeviceCAPIControlMatch(dv, parts(2), "", "", "")
                    If c Is Nothing Then Exit Sub
                    If Not CAPICode.CAPIControlHandler(c) = CAPI.CAPIControlResponse.All_Success Then
                        SendToClient("error", client)
                    Else
                        SendToClient("ok", client)
                    End If
            End Select


        Catch ex As Exception
            SendToClient("error, bad format", client)
        End Try


    End Sub
    ''' <summary>
    ''' Every reply is UTF-8 and ends with CR LF. Write errors are ignored, so a dead client does
    ''' not break command handling.
    ''' </summary>
    Private Sub SendToClient(ByVal sData As String, ByRef client As System.Net.Sockets.TcpClient)
        Try
            Dim sResponse As Byte() = StringToBytes(sData & Convert.ToChar(13) + Convert.ToChar(10))
            client.GetStream.Write(sResponse, 0, sResponse.Length)
        Catch ex As Exception

        End Try
    End Sub
    Private Function StringToBytes(inString As String) As Byte()
        ' Returns Nothing only for empty input, which SendToClient never passes because it always
        ' appends CR LF.
        Return If(String.IsNullOrEmpty(inString), Nothing, System.Text.Encoding.UTF8.GetBytes(inString))
    End Function

    ''' <summary>
    ''' Per-connection read state, carried between async read callbacks.
    ''' </summary>
    Private Class ClientState
        Public Client As System.Net.Sockets.TcpClient
        Public Buffer(4095) As Byte
        Public Command As String = ""
    End Class
End Class
