Imports System.Threading

''' <summary>
''' An outside program that uses the client library: connects to the core (user and password),
''' speaks through it, reads a device, receives one event and disconnects.
'''
'''     mono VelnoFenExample.exe [host [user [password [device-ref [new-value]]]]]
'''
''' Defaults: host 127.0.0.1, user and password "default", no device. With a device ref the device's
''' value and status are shown; with a new value as well, the device is set to it and the program
''' waits for the core's value-change event of that device, otherwise for the first event of any
''' kind. Exit code 0 when an event arrived, 1 when the core refused the connection, 2 when no event
''' came within 15 seconds.
''' </summary>
Module Program

    ''' <summary>
    ''' The object registered for the core's events; the library calls HSEvent for each one.
    ''' </summary>
    Public Class EventSink
        Public ReadOnly Received As New ManualResetEvent(False)
        Public WantedRef As Integer = 0
        Public EventType As Integer
        Public Parms() As Object

        Public Sub HSEvent(ByVal evtype As Integer, ByVal parms() As Object)
            If Received.WaitOne(0) Then Exit Sub
            ' 1024: a device's value changed (parms: 1024, address, new value, old value, ref).
            If WantedRef > 0 AndAlso Not (evtype = 1024 AndAlso parms IsNot Nothing AndAlso parms.Length > 4 AndAlso CInt(parms(4)) = WantedRef) Then Exit Sub
            EventType = evtype
            Me.Parms = parms
            Received.Set()
        End Sub
    End Class

    Function Main(ByVal args() As String) As Integer
        Dim host As String = Arg(args, 0, "127.0.0.1")
        Dim user As String = Arg(args, 1, "default")
        Dim password As String = Arg(args, 2, "default")
        Dim dvRef As Integer = CInt(Val(Arg(args, 3, "0")))
        Dim newValue As String = Arg(args, 4, "")

        Dim client As New VelnoFen.application
        client.SetHost(host)
        Dim result As String = client.Connect(user, password)
        If result <> "" Then
            Console.WriteLine("Connect refused: " & result)
            client.Disconnect()
            Return 1
        End If
        Console.WriteLine("Connected to " & host & " as " & user)

        Dim sink As New EventSink
        If dvRef > 0 AndAlso newValue <> "" Then sink.WantedRef = dvRef
        ' The library hands every event that the core sends to each registered object.
        client.RegisterEventCB(0, sink)

        client.Speak("Hello from the example program")
        Console.WriteLine("Spoke through the core")

        Dim hs As Scheduler.hsapplication = client.GetHSRef
        Console.WriteLine("Core version " & hs.Version)
        If dvRef > 0 Then
            Dim value As Double = hs.DeviceValueEx(dvRef)
            Console.WriteLine("Device " & dvRef.ToString & " value " & value.ToString & " (" & hs.DeviceVSP_GetStatus(dvRef, value, HomeSeerAPI.ePairStatusControl.Status) & ")")
            If newValue <> "" Then
                hs.SetDeviceValueByRef(dvRef, Val(newValue), True)
                Console.WriteLine("Device " & dvRef.ToString & " set to " & newValue)
            End If
        End If

        Dim code As Integer = 0
        If sink.Received.WaitOne(15000) Then
            Console.WriteLine("Event " & sink.EventType.ToString & ": " & String.Join(", ", If(sink.Parms, New Object() {}).Select(Function(p) Convert.ToString(p))))
        Else
            Console.WriteLine("No event within 15 seconds")
            code = 2
        End If

        client.Disconnect()
        Console.WriteLine("Disconnected")
        Return code
    End Function

    Private Function Arg(ByVal args() As String, ByVal i As Integer, ByVal fallback As String) As String
        If args.Length > i Then Return args(i)
        Return fallback
    End Function

End Module
