Imports System.Collections.Specialized

Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' The interface of a legacy plug-in, as the core's plug-in holders, the event trigger/action
    ''' classes and the web pages call it. The built-in touch server plug-in (HSTouchHSPI)
    ''' implements it through IAllRemoteAPI.
    ''' </summary>
    Public Interface IPlugInAPI

        ''' <summary>
        ''' A plug-in trigger or action as the event engine stores it and hands it to the plug-in.
        ''' DataIn is the plug-in's own serialized settings.
        ''' </summary>
        <Serializable()>
        Structure strTrigActInfo
            Public UID As Integer
            Public evRef As Integer
            Public TANumber As Integer
            Public SubTANumber As Integer
            Public DataIn As Byte()
            Public Instance As String
        End Structure

        ''' <summary>
        ''' What a plug-in gives back from processing a trigger/action post: the changed
        ''' trigger/action, its new settings (DataOut) and an error text (sResult, empty if none).
        ''' </summary>
        <Serializable()>
        Structure strMultiReturn
            Public sResult As String
            Public DataOut As Byte()
            Public TrigActInfo As strTrigActInfo
        End Structure

        ''' <summary>
        ''' The status values a plug-in reports; the interfaces page shows 0 as OK, 1 info,
        ''' 2 warning, 3 critical and 4 fatal.
        ''' </summary>
        <Serializable()>
        Enum enumInterfaceStatus
            OK = 0
            INFO = 1
            WARNING = 2
            CRITICAL = 3
            FATAL = 4
        End Enum

        <Serializable()>
        Structure strInterfaceStatus
            Public intStatus As enumInterfaceStatus
            Public sStatus As String
        End Structure

        ''' <summary>
        ''' The answer of a plug-in to a device poll.
        ''' </summary>
        <Serializable()>
        Structure PollResultInfo
            Public Result As Integer
        End Structure

        Function AccessLevel() As Integer
        Property ActionAdvancedMode As Boolean
        Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As strTrigActInfo) As String
        Function ActionConfigured(ByVal ActInfo As strTrigActInfo) As Boolean
        Function ActionCount() As Integer
        Function ActionFormatUI(ByVal ActInfo As strTrigActInfo) As String
        ReadOnly Property ActionName(ActionNumber As Integer) As String
        Function ActionProcessPostUI(PostData As NameValueCollection, ByVal ActInfo As strTrigActInfo) As strMultiReturn
        Function ActionReferencesDevice(ActInfo As strTrigActInfo, dvRef As Integer) As Boolean
        Function Capabilities() As Integer
        Property Condition(TrigInfo As strTrigActInfo) As Boolean
        Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Function GenPage(ByVal link As String) As String
        Function GetPagePlugin(ByVal page As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        Function HandleAction(ActInfo As strTrigActInfo) As Boolean
        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
        ReadOnly Property HasTriggers As Boolean
        ReadOnly Property HSCOMPort As Boolean
        Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal parms() As Object)
        Property HSOwned As String
        Function InitIO(ByVal port As String) As String
        Function InstanceFriendlyName() As String
        Function InterfaceStatus() As strInterfaceStatus
        ReadOnly Property Name As String
        Function PagePut(ByVal data As String) As String
        Function PollDevice(dvref As Integer) As PollResultInfo
        Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Function RaisesGenericCallbacks() As Boolean
        Function Search(SearchString As String, RegEx As Boolean) As SearchReturn()
        Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
        Sub ShutdownIO()
        ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer
        ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String
        Function SupportsAddDevice() As Boolean
        Function SupportsConfigDevice() As Boolean
        Function SupportsConfigDeviceAll() As Boolean
        Function SupportsMultipleInstances() As Boolean
        Function SupportsMultipleInstancesSingleEXE() As Boolean
        Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerConfigured(TrigInfo As strTrigActInfo) As Boolean
        ReadOnly Property TriggerCount As Integer
        Function TriggerFormatUI(ByVal TrigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerName(TriggerNumber As Integer) As String
        Function TriggerProcessPostUI(PostData As NameValueCollection, TrigInfoIN As strTrigActInfo) As strMultiReturn
        Function TriggerReferencesDevice(TrigInfo As strTrigActInfo, dvRef As Integer) As Boolean
        Function TriggerTrue(TrigInfo As strTrigActInfo) As Boolean

    End Interface

    ''' <summary>
    ''' One hit of a plug-in's search (IPlugInAPI.Search).
    ''' </summary>
    <Serializable()>
    Public Class SearchReturn
    End Class

    ''' <summary>
    ''' The full interface of a plug-in object: the plug-in members, the media player members
    ''' (a music plug-in) and the remote-client members (touch server: messages, client actions,
    ''' speaking). The core's speak proxy and media service call plug-ins through it.
    ''' </summary>
    Public Interface IAllRemoteAPI
        Inherits IPlugInAPI, IMediaAPI_HS

        Sub BroadcastMessage(msg As String, duration As String, client As String)
        Sub ClientAction(action_type As Integer, destination As String, parm1 As String, parm2 As String)
        Function ClientList() As SortedList
        Function PluginFunction(proc As String, parms() As Object) As Object
        Function PluginPropertyGet(proc As String, parms() As Object) As Object
        Sub PluginPropertySet(proc As String, value As Object)
        Sub RestartClient(destination As String)
        Sub Speak(txt As String, destination As String)
        Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)

    End Interface

    ''' <summary>
    ''' The calls a legacy plug-in makes back into the core's plug-in manager (served on the
    ''' plug-in API port next to IHSApplication). The plug-in is named by its name and instance.
    ''' </summary>
    Public Interface IAppCallbackAPI

        Function GetActions(ByVal PIName As String) As IPlugInAPI.strTrigActInfo()
        Function GetTriggers(ByVal PIName As String) As IPlugInAPI.strTrigActInfo()
        Sub RaiseGenericEventCB(ByVal GenericType As String, ByVal Parms() As Object, ByVal PIName As String, ByVal PIInstance As String)
        Sub RegisterGenericEventCB(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String)
        Sub RegisterProxySpeakPlug(ByVal PIName As String, ByVal PIInstance As String)
        Sub TriggerFire(ByVal PIName As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo)
        Function TriggerMatches(ByVal PIName As String, ByVal TrigID As Integer, ByVal SubTrigID As Integer) As IPlugInAPI.strTrigActInfo()
        Sub UnRegisterGenericEventCB(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String)
        Sub UnRegisterProxySpeakPlug(ByVal PIName As String, ByVal PIInstance As String)
        Function UpdatePlugAction(ByVal PIName As String, ByVal evRef As Integer, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String
        Function UpdatePlugTrigger(ByVal PIName As String, ByVal evRef As Integer, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String

    End Interface

End Namespace
