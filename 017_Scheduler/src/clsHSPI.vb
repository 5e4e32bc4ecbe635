Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service
Imports Newtonsoft.Json
Imports Scheduler.Classes

''' <summary>
''' The plug-in manager (gHSPI). It finds the plug-ins in the program folder (TifList, keyed
''' "name:instance"), starts the ones that are enabled (pluginSetting) and keeps a holder for each
''' running plug-in (IOobjs, same keys):
''' - HSPI_&lt;name&gt;.exe: a plug-in process. It is started here and connects back over the
'''   plug-in API port (PluginInit), registering itself (hsapplication.RegisterPlugin → AddExePlugin).
''' - HSPI*.dll with a class HSPI: an older plug-in run in this process (RegisterCallback with this
'''   object, InitIO, ShutdownIO, GenPage…).
''' - built in: the touch server plug-in and, when Z-Wave thermostats exist, the thermostat functions.
''' A plug-in that needs a licence (access level above 1) is only started when it is licensed.
''' It is also the callback object of legacy plug-ins (IAppCallbackAPI): their triggers and actions
''' in the events, and the events they fire.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsHSPI
    Implements IAppCallbackAPI

#Region "Lists"

    ''' <summary>
    ''' Which plug-ins are enabled, or which extra instances a plug-in has: kept in a section of
    ''' settings.ini, one key per plug-in ("name:instance" = True), and per plug-in name the list
    ''' of its instances ("name" = inst1|inst2).
    ''' </summary>
    Public Class PluginSettingList
        Private ReadOnly mSection As String

        Public Sub New(ByVal section As String)
            mSection = section
        End Sub

        Private Shared Function Key(ByVal name As String, ByVal instance As String) As String
            Return If(name, "").Trim & ":" & If(instance, "").Trim
        End Function

        Public Function Instances(ByVal name As String) As List(Of String)
            Dim l As New List(Of String)
            For Each s As String In Split(GetSettingWithFile("", mSection, If(name, "").Trim, "", ""), "|")
                If s.Trim <> "" AndAlso Not l.Contains(s.Trim) Then l.Add(s.Trim)
            Next
            Return l
        End Function

        Public Sub AddPlugin(ByVal name As String, ByVal instance As String)
            If String.IsNullOrEmpty(name) Then Exit Sub
            SaveSettingWithFile(mSection, Key(name, instance), "True", "")
            Dim l As List(Of String) = Instances(name)
            If Not String.IsNullOrEmpty(If(instance, "").Trim) AndAlso Not l.Contains(instance.Trim) Then
                l.Add(instance.Trim)
                SaveSettingWithFile(mSection, name.Trim, String.Join("|", l), "")
            End If
        End Sub

        Public Sub RemovePlugin(ByVal name As String, ByVal instance As String)
            If String.IsNullOrEmpty(name) Then Exit Sub
            DeleteSettingWithFile(mSection, Key(name, instance), "")
            Dim l As List(Of String) = Instances(name)
            If l.Remove(If(instance, "").Trim) Then
                If l.Count = 0 Then
                    DeleteSettingWithFile(mSection, name.Trim, "")
                Else
                    SaveSettingWithFile(mSection, name.Trim, String.Join("|", l), "")
                End If
            End If
        End Sub

        Public Function PluginSetToLoad(ByVal name As String, ByVal instance As String) As Boolean
            If String.IsNullOrEmpty(name) Then Return False
            Return GetSettingWithFile("", mSection, Key(name, instance), "", "").Trim.ToLower = "true"
        End Function

        ''' <summary>
        ''' True when the plug-in runs on another computer (it connected from an address that is
        ''' not one of this one's).
        ''' </summary>
        Public Function PluginIsLoadedRemotely(ByVal pi As clsPlugInfo) As Boolean
            If pi Is Nothing OrElse gHSPI Is Nothing Then Return False
            Dim h As AbstractPluginHolder = gHSPI.FindHolder(pi.PluginName, pi.InstanceName, pi.ID)
            If h Is Nothing OrElse Not h.IsRemotePlugin Then Return False
            Return Not IsLocalAddress(h.ipaddress)
        End Function

        ''' <summary>The enabled plug-ins, by name (with the instance after a colon), comma separated.</summary>
        Public Function GetList() As String
            Dim l As New List(Of String)
            If gHSPI Is Nothing Then Return ""
            For Each pi As clsPlugInfo In gHSPI.PluginInfos
                If PluginSetToLoad(pi.PluginName, pi.InstanceName) Then
                    l.Add(If(pi.InstanceName = "", pi.PluginName, pi.PluginName & ":" & pi.InstanceName))
                End If
            Next
            Return String.Join(", ", l)
        End Function
    End Class

    ''' <summary>The plug-ins found, keyed "name:instance", values clsPlugInfo.</summary>
    Public TifList As SortedList = SortedList.Synchronized(New SortedList(StringComparer.OrdinalIgnoreCase))
    ''' <summary>The running plug-ins, keyed "name:instance".</summary>
    Public IOobjs As New SortedList(Of String, AbstractPluginHolder)(StringComparer.OrdinalIgnoreCase)
    Public pluginSetting As New PluginSettingList("Plugins")
    Public pluginSettingInstances As New PluginSettingList("PluginInstances")
    ''' <summary>The number of plug-in files found by the last count.</summary>
    Public gIFCount As Integer
    Public InitializingPlugins As Boolean
    ''' <summary>Plug-in name → why it was not started for want of a licence.</summary>
    Public PLLicError As Hashtable = Hashtable.Synchronized(New Hashtable(StringComparer.OrdinalIgnoreCase))
    ''' <summary>The licensed scripts (names).</summary>
    Public ScriptLicList As New ArrayList
    ''' <summary>The running legacy plug-ins by name, values their IPlugInAPI.</summary>
    Public gPlugins As Hashtable = Hashtable.Synchronized(New Hashtable(StringComparer.OrdinalIgnoreCase))

    ''' <summary>Plug-in processes started and not yet connected, keyed "name:instance".</summary>
    Private ReadOnly mPending As New Dictionary(Of String, clsPlugInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The processes this program started, keyed "name:instance".</summary>
    Private ReadOnly mProcesses As New Dictionary(Of String, Process)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The objects of the older in-process plug-ins, by name.</summary>
    Private ReadOnly mOldObjects As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mLock As New Object
    Private mCheckTimer As Threading.Timer

    Public Sub New()
    End Sub

    Private Shared Function MakeKey(ByVal name As String, ByVal instance As String) As String
        Return If(name, "").Trim & ":" & If(instance, "").Trim
    End Function

    Friend Function PluginInfos() As List(Of clsPlugInfo)
        Dim l As New List(Of clsPlugInfo)
        SyncLock TifList.SyncRoot
            For i As Integer = 0 To TifList.Count - 1
                l.Add(CType(TifList.GetByIndex(i), clsPlugInfo))
            Next
        End SyncLock
        Return l
    End Function

    Friend Function Holders() As List(Of AbstractPluginHolder)
        SyncLock IOobjs
            Return New List(Of AbstractPluginHolder)(IOobjs.Values)
        End SyncLock
    End Function

    Friend Function FindHolder(ByVal name As String, ByVal instance As String, Optional ByVal id As String = "") As AbstractPluginHolder
        For Each h As AbstractPluginHolder In Holders()
            If h Is Nothing Then Continue For
            If id <> "" AndAlso String.Equals(h.PluginId, id, StringComparison.OrdinalIgnoreCase) Then Return h
            If String.Equals(h.PluginName, If(name, ""), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(h.InstanceName, If(instance, ""), StringComparison.OrdinalIgnoreCase) Then Return h
        Next
        Return Nothing
    End Function

    Private Shared Function IsLocalAddress(ByVal ip As String) As Boolean
        If String.IsNullOrEmpty(ip) Then Return True
        Dim a As Net.IPAddress = Nothing
        If Not Net.IPAddress.TryParse(ip, a) Then Return String.Equals(ip, "localhost", StringComparison.OrdinalIgnoreCase)
        If Net.IPAddress.IsLoopback(a) Then Return True
        Try
            For Each l As Net.IPAddress In Net.Dns.GetHostAddresses(Net.Dns.GetHostName)
                If l.Equals(a) Then Return True
            Next
        Catch ex As Exception
        End Try
        Return gHostIP IsNot Nothing AndAlso ip = gHostIP
    End Function

#End Region

#Region "Older plug-ins"

    ''' <summary>The API object, for an older plug-in's RegisterCallback.</summary>
    Public Function GetHSIface() As Object
        Return hsiface
    End Function

    ''' <summary>
    ''' The character code of a device code letter not used by any device (the letters after the
    ''' X10 codes A-P first), -1 when every one is used.
    ''' </summary>
    Public Function GetNextFreeIOCode() As Integer
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim de As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
            If de IsNot Nothing Then
                While Not de.Finished
                    Dim dv As DeviceClass = de.GetNext
                    If dv Is Nothing Then Continue While
                    Try
                        Dim hc As String = dv.HSCode
                        If Not String.IsNullOrEmpty(hc) Then used.Add(hc.Substring(0, 1))
                    Catch ex As Exception
                    End Try
                End While
            End If
        Catch ex As Exception
            Return -1
        End Try
        For c As Integer = Asc("Q") To 255
            Dim s As String = Chr(c)
            ' Lower case letters are the same codes as the capitals.
            If Char.IsLower(s(0)) Then Continue For
            If Not used.Contains(s) Then Return c
        Next
        Return -1
    End Function

    ''' <summary>The collection of running plug-in objects by name (for the old COM interface).</summary>
    Public Function GetPlugins() As HSCollections.HSCollection
        Dim l As New HSCollections.HSCollection
        For Each h As AbstractPluginHolder In Holders()
            If h Is Nothing OrElse h.HasNoInterface Then Continue For
            Dim k As String = If(h.InstanceName = "", h.PluginName, h.PluginName & ":" & h.InstanceName)
            If Not l.ContainsKey(k) Then l.Add(k, h.GetInterface)
        Next
        Return l
    End Function

    ''' <summary>The plug-in manager as the old COM interface (GetPlugins).</summary>
    Public Function GetHSComInterface() As Object
        Return Me
    End Function

    Private Function OldHolders() As List(Of PluginHolder)
        Dim l As New List(Of PluginHolder)
        For Each h As AbstractPluginHolder In Holders()
            Dim ph As PluginHolder = TryCast(h, PluginHolder)
            If ph IsNot Nothing AndAlso ph.IsOldStyle Then l.Add(ph)
        Next
        Return l
    End Function

    Private Function OldHolder(ByVal name As String) As PluginHolder
        If name Is Nothing Then Return Nothing
        For Each ph As PluginHolder In OldHolders()
            If String.Equals(ph.PluginName, name.Trim, StringComparison.OrdinalIgnoreCase) Then Return ph
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Calls a member of an older plug-in with as many of args as it takes; Nothing when it has no
    ''' such member.
    ''' </summary>
    Private Shared Function CallOld(ByVal ph As PluginHolder, ByVal member As String, ByVal ParamArray args() As Object) As Object
        If ph Is Nothing OrElse Not ph.HasMember(member) Then Return Nothing
        Dim n As Integer = args.Length
        Try
            Dim ms() As MemberInfo = ph.obj_ref.GetType.GetMember(member, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            For Each m As MemberInfo In ms
                Dim mi As MethodInfo = TryCast(m, MethodInfo)
                If mi IsNot Nothing Then n = Math.Min(n, mi.GetParameters.Length) : Exit For
            Next
        Catch ex As Exception
        End Try
        Dim a(n - 1) As Object
        Array.Copy(args, a, n)
        Return ph.CallByNameOld(member, a)
    End Function

    Private Shared Function Supports(ByVal ph As PluginHolder, ByVal member As String) As Boolean
        Try
            Dim o As Object = CallOld(ph, member)
            Return o IsNot Nothing AndAlso CBool(o)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The plug-in named at the start of a trigger/action/condition text (before Chr(2), a tab or Chr(4)).</summary>
    Private Function OldHolderOf(ByVal text As String) As PluginHolder
        If String.IsNullOrEmpty(text) Then Return Nothing
        Dim n As String = text
        For Each sep As Char In New Char() {Chr(2), ControlChars.Tab, Chr(4), Chr(1), ControlChars.Cr}
            Dim i As Integer = n.IndexOf(sep)
            If i >= 0 Then n = n.Substring(0, i)
        Next
        Return OldHolder(n)
    End Function

    Private Shared Function Str(ByVal o As Object) As String
        If o Is Nothing Then Return ""
        Return o.ToString
    End Function

    ''' <summary>The trigger forms of all plug-ins with string triggers, Chr(1) separated.</summary>
    Public Function GetAllTriggers(ByVal current As String) As String
        Dim l As New List(Of String)
        For Each ph As PluginHolder In OldHolders()
            If Not Supports(ph, "SupportsTriggerUI") Then Continue For
            Dim s As String = Str(CallOld(ph, "TriggerUI", If(current, "")))
            If s <> "" Then l.Add(s)
        Next
        Return String.Join(Chr(1), l)
    End Function

    Public Function ValidateTriggerUI(ByVal plugname As String, ByVal trig As String) As String
        Return Str(CallOld(OldHolder(plugname), "ValidateTriggerUI", If(trig, "")))
    End Function

    Public Function TriggerUIFormat(ByVal trig As String) As String
        Return Str(CallOld(OldHolderOf(trig), "TriggerUIFormat", If(trig, "")))
    End Function

    ''' <summary>The action forms of all plug-ins with string actions, Chr(1) separated.</summary>
    Public Function GetAllActions(ByVal current As String) As String
        Dim l As New List(Of String)
        For Each ph As PluginHolder In OldHolders()
            If Not Supports(ph, "SupportsActionUI") Then Continue For
            Dim s As String = Str(CallOld(ph, "ActionUI", If(current, "")))
            If s <> "" Then l.Add(s)
        Next
        Return String.Join(Chr(1), l)
    End Function

    Public Function GetPluginActions(ByVal plugname As String) As String
        Dim ph As PluginHolder = OldHolder(plugname)
        If Not Supports(ph, "SupportsActionUI") Then Return ""
        Return Str(CallOld(ph, "ActionUI", ""))
    End Function

    Public Function ValidateActionUI(ByVal plugname As String, ByVal action As String) As String
        Return Str(CallOld(OldHolder(plugname), "ValidateActionUI", If(action, "")))
    End Function

    Public Function ActionUIFormat(ByVal action As String) As String
        Return Str(CallOld(OldHolderOf(action), "ActionUIFormat", If(action, "")))
    End Function

    ''' <summary>Runs a string action of an older plug-in (the plug-in is named at its start).</summary>
    Public Sub TriggerAction(ByVal action As String)
        Dim ph As PluginHolder = OldHolderOf(action)
        If ph Is Nothing Then
            WriteMon("Warning", "No plug-in for the action " & action)
            Exit Sub
        End If
        CallOld(ph, "TriggerAction", action)
    End Sub

    ''' <summary>The condition forms of all plug-ins with conditions, Chr(1) separated.</summary>
    Public Function GetAllConditions() As String
        Dim l As New List(Of String)
        For Each ph As PluginHolder In OldHolders()
            If Not Supports(ph, "SupportsConditionUI") Then Continue For
            Dim s As String = Str(CallOld(ph, "ConditionUI", -1, ""))
            If s <> "" Then l.Add(s)
        Next
        Return String.Join(Chr(1), l)
    End Function

    ''' <summary>The HTML condition forms of all plug-ins that have them, Chr(1) separated.</summary>
    Public Function GetAllHTMLConditions() As String
        Dim l As New List(Of String)
        For Each ph As PluginHolder In OldHolders()
            If Not ph.HasMember("ConditionUIHTML") Then Continue For
            Dim s As String = Str(CallOld(ph, "ConditionUIHTML", -1, ""))
            If s <> "" Then l.Add(s)
        Next
        Return String.Join(Chr(1), l)
    End Function

    Public Function ConditionUI(ByVal plugname As String, ByVal id As Integer, ByVal saved As String) As String
        Dim ph As PluginHolder = OldHolder(plugname)
        If ph Is Nothing Then Return ""
        If ph.HasMember("ConditionUIHTML") Then Return Str(CallOld(ph, "ConditionUIHTML", id, If(saved, "")))
        Return Str(CallOld(ph, "ConditionUI", id, If(saved, "")))
    End Function

    ''' <summary>Hands the posted fields of an HTML condition to its plug-in; returns the condition to save.</summary>
    Public Function ConditionUIHTMLProc(ByVal plugname As String, ByVal pairs As Object) As String
        Return Str(CallOld(OldHolder(plugname), "ConditionUIHTMLProc", pairs))
    End Function

    Public Function ConditionUIFormat(ByVal plugname As String, ByVal cond As String, ByVal saved As String) As String
        Return Str(CallOld(OldHolder(plugname), "ConditionUIFormat", If(cond, ""), If(saved, "")))
    End Function

    ''' <summary>
    ''' The string triggers kept in the events for older plug-ins: the plug-in triggers whose
    ''' plug-in is an older one, their text in the trigger data.
    ''' </summary>
    Private Function StringTriggers() As List(Of KeyValuePair(Of String, EvTrig_PLUGIN))
        Dim l As New List(Of KeyValuePair(Of String, EvTrig_PLUGIN))
        Try
            For Each ev As EventClass In EventManager.GetEvents("All Groups", "All Types")
                If ev Is Nothing Then Continue For
                For Each t As EvTrig_BASE In ev.Triggers.GetAll
                    Dim pt As EvTrig_PLUGIN = TryCast(t, EvTrig_PLUGIN)
                    If pt Is Nothing OrElse pt.mvarTI.DataIn Is Nothing OrElse pt.mvarTI.DataIn.Length = 0 Then Continue For
                    If OldHolder(pt.pi_Name) Is Nothing Then Continue For
                    l.Add(New KeyValuePair(Of String, EvTrig_PLUGIN)(Text.Encoding.UTF8.GetString(pt.mvarTI.DataIn), pt))
                Next
            Next
        Catch ex As Exception
        End Try
        Return l
    End Function

    ''' <summary>Fields (Chr(2) separated) match when equal or when either is "*".</summary>
    Private Shared Function TriggerTextMatches(ByVal a As String, ByVal b As String) As Boolean
        Dim fa() As String = Split(a, Chr(2)), fb() As String = Split(b, Chr(2))
        If fa.Length <> fb.Length Then Return False
        For i As Integer = 0 To fa.Length - 1
            Dim x As String = fa(i).Trim, y As String = fb(i).Trim
            If x = "*" OrElse y = "*" Then Continue For
            If Not String.Equals(x, y, StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    ''' <summary>The stored string triggers that match trig ("*" fields match anything).</summary>
    Public Function PreCheckTrigger(ByVal trig As String) As String()
        Dim l As New List(Of String)
        For Each kv As KeyValuePair(Of String, EvTrig_PLUGIN) In StringTriggers()
            If TriggerTextMatches(kv.Key, trig) AndAlso Not l.Contains(kv.Key) Then l.Add(kv.Key)
        Next
        Return l.ToArray
    End Function

    ''' <summary>Fires the events whose string trigger matches trig.</summary>
    Public Sub CheckTrigger(ByVal trig As String)
        If String.IsNullOrEmpty(trig) Then Exit Sub
        For Each kv As KeyValuePair(Of String, EvTrig_PLUGIN) In StringTriggers()
            If Not TriggerTextMatches(kv.Key, trig) Then Continue For
            Dim e As New clsEventTriggerEval_PLUGIN
            e.TimeVal = Now
            e.PlugName = kv.Value.pi_Name
            e.PlugTrigger = kv.Value.mvarTI
            TriggerEvalEnqueue(e)
        Next
    End Sub

    ''' <summary>True when a Z-Wave thermostat is among the devices.</summary>
    Public ReadOnly Property GotZWThermostats As Boolean
        Get
            Try
                Dim de As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
                If de Is Nothing Then Return False
                While Not de.Finished
                    Dim dv As DeviceClass = de.GetNext
                    If dv Is Nothing Then Continue While
                    If (dv.Misc And 4096UI) <> 0 AndAlso (dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT OrElse dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.THERMOSTATSETPOINT)) Then Return True
                End While
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    ''' <summary>Passes a menu choice of the main window to the plug-in.</summary>
    Public Sub SelectMenu(ByVal piname As String, ByVal menu_name As String)
        Dim h As AbstractPluginHolder = FindHolder(piname, "")
        Dim ph As PluginHolder = TryCast(h, PluginHolder)
        If ph IsNot Nothing Then
            CallOld(ph, "SelectMenu", menu_name)
        ElseIf h IsNot Nothing Then
            h.PluginFunction("SelectMenu", New Object() {menu_name})
        End If
    End Sub

#End Region

#Region "Finding plug-ins"

    ''' <summary>
    ''' A path of the program (backslash separated) as this system writes it: the assembly loader
    ''' and the processes started here take no backslash paths.
    ''' </summary>
    Private Shared Function OsPath(ByVal p As String) As String
        Return p.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    Private Shared Function PluginFiles() As List(Of String)
        Dim l As New List(Of String)
        Try
            For Each f As String In Directory.GetFiles(FixPath(gExePath), "*.*")
                Dim n As String = Path.GetFileName(f)
                If n.StartsWith("HSPI", StringComparison.OrdinalIgnoreCase) AndAlso (n.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) OrElse n.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)) Then
                    If n.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) AndAlso Not n.StartsWith("HSPI_", StringComparison.OrdinalIgnoreCase) Then Continue For
                    l.Add(OsPath(f))
                End If
            Next
        Catch ex As Exception
        End Try
        l.Sort(StringComparer.OrdinalIgnoreCase)
        Return l
    End Function

    ''' <summary>Counts the plug-in files of the program folder into gIFCount.</summary>
    Public Sub FindInterfacesCount()
        gIFCount = PluginFiles.Count
    End Sub

    ''' <summary>
    ''' Looks for the plug-ins in the program folder and fills TifList (a plug-in that supports
    ''' instances has an entry per instance). The built-in thermostat functions start here when
    ''' there are Z-Wave thermostats.
    ''' </summary>
    Public Sub FindInterfaces(Optional ByVal refresh As Boolean = False)
        Dim found As New Dictionary(Of String, clsPlugInfo)(StringComparer.OrdinalIgnoreCase)
        Dim files As List(Of String) = PluginFiles()
        gIFCount = files.Count
        For Each f As String In files
            Dim pi As clsPlugInfo = Nothing
            Try
                If f.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
                    pi = ExePluginInfo(f)
                Else
                    pi = DllPluginInfo(f)
                End If
            Catch ex As Exception
                WriteMon("Error", "Reading plug-in " & Path.GetFileName(f) & ": " & ex.Message)
            End Try
            If pi Is Nothing OrElse pi.PluginName = "" Then Continue For
            found(MakeKey(pi.PluginName, "")) = pi
            If pi.SupportsMultipleInstances Then
                For Each inst As String In pluginSettingInstances.Instances(pi.PluginName)
                    Dim c As clsPlugInfo = CopyInfo(pi)
                    c.InstanceName = inst
                    found(MakeKey(pi.PluginName, inst)) = c
                Next
            End If
        Next

        SyncLock TifList.SyncRoot
            ' Plug-ins that connected on their own (from another computer) stay listed while they run.
            For i As Integer = TifList.Count - 1 To 0 Step -1
                Dim k As String = CStr(TifList.GetKey(i))
                If found.ContainsKey(k) Then Continue For
                Dim old As clsPlugInfo = CType(TifList.GetByIndex(i), clsPlugInfo)
                If old.FileName = "" AndAlso FindHolder(old.PluginName, old.InstanceName, old.ID) IsNot Nothing Then Continue For
                TifList.RemoveAt(i)
            Next
            For Each kv As KeyValuePair(Of String, clsPlugInfo) In found
                TifList(kv.Key) = kv.Value
            Next
        End SyncLock

        If refresh Then WriteMon("Info", "Plug-ins found: " & found.Count.ToString)
        StartThermostatFunctions()
    End Sub

    Private Shared Function CopyInfo(ByVal p As clsPlugInfo) As clsPlugInfo
        Dim c As New clsPlugInfo
        c.FileName = p.FileName
        c.PluginName = p.PluginName
        c.Capabilities = p.Capabilities
        c.AccessLevel = p.AccessLevel
        c.RegistrationStatus = p.RegistrationStatus
        c.PlugVersion = p.PlugVersion
        c.ProgID = p.ProgID
        c.HSCOMPort = p.HSCOMPort
        c.PortName = p.PortName
        c.SupportsMultipleInstances = p.SupportsMultipleInstances
        c.SupportsMultipleInstancesSingleEXE = p.SupportsMultipleInstancesSingleEXE
        c.InstanceName = p.InstanceName
        c.HSOwned = p.HSOwned
        c.ID = p.ID
        c.LastError = p.LastError
        Return c
    End Function

    ''' <summary>
    ''' A plug-in process: its name is the file name after "HSPI_"; id, name and access level come
    ''' from the .json saved with it by the updater, or from the running plug-in.
    ''' </summary>
    Private Function ExePluginInfo(ByVal f As String) As clsPlugInfo
        Dim file As String = Path.GetFileName(f)
        Dim pi As New clsPlugInfo
        pi.FileName = file
        pi.PluginName = Path.GetFileNameWithoutExtension(file).Substring(5)
        pi.ID = pi.PluginName
        pi.AccessLevel = 1
        pi.PlugVersion = GetVersionInfo(f)
        pi.ProgID = file
        Dim saved As UpdaterV2.clsUpdaterItem = GetSavedPluginConfig(file)
        If saved IsNot Nothing AndAlso Not String.IsNullOrEmpty(saved.ID) Then pi.ID = saved.ID
        Dim h As AbstractPluginHolder = FindHolder(pi.PluginName, "", pi.ID)
        If h IsNot Nothing Then
            Try
                pi.PluginName = h.Name
                pi.AccessLevel = h.AccessLevel
                pi.SupportsMultipleInstances = h.SupportsMultipleInstances
                pi.SupportsMultipleInstancesSingleEXE = h.SupportsMultipleInstancesSingleEXE
                pi.Capabilities = h.Capabilities
            Catch ex As Exception
            End Try
        End If
        Return pi
    End Function

    ''' <summary>
    ''' An older in-process plug-in: a dll with a class named HSPI. The object is made once and
    ''' kept for when the plug-in starts.
    ''' </summary>
    Private Function DllPluginInfo(ByVal f As String) As clsPlugInfo
        Dim obj As Object = Nothing
        SyncLock mLock
            For Each kv As KeyValuePair(Of String, Object) In mOldObjects
                If String.Equals(kv.Value.GetType.Assembly.Location, f, StringComparison.OrdinalIgnoreCase) Then obj = kv.Value : Exit For
            Next
        End SyncLock
        If obj Is Nothing Then
            Dim asm As Assembly = Assembly.LoadFrom(f)
            Dim t As Type = Nothing
            For Each x As Type In asm.GetExportedTypes
                If x.Name = "HSPI" AndAlso x.IsClass AndAlso Not x.IsAbstract Then t = x : Exit For
            Next
            If t Is Nothing Then Return Nothing
            obj = Activator.CreateInstance(t)
        End If
        Dim tmp As New PluginHolder With {.obj_ref = obj}
        Dim pi As New clsPlugInfo
        pi.FileName = Path.GetFileName(f)
        pi.PluginName = tmp.Name
        pi.ID = ""
        pi.ProgID = obj.GetType.FullName
        pi.AccessLevel = tmp.AccessLevel
        pi.Capabilities = tmp.LoadCapabilities
        pi.PlugVersion = GetVersionInfo(f)
        Try
            pi.HSCOMPort = CBool(If(tmp.CallByNameOld("HSCOMPort"), False))
        Catch ex As Exception
        End Try
        pi.SupportsMultipleInstances = False
        SyncLock mLock
            mOldObjects(pi.PluginName) = obj
        End SyncLock
        Return pi
    End Function

    ''' <summary>
    ''' Starts the built-in Z-Wave thermostat functions once thermostats exist.
    ''' </summary>
    Private Sub StartThermostatFunctions()
        If ThermPlug IsNot Nothing Then Exit Sub
        If Not gZwaveInitialized Then Exit Sub
        If Not GotZWThermostats Then Exit Sub
        Try
            ThermPlug = New HSPI_ZWAVETHERM.HSPI
            Dim ph As New PluginHolder With {.obj_ref = ThermPlug}
            ph.PluginName = ph.Name
            ph.InstanceName = ""
            ph.LoadCapabilities()
            CallOld(ph, "RegisterCallback", Me)
            Dim r As String = ph.InitIO("")
            SyncLock IOobjs
                IOobjs(MakeKey(ph.PluginName, "")) = ph
            End SyncLock
            If r <> "" Then WriteMon("Error", "Z-Wave thermostat functions: " & r)
            WriteMon("Startup", "Z-Wave thermostat functions started.")
        Catch ex As Exception
            WriteMon("Error", "Starting the Z-Wave thermostat functions: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The saved updater description of a plug-in file (&lt;file&gt;.json in the program folder).</summary>
    Friend Function GetSavedPluginConfig(ByVal filename As String) As UpdaterV2.clsUpdaterItem
        If String.IsNullOrEmpty(filename) Then Return Nothing
        Try
            Dim f As String = FixPath(gExePath & "\" & filename & ".json")
            If Not File.Exists(f) Then Return Nothing
            Dim s As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
            Return JsonConvert.DeserializeObject(Of UpdaterV2.clsUpdaterItem)(File.ReadAllText(f), s)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Friend Function PluginIsInstalled(ByVal exefile As String, ByVal item As UpdaterV2.clsUpdaterItem) As Boolean
        If String.IsNullOrEmpty(exefile) Then
            If item Is Nothing OrElse String.IsNullOrEmpty(item.ID) Then Return False
            Return GetCLSPlugin(item.ID) IsNot Nothing
        End If
        Return File.Exists(FixPath(gExePath & "\" & exefile))
    End Function

#End Region

#Region "Looking up plug-ins"

    ''' <summary>
    ''' The plug-in with this id. With a package name, the plug-in whose saved updater description
    ''' names that package; byPackage looks by package (or file) only.
    ''' </summary>
    Public Function GetCLSPlugin(ByVal id As String, Optional ByVal version As String = "", Optional ByVal package_name As String = "", Optional ByVal byPackage As Boolean = False) As clsPlugInfo
        id = If(id, "").Trim
        package_name = If(package_name, "").Trim
        For Each pi As clsPlugInfo In PluginInfos()
            If pi.InstanceName <> "" Then Continue For
            If Not byPackage AndAlso id <> "" AndAlso String.Equals(pi.ID, id, StringComparison.OrdinalIgnoreCase) Then Return pi
            If package_name <> "" Then
                Dim saved As UpdaterV2.clsUpdaterItem = GetSavedPluginConfig(pi.FileName)
                If saved IsNot Nothing AndAlso String.Equals(saved.PackageName, package_name, StringComparison.OrdinalIgnoreCase) Then Return pi
                If byPackage AndAlso String.Equals(pi.FileName, package_name, StringComparison.OrdinalIgnoreCase) Then Return pi
            End If
        Next
        Return Nothing
    End Function

    Public Function GetCLSPluginByName(ByVal name As String) As clsPlugInfo
        For Each pi As clsPlugInfo In PluginInfos()
            If String.Equals(pi.PluginName, If(name, "").Trim, StringComparison.OrdinalIgnoreCase) Then Return pi
        Next
        Return Nothing
    End Function

    Public Function GetCLSPluginByEXEName(ByVal exename As String) As clsPlugInfo
        Dim n As String = Path.GetFileName(If(exename, "").Trim)
        For Each pi As clsPlugInfo In PluginInfos()
            If String.Equals(pi.FileName, n, StringComparison.OrdinalIgnoreCase) Then Return pi
        Next
        Return Nothing
    End Function

    ''' <summary>The running plug-in with this id (plug-ins that registered with an id).</summary>
    Public Function GetPluginHolderByID(ByVal id As String) As AbstractPluginHolder
        If String.IsNullOrEmpty(id) Then Return Nothing
        For Each h As AbstractPluginHolder In Holders()
            If h IsNot Nothing AndAlso h.PluginId <> "" AndAlso String.Equals(h.PluginId, id.Trim, StringComparison.OrdinalIgnoreCase) Then Return h
        Next
        Return Nothing
    End Function

    Public Function GetV2PluginByID(ByVal id As String) As ModernPluginHolder
        Return TryCast(GetPluginHolderByID(id), ModernPluginHolder)
    End Function

    ''' <summary>The running plug-in of this name and instance.</summary>
    Public Function GetPlugin(ByVal name As String, ByVal instance As String) As AbstractPluginHolder
        Return FindHolder(name, instance)
    End Function

    ''' <summary>The plug-in of this name and instance that was started and has not connected yet.</summary>
    Public Function IOobjsPendingGet(ByVal name As String, ByVal instance As String) As clsPlugInfo
        SyncLock mPending
            Dim pi As clsPlugInfo = Nothing
            If mPending.TryGetValue(MakeKey(name, instance), pi) Then Return pi
        End SyncLock
        Return Nothing
    End Function

    Public Function PluginIsLoaded(ByVal name As String, ByVal instance As String) As Boolean
        Return FindHolder(name, instance) IsNot Nothing OrElse IOobjsPendingGet(name, instance) IsNot Nothing
    End Function

    ''' <summary>The status of a running plug-in, by id or by name (and instance).</summary>
    Public Function InterfaceStatus(ByVal nameOrId As String, Optional ByVal instance As String = "") As IPlugInAPI.strInterfaceStatus
        Dim h As AbstractPluginHolder = GetPluginHolderByID(nameOrId)
        If h Is Nothing Then h = FindHolder(nameOrId, instance)
        Dim s As New IPlugInAPI.strInterfaceStatus
        If h Is Nothing OrElse h.HasNoInterface Then
            s.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
            s.sStatus = "Not running"
            Return s
        End If
        Try
            Return h.InterfaceStatus
        Catch ex As Exception
            s.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
            s.sStatus = ex.Message
            Return s
        End Try
    End Function

#End Region

#Region "Starting and stopping"

    ''' <summary>
    ''' Starts the services of the plug-in host: the media service, the plug-in API port and the
    ''' built-in touch server (with its plug-in).
    ''' </summary>
    Public Sub InitHSCompatibility()
        Try
            If gHSMedia Is Nothing Then gHSMedia = New clsHSMedia
        Catch ex As Exception
            WriteMon("Error", "Creating the media service: " & ex.Message)
        End Try
        PluginInit.Init()
        Try
            ' The touch server makes its own plug-in (gHSTouchPlug), which is kept apart from the
            ' plug-in list: the event pages and the API name it "HSTouch Server" themselves.
            If HST_Server Is Nothing Then HST_Server = New HSPI_HSTOUCH.HSTServer
        Catch ex As Exception
            WriteMon("Error", "Starting the touch server: " & ex.Message)
        End Try
    End Sub

    Public Sub ShutdownHSCompatibility()
        Try
            If HST_Server IsNot Nothing Then HST_Server.Shutdown()
        Catch ex As Exception
        End Try
        PluginInit.ShutDown()
    End Sub

    Public Sub InitX10Interface()
        InitSelectedInterface(gSelectedX10Interface, "X10")
    End Sub

    Public Sub InitIRInterface()
        InitSelectedInterface(gSelectedIRInterface, "IR")
    End Sub

    Private Sub InitSelectedInterface(ByVal name As String, ByVal what As String)
        If String.IsNullOrEmpty(name) OrElse name.Trim = "" OrElse name.Trim.ToLower = "none" Then Exit Sub
        If FindHolder(name.Trim, "") IsNot Nothing Then Exit Sub
        Dim pi As clsPlugInfo = GetCLSPluginByName(name.Trim)
        If pi Is Nothing Then
            WriteMon("Warning", "The " & what & " interface " & name & " was not found.")
            Exit Sub
        End If
        StartPlugin(pi)
    End Sub

    Public Sub ShutDownX10()
        If Not String.IsNullOrEmpty(gSelectedX10Interface) Then ShutdownPlugin(gSelectedX10Interface.Trim, "")
    End Sub

    Public Sub ShutDownIR()
        If Not String.IsNullOrEmpty(gSelectedIRInterface) Then ShutdownPlugin(gSelectedIRInterface.Trim, "")
    End Sub

    ''' <summary>
    ''' Starts the enabled plug-ins that are not running; with stopDisabled also stops the running
    ''' ones that are no longer enabled.
    ''' </summary>
    Public Sub InitIOPlugins(Optional ByVal quiet As Boolean = False, Optional ByVal stopDisabled As Boolean = False)
        InitializingPlugins = True
        Try
            For Each pi As clsPlugInfo In PluginInfos()
                Dim enabled As Boolean = pluginSetting.PluginSetToLoad(pi.PluginName, pi.InstanceName)
                Dim loaded As Boolean = PluginIsLoaded(pi.PluginName, pi.InstanceName)
                If enabled AndAlso Not loaded Then
                    StartPlugin(pi, quiet)
                ElseIf Not enabled AndAlso loaded AndAlso stopDisabled Then
                    ShutdownPlugin(pi.PluginName, pi.InstanceName)
                End If
            Next
        Finally
            InitializingPlugins = False
        End Try
    End Sub

    Public Sub InitSingleIOPlugin(ByVal name As String, Optional ByVal instance As String = "")
        Dim pi As clsPlugInfo = CType(TifList(MakeKey(name, instance)), clsPlugInfo)
        If pi Is Nothing Then
            FindInterfaces(True)
            pi = CType(TifList(MakeKey(name, instance)), clsPlugInfo)
        End If
        If pi Is Nothing Then
            WriteMon("Warning", "Plug-in " & name & " was not found.")
            Exit Sub
        End If
        If Not pluginSetting.PluginSetToLoad(pi.PluginName, pi.InstanceName) Then pluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
        If Not PluginIsLoaded(pi.PluginName, pi.InstanceName) Then StartPlugin(pi)
    End Sub

    ''' <summary>
    ''' True when the plug-in may run: free plug-ins (access level 1 or less) always, others when
    ''' they are licensed or in their trial. Otherwise the reason is kept in PLLicError.
    ''' </summary>
    Private Function LicenceAllows(ByVal pi As clsPlugInfo) As Boolean
        If pi.AccessLevel <= 1 Then
            PLLicError.Remove(pi.PluginName)
            Return True
        End If
        Dim st As Enums.REGISTRATION_MODES = Enums.REGISTRATION_MODES.REG_UNREG
        Try
            st = clsRegister.GetRegistrationStatus(pi.PluginName, False, False, pi.HSOwned, pi.ID)
        Catch ex As Exception
        End Try
        Select Case st
            Case Enums.REGISTRATION_MODES.REG_TRIAL, Enums.REGISTRATION_MODES.REG_REGISTERED, Enums.REGISTRATION_MODES.FULL_FOR_CYNOREL, Enums.REGISTRATION_MODES.REGISTER_FREE
                PLLicError.Remove(pi.PluginName)
                pi.RegistrationStatus = st.ToString
                Return True
        End Select
        pi.RegistrationStatus = "Unlicensed"
        PLLicError(pi.PluginName) = "Not licensed"
        WriteMon("Warning", "Plug-in " & pi.PluginName & " is not licensed and was not started.")
        Return False
    End Function

    Private Sub StartPlugin(ByVal pi As clsPlugInfo, Optional ByVal quiet As Boolean = False)
        If Not LicenceAllows(pi) Then Exit Sub
        Dim key As String = MakeKey(pi.PluginName, pi.InstanceName)
        If pi.FileName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            StartPluginProcess(pi, key, quiet)
        ElseIf pi.FileName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then
            StartOldPlugin(pi, key, quiet)
        End If
    End Sub

    ''' <summary>
    ''' Starts a plug-in process (under mono where this program runs under mono). It is told the
    ''' address and port of the plug-in API and its instance; it connects back by itself.
    ''' </summary>
    Private Sub StartPluginProcess(ByVal pi As clsPlugInfo, ByVal key As String, ByVal quiet As Boolean)
        Dim exe As String = OsPath(FixPath(gExePath & "\" & pi.FileName))
        If Not File.Exists(exe) Then
            WriteMon("Error", "Plug-in " & pi.PluginName & ": " & exe & " not found.")
            Exit Sub
        End If
        Dim args As String = "server=" & If(String.IsNullOrEmpty(gHostIP), "127.0.0.1", gHostIP) & " port=" & PLUGINAPI_PORT.ToString
        If pi.InstanceName <> "" Then args &= " instance=""" & pi.InstanceName & """"
        Dim psi As ProcessStartInfo
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            psi = New ProcessStartInfo("mono", """" & exe & """ " & args)
        Else
            psi = New ProcessStartInfo(exe, args)
        End If
        psi.WorkingDirectory = OsPath(FixPath(gExePath))
        psi.UseShellExecute = False
        psi.CreateNoWindow = gStartPluginsInBackground OrElse (gPISC_Ref IsNot Nothing AndAlso gPISC_Ref.RunningAsService)
        Try
            Dim p As Process = Process.Start(psi)
            SyncLock mPending
                mPending(key) = pi
            End SyncLock
            SyncLock mProcesses
                mProcesses(key) = p
            End SyncLock
            If Not quiet Then WriteMon("Startup", "Started plug-in " & pi.PluginName & If(pi.InstanceName = "", "", " instance " & pi.InstanceName) & ", waiting for it to connect.")
        Catch ex As Exception
            pi.LastError = ex.Message
            WriteMon("Error", "Starting plug-in " & pi.PluginName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>Starts an older in-process plug-in: RegisterCallback with this object, then InitIO on its port.</summary>
    Private Sub StartOldPlugin(ByVal pi As clsPlugInfo, ByVal key As String, ByVal quiet As Boolean)
        Dim obj As Object = Nothing
        SyncLock mLock
            mOldObjects.TryGetValue(pi.PluginName, obj)
        End SyncLock
        If obj Is Nothing Then
            DllPluginInfo(OsPath(FixPath(gExePath & "\" & pi.FileName)))
            SyncLock mLock
                mOldObjects.TryGetValue(pi.PluginName, obj)
            End SyncLock
        End If
        If obj Is Nothing Then
            WriteMon("Error", "Plug-in " & pi.PluginName & " could not be loaded.")
            Exit Sub
        End If
        Dim ph As New PluginHolder With {.obj_ref = obj, .FileName = pi.FileName}
        ph.PluginName = pi.PluginName
        ph.InstanceName = pi.InstanceName
        ph.LoadCapabilities()
        Try
            CallOld(ph, "RegisterCallback", Me)
            Dim port As String = ""
            If pi.HSCOMPort Then port = GetConfigSetting("BravoBex", "Settings", "COMPort_" & pi.PluginName & ":" & pi.InstanceName, pi.PortName)
            SyncLock IOobjs
                IOobjs(key) = ph
            End SyncLock
            Dim r As String = ph.InitIO(port)
            If r <> "" Then
                pi.LastError = r
                WriteMon("Error", "Plug-in " & pi.PluginName & " failed to start: " & r)
            ElseIf Not quiet Then
                WriteMon("Startup", "Plug-in " & pi.PluginName & " started.")
            End If
            If TypeOf obj Is IPlugInAPI Then gPlugins(pi.PluginName) = obj
        Catch ex As Exception
            pi.LastError = ex.Message
            WriteMon("Error", "Starting plug-in " & pi.PluginName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A plug-in process registered itself over the plug-in API. Its holder is added (replacing
    ''' one of the same id) and it is started with InitIO, unless it needs a licence it does not
    ''' have; then it is disconnected.
    ''' </summary>
    Public Sub AddExePlugin(ByVal id As String, ByVal plugin As HomeSeer.PluginSdk.IPlugin, ByVal client As IScsServiceClient, ByVal ip As String)
        If String.IsNullOrEmpty(id) Then Exit Sub
        Dim h As New ModernPluginHolder(id, plugin, client, ip)
        Dim t As New Threading.Thread(Sub() ConnectExePlugin(h, client))
        t.IsBackground = True
        t.Name = "Plug-in start " & id
        t.Start()
    End Sub

    Private Sub ConnectExePlugin(ByVal h As ModernPluginHolder, ByVal client As IScsServiceClient)
        Try
            Dim name As String = h.PluginId
            Try
                name = h.Name
            Catch ex As Exception
            End Try
            h.PluginName = name
            h.InstanceName = ""
            Dim pi As clsPlugInfo = GetCLSPlugin(h.PluginId)
            If pi Is Nothing Then pi = GetCLSPluginByName(name)
            If pi Is Nothing Then
                pi = New clsPlugInfo
                pi.ID = h.PluginId
                pi.PluginName = name
                pi.FileName = ""
                pi.InstanceName = ""
                SyncLock TifList.SyncRoot
                    TifList(MakeKey(name, "")) = pi
                End SyncLock
            End If
            Try
                pi.AccessLevel = h.AccessLevel
                pi.SupportsMultipleInstances = h.SupportsMultipleInstances
                pi.Capabilities = h.LoadCapabilities
            Catch ex As Exception
            End Try
            Dim key As String = MakeKey(pi.PluginName, "")
            SyncLock mPending
                mPending.Remove(key)
                mPending.Remove(MakeKey(h.PluginId, ""))
            End SyncLock
            If Not LicenceAllows(pi) Then
                Try
                    client.Disconnect()
                Catch ex As Exception
                End Try
                Exit Sub
            End If
            Dim old As AbstractPluginHolder = Nothing
            SyncLock IOobjs
                If IOobjs.TryGetValue(key, old) AndAlso old IsNot h Then old.ClearInterface()
                IOobjs(key) = h
            End SyncLock
            Dim r As String = h.InitIO(pi.PortName)
            If r <> "" Then
                pi.LastError = r
                WriteMon("Error", "Plug-in " & name & " failed to start: " & r)
            Else
                WriteMon("Info", "Plug-in " & name & " started.")
            End If
        Catch ex As Exception
            WriteMon("Error", "Starting plug-in " & h.PluginId & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A plug-in process of the legacy kind connected over the plug-in API under its name (and
    ''' instance): it gets a holder that calls it over that connection, and is started with InitIO
    ''' when it is enabled (or not from this computer) and allowed by its licence.
    ''' </summary>
    Public Sub AddRemotePlugin(ByVal name As String, ByVal instance As String, ByVal client As IScsServiceClient)
        If String.IsNullOrEmpty(name) OrElse client Is Nothing Then Exit Sub
        Dim ph As New PluginHolder
        ph.PluginName = name.Trim
        ph.InstanceName = If(instance, "").Trim
        ph.client = client
        ph.ipaddress = client.ipaddress
        ph.IsRemotePlugin = True
        ph.obj_ref = client.GetClientProxy(Of IPlugInAPI)()
        Dim t As New Threading.Thread(Sub() ConnectRemotePlugin(ph))
        t.IsBackground = True
        t.Name = "Plug-in start " & name
        t.Start()
    End Sub

    Private Sub ConnectRemotePlugin(ByVal ph As PluginHolder)
        Try
            Dim key As String = MakeKey(ph.PluginName, ph.InstanceName)
            Dim pi As clsPlugInfo = CType(TifList(key), clsPlugInfo)
            If pi Is Nothing Then
                pi = New clsPlugInfo
                pi.PluginName = ph.PluginName
                pi.InstanceName = ph.InstanceName
                pi.FileName = ""
                pi.ID = ""
                SyncLock TifList.SyncRoot
                    TifList(key) = pi
                End SyncLock
            End If
            Try
                pi.AccessLevel = ph.AccessLevel
                pi.Capabilities = ph.LoadCapabilities
                pi.SupportsMultipleInstances = ph.SupportsMultipleInstances
            Catch ex As Exception
            End Try
            SyncLock mPending
                mPending.Remove(key)
            End SyncLock
            If Not LicenceAllows(pi) Then
                Try
                    ph.client.Disconnect()
                Catch ex As Exception
                End Try
                Exit Sub
            End If
            Dim old As AbstractPluginHolder = Nothing
            SyncLock IOobjs
                If IOobjs.TryGetValue(key, old) AndAlso old IsNot ph Then old.ClearInterface()
                IOobjs(key) = ph
            End SyncLock
            gPlugins(ph.PluginName) = ph.obj_ref
            Dim port As String = ""
            If pi.HSCOMPort Then port = GetConfigSetting("BravoBex", "Settings", "COMPort_" & pi.PluginName & ":" & pi.InstanceName, pi.PortName)
            Dim r As String = ph.InitIO(port)
            If r <> "" Then
                pi.LastError = r
                WriteMon("Error", "Plug-in " & ph.PluginName & " failed to start: " & r)
            Else
                WriteMon("Info", "Plug-in " & ph.PluginName & If(ph.InstanceName = "", "", " instance " & ph.InstanceName) & " started.")
            End If
        Catch ex As Exception
            WriteMon("Error", "Starting plug-in " & ph.PluginName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stops a running plug-in (ShutdownIO) and ends its process if this program started it.
    ''' </summary>
    Private Sub ShutdownPlugin(ByVal name As String, ByVal instance As String)
        Dim key As String = MakeKey(name, instance)
        Dim h As AbstractPluginHolder = FindHolder(name, instance)
        If h IsNot Nothing Then
            h.IsShuttingDown = True
            Try
                h.ShutdownIO()
            Catch ex As Exception
            End Try
            ' A plug-in process is also let go of its connection, which ends it.
            Try
                If h.IsRemotePlugin AndAlso h.client IsNot Nothing Then h.client.Disconnect()
            Catch ex As Exception
            End Try
            SyncLock IOobjs
                For i As Integer = IOobjs.Count - 1 To 0 Step -1
                    If IOobjs.Values(i) Is h Then IOobjs.RemoveAt(i)
                Next
            End SyncLock
            gPlugins.Remove(h.PluginName)
            Try
                gWebServer.UnRegisterLinks(h.PluginName, h.InstanceName)
                gWebServer.UnRegisterConfigLink(h.PluginName, h.InstanceName)
                gWebServer.UnRegisterHelpLinks(h.PluginName, h.InstanceName)
            Catch ex As Exception
            End Try
            RemoveCallbacks(h.PluginName, 0)
        End If
        SyncLock mPending
            mPending.Remove(key)
        End SyncLock
        Dim p As Process = Nothing
        SyncLock mProcesses
            If mProcesses.TryGetValue(key, p) Then mProcesses.Remove(key)
        End SyncLock
        If p IsNot Nothing Then
            Try
                If Not p.WaitForExit(10000) Then p.Kill()
            Catch ex As Exception
            End Try
        End If
        If h IsNot Nothing Then WriteMon("Info", "Plug-in " & name & " stopped.")
    End Sub

    ''' <summary>Stops the plug-in and takes it off the enabled list.</summary>
    Public Sub ShutdownPluginAndDisable(ByVal name As String, Optional ByVal instance As String = "")
        pluginSetting.RemovePlugin(name, instance)
        ShutdownPlugin(name, instance)
    End Sub

    ''' <summary>Stops the plug-in and deletes its file (and its saved description).</summary>
    Public Sub UninstallPlugin(ByVal pi As clsPlugInfo)
        If pi Is Nothing Then Exit Sub
        ShutdownPluginAndDisable(pi.PluginName, pi.InstanceName)
        For Each inst As String In pluginSettingInstances.Instances(pi.PluginName)
            ShutdownPluginAndDisable(pi.PluginName, inst)
            pluginSettingInstances.RemovePlugin(pi.PluginName, inst)
        Next
        If pi.FileName <> "" Then
            For Each f As String In New String() {pi.FileName, pi.FileName & ".json"}
                Try
                    Dim full As String = FixPath(gExePath & "\" & f)
                    If File.Exists(full) Then File.Delete(full)
                Catch ex As Exception
                    WriteMon("Error", "Removing " & f & ": " & ex.Message)
                End Try
            Next
        End If
        SyncLock TifList.SyncRoot
            For i As Integer = TifList.Count - 1 To 0 Step -1
                If String.Equals(CType(TifList.GetByIndex(i), clsPlugInfo).PluginName, pi.PluginName, StringComparison.OrdinalIgnoreCase) Then TifList.RemoveAt(i)
            Next
        End SyncLock
        WriteMon("Info", "Plug-in " & pi.PluginName & " removed.")
    End Sub

    ''' <summary>Stops every plug-in (at shutdown).</summary>
    Public Sub ShutdownIO()
        StopCheckTimer()
        For Each h As AbstractPluginHolder In Holders()
            If h Is Nothing OrElse h Is gHSTouchPlug Then Continue For
            ShutdownPlugin(h.PluginName, h.InstanceName)
        Next
        Dim left As List(Of String)
        SyncLock mProcesses
            left = New List(Of String)(mProcesses.Keys)
        End SyncLock
        For Each k As String In left
            Dim i As Integer = k.IndexOf(":"c)
            ShutdownPlugin(k.Substring(0, i), k.Substring(i + 1))
        Next
    End Sub

    ''' <summary>Starts the minute check of the plug-ins.</summary>
    Public Sub StartCheckTimer()
        StopCheckTimer()
        mCheckTimer = New Threading.Timer(AddressOf CheckPlugins, Nothing, 60000, 60000)
    End Sub

    Public Sub StopCheckTimer()
        Try
            If mCheckTimer IsNot Nothing Then mCheckTimer.Dispose()
        Catch ex As Exception
        End Try
        mCheckTimer = Nothing
    End Sub

    Private mChecking As Integer
    ''' <summary>
    ''' Every minute: a plug-in process that ended is noted and started again while it is enabled
    ''' (not in plug-in debug mode); a started process that never connected within five minutes
    ''' is reported.
    ''' </summary>
    Private Sub CheckPlugins(ByVal state As Object)
        If Threading.Interlocked.Exchange(mChecking, 1) = 1 Then Exit Sub
        Try
            If gStartShutdown OrElse InitializingPlugins Then Exit Sub
            Dim ended As New List(Of String)
            SyncLock mProcesses
                For Each kv As KeyValuePair(Of String, Process) In mProcesses
                    Try
                        If kv.Value.HasExited Then ended.Add(kv.Key)
                    Catch ex As Exception
                    End Try
                Next
                For Each k As String In ended
                    mProcesses.Remove(k)
                Next
            End SyncLock
            For Each k As String In ended
                Dim i As Integer = k.IndexOf(":"c)
                Dim name As String = k.Substring(0, i), inst As String = k.Substring(i + 1)
                SyncLock mPending
                    mPending.Remove(k)
                End SyncLock
                Dim h As AbstractPluginHolder = FindHolder(name, inst)
                If h IsNot Nothing AndAlso h.IsShuttingDown Then Continue For
                WriteMon("Warning", "Plug-in " & name & " has ended.")
                If h IsNot Nothing Then
                    SyncLock IOobjs
                        For j As Integer = IOobjs.Count - 1 To 0 Step -1
                            If IOobjs.Values(j) Is h Then IOobjs.RemoveAt(j)
                        Next
                    End SyncLock
                End If
                If pluginSetting.PluginSetToLoad(name, inst) AndAlso Not PluginDebug Then
                    Dim pi As clsPlugInfo = CType(TifList(k), clsPlugInfo)
                    If pi IsNot Nothing Then StartPlugin(pi)
                End If
            Next
        Catch ex As Exception
        Finally
            Threading.Interlocked.Exchange(mChecking, 0)
        End Try
    End Sub

#End Region

#Region "Calls into plug-ins"

    Private Function HolderOfDevice(ByVal dv As DeviceClass) As AbstractPluginHolder
        If dv Is Nothing Then Return Nothing
        Dim iface As String = "", inst As String = ""
        Try
            iface = dv.Interface(Nothing)
            inst = dv.InterfaceInstance(Nothing)
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(iface) Then Return Nothing
        Dim h As AbstractPluginHolder = GetPluginHolderByID(iface)
        If h Is Nothing Then h = FindHolder(iface, If(inst, ""))
        Return h
    End Function

    ''' <summary>Controls a device of a plug-in; brightness may be changed by the plug-in.</summary>
    Public Sub SetIO(ByVal dv As DeviceClass, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, ByRef brightness As Integer, ByVal data1 As Integer, ByVal data2 As Integer, Optional ByVal voice_command As String = "", Optional ByVal host As String = "")
        Dim h As AbstractPluginHolder = HolderOfDevice(dv)
        If h Is Nothing Then
            WriteMon("Warning", "No plug-in for device " & housecode & devicecode)
            Exit Sub
        End If
        Try
            Dim ph As PluginHolder = TryCast(h, PluginHolder)
            If ph IsNot Nothing AndAlso ph.IsOldStyle Then
                CallOld(ph, "SetIOEx", dv, housecode, devicecode, command, brightness, data1, data2, voice_command, host)
            Else
                Dim c As New CAPI.CAPIControl
                c.Ref = dv.Ref(Nothing)
                c.mvarControlValue = brightness
                c.ControlString = If(voice_command, "")
                h.SetIOMulti(New List(Of CAPI.CAPIControl) From {c})
            End If
        Catch ex As Exception
            WriteMon("Error", "Plug-in " & h.PluginName & " SetIO: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Sends an X10 command through the chosen X10 interface plug-in.</summary>
    Public Sub ExecX10(ByVal dv As DeviceClass, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, ByVal brightness As Integer, ByVal data1 As Integer, ByVal data2 As Integer)
        Dim ph As PluginHolder = TryCast(FindHolder(If(gSelectedX10Interface, "").Trim, ""), PluginHolder)
        If ph Is Nothing Then Exit Sub
        Try
            If ph.HasMember("ExecX10") Then
                CallOld(ph, "ExecX10", housecode & devicecode, command, brightness, data1, data2)
            Else
                CallOld(ph, "SetIOEx", dv, housecode, devicecode, command, brightness, data1, data2, "", "")
            End If
        Catch ex As Exception
            WriteMon("Error", "X10 interface: " & ex.Message)
        End Try
    End Sub

    Public Sub ExecX10Wait(ByVal dv As DeviceClass, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, ByVal brightness As Integer, ByVal data1 As Integer, ByVal data2 As Integer)
        ExecX10(dv, housecode, devicecode, command, brightness, data1, data2)
    End Sub

    ''' <summary>Asks the device's plug-in for its state now; the answer as text.</summary>
    Public Function PollPluginDevice(ByVal dv As DeviceClass) As String
        Dim h As AbstractPluginHolder = HolderOfDevice(dv)
        If h Is Nothing Then Return "No plug-in"
        Try
            Dim r As IPlugInAPI.PollResultInfo = h.PollDevice(dv.Ref(Nothing))
            Return r.Result.ToString
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>The configuration page of the device from its plug-in ("" when it has none).</summary>
    Public Function GetPlugConfigDevice(ByVal name As String, ByVal instance As String, ByVal dv As DeviceClass, ByVal user As String, ByVal rights As Integer, ByVal newDevice As Boolean) As String
        Dim h As AbstractPluginHolder = FindHolder(name, instance)
        If h Is Nothing OrElse dv Is Nothing Then Return ""
        Try
            If Not (h.SupportsConfigDeviceAll OrElse (h.SupportsConfigDevice AndAlso HolderOfDevice(dv) Is h)) Then Return ""
            Return If(h.ConfigDevice(dv.Ref(Nothing), user, rights, newDevice), "")
        Catch ex As Exception
            WriteMon("Error", "Plug-in " & name & " ConfigDevice: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>The configuration page of the device from the plug-in that owns it.</summary>
    Public Function GetPlugConfigDevice(ByVal dv As DeviceClass) As String
        Dim h As AbstractPluginHolder = HolderOfDevice(dv)
        If h Is Nothing Then Return ""
        Return GetPlugConfigDevice(h.PluginName, h.InstanceName, dv, "", -1, False)
    End Function

    ''' <summary>
    ''' Hands the posted fields of a device page to the device's plug-in (name=value&amp;…, the command
    ''' first); True when the plug-in changed the device.
    ''' </summary>
    Public Function PutPlugConfigDevice(ByVal pairs() As clsPair, ByVal command As String, ByVal dv As DeviceClass) As Boolean
        Dim h As AbstractPluginHolder = HolderOfDevice(dv)
        If h Is Nothing Then Return False
        Dim data As New Text.StringBuilder("command=" & Uri.EscapeDataString(If(command, "")))
        If pairs IsNot Nothing Then
            For Each p As clsPair In pairs
                If p Is Nothing OrElse String.IsNullOrEmpty(p.Name) Then Continue For
                data.Append("&").Append(Uri.EscapeDataString(p.Name)).Append("=").Append(Uri.EscapeDataString(If(p.Value, "")))
            Next
        End If
        Try
            Return h.ConfigDevicePost(dv.Ref(Nothing), data.ToString, "", -1) = Enums.ConfigDevicePostReturn.DoneAndSave
        Catch ex As Exception
            WriteMon("Error", "Plug-in " & h.PluginName & " ConfigDevicePost: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function PluginConfigDevicePost(ByVal name As String, ByVal instance As String, ByVal dv As DeviceClass, ByVal user As String, ByVal rights As Integer, ByVal data As String) As Enums.ConfigDevicePostReturn
        Dim h As AbstractPluginHolder = FindHolder(name, instance)
        If h Is Nothing OrElse dv Is Nothing Then Return Enums.ConfigDevicePostReturn.DoneAndCancel
        Return h.ConfigDevicePost(dv.Ref(Nothing), data, user, rights)
    End Function

    ''' <summary>
    ''' The page of a plug-in process of the legacy kind: asked over its connection through a
    ''' proxyPage (one per plug-in, made when first needed).
    ''' </summary>
    Private ReadOnly mProxyPages As New Dictionary(Of String, proxyPage)(StringComparer.OrdinalIgnoreCase)

    Private Function ProxyPageOf(ByVal ph As PluginHolder) As proxyPage
        Dim api As IPlugInAPI = TryCast(ph.obj_ref, IPlugInAPI)
        If api Is Nothing OrElse Not ph.IsRemotePlugin Then Return Nothing
        Dim k As String = MakeKey(ph.PluginName, ph.InstanceName)
        SyncLock mProxyPages
            Dim pp As proxyPage = Nothing
            If Not mProxyPages.TryGetValue(k, pp) OrElse pp.RemAppObj IsNot api Then
                pp = New proxyPage(ph.PluginName)
                pp.RemAppObj = api
                mProxyPages(k) = pp
            End If
            Return pp
        End SyncLock
    End Function

    ''' <summary>
    ''' The loaded plug-in's holder, or, where another object of the plug-in registered the link
    ''' (not its WebPageDesc), a holder of that object; Nothing when the plug-in is not loaded.
    ''' </summary>
    Private Function PageHolder(ByVal name As String, ByVal page As Object) As PluginHolder
        Dim ph As PluginHolder = TryCast(FindHolder(name, ""), PluginHolder)
        If ph Is Nothing OrElse ph.obj_ref Is Nothing Then Return Nothing
        If page IsNot Nothing AndAlso Not TypeOf page Is WebPageDesc Then Return New PluginHolder With {.obj_ref = page}
        Return ph
    End Function

    ''' <summary>A page of a plug-in (its GenPage, or that of the object that registered the link).</summary>
    Public Function GenPage(ByVal name As String, ByVal lnk As String, Optional ByVal page As Object = Nothing) As String
        Dim ph As PluginHolder = PageHolder(name, page)
        If ph Is Nothing Then Return ""
        Dim pp As proxyPage = ProxyPageOf(ph)
        If pp IsNot Nothing Then
            Dim st As New StateObject
            st.Link = If(lnk, "")
            If Not st.Link.StartsWith("/") Then st.Link = "/" & st.Link
            Dim q As String = ""
            If st.Link.Contains("?") Then q = st.Link.Substring(st.Link.IndexOf("?"c) + 1)
            Return pp.GetPage(st, q)
        End If
        If TypeOf ph.obj_ref Is IPlugInAPI Then Return CType(ph.obj_ref, IPlugInAPI).GenPage(lnk)
        Return Str(CallOld(ph, "GenPage", If(lnk, "")))
    End Function

    ''' <summary>Hands posted page data to a plug-in (its PagePut, or that of the object that registered the link).</summary>
    Public Function PagePut(ByVal name As String, ByVal data As String, Optional ByVal page As Object = Nothing) As String
        Dim ph As PluginHolder = PageHolder(name, page)
        If ph Is Nothing Then Return ""
        Dim pp As proxyPage = ProxyPageOf(ph)
        If pp IsNot Nothing Then Return pp.postBackProc(New StateObject, If(data, ""))
        If TypeOf ph.obj_ref Is IPlugInAPI Then Return CType(ph.obj_ref, IPlugInAPI).PagePut(data)
        Return Str(CallOld(ph, "PagePut", If(data, "")))
    End Function

    ''' <summary>
    ''' A page of a newer plug-in: the page file of its link in the html folder, with the
    ''' template tags of the program filled in.
    ''' </summary>
    Public Function GenJUIPage(ByVal wpd As WebPageDesc, ByVal state As StateObject, ByVal lnk As String) As String
        If wpd Is Nothing Then Return ""
        Dim rel As String = If(wpd.link, "").Replace("/", "\").TrimStart("\"c)
        If rel.Contains("?") Then rel = rel.Substring(0, rel.IndexOf("?"c))
        Dim f As String = FixPath(gExePath & "\html\" & rel)
        If Not File.Exists(f) AndAlso Not f.EndsWith(".html", StringComparison.OrdinalIgnoreCase) Then f &= ".html"
        If Not File.Exists(f) Then
            Return "<html><body><p>The page " & Web.HttpUtility.HtmlEncode(wpd.linktext) & " of plug-in " & Web.HttpUtility.HtmlEncode(wpd.plugInName) & " was not found.</p></body></html>"
        End If
        Return File.ReadAllText(f)
    End Function

    ''' <summary>Passes an event to the plug-in that registered for it.</summary>
    Public Sub HSEvent(ByVal name As String, ByVal instance As String, ByVal id As String, ByVal eventType As Integer, ByVal parms() As Object)
        Dim h As AbstractPluginHolder = Nothing
        If Not String.IsNullOrEmpty(id) Then h = GetPluginHolderByID(id)
        If h Is Nothing Then h = FindHolder(name, If(instance, ""))
        If h Is Nothing OrElse h.HasNoInterface Then Throw New NullReferenceException("Plug-in " & name & " is not running")
        h.HSEvent(CType(eventType, Enums.HSEvent), parms)
    End Sub

    ''' <summary>A plug-in (by id) asks for the events of these types.</summary>
    Public Sub RegisterEventCBByID(ByVal evType As Integer, ByVal pluginId As String)
        Dim h As AbstractPluginHolder = GetPluginHolderByID(pluginId)
        Dim name As String = If(h Is Nothing, pluginId, h.PluginName)
        Dim cb As New objcb
        cb.PIName = name.Replace(":", "")
        cb.PIInstance = ""
        cb.ID = pluginId
        cb.evtype = evType
        cb.Script = ""
        cb.LocalFunction = ""
        SyncLock CBObjList.SyncRoot
            Dim key As String = "K" & cb.PIName & ":" & pluginId & "-" & evType.ToString
            If CBObjList.ContainsKey(key) Then CBObjList.Remove(key)
            CBObjList.Add(key, cb)
        End SyncLock
    End Sub

#End Region

#Region "IAppCallbackAPI (legacy plug-ins)"

    Private Shared Function NameOnly(ByVal piname As String) As String
        If piname Is Nothing Then Return ""
        Dim i As Integer = piname.IndexOf(":"c)
        If i >= 0 Then Return piname.Substring(0, i).Trim
        Return piname.Trim
    End Function

    Private Shared Function PluginEvents() As List(Of EventClass)
        Try
            Return EventManager.GetEvents("All Groups", "All Types")
        Catch ex As Exception
            Return New List(Of EventClass)
        End Try
    End Function

    ''' <summary>The plug-in's actions in all events.</summary>
    Public Function GetActions(ByVal PIName As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetActions
        Dim n As String = NameOnly(PIName)
        Dim l As New List(Of IPlugInAPI.strTrigActInfo)
        For Each ev As EventClass In PluginEvents()
            If ev Is Nothing Then Continue For
            For Each a As EvAct_BASE In ev.GetAllEventActionsForSearch
                Dim pa As EvACT_PLUGIN = TryCast(a, EvACT_PLUGIN)
                If pa IsNot Nothing AndAlso String.Equals(pa.pi_Name, n, StringComparison.OrdinalIgnoreCase) Then l.Add(pa.mvarAI)
            Next
        Next
        Return l.ToArray
    End Function

    ''' <summary>The plug-in's triggers in all events.</summary>
    Public Function GetTriggers(ByVal PIName As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetTriggers
        Dim n As String = NameOnly(PIName)
        Dim l As New List(Of IPlugInAPI.strTrigActInfo)
        For Each ev As EventClass In PluginEvents()
            If ev Is Nothing Then Continue For
            For Each t As EvTrig_BASE In ev.Triggers.GetAll
                Dim pt As EvTrig_PLUGIN = TryCast(t, EvTrig_PLUGIN)
                If pt IsNot Nothing AndAlso String.Equals(pt.pi_Name, n, StringComparison.OrdinalIgnoreCase) Then l.Add(pt.mvarTI)
            Next
        Next
        Return l.ToArray
    End Function

    ''' <summary>The plug-in's triggers of this trigger number (and sub-trigger number; -1 any).</summary>
    Public Function TriggerMatches(ByVal PIName As String, ByVal TrigID As Integer, ByVal SubTrigID As Integer) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.TriggerMatches
        Dim l As New List(Of IPlugInAPI.strTrigActInfo)
        For Each ti As IPlugInAPI.strTrigActInfo In GetTriggers(PIName)
            If ti.TANumber <> TrigID Then Continue For
            If SubTrigID <> -1 AndAlso ti.SubTANumber <> SubTrigID Then Continue For
            l.Add(ti)
        Next
        Return l.ToArray
    End Function

    ''' <summary>The plug-in says its trigger happened: its event is checked and run.</summary>
    Public Sub TriggerFire(ByVal PIName As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) Implements IAppCallbackAPI.TriggerFire
        Dim e As New clsEventTriggerEval_PLUGIN
        e.TimeVal = Now
        e.PlugName = NameOnly(PIName)
        e.PlugTrigger = TrigInfo
        TriggerEvalEnqueue(e)
    End Sub

    ''' <summary>Stores new settings (DataIn) of the plug-in's action in event evRef; "" when done, else why not.</summary>
    Public Function UpdatePlugAction(ByVal PIName As String, ByVal evRef As Integer, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IAppCallbackAPI.UpdatePlugAction
        Dim ev As EventClass = EventManager.GetEvent(evRef)
        If ev Is Nothing Then Return "Event " & evRef.ToString & " not found"
        Dim n As String = NameOnly(PIName)
        For Each a As EvAct_BASE In ev.GetAllEventActionsForSearch
            Dim pa As EvACT_PLUGIN = TryCast(a, EvACT_PLUGIN)
            If pa Is Nothing OrElse Not String.Equals(pa.pi_Name, n, StringComparison.OrdinalIgnoreCase) Then Continue For
            If pa.mvarAI.UID <> ActInfo.UID Then Continue For
            pa.mvarAI.DataIn = ActInfo.DataIn
            pa.mvarAI.TANumber = ActInfo.TANumber
            pa.mvarAI.SubTANumber = ActInfo.SubTANumber
            gSaveConfigPending = True
            Return ""
        Next
        Return "Action " & ActInfo.UID.ToString & " of plug-in " & n & " not found in event " & evRef.ToString
    End Function

    ''' <summary>Stores new settings (DataIn) of the plug-in's trigger in event evRef; "" when done, else why not.</summary>
    Public Function UpdatePlugTrigger(ByVal PIName As String, ByVal evRef As Integer, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IAppCallbackAPI.UpdatePlugTrigger
        Dim ev As EventClass = EventManager.GetEvent(evRef)
        If ev Is Nothing Then Return "Event " & evRef.ToString & " not found"
        Dim n As String = NameOnly(PIName)
        For Each t As EvTrig_BASE In ev.Triggers.GetAll
            Dim pt As EvTrig_PLUGIN = TryCast(t, EvTrig_PLUGIN)
            If pt Is Nothing OrElse Not String.Equals(pt.pi_Name, n, StringComparison.OrdinalIgnoreCase) Then Continue For
            If pt.mvarTI.UID <> TrigInfo.UID Then Continue For
            pt.mvarTI.DataIn = TrigInfo.DataIn
            pt.mvarTI.TANumber = TrigInfo.TANumber
            pt.mvarTI.SubTANumber = TrigInfo.SubTANumber
            gSaveConfigPending = True
            Return ""
        Next
        Return "Trigger " & TrigInfo.UID.ToString & " of plug-in " & n & " not found in event " & evRef.ToString
    End Function

    Public Sub RegisterGenericEventCB(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RegisterGenericEventCB
        RegisterGenericEventCB_Real(GenericType, PIName, If(PIInstance, ""))
    End Sub

    Public Sub UnRegisterGenericEventCB(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.UnRegisterGenericEventCB
        UnRegisterGenericEventCB_Real(GenericType, PIName, If(PIInstance, ""))
    End Sub

    Public Sub RaiseGenericEventCB(ByVal GenericType As String, ByVal Parms() As Object, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RaiseGenericEventCB
        RaiseGenericEventCB_Real(GenericType, Parms, PIName)
    End Sub

    ''' <summary>
    ''' The plug-in speaks for the program: while any plug-in is registered, what is spoken goes to
    ''' the registered plug-ins (their SpeakIn) instead (gSpeakProxyCol, keyed "name:instance").
    ''' </summary>
    Public Sub RegisterProxySpeakPlug(ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RegisterProxySpeakPlug
        Dim h As AbstractPluginHolder = FindHolder(PIName, If(PIInstance, ""))
        If h Is Nothing Then h = GetPluginHolderByID(PIName)
        If h Is Nothing Then
            WriteMon("Warning", "Plug-in " & PIName & " asked to speak for the program but is not running.")
            Exit Sub
        End If
        SyncLock gSpeakProxyCol.SyncRoot
            gSpeakProxyCol(MakeKey(PIName, PIInstance)) = h
            gSpeakProxy = gSpeakProxyCol.Count > 0
        End SyncLock
    End Sub

    Public Sub UnRegisterProxySpeakPlug(ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.UnRegisterProxySpeakPlug
        SyncLock gSpeakProxyCol.SyncRoot
            Dim k As String = MakeKey(PIName, PIInstance)
            For i As Integer = gSpeakProxyCol.Count - 1 To 0 Step -1
                If String.Equals(CStr(gSpeakProxyCol.GetKey(i)), k, StringComparison.OrdinalIgnoreCase) Then gSpeakProxyCol.RemoveAt(i)
            Next
            gSpeakProxy = gSpeakProxyCol.Count > 0
        End SyncLock
    End Sub

#End Region

End Class
