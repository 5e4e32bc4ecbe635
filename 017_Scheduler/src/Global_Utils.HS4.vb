' Renders Scriban templates against the shared `functions` type and builds the device tree used by
' device pages. ParseHTMLTags and GetDefautlTemplate both initialize `functions` when needed,
' import it into a fresh global script object, and copy the request state and User-Agent header
' into its shared fields before rendering, so templates see the values from the latest call.
' BuildDeviceList walks the device enumeration from DV_Request, turns roots, standalones and
' orphaned features into top-level `device` entries, attaches a `child` entry for each feature of
' a root, and orders the children by display index. FilterMatch and CheckDeviceInSelectedCategory
' set the filter_match flags from the location, category and key=value selections held on
' `functions`.
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports Microsoft.VisualBasic.CompilerServices
Imports Scheduler.Classes

Partial Module Global_UtilsHS4
    ''' <summary>
    ''' Parses and renders one template string in a single call and returns the HTML. Any exception
    ''' is written to the console and yields Nothing, so callers must handle a Nothing result.
    ''' </summary>
    Public Function ParseHTMLTags(ByRef state As StateObject, ByVal strFileContents As String) As String
        Try
            ' `functions` keeps its state in shared members, so Init runs only until Initialized
            ' is set, and every later render reuses that setup.
            If Not functions.Initialized Then
                functions.Init()
            End If
            Dim scriptObject = New Scriban.Runtime.ScriptObject()
            Dim context = New Scriban.TemplateContext()
            ' Caps loop iterations during rendering. A template that loops more than 10000 times
            ' fails, and the catch below turns that failure into a Nothing result.
            context.LoopLimit = 10000
            scriptObject.Import(GetType(functions))
            context.PushGlobal(scriptObject)
            ' State and user_agent are shared fields rather than per-context values, so they must
            ' be set before Render. Overlapping renders all read whichever request set them last.
            functions.state = state
            If Not state Is Nothing AndAlso Not state.hdrs Is Nothing Then
                For Each k As String In state.hdrs
                    ' Headers arrive as raw "Name: value" lines. The match ignores case and
                    ' surrounding spaces, and the value is the text after the first colon. For
                    ' example, " User-Agent: Mozilla/5.0" gives "Mozilla/5.0". When several lines
                    ' match, the last one wins.
                    If k.ToLower.Trim.StartsWith("user-agent") Then
                        functions.user_agent = k.Substring(k.IndexOf(":") + 1).Trim
                    End If
                Next
            End If
            Dim t = Scriban.Template.Parse(strFileContents)
            ' Only the first parse message is logged. Rendering still goes ahead with the template
            ' that contains errors.
            If t.HasErrors() Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Template parse error: " & t.Messages(0).Message)
            End If
            Dim html_output = t.Render(context)
            ' The context is single-use, so its global, cached templates and imported members are
            ' released right after rendering.
            t = Nothing
            context.PopGlobal()
            context.CachedTemplates.Clear()
            scriptObject.Clear()
            context = Nothing
            scriptObject = Nothing
            Return html_output
        Catch ex As Exception
            Console.WriteLine("Error creating template context: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the same setup as ParseHTMLTags but returns the context without rendering anything.
    ''' Unlike ParseHTMLTags it sets no LoopLimit, so Scriban's default limit applies. The caller
    ''' owns the returned context and is responsible for popping and clearing it.
    ''' </summary>
    Public Function GetDefautlTemplate(ByRef state As StateObject) As Scriban.TemplateContext
        Try
            If Not functions.Initialized Then
                functions.Init()
            End If
            Dim scriptObject = New Scriban.Runtime.ScriptObject()
            Dim context = New Scriban.TemplateContext()
            scriptObject.Import(GetType(functions))
            context.PushGlobal(scriptObject)
            functions.state = state
            If Not state Is Nothing AndAlso Not state.hdrs Is Nothing Then
                For Each k As String In state.hdrs
                    If k.ToLower.Trim.StartsWith("user-agent") Then
                        functions.user_agent = k.Substring(k.IndexOf(":") + 1).Trim
                    End If
                Next
            End If
            Return context
        Catch ex As Exception
            Console.WriteLine("Error creating template context: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dispatches a call by name. Method calls use reflection, and property set and get use the VB
    ''' late binder. Only the Method, Set and Get call types do anything; any other CallType returns
    ''' Nothing.
    ''' </summary>
    Public Function CallByNameLocal(ByVal ObjectRef As Object, ByVal ObjType As Type, ByVal ProcName As String, ByVal UseCallType As CallType, ByVal arg() As Object) As Object
        Select Case UseCallType
            Case CallType.Method
                Dim use_type As Type
                ' A Nothing ObjectRef means a shared member, so its method is looked up on
                ' ObjType. Otherwise the runtime type of the instance is used, which can be a
                ' subclass of ObjType.
                If ObjectRef Is Nothing Then
                    use_type = ObjType
                Else
                    use_type = ObjectRef.GetType()
                End If
                ' Type.GetMethod(name) finds public methods only. It throws
                ' AmbiguousMatchException when the name is overloaded. When no method matches, mi
                ' is Nothing and the Invoke call throws back to the caller.
                Dim mi As Reflection.MethodInfo = use_type.GetMethod(ProcName)
                Return mi.Invoke(ObjectRef, arg)
            Case CallType.Set
                LateBinding.LateSet(ObjectRef, ObjType, ProcName, arg, Nothing)
                Return Nothing
            Case CallType.Get
                Return LateBinding.LateGet(ObjectRef, ObjType, ProcName, arg, Nothing, Nothing)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Returns True when the device's categories include any globally selected category, or, if
    ''' filter_list has entries, any filter value. Exceptions fall through to False.
    ''' </summary>
    Private Function CheckDeviceInSelectedCategory(ByVal dv As DeviceClass, ByVal filter_list As List(Of String)) As Boolean
        Try
            Dim ref As Integer = dv.HSRef
            Dim dv_categories() As String = gCategories.GetCategoriesForDevice(dv.HSRef)
            ' A device with no category data never matches, however the categories and filters are
            ' set.
            If dv_categories Is Nothing Then
                Return False
            End If
            For Each s As String In functions.selected_category
                ' This first check runs on the raw array, so it is exact and case-sensitive. The
                ' filter_list check below ignores case.
                If dv_categories.Contains(s) Then 'found one, that's all we need
                    Return True
                End If
            Next
            If Not filter_list Is Nothing AndAlso filter_list.Count > 0 Then
                For Each s As String In dv_categories
                    For Each f As String In filter_list
                        ' Filters may be "key=value" pairs, so only the text after the first "="
                        ' is compared. For example, "category=Lights" becomes "Lights" and matches
                        ' a category named "lights". Entries without "=" are compared whole.
                        If f.Contains("=") Then
                            f = f.Substring(f.IndexOf("=") + 1)
                        End If
                        If s.ToLower = f.ToLower Then
                            Return True
                        End If
                    Next
                Next
            End If
        Catch ex As Exception

        End Try
        Return False 'not found, must be false
    End Function

    ''' <summary>
    ''' Case-insensitive membership test. If an exception is thrown (for example, a Nothing list),
    ''' the catch falls out of the function, and VB returns the Boolean default, False.
    ''' </summary>
    Private Function CheckStringListContains(ByVal source_list As List(Of String), ByVal check_string As String) As Boolean
        Try
            For Each s As String In source_list
                If s.ToLower = check_string.ToLower Then
                    Return True 'found one
                End If
            Next
            Return False 'not found, must be false
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Decides whether one device passes the current selection. First, location, location2 and
    ''' category must each be unselected or matched. Then, if no key=value filters exist, the device
    ''' passes. Otherwise any single matching filter is enough.
    ''' </summary>
    Private Function FilterMatch(ByRef dv As DeviceClass, ByVal session As Integer) As Boolean
        Try
            ' Or and And here do not short-circuit, so every lookup runs even after the outcome is
            ' already known. An empty selection list counts as a pass for that dimension.
            If (functions.selected_location.Count = 0 Or CheckStringListContains(functions.selected_location, dv.HSLocation)) And (functions.selected_location2.Count = 0 Or CheckStringListContains(functions.selected_location2, dv.HSLocation2)) And (functions.selected_category.Count = 0 Or ((functions.selected_category.Count > 0) And (CheckDeviceInSelectedCategory(dv, Nothing)))) Then
                If functions.selected_filter.Count > 0 Then
                    For Each Value As String In functions.selected_filter
                        ' Each filter must contain "=". Without it, IndexOf returns -1,
                        ' Substring(0, -1) throws, and the catch makes the whole match False. For
                        ' example, "name=lamp" gives filter_by "name" and filter_on "lamp", which
                        ' matches "Desk Lamp".
                        Dim filter_by As String = Value.Substring(0, Value.IndexOf("=")).ToLower
                        Dim filter_on As String = Value.Substring(Value.IndexOf("=") + 1).ToLower
                        Select Case filter_by
                            Case "name"
                                If dv.HSName.ToLower.Contains(filter_on) Then Return True
                            ' The case labels are the configurable location labels, compared at
                            ' run time. If a label lowercases to "name", the "name" case above is
                            ' taken first.
                            Case gLocLabel.ToLower
                                If dv.HSLocation.ToLower.Contains(filter_on) Then Return True
                            Case gLocLabel2.ToLower
                                If dv.HSLocation2.ToLower.Contains(filter_on) Then Return True
                            Case "refnum"
                                If dv.HSRef.ToString = filter_on Then Return True
                            Case "category"
                                Dim fl As New List(Of String)
                                fl.Add(filter_on)
                                If CheckDeviceInSelectedCategory(dv, fl) Then Return True
                            Case "any"
                                If dv.HSName.ToLower.Contains(filter_on) Or dv.HSLocation2.ToLower.Contains(filter_on) Or dv.HSLocation.ToLower.Contains(filter_on) Or dv.HSRef.ToString = filter_on Then Return True
                        End Select
                    Next
                    ' After no keyed filter matched, every filter value (the text after "=") is
                    ' also tried as a category name. This lets a filter such as "any=lights" match
                    ' a device in a "Lights" category.
                    If CheckDeviceInSelectedCategory(dv, functions.selected_filter) Then Return True
                Else
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds the top-level device list, with each root's features nested as children.
    ''' total_devices_features is incremented by one for every device and resolved feature added. An
    ''' exception ends the walk and returns the devices collected so far.
    ''' </summary>
    Private Function BuildDeviceList(ByRef state As StateObject, ByVal filter As Boolean, ByVal session As Integer, ByVal do_primary As Boolean, ByRef total_devices_features As Integer) As List(Of device)
        Dim device_collection As New List(Of device)
        Try
            Dim dt As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
            ' Without a local copy of the enumeration there is nothing to walk, so an empty list
            ' is returned.
            If dt.LocalCopy Is Nothing Then
                Return device_collection
            End If
            For Each dv As DeviceClass In dt.LocalCopy
                Dim shown As Boolean = False
                'first check to see if any device with a relationship of 4 is actually still a child and has an association to a root device
                'if not then we need to show it as top level
                If dv.HSRelationship = Enums.eRelationship.Child Then
                    If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                        Dim root_dv As DeviceClass = Global_Utils.GetDeviceByRef(dv.HSAssociatedDevices(0))
                        If Not root_dv Is Nothing Then
                            Dim found_root As Boolean = False
                            For Each root_ref As Integer In root_dv.HSAssociatedDevices
                                If root_ref = dv.HSRef Then found_root = True
                            Next
                            If Not found_root Then
                                shown = True
                                Global_Utils.WriteMon("Warning", "Device " & Global_Utils.DeviceName(dv.HSAssociatedDevices(0)) & " is set a feature but points to a non existent device, try the repair option in setup", "", 0, "HomeSeer", 0, True)
                            End If
                        End If
                    Else
                        shown = True
                        System.Console.WriteLine("Device " & dv.HSRef.ToString & " device is a child but does not have a root")
                    End If
                End If
                ' Only these relationships, plus promoted children, become list entries. Linked
                ' features appear only inside their root's children.
                If (dv.HSRelationship = Enums.eRelationship.Parent_Root) Or (dv.HSRelationship = Enums.eRelationship.Standalone) Or (dv.HSRelationship = Enums.eRelationship.Not_Set) Or shown Then
                    total_devices_features += 1
                    Dim new_device As New device
                    If filter AndAlso FilterMatch(dv, session) Then
                        new_device.filter_match_root = True
                    End If
                    If dv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Then
                        new_device.marked_hidden = True
                    End If
                    new_device.ref = dv.HSRef
                    new_device.version = dv.Version
                    new_device.last_change = dv.HSLast_Change
                    new_device.primary_ref = dv.HSRef
                    new_device.full_name = dv.HSName
                    new_device.name = dv.HSName
                    ' Names longer than 32 characters are cut to 32 plus "...". For example, a
                    ' 40-character name becomes 35 characters. The empty check comes after the
                    ' cut, so only a truly empty name becomes "Not Set".
                    If new_device.name.Length > 32 Then
                        new_device.name = new_device.name.Substring(0, 32) & "..."
                    End If
                    If new_device.name = "" Then
                        new_device.name = "Not Set"
                    End If
                    new_device.location = dv.HSLocation
                    new_device.location2 = dv.HSLocation2
                    Dim tinfo As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
                    new_device.device_api = tinfo.ApiType
                    ' An ApiType of 0 from the type conversion is treated as a plain device.
                    If new_device.device_api = 0 Then
                        new_device.device_api = HomeSeer.PluginSdk.Devices.Identification.EApiType.Device
                    End If
                    new_device.edevice_type = tinfo.Type
                    new_device.device_sub_type = tinfo.SubType
                    Dim cs As CAPI.CAPIStatus = CAPICode.CAPIGetStatus(dv.HSRef)
                    ' Status text always comes from CAPI. The pairs only supply the suffix, taken
                    ' from the first Range pair, for example a unit shown after a numeric value.
                    Dim vsp As VSVGPairs.VSPair() = dv.VSPairs.GetStatusPairs
                    If vsp Is Nothing OrElse vsp.Count = 0 Then
                        new_device.status = cs.Status
                        new_device.status_short = cs.Status
                    Else
                        new_device.status = cs.Status
                        new_device.status_short = cs.Status
                        For Each v As VSVGPairs.VSPair In vsp
                            If v.PairType = VSVGPairs.VSVGPairType.Range Then
                                new_device.status_suffix = v.RangeStatusSuffix.Trim
                                Exit For
                            End If
                        Next
                    End If
                    ' The short status keeps 15 characters plus "...", so a 20-character status
                    ' becomes 18 characters.
                    If new_device.status_short.Length > 15 Then
                        new_device.status_short = new_device.status_short.Substring(0, 15) & "..."
                    End If
                    new_device.status_image = GetStatusImage(cs)
                    ' Only a Parent_Root with associated refs gets children. Refs that no longer
                    ' resolve to a device are skipped, so child_count can be lower than the
                    ' association count.
                    If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 And dv.HSRelationship = Enums.eRelationship.Parent_Root Then 'assoc dev is a feature 
                        For Each child_ref As Integer In dv.HSAssociatedDevices
                            Dim cdv As DeviceClass = Global_Utils.GetDeviceByRef(child_ref)
                            If Not cdv Is Nothing Then
                                total_devices_features += 1
                                Dim new_child As New child
                                If filter Then
                                    ' A root and its feature are flagged together: a match on
                                    ' either one marks both the child and the root. A root
                                    ' therefore shows all of its features when the root itself
                                    ' matches.
                                    If FilterMatch(cdv, session) Then
                                        new_child.filter_match_child = True
                                        new_device.filter_match_root = True
                                    ElseIf FilterMatch(dv, session) Then
                                        new_child.filter_match_child = True
                                        new_device.filter_match_root = True
                                    End If
                                End If
                                If cdv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Then
                                    new_child.marked_hidden = True
                                End If
                                Dim tinfoc As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(cdv.HSDeviceType)
                                new_child.device_api = tinfoc.ApiType
                                If new_child.device_api = 0 Then
                                    ' Features whose converted ApiType is 0 default to Feature,
                                    ' which is cast into the legacy enum that this property uses.
                                    new_child.device_api = CType(HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI)
                                End If
                                new_child.edevice_type = tinfoc.Type
                                new_child.device_sub_type = tinfoc.SubType
                                new_child.vspairs = cdv.VSPairs.GetAllPairs
                                new_child.ref = cdv.HSRef
                                new_child.version = cdv.Version
                                new_child.last_change = cdv.HSLast_Change
                                new_child.full_name = cdv.HSName
                                new_child.name = cdv.HSName
                                new_child.location = cdv.HSLocation
                                new_child.location2 = cdv.HSLocation2
                                If new_child.name = "" Then
                                    new_child.name = "Not Set"
                                End If
                                new_child.name_short = cdv.HSName
                                ' Short child names keep 10 characters plus "..."; full names are
                                ' kept in name and full_name.
                                If new_child.name_short.Length > 10 Then
                                    new_child.name_short = new_child.name_short.Substring(0, 10) & "..."
                                End If
                                If new_child.name_short = "" Then
                                    new_child.name_short = "Not Set"
                                End If
                                Dim csc As CAPI.CAPIStatus = CAPICode.CAPIGetStatus(child_ref)
                                Dim vspc As VSVGPairs.VSPair() = cdv.VSPairs.GetStatusPairs
                                If vspc Is Nothing OrElse vspc.Count = 0 Then
                                    new_child.status = csc.Status 'get the device status
                                    new_child.status_short = csc.Status
                                Else
                                    new_child.status = csc.Status
                                    new_child.status_short = csc.Status
                                    For Each v As VSVGPairs.VSPair In vspc
                                        If v.PairType = VSVGPairs.VSVGPairType.Range Then
                                            new_child.status_suffix = v.RangeStatusSuffix.Trim
                                            Exit For
                                        End If
                                    Next
                                End If
                                If new_child.status_short.Length > 15 Then
                                    new_child.status_short = new_child.status_short.Substring(0, 15) & "..."
                                End If
                                new_child.status_image = GetStatusImage(csc)
                                new_child.display_type = cdv.DisplayType
                                new_child.display_index = cdv.DisplayIndex
                                If CAPICode.CAPIGetAllControls(cdv.HSRef, True).Count > 0 Then
                                    new_child.has_controls = True
                                End If
                                new_device.children.Add(new_child)
                            End If
                        Next
                        ' For version 4 devices, or when the root has no change time, last_change
                        ' becomes the latest child change. nvalue starts at Date.MinValue, so a
                        ' root without children keeps MinValue.
                        If new_device.version >= 4.0 Or new_device.last_change = Date.MinValue Then
                            Dim nvalue As Date = Nothing
                            For Each c As child In new_device.children
                                If c.last_change > nvalue Then
                                    nvalue = c.last_change
                                End If
                            Next
                            new_device.last_change = nvalue
                        End If
                        Modules.DeviceExtensions.CheckInitDevicePriority(dv)
                        ' Builds one priority card per display index, from 1 to the child count,
                        ' using the first child that has each index. With indexes 2,1,3 this gives
                        ' three cards in the order 1,2,3. With indexes 1,1,3, index 2 is missing,
                        ' so only two cards are built.
                        For q As Integer = 1 To new_device.children.Count
                            For Each c As child In new_device.children
                                If c.display_index = q Then
                                    Dim fdp As New Classes.Model.Devices.FeatureDisplayPriorityCard
                                    fdp.Ref = c.ref
                                    fdp.DisplayType = c.display_type
                                    fdp.DisplayIndex = c.display_index
                                    new_device.DisplayPriority.Add(fdp)
                                    Exit For
                                End If
                            Next
                        Next
                        new_device.child_count = new_device.children.Count
                    Else
                        ' Devices without features get a single card for themselves, so
                        ' DisplayPriorityCount is 1 while children is empty.
                        Dim fdp As New Classes.Model.Devices.FeatureDisplayPriorityCard
                        fdp.Ref = dv.HSRef
                        new_device.DisplayPriority.Add(fdp)
                    End If
                    new_device.DisplayPriorityCount = new_device.DisplayPriority.Count
                    Try
                        ' Children are reordered only when every child got a card, which means
                        ' each index from 1 to n was found. Otherwise the original association
                        ' order is kept. Since children is replaced only after the loop finishes,
                        ' an exception here also leaves the order unchanged.
                        If new_device.DisplayPriorityCount = new_device.children.Count Then
                            'sort children based on display priority
                            Dim sorted_children As New List(Of child)
                            For Each fdc As Classes.Model.Devices.FeatureDisplayPriorityCard In new_device.DisplayPriority
                                For Each c As child In new_device.children
                                    If c.ref = fdc.Ref Then
                                        sorted_children.Add(c)
                                        Exit For
                                    End If
                                Next
                            Next
                            new_device.children = sorted_children
                        End If
                    Catch
                    End Try
                    device_collection.Add(new_device)
                End If
            Next
        Catch ex As Exception
            Console.WriteLine("Error in BuildDeviceList: " & ex.Message)
        End Try
        Return device_collection
    End Function

    ''' <summary>
    ''' Returns CAPI's image path, or the stock no-status image when the path is empty. VB string
    ''' equality treats Nothing as "", so Nothing also gets the stock image.
    ''' </summary>
    Private Function GetStatusImage(ByRef cs As CAPI.CAPIStatus) As String
        Try
            If cs.ImageFile = "" Then Return "/images/HomeSeer/status/no-status.png"
            Return cs.ImageFile
        Catch
            Return ""
        End Try
    End Function

    Partial Public Class child
        ''' <summary>
        ''' Describes one feature of a root device, as built by BuildDeviceList. The string
        ''' properties start as "", so the Length and comparison calls on them never see Nothing.
        ''' </summary>
        Public Property ref As Integer
        Public Property full_name As String = ""
        Public Property name As String = ""
        Public Property location As String = ""
        Public Property location2 As String = ""
        Public Property name_short As String = ""
        Public Property status As String = ""
        Public Property status_short As String = ""
        Public Property status_image As String = ""
        Public Property status_suffix As String = ""
        Public Property has_controls As Boolean
        ''' <summary>
        ''' Uses the legacy API enum, which is why the SDK Feature value is cast when the converted
        ''' ApiType is 0.
        ''' </summary>
        Public Property device_api As DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI
        Public Property device_type As Integer
        Public Property edevice_type As HomeSeer.PluginSdk.Devices.Identification.EDeviceType
        Public Property device_sub_type As Integer
    End Class
End Module
