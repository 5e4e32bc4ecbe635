Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace HSPI_HSTOUCH

    ''' <summary>
    ''' One request from a touch client, as the server's command handlers use it. A request is
    ''' one message of fields separated by "|" and ended by Chr(2):
    ''' cmd_type|id|cmd|parms, where parms is everything after the third "|" (it may hold more
    ''' "|"). dataArray holds all the fields of the message, so dataArray(0) is the type,
    ''' dataArray(1) the id, dataArray(2) the command and dataArray(3) on the parameters. cmd may
    ''' hold tab-separated parts (parts, split by the dispatcher). The handlers fill sRet with the
    ''' reply and dv with the device they work on.
    ''' </summary>
    Friend Class Command_Data
        Public id As String = ""
        Public cmd_type As String = ""
        Public cmd As String = ""
        Public parms As String = ""
        Public parts() As String
        Public sRet As String = ""
        Public dataArray() As String
        Public dv As Scheduler.Classes.DeviceClass
        ''' <summary>The whole message as received, without the Chr(2) end mark.</summary>
        Public data As String = ""
        Public sender As ClientConnection

        ''' <summary>
        ''' Splits one received message into its fields. A message with fewer than three "|"
        ''' leaves the missing fields empty.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal from As ClientConnection)
            If message Is Nothing Then message = ""
            data = message
            sender = from
            dataArray = Split(message, "|")
            Dim f() As String = Split(message, "|", 4)
            If f.Length > 0 Then cmd_type = f(0)
            If f.Length > 1 Then id = f(1).Trim
            If f.Length > 2 Then cmd = f(2)
            If f.Length > 3 Then parms = f(3)
            parts = Split(cmd, vbTab)
        End Sub
    End Class

    ''' <summary>
    ''' One connected touch client (a panel or the designer): the socket, who it is, whether it
    ''' has logged on, and its speaker link. Received bytes are cut into messages at Chr(2) and
    ''' each message is raised as LineReceived; the end of the connection is raised once as
    ''' LineDisconnected.
    ''' </summary>
    Friend Class ClientConnection

        ''' <summary>The kind of client, the third field of its CONNECT name.</summary>
        Public Enum Client_Types As Integer
            Client_Type_Unknown = 0
            Client_Type_HST_Client = 1
            Client_Type_HST_Designer = 2
        End Enum

        ''' <summary>The platform of the client, the fifth field of its CONNECT name.</summary>
        Public Enum Client_Platforms As Integer
            Client_Platform_Unknown = 0
            Client_Platform_Windows = 1
            Client_Platform_CE5 = 2
            Client_Platform_iOS = 3
            Client_Platform_Android = 4
        End Enum

        Public Event LineReceived(ByRef sender As ClientConnection, ByVal Command_Args As Command_Data)
        Public Event LineDisconnected(ByRef UserConn As ClientConnection)

        Public Name As String = ""
        Public ConnectionKey As Integer
        Public IsAuthenticated As Boolean
        ''' <summary>The user the client logged on as (its rights choose the devices it sees).</summary>
        Public user As String = ""
        ''' <summary>The id of the last request answered with OK; a repeat of it is answered again.</summary>
        Public Last_OK_Trans_ID As String = Nothing
        Public Speaker As SpeakerClient
        Public Client_Type As Integer
        Public Client_Version As String = ""
        Public Client_Platform As Integer
        ''' <summary>Set when the connection has ended; the server takes it out of its table.</summary>
        Public ReadyToRemove As Boolean

        Private mClient As TcpClient
        Private mStream As NetworkStream
        Private mEndPoint As IPEndPoint
        Private mReadBuffer(8191) As Byte
        Private mPending As New StringBuilder
        Private mSendLock As New Object
        Private mDisconnectRaised As Boolean

        Public Sub New(ByVal client As TcpClient)
            mClient = client
            Try
                mEndPoint = CType(client.Client.RemoteEndPoint, IPEndPoint)
            Catch ex As Exception
                mEndPoint = New IPEndPoint(IPAddress.None, 0)
            End Try
            Try
                mClient.NoDelay = True
                mStream = mClient.GetStream
            Catch ex As Exception
                mStream = Nothing
            End Try
        End Sub

        Public ReadOnly Property ConnectionID As IPEndPoint
            Get
                Return mEndPoint
            End Get
        End Property

        Public ReadOnly Property RemoteIPAddress As IPAddress
            Get
                Return mEndPoint.Address
            End Get
        End Property

        Public ReadOnly Property RemotePort As Integer
            Get
                Return mEndPoint.Port
            End Get
        End Property

        Public ReadOnly Property Connected As Boolean
            Get
                Try
                    Return mClient IsNot Nothing AndAlso mClient.Client IsNot Nothing AndAlso mClient.Connected
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' True when the client reports version 3.1 or later (its CONNECT version field, e.g.
        ''' "3.1.0.12"); those clients take the longer device and control replies.
        ''' </summary>
        Public ReadOnly Property IsVer3_1 As Boolean
            Get
                Return IsVer(3, 1)
            End Get
        End Property

        Public Function IsVer(ByVal major As Integer, ByVal minor As Integer) As Boolean
            If String.IsNullOrEmpty(Client_Version) Then Return False
            Dim p() As String = Client_Version.Trim.Split("."c)
            Dim ma As Integer, mi As Integer
            If Not Integer.TryParse(p(0), ma) Then Return False
            If p.Length > 1 Then Integer.TryParse(p(1), mi)
            If ma <> major Then Return ma > major
            Return mi >= minor
        End Function

        ''' <summary>
        ''' Starts reading from the client. Reading goes on in the background until the client
        ''' disconnects or Disconnect is called.
        ''' </summary>
        Public Sub ReadData()
            If mStream Is Nothing Then
                EndConnection()
                Exit Sub
            End If
            Try
                mStream.BeginRead(mReadBuffer, 0, mReadBuffer.Length, AddressOf ReadCallback, Nothing)
            Catch ex As Exception
                EndConnection()
            End Try
        End Sub

        Private Sub ReadCallback(ByVal ar As IAsyncResult)
            Dim n As Integer
            Try
                n = mStream.EndRead(ar)
            Catch ex As Exception
                n = 0
            End Try
            If n <= 0 Then
                EndConnection()
                Exit Sub
            End If

            Dim messages As New List(Of String)
            SyncLock mPending
                mPending.Append(Encoding.UTF8.GetString(mReadBuffer, 0, n))
                Dim s As String = mPending.ToString
                Dim i As Integer = s.IndexOf(ChrW(2))
                While i >= 0
                    messages.Add(s.Substring(0, i))
                    s = s.Substring(i + 1)
                    i = s.IndexOf(ChrW(2))
                End While
                mPending.Clear()
                mPending.Append(s)
            End SyncLock

            For Each m As String In messages
                ' Line ends or blanks between messages are not requests.
                Dim msg As String = m.Trim(ControlChars.Cr, ControlChars.Lf, ControlChars.NullChar)
                If msg.Trim = "" Then Continue For
                Try
                    RaiseEvent LineReceived(Me, New Command_Data(msg, Me))
                Catch ex As Exception
                    WriteMon("HSTouch Server Error", "Handling a client request: " & ex.Message, "", 0, "BravoBex", 0, True)
                End Try
            Next

            If ReadyToRemove Then Exit Sub
            ReadData()
        End Sub

        ''' <summary>
        ''' Sends text to the client as it is (the caller adds the Chr(2) end mark). False when the
        ''' client cannot be written to, which also ends the connection.
        ''' </summary>
        Public Function SendData(ByVal data As String) As Boolean
            If data Is Nothing Then Return True
            If mStream Is Nothing OrElse ReadyToRemove Then Return False
            Try
                Dim b() As Byte = Encoding.UTF8.GetBytes(data)
                SyncLock mSendLock
                    mStream.Write(b, 0, b.Length)
                    mStream.Flush()
                End SyncLock
                Return True
            Catch ex As Exception
                EndConnection()
                Return False
            End Try
        End Function

        Public Sub Disconnect()
            EndConnection()
        End Sub

        Private Sub EndConnection()
            Dim raise As Boolean = False
            SyncLock mSendLock
                Try
                    If mStream IsNot Nothing Then mStream.Close()
                Catch ex As Exception
                End Try
                Try
                    If mClient IsNot Nothing Then mClient.Close()
                Catch ex As Exception
                End Try
                If Not mDisconnectRaised Then
                    mDisconnectRaised = True
                    raise = True
                End If
                ReadyToRemove = True
                IsAuthenticated = False
            End SyncLock
            If raise Then
                Try
                    RaiseEvent LineDisconnected(Me)
                Catch ex As Exception
                End Try
            End If
        End Sub

    End Class

End Namespace
