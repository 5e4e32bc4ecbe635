' Finds the button child devices of a Z-Wave scene controller and reads each button's scene
' configuration into its ZWave_Scene_Manual string. The lookup helpers walk the device enumeration
' by Z-Wave node id and parse a parent's comma-separated AssociatedDevices list. They resolve each
' entry through Global_Lists.DeviceListSL using the key "K" plus the number.
' LoadSceneControllerInfo resolves the parent, picks its buttons with Find_Associated_Devices, and
' for each button reads the scene config, the association group and the level of each associated
' node. It then decides whether the button follows a saved scene or manual settings, and reports
' problems as a returned message rather than an exception.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Web
Imports System.Collections.Generic
Imports System.IO.Ports
Imports System.Management
Imports Zensys.ZWave

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region " Utility"
    ''' <summary>
    ''' Scans every device whose node id matches, not just the first, and returns the first
    ''' referenced device whose zwave_scene_button equals Button. For example, AssociatedDevices
    ''' "12, 15" is looked up as keys "K12" and "K15". Returns Nothing when no enumerator exists or
    ''' nothing matches.
    ''' </summary>
    Public Function Find_Associated_Button_Device(ByVal NodeID As Integer, ByVal Button As Integer) As Scheduler.Classes.DeviceClass

        Dim DV As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
        If DV Is Nothing Then Return Nothing

        Dim GotDV, d2 As Scheduler.Classes.DeviceClass
        GotDV = Nothing
        d2 = Nothing
        ' Because the loop keeps going after a node id match, a second device sharing the node id
        ' is also searched when the first one's references hold no matching button.
        Do Until DV.Finished
            GotDV = DV.GetNext
            If GotDV Is Nothing Then Continue Do
            If GotDV.zwave_nodeid <> NodeID Then Continue Do
            ' Normalising a missing list to "" writes back onto the device object itself, not just
            ' a local copy.
            If GotDV.AssociatedDevices Is Nothing Then GotDV.AssociatedDevices = ""
            If GotDV.AssociatedDevices.Trim <> "" Then
                Dim ss() As String = Split(GotDV.AssociatedDevices, ",")
                If Not ss Is Nothing Then
                    If ss.Length > 0 Then
                        Dim loopc As Integer
                        For loopc = 0 To ss.Length - 1
                            If ss(loopc) Is Nothing Then ss(loopc) = ""
                            If ss(loopc).Trim <> "" Then
                                ' Val reads leading digits, so " 12" gives 12 while "abc" gives 0;
                                ' zero and negative results are skipped below.
                                Dim tmp_id As Integer = Val(ss(loopc).Trim)
                                If tmp_id > 0 Then

                                    Dim dv2 As Scheduler.Classes.DeviceClass = Nothing
                                    Try
                                        ' Any exception from the keyed lookup is treated the same
                                        ' as a missing device, so a stale reference is skipped
                                        ' silently.
                                        dv2 = Global_Lists.DeviceListSL.Item("K" & tmp_id.ToString)
                                    Catch ex As Exception
                                        dv2 = Nothing
                                    End Try

                                    If Not dv2 Is Nothing Then
                                        ' The first referenced device in list order whose button
                                        ' number matches exactly wins; later duplicates are never
                                        ' seen.
                                        If dv2.zwave_scene_button = Button Then
                                            'found scene controller!
                                            Return dv2
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Loop

        Return Nothing
    End Function
    ''' <summary>
    ''' When GotDV is supplied, it is used directly and no search happens. Otherwise only the first
    ''' enumerated device with NodeID is used, unlike Find_Associated_Button_Device, which searches
    ''' them all. The result lists resolved references in list order and keeps duplicate references.
    ''' It is Nothing, never an empty array, when nothing resolves.
    ''' </summary>
    Public Shared Function Find_Associated_Devices(ByVal NodeID As Integer, Optional ByRef GotDV As Scheduler.Classes.DeviceClass = Nothing) As Scheduler.Classes.DeviceClass()
        Dim ret As New List(Of Scheduler.Classes.DeviceClass)

        Dim d As Scheduler.Classes.DeviceClass = Nothing
        Dim d2 As Scheduler.Classes.DeviceClass = Nothing

        If GotDV IsNot Nothing Then
            d = GotDV
            NodeID = GotDV.zwave_nodeid
        Else
            Dim FoundDV As Boolean = False
            Dim DV As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
            ' A missing enumerator or an unknown node id both yield Nothing, the same as "no
            ' associations".
            If DV Is Nothing Then Return Nothing
            Do Until DV.Finished
                d = DV.GetNext
                If d Is Nothing Then Continue Do
                If d.zwave_nodeid <> NodeID Then Continue Do
                FoundDV = True
                Exit Do
            Loop
            If Not FoundDV Then Return Nothing
        End If
        ' As in the button search, a Nothing list is replaced with "" on the device object itself.
        If d.AssociatedDevices Is Nothing Then d.AssociatedDevices = ""
        If d.AssociatedDevices.Trim <> "" Then
            Dim ss() As String = Split(d.AssociatedDevices, ",")
            If Not ss Is Nothing Then
                If ss.Length > 0 Then
                    Dim loopc As Integer
                    For loopc = 0 To ss.Length - 1
                        If ss(loopc) Is Nothing Then ss(loopc) = ""
                        If ss(loopc).Trim <> "" Then
                            Dim tmp_id As Integer = Val(ss(loopc).Trim)
                            If tmp_id > 0 Then

                                d2 = Nothing
                                Try
                                    d2 = Global_Lists.DeviceListSL.Item("K" & tmp_id.ToString)
                                Catch ex As Exception
                                    d2 = Nothing
                                End Try

                                If Not d2 Is Nothing Then
                                    ret.Add(d2)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' Callers must test for Nothing; an empty result is never returned as a zero-length array.
        If ret.Count > 0 Then
            Return ret.ToArray
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the first enumerated device that has both the ZWAVE and ZWAVE_CHILD bits in misc and
    ''' matches both the node id and the button id, or Nothing when none does.
    ''' </summary>
    Private Function GetZWaveSceneDevice(ByVal NodeID As Integer, ByVal ButtonID As Integer) As Scheduler.Classes.DeviceClass
        Dim retDv As Scheduler.Classes.DeviceClass = Nothing

        Dim ndv As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
        If Not ndv Is Nothing Then
            Do Until ndv.Finished
                retDv = ndv.GetNext
                If retDv Is Nothing Then Continue Do

                ' Each flag is tested separately, so a device with only one of the two bits set is
                ' skipped.
                If (retDv.misc And dvMISC.ZWAVE) = 0 Then Continue Do
                If (retDv.misc And dvMISC.ZWAVE_CHILD) = 0 Then Continue Do
                If retDv.zwave_nodeid = NodeID And retDv.zwave_scene_button = ButtonID Then Return retDv
            Loop
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Encodes with the platform default encoding and keeps only bytes 32 to 126. Control
    ''' characters are dropped, and so is any character whose encoding produces bytes of 127 or
    ''' above. For example, "A" + tab + "B" becomes "AB". Blank input returns "" early, but spaces
    ''' inside non-blank input survive because a space is byte 32.
    ''' </summary>
    Public Function FilterCharacters(ByVal sIn As String) As String
        If sIn Is Nothing Then sIn = ""
        If sIn.Trim = "" Then Return ""

        Dim strReturn As String = ""
        Dim bytStr() As Byte

        bytStr = System.Text.Encoding.Default.GetBytes(sIn)

        For loopc As Integer = 0 To bytStr.Length - 1
            If bytStr(loopc) > 31 And bytStr(loopc) < 127 Then
                ' Each kept byte is decoded on its own; for bytes 32 to 126 this yields the same
                ' single character.
                strReturn &= System.Text.Encoding.Default.GetString(bytStr, loopc, 1)
            End If
        Next

        Return strReturn
    End Function
#End Region

    ''' <summary>
    ''' Returns "" when every selected button was processed, otherwise a message. A controller or
    ''' association failure, or any exception, stops at once and leaves later buttons unprocessed. A
    ''' failed node read only sets the message and carries on. no_queue is passed to every device
    ''' read and also suppresses the Request_Node_Level fallback. A button above 0 restricts the
    ''' work to that one button.
    ''' </summary>
    Public Function LoadSceneControllerInfo(ByRef dvIN As Scheduler.Classes.DeviceClass, Optional ByVal no_queue As Boolean = False, Optional ByVal button As Integer = 0) As String

        Dim node_id As Integer = dvIN.zwave_nodeid
        Dim ret, queued_info As String
        ret = ""
        queued_info = ""

        Dim loopc As Integer

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim Parents() As Scheduler.Classes.DeviceClass
        Dim GotDevices() As Scheduler.Classes.DeviceClass = Nothing
        Dim GotDV As Scheduler.Classes.DeviceClass

        ' A button child is redirected to its parent controller. Under Option Strict Off, True is
        ' -1, so the And with the ZWAVE_CHILD mask is non-zero only when that bit is set.
        If IsSceneControllerButton(dvIN) And (dvIN.misc And dvMISC.ZWAVE_CHILD) Then
            dv = ZWave_Utils.Get_ZWave_Parent(dvIN)
            If dv Is Nothing Then
                Return "Could not find parent controller device for " & DeviceName(dvIN)
            End If
        Else
            dv = dvIN
        End If
        Parents = Nothing
        GotDevices = Nothing
        Try
            'Look through BravoBex's devices for button devices of the passed controller
            If dv.AssociatedDevices Is Nothing Then dv.AssociatedDevices = ""
            If dv.AssociatedDevices.Trim = "" Then
                Return "There are no button devices associated with this controller.(1)  Please Re-Sync the controller."
            End If
            ' Passing dv makes Find_Associated_Devices use this device directly instead of
            ' searching by node id.
            Parents = Find_Associated_Devices(dv.zwave_nodeid, dv)
            If Parents Is Nothing Then
                Return "There are no button devices associated with this controller.(2)  Please Re-Sync the controller."
            End If
            If Parents.Length < 1 Then
                Return "There are no button devices associated with this controller.(3)  Please Re-Sync the controller."
            End If

            ' Only the first SCENE_CONTROLLER_CONF child with the requested button is kept. If
            ' none matches, GotDevices stays Nothing and the call returns message (4).
            If button > 0 Then
                'Get the device for the button we want to load
                For loopc = 0 To Parents.Length - 1
                    If Parents(loopc).ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONF Then
                        If Parents(loopc).zwave_scene_button = button Then
                            ReDim GotDevices(0)
                            GotDevices(0) = Parents(loopc)
                            Exit For
                        End If
                    End If
                Next
            Else

                ' With button 0 every associated device is taken; the loop below filters out the
                ' ones that are not scene buttons.
                GotDevices = Parents
            End If
            If GotDevices Is Nothing Then
                Return "There are no button devices associated with this controller.(4)  Please Re-Sync the controller."
            End If
            If GotDevices.Length < 1 Then
                Return "There are no button devices associated with this controller.(5)  Please Re-Sync the controller."
            End If
            Dim loopb As Integer

            For loopb = 0 To GotDevices.Length - 1
                GotDV = GotDevices(loopb)
                If GotDV Is Nothing Then Continue For

                ' Only children that are flagged ZWAVE_CHILD and use SCENE_CONTROLLER_CONF are
                ' configured; other associated devices pass through untouched.
                If (GotDV.misc And dvMISC.ZWAVE_CHILD) = 0 Then
                    Continue For  'bypass devices that are not buttons
                End If
                If Not (GotDV.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONF) Then
                    Continue For  'bypass devices that not scene controller devices
                End If
                ' A scene button whose button id is 0 is logged and skipped, because every later
                ' read uses that id.
                If GotDV.zwave_scene_button = 0 AndAlso IsSceneControllerButton(GotDV) Then
                    WriteMon("Z-Wave Warning", "Device " & DeviceName(dv) & " child device " & DeviceName(GotDV) & " has a Z-Wave Scene Button ID that is zero - this device is invalid and needs to be re-created.", "")
                    Continue For
                End If

                If String.IsNullOrEmpty(GotDV.ZWave_Scene_Named) Then GotDV.ZWave_Scene_Named = ""
                ' A named scene with a number from 1 to 255 is checked against the saved scenes.
                ' When it is found, the button is marked non-manual and the device is not read at
                ' all. When it is not found, the button becomes manual and falls through. If no
                ' saved scenes exist, it also falls through but keeps its manual flag.
                If GotDV.ZWave_Scene_Named.Trim <> "" Then
                    'try to find this in the saved zwave scenes
                    If (GotDV.ZWave_Scene_Number > 0 And GotDV.ZWave_Scene_Number < 256) Then
                        If (Global_Lists.ZWaveScenesSL.Count = 0) Then
                            ' no zwave scenes set up - this is probably a longstanding preference
                            ' and not a good idea to change it
                        Else
                            ' try to find a matching zwave scene with this ID
                            Dim gotSC As clsZWScene = Nothing
                            Try
                                gotSC = GetZWaveScene(GotDV.ZWave_Scene_Named)
                            Catch ex As Exception
                                gotSC = Nothing
                            End Try
                            If Not gotSC Is Nothing Then
                                ' we have a matching zwave scene- set this to NOT manual
                                GotDV.ZWave_Scene_Is_Manual = False
                                WriteMon("Z-Wave", "Device " & DeviceName(GotDV) & ", button " & GotDV.zwave_scene_button.ToString & " is configured to use Saved Scene " & GotDV.ZWave_Scene_Named, "")
                                Continue For
                            Else
                                ' Didn't find a matching scene - set it manual and continue
                                GotDV.ZWave_Scene_Is_Manual = True
                                ' drop down into the manual processing below
                            End If
                        End If
                    End If
                End If
                ' make sure we don't overwrite custom field info
                ' we will compare the manual levels read from the device, with
                ' the manual data in the custom field.  If it is different, then
                ' we set the command queue to get the configuration from the device
                WriteMon("Z-Wave", "Getting scene configuration for device " & DeviceName(GotDV) & ", button " + GotDV.zwave_scene_button.ToString, "")

                'Before we change the scene settings it is important to get the
                'current devices for this scene and thier settings.
                ' and rebuild the ZWave_Scene_Manual info {sceneid:scenever:lvl1-lvl2-isdimmer...}
                If GotDV.ZWave_Scene_Manual Is Nothing Then GotDV.ZWave_Scene_Manual = ""
                ' queued_info holds the previous manual string. It is restored if the controller
                ' does not answer, and it is tested after the rebuild to choose the manual flag.
                queued_info = GotDV.ZWave_Scene_Manual

                Dim sBuf() As Byte
                sBuf = Get_Scene_Config_Real(GotDV, GotDV.zwave_scene_button, no_queue)

                ' Turning Nothing into a one-byte array lets the single length test cover both a
                ' missing reply and a short one. Bytes 3 and 4 are read later, so fewer than 6
                ' bytes aborts the whole call.
                If sBuf Is Nothing Then ReDim sBuf(0)
                If sBuf.Length < 6 Then
                    WriteMon("Warning", "Unable to contact controller to retrieve scene configuration", "")
                    GotDV.ZWave_Scene_Manual = queued_info
                    Return "Unable to contact controller to retrieve scene configuration"
                End If
                WriteMon("Z-Wave", "Getting scene associations for device " & DeviceName(dv) & ", button " + GotDV.zwave_scene_button.ToString, "")
                ' Associations are read from the parent controller, using the button id as the
                ' group. "ERROR" aborts before ZWave_Scene_Manual has been changed.
                Dim ctx As String = Get_Association_String_Real(dv, GotDV.zwave_scene_button, no_queue)
                If ctx = "ERROR" Then
                    WriteMon("Warning", "Device did not return enough information for scene configuration", "")
                    Return "Device did not return enough information for scene configuration"
                End If
                Dim sName As String = ""

                ' Each non-empty node id in ctx becomes "node-level-0-flag". The flag is 0 when
                ' the node answers scene actuator queries and 1 otherwise, and 255 marks an
                ' unknown level. For example, ctx "5,7," gives "5-99-0-0,7-50-0-1" when node 5
                ' reports 99 and node 7 has level 50. The trailing empty entry is skipped.
                Dim tmpa() As String = Split(ctx, ",")
                Dim FoundHS As Boolean = False
                Dim NodeID As Integer

                For ti As Integer = 0 To UBound(tmpa)
                    If tmpa(ti) <> "" Then
                        NodeID = Val(tmpa(ti))
                        If sName <> "" Then
                            sName = sName & ","
                        End If
                        sName = sName & tmpa(ti) & "-"
                        ' An associated node with no known device still gets an entry with level
                        ' 255, so the list keeps every association.
                        Dim dvl As Scheduler.Classes.DeviceClass = ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(Val(tmpa(ti)))
                        If dvl Is Nothing Then
                            sName = sName & "255-0-0"
                        Else
                            WriteMon("Z-Wave", "Getting scene setting for device " & DeviceName(dvl), "")
                            If NodeSupportsClass(dvl, Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
                                Dim sBuf2() As Byte
                                ' Byte 3 of the controller reply fills the scene-id position of
                                ' the manual string and is passed as the scene to query. Byte 3 of
                                ' the node's reply is taken as its level.
                                sBuf2 = Get_SceneDevice_Config_Real(dvl, sBuf(3), no_queue)
                                If sBuf2 Is Nothing Then
                                    WriteMon("Warning", "Unable to contact device " & DeviceName(dvl) & " to retrieve scene settings", "")
                                    ' The message is kept for the final return, but the loop
                                    ' continues so the remaining nodes and buttons still get
                                    ' entries.
                                    ret = "Unable to contact device " & DeviceName(dvl) & " to retrieve scene settings"
                                    sName = sName & "255-0-0"
                                Else
                                    sName = sName & sBuf2(3).ToString & "-0-0"
                                End If
                            ElseIf Not no_queue Then
                                Dim devlevel As Integer = Request_Node_Level(dvl, False)
                                If devlevel >= 0 Then
                                    sName = sName & devlevel.ToString & "-0-1"
                                Else
                                    sName = sName & "255-0-1"
                                End If
                            Else
                                sName = sName & "255-0-1"
                            End If
                        End If
                        ' The controller node is gZwave.zwave1.NodeID unless the parent has a
                        ' zwave_remote_id of 1 or more, in which case that id is used instead.
                        If dv.zwave_remote_id < 1 Then
                            If NodeID = gZwave.zwave1.NodeID Then FoundHS = True
                        Else
                            If NodeID = dv.zwave_remote_id Then FoundHS = True
                        End If
                    Else
                        NodeID = -1
                    End If
                Next
                ' Example: reply bytes 3 and 4 of 12 and 1, with the list above, give
                ' "12:1:5-99-0-0,7-50-0-1". This replaces any earlier value.
                GotDV.ZWave_Scene_Manual = sBuf(3).ToString & ":" & sBuf(4).ToString & ":" & sName

                ' The second scan compares trimmed text rather than Val results. If the controller
                ' node is still absent, it is added to the scene, and a failure there is only
                ' logged.
                If Not gNoHSZWave Then
                    'Read BravoBex info only if it is enabled
                    Dim tmpa2() As String = Split(ctx, ",")
                    For ti As Integer = 0 To UBound(tmpa2)
                        If dv.zwave_remote_id < 1 Then

                            If tmpa2(ti).Trim = gZwave.zwave1.NodeID.ToString Then
                                FoundHS = True
                                Exit For
                            End If
                        Else
                            If tmpa2(ti).Trim = dv.zwave_remote_id.ToString Then
                                FoundHS = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not FoundHS Then
                        'Add BravoBex to scene
                        Try
                            ZWave_Utils.Add_BravoBex_To_Scene(GotDV, dv)
                        Catch ex As Exception
                            WriteMon("Warning", "Exception loading scene controller scene - adding BravoBex to " & DeviceName(GotDV) & " failed: " & ex.Message, "")
                        End Try
                    End If
                End If
                ' The choice uses the previous manual string, not the one just built. An earlier
                ' "id:..." value with no scene name forces manual. A scene number from 1 to 255
                ' with a name follows the saved-scene lookup, and without a name the number is
                ' reset to 0 and the button made manual. Any other number leaves both fields as
                ' they were.
                If queued_info.Trim <> "" And queued_info.Contains(":") And GotDV.ZWave_Scene_Named.Trim = "" Then
                    ' We need to see if we had a scene ID earlier that should point to a ZWave_Scene_Number
                    ' OR at least be stored in zwave_scene_named if possible
                    ' this is here to deal with older setups, or for controllers that don't report specific scene numbers
                    GotDV.ZWave_Scene_Is_Manual = True
                ElseIf (GotDV.ZWave_Scene_Number > 0 And GotDV.ZWave_Scene_Number < 256) Then
                    If GotDV.ZWave_Scene_Named.Trim <> "" Then
                        ' try to find a scene by that name
                        If (Global_Lists.ZWaveScenesSL.Count = 0) Then
                            ' no zwave scenes set up - this is probably a longstanding preference
                            ' and not a good idea to change it
                        Else
                            ' try to find a matching zwave scene with this ID
                            Dim gotSC As clsZWScene = Nothing
                            Try
                                gotSC = GetZWaveScene(GotDV.ZWave_Scene_Named)
                            Catch ex As Exception
                                gotSC = Nothing
                            End Try
                            If Not gotSC Is Nothing Then
                                ' we have a matching zwave scene- set this to NOT manual
                                GotDV.ZWave_Scene_Is_Manual = False
                            Else

                                GotDV.ZWave_Scene_Is_Manual = True
                            End If
                        End If
                    Else
                        GotDV.ZWave_Scene_Number = 0 ' reset it
                        GotDV.ZWave_Scene_Is_Manual = True
                    End If
                End If

            Next

        Catch ex As Exception
            WriteMon("Error", "LoadSceneControllerInfo error, " & Erl() & ": " & ex.Message & ", " & ex.Source, "")
            ' Any exception ends processing of all remaining buttons; the message is both logged
            ' and returned.
            Return "LoadSceneControllerInfo error, " & ex.Message

        End Try
        ' Either "" or the last node-contact failure recorded inside the association loop.
        Return ret
    End Function

End Class
