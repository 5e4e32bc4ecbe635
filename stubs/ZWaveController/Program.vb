' Stand-in for a Z-Wave controller on the network, started as a console program:
'   ZWaveController [--port 6001] [--control 6002] [--address 127.0.0.1] [--quiet]
' The core is pointed at it with the interface "Ethernet" and the settings gZwaveIPAddress /
' gZwaveEthernetPort. Control commands (see ControlPort) come in on the control port and on the
' console; "QUIT" on the console ends the program.

Imports System.Net

Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 6001
        Dim controlPort As Integer = -1
        Dim address As IPAddress = IPAddress.Loopback
        Dim quiet As Boolean = False
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i).ToLowerInvariant
                Case "--port" : i += 1 : port = CInt(args(i))
                Case "--control" : i += 1 : controlPort = CInt(args(i))
                Case "--address" : i += 1 : address = IPAddress.Parse(args(i))
                Case "--quiet" : quiet = True
                Case Else
                    Console.Error.WriteLine("usage: ZWaveController [--port n] [--control n] [--address ip] [--quiet]")
                    Return 2
            End Select
            i += 1
        End While

        Dim ctl As New SerialApiController
        If Not quiet Then AddHandler ctl.Log, Sub(t As String) Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & t)
        Dim bound As Integer = ctl.Start(address, port)
        Dim cp As New ControlPort(ctl)
        Dim cbound As Integer = cp.Start(If(controlPort < 0, If(port = 0, 0, port + 1), controlPort))
        Console.WriteLine("Z-Wave controller listening on " & address.ToString & ":" & bound.ToString & ", control port " & cbound.ToString)
        Console.Out.Flush()

        While True
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then
                ' No console (started in the background): serve until the process is ended.
                System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
            End If
            If line.Trim.ToUpperInvariant = "QUIT" Then Exit While
            If line.Trim <> "" Then Console.WriteLine(cp.Execute(line))
        End While
        ctl.Stop()
        Return 0
    End Function

End Module
