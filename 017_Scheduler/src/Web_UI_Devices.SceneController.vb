' Builds the HTML form section for configuring one Z-Wave scene controller button, appending table
' rows to the caller's StringBuilder. The button is shown either as a named scene, picked from the
' global scene list, or as a manual scene parsed from the device's ZWave_Scene_Manual string. That
' string holds a scene number, a ramp rate and a comma list of per-node entries, and each node
' entry becomes a row with a command dropdown, a delay box and a remove button. Row shading
' alternates through the module-level iTR flag, so the rows the caller writes next continue the
' pattern. Any exception is logged to the monitor and leaves st holding whatever was appended
' before it.
Option Strict Off
Option Explicit On

Imports System.Web

Partial Module Web_UI_Devices
    ''' <summary>
    ''' dv is read for its scene fields and is also changed: null scene strings become "" and
    ''' ZWave_Scene_Is_Manual is forced True when no named scenes exist. current_parm_val is
    ''' overwritten with the dropdown index chosen for the last node row rendered, and the caller
    ''' sees that value through ByRef. post_error is not read or set here.
    ''' </summary>
    Public Sub ModDevice_ZWave_SceneController(ByRef dv As Classes.DeviceClass, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean)


        Try

            st.Append("<tr>")
            st.Append(HTML_StartCell("tableheader", 4, 3))

            st.Append("<b>Show/Configure Scenes for button " & dv.zwave_scene_button.ToString & "</b>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            ' The hidden scene_button field carries the button number in the submitted form, so
            ' the posted values can be tied to this button.
            st.Append(AddHidden("scene_button", dv.zwave_scene_button.ToString))

            ' Parse values from ZWave_Scene_Manual
            ' Layout:
            ' scene number:ramp_rate:node1-control-delay-ns_flag,node2-control-delay-ns_flag,...

            Dim cs() As String = Split(dv.ZWave_Scene_Manual, ":")
            Dim xx As Integer
            ' The split fields are cs(0) scene number, cs(1) ramp rate and cs(2) node list. For
            ' example, "5:0:12-99-0-0,14-255-3-1" gives scene 5, ramp rate 0 and two node entries.
            ' Nothing entries are replaced with "" so the later Trim and Val calls have a string
            ' to work on.
            For xx = 0 To cs.Length - 1
                If cs(xx) Is Nothing Then cs(xx) = ""
            Next

            Dim gotscene As Boolean
            Dim zs As clsZWScene

            ' Watch for the edit named scene instead of manual
            gotscene = False
            If dv.ZWave_Scene_Named Is Nothing Then dv.ZWave_Scene_Named = ""
            If dv.ZWave_Scene_Manual Is Nothing Then dv.ZWave_Scene_Manual = ""

            ' gotscene ends up True only when the device is not in manual mode, has a non-blank
            ' scene name, and that name resolves to a scene object. Every other case falls back to
            ' the manual layout.
            If dv.ZWave_Scene_Is_Manual = True Then
                gotscene = False
            Else
                gotscene = True
            End If
            If gotscene Then
                If dv.ZWave_Scene_Named.Trim <> "" Then
                    zs = Nothing
                    ' A failed lookup is treated the same as a missing scene, so an exception here
                    ' switches the page to the manual layout rather than aborting the whole
                    ' section.
                    Try
                        zs = GetZWaveScene(dv.ZWave_Scene_Named)
                    Catch ex As Exception
                        zs = Nothing
                    End Try

                    If zs Is Nothing Then
                        gotscene = False
                    Else
                        gotscene = True
                    End If
                Else
                    gotscene = False
                End If
            End If

            ' sel_scene_num first holds the selected index of the scene name dropdown. It is
            ' reused later in the manual branch as the selected ramp rate index.
            Dim sel_scene_num As Integer
            sel_scene_num = 0
            st.Append("<tr>")
            st.Append(HTML_StartCell("tablecelleven", 1, 0))
            ' An unchecked checkbox posts no value at all, so this hidden field records the
            ' setting as it was when the page was built, and the submitted form carries both the
            ' old and the new state.
            st.Append(AddHidden("NoHSZWaveBefore", gNoHSZWave.ToString))
            st.Append(FormCheckBox("No&nbsp;BravoBex&nbsp;Interface", "NoHSZWave", "True", gNoHSZWave))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecelleven", 3, 2))
            st.Append("<br>" & vbCrLf & vbCrLf)
            st.Append("Check the box to the left, if you do not want BravoBex to receive Z-Wave status messages" & _
                    " from devices and controllers.  You might do this if you have a very large network and wish to reduce" & _
                    " Z-Wave traffic and routing, or if you are using BravoBex to configure Z-Wave in a second home where " & _
                    "BravoBex will not be left running all the time." & vbCrLf)
            st.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

            st.Append("</td>")

            st.Append("</tr>" & vbCrLf)

            st.Append("<tr>")
            st.Append(HTML_StartCell("", 1, 0))
            st.Append(FormLinkButton("/mnzs", "Manage Z-Wave Scenes"))
            st.Append("</td>")
            st.Append(HTML_StartCell("", 3, 2))
            st.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
            st.Append("Click the button to the left to create, change, or delete named " & _
                    "Z-Wave scenes which can be used in multiple areas of BravoBex and with multiple " & _
                    "device scene buttons in your home.")
            st.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

            st.Append("</td>")

            st.Append("</tr>" & vbCrLf)

            st.Append("<tr>")

            ' trclass(iTR) picks the row style class. iTR is flipped between 0 and 1 with Xor 1
            ' after each row group to alternate the shading.
            st.Append(HTML_StartCell(trclass(iTR), 1, 0))
            st.Append("Scene:&nbsp;Manual&nbsp;or&nbsp;Scene&nbsp;Name")
            st.Append("</td>")

            st.Append(HTML_StartCell(trclass(iTR), 2, 2))

            ' set the defaults for the scene type dropdown list
            Dim i() As Global_Enums.pair
            ' go through each scene that exists, to fill the dropdown list
            If Global_Lists.ZWaveScenesSL.Count = 0 Then
                ' With no named scenes, the dropdown offers only the manual entry. The device's
                ' manual flag is set on the dv object itself, so the rest of the method and the
                ' caller both see manual mode.
                ReDim i(0)
                With i(0)
                    .Name = "Manually configure scene here"
                    .Value = "0"
                End With
                dv.ZWave_Scene_Is_Manual = True
            Else
                ' ReDim to Count gives Count+1 slots: slot 0 is the manual entry and scene xx goes
                ' in slot xx+1. For example, with three scenes, a device named scene that matches
                ' the scene at index 1 (matched trimmed and case-insensitive) gives sel_scene_num
                ' 2. A Nothing entry leaves its slot unfilled.
                ReDim i(Global_Lists.ZWaveScenesSL.Count)
                With i(0)
                    .Name = "Manually configure scene here"
                    .Value = "0"
                End With
                For xx = 0 To Global_Lists.ZWaveScenesSL.Count - 1
                    zs = Global_Lists.ZWaveScenesSL.GetByIndex(xx)
                    If Not zs Is Nothing Then
                        With i(xx + 1)
                            .Name = zs.SceneName.Trim
                            .Value = zs.SceneName.Trim
                        End With
                        If gotscene Then
                            If zs.SceneName.Trim.ToLower = dv.ZWave_Scene_Named.Trim.ToLower Then sel_scene_num = xx + 1
                        End If
                    End If
                Next
                ' The manual flag always wins over a name match, so the dropdown shows the manual
                ' entry whenever the device is in manual mode.
                If dv.ZWave_Scene_Is_Manual = True Then
                    sel_scene_num = 0
                End If
            End If

            st.Append(FormDropDown("", "scene_name", i, i.Length, sel_scene_num, True))

            st.Append("</td>")

            st.Append(HTML_StartCell(trclass(iTR), 1, 0))
            Dim scene_number As Integer
            scene_number = 0

            ' In a named scene, only the scene number is edited here, in a saved_scene_number
            ' dropdown built from the IDs that FreeSceneList returns.
            If gotscene Then
                zs = GetZWaveScene(dv.ZWave_Scene_Named)
                If zs Is Nothing Then
                    st.Append("Scene Number: Named Scene Not Found")
                Else
                    st.Append("Scene Number: ")
                    Dim scene_free_list() As Integer = FreeSceneList()
                    If scene_free_list Is Nothing Then
                        ReDim i(0)
                        With i(0)
                            .Name = "No Free Scene IDs"
                            .Value = "Nothing Available"
                        End With
                        st.Append(FormDropDown("", "saved_scene_number", i, i.Length))
                    Else

                        Dim dup_scene As Boolean
                        Dim zz As Integer
                        Dim set_scene_num As Integer
                        ' -1 marks "no number assigned". It fails both the free-list match and the
                        ' 1..255 range test below.
                        set_scene_num = -1
                        If dv.ZWave_Scene_Number > 0 Then
                            set_scene_num = dv.ZWave_Scene_Number
                        End If

                        ' Now values for managed scenes only
                        dup_scene = False
                        ' This looks for the device's current number inside the free list. The
                        ' GoTo leaves the loop at the first hit.
                        For zz = 0 To scene_free_list.Length - 1
                            If scene_free_list(zz) = set_scene_num Then
                                dup_scene = True
                                GoTo skip_loop
                            End If
                        Next
skip_loop:

                        Dim yy As Integer
                        ' If the current number is already in the free list, or lies outside
                        ' 1..255, the dropdown is just the free list. Otherwise the current number
                        ' is prepended at index 0 as "(Current)" and yy=1 shifts the free IDs up
                        ' by one. Example: free {3,4,7} with current 5 gives {5 (Current),3,4,7},
                        ' and index 0 is selected.
                        If (dup_scene) Or (set_scene_num < 1) Or (set_scene_num > 255) Then
                            yy = 0
                            ReDim i(scene_free_list.Length - 1)
                        Else
                            ReDim i(scene_free_list.Length)
                            i(0).Name = set_scene_num.ToString & " (Current)"
                            i(0).Value = set_scene_num.ToString
                            yy = 1
                        End If
                        For zz = 0 To scene_free_list.Length - 1
                            ' This match is what sets the selected index. Example: free {3,4,7}
                            ' with current 4 gives {3,4 (Current),7} and scene_number 1. The > 0
                            ' test keeps the -1 marker from matching.
                            If set_scene_num > 0 And scene_free_list(zz) = set_scene_num Then
                                i(zz + yy).Name = scene_free_list(zz).ToString & " (Current)"
                                scene_number = zz + yy
                            Else
                                i(zz + yy).Name = scene_free_list(zz).ToString
                            End If

                            i(zz + yy).Value = scene_free_list(zz).ToString
                        Next
                        ' scene_number is the index of the current number when it is in the free
                        ' list, else 0, so the first entry is selected. That is the current
                        ' number when one was prepended.
                        st.Append(FormDropDown("", "saved_scene_number", i, i.Length, scene_number))

                    End If
                End If
            Else
                ' In the manual case the number cell stays blank, because the manual layout below
                ' renders its own scene number row.
                st.Append("&nbsp;")

            End If

            st.Append("</td>")

            st.Append("</tr>" & vbCrLf)

            ' The named layout ends with its save and test buttons here. The manual layout emits
            ' the same two buttons further down, after its node table.
            If gotscene Then
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 4))
                st.Append(FormButton("save_sceneinfo", "Save Scene Changes"))
                st.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                st.Append(FormButton("test_scene", "Save and Test Scene"))
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            Else
                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                st.Append("Scene number")
                st.Append("</td>")


                st.Append(HTML_StartCell(trclass(iTR), 1, 2))

                Dim ssn As Integer
                ssn = 0
                Try
                    ' Val gives 0 for an empty or non-numeric field, so ssn 0 means no scene
                    ' number has been saved yet. That value decides below whether the node table
                    ' is shown.
                    ssn = Val(cs(0))
                Catch ex As Exception
                    ssn = 0
                End Try

                Dim scene_list() As Integer = FreeSceneList()
                Dim snum As Integer
                ' With no free list, all IDs 1..255 are offered and index ssn-1 is selected. For
                ' example, ssn 5 selects index 4, which reads "5". An ssn outside 1..255 selects
                ' index 0, which reads "1".
                If scene_list Is Nothing Then
                    ReDim i(254)
                    For snum = 1 To 255
                        i(snum - 1).Name = snum.ToString
                        i(snum - 1).Value = snum
                    Next
                    scene_number = 0
                    If ssn >= 1 And ssn <= 255 Then scene_number = ssn - 1
                Else
                    ' With a free list and a saved number, the saved number is prepended as
                    ' "(Current)" and selected at index 0, and the free IDs follow from index 1.
                    ' With no saved number, the free list alone is shown and its first ID is
                    ' preselected.
                    If ssn > 0 Then
                        ReDim i(scene_list.Length)
                        i(0).Name = ssn.ToString & " (Current)"
                        i(0).Value = ssn.ToString
                        scene_number = 0
                        For snum = 0 To scene_list.Length - 1
                            i(snum + 1).Name = scene_list(snum).ToString
                            i(snum + 1).Value = i(snum + 1).Name
                        Next
                    Else
                        ReDim i(scene_list.Length - 1)
                        For snum = 0 To scene_list.Length - 1
                            i(snum).Name = scene_list(snum).ToString
                            i(snum).Value = i(snum).Name
                        Next
                        scene_number = 0
                    End If
                End If

                st.Append(FormDropDown("", "scene_number", i, i.Length, scene_number))

                st.Append("</td>")

                st.Append(HTML_StartCell("", 2, 1))
                st.Append("</td>")

                st.Append("</tr>" & vbCrLf)
                iTR = iTR Xor 1

                st.Append("<tr>")
                st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                st.Append("Scene level ramp rate")
                st.Append("</td>")

                st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                ' The array index equals the ramp value, so the stored value selects its own entry
                ' directly. 0 is Instant, 1-127 are seconds, 128-254 are (value-127) minutes, and
                ' 255 is Device Default. For example, a stored 130 selects "3 Minutes".
                ReDim i(256)
                i(0).Name = "Instant"
                i(0).Value = 0
                For snum = 1 To 127
                    i(snum).Name = snum.ToString & " Seconds"
                    i(snum).Value = snum
                Next
                For snum = 128 To 254
                    i(snum).Name = (snum - 127).ToString & " Minutes"
                    i(snum).Value = snum
                Next
                i(255).Name = "Device Default"
                i(255).Value = 255
                Try
                    ' When the manual string has fewer than two fields, cs(1) is out of range. The
                    ' exception is caught and the selection falls back to Instant.
                    sel_scene_num = Val(cs(1).Trim)
                Catch ex As Exception
                    sel_scene_num = 0
                End Try

                st.Append(FormDropDown("", "scene_ramp_rate", i, 256, sel_scene_num))

                st.Append("</td>")

                st.Append(HTML_StartCell("", 2))
                st.Append("</td>")

                st.Append("</tr>" & vbCrLf)
                iTR = iTR Xor 1

                ' Create a tale of scene levels and delays
                ' Each level pair line is the node ID, the zwave control level (on, off, or 1-99), 
                ' the delay for that node control

                If ssn > 0 Then
                    st.Append("<tr>")
                    st.Append(HTML_StartCell("tableheader", 1, 0))
                    st.Append("<i><b>Device&nbsp;Name : Node&nbsp;ID</b></i>")
                    st.Append("</td>")
                    st.Append(HTML_StartCell("tableheader", 1, 0))

                    st.Append("<i><b>Command</b></i>")
                    st.Append("</td>")

                    st.Append(HTML_StartCell("tableheader", 1, 0))
                    st.Append("<i><b>*Delay (seconds)</b></i>")
                    st.Append("</td>")
                    st.Append(HTML_StartCell("tableheader", 1, 0))
                    st.Append("<i><b>Remove/Add</b></i>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                    Dim gScene() As String = Nothing

                    ' cs(2) exists only when the manual string has at least three colon-separated
                    ' fields. Without it, gScene stays Nothing, no node rows are drawn, and the
                    ' add-device filter below skips its duplicate check.
                    If UBound(cs) >= 2 Then
                        gScene = Split(cs(2), ",")
                        For xx = 0 To gScene.Length - 1
                            If gScene(xx) Is Nothing Then gScene(xx) = ""
                        Next

                        Dim ss() As String

                        For xx = 0 To gScene.Length - 1
                            If gScene(xx) <> "" Then
                                ' Each entry splits into node ID, control value, delay and a
                                ' non-scene flag. For example, "14-255-3-1" means node 14, control
                                ' 255, delay 3, and a flag of 1 that adds "(ns)" after the name.
                                ss = Split(gScene(xx), "-")
                                If ss.Length > 0 Then
                                    Dim zy As Integer
                                    For zy = 0 To ss.Length - 1
                                        If ss(zy) Is Nothing Then ss(zy) = ""
                                    Next
                                End If

                                ' Test for BravoBex ID
                                If CInt(Val(ss(0))) = gZwave.zwave1.NodeID Then
                                    ' this is BravoBex fake node ID for send ON when triggered
                                    If gNoHSZWave = False Then Continue For
                                End If

                                ' The row is started here for entries that pass the local-node
                                ' check above. Entries naming the local interface node reach this
                                ' point only when gNoHSZWave is True.
                                st.Append("<tr>")
                                st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                                Dim dvc2 As Classes.DeviceClass
                                dvc2 = Nothing
                                If CInt(Val(ss(0))) = gZwave.zwave1.NodeID Then
                                    st.Append("BravoBex")
                                Else
                                    ' A node ID with no matching device is skipped through
                                    ' Continue For, so no command, delay or remove controls are
                                    ' written for it.
                                    dvc2 = ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(Val(ss(0)))
                                    If Not dvc2 Is Nothing Then
                                        st.Append(Global_Utils.DeviceName(dvc2) & ":" & ss(0).Trim)
                                        If ss(3).Trim = "1" Then
                                            st.Append(" (ns)")
                                        End If
                                    Else
                                        Continue For
                                    End If
                                End If
                                st.Append("</td>")
                                If CInt(Val(ss(0))) = gZwave.zwave1.NodeID Then
                                    st.Append(HTML_StartCell(trclass(iTR), 1, 2))

                                    st.Append("<i>Always send an ON to BravoBex</i>&nbsp;&nbsp;")

                                    st.Append("</td>")

                                    st.Append(HTML_StartCell(trclass(iTR), 1, 1))
                                    st.Append("</td>")
                                    st.Append(HTML_StartCell(trclass(iTR), 1, 2))

                                    ' The local node row has no editable controls. Its control
                                    ' value (255) and delay (0) go through hidden fields, so the
                                    ' entry is still posted under the same field names the other
                                    ' rows use.
                                    st.Append(AddHidden("scene_control:" & gZwave.zwave1.NodeID.ToString, "255"))
                                    st.Append(AddHidden("scene_delay:" & ss(0).Trim, "0"))
                                    st.Append(FormButton("remove_device_from_scene:" & gZwave.zwave1.NodeID.ToString, "Remove", "", "", "formbuttonfixed"))
                                    st.Append("</td>")
                                    st.Append("</tr>" & vbCrLf)
                                Else
                                    ' Dimmer dropdown layout: index 0 is On (99), index 1 is Off
                                    ' (0), indexes 2-99 are 1-98%, and index 100 is 255. Stored
                                    ' values map back to an index as "99"→0, "0"→1, "255"→100, and
                                    ' any other n→n+1. For example, "50" gives index 51, which
                                    ' reads "50%".
                                    If dvc2.can_dim = True Then
                                        ReDim i(100)
                                        i(0).Name = "On"
                                        i(0).Value = 99
                                        i(1).Name = "Off"
                                        i(1).Value = 0
                                        For snum = 1 To 98
                                            i(snum + 1).Name = snum.ToString & "%"
                                            i(snum + 1).Value = snum
                                        Next
                                        i(100).Name = "255"
                                        i(100).Value = "255"
                                        If ss(1).Trim = "0" Then
                                            current_parm_val = 1
                                        ElseIf ss(1).Trim = "255" Then
                                            current_parm_val = 100
                                        ElseIf ss(1).Trim = "99" Then
                                            current_parm_val = 0
                                        Else
                                            current_parm_val = CInt(Val(ss(1).Trim)) + 1
                                        End If
                                        st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                                        st.Append(FormDropDown("", "scene_control:" & ss(0).ToString, i, i.Length, current_parm_val))
                                        ' The warning text is added only when the stored value is
                                        ' the special 255.
                                        If current_parm_val = 100 Then st.Append("&nbsp;*&nbsp;255&nbsp;is&nbsp;a&nbsp;special value for dimmers not supported by all devices.")

                                        st.Append("</td>")
                                        st.Append(HTML_StartCell(trclass(iTR), 1, 2))

                                        ' Each node gets its own delay box, named with the node ID
                                        ' and prefilled from the entry's third field.
                                        st.Append(FormTextBox("", "scene_delay:" & ss(0).Trim, ss(2).Trim, 5))
                                        st.Append("</td>")
                                        st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                                        st.Append(FormButton("remove_device_from_scene:" & dvc2.zwave_nodeid.ToString, "Remove", "", "", "formbuttonfixed"))
                                        st.Append("</td>")


                                        st.Append("</tr>" & vbCrLf)
                                    Else
                                        ' For non-dimming devices, a stored 255 selects On (index
                                        ' 0) and any other value selects Off (index 1). The count
                                        ' of 2 limits the dropdown to those two entries.
                                        If ss(1).Trim = "255" Then
                                            current_parm_val = 0
                                        Else
                                            current_parm_val = 1
                                        End If
                                        ReDim i(2)
                                        i(0).Name = "On"
                                        i(0).Value = "255"
                                        i(1).Name = "Off"
                                        i(1).Value = "0"

                                        st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                                        st.Append(FormDropDown("", "scene_control:" & ss(0).ToString, i, 2, current_parm_val))
                                        st.Append("</td>")
                                        st.Append(HTML_StartCell(trclass(iTR), 1, 2))

                                        st.Append(FormTextBox("", "scene_delay:" & ss(0).Trim, ss(2).Trim, 5))
                                        st.Append("</td>")
                                        st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                                        st.Append(FormButton("remove_device_from_scene:" & dvc2.zwave_nodeid.ToString, "Remove", "", "", "formbuttonfixed"))
                                        st.Append("</td>")


                                        st.Append("</tr>" & vbCrLf)
                                    End If
                                End If
                            End If
                        Next
                    End If
                    iTR = iTR Xor 1
                    ' The note about delays is shown only when gNoHSZWave is set, the same setting
                    ' that allows the local node in the list.
                    If gNoHSZWave Then
                        st.Append("<tr>")
                        st.Append(HTML_StartCell("", 2, 1))
                        st.Append("&nbsp;")
                        st.Append("</td>")
                        st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                        st.Append("*Delays are honored if scene is triggered by BravoBex only<br>" & _
                            "BravoBex must be added to the device list if using delays")
                        st.Append("</td>")
                        st.Append(HTML_StartCell("", 1, 1))
                        st.Append("&nbsp;")
                        st.Append("</td>")
                        st.Append("</tr>" & vbCrLf)
                        iTR = iTR Xor 1

                    End If

                    st.Append("<tr>")

                    st.Append(HTML_StartCell("", 4))
                    st.Append("<hr noshade>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)


                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 1, 0))
                    st.Append("Add a Device to control")
                    st.Append("</td>")

                    Dim ae As clsDeviceEnumeration
                    Dim dv2 As Classes.DeviceClass
                    Dim stc As New SortedList
                    Dim x As Integer
                    Dim y As Integer


                    ' Every device is enumerated to build the "Add a Device" candidate list.
                    ' Nothing entries and push devices are skipped, and among Z-Wave devices only
                    ' listening nodes are kept.
                    ae = CType(DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator), clsDeviceEnumeration)
                    Do While Not ae.Finished
                        dv2 = ae.GetNext

                        If dv2 Is Nothing Then Continue Do
                        With dv2
                            If (.misc And Global_Enums.Enum_Misc.Device_Push) <> 0 Then Continue Do
                            If (.misc And Global_Enums.Enum_Misc.Z_Wave) Then
                                If gZwave.zwave1.IsListening(.zwave_nodeid) = False Then
                                    Continue Do
                                End If
                                ' These tests drop controller-type nodes and specific manufacturer
                                ' and product combinations before the command class test below.
                                If .zwave_MFG_ID < CInt(1) And .zwave_MFG_Prod_ID = CInt(0) And .zwave_MFG_Prod_Type = CInt(0) And .ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.Mark) Then Continue Do
                                If .zwave_MFG_ID = CInt(26) And .zwave_MFG_Prod_Type = CInt(21314) Then Continue Do
                                If .zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then Continue Do
                                If .zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Then Continue Do
                                ' A candidate must support Basic or Scene Activation, or meet one
                                ' of the other listed conditions, to be offered.
                                If .ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.Basic) Or _
                                .ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SceneActivation) Or (dv.zwave_MFG_ID = CInt(26) And dv.zwave_MFG_Prod_Type = CInt(22349)) Or AlwaysAllowNonSceneDevices = True Then
                                    Dim already_exist As Boolean
                                    already_exist = False
                                    ' Nodes already in this scene's node list are left out of the
                                    ' add dropdown. An entry's first dash field is compared with
                                    ' the device's node ID.
                                    If Not gScene Is Nothing Then
                                        For y = 0 To gScene.Length - 1
                                            Dim ts() As String
                                            ts = Split(gScene(y), "-")
                                            If ts.Length > 0 Then
                                                Dim xut As Integer
                                                For xut = 0 To ts.Length - 1
                                                    If ts(xut) Is Nothing Then ts(xut) = ""
                                                Next
                                            End If
                                            If CInt(Val(ts(0).Trim)) = .zwave_nodeid Then already_exist = True : Exit For
                                        Next
                                    End If
                                    If already_exist = False Then
                                        Dim ns As New NodeStuff
                                        ns.NName = DeviceName(dv2)
                                        ns.NNum = .zwave_nodeid.ToString
                                        Try
                                            ' The SortedList is keyed by device name, so
                                            ' candidates appear in alphabetical order. A duplicate
                                            ' name makes Add throw, and the entry is then retried
                                            ' with "_<ref>" appended to keep the key unique.
                                            stc.Add(ns.NName, ns)
                                        Catch ex As Exception
                                            stc.Add(ns.NName & "_" & .ref.ToString, ns)
                                        End Try

                                    End If
                                End If
                            End If
                        End With
                    Loop

                    st.Append(HTML_StartCell(trclass(iTR), 2, 2))

                    Dim offset As Integer
                    offset = 0
                    ' When gNoHSZWave is set, the local interface node is listed first, followed
                    ' by one entry per remote interface, and offset counts these leading entries.
                    ' For example, with two remotes, the devices start at index 3.
                    If gNoHSZWave Then
                        If gZwaveRemoteCol.Count > 0 Then
                            ReDim i(stc.Count + 1 + gZwaveRemoteCol.Count)
                            i(0).Name = "BravoBex"
                            i(0).Value = gZwave.zwave1.NodeID.ToString
                            offset = 1
                            Dim ia As Integer
                            ia = 1
                            Dim zw As ZwaveAPI
                            For Each zw In gZwaveRemoteCol
                                offset += 1
                                If zw.gFriendlyName Is Nothing Then zw.gFriendlyName = ""
                                ' A blank friendly name is replaced on the remote interface object
                                ' itself, so the "Remote Location <id>" label persists beyond this
                                ' page.
                                If zw.gFriendlyName.Trim = "" Then zw.gFriendlyName = "Remote Location " & zw.gRemoteIFID.ToString
                                ia += 1
                                i(offset - 1).Name = "BravoBex (" & zw.gFriendlyName & ")"
                                i(offset - 1).Value = zw.NodeID.ToString
                            Next
                        Else
                            ReDim i(stc.Count + 1)
                            i(0).Name = "BravoBex"
                            i(0).Value = gZwave.zwave1.NodeID.ToString
                            offset = 1
                        End If
                    Else
                        ReDim i(stc.Count)
                        offset = 0
                    End If
                    ' Devices are copied in sorted-key order, starting after the leading interface
                    ' entries.
                    For x = 0 To stc.Count - 1
                        Dim ns As NodeStuff = stc.GetByIndex(x)
                        If Not ns Is Nothing Then
                            With i(x + offset)
                                .Name = ns.NName
                                .Value = ns.NNum
                            End With
                        End If
                    Next


                    st.Append(FormDropDown("", "scene_add_device", i, i.Length))
                    st.Append("</td>")

                    st.Append(HTML_StartCell(trclass(iTR), 1, 2))
                    st.Append(FormButton("add_device_to_scene", "Add", "Add this device to the scene", "", "formbuttonfixed"))
                    st.Append("</td>")


                    st.Append("</tr>" & vbCrLf)

                    iTR = iTR Xor 1
                    st.Append("<tr>")
                    st.Append(HTML_StartCell(trclass(iTR), 1, 1))
                    st.Append("&nbsp;")
                    st.Append("</td>")
                    st.Append(HTML_StartCell(trclass(iTR), 1, 1))


                    ' The text beside this button warns that loading from the devices overwrites
                    ' the stored command values for every node in the scene.
                    st.Append(FormButton("reload_sceneinfo", "Load Scene From Devices"))
                    st.Append("</td>")
                    st.Append(HTML_StartCell(trclass(iTR), 2, 2))
                    st.Append("Loading scene information from the devices will change the command (dim level or on/off)")
                    st.Append(" for all of the devices that are in the scene, to their currently set levels.")
                    st.Append("&nbsp;&nbsp;This will OVER WRITE your current values.")
                    st.Append("</td>")

                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1
                Else   ' scene number is not yet setup

                    st.Append("<tr>")
                    st.Append(HTML_StartCell("", 4, 2))
                    st.Append("<br>" & vbCrLf & "<b>")
                    st.Append("Choose 'Save Scene Changes' to set a scene ID, then devices may be added to " & _
                        "the scene.")
                    st.Append("</b><br>" & vbCrLf)
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                End If

                ' These manual-mode save and test buttons are shown whether or not a scene number
                ' has been saved. Saving is how a first scene number gets assigned.
                st.Append("<tr>")
                st.Append(HTML_StartCell("", 4, 2))
                st.Append(FormButton("save_sceneinfo", "Save Scene Changes"))
                st.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                st.Append(FormButton("test_scene", "Save and Test Scene"))
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append("<tr>")
                st.Append(HTML_StartCell("", 4, 0))

                ' The non-scene-device note applies only to controllers with this manufacturer and
                ' product type pair.
                If dv.zwave_MFG_ID = 26 And dv.zwave_MFG_Prod_Type = 22349 Then
                    st.Append("<br>" & HTML_StartFont("#FF0000"))
                    st.Append("Note:</font> If the scene contains any non-scene capable devices (as denoted with (ns)), please set device to the scene state you desire before clicking the Retrieve button. Otherwise device levels will be incorrect.<br>")
                End If
                st.Append("<br>" & "<b>" & HTML_StartFont("#000080") & "Tips for setting up scenes:</font></b>")
                st.Append("<br>- To have a button send a command to BravoBex when pressed, select ""Manually configure here"" then click Save Scene. BravoBex will be added to the scene.")
                st.Append("<br>- For BravoBex to trigger specific scene buttons being pressed, make sure you select a scene number of 1 or greater.")
                st.Append("<br>- If selecting a scene number of ""On/Off Only"" the button simply sends ON and OFF commands to associated devices, the dim level is not used, and BravoBex will not be able to detect individual button presses in this mode.")
                st.Append("<br>- The delay parameter is not programmed into the device and is used only if the scene is triggered by a BravoBex event, or the ON button is pressed on the status page.")
                st.Append("<br>- Setting the action dim level to ON will cause the lights in the scene to go to their default, or currently set level.")

                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

        Catch ex As Exception
            ' The error message goes to the monitor log. The rows appended before the failure stay
            ' in st, so the caller receives a partial section.
            WriteMon("Error", "Exception in Z-Wave Scene Controller Config (" & Erl() & "): " & ex.Message)
        End Try

    End Sub


End Module
