Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Threading
Imports Belikov.GenuineChannels
Imports Belikov.GenuineChannels.DotNetRemotingLayer
Imports Scheduler.Classes

''' <summary>
''' The remote clients that logged on through the remoting port (hs_server.rem, StartClientRemoting)
''' with hsapplication.Connect, and the events the core sends them. A client publishes its receiver
''' (IRemoteReceiver) as RemoteClient.rem on its own channel; Connect notes it under the caller's
''' channel URI (AddCaller). Every event that the core hands to its plug-ins (SendEventCallBackReal)
''' is queued for each client (SendEvent) and delivered in order on that client's own thread, so a
''' slow or vanished client holds up neither the core nor the other clients. A client is forgotten
''' when a callback cannot reach it, when the channel reports its host gone, or when it logs on again.
''' Value changes also go to the ASCII control port's clients (ASCIIControl.DeviceChange).
''' </summary>
Module RemoteClients

    ''' <summary>
    ''' The object URI under which a client publishes its receiver.
    ''' </summary>
    Friend Const RECEIVER_URI As String = "RemoteClient.rem"

    ''' <summary>
    ''' Events waiting for one client; above this, new events for it are dropped.
    ''' </summary>
    Private Const MAX_QUEUED As Integer = 2000

    Private ReadOnly Clients As New Dictionary(Of String, RemoteClient)(StringComparer.OrdinalIgnoreCase)
    Private HandlerAdded As Boolean

    ''' <summary>
    ''' Called by Connect once the caller's user and password are accepted: during a call that came
    ''' through the remoting port, the caller's receiver is noted. Other callers (the plug-in API port,
    ''' in-process scripts) have no remoting URI and are left alone.
    ''' </summary>
    Friend Sub AddCaller()
        Dim uri As String = GenuineUtility.FetchCurrentRemoteUri
        If String.IsNullOrEmpty(uri) Then Exit Sub
        Dim receiver As IRemoteReceiver
        Try
            receiver = DirectCast(Activator.GetObject(GetType(IRemoteReceiver), uri & "/" & RECEIVER_URI), IRemoteReceiver)
        Catch ex As Exception
            WriteMon("Warning", "Remote client " & uri & " has no event receiver: " & ex.Message)
            Exit Sub
        End Try
        Dim old As RemoteClient = Nothing
        SyncLock Clients
            If Not HandlerAdded Then
                AddHandler GenuineGlobalEventProvider.GenuineChannelsGlobalEvent, AddressOf ChannelEvent
                HandlerAdded = True
            End If
            Clients.TryGetValue(uri, old)
            Clients(uri) = New RemoteClient(uri, receiver)
        End SyncLock
        If old IsNot Nothing Then old.Finish()
    End Sub

    ''' <summary>
    ''' The number of remote clients that receive events.
    ''' </summary>
    Friend ReadOnly Property Count As Integer
        Get
            SyncLock Clients
                Return Clients.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Queues the event for every remote client. parms is the event's parameter array (a single
    ''' value is sent as an array of one).
    ''' </summary>
    Friend Sub SendEvent(ByVal evtype As Integer, ByVal parms As Object)
        Dim p() As Object = TryCast(parms, Object())
        If p Is Nothing AndAlso parms IsNot Nothing Then p = New Object() {parms}

        If evtype = HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE Then SendToASCIIPort(p)

        Dim all() As RemoteClient
        SyncLock Clients
            If Clients.Count = 0 Then Exit Sub
            all = Clients.Values.ToArray
        End SyncLock
        For Each c As RemoteClient In all
            c.Add(evtype, p)
        Next
    End Sub

    ''' <summary>
    ''' A value change (parms: 0 1024, 1 address, 2 new value, 3 old value, 4 device ref) is passed on
    ''' to the clients of the ASCII control port when it runs.
    ''' </summary>
    Private Sub SendToASCIIPort(ByVal p() As Object)
        Dim port As ASCIIControl = ASCIIControl.Running
        If port Is Nothing OrElse p Is Nothing OrElse p.Length < 5 Then Exit Sub
        Try
            Dim dv As DeviceClass = DeviceListSync("K" & CInt(p(4)).ToString)
            If dv Is Nothing Then Exit Sub
            port.DeviceChange(dv, CDbl(p(2)), CDbl(p(3)))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Forgets the client (when it is still the one noted under its URI) and stops its thread.
    ''' </summary>
    Private Sub Remove(ByVal client As RemoteClient, ByVal reason As String)
        Dim removed As Boolean = False
        SyncLock Clients
            Dim current As RemoteClient = Nothing
            If Clients.TryGetValue(client.Uri, current) AndAlso current Is client Then
                Clients.Remove(client.Uri)
                removed = True
            End If
        End SyncLock
        client.Finish()
        If removed Then WriteMon("Network", "Remote client " & client.Uri & " no longer receives events: " & reason)
    End Sub

    ''' <summary>
    ''' The channel reports a host gone that called through it: when that host is a remote client, it
    ''' is forgotten.
    ''' </summary>
    Private Sub ChannelEvent(ByVal sender As Object, ByVal e As GenuineEventArgs)
        If e.EventType <> GenuineEventType.HostDisconnected OrElse e.HostInformation Is Nothing Then Exit Sub
        Dim client As RemoteClient = Nothing
        SyncLock Clients
            Clients.TryGetValue(e.HostInformation.Uri, client)
        End SyncLock
        If client IsNot Nothing Then Remove(client, "disconnected")
    End Sub

    ''' <summary>
    ''' True when a call failed on the way (the client is gone), not in the client's own code.
    ''' </summary>
    Private Function IsGone(ByVal ex As Exception) As Boolean
        Do While ex IsNot Nothing
            If TypeOf ex Is SocketException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is RemotingException Then Return True
            ex = ex.InnerException
        Loop
        Return False
    End Function

    ''' <summary>
    ''' One remote client: its receiver, its queue of events and the thread that delivers them.
    ''' </summary>
    Private NotInheritable Class RemoteClient

        Friend ReadOnly Uri As String
        Private ReadOnly Receiver As IRemoteReceiver
        Private ReadOnly Pending As New BlockingCollection(Of KeyValuePair(Of Integer, Object()))(MAX_QUEUED)

        Friend Sub New(ByVal uri As String, ByVal receiver As IRemoteReceiver)
            Me.Uri = uri
            Me.Receiver = receiver
            Dim t As New Thread(AddressOf Deliver)
            t.IsBackground = True
            t.Name = "(System)_Remote client events " & uri
            t.Start()
        End Sub

        Friend Sub Add(ByVal evtype As Integer, ByVal parms() As Object)
            Try
                Pending.TryAdd(New KeyValuePair(Of Integer, Object())(evtype, parms))
            Catch ex As InvalidOperationException
                ' finished: the client has just been forgotten
            End Try
        End Sub

        Friend Sub Finish()
            Try
                Pending.CompleteAdding()
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Sub Deliver()
            For Each ev As KeyValuePair(Of Integer, Object()) In Pending.GetConsumingEnumerable
                Try
                    Receiver.EventCallBack(ev.Key, ev.Value)
                Catch ex As Exception When IsGone(ex)
                    Remove(Me, ex.Message)
                    Exit For
                Catch ex As Exception
                    ' An event that could not be sent, or the client's own error: on to the next.
                End Try
            Next
        End Sub

    End Class

End Module
