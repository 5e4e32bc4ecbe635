Imports HomeSeerAPI
Imports Zensys.ZWave.CommandClasses

Namespace Classes
    ''' <summary>
    ''' The members of a device that the Z-Wave code (clsZwave, ZWave_Devices, ZWave_Utils, the
    ''' thermostat plug-in) and the Z-Wave parts of the web pages use: node id, house/device code,
    ''' command classes, scenes, association groups, wake-up queue and the like.
    ''' The Z-Wave values of a device are kept in one ZWaveDeviceData object that is stored among
    ''' the device's named extra data (HSPlugExtraData, key "ZWave"), so they are saved and loaded
    ''' with the device record. The plain names (Name, Location, hc, dc, values ...) read and write
    ''' the device's own fields.
    ''' </summary>
    Partial Public Class DeviceClass

#Region "Z-Wave Types"
        ''' <summary>
        ''' What a queued wake-up item does when the node next wakes up (clsZwave.WakeUpNotification).
        ''' </summary>
        Public Enum zwave_wakeup_queue_item_types As Integer
            CONFIG_COMMAND = 1
            WAKEUP_INTERVAL = 2
            ASSOCIATION_SET = 3
            ASSOCIATION_SET_BRAVOBEX = 4
            SET_DANFOSS_HORSTMANN_TEMP = 5
            SETBACK_SET = 6
        End Enum

        ''' <summary>
        ''' A command kept for a battery node until it wakes up. Which fields count depends on
        ''' item_type: configuration number/value, wake-up interval (config_value), association
        ''' source/destination/group, thermostat setpoint, setback enable/value.
        ''' </summary>
        <Serializable()>
        Public Class zwave_wakeup_queue_item
            Public item_type As zwave_wakeup_queue_item_types
            Public config_number As Integer
            Public config_value As Integer
            Public assoc_source As Integer
            Public assoc_dest As Integer
            Public assoc_group As Integer
            Public Setpoint_Temp As Double
            Public setback_enable As Integer
            Public setback_value As String = ""
        End Class

        ''' <summary>
        ''' The wake-up intervals a node reports it supports, in seconds.
        ''' </summary>
        <Serializable()>
        Public Class WakeUp_Supported
            Public Minimum_Time As Integer
            Public Maximum_Time As Integer
            Public Default_Time As Integer
            Public Interval_Time As Integer

            ''' <summary>
            ''' True when the report gave a usable range: a maximum above 0 and not below the minimum.
            ''' </summary>
            Public ReadOnly Property ValidData() As Boolean
                Get
                    Return Maximum_Time > 0 AndAlso Minimum_Time >= 0 AndAlso Minimum_Time <= Maximum_Time
                End Get
            End Property
        End Class

        ''' <summary>
        ''' The Z-Wave values of one device. Fields that hold live objects (the meter support object,
        ''' the custom status) are not saved; they are built again from the saved bytes or by the
        ''' node sync.
        ''' </summary>
        <Serializable()>
        Private Class ZWaveDeviceData
            Public nodeid As Short
            Public nodetype As ZW_Constants.ZW_GENERIC_DEVICE_CLASS
            Public remote_id As Integer
            Public MFG_ID As Integer
            Public MFG_Prod_Type As Integer
            Public MFG_Prod_ID As Integer
            Public CommandClass As Types
            Public CommandClass_Instance As Integer
            Public CommandClass_Version As Integer
            Public SensorType As Integer
            Public SensorSubType As Integer
            Public SensorScale As Integer
            Public ClassList As Types()
            Public ClassListSecure As Types()
            Public scene_button As Integer
            Public Scene_Manual As String = ""
            Public Scene_Named As String = ""
            Public Scene_Number As Integer
            Public Scene_Is_Manual As Boolean
            Public max_groups As Integer
            Public AssocGroups As New List(Of Integer)
            Public Got_Assoc_Group_Limits As Boolean
            Public Support_Bytes As Byte()
            Public Support_String As String = ""
            Public GRI_Bytes As Byte()
            Public Node_Version As String = ""
            Public pollrate As Integer
            Public polltimer As Integer
            Public Poll_Failures As Integer
            Public WakeUpSupported As WakeUp_Supported
            Public wakeup_queue As Queue
            Public iomisc As String = ""
            Public Quantity_User_Codes As Integer
            <NonSerialized()> Public MeterSuppObj As ZW_Constants.ZW_CLASS_METER_SUPPORTED
            <NonSerialized()> Public CustomStatus As CustomStatus
        End Class

        Private Const ZWAVE_DATA_KEY As String = "ZWave"

        ''' <summary>
        ''' What a device that never had Z-Wave values reads (all defaults); never written to.
        ''' </summary>
        Private Shared ReadOnly ZWaveDefaults As New ZWaveDeviceData

        ''' <summary>
        ''' The device's Z-Wave values for reading: the stored ones, or the defaults when the device has
        ''' none (so reading does not add Z-Wave values to devices of other interfaces).
        ''' </summary>
        Private Function ZWR() As ZWaveDeviceData
            If mvarPlugExtraData Is Nothing Then Return ZWaveDefaults
            Dim d As ZWaveDeviceData = TryCast(mvarPlugExtraData.GetNamed(ZWAVE_DATA_KEY), ZWaveDeviceData)
            If d Is Nothing Then Return ZWaveDefaults
            Return d
        End Function

        ''' <summary>
        ''' The device's Z-Wave values, created (and added to the extra data) on first use.
        ''' </summary>
        Private Function ZW() As ZWaveDeviceData
            Dim ped As HomeSeerAPI.PlugExtraData.clsPlugExtraData = HSPlugExtraData
            Dim d As ZWaveDeviceData = TryCast(ped.GetNamed(ZWAVE_DATA_KEY), ZWaveDeviceData)
            If d IsNot Nothing Then Return d
            d = New ZWaveDeviceData
            If Not ped.AddNamed(ZWAVE_DATA_KEY, d) Then
                ' Another thread added it first (or the key holds something else): use what is stored.
                Dim stored As ZWaveDeviceData = TryCast(ped.GetNamed(ZWAVE_DATA_KEY), ZWaveDeviceData)
                If stored IsNot Nothing Then Return stored
            End If
            Return d
        End Function
#End Region

#Region "Plain names of the device fields"
        ''' <summary>
        ''' A new device as the Z-Wave code and the device pages create it (New DeviceClass(hsiface)); the
        ''' host argument is not kept, the device's properties go to its own fields.
        ''' </summary>
        Public Sub New(ByVal hs As IHSApplication)
            MyClass.New()
        End Sub

        Public Property Name() As String
            Get
                Return HSName
            End Get
            Set(ByVal value As String)
                HSName = value
            End Set
        End Property

        Public Property Location() As String
            Get
                Return HSLocation
            End Get
            Set(ByVal value As String)
                HSLocation = value
            End Set
        End Property

        Public Property Location2() As String
            Get
                Return HSLocation2
            End Get
            Set(ByVal value As String)
                HSLocation2 = value
            End Set
        End Property

        Public Property Ref() As Integer
            Get
                Return HSRef
            End Get
            Set(ByVal value As Integer)
                HSRef = value
            End Set
        End Property

        ''' <summary>
        ''' The house code: the first character of the device code (Code "Q12" gives "Q").
        ''' </summary>
        Public Property hc() As String
            Get
                Dim c As String = HSCode
                If c.Length < 1 Then Return ""
                Return c.Substring(0, 1)
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                HSCode = value & dc
            End Set
        End Property

        ''' <summary>
        ''' The unit code: the device code after its first character (Code "Q12" gives "12").
        ''' </summary>
        Public Property dc() As String
            Get
                Dim c As String = HSCode
                If c.Length < 2 Then Return ""
                Return c.Substring(1)
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                HSCode = hc & value
            End Set
        End Property

        Public Property status_support() As Boolean
            Get
                Return HSStatus_Support
            End Get
            Set(ByVal value As Boolean)
                HSStatus_Support = value
            End Set
        End Property

        Public Property can_dim() As Boolean
            Get
                Return HSCan_Dim
            End Get
            Set(ByVal value As Boolean)
                HSCan_Dim = value
            End Set
        End Property

        Public Property dev_type_string() As String
            Get
                Return HSDevice_Type_String
            End Get
            Set(ByVal value As String)
                HSDevice_Type_String = value
            End Set
        End Property

        ''' <summary>
        ''' The references of the associated devices joined with commas ("12,7"); setting it replaces
        ''' them ("" clears them).
        ''' </summary>
        Public Property AssociatedDevices() As String
            Get
                Return HSAssociatedDevices_List
            End Get
            Set(ByVal value As String)
                HSAssociatedDevice_ClearAll()
                If String.IsNullOrEmpty(value) Then Return
                For Each part As String In value.Split(","c)
                    Dim r As Integer
                    If Integer.TryParse(part.Trim, r) Then HSAssociatedDevice_Add(r)
                Next
            End Set
        End Property

        Public Function MISC_Check(ByVal Misc As Enums.dvMISC) As Boolean
            Return dvMISC_Check(Misc)
        End Function

        ''' <summary>
        ''' Free text that the device's interface keeps with it (the thermostat plug-in keeps its
        ''' thermostat number here; the device page stores "ERR" for a bad entry).
        ''' </summary>
        Public Property iomisc() As String
            Get
                Return ZWR.iomisc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                ZW.iomisc = value
            End Set
        End Property

        Public Property CustomStatus() As CustomStatus
            Get
                Return ZWR.CustomStatus
            End Get
            Set(ByVal value As CustomStatus)
                ZW.CustomStatus = value
            End Set
        End Property

        ''' <summary>
        ''' The value/status pairs as one string: entries "status" Chr(2) "value" joined by Chr(1);
        ''' a status-only entry starts with "~", a control-only entry with "*", and a range is
        ''' written "start...end". Setting it replaces all pairs ("" clears them).
        ''' </summary>
        Public Property values() As String
            Get
                Dim sb As New System.Text.StringBuilder
                For Each p As HomeSeerAPI.VSVGPairs.VSPair In VSPairs.GetAllPairs
                    If p Is Nothing Then Continue For
                    If sb.Length > 0 Then sb.Append(Chr(1))
                    If p.ControlStatus = ePairStatusControl.Status Then
                        sb.Append("~")
                    ElseIf p.ControlStatus = ePairStatusControl.Control Then
                        sb.Append("*")
                    End If
                    sb.Append(p.Status).Append(Chr(2))
                    If p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then
                        sb.Append(p.RangeStart.ToString).Append("...").Append(p.RangeEnd.ToString)
                    Else
                        sb.Append(p.Value.ToString)
                    End If
                Next
                Return sb.ToString
            End Get
            Set(ByVal value As String)
                VSPairs.ClearAll()
                If Not String.IsNullOrEmpty(value) Then HSOLD_values = value
                ChangedSetting("VSPairs")
            End Set
        End Property

        ''' <summary>
        ''' The value/graphic pairs as one string: entries "image" Chr(2) "value" joined by Chr(1);
        ''' a range is written "start...end". Setting it replaces all pairs ("" clears them).
        ''' </summary>
        Public Property graphics() As String
            Get
                Dim sb As New System.Text.StringBuilder
                For Each p As HomeSeerAPI.VSVGPairs.VGPair In VGPairs.GetAllPairs
                    If p Is Nothing Then Continue For
                    If sb.Length > 0 Then sb.Append(Chr(1))
                    sb.Append(p.Graphic).Append(Chr(2))
                    If p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then
                        sb.Append(p.RangeStart.ToString).Append("...").Append(p.RangeEnd.ToString)
                    Else
                        sb.Append(p.Value.ToString)
                    End If
                Next
                Return sb.ToString
            End Get
            Set(ByVal value As String)
                VGPairs.ClearAll()
                If Not String.IsNullOrEmpty(value) Then
                    For Each entry As String In Split(value, Chr(1))
                        If String.IsNullOrEmpty(entry) OrElse Not entry.Contains(Chr(2)) Then Continue For
                        Dim parts() As String = Split(entry, Chr(2))
                        Dim vp As New HomeSeerAPI.VSVGPairs.VGPair
                        vp.Graphic = parts(0).Trim
                        Dim v As String = parts(1).Trim
                        If v.Contains("...") Then
                            vp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                            vp.RangeStart = Val(v.Substring(0, v.IndexOf("...")))
                            vp.RangeEnd = Val(v.Substring(v.IndexOf("...") + 3))
                        Else
                            vp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                            vp.Set_Value = Val(v)
                        End If
                        VGPairs.SetValue(vp)
                    Next
                End If
                ChangedSetting("VGPairs")
            End Set
        End Property
#End Region

#Region "Z-Wave Node"
        Public Property zwave_nodeid() As Short
            Get
                Return ZWR.nodeid
            End Get
            Set(ByVal value As Short)
                ZW.nodeid = value
            End Set
        End Property

        Public Property zwave_nodetype() As ZW_Constants.ZW_GENERIC_DEVICE_CLASS
            Get
                Return ZWR.nodetype
            End Get
            Set(ByVal value As ZW_Constants.ZW_GENERIC_DEVICE_CLASS)
                ZW.nodetype = value
            End Set
        End Property

        ''' <summary>
        ''' The node id, on its own network, of the interface (controller) the node is reached
        ''' through; 0 for the primary interface.
        ''' </summary>
        Public Property zwave_remote_id() As Integer
            Get
                Return ZWR.remote_id
            End Get
            Set(ByVal value As Integer)
                ZW.remote_id = value
            End Set
        End Property

        Public Property zwave_MFG_ID() As Integer
            Get
                Return ZWR.MFG_ID
            End Get
            Set(ByVal value As Integer)
                ZW.MFG_ID = value
            End Set
        End Property

        Public Property zwave_MFG_Prod_Type() As Integer
            Get
                Return ZWR.MFG_Prod_Type
            End Get
            Set(ByVal value As Integer)
                ZW.MFG_Prod_Type = value
            End Set
        End Property

        Public Property zwave_MFG_Prod_ID() As Integer
            Get
                Return ZWR.MFG_Prod_ID
            End Get
            Set(ByVal value As Integer)
                ZW.MFG_Prod_ID = value
            End Set
        End Property

        ''' <summary>
        ''' The node's version text, e.g. "Lib: 3.67 App: 1.2".
        ''' </summary>
        Public Property ZWave_Node_Version() As String
            Get
                Return ZWR.Node_Version
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                ZW.Node_Version = value
            End Set
        End Property

        ''' <summary>
        ''' The node's routing info: 29 bytes, bit Y of byte X set when node X*8+Y+1 is a neighbour.
        ''' </summary>
        Public Property ZWave_GRI_Bytes() As Byte()
            Get
                Return ZWR.GRI_Bytes
            End Get
            Set(ByVal value As Byte())
                ZW.GRI_Bytes = value
            End Set
        End Property

        ''' <summary>
        ''' Seconds between polls, 0 for no polling.
        ''' </summary>
        Public Property zwave_pollrate() As Integer
            Get
                Return ZWR.pollrate
            End Get
            Set(ByVal value As Integer)
                ZW.pollrate = value
            End Set
        End Property

        ''' <summary>
        ''' Seconds left until the next poll; counted down by the poll thread and set back to
        ''' zwave_pollrate when the device is polled.
        ''' </summary>
        Public Property zwave_polltimer() As Integer
            Get
                Return ZWR.polltimer
            End Get
            Set(ByVal value As Integer)
                ZW.polltimer = value
            End Set
        End Property

        Public Property Poll_Failures() As Integer
            Get
                Return ZWR.Poll_Failures
            End Get
            Set(ByVal value As Integer)
                ZW.Poll_Failures = value
            End Set
        End Property
#End Region

#Region "Z-Wave Command Class of this device"
        ''' <summary>
        ''' The command class this (child) device stands for.
        ''' </summary>
        Public Property ZWave_CommandClass() As Types
            Get
                Return ZWR.CommandClass
            End Get
            Set(ByVal value As Types)
                ZW.CommandClass = value
            End Set
        End Property

        ''' <summary>
        ''' The endpoint (multi-channel instance) of the command class, 0 for the root.
        ''' </summary>
        Public Property ZWave_CommandClass_Instance() As Integer
            Get
                Return ZWR.CommandClass_Instance
            End Get
            Set(ByVal value As Integer)
                ZW.CommandClass_Instance = value
            End Set
        End Property

        Public Property ZWave_CommandClass_Version() As Integer
            Get
                Return ZWR.CommandClass_Version
            End Get
            Set(ByVal value As Integer)
                ZW.CommandClass_Version = value
            End Set
        End Property

        Public Property ZWave_SensorType() As Integer
            Get
                Return ZWR.SensorType
            End Get
            Set(ByVal value As Integer)
                ZW.SensorType = value
            End Set
        End Property

        Public Property ZWave_SensorSubType() As Integer
            Get
                Return ZWR.SensorSubType
            End Get
            Set(ByVal value As Integer)
                ZW.SensorSubType = value
            End Set
        End Property

        Public Property ZWave_SensorScale() As Integer
            Get
                Return ZWR.SensorScale
            End Get
            Set(ByVal value As Integer)
                ZW.SensorScale = value
            End Set
        End Property

        ''' <summary>
        ''' The meter supported report of the node, as received (class, command, type, scales …).
        ''' </summary>
        Public Property ZWave_Support_Bytes() As Byte()
            Get
                Return ZWR.Support_Bytes
            End Get
            Set(ByVal value As Byte())
                ZW.Support_Bytes = value
            End Set
        End Property

        ''' <summary>
        ''' The parsed meter supported report; not saved, rebuilt from ZWave_Support_Bytes.
        ''' </summary>
        Public Property ZWave_MeterSuppObj() As ZW_Constants.ZW_CLASS_METER_SUPPORTED
            Get
                Return ZWR.MeterSuppObj
            End Get
            Set(ByVal value As ZW_Constants.ZW_CLASS_METER_SUPPORTED)
                ZW.MeterSuppObj = value
            End Set
        End Property

        ''' <summary>
        ''' The supported AV control keys, e.g. "1|2|11".
        ''' </summary>
        Public Property ZWave_Support_String() As String
            Get
                Return ZWR.Support_String
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                ZW.Support_String = value
            End Set
        End Property

        ''' <summary>
        ''' The number of user code slots of a lock, 0 until the lock was asked.
        ''' </summary>
        Public Property ZWave_Quantity_User_Codes() As Integer
            Get
                Return ZWR.Quantity_User_Codes
            End Get
            Set(ByVal value As Integer)
                ZW.Quantity_User_Codes = value
            End Set
        End Property
#End Region

#Region "Z-Wave Command Classes supported by the node"
        Private Shared Function ClassesToString(ByVal arr As Types()) As String
            If arr Is Nothing OrElse arr.Length = 0 Then Return ""
            Dim parts As New List(Of String)
            For Each t As Types In arr
                parts.Add(CByte(t).ToString)
            Next
            Return String.Join(", ", parts.ToArray)
        End Function

        Private Shared Function ClassesToNames(ByVal arr As Types()) As String
            If arr Is Nothing OrElse arr.Length = 0 Then Return ""
            Dim parts As New List(Of String)
            For Each t As Types In arr
                parts.Add(t.ToString)
            Next
            Return String.Join(", ", parts.ToArray)
        End Function

        ''' <summary>
        ''' Reads a list of class ids separated by commas (or spaces); entries that are not a byte
        ''' value are skipped. Nothing when no class is left.
        ''' </summary>
        Private Shared Function StringToClasses(ByVal s As String) As Types()
            If String.IsNullOrEmpty(s) Then Return Nothing
            Dim lst As New List(Of Types)
            For Each part As String In s.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim b As Byte
                If Byte.TryParse(part.Trim, b) Then
                    If Not lst.Contains(CType(b, Types)) Then lst.Add(CType(b, Types))
                End If
            Next
            If lst.Count = 0 Then Return Nothing
            Return lst.ToArray
        End Function

        Private Shared Function CopyClasses(ByVal arr As Types()) As Types()
            If arr Is Nothing OrElse arr.Length = 0 Then Return Nothing
            Return CType(arr.Clone, Types())
        End Function

        Public ReadOnly Property ZWave_Classes_Present() As Boolean
            Get
                Dim a As Types() = ZWR.ClassList
                Return a IsNot Nothing AndAlso a.Length > 0
            End Get
        End Property

        Public ReadOnly Property ZWave_Secure_Classes_Present() As Boolean
            Get
                Dim a As Types() = ZWR.ClassListSecure
                Return a IsNot Nothing AndAlso a.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' The classes the node supports. With no class information this is one entry
        ''' (NO_OPERATION), never Nothing.
        ''' </summary>
        Public ReadOnly Property ZWave_Class_Array() As Types()
            Get
                Dim a As Types() = ZWR.ClassList
                If a Is Nothing OrElse a.Length = 0 Then Return New Types() {Types.COMMAND_CLASS_NO_OPERATION}
                Return a
            End Get
        End Property

        ''' <summary>
        ''' The classes the node supports under security; Nothing when none are known.
        ''' </summary>
        Public ReadOnly Property ZWave_Class_Array_Secure() As Types()
            Get
                Return ZWR.ClassListSecure
            End Get
        End Property

        Public WriteOnly Property ZWave_Classes_Set_Array() As Types()
            Set(ByVal value As Types())
                ZW.ClassList = CopyClasses(value)
            End Set
        End Property

        Public WriteOnly Property ZWave_Classes_Set_Array_Secure() As Types()
            Set(ByVal value As Types())
                ZW.ClassListSecure = CopyClasses(value)
            End Set
        End Property

        ''' <summary>
        ''' The supported classes as their byte values, e.g. "32, 37, 114".
        ''' </summary>
        Public ReadOnly Property ZWave_Classes_Get_String() As String
            Get
                Return ClassesToString(ZWR.ClassList)
            End Get
        End Property

        Public WriteOnly Property ZWave_Classes_Set_String() As String
            Set(ByVal value As String)
                ZW.ClassList = StringToClasses(value)
            End Set
        End Property

        Public ReadOnly Property ZWave_Classes_Get_String_Secure() As String
            Get
                Return ClassesToString(ZWR.ClassListSecure)
            End Get
        End Property

        Public WriteOnly Property ZWave_Classes_Set_String_Secure() As String
            Set(ByVal value As String)
                ZW.ClassListSecure = StringToClasses(value)
            End Set
        End Property

        ''' <summary>
        ''' The supported classes by name, e.g. "COMMAND_CLASS_BASIC, COMMAND_CLASS_SWITCH_BINARY".
        ''' </summary>
        Public ReadOnly Property zwave_classes() As String
            Get
                Return ClassesToNames(ZWR.ClassList)
            End Get
        End Property

        Public ReadOnly Property ZWave_Classes_Get_Names_Secure() As String
            Get
                Return ClassesToNames(ZWR.ClassListSecure)
            End Get
        End Property

        ''' <summary>
        ''' True when the node reports the class (a Types value or its byte value).
        ''' </summary>
        Public Function ZWave_CheckClass(ByVal CommandClass As Types) As Boolean
            Dim a As Types() = ZWR.ClassList
            If a Is Nothing Then Return False
            Return Array.IndexOf(a, CommandClass) >= 0
        End Function

        Public Function ZWave_CheckClass_Secure(ByVal CommandClass As Types) As Boolean
            Dim a As Types() = ZWR.ClassListSecure
            If a Is Nothing Then Return False
            Return Array.IndexOf(a, CommandClass) >= 0
        End Function
#End Region

#Region "Z-Wave Scenes"
        ''' <summary>
        ''' The button number of a scene-controller button device.
        ''' </summary>
        Public Property zwave_scene_button() As Integer
            Get
                Return ZWR.scene_button
            End Get
            Set(ByVal value As Integer)
                ZW.scene_button = value
            End Set
        End Property

        ''' <summary>
        ''' A manually set scene, as fields separated by ":" (the scene-controller button data).
        ''' </summary>
        Public Property ZWave_Scene_Manual() As String
            Get
                Return ZWR.Scene_Manual
            End Get
            Set(ByVal value As String)
                ZW.Scene_Manual = value
            End Set
        End Property

        Public Property ZWave_Scene_Named() As String
            Get
                Return ZWR.Scene_Named
            End Get
            Set(ByVal value As String)
                ZW.Scene_Named = value
            End Set
        End Property

        Public Property ZWave_Scene_Number() As Integer
            Get
                Return ZWR.Scene_Number
            End Get
            Set(ByVal value As Integer)
                ZW.Scene_Number = value
            End Set
        End Property

        Public Property ZWave_Scene_Is_Manual() As Boolean
            Get
                Return ZWR.Scene_Is_Manual
            End Get
            Set(ByVal value As Boolean)
                ZW.Scene_Is_Manual = value
            End Set
        End Property
#End Region

#Region "Z-Wave Association Groups"
        ''' <summary>
        ''' The number of association groups the node reports.
        ''' </summary>
        Public Property zwave_max_groups() As Integer
            Get
                Return ZWR.max_groups
            End Get
            Set(ByVal value As Integer)
                ZW.max_groups = value
            End Set
        End Property

        Public Property ZWave_Got_Assoc_Group_Limits() As Boolean
            Get
                Return ZWR.Got_Assoc_Group_Limits
            End Get
            Set(ByVal value As Boolean)
                ZW.Got_Assoc_Group_Limits = value
            End Set
        End Property

        Private Function AssocGroups() As List(Of Integer)
            Dim d As ZWaveDeviceData = ZW()
            If d.AssocGroups Is Nothing Then d.AssocGroups = New List(Of Integer)
            Return d.AssocGroups
        End Function

        ''' <summary>
        ''' The group numbers for reading (an empty list when the device has none); not to be changed.
        ''' </summary>
        Private Function AssocGroupsRead() As List(Of Integer)
            Dim g As List(Of Integer) = ZWR.AssocGroups
            If g Is Nothing Then Return New List(Of Integer)
            Return g
        End Function

        ''' <summary>
        ''' The number of usable association groups found (groups that accept nodes).
        ''' </summary>
        Public ReadOnly Property ZWave_Assoc_Groups_Count() As Integer
            Get
                Dim g As List(Of Integer) = AssocGroupsRead()
                SyncLock g
                    Return g.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Adds a usable group number (kept in order, once).
        ''' </summary>
        Public Sub ZWave_Assoc_Groups_Add_Group(ByVal group As Integer)
            Dim g As List(Of Integer) = AssocGroups()
            SyncLock g
                If Not g.Contains(group) Then
                    g.Add(group)
                    g.Sort()
                End If
            End SyncLock
        End Sub

        Public Sub ZWave_Assoc_Groups_Remove_Group(ByVal group As Integer)
            Dim g As List(Of Integer) = AssocGroups()
            SyncLock g
                g.Remove(group)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The usable group numbers joined with commas, e.g. "1,2,255".
        ''' </summary>
        Public ReadOnly Property ZWave_Assoc_Groups_String() As String
            Get
                Dim g As List(Of Integer) = AssocGroupsRead()
                SyncLock g
                    Return String.Join(",", g.ConvertAll(Function(i) i.ToString).ToArray)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Replaces the group numbers with the comma-separated list given ("" clears them).
        ''' </summary>
        Public WriteOnly Property ZWave_Assoc_Groups_SET_String() As String
            Set(ByVal value As String)
                Dim g As List(Of Integer) = AssocGroups()
                SyncLock g
                    g.Clear()
                    If Not String.IsNullOrEmpty(value) Then
                        For Each part As String In value.Split(","c)
                            Dim n As Integer
                            If Integer.TryParse(part.Trim, n) AndAlso Not g.Contains(n) Then g.Add(n)
                        Next
                        g.Sort()
                    End If
                End SyncLock
            End Set
        End Property

        Public Property ZWave_Assoc_Groups_Integer() As Int32()
            Get
                Dim g As List(Of Integer) = AssocGroupsRead()
                SyncLock g
                    Return g.ToArray
                End SyncLock
            End Get
            Set(ByVal value As Int32())
                Dim g As List(Of Integer) = AssocGroups()
                SyncLock g
                    g.Clear()
                    If value IsNot Nothing Then
                        For Each n As Integer In value
                            If Not g.Contains(n) Then g.Add(n)
                        Next
                        g.Sort()
                    End If
                End SyncLock
            End Set
        End Property
#End Region

#Region "Z-Wave Wake-Up"
        ''' <summary>
        ''' Commands (zwave_wakeup_queue_item) waiting for the node to wake up; Nothing until the
        ''' first one is queued.
        ''' </summary>
        Public Property zwave_wakeup_queue() As Queue
            Get
                Return ZWR.wakeup_queue
            End Get
            Set(ByVal value As Queue)
                ZW.wakeup_queue = value
            End Set
        End Property

        ''' <summary>
        ''' The node's wake-up interval capabilities; an empty object until they were read.
        ''' </summary>
        Public Property ZWave_WakeUp_Supported() As WakeUp_Supported
            Get
                Dim w As WakeUp_Supported = ZWR.WakeUpSupported
                If w Is Nothing Then Return New WakeUp_Supported
                Return w
            End Get
            Set(ByVal value As WakeUp_Supported)
                ZW.WakeUpSupported = value
            End Set
        End Property

        ''' <summary>
        ''' The wake-up capabilities as "minimum,maximum,default,interval" seconds; "" when they
        ''' were never read.
        ''' </summary>
        Public Property ZWave_WakeUp_Supported_String() As String
            Get
                Dim w As WakeUp_Supported = ZWR.WakeUpSupported
                If w Is Nothing Then Return ""
                Return w.Minimum_Time.ToString & "," & w.Maximum_Time.ToString & "," & w.Default_Time.ToString & "," & w.Interval_Time.ToString
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    ZW.WakeUpSupported = Nothing
                    Return
                End If
                Dim parts() As String = value.Split(","c)
                Dim w As New WakeUp_Supported
                If parts.Length > 0 Then Integer.TryParse(parts(0).Trim, w.Minimum_Time)
                If parts.Length > 1 Then Integer.TryParse(parts(1).Trim, w.Maximum_Time)
                If parts.Length > 2 Then Integer.TryParse(parts(2).Trim, w.Default_Time)
                If parts.Length > 3 Then Integer.TryParse(parts(3).Trim, w.Interval_Time)
                ZW.WakeUpSupported = w
            End Set
        End Property
#End Region

    End Class
End Namespace
