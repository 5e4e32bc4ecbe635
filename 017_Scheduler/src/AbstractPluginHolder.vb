' Defines the base holder through which the scheduler talks to a loaded plugin: identity fields
' (name, ID, instance), connection flags, and a long list of abstract members that concrete
' holders implement to forward trigger, action, device, I/O and UI calls. The service client is
' declared WithEvents, so its Disconnected event reaches client_Disconnected. That handler logs
' the drop and unregisters the plugin's web links, pages, speak proxy and callbacks. It then scans
' the shared IOobjs collection for entries with the same plugin and instance name, and either
' removes or clears each one.
Option Strict On
Option Explicit On

Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service

<System.Serializable> <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public MustInherit Class AbstractPluginHolder

    Public PluginName As String = ""
    Public PluginId As String = ""
    Public InstanceName As String = ""
    ''' <summary>
    ''' Declared WithEvents, so whenever a new client object is assigned, the Handles clause on
    ''' client_Disconnected follows it automatically. Assigning Nothing detaches the handler.
    ''' </summary>
    Public WithEvents client As IScsServiceClient
    Public NoSetIO As Boolean
    Public NoSetIOCounter As Integer
    Public Const MAX_SETIO_ERRORS As Short = 5
    Public sPortNumber As String = "COM1" 'port on which the plugin is connected (if any)
    Public Capabilities As Integer
    Public ipaddress As String = "" 'ip address, if used
    Public IsRemotePlugin As Boolean
    Public IsWaitingToConnect As Boolean
    Public IsShuttingDown As Boolean
    ''' <summary>
    ''' The base class implements none of these members, so each concrete holder must supply them
    ''' for its plugin. Only the disconnect handler below carries shared logic.
    ''' </summary>
    Public MustOverride Function GetInterface() As Object
    Public MustOverride Function HasNoInterface() As Boolean
    Public MustOverride Function AccessLevel() As Integer
    Public MustOverride Function ActionCount() As Integer
    Public MustOverride Function ActionName(actionNumber As Integer) As String
    ''' <summary>
    ''' Trigger and action members take a strTrigActInfo describing the specific event entry. Each
    ''' ProcessPostUI member builds an strMultiReturn from the posted form values.
    ''' </summary>
    Public MustOverride Function ActionBuildUI(unique As String, actInfo As IPlugInAPI.strTrigActInfo) As String
    Public MustOverride Function ActionConfigured(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
    Public MustOverride Function ActionFormatUI(actInfo As IPlugInAPI.strTrigActInfo) As String
    Public MustOverride Function ActionProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
    Public MustOverride Function ActionReferencesDevice(actInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
    Public MustOverride Function HandleAction(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
    Public MustOverride Function HasTriggers() As Boolean
    Public MustOverride Function TriggerCount() As Integer
    Public MustOverride Function TriggerName(triggerNumber As Integer) As String
    Public MustOverride Function HasConditions(TriggerNumber As Integer) As Boolean
    Public MustOverride Function SubTriggerCount(triggerNumber As Integer) As Integer
    Public MustOverride Function SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
    Public MustOverride Function TriggerConfigured(trigInfo As IPlugInAPI.strTrigActInfo) As Boolean
    Public MustOverride Function TriggerBuildUI(unique As String, trigInfo As IPlugInAPI.strTrigActInfo) As String
    Public MustOverride Function TriggerProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
    Public MustOverride Function TriggerFormatUI(trigInfo As IPlugInAPI.strTrigActInfo) As String
    Public MustOverride Function TriggerReferencesDevice(trigInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
    Public MustOverride Function TriggerTrue(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
    Public MustOverride Function LoadCapabilities() As Integer
    Public MustOverride Function RaisesGenericCallbacks() As Boolean
    Public MustOverride Function InitIO(PortNumber As String) As String
    Public MustOverride Sub ShutdownIO()
    Public MustOverride Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
    Public MustOverride Function Name() As String
    Public MustOverride Function SupportsMultipleInstances() As Boolean
    Public MustOverride Function SupportsMultipleInstancesSingleEXE() As Boolean
    Public MustOverride Function PollDevice(deviceRef As Integer) As IPlugInAPI.PollResultInfo
    Public MustOverride Sub SetIOMulti(data As List(Of CAPI.CAPIControl))
    Public MustOverride Function SupportsConfigDeviceAll() As Boolean
    Public MustOverride Function SupportsConfigDevice() As Boolean
    Public MustOverride Function SupportsAddDevice() As Boolean
    Public MustOverride Function PluginFunction(func As String, params() As Object) As Object
    Public MustOverride Function PluginPropertyGet(propName As String, params() As Object) As Object
    Public MustOverride Sub PluginPropertySet(propName As String, value As Object)
    Public MustOverride Function ConfigDevice(deviceRef As Integer, user As String, rights As Integer, isNewDevice As Boolean) As String
    Public MustOverride Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, rights As Integer) As Enums.ConfigDevicePostReturn
    Public MustOverride Sub HSEvent(eventType As Enums.HSEvent, params() As Object)
    Public MustOverride Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
    Public MustOverride Sub ClearInterface()
    Public MustOverride Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean
    ''' <summary>
    ''' Protected Overridable so a derived holder can extend the cleanup. An override that does not
    ''' call MyBase loses both the unregistration and the IOobjs scan.
    ''' </summary>
    Protected Overridable Sub client_Disconnected(sender As Object, e As EventArgs) Handles client.Disconnected

        WriteMon("Info", String.Format("Plugin {0} with ID: {1} and Instance: {2} has disconnected", PluginName, PluginId, InstanceName), "", 0, "HomeSeer", 0, True)
        Dim ioobjnum As Integer = 0
        Dim ioobjpi As AbstractPluginHolder
        ' Unregistration runs before the collection scan, so links, pages and callbacks are
        ' removed even when no IOobjs entry matches or the loop exits early.
        gWebServer.UnRegisterLinks(PluginName, InstanceName)
        gWebServer.UnRegisterConfigLink(PluginName, InstanceName)
        gWebServer.UnRegisterHelpLinks(PluginName, InstanceName)
        hsapplication.UnregisterPages(PluginName, InstanceName)
        gHSPI.UnRegisterProxySpeakPlug(PluginName, InstanceName)
        RemoveCallbacks(PluginName, 0)
        ' Count is re-read on each pass. The only removal is followed by Exit Sub, so later
        ' entries never shift under the index while it keeps advancing.
        While ioobjnum < gHSPI.IOobjs.Count
            Try
                ' Positional lookup into Values. Any exception here makes the entry count as
                ' Nothing, and it is simply skipped.
                ioobjpi = gHSPI.IOobjs.Values.Item(ioobjnum)
            Catch ex As Exception
                ioobjpi = Nothing
            End Try
            If ioobjpi IsNot Nothing Then
                ' Matching is case-insensitive on both names, so "Plugin"/"A" and "plugin"/"a" are
                ' treated as the same instance. An empty InstanceName matches only entries whose
                ' instance is also empty.
                If (ioobjpi.PluginName.ToLower() = PluginName.ToLower()) And (ioobjpi.InstanceName.ToLower() = InstanceName.ToLower()) Then
                    ' A remote entry is removed outright and the scan stops at that first remote
                    ' match. A local entry is kept with its interface cleared, and scanning
                    ' continues, so every local match before any remote one is cleared.
                    If ioobjpi.IsRemotePlugin Then
                        gHSPI.IOobjs.RemoveAt(ioobjnum)
                        Exit Sub
                    Else
                        ioobjpi.ClearInterface()
                    End If
                End If
            End If
            ioobjnum += 1
        End While
    End Sub
End Class
