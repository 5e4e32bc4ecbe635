' Provides the connection plumbing of the web server: per-address hit tracking that blocks an
' address after rapid repeated hits, the asynchronous receive loop, and the send routines.
' ReadCallback decodes each received chunk as UTF-8 with a decoder kept per connection, hands the
' text and the connection's StateObject to gWebServer.ServerRead, then queues the next receive on
' the same socket. Both Send overloads deliver bytes over one of three channels chosen from the
' StateObject (a myhs client, an SSL stream or the plain socket) and use its disconnect counter to
' decide when to close.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports HomeSeerAPI
Imports System.Web
Imports System.Web.UI
Imports System.IO
Imports HomeSeer.PluginSdk

Partial Friend Class Web_Server

    Public Class RegLinks
        Public wpdObj As HomeSeerAPI.WebPageDesc
    End Class
    ''' <summary>
    ''' Tracks one client address: Hit records request times and switches the status to Block when
    ''' too many arrive too close together, raising Blocked; Block and Reset set the status
    ''' directly.
    ''' </summary>
    Friend Class IPAddressTrack
        Public Event Blocked(ByRef Sender As IPAddressTrack)
        Public Event UnBlocked(ByRef Sender As IPAddressTrack)
        Private IP As String = ""
        Private Stat As IPAT_Status = IPAT_Status.Unknown
        Private Initialized As Boolean = False
        Public IPBlock_Type As BType
        Public Block_Time As Stopwatch

        ''' <summary>
        ''' Times of the most recent hits, oldest first; created on the first Hit and trimmed there
        ''' to IPBlock_Failures + 1 entries.
        ''' </summary>
        Private HitCol As List(Of DateTime)

        ''' <summary>
        ''' A blank or Nothing address leaves the status Unknown and IP empty; Hit does not check
        ''' this and still records times.
        ''' </summary>
        Public Sub New(ByVal Address As String)
            If Not Address Is Nothing AndAlso Not Address.Trim = "" Then
                IP = Address
                Initialized = True
                Stat = IPAT_Status.OK
            End If
        End Sub

        Public ReadOnly Property Status() As IPAT_Status
            Get
                Return Stat
            End Get
        End Property

        Public ReadOnly Property IPAddress() As String
            Get
                Return IP
            End Get
        End Property

        ''' <summary>
        ''' Example with IPBlock_Failures = 3 and IPBlock_Fail_IntervalSeconds = 10: the first four
        ''' hits are only stored; the fifth makes five entries, the oldest is dropped, and if each
        ''' of the three gaps between the remaining four is at most 10 seconds the address is
        ''' blocked.
        ''' </summary>
        Public Sub Hit()
            ' A blocked or permanent address is not counted further; a type never set becomes
            ' Temporary on its first counted hit.
            If Stat = IPAT_Status.Block OrElse IPBlock_Type = BType.Permanent Then Exit Sub
            If IPBlock_Type = BType.Not_Set Then IPBlock_Type = BType.Temporary

            If HitCol Is Nothing Then
                HitCol = New List(Of DateTime)
                If ((gDebug And Scheduler.Classes.DebugType.DEBUG_SERVER) = Scheduler.Classes.DebugType.DEBUG_SERVER) Then
                    fDEBUG_SERVER("IPBlocking: HIT created a new time collection for address: " & IP)
                End If
            End If

            Dim first As DateTime = System.DateTime.Now

            HitCol.Add(first)

            'get rid of old entries
            If HitCol.Count > Global_Vars.IPBlock_Failures + 1 Then

                If ((gDebug And Scheduler.Classes.DebugType.DEBUG_SERVER) = Scheduler.Classes.DebugType.DEBUG_SERVER) Then
                    fDEBUG_SERVER("IPBlocking: HIT has " & HitCol.Count.ToString & " entries - removing until it is down to " & (Global_Vars.IPBlock_Failures + 1).ToString & " for address: " & IP)
                End If
                ' Drops the oldest entries until exactly IPBlock_Failures + 1 remain, so only the
                ' latest hits are judged.
                Do Until HitCol.Count = Global_Vars.IPBlock_Failures + 1
                    HitCol.RemoveAt(0)
                Loop

                ' One gap longer than the interval ends the call without blocking; the kept times
                ' are judged again on the next hit.
                Dim second As DateTime
                'see if all entries are less than failure interval apart
                For i As Integer = 0 To HitCol.Count - 2
                    first = HitCol.Item(i)
                    second = HitCol.Item(i + 1)
                    ' Only a gap strictly longer than the interval counts as slow, so hits exactly
                    ' that many seconds apart still lead to a block.
                    If second.Subtract(first) > New TimeSpan(0, 0, 0, Global_Vars.IPBlock_Fail_IntervalSeconds) Then
                        Exit Sub ' too far apart, clean up next time
                    End If
                Next

                If ((gDebug And Scheduler.Classes.DebugType.DEBUG_SERVER) = Scheduler.Classes.DebugType.DEBUG_SERVER) Then
                    fDEBUG_SERVER("IPBlocking: HIT has " & (HitCol.Count - 2).ToString & " entries less than " & Global_Vars.IPBlock_Fail_IntervalSeconds.ToString & " apart (failure interval) for address: " & IP & " Hit times are: ")
                End If
                For i As Integer = 0 To HitCol.Count - 2
                    first = HitCol.Item(i)
                    second = HitCol.Item(i + 1)
                    If ((gDebug And Scheduler.Classes.DebugType.DEBUG_SERVER) = Scheduler.Classes.DebugType.DEBUG_SERVER) Then
                        fDEBUG_SERVER("IPBlocking: HIT times: " & first.ToLongTimeString & "/" & second.ToLongTimeString & " which is an interval of " & second.Subtract(first).ToString & " for address: " & IP)
                    End If
                Next
                'all are below the time threshold, so BLOCK!
                If ((gDebug And Scheduler.Classes.DebugType.DEBUG_SERVER) = Scheduler.Classes.DebugType.DEBUG_SERVER) Then
                    fDEBUG_SERVER("IPBlocking: HIT is BLOCKING " & IP)
                End If
                ' Once blocked, Hit returns at once until Reset sets the status back to OK.
                Stat = IPAT_Status.Block
                RaiseEvent Blocked(Me)
            End If
        End Sub

        ''' <summary>
        ''' Blocks without looking at hit times and leaves IPBlock_Type unchanged.
        ''' </summary>
        Public Sub Block()
            Stat = IPAT_Status.Block
            RaiseEvent Blocked(Me)
        End Sub

        ''' <summary>
        ''' Stored hit times and IPBlock_Type are kept, so the next Hit is judged together with hits
        ''' recorded before the reset.
        ''' </summary>
        Public Sub Reset()
            Stat = IPAT_Status.OK
            RaiseEvent UnBlocked(Me)
        End Sub

        Public Enum IPAT_Status As Integer
            OK = 1
            Block = 2
            Unknown = 0
        End Enum

        ''' <summary>
        ''' Not_Set (0) is the initial value; Permanent makes every Hit return without recording.
        ''' </summary>
        Public Enum BType As Integer
            Not_Set
            Temporary
            Permanent
        End Enum
    End Class

    Private Class StateObject1

        ' Client socket.
        Public workSocket As Socket
        ' Size of receive buffer.
        Public Shared BufferSize As Integer = 1024
        ' Receive buffer.
        Public Buffer(1024) As Byte
    End Class

    Private Class session_entry
        Public user As String
        Public login_time As DateTime
    End Class


    Private Class RDC
        Public dvRef As Integer = 0
        Public key As String = ""
    End Class

    ' One decoder per connection keeps the bytes of a character that ends one chunk for the next.
    Private Shared ReadOnly utf8Decoders As New System.Runtime.CompilerServices.ConditionalWeakTable(Of StateObject, Decoder)

    ''' <summary>
    ''' Handles one received chunk; while the socket stays connected it queues the next receive with
    ''' itself as the callback, which forms the read loop of a connection.
    ''' </summary>
    Private Shared Sub ReadCallback(ByVal ar As IAsyncResult)

        Dim content As String = ""
        Dim state As StateObject = Nothing
        Dim handler As Socket = Nothing
        Try
            ' If the async state cannot be read, handler stays Nothing and the check below ends
            ' this connection's loop with no further receive.
            state = CType(ar.AsyncState, StateObject)
            handler = state.workSocket
        Catch ex As Exception
            WriteMon("Error", "In ReadCallback:" & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Try
            If handler Is Nothing Then Exit Sub
            If Not handler.Connected Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try


        Try
            Dim bytesRead As Integer = handler.EndReceive(ar)

            ' A count of zero, handled in the Else branch, means the peer has closed its side, so
            ' the socket is shut down and closed and no receive is queued.
            If bytesRead > 0 Then
                ' Each chunk is decoded and passed on by itself; a character cut at the end of the
                ' chunk is held by the connection's decoder and completed by the next chunk.
                Dim dec As Decoder = utf8Decoders.GetValue(state, Function(s As StateObject) System.Text.Encoding.UTF8.GetDecoder())
                ' GetCharCount and GetChars include bytes held over from the previous chunk and
                ' hold back an incomplete trailing sequence: a two-byte character whose first byte
                ' ends one chunk yields no char there and appears at the start of the next chunk's
                ' text. The table entry lives as long as the StateObject, so nothing removes it on
                ' close.
                Dim chars(dec.GetCharCount(state.buffer, 0, bytesRead) - 1) As Char
                content = New String(chars, 0, dec.GetChars(state.buffer, 0, bytesRead, chars, 0))
                state.bytesRead = bytesRead

                ' all data has been read, so do something with it!
                If (gDebug And Scheduler.Classes.DebugType.DEBUG_SERVER) <> 0 Then
                    Try
                        Dim tmpdata(bytesRead) As Byte
                        Array.Copy(state.buffer, tmpdata, bytesRead)
                        WriteServerData(state.index, tmpdata)
                    Catch ex As Exception

                    End Try


                End If

                Try
                    ' A request longer than one chunk reaches ServerRead over several calls with
                    ' the same state; its exceptions are swallowed so the loop goes on.
                    gWebServer.ServerRead(content, state)
                Catch ex As Exception
                    ' do nothing for now, server will close the socket
                End Try

                ' Not all data received. Get more.
                Try
                    ' Queued only after ServerRead returns, so chunks of one connection are
                    ' handled one at a time, and only if ServerRead or Send has not closed the
                    ' socket.
                    If state.workSocket.Connected Then
                        handler.BeginReceive(state.buffer, 0, BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
                    End If
                Catch ex As Exception
                End Try
            Else
                ' closing connection should be ok, to close if zero bytes returned??
                state.workSocket.Shutdown(SocketShutdown.Both)
                state.workSocket.Close()
            End If

        Catch ex As SocketException When ex.ErrorCode = 10054 'Connection Reset by client. Don't log this as an error. User probably just hit refresh.
            fDEBUG_SERVER("Web Server ex0 Exception: " & ex.Message)
        Catch ex As SocketException
            fDEBUG_SERVER("Web Server ex1 Exception: " & ex.Message)
        Catch ex As Exception
            fDEBUG_SERVER("Web Server ex2 Exception: " & ex.Message)
        End Try

    End Sub 'ReadCallback

    'Receive defined in clsWebServerClass

    Friend Shared Sub Send(ByRef state As StateObject, ByRef byteData() As Byte, ByVal length As Integer)

        ' A nonzero MYHSClientID takes priority over SSL, and the plain socket is used only when
        ' neither applies; the myhs route passes the whole array regardless of length. Example:
        ' disconnect = 2 keeps the connection through two sends and closes it after the third.
        ' Exceptions are swallowed.
        Dim bytessent As Integer

        'The "disconnect" property is used by the controlling process 
        'to tell the send subroutines when to close the connection.  Set to 0 when no disconnect is
        'wanted. Otherwise set to the number of "no-disconnect" sends (to allow for multiple sends)
        'disconnect should be decremented before each send and the state.disconnect property should 
        'be examined at the end of the send to determine if the connection should be closed
        Try
            If state.MYHSClientID <> 0 Then
                myhs.SendToMYHSFromWebServer(state.MYHSClientID, byteData)
                state.disconnect -= 1
                If state.disconnect < 0 Then
                    myhs.DisconnectFromWebServer(state.MYHSClientID)
                End If

            ElseIf state._IsSSL Then
                'check if connected because it might be disconnected while sending a file
                If state._tcpclientssl.Connected Then state._SSLStream.Write(byteData, 0, length)
                state.disconnect -= 1
                If state.disconnect < 0 Then
                    state._SSLStream.Flush()
                    state._SSLStream.Close()
                    state._tcpclientssl.Close()
                End If

            Else
                ' A closed plain socket sends nothing and leaves disconnect unchanged, whereas the
                ' SSL route above lowers it even when its client is disconnected.
                If state.workSocket.Connected Then

                    Do
                        ' Socket.Send may accept fewer bytes than asked, so the offset advances by
                        ' each returned count; length 5000 might go out as 4096 then 904.
                        bytessent += state.workSocket.Send(byteData, bytessent, length - bytessent, SocketFlags.None)
                    Loop Until bytessent >= length
                    state.disconnect -= 1
                    If state.disconnect < 0 Then
                        state.workSocket.Shutdown(SocketShutdown.Both)
                        state.workSocket.Close()
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub 'Send

    ''' <summary>
    ''' Encodes data with WebEncoding and sends every resulting byte over the same three routes with
    ''' the same disconnect counting; it also logs a debug line when the plain socket is closed.
    ''' </summary>
    Friend Shared Sub Send(ByRef state As StateObject, ByRef data As String)

        Dim byteData() As Byte
        Dim length As Integer
        Dim bytessent As Integer

        Try
            byteData = WebEncoding.GetBytes(data)
            length = byteData.Length

            If state.MYHSClientID <> 0 Then
                myhs.SendToMYHSFromWebServer(state.MYHSClientID, byteData)
                state.disconnect -= 1
                If state.disconnect < 0 Then
                    myhs.DisconnectFromWebServer(state.MYHSClientID)
                End If
            ElseIf state._IsSSL Then
                If state._tcpclientssl.Connected Then state._SSLStream.Write(byteData, 0, length)
                state.disconnect -= 1
                If state.disconnect < 0 Then
                    state._SSLStream.Flush()
                    state._SSLStream.Close()
                    state._tcpclientssl.Close()
                End If

            Else
                If state.workSocket.Connected Then

                    Do
                        bytessent += state.workSocket.Send(byteData, bytessent, length - bytessent, SocketFlags.None)
                    Loop Until bytessent >= length
                    state.disconnect -= 1
                    If state.disconnect < 0 Then
                        state.workSocket.Shutdown(SocketShutdown.Both)
                        state.workSocket.Close()
                    End If
                Else
                    If (gDebug And Scheduler.Classes.DebugType.DEBUG_SERVER) = Scheduler.Classes.DebugType.DEBUG_SERVER Then
                        fDEBUG_SERVER("In web server Send-2, cannot send - connection is CLOSED")
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Both overrides hand the request straight to the base clsPageBuilder.
    ''' </summary>
    Public Class confPageBuilder
        Inherits PageBuilderAndMenu.clsPageBuilder

        Sub New(ByVal pagename As String)
            MyBase.New(pagename)
        End Sub

        Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
            Return MyBase.postBackProc(state, Data)
        End Function
        Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
            Return MyBase.GetPage(state, queryString)
        End Function
    End Class

    ''' <summary>
    ''' Values run 1, 2, 3 in the listed order, since only the first is numbered explicitly.
    ''' </summary>
    Public Enum run_status_values As Integer
        RUN_STATUS_RUNNING = 1
        RUN_STATUS_START_ERROR
        RUN_STATUS_NOT_STARTED
    End Enum


End Class
