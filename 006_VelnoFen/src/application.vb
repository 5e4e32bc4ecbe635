' Acts as a remoting client for a Scheduler.hsapplication server. Connect registers a GTCP
' channel, publishes this object as RemoteClient.rem so the server can call back, gets a proxy to
' hs_server.rem on port 8737 of the chosen host, and logs in with a local IPv4 address. Once
' authorized, Speak and GetHSRef expose that proxy. Objects added through RegisterEventCB receive
' server events that arrive in EventCallBack. Disconnect undoes Connect by releasing the host,
' unregistering the channel and clearing the authorized flag.
Option Explicit On

Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Timers
Imports Scheduler
Imports Belikov.GenuineChannels
Imports Belikov.GenuineChannels.DotNetRemotingLayer
Imports Belikov.GenuineChannels.TransportContext
Imports Microsoft.VisualBasic


<ComClass(application.ClassId, application.InterfaceId, application.EventsId)> Public Class application
    Inherits System.MarshalByRefObject
    Implements IRemoteReceiver

    Public Const ClassId As String = "C2CBA217-5B2B-4A05-B43D-3C2B583C00F8"
    Public Const InterfaceId As String = "A05E028B-F540-47ED-866E-7632459E0456"
    Public Const EventsId As String = "FF684851-9F0C-41A9-B038-9078024FEA40"

    ''' <summary>
    ''' Shared by every instance, so the most recent Connect on any instance decides which server
    ''' Speak and GetHSRef reach.
    ''' </summary>
    Public Shared hs_server As Scheduler.hsapplication

    Dim channel As GenuineTcp.GenuineTcpChannel

    Private WithEvents check_timer As New System.Timers.Timer

    ''' <summary>
    ''' Only read by Connect, so SetHost must be called before Connect to take effect.
    ''' </summary>
    Dim ghost As String = "localhost"

    Dim Authorized As Boolean = False

    ''' <summary>
    ''' Per-instance list of handler objects, guarded by the shared LockObj. The Collection is used
    ''' without keys, so registering the same object twice makes it receive each event twice.
    ''' </summary>
    Dim Callbacks As New Collection
    Shared LockObj As New Object

    Sub New()

    End Sub

    Function name() As String
        Return "hsinterface"
    End Function


    Sub SetHost(ByVal host As String)
        ghost = host
    End Sub

    Function Connect(ByVal username As String, ByVal password As String) As String
        ' With Resume Next, a failing statement does not throw. Each stage clears Err, runs, then
        ' checks Err.Number. Clearing first keeps an earlier error from being reported against a
        ' later step.
        On Error Resume Next
        Dim txt As String = "New called"
        WriteTrace(txt)
        ' A second call after a successful login returns success at once and does not build a
        ' second channel.
        If Authorized Then Return ""

        Err.Clear()
        AddHandler GenuineGlobalEventProvider.GenuineChannelsGlobalEvent, AddressOf GenuineChannelsEventHandler
        If Err.Number <> 0 Then
            txt = "Error in AddHandler: " & Err.Description
            WriteTrace(txt)
        End If


        ' These entries are passed straight to the GenuineTcpChannel constructor below.
        Dim properties As IDictionary = New Hashtable()
        properties("priority") = 100 ' property name does not begin with an underscore, and thus this property will be applied to the channel
        properties("MaxTimeSpanToReconnect") = 5000
        properties("ClosePersistentConnectionAfterInactivity") = 300000
        properties("PersistentConnectionSendPingAfterInactivity") = 20000

        Err.Clear()
        channel = New GenuineTcp.GenuineTcpChannel(properties, Nothing, Nothing)
        If Err.Number <> 0 Then
            txt = "Error in new channel: " & Err.Description
            WriteTrace(txt)
            Return "Error in new channel: " & Err.Description
        End If

        Err.Clear()
        Runtime.Remoting.Channels.ChannelServices.RegisterChannel(channel, False)
        If Err.Number <> 0 Then
            txt = "Error in register channel: " & Err.Description
            WriteTrace(txt)
            Return "Error in register channel: " & Err.Description
        End If

        Err.Clear()
        ' Err is not cleared between Marshal and GetObject, so a Marshal failure is reported by
        ' the check below under the directcast message.
        Runtime.Remoting.RemotingServices.Marshal(Me, "RemoteClient.rem")

        hs_server = DirectCast(Activator.GetObject(GetType(Scheduler.hsapplication), "gtcp://" & ghost & ":8737/hs_server.rem"), hsapplication)
        If Err.Number <> 0 Then
            txt = "Error in directcast: " & Err.Description
            WriteTrace(txt)
            Return "Error in directcast: " & Err.Description
        End If

        Err.Clear()
        Authorized = False
        Dim rs As String = ""
        Dim hostName As String = System.Net.Dns.GetHostName()
        Dim ipHostInfo As System.Net.IPHostEntry = Dns.GetHostEntry(hostName)
        ' The server answers with an empty string on success and a reason otherwise. The address
        ' comes from GetIPv4_6, so it may be IPv6 when the host has no IPv4 address.
        rs = hs_server.Connect(username, password, GetIPv4_6(ipHostInfo, AddressFamily.InterNetwork).ToString())
        If Err.Number <> 0 Then
            Dim errd As String = Err.Description
            txt = "Error in connect: " & errd
            WriteTrace(txt)
            ' On either kind of failure, this object is unpublished before Disconnect tears down
            ' the channel, leaving Authorized False.
            Runtime.Remoting.RemotingServices.Disconnect(Me)
            Disconnect()
            Return "Cannot connect to BravoBex: " & errd
        End If
        If rs <> "" Then
            rs = "Cannot connect to BravoBex(2): " & rs
            Runtime.Remoting.RemotingServices.Disconnect(Me)
            Disconnect()
            Return rs
        End If
        Err.Clear()



        Authorized = True
        Return ""
    End Function

    Sub Disconnect()
        Dim RemoteEndPoint As String = ""
        Dim HostInformation As ITransportContext = Nothing

        ' Close the Genuine Host if necessary (does not physically close the connection - only stops to remember the controlled host).
        Try
            GenuineUtility.FetchChannelUriFromMbr(hs_server, RemoteEndPoint, HostInformation)
            Dim GenuineHostInfo As Belikov.GenuineChannels.TransportContext.HostInformation = HostInformation.KnownHosts.Get(RemoteEndPoint)
            If GenuineHostInfo Is Nothing Then
                ' A host that is no longer known needs no release, so the step ends early.
                Exit Try
            End If
            HostInformation.KnownHosts.ReleaseHostResources(GenuineHostInfo, GenuineExceptions.Get_Receive_ConnectionClosed)
        Catch ge As Exception
        End Try

        Try
            Runtime.Remoting.Channels.ChannelServices.UnregisterChannel(channel)
        Catch ge As Exception
        End Try

        Try
            RemoveHandler GenuineGlobalEventProvider.GenuineChannelsGlobalEvent, AddressOf GenuineChannelsEventHandler
        Catch ge As Exception
        End Try

        Try
            channel = Nothing
        Catch ge As Exception
        End Try

        Authorized = False

        ' Run after channel is set to Nothing so the dropped channel can be reclaimed.
        GC.Collect()
    End Sub


    Public Overrides Function InitializeLifetimeService() As Object
        ' InitializeLifetimeService returning nothing to keep the object alive.
        Return Nothing
    End Function

    Public Shared Sub GenuineChannelsEventHandler(ByVal sender As Object, ByVal e As GenuineEventArgs)
        Dim d As String = ""
        ' Global channel events may carry no host, so a placeholder is traced instead.
        If e.HostInformation Is Nothing Then
            d = "<unknown>"
        Else
            d = e.HostInformation.ToString()
        End If
        WriteTrace(d)
    End Sub

    Sub Speak(ByVal txt As String, Optional ByVal wait As Boolean = False, Optional ByVal host As String = "")
        ' Unlike GetHSRef, this does not check Authorized. It calls whatever proxy hs_server
        ' holds.
        hs_server.Speak(txt, wait, host)
    End Sub

    Function GetHSRef() As Scheduler.hsapplication
        ' Returning Nothing before a successful Connect lets callers tell an unusable proxy from a
        ' live one.
        If Authorized Then
            Return hs_server
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' The object is stored whatever evtype is given, and from then on it receives every
    ''' EventCallBack call.
    ''' </summary>
    Function RegisterEventCB(ByVal evtype As Integer, ByVal obj As Object) As String
        Try
            SyncLock LockObj
                Callbacks.Add(obj)
            End SyncLock
        Catch ex As Exception
            Dim t As String = "Error in RegisterEventCB: " & ex.Message
            WriteTrace(t)
            Return ex.Message
        End Try
        Return ""
    End Function

    Function EventCallBack(ByVal evtype As Integer, ByVal parms() As Object) As Object Implements IRemoteReceiver.EventCallBack
        ' this function is called by the server
        SyncLock LockObj
            For Each obj As Object In Callbacks
                Try
                    ' HSEvent is a late-bound call. A handler without it, or one that throws, is
                    ' caught here so the remaining handlers still get the event.
                    obj.HSEvent(evtype, parms)
                Catch ex As Exception
                    Dim t As String = "Error in EventCallback: " & ex.Message
                    WriteTrace(t)
                End Try
            Next
        End SyncLock

    End Function

    Private Shared Sub WriteTrace(ByRef txt As String)
    End Sub

    Private Sub check_timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles check_timer.Elapsed
        ' check if connection is still valid
        Dim v As String = ""
        Dim txt As String
        Try
            ' Calling version serves as a liveness probe: a dead connection throws, and the
            ' exception is swallowed.
            v = hs_server.version()
            txt = "Check Timer: " & v
            WriteTrace(txt)
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetIPv4_6(ByVal ipHostInfo As System.Net.IPHostEntry, ByVal AddrFamily As System.Net.Sockets.AddressFamily) As System.Net.IPAddress
        Dim ipAddress As System.Net.IPAddress = ipHostInfo.AddressList(0)
        Dim x As Integer
        For x = 0 To UBound(ipHostInfo.AddressList)
            If ipHostInfo.AddressList(x).AddressFamily = AddrFamily Then
                ipAddress = ipHostInfo.AddressList(x)
                Exit For
            End If
        Next
        Return ipAddress
    End Function


End Class
