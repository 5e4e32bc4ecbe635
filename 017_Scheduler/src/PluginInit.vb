' Hosts a TCP service that remote plug-ins use to reach this application, and forwards web page
' requests and postbacks to a remote plug-in. Init builds the endpoint and chooses a connection
' timeout from a config setting. It then registers four service contracts, two of them backed by
' the same hsiface object, and starts listening. On any failure it logs and returns False.
' ShutDown stops the same shared host, so it relies on Init having created it. proxyPage works out
' the plug-in page name from its own name and the request link, then calls RemAppObj.
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service

''' <summary>
''' Contains code for starting the remote plug-in API.
''' </summary>
Class PluginInit

    Public Shared WithEvents serviceApplication As IScsServiceApplication

    ''' <summary>
    ''' Starts the remote plug-in API
    ''' </summary>
    Public Shared Function Init() As Boolean

        Try
            'Initialize remote Plugin API
            serviceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint(If(gServerAddressBind = "(No Binding)" Or gServerAddressBind = "", "", gHostIP), PLUGINAPI_PORT)) ' every address unless a binding is set, as the speech service

            'post 2.0.9.9 - add a pluginDebug setting in your config file.

            If CBool(GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False")) Then
                ' With PluginDebug set, idle clients get 900000 ms (15 minutes) before being
                ' dropped instead of the normal 8 minutes, leaving time to sit at a debugger
                ' breakpoint.
                serviceApplication.ConnectionTimeout = 900000
                WriteMon("Warning", "Plug-in developer mode is enabled and connection time out is set to " + serviceApplication.ConnectionTimeout.ToString + " milliseconds.")

            Else
                serviceApplication.ConnectionTimeout = 480000 ' set to 8 min
            End If

            ' Both the legacy IHSApplication contract and the newer IHsController contract are
            ' served by the single hsiface instance, so remote callers of either share its state.
            serviceApplication.AddService(Of HomeSeerAPI.IHSApplication, hsapplication)(hsiface)
            serviceApplication.AddService(Of HomeSeerAPI.IAppCallbackAPI, clsHSPI)(gHSPI)
            serviceApplication.AddService(Of HomeSeerAPI.IMediaAPI_HS, clsHSMedia)(gHSMedia)
            serviceApplication.AddService(Of HomeSeer.PluginSdk.IHsController, hsapplication)(hsiface)

            serviceApplication.Start()
            WriteMon("Info", "Remote plug-in API interface started on port " & PLUGINAPI_PORT)

        Catch ex As Exception
            WriteMon("Error", "Unable to start plug-in API: " & ex.Message)
            Return False

        End Try

        Return True

    End Function

    Public Shared Sub ShutDown()
        Try
            ' Any error is ignored here, including a host that Init never created.
            serviceApplication.Stop()
        Catch

        End Try
    End Sub

    Private Shared Sub serviceApplication_ClientConnected(ByVal sender As Object, ByVal e As HSCF.Communication.ScsServices.Service.ServiceClientEventArgs) Handles serviceApplication.ClientConnected

        Dim service As IScsServiceApplication = CType(sender, IScsServiceApplication)

    End Sub

End Class

''' <summary>
''' Used to request web pages from a remote plug-in.
''' </summary>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Friend Class proxyPage
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' The remote plugin object.
    ''' </summary>
    Public RemAppObj As HomeSeerAPI.IPlugInAPI
    Dim _pagename As String = ""
    Public Sub New(pagename As String)
        MyBase.New(pagename)
        _pagename = pagename
    End Sub
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Try
            Dim rval As String
            Dim Pluginname As String = ""
            ' The plug-in name is the part of the page name before the first colon, or the whole
            ' name if there is none.
            If PageName.Contains(":") Then
                Pluginname = PageName.Substring(0, PageName.IndexOf(":"))
            Else
                Pluginname = PageName
            End If
            ' The link loses its first character and any query string, and anything from its first
            ' slash on is appended. For page "MyPlug:cfg" and link "/MyPlug/sub/x?a=1", this gives
            ' "MyPlug/sub/x". An empty link throws here and the method returns "".
            Dim l As String = state.Link
            l = l.Substring(1)

            'fix the link to be appropriate for the plugin. 
            If l.Contains("?") Then
                l = l.Substring(0, l.IndexOf("?"))
            End If
            If l.Contains("/") Then
                l = l.Substring(l.IndexOf("/"))
                Pluginname = Pluginname & l
            End If
            'get the page.
            rval = RemAppObj?.GetPagePlugin(Pluginname, state.UserName, state.UserRights, queryString)
            ' If RemAppObj is Nothing, this returns Nothing rather than "".
            Return rval
        Catch ex As Exception
            WriteMon("Error", "Getting web page from plugin page " & _pagename & ":" & ex.Message)
        End Try

        Return ""
    End Function

    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String

        Try
            ' This explicit check logs the missing plug-in object rather than silently returning
            ' Nothing.
            If RemAppObj Is Nothing Then
                WriteMon("Error", "Posting back to plugin web page " & _pagename & " RemAppObj is nothing")
                Return ""
            End If

            Dim rval As String
            ' The full PageName is passed, not the link-derived name that GetPage builds.
            rval = RemAppObj?.PostBackProc(PageName, Data, state.UserName, state.UserRights)
            Return rval
        Catch ex As Exception
            WriteMon("Error", "Posting back to plugin web page " & _pagename & ": " & ex.Message & "->" & ex.StackTrace)
        End Try

        Return ""
    End Function
End Class
