' Stand-in for a Z-Wave controller (the USB/serial stick behind a network serial server) as the
' core's Z-Wave code talks to it over TCP: it listens on one port on 127.0.0.1, acknowledges every
' frame, and answers the serial-API functions the core sends at start and in use - init data with
' the node list, node protocol info, home id and node id, capabilities, library version, random
' bytes, SEND_DATA with its callback and the node's report, node information, routing and
' neighbour functions. Node reports can be sent at any time (SendNodeReport).

Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class SerialApiController

    ''' <summary>The controller's own node id and home id.</summary>
    Public ReadOnly OwnNodeId As Byte = 1
    Public HomeId As UInteger = &HC0FFEE01UI
    Public SerialApiVersion As Byte = 5
    Public LibraryVersion As String = "Z-Wave 2.78"
    Public LibraryType As Byte = 1             ' static controller

    Public ReadOnly Nodes As New SortedDictionary(Of Byte, StandInNode)

    ''' <summary>Every frame the host sent, oldest first (as "REQ 13 02 03 25 01 FF 25 05").</summary>
    Private ReadOnly mReceived As New List(Of String)
    ''' <summary>The payloads of the SEND_DATA frames (node, then class, command, parameters).</summary>
    Private ReadOnly mSent As New List(Of String)

    Private mListener As TcpListener
    Private mAcceptThread As Thread
    Private mClient As TcpClient
    Private mStream As NetworkStream
    Private ReadOnly mWriteLock As New Object
    Private ReadOnly mLogLock As New Object
    Private mStopping As Boolean
    Private ReadOnly mRandom As New Random

    Public Event Log(ByVal text As String)

    Public Sub New()
        Dim ctl As New StandInNode(OwnNodeId, "Controller", &H2, &H1)
        ctl.BasicClass = &H2
        Nodes(ctl.NodeId) = ctl
        Nodes(2) = New StandInNode(2, "Switch", &H10, &H1, &H25, &H27, &H72, &H86, &H85)
        Nodes(3) = New StandInNode(3, "Dimmer", &H11, &H1, &H26, &H27, &H72, &H86, &H85)
        Nodes(4) = New StandInNode(4, "Thermostat", &H8, &H6, &H40, &H42, &H43, &H44, &H45, &H31, &H72, &H86, &H85)
        Nodes(5) = New StandInNode(5, "Temperature Sensor", &H21, &H1, &H31, &H72, &H86, &H85)
    End Sub

    ''' <summary>The port actually bound (0 when not listening).</summary>
    Public ReadOnly Property Port As Integer
        Get
            If mListener Is Nothing Then Return 0
            Return CType(mListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>True while the core is connected.</summary>
    Public ReadOnly Property Connected As Boolean
        Get
            Return mClient IsNot Nothing AndAlso mClient.Connected
        End Get
    End Property

    ''' <summary>Starts listening on address:port (port 0 lets the system choose); returns the port.</summary>
    Public Function Start(ByVal address As IPAddress, ByVal portNumber As Integer) As Integer
        mStopping = False
        mListener = New TcpListener(address, portNumber)
        mListener.Start()
        mAcceptThread = New Thread(AddressOf AcceptLoop)
        mAcceptThread.IsBackground = True
        mAcceptThread.Name = "Z-Wave controller stand-in"
        mAcceptThread.Start()
        Return Port
    End Function

    Public Sub [Stop]()
        mStopping = True
        Try
            If mListener IsNot Nothing Then mListener.Stop()
        Catch ex As Exception
        End Try
        Try
            If mClient IsNot Nothing Then mClient.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Function ReceivedFrames() As String()
        SyncLock mLogLock
            Return mReceived.ToArray
        End SyncLock
    End Function

    Public Function SentToNodes() As String()
        SyncLock mLogLock
            Return mSent.ToArray
        End SyncLock
    End Function

    Private Sub AcceptLoop()
        While Not mStopping
            Try
                Dim c As TcpClient = mListener.AcceptTcpClient()
                ' One host at a time, as a serial line: a new connection replaces the old one.
                Try
                    If mClient IsNot Nothing Then mClient.Close()
                Catch ex As Exception
                End Try
                mClient = c
                mStream = c.GetStream
                RaiseEvent Log("host connected from " & c.Client.RemoteEndPoint.ToString)
                Dim t As New Thread(AddressOf ReadLoop)
                t.IsBackground = True
                t.Name = "Z-Wave controller stand-in reader"
                t.Start(c)
            Catch ex As Exception
                If mStopping Then Exit While
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Reads the host's bytes: single ACK/NAK/CAN bytes are taken as they come; a frame (SOF,
    ''' length, bytes) is checked, acknowledged (or NAKed when the checksum is wrong) and handled.
    ''' </summary>
    Private Sub ReadLoop(ByVal state As Object)
        Dim c As TcpClient = CType(state, TcpClient)
        Dim s As NetworkStream = c.GetStream
        Try
            While Not mStopping AndAlso c.Connected
                Dim b As Integer = s.ReadByte()
                If b < 0 Then Exit While
                If b <> SerialApiFrame.SOF Then Continue While
                Dim len As Integer = s.ReadByte()
                If len < 3 Then Continue While
                Dim body(len - 1) As Byte
                Dim got As Integer = 0
                While got < len
                    Dim n As Integer = s.Read(body, got, len - got)
                    If n <= 0 Then Exit While
                    got += n
                End While
                If got < len Then Exit While
                Dim whole(len) As Byte
                whole(0) = CByte(len)
                Array.Copy(body, 0, whole, 1, len)
                If SerialApiFrame.Checksum(whole, 0, len - 1) <> whole(len) Then
                    WriteBytes(New Byte() {SerialApiFrame.NAK})
                    Continue While
                End If
                WriteBytes(New Byte() {SerialApiFrame.ACK})
                Dim data(len - 4) As Byte
                Array.Copy(body, 2, data, 0, len - 3)
                Dim f As New SerialApiFrame(body(0), body(1), data)
                SyncLock mLogLock
                    mReceived.Add(f.ToString)
                End SyncLock
                RaiseEvent Log("<- " & f.ToString)
                Try
                    HandleFrame(f)
                Catch ex As Exception
                    RaiseEvent Log("error handling " & f.ToString & ": " & ex.Message)
                End Try
            End While
        Catch ex As Exception
        End Try
        RaiseEvent Log("host disconnected")
    End Sub

    Private Sub WriteBytes(ByVal b As Byte())
        SyncLock mWriteLock
            If mStream Is Nothing Then Return
            mStream.Write(b, 0, b.Length)
            mStream.Flush()
        End SyncLock
    End Sub

    Private Sub Send(ByVal frameType As Byte, ByVal functionId As Byte, ByVal ParamArray data As Byte())
        Dim f As New SerialApiFrame(frameType, functionId, data)
        RaiseEvent Log("-> " & f.ToString)
        WriteBytes(f.ToBytes)
        ' Frames follow each other the way a controller paces them.
        Thread.Sleep(10)
    End Sub

    ''' <summary>
    ''' A node sends a command to the controller (APPLICATION_COMMAND_HANDLER): receive status, the
    ''' node, the length, the command.
    ''' </summary>
    Public Sub SendNodeReport(ByVal nodeId As Byte, ByVal command As Byte())
        If command Is Nothing OrElse command.Length = 0 Then Return
        Dim d As New List(Of Byte)
        d.Add(0)
        d.Add(nodeId)
        d.Add(CByte(command.Length))
        d.AddRange(command)
        Send(SerialApiFrame.REQUEST, &H4, d.ToArray)
    End Sub

    Private Function NodeBitmap() As Byte()
        Dim bm(28) As Byte
        For Each id As Byte In Nodes.Keys
            bm((id - 1) \ 8) = CByte(bm((id - 1) \ 8) Or (1 << ((id - 1) Mod 8)))
        Next
        Return bm
    End Function

    Private Sub HandleFrame(ByVal f As SerialApiFrame)
        If f.FrameType <> SerialApiFrame.REQUEST Then Return
        Dim d As Byte() = f.Data
        Select Case f.FunctionId
            Case &H2                                     ' SERIAL_API_GET_INIT_DATA
                Dim r As New List(Of Byte)
                r.Add(SerialApiVersion)
                r.Add(0)                                 ' capabilities: primary, not SUC
                r.Add(29)
                r.AddRange(NodeBitmap)
                r.Add(5)                                 ' chip type
                r.Add(0)                                 ' chip version
                Send(SerialApiFrame.RESPONSE, &H2, r.ToArray)

            Case &H41                                    ' ZW_GET_NODE_PROTOCOL_INFO
                Dim n As StandInNode = Nothing
                If d.Length > 0 AndAlso Nodes.TryGetValue(d(0), n) Then
                    Send(SerialApiFrame.RESPONSE, &H41, n.Capability, n.Security, 0, n.BasicClass, n.GenericClass, n.SpecificClass)
                Else
                    Send(SerialApiFrame.RESPONSE, &H41, 0, 0, 0, 0, 0, 0)
                End If

            Case &H20                                    ' MEMORY_GET_ID
                Send(SerialApiFrame.RESPONSE, &H20, CByte((HomeId >> 24) And &HFF), CByte((HomeId >> 16) And &HFF), CByte((HomeId >> 8) And &HFF), CByte(HomeId And &HFF), OwnNodeId)

            Case &H7                                     ' SERIAL_API_GET_CAPABILITIES
                Dim r As New List(Of Byte)(New Byte() {1, 0, &H0, &H0, &H0, &H1, &H0, &H1})
                Dim mask(31) As Byte
                For Each fid As Byte In New Byte() {&H2, &H3, &H7, &H8, &H13, &H15, &H16, &H1C, &H20, &H41, &H46, &H47, &H48, &H60, &H80}
                    mask((fid - 1) \ 8) = CByte(mask((fid - 1) \ 8) Or (1 << ((fid - 1) Mod 8)))
                Next
                r.AddRange(mask)
                Send(SerialApiFrame.RESPONSE, &H7, r.ToArray)

            Case &H15                                    ' ZW_GET_VERSION
                Dim txt(11) As Byte
                Dim libBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(LibraryVersion)
                Array.Copy(libBytes, 0, txt, 0, Math.Min(libBytes.Length, 11))
                Dim r As New List(Of Byte)(txt)
                r.Add(LibraryType)
                Send(SerialApiFrame.RESPONSE, &H15, r.ToArray)

            Case &H1C                                    ' ZW_GET_RANDOM
                Dim count As Integer = If(d.Length > 0, CInt(d(0)), 32)
                If count < 1 Or count > 32 Then count = 32
                Dim rnd(count - 1) As Byte
                mRandom.NextBytes(rnd)
                Dim r As New List(Of Byte)
                r.Add(1)
                r.Add(CByte(count))
                r.AddRange(rnd)
                Send(SerialApiFrame.RESPONSE, &H1C, r.ToArray)

            Case &H13                                    ' ZW_SEND_DATA: node, length, command, tx options, callback id
                If d.Length < 2 Then Return
                Dim nodeId As Byte = d(0)
                Dim plen As Integer = d(1)
                If d.Length < 2 + plen Then Return
                Dim payload(plen - 1) As Byte
                Array.Copy(d, 2, payload, 0, plen)
                Dim cbId As Byte = If(d.Length > 3 + plen, d(3 + plen), CByte(0))
                SyncLock mLogLock
                    mSent.Add(nodeId.ToString & ": " & SerialApiFrame.Hex(payload))
                End SyncLock
                Send(SerialApiFrame.RESPONSE, &H13, 1)
                Dim n As StandInNode = Nothing
                If Nodes.TryGetValue(nodeId, n) AndAlso n.NodeId <> OwnNodeId AndAlso n.IsListening Then
                    Send(SerialApiFrame.REQUEST, &H13, cbId, 0)          ' transmit complete OK
                    Dim reply As Byte() = n.Handle(payload)
                    If reply IsNot Nothing Then SendNodeReport(nodeId, reply)
                Else
                    Send(SerialApiFrame.REQUEST, &H13, cbId, 1)          ' no ACK from the node
                End If

            Case &H60                                    ' ZW_REQUEST_NODE_INFO
                Dim n As StandInNode = Nothing
                If d.Length > 0 AndAlso Nodes.TryGetValue(d(0), n) AndAlso n.IsListening Then
                    Send(SerialApiFrame.RESPONSE, &H60, 1)
                    Dim r As New List(Of Byte)
                    r.Add(&H84)                          ' node info received
                    r.Add(n.NodeId)
                    r.Add(CByte(3 + n.CommandClasses.Count))
                    r.Add(n.BasicClass)
                    r.Add(n.GenericClass)
                    r.Add(n.SpecificClass)
                    r.AddRange(n.CommandClasses)
                    Send(SerialApiFrame.REQUEST, &H49, r.ToArray)
                Else
                    Send(SerialApiFrame.RESPONSE, &H60, 0)
                End If

            Case &H80                                    ' GET_ROUTING_TABLE_LINE: every other node is a neighbour
                Dim bm As Byte() = NodeBitmap()
                If d.Length > 0 AndAlso d(0) > 0 Then bm((d(0) - 1) \ 8) = CByte(bm((d(0) - 1) \ 8) And Not (1 << ((d(0) - 1) Mod 8)))
                Send(SerialApiFrame.RESPONSE, &H80, bm)

            Case &H48                                    ' ZW_REQUEST_NODE_NEIGHBOR_UPDATE: node, callback id
                Dim cbId As Byte = If(d.Length > 1, d(1), CByte(0))
                Send(SerialApiFrame.REQUEST, &H48, cbId, &H21)       ' started
                Send(SerialApiFrame.REQUEST, &H48, cbId, &H22)       ' done

            Case &H46, &H47                              ' ZW_ASSIGN_RETURN_ROUTE / ZW_DELETE_RETURN_ROUTE
                Dim cbId As Byte = d(d.Length - 1)
                Send(SerialApiFrame.RESPONSE, f.FunctionId, 1)
                Send(SerialApiFrame.REQUEST, f.FunctionId, cbId, 0)

            Case &H56                                    ' ZW_GET_SUC_NODE_ID
                Send(SerialApiFrame.RESPONSE, &H56, 0)

            Case Else
                ' APPL_NODE_INFORMATION (03), SOFT_RESET (08), SEND_DATA_ABORT (16) and any other
                ' function: the acknowledgement is the whole answer.
        End Select
    End Sub

    ''' <summary>
    ''' The node's value changes (as when it is operated by hand) and it reports the new value.
    ''' </summary>
    Public Function ReportLevel(ByVal nodeId As Byte, ByVal value As Integer) As Boolean
        Dim n As StandInNode = Nothing
        If Not Nodes.TryGetValue(nodeId, n) Then Return False
        Select Case n.MainClass
            Case &H31 : n.Temperature = value
            Case &H40 : n.ThermostatMode = CByte(value And &H1F)
            Case Else : n.SetLevel(CByte(Math.Max(0, Math.Min(255, value))))
        End Select
        SendNodeReport(nodeId, n.ValueReport)
        Return True
    End Function

End Class
