' Stand-in for the outside remoting channel library: transport contexts, known hosts, parameters, the global
' host events and the library's worker threads.
Option Strict On

Imports System.Net
Imports System.Threading
Imports Belikov.GenuineChannels.DotNetRemotingLayer
Imports Belikov.GenuineChannels.Parameters
Imports Belikov.GenuineChannels.Receiving
Imports Belikov.GenuineChannels.TransportContext
Imports Belikov.GenuineChannels.Utilities

Namespace Belikov.GenuineChannels.Parameters

    Public Enum GenuineParameter
        ''' <summary>How often a channel checks that its connected hosts are still there (TimeSpan, or milliseconds).</summary>
        PersistentConnectionSendPingAfterInactivity
    End Enum

    Public Interface IParameterProvider
        Default Property Item(ByVal parameter As GenuineParameter) As Object
    End Interface

    Friend NotInheritable Class ParameterProvider
        Implements IParameterProvider

        Private ReadOnly _values As New Hashtable

        ''' <summary>Takes the entries of the dictionary whose keys name a parameter.</summary>
        Friend Sub New(ByVal properties As IDictionary)
            If properties Is Nothing Then Return
            For Each entry As DictionaryEntry In properties
                Dim name As String = Convert.ToString(entry.Key)
                If [Enum].IsDefined(GetType(GenuineParameter), name) Then _values([Enum].Parse(GetType(GenuineParameter), name)) = entry.Value
            Next
        End Sub

        Default Public Property Item(ByVal parameter As GenuineParameter) As Object Implements IParameterProvider.Item
            Get
                SyncLock _values
                    Return _values(parameter)
                End SyncLock
            End Get
            Set(ByVal value As Object)
                SyncLock _values
                    _values(parameter) = value
                End SyncLock
            End Set
        End Property

        ''' <summary>A time parameter: a TimeSpan as it is, a number as milliseconds, else the fallback.</summary>
        Friend Function GetTimeSpan(ByVal parameter As GenuineParameter, ByVal fallback As TimeSpan) As TimeSpan
            Dim value As Object = Item(parameter)
            If TypeOf value Is TimeSpan Then Return DirectCast(value, TimeSpan)
            If value IsNot Nothing AndAlso IsNumeric(value) Then Return TimeSpan.FromMilliseconds(Convert.ToDouble(value))
            Return fallback
        End Function

    End Class

End Namespace

Namespace Belikov.GenuineChannels.Receiving

    ''' <summary>Takes the incoming calls of a transport context; its transport user is the channel that accepts them.</summary>
    Public NotInheritable Class GenuineReceivingHandler

        Private ReadOnly _user As Object

        Friend Sub New(ByVal user As Object)
            _user = user
        End Sub

        Public ReadOnly Property DefaultTransportUser As Object
            Get
                Return _user
            End Get
        End Property

    End Class

End Namespace

Namespace Belikov.GenuineChannels.TransportContext

    Public Interface ITransportContext
        ReadOnly Property IParameterProvider As IParameterProvider
        ReadOnly Property KnownHosts As KnownHosts
        ReadOnly Property IIncomingStreamHandler As GenuineReceivingHandler
    End Interface

    Public NotInheritable Class TransportContextServices
        Private Sub New()
        End Sub

        ''' <summary>A context whose parameters are the entries of the dictionary that name one.</summary>
        Public Shared Function CreateDefaultTcpContext(ByVal parameters As IDictionary, ByVal incomingConnectionListener As Object) As ITransportContext
            Return New DefaultTransportContext(parameters, Nothing)
        End Function
    End Class

    Friend NotInheritable Class DefaultTransportContext
        Implements ITransportContext

        Private ReadOnly _parameters As ParameterProvider
        Private ReadOnly _hosts As KnownHosts
        Private ReadOnly _handler As GenuineReceivingHandler

        Friend Sub New(ByVal parameters As IDictionary, ByVal transportUser As Object)
            _parameters = New ParameterProvider(parameters)
            _hosts = New KnownHosts(Me)
            _handler = New GenuineReceivingHandler(transportUser)
        End Sub

        Friend ReadOnly Property Parameters As ParameterProvider
            Get
                Return _parameters
            End Get
        End Property

        Public ReadOnly Property IParameterProvider As IParameterProvider Implements ITransportContext.IParameterProvider
            Get
                Return _parameters
            End Get
        End Property

        Public ReadOnly Property KnownHosts As KnownHosts Implements ITransportContext.KnownHosts
            Get
                Return _hosts
            End Get
        End Property

        Public ReadOnly Property IIncomingStreamHandler As GenuineReceivingHandler Implements ITransportContext.IIncomingStreamHandler
            Get
                Return _handler
            End Get
        End Property

    End Class

    ''' <summary>A remote host: one that calls this process (incoming) or one that this process calls.</summary>
    Public NotInheritable Class HostInformation

        Private ReadOnly _uri As String
        Private ReadOnly _address As IPEndPoint
        Private ReadOnly _context As ITransportContext
        Friend ReadOnly Incoming As Boolean

        Friend Sub New(ByVal uri As String, ByVal address As IPEndPoint, ByVal context As ITransportContext, ByVal incoming As Boolean)
            _uri = uri
            _address = address
            _context = context
            Me.Incoming = incoming
        End Sub

        ''' <summary>The host's channel URI, gtcp://address:port.</summary>
        Public ReadOnly Property Uri As String
            Get
                Return _uri
            End Get
        End Property

        ''' <summary>The host's IPEndPoint.</summary>
        Public ReadOnly Property PhysicalAddress As Object
            Get
                Return _address
            End Get
        End Property

        Public ReadOnly Property ITransportContext As ITransportContext
            Get
                Return _context
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _uri & " (" & _address.ToString() & ")"
        End Function

    End Class

    ''' <summary>The hosts of a transport context, by URI.</summary>
    Public NotInheritable Class KnownHosts

        Private ReadOnly _context As ITransportContext
        Private ReadOnly _hosts As New Dictionary(Of String, HostInformation)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal context As ITransportContext)
            _context = context
        End Sub

        Public Function [Get](ByVal uri As String) As HostInformation
            SyncLock _hosts
                Dim host As HostInformation = Nothing
                _hosts.TryGetValue(uri, host)
                Return host
            End SyncLock
        End Function

        ''' <summary>Forgets the host (the connection itself is left alone) and raises HostDisconnected.</summary>
        Public Sub ReleaseHostResources(ByVal hostInformation As HostInformation, ByVal reason As Exception)
            If hostInformation Is Nothing Then Return
            SyncLock _hosts
                If Not _hosts.Remove(hostInformation.Uri) Then Return
            End SyncLock
            GenuineGlobalEventProvider.Fire(hostInformation.ITransportContext.IIncomingStreamHandler.DefaultTransportUser,
                                            New GenuineEventArgs(GenuineEventType.HostDisconnected, hostInformation, reason))
        End Sub

        ''' <summary>The host with this URI; a new one is added (and added is True) when there is none.</summary>
        Friend Function GetOrAdd(ByVal uri As String, ByVal address As IPEndPoint, ByVal incoming As Boolean, ByRef added As Boolean) As HostInformation
            SyncLock _hosts
                Dim host As HostInformation = Nothing
                added = Not _hosts.TryGetValue(uri, host)
                If added Then
                    host = New HostInformation(uri, address, _context, incoming)
                    _hosts(uri) = host
                End If
                Return host
            End SyncLock
        End Function

        Friend Function IncomingHosts() As List(Of HostInformation)
            SyncLock _hosts
                Return _hosts.Values.Where(Function(h) h.Incoming).ToList()
            End SyncLock
        End Function

    End Class

End Namespace

Namespace Belikov.GenuineChannels.DotNetRemotingLayer

    Public Enum GenuineEventType
        ''' <summary>A host called this process for the first time.</summary>
        HostConnected
        ''' <summary>A host is gone (its listener no longer answers) or was released.</summary>
        HostDisconnected
    End Enum

    Public Class GenuineEventArgs
        Inherits EventArgs

        Private ReadOnly _type As GenuineEventType
        Private ReadOnly _host As HostInformation
        Private ReadOnly _exception As Exception

        Friend Sub New(ByVal eventType As GenuineEventType, ByVal host As HostInformation, ByVal sourceException As Exception)
            _type = eventType
            _host = host
            _exception = sourceException
        End Sub

        Public ReadOnly Property EventType As GenuineEventType
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property HostInformation As HostInformation
            Get
                Return _host
            End Get
        End Property

        Public ReadOnly Property SourceException As Exception
            Get
                Return _exception
            End Get
        End Property

        ''' <summary>Nothing: the stand-in has no more to say than the event type, host and exception.</summary>
        Public ReadOnly Property AdditionalInfo As Object
            Get
                Return Nothing
            End Get
        End Property

    End Class

    Public NotInheritable Class GenuineGlobalEventProvider
        Private Sub New()
        End Sub

        Public Shared Event GenuineChannelsGlobalEvent As EventHandler(Of GenuineEventArgs)

        ''' <summary>Raises the event on the library's worker threads, so that no handler holds up a call.</summary>
        Friend Shared Sub Fire(ByVal sender As Object, ByVal e As GenuineEventArgs)
            GenuineThreadPool.Queue(Sub() RaiseEvent GenuineChannelsGlobalEvent(sender, e))
        End Sub
    End Class

End Namespace

Namespace Belikov.GenuineChannels.Utilities

    ''' <summary>Runs the library's own work (events, host checks) on at most MaximumThreads pool threads at once.</summary>
    Public NotInheritable Class GenuineThreadPool
        Private Sub New()
        End Sub

        Private Shared ReadOnly Pending As New Queue(Of Action)
        Private Shared _running As Integer

        Public Shared Property MaximumThreads As Integer = 100

        Friend Shared Sub Queue(ByVal work As Action)
            SyncLock Pending
                Pending.Enqueue(work)
                If _running >= Math.Max(1, MaximumThreads) Then Return
                _running += 1
            End SyncLock
            ThreadPool.QueueUserWorkItem(AddressOf Drain)
        End Sub

        Private Shared Sub Drain(ByVal state As Object)
            Do
                Dim work As Action
                SyncLock Pending
                    If Pending.Count = 0 Then
                        _running -= 1
                        Return
                    End If
                    work = Pending.Dequeue()
                End SyncLock
                Try
                    work()
                Catch
                End Try
            Loop
        End Sub
    End Class

End Namespace
