' Stand-in for the wires of a phone device: the loopback control port through which a test or a
' script plays the telephone line and the handset. It listens on 127.0.0.1 only. One text command
' per line goes in (RING, CID name|number, DTMF digits, HANGUP, ...); the device answers "OK <cmd>"
' and reports what the program makes it do ("ANSWER", "DIAL 555", "PLAY file", ...) to every
' connected client.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class DeviceControlPort

    ''' <summary>Raised on the client's reader thread for each command line received.</summary>
    Public Event CommandReceived(ByVal command As String, ByVal argument As String, ByRef reply As String)

    Private ReadOnly mName As String
    Private mListener As TcpListener
    Private mAcceptThread As Thread
    Private ReadOnly mClients As New List(Of TcpClient)
    Private ReadOnly mLock As New Object
    Private ReadOnly mReported As New List(Of String)
    Private mStopping As Boolean

    Public Sub New(ByVal name As String)
        mName = name
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>The port actually bound (0 when not listening).</summary>
    Public ReadOnly Property Port As Integer
        Get
            If mListener Is Nothing Then Return 0
            Return CType(mListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Starts listening on 127.0.0.1:port (0 lets the system choose). Returns the bound port.</summary>
    Public Function Start(ByVal portNumber As Integer) As Integer
        If mListener IsNot Nothing Then Return Port
        mStopping = False
        mListener = New TcpListener(IPAddress.Loopback, portNumber)
        mListener.Start()
        mAcceptThread = New Thread(AddressOf AcceptLoop)
        mAcceptThread.IsBackground = True
        mAcceptThread.Name = "PhoneDevice control " & mName
        mAcceptThread.Start()
        Return Port
    End Function

    Public Sub [Stop]()
        mStopping = True
        Try
            If mListener IsNot Nothing Then mListener.Stop()
        Catch ex As Exception
        End Try
        mListener = Nothing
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

    ''' <summary>Everything the device has reported so far, oldest first.</summary>
    Public Function Reported() As String()
        SyncLock mLock
            Return mReported.ToArray()
        End SyncLock
    End Function

    ''' <summary>Sends one report line to every connected client and keeps it in Reported.</summary>
    Public Sub Report(ByVal text As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes(text & vbLf)
        SyncLock mLock
            mReported.Add(text)
            For Each c As TcpClient In mClients.ToArray()
                Try
                    c.GetStream().Write(data, 0, data.Length)
                Catch ex As Exception
                    mClients.Remove(c)
                End Try
            Next
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Do While Not mStopping
            Dim client As TcpClient
            Try
                client = mListener.AcceptTcpClient()
            Catch ex As Exception
                Exit Do
            End Try
            SyncLock mLock
                mClients.Add(client)
            End SyncLock
            Dim t As New Thread(AddressOf ClientLoop)
            t.IsBackground = True
            t.Name = "PhoneDevice client " & mName
            t.Start(client)
        Loop
    End Sub

    Private Sub ClientLoop(ByVal state As Object)
        Dim client As TcpClient = CType(state, TcpClient)
        Try
            Dim reader As New StreamReader(client.GetStream(), Encoding.UTF8)
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                line = line.Trim()
                If line = "" Then Continue Do
                Dim cmd As String = line
                Dim arg As String = ""
                Dim sp As Integer = line.IndexOf(" "c)
                If sp > 0 Then
                    cmd = line.Substring(0, sp)
                    arg = line.Substring(sp + 1).Trim()
                End If
                cmd = cmd.ToUpperInvariant()
                Dim reply As String = Nothing
                Try
                    RaiseEvent CommandReceived(cmd, arg, reply)
                Catch ex As Exception
                    reply = "ERR " & ex.Message
                End Try
                If reply Is Nothing Then reply = "ERR unknown command " & cmd
                Dim data As Byte() = Encoding.UTF8.GetBytes(reply & vbLf)
                SyncLock mLock
                    client.GetStream().Write(data, 0, data.Length)
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
        SyncLock mLock
            mClients.Remove(client)
        End SyncLock
        Try
            client.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
