' Reads and changes the Z-Wave association setup of a device and reads its manufacturer data, all
' on the partial clsZwave class. Association Get frames (class 0x85) check whether this
' controller, or a registered remote interface, appears in a group. Groupings Get frames learn how
' many groups a device has, and a group walk records which groups exist. Every query either goes
' through the command queue (zwCmdQ and SendRawBytes) or, when the caller already holds the lock
' on the queue thread, straight to SendRawBytesLocal. Results are written back into the
' DeviceClass: zwave_max_groups, the recorded group list and zwave_remote_id.
#If DEBUG Then
#Const IS_DEBUG = True
#Else
#Const IS_DEBUG = False
#End If
Imports System.IO.Ports
Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Lifetime
Imports INI_Support
Imports System.Web.HttpUtility
Imports System.Text.RegularExpressions
Imports Scheduler.Classes
Imports BravoBexAPI
Imports Zensys.ZWave.CommandClasses
Imports Zensys.Util
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums

Partial Public Class clsZwave
    Inherits MarshalByRefObject


#Region "Library Variables"
    ' Friend zwCmdQ As Queue  ' declared in clsZwave.vb
    ' Public zwave1 As ZwaveAPI  ' declared in clsZwave.vb
#End Region

#Region "Library Constants"
    ' Number of nodes in group
    ' Private Const MAX_NODES_IN_GROUP As Integer = 64  ' declared in clsZwave.SwitchAllAlarm.vb
    ' Private Const SWITCHED_ON As Integer = 255  ' declared in clsZwave.vb

#End Region

    ''' <summary>
    ''' This is True only while Get_Assoc_Group_Node_Limits walks a device's groups.
    ''' </summary>
    ' Public PollingSuspended As Boolean  ' declared in clsZwave.vb

#Region "Z-Wave Device Association Info"
    ''' <summary>
    ''' Returns True only when the device reports this controller's node ID in the given group. The
    ''' controller is the registered remote if dv.zwave_remote_id is still valid, otherwise the
    ''' local zwave1 node. As a side effect it adds the group to the device's recorded group list or
    ''' removes it from that list.
    ''' </summary>
    Public Function Get_BravoBex_Association(ByRef dv As DeviceClass, group As Integer, Optional no_queue As Boolean = False) As Boolean

        ' Issue command to get the associations
        Dim data(5) As Byte
        Dim CommandResult As Boolean
        Dim b() As Byte = Nothing
        Dim AS_String As String = ""

        ' Association Get: class 0x85, command 0x02, group number. Only these three bytes are
        ' sent, because the length passed is 3. CByte throws if group is outside 0–255.
        data(0) = &H85
        data(1) = &H2
        data(2) = CByte(group)

        If dv Is Nothing Then Return False
        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return False

        'check if it is a remote or not 

        Dim outsideremoteid As Integer

        CommandResult = False
        ' A stored remote ID that no longer matches any ZwaveAPI in gZwaveRemoteCol is reset to 0
        ' on the device, so this call falls back to the local controller. The reset also affects
        ' later calls.
        If dv.zwave_remote_id > 0 Then
            If gZwaveRemoteCol.Count > 0 Then
                For Each folksbuggles As ZwaveAPI In gZwaveRemoteCol
                    If folksbuggles Is Nothing = False Then
                        If folksbuggles.NodeID = dv.zwave_remote_id Then
                            CommandResult = True
                            Exit For
                        End If
                    End If
                Next
                If CommandResult = False Then
                    dv.zwave_remote_id = 0
                End If
            Else
                dv.zwave_remote_id = 0
            End If
        End If
        If dv.zwave_remote_id > 0 Then
            outsideremoteid = dv.zwave_remote_id

            'Alright we do have a remote 
        Else
            outsideremoteid = zwave1.NodeID
        End If

        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return False   '05/03/2006

        If NodeExists(dv.zwave_nodeid) = False Then
            Return False
        End If

        Try
            CommandResult = True

            ' On the queued path CommandResult stays True, so only a Nothing reply counts as
            ' failure there. On the direct path the Boolean result of SendRawBytesLocal also
            ' counts.
            If no_queue Then 'already has lock and is on queue thread
                CommandResult = SendRawBytesLocal(b, dv.zwave_nodeid, data, 3, True, 133, New Byte() {3, CByte(group)}, ZWSecureTrans.Undefined)
            Else
                b = SendRawBytes(dv.zwave_nodeid, data, 3, True, 133, New Byte() {3, CByte(group)}, ZWSecureTrans.Undefined)
            End If

            If CommandResult = False Or b Is Nothing Then
                Return False
            End If

            ' The send helpers can return the bytes of the text "ERROR" instead of a frame, so the
            ' reply is decoded as text to detect that.
            AS_String = System.Text.Encoding.Default.GetString(b)
            If AS_String = "ERROR" Then
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW("ERROR returned to Get BravoBex Association")
                End If
                Return False
            End If
        Catch ex As Exception
            ' An exception leaves b as Nothing, so the null-response branch below logs it and
            ' returns False.
            b = Nothing
        End Try

        If b Is Nothing Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("ERROR Get BravoBex Association returned null response.")
            End If
            Return False
        ElseIf (b.Length - 1) < 5 Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("ERROR Get BravoBex Association returned short response.")
            End If
            Return False
        ElseIf b(1) <> &H3 Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("ERROR Get BravoBex Association returned " & Hex(b(1)) & " response.")
            End If
            Return False
        ElseIf b(2) <> group Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("ERROR Get BravoBex Association returned data for wrong group (" & b(2).ToString & ").")
            End If
            Return False
        End If

        ' For this one manufacturer/product-type/product-ID combination, group 1 is always dropped
        ' from the recorded groups and reported as not associated, whatever the reply holds.
        If dv.zwave_MFG_ID = &H1 And dv.zwave_MFG_Prod_Type = &H444D And dv.zwave_MFG_Prod_ID = &H3036 Then
            If group = 1 Then
                dv.ZWave_Assoc_Groups_Remove_Group(group)
                Return False
            End If
        End If

        ' Byte 3 is the group's maximum node count. A group that can hold no nodes is removed from
        ' the device's list; any other group is recorded.
        If b(3) < 1 Then
            dv.ZWave_Assoc_Groups_Remove_Group(group)
            Return False
        Else
            dv.ZWave_Assoc_Groups_Add_Group(group)
        End If

        Dim Association_String As String = ""

        ' Builds a dash-separated hex dump of the whole reply, used only for the debug log below.
        If b.Length > 0 Then
            For i As Integer = 0 To b.Length - 1
                If Association_String.Trim = "" Then
                    Association_String = Hex(b(i))
                Else
                    Association_String &= "-" & Hex(b(i))
                End If
            Next
        End If

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW("====> ASSOCIATION REPORT RESPONSE: " & Association_String)
        End If


        ' Node IDs start at byte 5. For example, with reply 85-03-01-05-00-01 and a local
        ' controller at node 1, b(5)=1 matches and the function returns True.
        For i As Integer = 5 To b.Length - 1
            If b(i) = outsideremoteid Then
                Return True
            End If
        Next

        Return False


    End Function
    ''' <summary>
    ''' Same query as Get_BravoBex_Association, but returns which known controllers are in the
    ''' group. {-1} means a failed query, invalid device, or a group that holds no nodes. {0} means
    ''' no controller is associated, or it is the special-cased product's group 1. Otherwise the
    ''' array lists the matching controller node IDs.
    ''' </summary>
    Public Function Get_BravoBex_Association_Nodes(ByRef dv As DeviceClass, group As Integer, Optional no_queue As Boolean = False) As Integer()

        ' Issue command to get the associations
        Dim data(5) As Byte
        Dim CommandResult As Boolean
        Dim b() As Byte = Nothing
        Dim AS_String As String = ""

        Dim e As List(Of Integer)

        ' One-element array reused as the error/empty result; its single value is switched from -1
        ' to 0 only for the "no controller found" cases.
        Dim gen_error(0) As Integer
        data(0) = &H85
        data(1) = &H2
        data(2) = CByte(group)
        gen_error(0) = -1

        If dv Is Nothing Then Return gen_error
        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return gen_error

        If NodeExists(dv.zwave_nodeid) = False Then
            Return gen_error
        End If
        'check if it is a remote or not 

        Dim outsideremoteid As Integer

        CommandResult = False
        ' Same remote validation as in Get_BravoBex_Association. Here its lasting effect is
        ' clearing a stale dv.zwave_remote_id.
        If dv.zwave_remote_id > 0 Then
            If gZwaveRemoteCol.Count > 0 Then
                For Each folksbuggles As ZwaveAPI In gZwaveRemoteCol
                    If folksbuggles Is Nothing = False Then
                        If folksbuggles.NodeID = dv.zwave_remote_id Then
                            CommandResult = True
                            Exit For
                        End If
                    End If
                Next
                If CommandResult = False Then
                    dv.zwave_remote_id = 0
                End If
            Else
                dv.zwave_remote_id = 0
            End If

        End If
        If dv.zwave_remote_id > 0 Then
            outsideremoteid = dv.zwave_remote_id

            'Alright we do have a remote 
        Else
            outsideremoteid = zwave1.NodeID
        End If
        Try
            CommandResult = True
            If no_queue Then 'already has lock and is on queue thread
                CommandResult = SendRawBytesLocal(b, dv.zwave_nodeid, data, 3, True, 133, New Byte() {3, CByte(group)}, ZWSecureTrans.Undefined)
            Else
                b = SendRawBytes(dv.zwave_nodeid, data, 3, True, 133, New Byte() {3, CByte(group)}, ZWSecureTrans.Undefined)
            End If
            If CommandResult = False Or b Is Nothing Then
                Return gen_error
            End If
            AS_String = System.Text.Encoding.Default.GetString(b)
            If AS_String = "ERROR" Then
                Return gen_error
            End If
        Catch ex As Exception
            b = Nothing
        End Try

        If b Is Nothing Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("ERROR Get BravoBex Association (Nodes) returned null response.")
            End If
            Return gen_error
        ElseIf (b.Length - 1) < 5 Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("ERROR Get BravoBex Association (Nodes) returned short response.")
            End If
            Return gen_error
        ElseIf b(1) <> &H3 Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("ERROR Get BravoBex Association (Nodes) returned " & Hex(b(1)) & " response.")
            End If
            Return gen_error
        ElseIf b(2) <> group Then
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                fDEBUG_ZW("ERROR Get BravoBex Association (Nodes) returned data for wrong group (" & b(2).ToString & ").")
            End If
            Return gen_error
        End If

        If dv.zwave_MFG_ID = &H1 And dv.zwave_MFG_Prod_Type = &H444D And dv.zwave_MFG_Prod_ID = &H3036 Then
            If group = 1 Then
                dv.ZWave_Assoc_Groups_Remove_Group(group)
                gen_error(0) = 0
                Return gen_error
            End If
        End If

        ' gen_error still holds -1 here, so a zero-capacity group is reported like a failure
        ' rather than as empty.
        If b(3) < 1 Then
            dv.ZWave_Assoc_Groups_Remove_Group(group)
            Return gen_error
        End If

        dv.ZWave_Assoc_Groups_Add_Group(group)

        e = New List(Of Integer)

        ' Each node ID in the report is compared with the local controller and with every remote
        ' interface; every match is appended to the list.
        For i As Integer = 5 To b.Length - 1
            If b(i) = zwave1.NodeID Then
                e.Add(zwave1.NodeID)
            End If

            If gZwaveRemoteCol.Count > 0 Then
                For Each folksbuggles As ZwaveAPI In gZwaveRemoteCol
                    If folksbuggles Is Nothing = False Then
                        If folksbuggles.NodeID = b(i) Then
                            e.Add(folksbuggles.NodeID)
                        End If
                    End If
                Next
            End If
        Next

        If e.Count = 0 Then
            gen_error(0) = 0
            Return gen_error
        Else
            Return e.ToArray
        End If

    End Function

    ''' <summary>
    ''' Fills in the device's association group list. The group count is learned first if it is
    ''' unknown. Then each group is queried one by one, except for two device types whose groups are
    ''' set directly. Returns False only when no group count can be obtained.
    ''' </summary>
    Public Function Get_Assoc_Group_Node_Limits(ByRef dv As DeviceClass, NoQueue As Boolean) As Boolean
        If dv Is Nothing Then Return False
        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return False

        ' A zwave_max_groups of 0 means the count was never read. Get_Assoc_Groupings_Limit stores
        ' its result, or a fallback value, into that field.
        If dv.zwave_max_groups = 0 Then
            Call Get_Assoc_Groupings_Limit(dv, NoQueue)
        End If

        If dv.zwave_max_groups < 1 Then
            dv.ZWave_Assoc_Groups_SET_String = ""
            dv.ZWave_Got_Assoc_Group_Limits = False
            Return False
        End If

        ' The recorded group set is cleared before rebuilding, so groups the device no longer
        ' reports do not survive.
        dv.ZWave_Assoc_Groups_SET_String = ""

        Dim Assoc_Group_Limit_Str As String = ""

        Dim i As Integer = 1
        Dim failed_once As Boolean = False


        ' Groups for these two device types are recorded without querying the device.
        If IsCooperSceneController(dv) Then
            dv.ZWave_Assoc_Groups_Add_Group(1)
            dv.ZWave_Assoc_Groups_Add_Group(2)
            dv.ZWave_Assoc_Groups_Add_Group(3)
            dv.ZWave_Assoc_Groups_Add_Group(4)
            dv.ZWave_Assoc_Groups_Add_Group(5)
            dv.ZWave_Assoc_Groups_Add_Group(255)
        ElseIf gZwave.IsDanfossRETBZ(dv) Then
            dv.ZWave_Assoc_Groups_Add_Group(1)
        Else

            ' Set for the whole walk and cleared after the Try, so even an exception inside the
            ' loop leaves polling resumed.
            PollingSuspended = True

            Try
                Do

                    Assoc_Group_Limit_Str = Get_Association_String_Real(dv, i, NoQueue)
                    If Assoc_Group_Limit_Str Is Nothing Then
                        Assoc_Group_Limit_Str = ""
                    End If
                    If (Global_Vars.gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Associations for " & DeviceName(dv) & ", Group=" & i.ToString & ", List=" & Assoc_Group_Limit_Str)
                    ' Errors on groups other than 1 are tolerated once; the second one ends the
                    ' walk. On the first error with more than 250 groups, i is set to 254, so the
                    ' next pass queries 255. For example, with max_groups 255 and an error at
                    ' group 2, only group 255 is tried next. failed_once never resets, so any two
                    ' errors stop the walk.
                    If Assoc_Group_Limit_Str.Trim.ToUpper = "ERROR" And i <> 1 Then
                        If failed_once = True Then Exit Do
                        If dv.zwave_max_groups > 250 Then
                            i = 254
                            failed_once = True
                        Else
                            failed_once = True
                        End If
                    End If



                    i += 1
                Loop While i <= dv.zwave_max_groups

            Catch ex As Exception
            End Try

            PollingSuspended = False
        End If
        dv.ZWave_Got_Assoc_Group_Limits = True

        ' The group count is trimmed to the number of groups actually recorded. For example,
        ' max_groups 5 with 3 recorded groups becomes 3. An empty record leaves the count
        ' unchanged.
        If dv.zwave_max_groups <> dv.ZWave_Assoc_Groups_Count Then
            If dv.ZWave_Assoc_Groups_Count > 0 Then
                dv.zwave_max_groups = dv.ZWave_Assoc_Groups_Count
            End If
        End If


        Return True
    End Function

    ''' <summary>
    ''' Returns the device's association group count, or -1 when the device is Nothing, the device's
    ''' misc flags do not allow association report gets, or the node ID is invalid. It either runs
    ''' the query directly or queues it and blocks until the queue thread finishes it.
    ''' </summary>
    Public Function Get_Assoc_Groupings_Limit(ByRef dv As DeviceClass, NoQueue As Boolean) As Integer
        If dv Is Nothing Then Return -1

        If (dv.misc And EnumMisc.Allow_AssociationReportsGet) <> 0 Then
        Else
            Return -1
        End If

        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return -1
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            fDEBUG_ZW_RAW("Get_Assoc_Groupings_Limit, device: " & DeviceName(dv))
        End If

        ' The caller already holds the lock on the queue thread. Queuing here would wait on the
        ' caller's own thread, so the query runs inline.
        If NoQueue Then 'already has lock and is on queue thread
            Return Get_Assoc_Groupings_Limit_Real(dv)
        End If

        Dim o As New zwque_entry
        Try



            o.command_type = command_type_values.GET_ASSOCIATION_GROUPINGS_LIMIT
            o.nodeid = dv.zwave_nodeid

            o.wait = True

            o.dv = dv

            zwCmdQ.Enqueue(o)

            Dim stpw = New Stopwatch
            stpw.Start()

            ' Polls every 10 ms and pumps UI messages while waiting. After 120000 ms (two minutes)
            ' it stops waiting and returns whatever returned_level holds at that point.
            While o.completed = False
                Thread.Sleep(10)
                Application.DoEvents()

                If stpw.ElapsedMilliseconds >= 120000 Then
                    Exit While
                End If

            End While

            Return o.returned_level

        Catch ex As ThreadAbortException
            Return -1

        Catch ex As Exception
            WriteMon("Error", "Z-Wave Get_Assoc_Groupings_Limit failed, " & ex.Message, "")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Sends Association Groupings Get and stores the reported group count in dv.zwave_max_groups.
    ''' If the device gives no usable answer, it stores and returns a fixed count chosen by device
    ''' type. It never returns -1.
    ''' </summary>
    Private Function Get_Assoc_Groupings_Limit_Real(ByRef dv As DeviceClass) As Integer

        Dim data(1) As Byte

        ' Issue command to get the general associations
        data(0) = &H85
        ' Expects a reply of class 0x85, command 0x06, whose byte 2 is the number of groups.
        data(1) = &H5 '(Get the Max Association Groupings)

        Dim a As Byte() = Nothing

        Dim b As Integer = Nothing
        Dim failure As Boolean = False


        Dim a_string As String = ""
        Dim i As Integer = 0
        Try

            ' Failure is marked when the send returns False, the reply is Nothing, the reply is
            ' the five-byte text "ERROR", or an exception is thrown.
            If Not SendRawBytesLocal(a, dv.zwave_nodeid, data, data.Length, True, &H85, New Byte() {&H6}, ZWSecureTrans.Undefined) Then
                i = -1
            End If

            If a Is Nothing Then
                i = -1
            Else
                If a.Length = 5 And System.Text.Encoding.Default.GetString(a) = "ERROR" Then
                    i = -1
                End If
            End If
        Catch ex As Exception
            i = -1
        End Try

        If i = -1 Then failure = True
        If failure Then
        Else
            ' A reply shorter than three bytes, or one that reports zero groups, is also treated
            ' as a failure.
            If a.Length < 3 Then failure = True
            b = 0
            If Not failure Then b = a(2)
            If Not failure And b = 0 Then failure = True
            If Not failure Then

                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
                    fDEBUG_ZW("Device " & DeviceName(dv) & " number of association groups (" & b.ToString & ") obtained without an error.")
                End If
            End If
        End If
        ' Fallback counts: 5 for the Cooper scene controller (only when it is also a static
        ' controller), 1 for manufacturer 0x1A, 2 for manufacturer 0x3B, 1 for the Danfoss RETBZ,
        ' and 3 for any other device. Each is logged as a warning.
        If failure Then


            If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER And IsCooperSceneController(dv) Then
                WriteMon("Warning", "Device did not respond to max groups request, assuming 5 groups", "")
                dv.zwave_max_groups = 5
                Return 5
            ElseIf dv.zwave_MFG_ID = &H1A Then
                WriteMon("Warning", "Device did not respond to max groups request, assuming 1 group", "")
                dv.zwave_max_groups = 1
                Return 1
            ElseIf dv.zwave_MFG_ID = &H3B Then
                WriteMon("Warning", "Device did not respond to max groups request, assuming 2 groups", "")
                dv.zwave_max_groups = 2
                Return 2
            ElseIf gZwave.IsDanfossRETBZ(dv) Then
                WriteMon("Warning", "Device did not respond to max groups request, assuming 1 group", "")
                dv.zwave_max_groups = 1
                Return 1
            Else
                WriteMon("Warning", "Device did not respond to max groups request, assuming 3 groups", "")
                dv.zwave_max_groups = 3
                Return 3
            End If
        End If
        dv.zwave_max_groups = b
        Return b
    End Function

    ''' <summary>
    ''' Associates the device's group with this controller and returns a status string from
    ''' Set_Association_Add_SingleNode_Real, or a failure message. The device must list the
    ''' Associations command class.
    ''' </summary>
    Public Function Set_Association_Add_BravoBex(ByRef dv As DeviceClass, group As Integer, Optional no_queue As Boolean = False) As String
        Dim retval As String = ""
        Dim hid As Integer

        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then Return "Association Failed - invalid Node ID in " & DeviceName(dv)

        If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.clsAssociations) Then
        Else
            Return "Association Failed - " & DeviceName(dv) & " does not support Associations."
        End If

        ' Uses the stored remote ID as it is; unlike the Get functions, it does not check it
        ' against gZwaveRemoteCol.
        If dv.zwave_remote_id > 0 Then
            hid = dv.zwave_remote_id
        Else
            hid = zwave1.NodeID
        End If

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Association Add to BravoBex: Associating node " & dv.zwave_nodeid.ToString & ", with BravoBex interface at node " & hid.ToString)

        Try
            retval = Set_Association_Add_SingleNode_Real(dv.zwave_nodeid, hid, group, no_queue)
        Catch ex As Threading.ThreadAbortException
            ' A thread abort returns whatever retval held, which is empty unless the call had
            ' already returned.
            Return retval
        Catch ex As Exception
            retval = "Association failed. " & ex.Message
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Removes this controller from the device's group through the queued remove path. Returns
    ''' "ERROR" for a Nothing device or an invalid node.
    ''' </summary>
    Public Function Set_Association_Remove_BravoBex_Queued(ByVal dv1 As DeviceClass, ByVal group As Integer) As String


        Dim hid As Byte

        If dv1 Is Nothing Then Return "ERROR"
        If ZW_Constants.InvalidNode(dv1.zwave_nodeid) Then Return "ERROR"


        ' CByte requires the controller node ID to lie within 0–255, or it throws.
        If dv1.zwave_remote_id > 0 Then
            hid = CByte(dv1.zwave_remote_id)
        Else
            hid = CByte(zwave1.NodeID)
        End If

        Return Set_Association_Remove_Real_Queued(dv1.zwave_nodeid, group, hid)


    End Function

#End Region

#Region "Z-Wave Setup and Comm Port Configuration Functions"
    ''' <summary>
    ''' Sends Manufacturer Specific Get and expects class 0x72, command 0x05 in reply. It returns
    ''' the raw reply bytes, which may be the "ERROR" text, or the two-byte array {0,0} when there
    ''' is no reply or an exception occurs.
    ''' </summary>
    Friend Function Get_Manufacturer_ID_Real(ByVal node_id As Integer, ByVal NoQueue As Boolean) As Byte()

        WriteMon("Z-Wave", "Attempting to get manufacturer ID from device " & node_id.ToString & "...", "")

        Dim b() As Byte = Nothing

        Dim g_ManufacturerSpecificGetFrame() As Byte
        Dim u(1) As Byte


        Try

            g_ManufacturerSpecificGetFrame = FrameGenerator.Zw_ManufacturerSpecificGetFrame


            ' u has two elements, both 0; it serves as the "no answer" result.
            u(0) = 0

            ' On the direct path the Boolean send result is ignored; only whether b was filled
            ' matters.
            If NoQueue Then
                SendRawBytesLocal(b, node_id, g_ManufacturerSpecificGetFrame, g_ManufacturerSpecificGetFrame.Length, True, &H72, New Byte() {&H5}, ZWSecureTrans.Undefined)
            Else
                b = SendRawBytes(node_id, g_ManufacturerSpecificGetFrame, g_ManufacturerSpecificGetFrame.Length, True, &H72, New Byte() {&H5}, ZWSecureTrans.Undefined)
            End If
            If b Is Nothing Then
                Return u
            End If

        Catch ex As Exception
            Return u
        End Try
        Return b
    End Function
    ''' <summary>
    ''' Reports whether the node answered the queued Manufacturer Specific Get with a frame whose
    ''' first byte is the class 0x72.
    ''' </summary>
    Friend Function Get_Manufacturer_ID_Real(ByVal node_id As Integer) As Boolean

        Dim b As Byte() = Get_Manufacturer_ID_Real(node_id, False)
        If b Is Nothing Then Return False
        If b.Length = 5 Then
            If System.Text.Encoding.Default.GetString(b).ToUpper = "ERROR" Then Return False
        End If

        ' 114 is 0x72. The {0,0} fallback from the overload fails this test, because b(0)=0, so it
        ' is logged and returns False.
        If b(0) = 114 Then
            Return True
        Else
            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Return from Get_Manufacturer_ID for node " & node_id.ToString & " is " & ZwaveAPI.Debug_Frame(b))
            Return False
        End If
    End Function

#End Region

End Class
