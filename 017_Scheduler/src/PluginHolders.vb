' Wraps two kinds of plug-in behind the members of AbstractPluginHolder, so the rest of the
' program can call every plug-in the same way. PluginHolder serves a legacy plug-in. When obj_ref
' implements IPlugInAPI, each call goes straight to that interface. Otherwise the object is
' reached late-bound through CallByName, after HasMember confirms a public member of that name
' exists, and absent members give an empty default (0, "", False, or an unchanged trigger or
' action). ModernPluginHolder routes every call through CallPlugin, which finds the IPlugin method
' by name and argument count through reflection, after legacy trigger and action info is converted
' with PluginLegacyTypeUtil.ToModernType. Both holders drop their plug-in in ClearInterface;
' HasNoInterface is then True, and most calls fall back to their defaults.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports HomeSeerAPI
Imports HomeSeerUtil

''' <summary>
''' The holder of a legacy plug-in: obj_ref is either an object of the legacy plug-in interface
''' (IPlugInAPI, as the built-in touch server plug-in or a plug-in process speaking that
''' interface) or an older in-process plug-in, a class named HSPI loaded from a dll in the program
''' folder (Name, Capabilities, RegisterCallback, InitIO, ShutdownIO, GenPage…), which is called
''' by name. Members such an older plug-in does not have give their empty answer.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginHolder
    Inherits AbstractPluginHolder

    ''' <summary>The plug-in object.</summary>
    Public obj_ref As Object
    ''' <summary>The dll the plug-in was loaded from ("" when it was not loaded from a file).</summary>
    Public FileName As String = ""

    ''' <summary>
    ''' TryCast gives Nothing when obj_ref is not an IPlugInAPI, and each member below uses that to
    ''' choose between the direct call and the by-name or default path. It is cast again on every
    ''' access, so assigning a new obj_ref switches the path at once.
    ''' </summary>
    Private ReadOnly Property Api As IPlugInAPI
        Get
            Return TryCast(obj_ref, IPlugInAPI)
        End Get
    End Property

    ''' <summary>
    ''' A separate cast, because PluginFunction, PluginPropertyGet, PluginPropertySet and SpeakIn
    ''' are taken from IAllRemoteAPI. An object that implements IPlugInAPI without IAllRemoteAPI
    ''' still reaches those four through the by-name path.
    ''' </summary>
    Private ReadOnly Property AllApi As IAllRemoteAPI
        Get
            Return TryCast(obj_ref, IAllRemoteAPI)
        End Get
    End Property

    ''' <summary>True for an older in-process plug-in (no legacy interface).</summary>
    Public ReadOnly Property IsOldStyle As Boolean
        Get
            ' Is False for an emptied holder (obj_ref Nothing), so a cleared holder counts as
            ' neither kind.
            Return obj_ref IsNot Nothing AndAlso Api Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' True when the older plug-in has a public member of this name (any case).
    ''' </summary>
    Public Function HasMember(ByVal name As String) As Boolean
        If obj_ref Is Nothing Then Return False
        ' GetMember with IgnoreCase matches any public instance member kind (method, property,
        ' field or event) regardless of case, so a check for "name" passes when the object has
        ' Name. The number of parameters is not checked here.
        Return obj_ref.GetType.GetMember(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).Length > 0
    End Function

    ''' <summary>
    ''' Calls a member of the plug-in object by name (a method, or a property to read), Nothing
    ''' when it has no such member. Errors of the plug-in itself are passed on.
    ''' </summary>
    Public Function CallByNameOld(ByVal name As String, ByVal ParamArray args() As Object) As Object
        ' Returning Nothing for a missing member is what lets the callers below turn an absent
        ' member into their default answer, instead of getting an exception from late binding.
        If Not HasMember(name) Then Return Nothing
        Try
            ' The name is tried as a method first. When late binding raises MissingMemberException
            ' for that call, the same name is read as a property with the same arguments; any
            ' other exception reaches the caller unchanged.
            Return CallByName(obj_ref, name, CallType.Method, args)
        Catch ex As MissingMemberException
            Return CallByName(obj_ref, name, CallType.Get, args)
        End Try
    End Function

    Public Overrides Function GetInterface() As Object
        ' Gives the raw plug-in object, whichever kind it is, or Nothing after ClearInterface.
        Return obj_ref
    End Function

    Public Overrides Function HasNoInterface() As Boolean
        Return obj_ref Is Nothing
    End Function

    Public Overrides Function AccessLevel() As Integer
        ' An older plug-in without an AccessLevel member, or one answering Nothing, counts as
        ' level 1. A non-numeric answer makes CInt throw to the caller.
        If Api IsNot Nothing Then Return Api.AccessLevel
        Dim o As Object = CallByNameOld("AccessLevel")
        If o Is Nothing Then Return 1
        Return CInt(o)
    End Function

    Public Overrides Function ActionCount() As Integer
        ' Here and in the trigger and action members below, only the legacy interface is asked; an
        ' older plug-in never is, and gets the empty answer (0, "", or False).
        If Api Is Nothing Then Return 0
        Return Api.ActionCount
    End Function

    Public Overrides Function ActionName(actionNumber As Integer) As String
        If Api Is Nothing Then Return ""
        Return Api.ActionName(actionNumber)
    End Function

    Public Overrides Function ActionBuildUI(unique As String, actInfo As IPlugInAPI.strTrigActInfo) As String
        If Api Is Nothing Then Return ""
        Return Api.ActionBuildUI(unique, actInfo)
    End Function

    Public Overrides Function ActionConfigured(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        If Api Is Nothing Then Return False
        Return Api.ActionConfigured(actInfo)
    End Function

    Public Overrides Function ActionFormatUI(actInfo As IPlugInAPI.strTrigActInfo) As String
        If Api Is Nothing Then Return ""
        Return Api.ActionFormatUI(actInfo)
    End Function

    Public Overrides Function ActionProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        ' Without the interface, the answer echoes the input: the same TrigActInfo, DataOut equal
        ' to DataIn, and an empty sResult, so the stored configuration comes back unchanged.
        If Api Is Nothing Then
            Dim r As New IPlugInAPI.strMultiReturn
            r.TrigActInfo = trigInfoIn
            r.DataOut = trigInfoIn.DataIn
            r.sResult = ""
            Return r
        End If
        Return Api.ActionProcessPostUI(postData, trigInfoIn)
    End Function

    Public Overrides Function ActionReferencesDevice(actInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        If Api Is Nothing Then Return False
        Return Api.ActionReferencesDevice(actInfo, devRef)
    End Function

    Public Overrides Function HandleAction(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        ' An older plug-in cannot carry out actions, so an action handed to it reports False.
        If Api Is Nothing Then Return False
        Return Api.HandleAction(actInfo)
    End Function

    Public Overrides Function HasTriggers() As Boolean
        If Api Is Nothing Then Return False
        Return Api.HasTriggers
    End Function

    Public Overrides Function TriggerCount() As Integer
        If Api Is Nothing Then Return 0
        Return Api.TriggerCount
    End Function

    Public Overrides Function TriggerName(triggerNumber As Integer) As String
        If Api Is Nothing Then Return ""
        Return Api.TriggerName(triggerNumber)
    End Function

    Public Overrides Function HasConditions(TriggerNumber As Integer) As Boolean
        If Api Is Nothing Then Return False
        Return Api.HasConditions(TriggerNumber)
    End Function

    Public Overrides Function SubTriggerCount(triggerNumber As Integer) As Integer
        If Api Is Nothing Then Return 0
        Return Api.SubTriggerCount(triggerNumber)
    End Function

    Public Overrides Function SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
        If Api Is Nothing Then Return ""
        Return Api.SubTriggerName(triggerNumber, subTriggerNumber)
    End Function

    Public Overrides Function TriggerConfigured(trigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        If Api Is Nothing Then Return False
        Return Api.TriggerConfigured(trigInfo)
    End Function

    Public Overrides Function TriggerBuildUI(unique As String, trigInfo As IPlugInAPI.strTrigActInfo) As String
        If Api Is Nothing Then Return ""
        Return Api.TriggerBuildUI(unique, trigInfo)
    End Function

    Public Overrides Function TriggerProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        If Api Is Nothing Then
            Dim r As New IPlugInAPI.strMultiReturn
            r.TrigActInfo = trigInfoIn
            r.DataOut = trigInfoIn.DataIn
            r.sResult = ""
            Return r
        End If
        Return Api.TriggerProcessPostUI(postData, trigInfoIn)
    End Function

    Public Overrides Function TriggerFormatUI(trigInfo As IPlugInAPI.strTrigActInfo) As String
        If Api Is Nothing Then Return ""
        Return Api.TriggerFormatUI(trigInfo)
    End Function

    Public Overrides Function TriggerReferencesDevice(trigInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        If Api Is Nothing Then Return False
        Return Api.TriggerReferencesDevice(trigInfo, devRef)
    End Function

    ''' <summary>
    ''' As a condition the plug-in is asked through its Condition property first, so it knows the
    ''' trigger is tested as a condition.
    ''' </summary>
    Public Overrides Function TriggerTrue(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
        If Api Is Nothing Then Return False
        ' The Condition setter is wrapped so that a plug-in whose setter throws is still asked
        ' TriggerTrue. This method does not set Condition back to False.
        If isCondition Then
            Try
                Api.Condition(trigInfo) = True
            Catch ex As Exception
            End Try
        End If
        Return Api.TriggerTrue(trigInfo)
    End Function

    Public Overrides Function LoadCapabilities() As Integer
        ' The answer is stored in the inherited Capabilities field. For an older plug-in without
        ' the member, or one answering Nothing, the previous value is kept and returned.
        If Api IsNot Nothing Then
            Capabilities = Api.Capabilities
        Else
            Dim o As Object = CallByNameOld("Capabilities")
            If o IsNot Nothing Then Capabilities = CInt(o)
        End If
        Return Capabilities
    End Function

    Public Overrides Function RaisesGenericCallbacks() As Boolean
        If Api Is Nothing Then Return False
        Return Api.RaisesGenericCallbacks
    End Function

    ''' <summary>
    ''' Starts the plug-in on its port ("COM3", or "" for none). An older plug-in gets the port
    ''' number. Returns "" when it started, else its error.
    ''' </summary>
    Public Overrides Function InitIO(PortNumber As String) As String
        ' Nothing becomes "", so sPortNumber and the digit loop below never see Nothing.
        If PortNumber Is Nothing Then PortNumber = ""
        sPortNumber = PortNumber
        ' A Nothing answer from the legacy interface counts as a successful start.
        If Api IsNot Nothing Then Return If(Api.InitIO(PortNumber), "")
        If obj_ref Is Nothing Then Return "Plug-in not loaded"
        Dim digits As String = ""
        ' An older plug-in takes a port number, built from every digit in the text. For example,
        ' "COM3" gives "3" and port 3, and "COM1 2" gives 12. With no digits, or a value beyond
        ' the Integer range, TryParse fails and port stays 0.
        For Each ch As Char In PortNumber
            If Char.IsDigit(ch) Then digits &= ch
        Next
        Dim port As Integer = 0
        Integer.TryParse(digits, port)
        Dim r As Object = CallByNameOld("InitIO", port)
        ' Nothing, from an absent InitIO or a Nothing return, means started. Any other answer is
        ' turned into text and returned as the error.
        If r Is Nothing Then Return ""
        Return r.ToString
    End Function

    Public Overrides Sub ShutdownIO()
        If Api IsNot Nothing Then
            Api.ShutdownIO()
        Else
            ' An older plug-in without ShutdownIO is passed over, because CallByNameOld returns
            ' Nothing.
            CallByNameOld("ShutdownIO")
        End If
    End Sub

    Public Overrides Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
        If Api IsNot Nothing Then Return Api.InterfaceStatus
        ' For an older plug-in, only intStatus is filled, from a numeric answer converted to the
        ' enum. If that conversion throws, intStatus keeps its default value and sStatus stays "".
        Dim s As New IPlugInAPI.strInterfaceStatus
        s.sStatus = ""
        Dim o As Object = CallByNameOld("InterfaceStatus")
        If o IsNot Nothing Then
            Try
                s.intStatus = CType(CInt(o), IPlugInAPI.enumInterfaceStatus)
            Catch ex As Exception
            End Try
        End If
        Return s
    End Function

    Public Overrides Function Name() As String
        If Api IsNot Nothing Then Return Api.Name
        Dim o As Object = CallByNameOld("Name")
        ' Without a Name member, the inherited PluginName is used.
        If o Is Nothing Then Return PluginName
        Return o.ToString
    End Function

    Public Overrides Function SupportsMultipleInstances() As Boolean
        If Api Is Nothing Then Return False
        Return Api.SupportsMultipleInstances
    End Function

    Public Overrides Function SupportsMultipleInstancesSingleEXE() As Boolean
        If Api Is Nothing Then Return False
        Return Api.SupportsMultipleInstancesSingleEXE
    End Function

    Public Overrides Function PollDevice(deviceRef As Integer) As IPlugInAPI.PollResultInfo
        ' A new, empty PollResultInfo stands for "no poll result" when there is no legacy
        ' interface.
        If Api Is Nothing Then Return New IPlugInAPI.PollResultInfo
        Return Api.PollDevice(deviceRef)
    End Function

    Public Overrides Sub SetIOMulti(data As List(Of CAPI.CAPIControl))
        ' For an older plug-in, the controls are dropped without a call or an error.
        If Api IsNot Nothing Then Api.SetIOMulti(data)
    End Sub

    Public Overrides Function SupportsConfigDeviceAll() As Boolean
        If Api Is Nothing Then Return False
        Return Api.SupportsConfigDeviceAll
    End Function

    Public Overrides Function SupportsConfigDevice() As Boolean
        If Api Is Nothing Then Return False
        Return Api.SupportsConfigDevice
    End Function

    Public Overrides Function SupportsAddDevice() As Boolean
        If Api Is Nothing Then Return False
        Return Api.SupportsAddDevice
    End Function

    ''' <summary>
    ''' Runs a function of the plug-in: through the full legacy interface when it has it, else the
    ''' public method of that name on the plug-in object.
    ''' </summary>
    Public Overrides Function PluginFunction(func As String, params() As Object) As Object
        ' Only the IAllRemoteAPI path or the by-name path is used. A Nothing params becomes an
        ' empty array, so CallByName passes no arguments instead of one Nothing argument.
        If AllApi IsNot Nothing Then Return AllApi.PluginFunction(func, params)
        If obj_ref Is Nothing Then Return Nothing
        If Not HasMember(func) Then Return Nothing
        Return CallByName(obj_ref, func, CallType.Method, If(params, New Object() {}))
    End Function

    Public Overrides Function PluginPropertyGet(propName As String, params() As Object) As Object
        If AllApi IsNot Nothing Then Return AllApi.PluginPropertyGet(propName, params)
        ' A property read of a missing member, or on an emptied holder, gives Nothing.
        If obj_ref Is Nothing OrElse Not HasMember(propName) Then Return Nothing
        Return CallByName(obj_ref, propName, CallType.Get, If(params, New Object() {}))
    End Function

    Public Overrides Sub PluginPropertySet(propName As String, value As Object)
        If AllApi IsNot Nothing Then
            ' CallType.Let assigns the property on the older plug-in. A missing property is
            ' ignored without error.
            AllApi.PluginPropertySet(propName, value)
        ElseIf obj_ref IsNot Nothing AndAlso HasMember(propName) Then
            CallByName(obj_ref, propName, CallType.Let, value)
        End If
    End Sub

    Public Overrides Function ConfigDevice(deviceRef As Integer, user As String, rights As Integer, isNewDevice As Boolean) As String
        If Api Is Nothing Then Return ""
        Return Api.ConfigDevice(deviceRef, user, rights, isNewDevice)
    End Function

    Public Overrides Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, rights As Integer) As Enums.ConfigDevicePostReturn
        ' Without the interface, a device configuration post is answered DoneAndCancel.
        If Api Is Nothing Then Return Enums.ConfigDevicePostReturn.DoneAndCancel
        Return Api.ConfigDevicePost(deviceRef, data, user, rights)
    End Function

    ''' <summary>
    ''' Passes an event on; an older plug-in gets only the parameters (the event type is the
    ''' first of them).
    ''' </summary>
    Public Overrides Sub HSEvent(eventType As Enums.HSEvent, params() As Object)
        If Api IsNot Nothing Then
            Api.HSEvent(eventType, params)
        ElseIf HasMember("HSEvent") Then
            ' The older plug-in's HSEvent gets one argument, the params array itself. The
            ' eventType value is not passed separately, so the event type is known only if it is
            ' inside params.
            CallByName(obj_ref, "HSEvent", CallType.Method, New Object() {params})
        End If
    End Sub

    Public Overrides Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        ' Without IAllRemoteAPI, the text goes to a SpeakIn member by name. When there is no such
        ' member, CallByNameOld returns Nothing and nothing is spoken.
        If AllApi IsNot Nothing Then
            AllApi.SpeakIn(device, txt, w, host)
        Else
            CallByNameOld("SpeakIn", device, txt, w, host)
        End If
    End Sub

    ''' <summary>Lets go of the plug-in object (the plug-in has gone).</summary>
    Public Overrides Sub ClearInterface()
        ' After this, Api, AllApi and IsOldStyle all see no object. InitIO then returns "Plug-in
        ' not loaded", and AccessLevel returns 1.
        obj_ref = Nothing
    End Sub

    Public Overrides Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean
        ' A legacy plug-in is always reported as having no such page.
        Return False
    End Function

End Class

''' <summary>
''' The holder of a plug-in process of the newer kind, which registered itself through
''' RegisterPlugin: PluginInterface is its interface (a proxy over the plug-in connection).
''' Calls that the interface does not declare give their empty answer (and are logged once).
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ModernPluginHolder
    Inherits AbstractPluginHolder

    ''' <summary>
    ''' mPlugin is set by the constructor and cleared by ClearInterface. mMissing holds the member
    ''' names already warned about; it is locked on each use, so overlapping calls keep the set
    ''' consistent.
    ''' </summary>
    Private mPlugin As HomeSeer.PluginSdk.IPlugin
    Private ReadOnly mMissing As New HashSet(Of String)

    Public Sub New(ByVal id As String, ByVal plugin As HomeSeer.PluginSdk.IPlugin, ByVal conn As HSCF.Communication.ScsServices.Service.IScsServiceClient, ByVal ip As String)
        ' A Nothing id becomes "". PluginName starts as the id, and Name() falls back to it when
        ' the plug-in gives no name. IsRemotePlugin is always True for this holder.
        PluginId = If(id, "")
        PluginName = PluginId
        mPlugin = plugin
        client = conn
        ipaddress = If(ip, "")
        IsRemotePlugin = True
    End Sub

    Public ReadOnly Property PluginInterface As HomeSeer.PluginSdk.IPlugin
        Get
            Return mPlugin
        End Get
    End Property

    ''' <summary>
    ''' Calls a member of the plug-in interface by name; the default of T when the interface does
    ''' not declare it or there is no plug-in.
    ''' </summary>
    Private Function CallPlugin(Of T)(ByVal member As String, ByVal ParamArray args() As Object) As T
        ' With no plug-in, each call gives the default of T: 0, False or Nothing.
        If mPlugin Is Nothing Then Return Nothing
        ' The lookup needs the same number of arguments. A member called with one argument too
        ' many or too few counts as missing and is logged.
        Dim m As MethodInfo = FindMethod(member, args.Length)
        If m Is Nothing Then
            SyncLock mMissing
                ' HashSet.Add returns False for a name already present, so the warning for each
                ' member name is written once per holder, however often that member is called.
                If mMissing.Add(member) Then WriteMon("Warning", "Plug-in " & PluginName & ": the plug-in interface has no " & member & ".")
            End SyncLock
            Return Nothing
        End If
        Dim r As Object
        Try
            ' Reflection wraps a plug-in's exception in TargetInvocationException. Throwing the
            ' inner exception instead gives callers the plug-in's own error.
            r = m.Invoke(mPlugin, args)
        Catch ex As TargetInvocationException
            If ex.InnerException IsNot Nothing Then Throw ex.InnerException
            Throw
        End Try
        ' A Nothing answer becomes the default of T. An answer of another type makes CType throw
        ' to the caller.
        If r Is Nothing Then Return Nothing
        Return CType(r, T)
    End Function

    Private Sub CallPluginSub(ByVal member As String, ByVal ParamArray args() As Object)
        CallPlugin(Of Object)(member, args)
    End Sub

    Private Shared Function FindMethod(ByVal member As String, ByVal argCount As Integer) As MethodInfo
        Dim all As New List(Of Type)
        all.Add(GetType(HomeSeer.PluginSdk.IPlugin))
        ' For an interface type, GetMethods lists only the methods the type itself declares. The
        ' interfaces it inherits are added so their members are found too. The first match by name
        ' wins, in case-insensitive order, type by type.
        all.AddRange(GetType(HomeSeer.PluginSdk.IPlugin).GetInterfaces)
        For Each t As Type In all
            For Each m As MethodInfo In t.GetMethods
                If String.Equals(m.Name, member, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters.Length = argCount Then Return m
                ' Properties are reached through their getter, so "Capabilities" with 0 arguments
                ' matches either a Capabilities() method or the get_Capabilities accessor.
                If String.Equals(m.Name, "get_" & member, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters.Length = argCount Then Return m
            Next
        Next
        Return Nothing
    End Function

    Public Overrides Function GetInterface() As Object
        Return mPlugin
    End Function

    Public Overrides Function HasNoInterface() As Boolean
        Return mPlugin Is Nothing
    End Function

    Public Overrides Function AccessLevel() As Integer
        Return CallPlugin(Of Integer)("AccessLevel")
    End Function

    Public Overrides Function ActionCount() As Integer
        Return CallPlugin(Of Integer)("ActionCount")
    End Function

    Public Overrides Function ActionName(actionNumber As Integer) As String
        Return CallPlugin(Of String)("ActionName", actionNumber)
    End Function

    Public Overrides Function ActionBuildUI(unique As String, actInfo As IPlugInAPI.strTrigActInfo) As String
        ' Only the converted trigger and action info is passed on; the unique argument is not.
        Return CallPlugin(Of String)("ActionBuildUI", PluginLegacyTypeUtil.ToModernType(actInfo))
    End Function

    Public Overrides Function ActionConfigured(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return CallPlugin(Of Boolean)("ActionConfigured", PluginLegacyTypeUtil.ToModernType(actInfo))
    End Function

    Public Overrides Function ActionFormatUI(actInfo As IPlugInAPI.strTrigActInfo) As String
        Return CallPlugin(Of String)("ActionFormatUI", PluginLegacyTypeUtil.ToModernType(actInfo))
    End Function

    Public Overrides Function ActionProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        ' The answer is requested as Object so that MultiReturn can test its type, instead of
        ' CType throwing on an answer of another type.
        Dim r As Object = CallPlugin(Of Object)("ActionProcessPostUI", postData, PluginLegacyTypeUtil.ToModernType(trigInfoIn))
        Return MultiReturn(r, trigInfoIn)
    End Function

    Public Overrides Function ActionReferencesDevice(actInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        Return CallPlugin(Of Boolean)("ActionReferencesDevice", PluginLegacyTypeUtil.ToModernType(actInfo), devRef)
    End Function

    Public Overrides Function HandleAction(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return CallPlugin(Of Boolean)("HandleAction", PluginLegacyTypeUtil.ToModernType(actInfo))
    End Function

    Public Overrides Function HasTriggers() As Boolean
        Return CallPlugin(Of Boolean)("HasTriggers")
    End Function

    Public Overrides Function TriggerCount() As Integer
        Return CallPlugin(Of Integer)("TriggerCount")
    End Function

    Public Overrides Function TriggerName(triggerNumber As Integer) As String
        Return CallPlugin(Of String)("TriggerName", triggerNumber)
    End Function

    Public Overrides Function HasConditions(TriggerNumber As Integer) As Boolean
        Return CallPlugin(Of Boolean)("HasConditions", TriggerNumber)
    End Function

    Public Overrides Function SubTriggerCount(triggerNumber As Integer) As Integer
        Return CallPlugin(Of Integer)("SubTriggerCount", triggerNumber)
    End Function

    Public Overrides Function SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
        Return CallPlugin(Of String)("SubTriggerName", triggerNumber, subTriggerNumber)
    End Function

    Public Overrides Function TriggerConfigured(trigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return CallPlugin(Of Boolean)("TriggerConfigured", PluginLegacyTypeUtil.ToModernType(trigInfo))
    End Function

    Public Overrides Function TriggerBuildUI(unique As String, trigInfo As IPlugInAPI.strTrigActInfo) As String
        Return CallPlugin(Of String)("TriggerBuildUI", PluginLegacyTypeUtil.ToModernType(trigInfo))
    End Function

    Public Overrides Function TriggerProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Dim r As Object = CallPlugin(Of Object)("TriggerProcessPostUI", postData, PluginLegacyTypeUtil.ToModernType(trigInfoIn))
        Return MultiReturn(r, trigInfoIn)
    End Function

    ''' <summary>
    ''' The legacy answer of a post: a legacy answer is passed on; without one the trigger or
    ''' action stays as it was.
    ''' </summary>
    Private Shared Function MultiReturn(ByVal r As Object, ByVal trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        ' Only an actual legacy strMultiReturn is passed on. Nothing or an answer of any other
        ' type gives the echo of the input, with DataOut equal to DataIn and an empty sResult.
        If TypeOf r Is IPlugInAPI.strMultiReturn Then Return CType(r, IPlugInAPI.strMultiReturn)
        Dim m As New IPlugInAPI.strMultiReturn
        m.TrigActInfo = trigInfoIn
        m.DataOut = trigInfoIn.DataIn
        m.sResult = ""
        Return m
    End Function

    Public Overrides Function TriggerFormatUI(trigInfo As IPlugInAPI.strTrigActInfo) As String
        Return CallPlugin(Of String)("TriggerFormatUI", PluginLegacyTypeUtil.ToModernType(trigInfo))
    End Function

    Public Overrides Function TriggerReferencesDevice(trigInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        Return CallPlugin(Of Boolean)("TriggerReferencesDevice", PluginLegacyTypeUtil.ToModernType(trigInfo), devRef)
    End Function

    Public Overrides Function TriggerTrue(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
        ' isCondition is passed as a second argument, so the lookup finds only a TriggerTrue that
        ' takes two parameters.
        Return CallPlugin(Of Boolean)("TriggerTrue", PluginLegacyTypeUtil.ToModernType(trigInfo), isCondition)
    End Function

    Public Overrides Function LoadCapabilities() As Integer
        ' Unlike the legacy holder, a missing member here overwrites Capabilities with 0.
        Capabilities = CallPlugin(Of Integer)("Capabilities")
        Return Capabilities
    End Function

    Public Overrides Function RaisesGenericCallbacks() As Boolean
        Return CallPlugin(Of Boolean)("RaisesGenericCallbacks")
    End Function

    Public Overrides Function InitIO(PortNumber As String) As String
        sPortNumber = If(PortNumber, "")
        ' InitIO is called with no arguments, and the port is only stored. For example, True gives
        ' "", False gives a "did not start" message, Nothing gives "", and any other answer is
        ' returned as text.
        Dim o As Object = CallPlugin(Of Object)("InitIO")
        If TypeOf o Is Boolean Then
            If CBool(o) Then Return ""
            Return "Plug-in " & PluginName & " did not start"
        End If
        If o Is Nothing Then Return ""
        Return o.ToString
    End Function

    Public Overrides Sub ShutdownIO()
        CallPluginSub("ShutdownIO")
    End Sub

    Public Overrides Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
        Dim s As New IPlugInAPI.strInterfaceStatus
        s.sStatus = ""
        Dim o As Object = CallPlugin(Of Object)("InterfaceStatus")
        ' Any answer that is not a legacy strInterfaceStatus, including Nothing, gives an empty
        ' status.
        If TypeOf o Is IPlugInAPI.strInterfaceStatus Then Return CType(o, IPlugInAPI.strInterfaceStatus)
        Return s
    End Function

    Public Overrides Function Name() As String
        Dim n As String = CallPlugin(Of String)("Name")
        ' Nothing or an empty name falls back to PluginName, which is the id unless it was changed
        ' elsewhere.
        If String.IsNullOrEmpty(n) Then Return PluginName
        Return n
    End Function

    Public Overrides Function SupportsMultipleInstances() As Boolean
        Return CallPlugin(Of Boolean)("SupportsMultipleInstances")
    End Function

    Public Overrides Function SupportsMultipleInstancesSingleEXE() As Boolean
        Return CallPlugin(Of Boolean)("SupportsMultipleInstancesSingleEXE")
    End Function

    Public Overrides Function PollDevice(deviceRef As Integer) As IPlugInAPI.PollResultInfo
        Dim p As New IPlugInAPI.PollResultInfo
        Dim o As Object = CallPlugin(Of Object)("PollDevice", deviceRef)
        ' Any answer that is not a legacy PollResultInfo gives a new, empty one.
        If TypeOf o Is IPlugInAPI.PollResultInfo Then Return CType(o, IPlugInAPI.PollResultInfo)
        Return p
    End Function

    Public Overrides Sub SetIOMulti(data As List(Of CAPI.CAPIControl))
        CallPluginSub("SetIOMulti", data)
    End Sub

    Public Overrides Function SupportsConfigDeviceAll() As Boolean
        Return CallPlugin(Of Boolean)("SupportsConfigDeviceAll")
    End Function

    Public Overrides Function SupportsConfigDevice() As Boolean
        Return CallPlugin(Of Boolean)("SupportsConfigDevice")
    End Function

    Public Overrides Function SupportsAddDevice() As Boolean
        Return CallPlugin(Of Boolean)("SupportsAddDevice")
    End Function

    Public Overrides Function PluginFunction(func As String, params() As Object) As Object
        ' The call is forwarded to the interface's own PluginFunction, with func and params as its
        ' two arguments, instead of calling a method named func.
        Return CallPlugin(Of Object)("PluginFunction", func, params)
    End Function

    Public Overrides Function PluginPropertyGet(propName As String, params() As Object) As Object
        Return CallPlugin(Of Object)("PluginPropertyGet", propName, params)
    End Function

    Public Overrides Sub PluginPropertySet(propName As String, value As Object)
        CallPluginSub("PluginPropertySet", propName, value)
    End Sub

    Public Overrides Function ConfigDevice(deviceRef As Integer, user As String, rights As Integer, isNewDevice As Boolean) As String
        Return CallPlugin(Of String)("ConfigDevice", deviceRef, user, rights, isNewDevice)
    End Function

    Public Overrides Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, rights As Integer) As Enums.ConfigDevicePostReturn
        Dim o As Object = CallPlugin(Of Object)("ConfigDevicePost", deviceRef, data, user, rights)
        ' With no answer, the post is taken as DoneAndCancel. Any other answer is converted
        ' through CInt into the enum.
        If o Is Nothing Then Return Enums.ConfigDevicePostReturn.DoneAndCancel
        Return CType(CInt(o), Enums.ConfigDevicePostReturn)
    End Function

    Public Overrides Sub HSEvent(eventType As Enums.HSEvent, params() As Object)
        CallPluginSub("HSEvent", eventType, params)
    End Sub

    Public Overrides Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        CallPluginSub("SpeakIn", device, txt, w, host)
    End Sub

    Public Overrides Sub ClearInterface()
        mPlugin = Nothing
    End Sub

    ''' <summary>True when the plug-in has a device configuration page for the device (a non-empty page).</summary>
    Public Overrides Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean
        ' The plug-in's own HasJuiDeviceConfigPage answer is used when it gives one. When it gives
        ' Nothing, the page is fetched instead and counts only if it is non-empty. An error while
        ' fetching the page gives False, but an exception from the first call is not caught here.
        If mPlugin Is Nothing Then Return False
        Dim o As Object = CallPlugin(Of Object)("HasJuiDeviceConfigPage", deviceRef)
        If o IsNot Nothing Then Return CBool(o)
        Try
            Return Not String.IsNullOrEmpty(mPlugin.GetJuiDeviceConfigPage(deviceRef))
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
