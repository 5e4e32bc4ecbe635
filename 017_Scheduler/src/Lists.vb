''' <summary>
''' Keeps program-wide collections as module fields and supplies two routines that clone an event or
''' a device into an object the caller already holds. CopyEventClass copies each field of the event
''' and gives the copy a new evref from GenEvRef. It rebuilds the condition and action lists from
''' new objects tagged with that evref, and installs both lists only once they are complete.
''' CopyDeviceClass copies device fields under On Error Resume Next, giving the copy a new ref from
''' GenDevRef and its own CustomStatus item collection. Neither routine creates des, so a caller
''' must construct it first.
''' </summary>
Module Lists

    Public UserList As New HSCollections.HSCollection
    Public DeviceTypes As New Collection

    Public DeviceListSL As New HSCollections.HSCollection
    Public DeviceListSort As New Collection
    ''' <summary>
    ''' Built when the module's fields are initialized and handed hsiface as it stands at that
    ''' moment, so whatever hsiface holds then is what this device receives.
    ''' </summary>
    Public DummyDV As New Classes.DeviceClass(hsiface)
    Public EventListSL As New HSCollections.HSCollection
    Public ZWaveScenesSL As New HSCollections.HSCollection

    Public TVTimerList As New Collection

    ''' <summary>
    ''' Copies field by field, so a member added to EventClass stays at its default in the copy
    ''' until a matching line is added below.
    ''' </summary>
    Public Sub CopyEventClass(ByRef des As Classes.EventClass, ByRef src As Classes.EventClass)
        ' Both lists are built here and assigned to des only at the end, so an exception inside
        ' either loop leaves des holding its earlier lists while its scalar fields may already be
        ' overwritten.
        Dim cclst As New ArrayListSync
        Dim aclst As New Collection
        Dim cc As Classes.EventConditionClass
        Dim src_cc As Classes.EventConditionClass
        Dim ac As Classes.EventActionClass
        Dim src_ac As Classes.EventActionClass

        ' Any exception, including one from a Nothing des or src, lands in the Catch and is only
        ' logged; the caller gets no result telling it the copy is incomplete.
        Try
            ' GenEvRef runs before src is read, so it is called even when src is Nothing and the
            ' copy then fails on the next line.
            des.evref = GenEvRef()
            des.action_index = src.action_index
            des.action_plugin_index = src.action_plugin_index
            des.ev_date = src.ev_date
            des.ev_time = src.ev_time
            des.ev_trig_hc = src.ev_trig_hc
            des.ev_trig_dc = src.ev_trig_dc
            des.misc = src.misc
            des.Name = src.Name
            des.ev_abs_time = src.ev_abs_time
            des.ev_offset = src.ev_offset
            des.ev_days = src.ev_days
            des.ev_trig_func = src.ev_trig_func
            des.ev_offset_before = src.ev_offset_before
            des.popfrom = src.popfrom
            des.rec_secs = src.rec_secs
            des.rec_secs_tmp = src.rec_secs_tmp
            des.order = src.order
            des.vcmd = src.vcmd
            des.security_offset = src.security_offset
            des.irmatch = src.irmatch
            des.group = src.group
            des.phone_event = src.phone_event
            des.phone_line = src.phone_line
            des.misc2 = src.misc2
            des.dtmf = src.dtmf
            des.delete = src.delete
            des.time_handled = src.time_handled
            des.Speak_Hosts = src.Speak_Hosts
            des.rec_mins = src.rec_mins
            des.rec_last = src.rec_last
            des.pi_trig_name = src.pi_trig_name
            des.pi_trigger = src.pi_trigger
            des.pi_actions = src.pi_actions
            des.source_line = src.source_line
            des.last_trigger_time = src.last_trigger_time
            des.last_trigger_time_valid = src.last_trigger_time_valid
            des.retrigger_delay = src.retrigger_delay
            des.UserNote = src.UserNote
            des.IOMisc = src.IOMisc
            des.dev_value_time = src.dev_value_time


            ' With no source conditions des still gets an empty list, not Nothing, because cclst
            ' is assigned unconditionally after the loops.
            If Not src.ev_conditions Is Nothing Then

                Dim src_arr As ArrayList = src.ev_conditions.Synchronized

                ' The For Each converts each element to EventConditionClass; an element of another
                ' type throws and ends the copy through the Catch.
                For Each src_cc In src_arr
                    'create a new copy of the event condition
                    cc = New Classes.EventConditionClass
                    ' The copy's conditions point at des.evref rather than src_cc.evref, so they
                    ' belong to the new event, and because each is a new object, later edits to
                    ' them leave src's conditions untouched.
                    cc.evref = des.evref
                    cc.cond_order = src_cc.cond_order
                    cc.cond_type = src_cc.cond_type
                    cc.condition = src_cc.condition
                    cc.dev_ref = src_cc.dev_ref
                    cc.time = src_cc.time
                    cc.orindex = src_cc.orindex
                    cc.plugin = src_cc.plugin
                    cc.cond_parm1 = src_cc.cond_parm1
                    cc.cond_parm2 = src_cc.cond_parm2
                    cc.cond_parm3 = src_cc.cond_parm3
                    cc.cond_parm4 = src_cc.cond_parm4
                    cc.cond_value1 = src_cc.cond_value1
                    cc.cond_value2 = src_cc.cond_value2
                    cc.Save_String = src_cc.Save_String
                    cc.Temp_Flag = src_cc.Temp_Flag

                    ' cclst keeps src's order; cond_order and orindex are copied unchanged rather
                    ' than renumbered.
                    cclst.Add(cc)
                Next
            End If

            ' Actions are read straight from src.actions without the Synchronized step used for
            ' conditions; a missing list gives des an empty Collection.
            If Not src.actions Is Nothing Then
                For Each src_ac In src.actions
                    'create a new copy of the event action
                    ac = New Classes.EventActionClass
                    ' Retagged with the copy's evref, as the conditions are.
                    ac.evref = des.evref
                    ac.speaker_message = src_ac.speaker_message
                    ac.action_order = src_ac.action_order
                    ac.action_type = src_ac.action_type
                    ac.device_refs = src_ac.device_refs
                    ac.device_dimval = src_ac.device_dimval
                    ac.device_dimto = src_ac.device_dimto
                    ac.device_string = src_ac.device_string
                    ac.device_value = src_ac.device_value
                    ac.device_command = src_ac.device_command
                    ac.speak_string = src_ac.speak_string
                    ac.wave_file = src_ac.wave_file
                    ac.audio_host = src_ac.audio_host
                    ac.audio_wait = src_ac.audio_wait
                    ac.therm_heat_setpoint = src_ac.therm_heat_setpoint
                    ac.therm_cool_setpoint = src_ac.therm_cool_setpoint
                    ac.therm_mode = src_ac.therm_mode
                    ac.therm_action = src_ac.therm_action
                    ac.launch_application = src_ac.launch_application
                    ac.launch_application_params = src_ac.launch_application_params
                    ac.email_subject = src_ac.email_subject
                    ac.email_body = src_ac.email_body
                    ac.email_from = src_ac.email_from
                    ac.email_attachment = src_ac.email_attachment
                    ac.email_to = src_ac.email_to
                    ac.infrared = src_ac.infrared
                    ac.script = src_ac.script
                    ac.dial_connection_name = src_ac.dial_connection_name
                    ac.pi_actions = src_ac.pi_actions
                    ac.wait_minutes = src_ac.wait_minutes
                    ac.wait_seconds = src_ac.wait_seconds
                    ac.wait_ms = src_ac.wait_ms
                    ac.cancel_event_name = src_ac.cancel_event_name
                    ac.delay_hours = src_ac.delay_hours
                    ac.delay_minutes = src_ac.delay_minutes
                    ac.delay_seconds = src_ac.delay_seconds
                    ac.run_event_ref = src_ac.run_event_ref
                    ac.script_wait = src_ac.script_wait
                    ac.script_single_instance = src_ac.script_single_instance
                    ac.phone_action = src_ac.phone_action
                    ac.speak_to_phone = src_ac.speak_to_phone
                    ac.phone_ring_count = src_ac.phone_ring_count
                    ac.phone_greeting = src_ac.phone_greeting
                    ac.phone_dial_number = src_ac.phone_dial_number
                    ac.phone_dial_speak = src_ac.phone_dial_speak
                    ac.phone_ring_timeout = src_ac.phone_ring_timeout
                    ac.phone_ring_speak = src_ac.phone_ring_speak
                    ac.phone_ring_on_time = src_ac.phone_ring_on_time
                    ac.phone_ring_off_time = src_ac.phone_ring_off_time
                    ac.phone_line_number = src_ac.phone_line_number
                    ac.zwave_action_int = src_ac.zwave_action_int
                    ac.zwave_action_ref = src_ac.zwave_action_ref
                    ac.zwave_action_string = src_ac.zwave_action_string
                    ac.zwave_action_subtype = src_ac.zwave_action_subtype
                    ' Collection.Add appends, so the copy's actions follow src's iteration order
                    ' and keep their action_order values as they were.
                    aclst.Add(ac)
                Next
            End If

            ' These assignments replace whatever lists des held; the old list objects are dropped
            ' from des, not emptied.
            des.ev_conditions = cclst
            des.actions = aclst

        Catch ex As Exception
            ' Only the exception message is logged, without the event's name, so the log does not
            ' show which event failed to copy.
            Scheduler.WriteMon("Warning", "Error in CopyEventClass: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills an existing des like CopyEventClass but has no Try block; errors are handled by On
    ''' Error Resume Next instead, so nothing is logged and a partly copied des looks the same to
    ''' the caller as a complete one.
    ''' </summary>
    Public Sub CopyDeviceClass(ByRef des As Classes.DeviceClass, ByRef src As Classes.DeviceClass)

        Dim src_item As ItemStatus
        Dim des_item As ItemStatus

        ' From here on a statement that raises an error is skipped and the next one runs, so no
        ' failure leaves the method.
        On Error Resume Next
        des.zwave_remote_id = src.zwave_remote_id
        des.AssociatedDevices = src.AssociatedDevices
        des.can_dim = src.can_dim
        des.dc = src.dc
        des.hc = src.hc
        des.location = src.location
        des.location2 = src.location2
        des.Name = src.Name
        ' The copy takes a new reference from GenDevRef rather than src.ref, so it is a distinct
        ' device rather than an alias of src.
        des.ref = GenDevRef()
        des.status_support = src.status_support
        des.dev_type_string = src.dev_type_string
        des.misc = src.misc
        des.sldim = src.sldim
        des.iomisc = src.iomisc
        des.iotype = src.iotype
        des.buttons = src.buttons
        des.values = src.values
        des.interface = src.interface
        des.ui_action = src.ui_action
        des.supports_cool_setpoint = src.supports_cool_setpoint

        ' A fresh CustomStatus and item Collection are made before the loop so Add has a target
        ' and the copied items never land in src's collection.
        des.CustomStatus = New Classes.CustomStatus
        des.CustomStatus.ItemStatus = New Collection
        des.UserNote = src.UserNote

            ' Each ItemStatus is rebuilt as a new object carrying seven fields, image through
            ' Unique, in src's order; any other ItemStatus member keeps its default in the copy.
            For Each src_item In src.CustomStatus.ItemStatus
                des_item = New ItemStatus
                des_item.image = src_item.image
                des_item.ir_column = src_item.ir_column
                des_item.ir_row = src_item.ir_row
                des_item.ircommand = src_item.ircommand
                des_item.label = src_item.label
                des_item.value = src_item.value
                des_item.Unique = src_item.Unique
                des.CustomStatus.ItemStatus.Add(des_item)
            Next
            des.graphics = src.graphics
            des.SortCode = src.SortCode
            des.SortString = src.SortString
            des.SortTime = src.SortTime
            des.tag1 = src.tag1
            des.tag = src.tag
            des.time_off = src.time_off
            des.time_on = src.time_on
            des.zwave_MFG_ID = src.zwave_MFG_ID
            des.zwave_MFG_Prod_ID = src.zwave_MFG_Prod_ID
            des.zwave_MFG_Prod_Type = src.zwave_MFG_Prod_Type
            ' The source members read here are ZWave_Class_Array and ZWave_Class_Array_Secure,
            ' whose names differ from the Set members they fill.
            des.ZWave_Classes_Set_Array = src.ZWave_Class_Array
            des.ZWave_Classes_Set_Array_Secure = src.ZWave_Class_Array_Secure
            des.zwave_nodeid = src.zwave_nodeid
            des.zwave_nodetype = src.zwave_nodetype
            des.zwave_pollrate = src.zwave_pollrate
            des.zwave_polltimer = src.zwave_polltimer
            des.zwave_scene_button = src.zwave_scene_button
            des.ZWave_Scene_Manual = src.ZWave_Scene_Manual
            des.ZWave_Scene_Named = src.ZWave_Scene_Named
            des.ZWave_Scene_Number = src.ZWave_Scene_Number
            des.ZWave_Node_Version = src.ZWave_Node_Version
            des.ZWave_Assoc_Groups_Integer = src.ZWave_Assoc_Groups_Integer
            des.zwave_max_groups = src.zwave_max_groups
            des.ZWave_Assoc_Groups_Integer = src.ZWave_Assoc_Groups_Integer
            des.ZWave_Got_Assoc_Group_Limits = src.ZWave_Got_Assoc_Group_Limits
            des.ZWave_CommandClass = src.ZWave_CommandClass
            des.ZWave_CommandClass_Instance = src.ZWave_CommandClass_Instance
            des.ZWave_CommandClass_Version = src.ZWave_CommandClass_Version
            des.ZWave_SensorScale = src.ZWave_SensorScale
            des.ZWave_SensorType = src.ZWave_SensorType
            des.ZWave_SensorSubType = src.ZWave_SensorSubType
            des.ZWave_IsSecure = src.ZWave_IsSecure
            des.ZWave_Support_Bytes = src.ZWave_Support_Bytes
            des.ZWave_MeterSuppObj = src.ZWave_MeterSuppObj

    End Sub
End Module
