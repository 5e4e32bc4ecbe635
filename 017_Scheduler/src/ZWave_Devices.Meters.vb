' Builds and refreshes child device records for a Z-Wave node's METER command class, one child per
' supported meter scale. The first method finds the meter-support data. For an endpoint it looks
' on the device associated with that instance; for the root node it looks on the node itself;
' failing both, it queries the node. It then calls the second method once for each scale the data
' flags as supported. The second method validates its inputs and finds the existing child for that
' node, instance, meter type and scale, or builds a new one. It then fills in the child's class,
' type, scale and name, associates it with the parent, and saves both child and parent.
Option Strict Off
Option Explicit On

Imports System.String
Imports Scheduler.Classes
Imports Scheduler.MyService
Imports Scheduler.clsWUG
Imports System.Xml.XPath
Imports NodeDeviceInterfaceLib
Imports ZXenServer
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports Zensys.ZWave.Devices
Imports System.Web
Imports Scheduler.ZW_Constants
Imports Scheduler.clsDeviceClassCollection

Partial Module ZWave_Devices

    ''' <summary>
    ''' Creates or updates one METER child per supported scale of the node's meter type. Instance
    ''' &gt; 0 selects a multi-instance endpoint; -1 means the root node. Any exception after the
    ''' type check is logged and not rethrown, so callers get no failure signal.
    ''' </summary>
    Friend Sub SyncNodes_Step2_ClassSubDevices_UtilChild_Meter(ByRef dv As Classes.DeviceClass, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByVal NoQueue As Boolean, Optional ByVal Instance As Integer = -1, Optional ByVal Standalone As Boolean = False)
        ' Stays Nothing unless a stored support object is found below; Nothing at the check after
        ' the lookup means the node must be queried.
        Dim _METSupp As Scheduler.ZW_Constants.ZW_CLASS_METER_SUPPORTED = Nothing
        Dim ZWOK As Boolean

        If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
            Call fDEBUG_ZW("==============================================================================================================================")
        End If
        If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
            Call fDEBUG_ZW(" UtilChild called to create METER children of " & Global_Utils.DeviceName(dv) & ", Node=" & dv.zwave_nodeid.ToString & ", Type=" & ccType.ToString & ", Inst=" & Instance.ToString & ", Alone=" & Standalone.ToString)
        End If
        If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
            Call fDEBUG_ZW("==============================================================================================================================")
        End If

        ' Wrong command class returns before the Try, so only the debug log records it and no
        ' monitor warning is written.
        If ccType <> Zensys.ZWave.CommandClasses.Types.ClassMeter Then
            If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                Call fDEBUG_ZW("==============================================================================================================================")
            End If
            If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                Call fDEBUG_ZW(" UtilChild called to create METER children, but the command class passed to this procedure is not METER! :=" & ccType.ToString)
            End If
            If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                Call fDEBUG_ZW("==============================================================================================================================")
            End If
            Exit Sub
        End If

        Try
            ZWOK = False
            If dv IsNot Nothing Then
                ' A positive Instance means a multi-instance endpoint; -1, the default, and zero
                ' take the root-node path using the support object stored on dv itself.
                If Instance > 0 Then
                    'First try to find an Instance-specific object tied to this assoc device
                    Dim dvAssoc As Scheduler.Classes.DeviceClass = Nothing

                    Try
                        ' Looks up by node, meter class and instance, passing -1 for meter type
                        ' and scale, where the per-scale method passes concrete values.
                        dvAssoc = gZwave.Find_Associated_Device_by_ccType(dv.zwave_nodeid, Zensys.ZWave.CommandClasses.Types.ClassMeter, Instance, -1, -1) 'We are looking for a meter assoc to add a meter class to display a meter with the correct units
                    Catch ex As Exception
                        ' A failed lookup is treated the same as no associated device, so the code
                        ' falls through to querying the node.
                        dvAssoc = Nothing
                    End Try
                    If dvAssoc IsNot Nothing Then
                        If dvAssoc.ZWave_MeterSuppObj IsNot Nothing Then
                            _METSupp = dvAssoc.ZWave_MeterSuppObj
                        End If
                    End If
                Else
                    If dv.ZWave_MeterSuppObj IsNot Nothing Then
                        _METSupp = dv.ZWave_MeterSuppObj
                    End If
                End If
            End If

            If _METSupp Is Nothing Then
                ' The result is read back from dv.ZWave_MeterSuppObj rather than returned, so this
                ' call is relied on to store the support object on dv.
                ZWOK = gZwave.Get_Set_Meter_Supported(dv.zwave_nodeid, dv, Instance, NoQueue)
                _METSupp = dv.ZWave_MeterSuppObj
            Else
                ZWOK = True
            End If

            ' Both a failed query and a missing support object stop the whole pass with a monitor
            ' warning; no children are created or rebuilt.
            If Not (ZWOK) Or _METSupp Is Nothing Then
                Call WriteMon("Z-Wave Warning", "Could not get the supported METER information from node " & dv.zwave_nodeid.ToString & ", so devices for the METER class will not be created or rebuilt.", "")
                If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("Could not get the supported METER information from node " & dv.zwave_nodeid.ToString & ", so devices for the METER class will not be created or rebuilt.")
                End If
                Exit Sub
            End If

            ' For an endpoint the support object has already been captured in _METSupp, so it is
            ' removed from the parent. Otherwise a later root-level call would pick it up at the
            ' dv.ZWave_MeterSuppObj check and reuse endpoint data.
            If Instance > 0 Then dv.ZWave_MeterSuppObj = Nothing

            ' The parent records the meter type in its sensor-type field, the same field each
            ' child gets.
            dv.ZWave_SensorType = _METSupp.Meter_Type

            ' Each nonzero entry of the support object, indexed by scale, yields one child. For
            ' example, an electric meter with only kWh and W nonzero produces two calls and two
            ' children. The GAS branch tests three scales; the ELECTRIC and WATER branches test
            ' four.
            Select Case _METSupp.Meter_Type
                Case ZW_Constants.ZW_CLASS_METER_TYPE.ELECTRIC
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh, Instance)
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh, Instance)
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse, Instance)
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_W) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_W, Instance)
                Case ZW_Constants.ZW_CLASS_METER_TYPE.GAS
                    'Gas
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh, Instance)
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh, Instance)
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse, Instance)
                Case ZW_Constants.ZW_CLASS_METER_TYPE.WATER
                    'Water
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh, Instance)
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh, Instance)
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse, Instance)
                    If _METSupp(ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_W) <> 0 Then Call SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(dv, _METSupp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.ELECTRIC_W, Instance)
                ' A meter type outside the three handled cases produces a warning and no children.
                Case Else
                    Call WriteMon("Z-Wave Warning", "Could not get the METER TYPE from node " & dv.zwave_nodeid.ToString & ", so devices for the METER class will not be created or rebuilt.", "")
                    If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                        Call fDEBUG_ZW("Could not get the METER TYPE from node " & dv.zwave_nodeid.ToString & ", so devices for the METER class will not be created or rebuilt.")
                    End If
                    Exit Sub
            End Select

        Catch ex As Exception
            ' An exception stops the remaining scales, but children already created or updated for
            ' earlier scales stay as they are.
            Call WriteMon("Error", "Exception creating or rebuilding METER children, Type=" & ccType.ToString & ", Inst=" & Instance.ToString & ": " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates or updates the single child for one meter scale of the parent. The child is keyed by
    ''' node, instance, meter type and scale, so repeated calls refresh the same device rather than
    ''' adding duplicates.
    ''' </summary>
    Friend Sub SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(ByRef dvParent As Classes.DeviceClass, ByRef Supp As ZW_Constants.ZW_CLASS_METER_SUPPORTED, ByVal MeterScaleType As ZW_Constants.ZW_CLASS_METER_V2_SCALE, Optional ByVal Instance As Integer = -1)
        Dim param As String
        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        ' Despite its name, True here means no existing child was found and a new one is built; it
        ' later decides whether the device is added to the device list.
        Dim KillDevice As Boolean = False
        param = ""
        ' The parent's name becomes the prefix of the child's name built further down.
        Dim SaveLoc As String = dvParent.Name
        Dim SaveLoc2 As String = ""

        Try
            If dvParent Is Nothing Then
                If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("ERROR: UtilChild_Meter_Util called with a NOTHING dvParent")
                End If
                Exit Sub
            End If

            ' Only a parent with bit 4096 of misc set and a valid node id is accepted. Children
            ' get that bit cleared below, so a child cannot itself pass this check.
            If (dvParent.misc And 4096) = 0 Or ZW_Constants.InvalidNode(dvParent.zwave_nodeid) Then
                If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("ERROR: UtilChild_Meter_Util called with a NOTHING dvParent")
                End If
                Exit Sub
            End If

            If Supp Is Nothing Then
                If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("ERROR: UtilChild_Meter_Util called with an invalid Meter Support Object")
                End If
                Exit Sub
            End If

            ' UNKNOWN is rejected first; the IsDefined checks that follow also reject numeric
            ' values that match no enum member.
            If Supp.Meter_Type = ZW_Constants.ZW_CLASS_METER_TYPE.UNKNOWN Then
                If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("ERROR: UtilChild_Meter_Util called with an UNKNOWN Meter Type")
                End If
                Exit Sub
            End If

            If MeterScaleType = ZW_Constants.ZW_CLASS_METER_V2_SCALE.UNKNOWN Then
                If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("ERROR: UtilChild_Meter_Util called with an UNKNOWN Meter Scale Type")
                End If
                Exit Sub
            End If

            If Not [Enum].IsDefined(GetType(ZW_Constants.ZW_CLASS_METER_TYPE), Supp.Meter_Type) Then
                If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("ERROR: UtilChild_Meter_Util called with an UNDEFINED Meter Type=" & Supp.Meter_Type.ToString)
                End If
                Exit Sub
            End If

            If Not [Enum].IsDefined(GetType(ZW_Constants.ZW_CLASS_METER_V2_SCALE), MeterScaleType) Then
                If (Global_Vars.gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("ERROR: UtilChild_Meter_Util called with an UNDEFINED Meter Scale Type=" & MeterScaleType.ToString)
                End If
                Exit Sub
            End If

            'Get/Create the new device
            dv = gZwave.Find_Associated_Device_by_ccType(dvParent.zwave_nodeid, Zensys.ZWave.CommandClasses.Types.ClassMeter, Instance, Supp.Meter_Type, MeterScaleType)

            ' No match for this node, instance, type and scale means a new child must be built.
            If dv Is Nothing Then KillDevice = True

            If KillDevice Then
                ' A new child gets a fresh reference, the parent's two locations, and a free
                ' virtual code split into first character and remainder; for example "Q12" gives
                ' hc "Q" and dc "12".
                dv = New Scheduler.Classes.DeviceClass(hsiface)
                dv.ref = GenDevRef()

                'set location so we see the new device
                dv.location = dvParent.location
                dv.location2 = dvParent.location2
                param = GetFreeVirtualCode(dv)
                dv.hc = Mid(param, 1, 1)
                dv.dc = Mid(param, 2)

                'Copy the current class info from the parent to this device
                If dvParent.ZWave_Classes_Present Then
                    ' Class arrays, plain and secure, are copied only when the parent reports
                    ' having them.
                    dv.ZWave_Classes_Set_Array = dvParent.ZWave_Class_Array
                End If
                If dvParent.ZWave_Secure_Classes_Present Then
                    dv.ZWave_Classes_Set_Array_Secure = dvParent.ZWave_Class_Array_Secure
                End If

                dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.ClassMeter
                dv.ZWave_SensorType = Supp.Meter_Type
                dv.zwave_MFG_ID = dvParent.zwave_MFG_ID
                dv.zwave_MFG_Prod_ID = dvParent.zwave_MFG_Prod_ID
                dv.zwave_MFG_Prod_Type = dvParent.zwave_MFG_Prod_Type

                If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("==============================================================================================================================")
                End If
                If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW(" Child of " & Global_Utils.DeviceName(dvParent) & " Created, Ref=" & dv.ref.ToString)
                End If
                If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then
                    Call fDEBUG_ZW("==============================================================================================================================")
                End If
            End If

            If dv Is Nothing Then
                Call WriteMon("Error", "Creating new Z-Wave device, Parent=" & Global_Utils.DeviceName(dvParent) & ", Child to create=METER, MeterType=" & Supp.Meter_Type.ToString & ", SubType=" & MeterScaleType.ToString & ", Child was not created and is Nothing", "")
                Exit Sub
            End If

            ' Existing children are refreshed too, so each call replaces the stored support object
            ' with the one just read.
            dv.ZWave_MeterSuppObj = Supp

            ' Status containers are created when missing so the association and later status
            ' handling find them present on both new and loaded children.
            If dv.CustomStatus Is Nothing Then dv.CustomStatus = New Scheduler.Classes.CustomStatus
            If dv.CustomStatus.ItemStatus Is Nothing Then dv.CustomStatus.ItemStatus = New Microsoft.VisualBasic.Collection

            Call Associate_Devices(dvParent, dv)

            ' These fields are rewritten on existing children as well as new ones, so a child
            ' always reflects the current type, scale and instance.
            dv.dev_type_string = "Z-Wave " & Get_Meter_Type_String(Supp.Meter_Type) & " Meter"
            dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.ClassMeter
            dv.ZWave_CommandClass_Instance = Instance
            dv.ZWave_SensorType = Supp.Meter_Type
            dv.ZWave_SensorSubType = MeterScaleType

            ' The name is rebuilt on every call from parent name, type string, "Meter" and scale
            ' string. For a parent named "Plug" at instance 2 it becomes "Plug <type> Meter
            ' <scale> Inst 2"; the root node (-1) gets no suffix. Any other name on the child is
            ' replaced.
            SaveLoc2 = Get_Meter_Type_String(Supp.Meter_Type) & " Meter "

            SaveLoc2 &= Get_Meter_Scale_String(MeterScaleType, Supp.Meter_Type)

            ' When the parent has no name, the child's name starts directly with the type and
            ' scale text.
            If String.IsNullOrEmpty(SaveLoc) Then SaveLoc = SaveLoc2 Else SaveLoc = SaveLoc & " " & SaveLoc2

            If Instance > 0 Then SaveLoc &= " Inst " & Instance.ToString

            dv.Name = SaveLoc

            ' Sets bits 262144, 16 and 131072 of misc and clears bits 4096 and 256 on every call,
            ' whatever the child's previous flags were.
            dv.misc = dv.misc Or 262144
            dv.misc = dv.misc Or 16
            dv.misc = dv.misc Or 131072
            dv.misc = dv.misc And Not 4096
            dv.misc = dv.misc And Not 256

            ' Marks the child as reporting status, set on both new and existing children.
            dv.status_support = True

            ' Only newly built children are added to the device list; if that fails the error is
            ' logged and the save below is still attempted.
            If KillDevice = True Then
                Try
                    DV_Request(Global_Enums.DeviceList_Request.Add_Device, dv)
                Catch ex As Exception
                    Call WriteMon("Error", "Exception saving new device " & DeviceName(dv) & ": " & ex.Message, "")
                End Try
            End If

            Try
                ' The child is saved on every call, whether it was new or already existed.
                SaveConfigItem(Global_Enums.DBSaveWhat.Devices, dv, False, dv.ref)
            Catch ex As Exception
                Call WriteMon("Error", "Exception saving device(new) " & DeviceName(dv) & ": " & ex.Message, "")
            End Try

            'Resave master device so the last child info gets saved
            Try
                ' The parent is saved after the child, and any error from this save is ignored
                ' without logging.
                SaveConfigItem(Global_Enums.DBSaveWhat.Devices, dvParent, False, dvParent.ref)
            Catch ex As Exception
            End Try

            ' The locations list is refreshed because a new child takes the parent's locations.
            Call Global_Utils.SetLocationsList()
        Catch ex As Exception
            ' Any exception ends this scale only; the caller continues with the next supported
            ' scale.
            Call WriteMon("Error", "Exception creating or updating METER child of " & Global_Utils.DeviceName(dvParent) & ", SubType=" & MeterScaleType.ToString & ", Inst=" & Instance.ToString & ": " & ex.Message, "")
        End Try
    End Sub
End Module
