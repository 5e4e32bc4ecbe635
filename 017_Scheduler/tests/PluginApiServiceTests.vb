Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports Xunit
Imports Scheduler

''' <summary>
''' Tests that change globals the other tests read (address settings, program folder, web server)
''' run on their own, after the others.
''' </summary>
<CollectionDefinition("Run alone", DisableParallelization:=True)>
Public Class RunAloneCollection
End Class

''' <summary>
''' The plug-in API service as PluginInit starts it: with the default address setting
''' ("(No Binding)") clients on this machine reach it on 127.0.0.1, also when the host address
''' (gHostIP) is a LAN address.
''' </summary>
<Collection("Run alone")>
Public Class PluginApiServiceTests

    <Fact>
    Public Sub WithoutABindingLoopbackClientsAreServed()
        EngineHarness.StartEngine()
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        Dim keepBind As String = Global_Vars.gServerAddressBind
        Dim keepHost As String = Global_Vars2.gHostIP
        Dim keepPort As Integer = Global_Vars2.PLUGINAPI_PORT
        Dim keepHSPI As clsHSPI = Global_Vars2.gHSPI
        Dim keepMedia As clsHSMedia = Global_Vars2.gHSMedia
        Try
            If Global_Vars2.gHSPI Is Nothing Then Global_Vars2.gHSPI = New clsHSPI
            If Global_Vars2.gHSMedia Is Nothing Then Global_Vars2.gHSMedia = New clsHSMedia
            Global_Vars.gServerAddressBind = "(No Binding)"
            ' A LAN address of this machine where there is one (as SetHostAddress picks it).
            Global_Vars2.gHostIP = "127.0.0.1"
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                For Each a As UnicastIPAddressInformation In nic.GetIPProperties.UnicastAddresses
                    If a.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(a.Address) Then Global_Vars2.gHostIP = a.Address.ToString
                Next
            Next
            Dim l As New TcpListener(IPAddress.Loopback, 0)
            l.Start()
            Global_Vars2.PLUGINAPI_PORT = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()

            Assert.True(PluginInit.Init())
            Try
                Using c As New TcpClient
                    c.Connect(IPAddress.Loopback, Global_Vars2.PLUGINAPI_PORT)
                    Assert.True(c.Connected)
                End Using
            Finally
                PluginInit.ShutDown()
            End Try
        Finally
            Global_Vars.gServerAddressBind = keepBind
            Global_Vars2.gHostIP = keepHost
            Global_Vars2.PLUGINAPI_PORT = keepPort
            Global_Vars2.gHSPI = keepHSPI
            Global_Vars2.gHSMedia = keepMedia
        End Try
    End Sub

End Class
