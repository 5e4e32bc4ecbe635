Imports System.Net

''' <summary>
''' Starting and stopping the ASCII control port where the core starts and stops its services.
''' </summary>
Partial Public Class ASCIIControl

    ''' <summary>
    ''' The running ASCII control port, Nothing while it is off.
    ''' </summary>
    Friend Shared Running As ASCIIControl

    ''' <summary>
    ''' Starts the ASCII control port when its setting (gEnableASCIIPort) is on; it listens on the
    ''' port of the gASCIIPort setting (11000 by default). Does nothing when it already runs.
    ''' </summary>
    Friend Shared Sub StartIfEnabled()
        If Not gEnableASCIIPort OrElse Running IsNot Nothing Then Exit Sub
        Dim port As New ASCIIControl
        port.Init()
        Running = port
    End Sub

    ''' <summary>
    ''' Stops the ASCII control port when it runs.
    ''' </summary>
    Friend Shared Sub StopRunning()
        Dim port As ASCIIControl = Running
        Running = Nothing
        If port IsNot Nothing Then port.Shutdown()
    End Sub

    ''' <summary>
    ''' The address the port listens on: the server address setting (gServerAddressBind) when it
    ''' holds one, otherwise every address.
    ''' </summary>
    Private Shared Function ListenAddress() As IPAddress
        Dim ip As IPAddress = Nothing
        If Not String.IsNullOrEmpty(gServerAddressBind) AndAlso IPAddress.TryParse(gServerAddressBind.Trim, ip) Then Return ip
        Return IPAddress.Any
    End Function

End Class
