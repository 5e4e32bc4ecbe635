' Stand-in for the hands of the person at the Z-Wave devices: a text port on 127.0.0.1 (and the
' console) through which a test makes a node report a value and reads what the core sent. One
' command per line, answered with one line (several for LIST commands, ended by ".").
'   LEVEL node value        the node takes the value and reports it (switch/dimmer level,
'                           sensor temperature in tenths, thermostat mode)
'   REPORT node hex bytes   the node sends this command (e.g. REPORT 5 31 05 01 22 02 D0)
'   NODES                   the nodes: id, name, level, mode, setpoints
'   SENT                    the SEND_DATA commands the core sent, "node: bytes"
'   FRAMES                  every frame the core sent
'   STATUS                  CONNECTED or WAITING

Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class ControlPort

    Private ReadOnly mController As SerialApiController
    Private mListener As TcpListener

    Public Sub New(ByVal controller As SerialApiController)
        mController = controller
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            If mListener Is Nothing Then Return 0
            Return CType(mListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Function Start(ByVal portNumber As Integer) As Integer
        mListener = New TcpListener(IPAddress.Loopback, portNumber)
        mListener.Start()
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Name = "Z-Wave controller stand-in control"
        t.Start()
        Return Port
    End Function

    Private Sub AcceptLoop()
        While True
            Try
                Dim c As TcpClient = mListener.AcceptTcpClient()
                Dim t As New Thread(AddressOf ClientLoop)
                t.IsBackground = True
                t.Start(c)
            Catch ex As Exception
                Exit While
            End Try
        End While
    End Sub

    Private Sub ClientLoop(ByVal state As Object)
        Dim c As TcpClient = CType(state, TcpClient)
        Try
            Using s As NetworkStream = c.GetStream
                Dim r As New StreamReader(s, Encoding.ASCII)
                Dim w As New StreamWriter(s, Encoding.ASCII)
                w.AutoFlush = True
                While True
                    Dim line As String = r.ReadLine()
                    If line Is Nothing Then Exit While
                    w.WriteLine(Execute(line))
                End While
            End Using
        Catch ex As Exception
        End Try
        Try
            c.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs one command line and gives the answer text.
    ''' </summary>
    Public Function Execute(ByVal line As String) As String
        If line Is Nothing Then Return "ERROR empty"
        Dim parts() As String = line.Trim.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return "ERROR empty"
        Try
            Select Case parts(0).ToUpperInvariant
                Case "LEVEL"
                    If parts.Length < 3 Then Return "ERROR LEVEL node value"
                    If mController.ReportLevel(CByte(parts(1)), CInt(parts(2))) Then Return "OK"
                    Return "ERROR no node " & parts(1)
                Case "REPORT"
                    If parts.Length < 3 Then Return "ERROR REPORT node hex bytes"
                    Dim b As New List(Of Byte)
                    For i As Integer = 2 To parts.Length - 1
                        b.Add(Convert.ToByte(parts(i), 16))
                    Next
                    mController.SendNodeReport(CByte(parts(1)), b.ToArray)
                    Return "OK"
                Case "NODES"
                    Dim sb As New StringBuilder
                    For Each n As StandInNode In mController.Nodes.Values
                        Dim sp As New List(Of String)
                        For Each kv As KeyValuePair(Of Byte, Integer) In n.Setpoints
                            sp.Add(kv.Key.ToString & "=" & kv.Value.ToString)
                        Next
                        sb.AppendLine(n.NodeId.ToString & " " & n.Name.Replace(" ", "_") & " level=" & n.Level.ToString & " mode=" & n.ThermostatMode.ToString & " temp=" & n.Temperature.ToString & " setpoints=" & String.Join(",", sp.ToArray))
                    Next
                    sb.Append(".")
                    Return sb.ToString
                Case "SENT"
                    Return String.Join(vbCrLf, mController.SentToNodes) & If(mController.SentToNodes.Length > 0, vbCrLf, "") & "."
                Case "FRAMES"
                    Return String.Join(vbCrLf, mController.ReceivedFrames) & If(mController.ReceivedFrames.Length > 0, vbCrLf, "") & "."
                Case "STATUS"
                    Return If(mController.Connected, "CONNECTED", "WAITING")
                Case Else
                    Return "ERROR unknown command " & parts(0)
            End Select
        Catch ex As Exception
            Return "ERROR " & ex.Message
        End Try
    End Function

End Class
