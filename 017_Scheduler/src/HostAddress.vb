Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Module HostAddress

    ''' <summary>
    ''' Sets gHostIP and gHostSubnetMask, the address this machine serves its clients on (the
    ''' service end points bind to it; local-subnet checks compare against it): the configured
    ''' server address (gServerAddressBind) when one is set, otherwise the first IPv4 address of a
    ''' working network interface other than loopback, otherwise 127.0.0.1. The mask is that
    ''' address's interface mask (255.0.0.0 for loopback); where it cannot be read, gHostSubnetMask
    ''' keeps its value.
    ''' </summary>
    Friend Sub SetHostAddress()
        Dim ip As IPAddress = Nothing
        Dim mask As String = ""

        Try
            Dim bind As String = gServerAddressBind
            If Not String.IsNullOrEmpty(bind) AndAlso IPAddress.TryParse(bind.Trim, ip) Then
                If ip.AddressFamily <> AddressFamily.InterNetwork OrElse ip.Equals(IPAddress.Any) Then ip = Nothing
            Else
                ip = Nothing
            End If

            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                If nic.OperationalStatus <> OperationalStatus.Up AndAlso nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then Continue For
                For Each ua As UnicastIPAddressInformation In nic.GetIPProperties.UnicastAddresses
                    If ua.Address.AddressFamily <> AddressFamily.InterNetwork Then Continue For
                    If ip Is Nothing AndAlso Not IPAddress.IsLoopback(ua.Address) Then ip = ua.Address
                    If ip IsNot Nothing AndAlso ua.Address.Equals(ip) Then
                        Try
                            If ua.IPv4Mask IsNot Nothing Then mask = ua.IPv4Mask.ToString
                        Catch ex As Exception
                        End Try
                        Exit For
                    End If
                Next
                If ip IsNot Nothing AndAlso mask <> "" Then Exit For
            Next
        Catch ex As Exception
            WriteMon("Warning", "Reading this machine's network addresses: " & ex.Message)
        End Try

        If ip Is Nothing Then ip = IPAddress.Loopback
        If mask = "" AndAlso IPAddress.IsLoopback(ip) Then mask = "255.0.0.0"

        gHostIP = ip.ToString
        If mask <> "" AndAlso mask <> "0.0.0.0" Then gHostSubnetMask = mask
        WriteMon("Startup", "Host address " & gHostIP & " mask " & gHostSubnetMask)
    End Sub

End Module
