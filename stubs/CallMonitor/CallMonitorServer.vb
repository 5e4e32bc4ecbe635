' Stand-in for a router's call monitor: the TCP service (on 127.0.0.1 only) that a caller-id
' program connects to and that writes one line per telephone event to every connected client, in
' the monitor's format (fields end with ";"):
'   date;RING;connection;caller number;called number;line;
'   date;CALL;connection;extension;own number;dialed number;line;
'   date;CONNECT;connection;extension;number;
'   date;DISCONNECT;connection;seconds;
' The date is dd.MM.yy HH:mm:ss. A test (or the program's standard input, see Program) says what
' happens on the line.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class CallMonitorServer

    Private mListener As TcpListener
    Private ReadOnly mClients As New List(Of TcpClient)
    Private ReadOnly mLock As New Object
    Private mNextConnection As Integer
    Private mStopping As Boolean

    ''' <summary>The router's own number, used as the called number of a RING and the caller of a CALL.</summary>
    Public OwnNumber As String = "5551000"
    ''' <summary>The line the calls come in on.</summary>
    Public LineName As String = "SIP0"

    ''' <summary>Starts listening on 127.0.0.1:port (0 lets the system choose). Returns the bound port.</summary>
    Public Function Start(ByVal port As Integer) As Integer
        mStopping = False
        mListener = New TcpListener(IPAddress.Loopback, port)
        mListener.Start()
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Name = "Call monitor accept"
        t.Start()
        Return CType(mListener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Sub [Stop]()
        mStopping = True
        Try
            If mListener IsNot Nothing Then mListener.Stop()
        Catch ex As Exception
        End Try
        SyncLock mLock
            For Each c As TcpClient In mClients
                Try
                    c.Close()
                Catch ex As Exception
                End Try
            Next
            mClients.Clear()
        End SyncLock
    End Sub

    ''' <summary>The number of clients connected.</summary>
    Public ReadOnly Property ClientCount As Integer
        Get
            SyncLock mLock
                Return mClients.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits until at least one client is connected (False after the timeout).</summary>
    Public Function WaitForClient(ByVal timeoutMs As Integer) As Boolean
        Dim until As DateTime = DateTime.UtcNow.AddMilliseconds(timeoutMs)
        Do While ClientCount = 0
            If DateTime.UtcNow > until Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>An incoming call from caller: RING. Returns the connection number.</summary>
    Public Function Ring(ByVal caller As String) As Integer
        Dim id As Integer = NextConnection()
        Send("RING;" & id.ToString & ";" & caller & ";" & OwnNumber & ";" & LineName & ";")
        Return id
    End Function

    ''' <summary>An outgoing call from an extension to number: CALL. Returns the connection number.</summary>
    Public Function [Call](ByVal extension As Integer, ByVal number As String) As Integer
        Dim id As Integer = NextConnection()
        Send("CALL;" & id.ToString & ";" & extension.ToString & ";" & OwnNumber & ";" & number & ";" & LineName & ";")
        Return id
    End Function

    ''' <summary>The call with this connection number was answered (by extension, with number).</summary>
    Public Sub Connect(ByVal connection As Integer, ByVal extension As Integer, ByVal number As String)
        Send("CONNECT;" & connection.ToString & ";" & extension.ToString & ";" & number & ";")
    End Sub

    ''' <summary>The call with this connection number ended after seconds.</summary>
    Public Sub Disconnect(ByVal connection As Integer, ByVal seconds As Integer)
        Send("DISCONNECT;" & connection.ToString & ";" & seconds.ToString & ";")
    End Sub

    ''' <summary>Sends one event line (the date is put in front) to every client.</summary>
    Public Sub Send(ByVal eventFields As String)
        Dim data As Byte() = Encoding.ASCII.GetBytes(DateTime.Now.ToString("dd.MM.yy HH:mm:ss") & ";" & eventFields & vbCrLf)
        SyncLock mLock
            For Each c As TcpClient In mClients.ToArray()
                Try
                    c.GetStream().Write(data, 0, data.Length)
                Catch ex As Exception
                    mClients.Remove(c)
                End Try
            Next
        End SyncLock
    End Sub

    Private Function NextConnection() As Integer
        SyncLock mLock
            Dim id As Integer = mNextConnection
            mNextConnection = (mNextConnection + 1) Mod 10
            Return id
        End SyncLock
    End Function

    Private Sub AcceptLoop()
        Do While Not mStopping
            Try
                Dim c As TcpClient = mListener.AcceptTcpClient()
                SyncLock mLock
                    mClients.Add(c)
                End SyncLock
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

End Class
