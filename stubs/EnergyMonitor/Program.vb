' The energy-monitor stand-in as a program:
'   EnergyMonitor [port] [interval-ms] [count]
' (defaults 3741, 10000, 0 = until stopped). Each interval it sends one reading of monitor 1 to
' 127.0.0.1:port, with watts that rise and fall over a few minutes, 120 volts give or take, and
' a little aux load; each packet is printed.
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 3741
        Dim interval As Integer = 10000
        Dim count As Integer = 0
        If (args.Length > 0 AndAlso Not Integer.TryParse(args(0), port)) OrElse
           (args.Length > 1 AndAlso Not Integer.TryParse(args(1), interval)) OrElse
           (args.Length > 2 AndAlso Not Integer.TryParse(args(2), count)) Then
            Console.Error.WriteLine("usage: EnergyMonitor [port] [interval-ms] [count]")
            Return 1
        End If
        Using s As New EcmSender(port)
            Dim m As EcmSender.Monitor = s.Ecm(1)
            Dim n As Integer = 0
            Do
                Dim phase As Double = n * 2 * Math.PI / 30
                m.Watts1 = 1500 + 1000 * Math.Sin(phase)
                m.Watts2 = 800 + 400 * Math.Cos(phase)
                m.Volts = 120 + 2 * Math.Sin(phase / 3)
                m.AuxWatts(0) = 200 + 100 * Math.Sin(phase * 2)
                Console.WriteLine(s.Send(1))
                n += 1
                If count > 0 AndAlso n >= count Then Exit Do
                Threading.Thread.Sleep(interval)
            Loop
        End Using
        Return 0
    End Function

End Module
