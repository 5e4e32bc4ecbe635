' The call monitor stand-in as a program: CallMonitor [port] (default 1012, on 127.0.0.1). Each line
' of standard input is an event for the connected clients:
'   RING caller | CALL number | CONNECT [number] | DISCONNECT [seconds] | QUIT
' CONNECT and DISCONNECT refer to the last RING or CALL.
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 1012
        If args.Length > 0 AndAlso Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: CallMonitor [port]")
            Return 1
        End If
        Dim server As New CallMonitorServer
        port = server.Start(port)
        Console.WriteLine("Call monitor on 127.0.0.1:" & port.ToString)
        Dim last As Integer = 0
        Dim lastNumber As String = ""
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            Dim parts As String() = line.Trim.Split(New Char() {" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then Continue Do
            Dim arg As String = If(parts.Length > 1, parts(1).Trim, "")
            Select Case parts(0).ToUpperInvariant
                Case "RING"
                    lastNumber = arg
                    last = server.Ring(arg)
                Case "CALL"
                    lastNumber = arg
                    last = server.Call(1, arg)
                Case "CONNECT"
                    server.Connect(last, 1, If(arg <> "", arg, lastNumber))
                Case "DISCONNECT"
                    Dim secs As Integer = 0
                    Integer.TryParse(arg, secs)
                    server.Disconnect(last, secs)
                Case "QUIT"
                    Exit Do
                Case Else
                    Console.Error.WriteLine("unknown event: " & parts(0))
                    Continue Do
            End Select
            Console.WriteLine("sent " & line.Trim & " to " & server.ClientCount.ToString & " client(s)")
        Loop
        server.Stop()
        Return 0
    End Function

End Module
