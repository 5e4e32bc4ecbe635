' Creates or refreshes the device records that stand for a Z-Wave node's Multilevel Sensor command
' class. The first routine reads the class version from the node. Below version 5 it configures
' one child device, or the node's own device when Standalone is set, and names it from a single
' sensor report. From version 5 up, including a version reported as &HFF, it asks the node for its
' supported sensor types and passes each defined type to the second routine. The second routine
' finds or creates one child per sensor type and instance, reads the supported scales, picks one,
' takes a reading with it and links the child to the parent. Both routines clear misc bit 4096 on
' the children they configure, and the second routine requires that bit on its parent.
Imports Scheduler.Classes

Partial Module ZWave_Devices

#If False Then ' Out of the build: Schlage_Lock_Enum and Schlage_Decode_Enum are declared in ZWave_Devices.vb (Unknown = 0 there, the value of an unset lock version).
    Public Enum Schlage_Lock_Enum As Integer
        Version1
        After_Version1
        Unknown
    End Enum

    Public Enum Schlage_Decode_Enum As Integer
        Product
        Version
    End Enum
#End If
    ''' <summary>
    ''' Groups one byte, a generic device class, a specific device class and a list of command class
    ''' types into one value.
    ''' </summary>
    Private Structure MCPacket
        Public EP As Byte
        Public Generic As ZW_Constants.ZW_GENERIC_DEVICE_CLASS
        Public Specific As ZW_Constants.ZW_SPECIFIC_DEVICE_CLASS
        Public CC As List(Of Zensys.ZWave.CommandClasses.Types)
    End Structure

#Region "Z-Wave UTILS"

    ''' <summary>
    ''' When Standalone is True the sensor data goes onto dv itself and no child is looked up or
    ''' linked. Otherwise a child matched by node, class and Instance is reused or created.
    ''' Standalone only matters below version 5. NoQueue is passed to each node request. An
    ''' exception not caught by an inner handler is logged with the version read so far, and nothing
    ''' further is saved.
    ''' </summary>
    Sub SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel(ByRef dv As DeviceClass, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByVal NoQueue As Boolean, Optional ByVal Instance As Integer = -1, Optional ByVal Standalone As Boolean = False)

        If (gDebug And 64) = 64 Then fDEBUG_ZW("==============================================================================================================================")
        If (gDebug And 64) = 64 Then fDEBUG_ZW(" UtilChild called to create SENSOR MULTILEVEL children of " & Global_Utils.DeviceName(dv) & ", Node=" & dv.zwave_nodeid.ToString & ", Type=" & ccType.ToString & ", Inst=" & Instance.ToString & ", Alone=" & Standalone.ToString)
        If (gDebug And 64) = 64 Then fDEBUG_ZW("==============================================================================================================================")

        ' Other command classes return at once and are reported only when debug bit 64 is set.
        If ccType <> Zensys.ZWave.CommandClasses.Types.SensorMultilevel Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("==============================================================================================================================")
            If (gDebug And 64) = 64 Then fDEBUG_ZW(" UtilChild called to create SENSOR MULTILEVEL children, but the command class passed to this procedure is not SENSOR MULTILEVEL! :=" & ccType.ToString)
            If (gDebug And 64) = 64 Then fDEBUG_ZW("==============================================================================================================================")
            Return
        End If

        If dv Is Nothing Then
            WriteMon("Z-Wave Error", "..UtilChild_SensorMultilevel was passed a parent device that is NOTHING", "")
            Return
        End If

        Dim Child As DeviceClass = Nothing

        Dim NewDeviceNeedsToBeAdded As Boolean = False
        Dim ChildDevRef As String = ""
        Dim CmdClassString As String = ""

        Dim nm As String = dv.Name
        Dim cd As String = ""
        Dim Sensor_Type_String As String = ""
        Dim CCVer As Byte = 0
        Try
            CmdClassString = CleanZWCommandClass(ccType)

            ' A result of 0 gets no action and takes the pre-version-5 branch. &HFF is logged as
            ' unknown and, being 5 or more, takes the supported-sensor branch.
            CCVer = gZwave.Get_CC_Version_Real(dv, ccType, NoQueue)
            If CCVer = 0 Then
                'Error occurred. Read was not possible
            ElseIf CCVer = &HFF Then
                WriteMon("Z-Wave Warning", "Did not get the version number of the " & CmdClassString & " command class - the device will likely NOT operate properly.", "")
            Else
            End If

            Dim resp() As Byte = Nothing

            ' This branch takes a single reading with sensor type 0 and scale 0, and the type the
            ' node reports names the device.
            If CCVer < 5 Then

                If Not Standalone Then
                    ' Both trailing filters are -1, so the match uses only node, class and
                    ' Instance. In standalone mode no lookup happens, so Child stays Nothing and
                    ' NewDeviceNeedsToBeAdded stays False.
                    Child = gZwave.Find_Associated_Device_by_ccType(dv.zwave_nodeid, ccType, Instance, -1, -1)
                    If Child Is Nothing Then NewDeviceNeedsToBeAdded = True
                End If

                If NewDeviceNeedsToBeAdded Then
                    Child = New DeviceClass(hsiface)
                    Child.ref = GenDevRef()
                    Child.location = dv.location
                    Child.location2 = dv.location2

                    ' Generate a free device Code
                    ChildDevRef = GetFreeVirtualCode(Child)
                    ' The free code is split so that its first character becomes hc and the rest
                    ' becomes dc. For example, a code A12 gives hc A and dc 12.
                    Child.hc = Mid(ChildDevRef, 1, 1)
                    Child.dc = Mid(ChildDevRef, 2)
                    If dv.ZWave_Classes_Present Then Child.ZWave_Classes_Set_Array = dv.ZWave_Class_Array
                    If dv.ZWave_Secure_Classes_Present Then Child.ZWave_Classes_Set_Array_Secure = dv.ZWave_Class_Array_Secure
                    Child.ZWave_CommandClass = ccType
                    ' -1 marks the sensor type as not yet known. The parsed report later replaces
                    ' it with the reported type, or with 0 when parsing fails.
                    Child.ZWave_SensorType = -1

                    Child.zwave_MFG_ID = dv.zwave_MFG_ID
                    Child.zwave_MFG_Prod_ID = dv.zwave_MFG_Prod_ID
                    Child.zwave_MFG_Prod_Type = dv.zwave_MFG_Prod_Type
                    If (gDebug And 64) = 64 Then
                        fDEBUG_ZW("==============================================================================================================================")
                        fDEBUG_ZW(" Child of " & Global_Utils.DeviceName(dv) & " Created, Ref=" & Child.ref.ToString)
                        fDEBUG_ZW("==============================================================================================================================")
                    End If
                Else
                    If Not Child Is Nothing Then
                        ' An existing child keeps its name, location and codes. Only the class
                        ' arrays, the command class and the manufacturer fields are refreshed from
                        ' the parent.
                        If dv.ZWave_Classes_Present Then Child.ZWave_Classes_Set_Array = dv.ZWave_Class_Array
                        If dv.ZWave_Secure_Classes_Present Then Child.ZWave_Classes_Set_Array_Secure = dv.ZWave_Class_Array_Secure
                        Child.ZWave_CommandClass = ccType
                        Child.zwave_MFG_ID = dv.zwave_MFG_ID
                        Child.zwave_MFG_Prod_ID = dv.zwave_MFG_Prod_ID
                        Child.zwave_MFG_Prod_Type = dv.zwave_MFG_Prod_Type
                    End If
                End If

                ' From here on a non-standalone call always has a Child. Later unguarded uses,
                ' such as setting status_support, rely on that.
                If Not Standalone And Child Is Nothing Then
                    WriteMon("Error", "Creating new Z-Wave device, Parent=" & Global_Utils.DeviceName(dv) & ", Child to create=" & ccType.ToString & ", Child was not created and is Nothing", "")
                    Return
                End If

                If Not Child Is Nothing Then
                    ' Both objects are created when missing, so neither is Nothing on a child that
                    ' is saved below.
                    If Child.CustomStatus Is Nothing Then Child.CustomStatus = New CustomStatus
                    If Child.CustomStatus.ItemStatus Is Nothing Then Child.CustomStatus.ItemStatus = New Collection
                End If

                If Standalone Then
                    dv.ZWave_CommandClass = ccType
                    ' A thermostat node gets a thermostat label, which is overwritten below if the
                    ' sensor report parses.
                    If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Then
                        dv.dev_type_string = "Z-Wave Thermostat"
                    Else
                        dv.dev_type_string = "Z-Wave " & CmdClassString
                    End If

                Else
                    If Not Child Is Nothing Then
                        Child.dev_type_string = "Z-Wave " & CmdClassString
                    End If
                End If

                If Standalone Then
                    dv.ZWave_CommandClass = ccType
                    ' The node's own device uses instance 0, while a child records the requested
                    ' Instance (default -1). Both statements after Then belong to the single-line
                    ' If.
                    dv.ZWave_CommandClass_Instance = 0
                Else
                    If Not Child Is Nothing Then Child.ZWave_CommandClass = ccType : Child.ZWave_CommandClass_Instance = Instance
                End If

                If Standalone Then
                    dv.ZWave_CommandClass_Version = CCVer
                Else
                    If Not Child Is Nothing Then Child.ZWave_CommandClass_Version = CCVer
                End If

                If Not Standalone Then
                    If Not Child Is Nothing Then
                        ' Sets bit 262144 and clears bit 4096. With 4096 cleared, the _Util
                        ' routine refuses this child as a parent, because it returns unless that
                        ' bit is set.
                        Child.misc = Child.misc Or 262144
                        Child.misc = Child.misc And (Not 4096)
                    End If
                End If

                Try
                    ' Waits for one report. An exception ends the routine before anything is
                    ' linked, added or saved, so a newly built child is dropped.
                    resp = gZwave.Get_Sensor_Multilevel_Real(dv.zwave_nodeid, clsZwave.eWaitOrNot.Wait, NoQueue, Instance, CCVer, 0, 0)
                Catch ex As Exception
                    WriteMon("Error", "Exception creating Sensor Multilevel child device of " & Global_Utils.DeviceName(dv) & ": " & ex.Message, "")
                    Exit Sub
                End Try

                If Not Standalone Then
                    ' The link is made only after the read returned. Standalone devices are not
                    ' linked.
                    Associate_Devices(dv, Child)
                End If

                Dim Scale As Double
                Dim SenseType As Integer
                Dim Units As String = ""
                Dim StartNewTemperature As ZW_Constants.ZW_Multilevel_Sensor_Type

                ' Only the sensor type filled in by the parse is used afterwards. Scale, SenseType
                ' and Units are not read again.
                If gZwave.Handle_Sensor_Multilevel_Report(resp, Scale, SenseType, Units, StartNewTemperature, Nothing) Then
                    Dim SensorString As String = nm
                    If Not Child Is Nothing Then Child.ZWave_SensorType = StartNewTemperature
                    If Standalone Then dv.ZWave_SensorType = StartNewTemperature ' the node's own device is the sensor
                    Sensor_Type_String = clsZwave.Get_Multilevel_Sensor_Type_String(StartNewTemperature)
                    ' An empty type string falls back to the command class text. A parent named
                    ' Porch then becomes Porch followed by a space and that text.
                    If String.IsNullOrEmpty(Sensor_Type_String) Then Sensor_Type_String = CmdClassString
                    If String.IsNullOrEmpty(nm) Then
                        nm = Sensor_Type_String
                    Else
                        nm = nm & " " & Sensor_Type_String
                    End If
                    If Standalone Then
                        dv.dev_type_string = "Z-Wave " & CmdClassString & " " & Sensor_Type_String
                    Else
                        If Not Child Is Nothing Then
                            Child.dev_type_string = "Z-Wave " & CmdClassString & " " & Sensor_Type_String
                        End If
                    End If

                    If Standalone Then
                        dv.status_support = True
                    Else
                        ' Child cannot be Nothing here in non-standalone mode because of the
                        ' earlier return.
                        Child.status_support = True
                    End If

                    ' For this one manufacturer, product and type combination, a general-purpose
                    ' reading replaces the type suffix. SensorString still holds the pre-suffix
                    ' name, so parent Hall gives Hall Motion Detector.
                    If StartNewTemperature = ZW_Constants.ZW_Multilevel_Sensor_Type.General_Purpose Then
                        If dv.zwave_MFG_ID = 30 Then
                            If (dv.zwave_MFG_Prod_ID = 1) And (dv.zwave_MFG_Prod_Type = 2) Then
                                nm = SensorString & " Motion Detector"
                            End If
                        End If
                    End If

                    If Standalone Then
                        ' Clears the device string of whichever device now carries the sensor.
                        SetDevString(dv.hc, dv.dc, "", False)
                    Else
                        SetDevString(Child.hc, Child.dc, "", False)
                    End If
                Else
                    WriteMon("Warning", "Device " & Global_Utils.DeviceName(dv) & " Multilevel Sensor Report was not received - the child device will NOT be configured properly.", "")
                    ' On a failed report, type 0 replaces the -1 placeholder, the name falls back
                    ' to the command class text, and status support is still switched on.
                    If Not Child Is Nothing Then Child.ZWave_SensorType = 0
                    Sensor_Type_String = CmdClassString
                    If String.IsNullOrEmpty(nm) Then
                        nm = Sensor_Type_String
                    Else
                        nm = nm & " " & Sensor_Type_String
                    End If
                    If Standalone Then
                        dv.status_support = True
                    Else
                        Child.status_support = True
                    End If
                End If

                ' Instance 0 and the default -1 add nothing. A name Porch X with Instance 2
                ' becomes Porch X Inst 2.
                If Instance > 0 Then
                    nm = nm & " Inst " & Instance.ToString
                End If

                ' Set the data fields and update the device

                If NewDeviceNeedsToBeAdded Then
                    ' The name is applied only to a new child, or to a standalone device whose
                    ' name is empty. An existing child keeps its name. Both cases set misc bit 16.
                    Child.Name = nm
                    Child.misc = Child.misc Or 16
                ElseIf Standalone Then
                    If String.IsNullOrEmpty(dv.Name) Then dv.Name = nm
                    dv.misc = dv.misc Or 16
                End If

            Else

                ' This branch handles version 5 and up, including the &HFF case. Child stays
                ' Nothing and Standalone is not consulted, so the save block after this branch
                ' saves only dv.
                resp = Nothing
                Try
                    resp = gZwave.Get_SensorMultilevel_SupportedSensor_Real(dv.zwave_nodeid, NoQueue, Instance)
                Catch ex As Exception
                    WriteMon("Error", "Exception creating Sensor Multilevel child device of " & Global_Utils.DeviceName(dv) & ", GET for supported sensor types failed: " & ex.Message, "")
                    Exit Sub
                End Try

                ' A reply of exactly five bytes reading ERROR is treated as failure. Any other
                ' reply, including Nothing, goes on to the parser.
                If Not resp Is Nothing AndAlso resp.Length = 5 Then
                    If System.Text.Encoding.Default.GetString(resp) = "ERROR" Then
                        WriteMon("Error", "Exception creating Sensor Multilevel child device of " & Global_Utils.DeviceName(dv) & ", GET for supported sensor types indicated failure.", "")
                        Exit Sub
                    End If
                End If

                Dim vt() As ZW_Constants.ZW_Multilevel_Sensor_Type = gZwave.Handle_SensorMultilevel_Supported_Report(resp)

                ' Both a Nothing list and an empty list end the routine before dv is saved.
                If vt Is Nothing Then
                    WriteMon("Error", "Exception creating Sensor Multilevel child device of " & Global_Utils.DeviceName(dv) & ", GET for supported sensor types failed (NOTHING)", "")
                    Exit Sub
                End If

                If vt.Length < 1 Then
                    WriteMon("Error", "Exception creating Sensor Multilevel child device of " & Global_Utils.DeviceName(dv) & ", GET for supported sensor types failed (LENGTH)", "")
                    Exit Sub
                End If


                For Each s As ZW_Constants.ZW_Multilevel_Sensor_Type In vt

                    ' Undefined enum values are skipped. For example, a list of three types with
                    ' one undefined value yields two calls.
                    If Not System.Enum.IsDefined(GetType(ZW_Constants.ZW_Multilevel_Sensor_Type), s) Then Continue For

                    If Not dv Is Nothing Then
                        SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel_Util(dv, s, CCVer, NoQueue, Instance)
                    End If
                Next

            End If

            ' A new child is added to the device list before it is saved. A failure in either step
            ' is logged and does not stop the parent save.
            If Not Child Is Nothing Then
                If NewDeviceNeedsToBeAdded Then
                    Try
                        DV_Request(Global_Enums.DeviceList_Request.Add_Device, Child)
                    Catch ex As Exception
                        WriteMon("Error", "Exception saving new device " & Global_Utils.DeviceName(Child) & ": " & ex.Message, "")
                    End Try
                End If
                Try
                    SaveConfigItem(Global_Enums.DBSaveWhat.Devices, Child, False, Child.ref)
                Catch ex As Exception
                    WriteMon("Error", "Exception saving device(new) " & Global_Utils.DeviceName(Child) & ": " & ex.Message, "")
                End Try
            End If

            Try
                ' The parent is saved last, and a failure here is silently ignored.
                SaveConfigItem(Global_Enums.DBSaveWhat.Devices, dv, False, dv.ref)
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ' CCVer is still 0 here if the version read itself threw.
            If dv Is Nothing Then
                WriteMon("Z-Wave Error", "Exception in UtilChild_SensorMultilevel, Ver = " & CCVer.ToString & ": " & ex.Message, "")
            Else
                WriteMon("Z-Wave Error", "Exception in UtilChild_SensorMultilevel for " & Global_Utils.DeviceName(dv) & ", Node=" & dv.zwave_nodeid.ToString & ", Ver = " & CCVer.ToString & ": " & ex.Message, "")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Finds or creates the child for one sensor type on the parent's node and Instance. It
    ''' configures the child from a supported-scale query and one reading, then links, adds and
    ''' saves it and refreshes the locations list. The outer handler swallows every exception
    ''' without logging, so a failure part-way leaves whatever state was reached.
    ''' </summary>
    Sub SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel_Util(ByRef dvParent As DeviceClass, ByVal SensorType As ZW_Constants.ZW_Multilevel_Sensor_Type, ByVal CCVer As Byte, ByVal NoQueue As Boolean, Optional ByVal Instance As Integer = -1)

        Dim Child As DeviceClass = Nothing
        Dim NewDeviceNeedsToBeAdded As Boolean = False
        Dim ChildDevRef As String = ""
        Dim nm As String = dvParent.Name
        Dim cd As String = ""

        Try

            If dvParent Is Nothing Then
                If (gDebug And 64) = 64 Then fDEBUG_ZW("ERROR: UtilChild_SensorMultilevel_Util called with a NOTHING dvParent")
                Return
            End If

            ' Proceeds only for a parent that has misc bit 4096 set and a valid node id. Children
            ' configured by these routines have that bit cleared, so none of them can act as a
            ' parent here.
            If (dvParent.misc And 4096) = 0 Or ZW_Constants.InvalidNode(dvParent.zwave_nodeid) Then
                If (gDebug And 64) = 64 Then fDEBUG_ZW("ERROR: UtilChild_SensorMultilevel_Util called with a NOTHING dvParent")
                Return
            End If

            If Not System.Enum.IsDefined(GetType(ZW_Constants.ZW_Multilevel_Sensor_Type), SensorType) Then
                If (gDebug And 64) = 64 Then fDEBUG_ZW("ERROR: UtilChild_SensorMultilevel_Util called with an UNDEFINED Sensor Type=" & SensorType.ToString)
                Return
            End If

            Child = Nothing
            Try
                ' The sensor type is part of the match, so each type on a node and instance maps
                ' to its own child. A lookup exception counts as not found and leads to a new
                ' child.
                Child = gZwave.Find_Associated_Device_by_ccType(dvParent.zwave_nodeid, Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, SensorType, -1)
            Catch ex As Exception
                Child = Nothing
            End Try
            If Child Is Nothing Then NewDeviceNeedsToBeAdded = True

            If NewDeviceNeedsToBeAdded Then
                Child = New DeviceClass(hsiface)
                Child.ref = GenDevRef()
                Child.location = dvParent.location
                Child.location2 = dvParent.location2

                ' Generate a free device Code
                ChildDevRef = GetFreeVirtualCode(Child)
                Child.hc = Mid(ChildDevRef, 1, 1)
                Child.dc = Mid(ChildDevRef, 2)
                If dvParent.ZWave_Classes_Present Then Child.ZWave_Classes_Set_Array = dvParent.ZWave_Class_Array
                If dvParent.ZWave_Secure_Classes_Present Then Child.ZWave_Classes_Set_Array_Secure = dvParent.ZWave_Class_Array_Secure
                Child.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.SensorMultilevel
                ' Here the type is known before the reading, so it is set at creation instead of
                ' -1.
                Child.ZWave_SensorType = SensorType

                Child.zwave_MFG_ID = dvParent.zwave_MFG_ID
                Child.zwave_MFG_Prod_ID = dvParent.zwave_MFG_Prod_ID
                Child.zwave_MFG_Prod_Type = dvParent.zwave_MFG_Prod_Type

                If (gDebug And 64) = 64 Then
                    fDEBUG_ZW("==============================================================================================================================")
                    fDEBUG_ZW(" Child of " & Global_Utils.DeviceName(dvParent) & " Created, Ref=" & Child.ref.ToString)
                    fDEBUG_ZW("==============================================================================================================================")
                End If
            Else
                If Not Child Is Nothing Then
                    If dvParent.ZWave_Classes_Present Then Child.ZWave_Classes_Set_Array = dvParent.ZWave_Class_Array
                    If dvParent.ZWave_Secure_Classes_Present Then Child.ZWave_Classes_Set_Array_Secure = dvParent.ZWave_Class_Array_Secure
                    Child.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.SensorMultilevel
                    Child.zwave_MFG_ID = dvParent.zwave_MFG_ID
                    Child.zwave_MFG_Prod_ID = dvParent.zwave_MFG_Prod_ID
                    Child.zwave_MFG_Prod_Type = dvParent.zwave_MFG_Prod_Type
                End If
            End If

            If Child Is Nothing Then
                WriteMon("Error", "Creating new Z-Wave device, Parent=" & Global_Utils.DeviceName(dvParent) & ", Child to create=" & _
                         Zensys.ZWave.CommandClasses.Types.SensorMultilevel.ToString & ", Child was not created and is Nothing", "")
                Return
            End If

            If Not Child Is Nothing Then
                If Child.CustomStatus Is Nothing Then Child.CustomStatus = New CustomStatus
                If Child.CustomStatus.ItemStatus Is Nothing Then Child.CustomStatus.ItemStatus = New Collection
            End If

            If Not Child Is Nothing Then
                ' These fields are set on new and existing children alike. The type label is
                ' provisional and is replaced once the reading parses.
                Child.dev_type_string = "Z-Wave " & clsZwave.Get_Multilevel_Sensor_Type_String(SensorType)
                Child.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.SensorMultilevel
                Child.ZWave_CommandClass_Instance = Instance
                Child.ZWave_CommandClass_Version = CCVer

                Child.ZWave_SensorType = SensorType
                Child.misc = Child.misc Or 262144
                Child.misc = Child.misc And (Not 4096)
            End If

            Dim resp() As Byte = Nothing
            Try
                ' The reading below needs one scale, so the node is first asked which scales it
                ' supports for this type.
                resp = gZwave.Get_SensorMultilevel_SupportedScale_Real(dvParent.zwave_nodeid, CByte(SensorType), NoQueue, Instance)
            Catch ex As Exception
                resp = Nothing
            End Try
            If resp Is Nothing Then
                WriteMon("Z-Wave Error", "Failed to get the supported scale for sensor type " & SensorType.ToString & " of new child device for node " & dvParent.zwave_nodeid.ToString & " (" & Global_Utils.DeviceName(dvParent) & "). Error A", "")
                Exit Sub
            End If

            ' A usable reply needs at least four bytes: class, command, sensor type and the scale
            ' mask. Each failed check exits before the link is made, so a new child is never added
            ' and changes to an existing child are not saved.
            If resp.Length < 4 Then
                WriteMon("Z-Wave Error", "Failed to get the supported scale for sensor type " & SensorType.ToString & " of new child device for node " & dvParent.zwave_nodeid.ToString & " (" & Global_Utils.DeviceName(dvParent) & "). Error B", "")
                Exit Sub
            End If

            If resp.Length = 5 Then
                ' This check comes after the length test, because a five-byte ERROR reply would
                ' pass that test.
                If System.Text.Encoding.Default.GetString(resp) = "ERROR" Then
                    WriteMon("Z-Wave Error", "Failed to get the supported scale for sensor type " & SensorType.ToString & " of new child device for node " & dvParent.zwave_nodeid.ToString & " (" & Global_Utils.DeviceName(dvParent) & "). Error C", "")
                    Exit Sub
                End If
            End If

            ' The reply must echo the Multilevel Sensor class, the supported-scale report command
            ' and the requested type. Only a mismatch takes action.
            If resp(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL AndAlso resp(1) = ZW_Constants.ZW_CLASS_SENSOR_MULTILEVEL.SENSOR_MULTILEVEL_SUPPORTED_SCALE_REPORT AndAlso resp(2) = CByte(SensorType) Then
            Else
                WriteMon("Z-Wave Error", "Failed to get the supported scale for sensor type " & SensorType.ToString & " of new child device for node " & dvParent.zwave_nodeid.ToString & " (" & Global_Utils.DeviceName(dvParent) & "). Error D", "")
                Exit Sub
            End If

            ' The low four bits of byte 3 are a bitmask of supported scales. The lowest set bit is
            ' used. For example, &H23 gives scale 0.
            Dim ScaleMask As Byte = CByte(resp(3) And 15)
            ' A mask of 0 sets no bit, so scale 0 is kept. A byte &H0C has bits 2 and 3 set and
            ' gives scale 2.
            Dim Scale As Byte = 0
            For b As Byte = 0 To 3
                If (ScaleMask And (1 << b)) <> 0 Then Scale = b : Exit For
            Next
            If Not Child Is Nothing Then Child.ZWave_SensorScale = Scale

            Try
                ' Reads one value for this exact type and scale. An exception exits before the
                ' child is linked or saved.
                resp = gZwave.Get_Sensor_Multilevel_Real(dvParent.zwave_nodeid, clsZwave.eWaitOrNot.Wait, NoQueue, Instance, CCVer, CByte(SensorType), Scale)
            Catch ex As Exception
                WriteMon("Error", "Exception creating Sensor Multilevel child device of " & Global_Utils.DeviceName(dvParent) & ": " & ex.Message, "")
                Exit Sub
            End Try

            ' Linked once both reads have been sent, so an early exit above leaves no link to a
            ' child that was never added.
            Associate_Devices(dvParent, Child)

            Dim Scale2 As Double = 0
            Dim SenseType As Integer = -1
            Dim Units As String = ""
            Dim StartNewTemperature As ZW_Constants.ZW_Multilevel_Sensor_Type = 255

            ' Unlike the first routine, this one passes the parent to the parser. A reported type
            ' that differs from the requested one is only warned about, and the child takes the
            ' reported type.
            If gZwave.Handle_Sensor_Multilevel_Report(resp, Scale2, SenseType, Units, StartNewTemperature, dvParent) Then
                If SensorType <> StartNewTemperature Then
                    WriteMon("Z-Wave Warning", "Sensor multilevel report for " & Global_Utils.DeviceName(Child) & " resulted in a detected sensor type different from the device's. (" & SensorType.ToString & "/" & StartNewTemperature.ToString & ")", "")
                End If
                Dim SensorString As String = nm
                Child.ZWave_SensorType = StartNewTemperature
                Dim Sensor_Type_String As String = clsZwave.Get_Multilevel_Sensor_Type_String(StartNewTemperature)
                ' An empty type string becomes Unknown, so parent Porch gives Porch Unknown.
                If String.IsNullOrEmpty(Sensor_Type_String) Then Sensor_Type_String = "Unknown"
                If String.IsNullOrEmpty(nm) Then
                    nm = Sensor_Type_String
                Else
                    nm = nm & " " & Sensor_Type_String
                End If

                If Not Child Is Nothing Then Child.dev_type_string = "Z-Wave Multilevel Sensor " & Sensor_Type_String

                Child.status_support = True
                SetDevString(Child.hc, Child.dc, "", False)

            Else

                WriteMon("Warning", "Device " & Global_Utils.DeviceName(dvParent) & " Multilevel Sensor Report was not received - the child device will NOT be configured properly.", "")
                ' A failed report still leaves the child with type 0 and status support on. Its
                ' name is the parent's name with Multilevel Sensor Unknown appended.
                Child.ZWave_SensorType = 0
                Dim Sensor_Type_String As String = "Multilevel Sensor Unknown"
                If String.IsNullOrEmpty(nm) Then
                    nm = Sensor_Type_String
                Else
                    nm = nm & " " & Sensor_Type_String
                End If
                Child.status_support = True
            End If

            If Instance > 0 Then nm = nm & " Inst " & Instance.ToString

            ' Only a new child receives the computed name and misc bit 16. An existing child's
            ' name is left as it is.
            If NewDeviceNeedsToBeAdded Then
                Child.Name = nm
                Child.misc = Child.misc Or 16
            End If

            If NewDeviceNeedsToBeAdded Then
                Try
                    DV_Request(Global_Enums.DeviceList_Request.Add_Device, Child)
                Catch ex As Exception
                    WriteMon("Error", "Exception saving new device " & Global_Utils.DeviceName(Child) & ": " & ex.Message, "")
                End Try
            End If
            Try
                SaveConfigItem(Global_Enums.DBSaveWhat.Devices, Child, False, Child.ref)
            Catch ex As Exception
                WriteMon("Error", "Exception saving device(new) " & Global_Utils.DeviceName(Child) & ": " & ex.Message, "")
            End Try

            Try
                SaveConfigItem(Global_Enums.DBSaveWhat.Devices, dvParent, False, dvParent.ref)
            Catch ex As Exception
            End Try

            ' Reached only when no earlier exit or exception occurred, after both saves.
            SetLocationsList()

        Catch ex As Exception
        End Try

    End Sub

#End Region

End Module
