' Renders HTML audit text for the Z-Wave scene behind a scene-controller button and appends it to
' a caller-supplied StringBuilder. One routine reads a saved scene object and the other parses the
' button's manual scene string. Both decode the ramp rate the same way and check the scene ID
' against Global_Utils.FreeSceneList. Both start their text with ", Scene ID", so the caller must
' already have written the start of the line. Errors are written into the output as red lines
' rather than thrown. Option Strict Off lets Val results and IIf objects be assigned and
' concatenated without explicit conversion.
Option Strict Off
Option Explicit On

Imports Scheduler.Classes
Imports Scheduler.clsDeviceNumber

Imports Zensys.ZWave
Imports Zensys.ZWave.COM
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Exceptions
Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "ClassOnlyVariables"

#End Region

    ' Private Const SWITCHED_ON As Integer = 255  ' declared in clsZwave.vb
    ' Private Const SWITCHED_ON_FULL As Integer = 99  ' declared in clsZwave.vb


#Region "FormatStatus"

#Region "Sub-Routines for Display to UI"

    ''' <summary>
    ''' Renders a saved scene for one button. The guards run in a fixed order: a missing builder
    ''' returns silently, and a missing or non-scene-controller button or a missing scene writes one
    ''' red line and returns. Otherwise it writes the scene summary, then one "Scene Member" line
    ''' per entry, with an action for each entry whose device is found.
    ''' </summary>
    Friend Sub DisplaySavedScene_ForAudit(ByRef dvButton As DeviceClass, ByRef Scene As clsZWScene, ByRef bup As Text.StringBuilder)

        ' With no builder there is nowhere to write even an error, so the routine returns with no
        ' output.
        If (bup Is Nothing) Then
            Exit Sub
        End If

        If (dvButton Is Nothing) Then
            bup.Append("<br>" & vbCrLf)
            bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & HTML_StartFont("#FF0000") & " INVALID BUTTON DEVICE REFERENCE</font><br>" & vbCrLf & vbCrLf)
            Exit Sub
        End If

        If (IsSceneControllerButton(dvButton) = False) Then
            bup.Append("<br>" & vbCrLf)
            bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & HTML_StartFont("#FF0000") & " INVALID BUTTON DEVICE REFERENCE: " & DeviceName(dvButton) & "</font><br>" & vbCrLf & vbCrLf)
            Exit Sub
        End If

        If (Scene Is Nothing) Then
            bup.Append("<br>" & vbCrLf)
            bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & DeviceName(dvButton) & " button " & dvButton.zwave_scene_button.ToString & HTML_StartFont("#FF0000") & " Has an INVALID Saved Z-Wave Scene Object.</font><br>" & vbCrLf & vbCrLf)
            Exit Sub
        End If

        Dim zwSceneData As clsZWSceneData = Nothing
        Dim dvZWParent As DeviceClass = Nothing
        Dim hsDev As DeviceClass = Nothing
        Dim dvSceneName As String = ""
        Dim dvSceneRampRate As String = ""
        Dim ID As Integer


        ' A failed parent lookup is not fatal, because the parent is only needed for the BravoBex
        ' check below, which is skipped when it is Nothing.
        Try
            dvZWParent = Get_ZWave_Parent(dvButton)
        Catch ex As Exception
            dvZWParent = Nothing
        End Try

        ' The outer Try catches anything that escapes the inner blocks and turns it into a single
        ' red line.
        Try

            Try
                ' Ramp encoding: 0 is instant, 1-127 are seconds, 128-254 are minutes counted from
                ' 127 (130 gives "3 Minutes"), and 255 is the device default. Any other value
                ' leaves the text empty.
                If Scene.RampRate = 0 Then
                    dvSceneRampRate = "Instant"
                ElseIf Scene.RampRate >= 1 AndAlso Scene.RampRate <= 127 Then
                    dvSceneRampRate = Scene.RampRate.ToString & " Seconds"
                ElseIf Scene.RampRate >= 128 AndAlso Scene.RampRate <= 254 Then
                    Dim Minutes As Integer = Scene.RampRate - 127
                    dvSceneRampRate = Minutes.ToString & " Minutes"
                ElseIf Scene.RampRate = 255 Then
                    dvSceneRampRate = "Device Default"
                End If
            Catch exc As Exception
                dvSceneRampRate = "(Unknown Due to Error)"
            End Try

            Try
                ' The ID comes from AspireScene when the scene lives in the controller and from
                ' HomeScene otherwise. Only 1-255 is accepted; anything else leaves 0.
                Dim SceneID As Integer = 0
                If Scene.InController Then
                    If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then SceneID = Scene.AspireScene
                Else
                    If Scene.HomeScene > 0 And Scene.HomeScene < 256 Then SceneID = Scene.HomeScene
                End If
                Dim CurSceneOk As Boolean = False
                ' With no usable ID the scene is marked as available without consulting the free
                ' list, so the red "not programmed" note is shown for ID 0.
                If SceneID = 0 Then ' can't do anything with a home series scene
                    CurSceneOk = True
                Else
                    ' A linear search of the free list. A match means the ID is currently
                    ' unassigned. A Nothing list leaves the flag False, so no warning is shown.
                    Dim FreeSceneList() As Integer = Global_Utils.FreeSceneList()
                    If Not FreeSceneList Is Nothing Then
                        For i As Integer = 0 To FreeSceneList.Length - 1
                            If SceneID = FreeSceneList(i) Then
                                CurSceneOk = True
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' IIf evaluates both branches and returns Object. Here both branches are plain
                ' strings, so evaluating both is harmless.
                bup.Append(", Scene ID " & SceneID.ToString & IIf(Scene.InController, " (An Aspire Scene)", "") & IIf(CurSceneOk, HTML_StartFont("#FF0000") & " WHICH APPEARS TO BE AVAILABLE - NOT PROGRAMMED YET</font>", "") & ", with a Ramp Rate of " & dvSceneRampRate & ", and has these nodes in the scene: " & "<br>" & vbCrLf & vbCrLf)
            Catch exc As Exception
                bup.Append(HTML_StartFont("#FF0000") & " ENCOUNTERED AN ERROR GETTING SCENE INFORMATION</font><br>" & vbCrLf & vbCrLf)
            End Try

            hsDev = Nothing
            Try
                ' With no scene data array nothing is listed, not even the BravoBex line.
                If Not Scene.AllSceneData_Array Is Nothing Then

                    ' The BravoBex association for this button number on the parent is listed
                    ' first, ahead of the node entries.
                    If Not dvZWParent Is Nothing Then
                        If Global_Vars.gZWave.Get_BravoBex_Association(dvZWParent, dvButton.zwave_scene_button, True) Then
                            bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & HTML_StartFont("#008000") & "BravoBex</font><br>" & vbCrLf & vbCrLf)
                        End If
                    End If

                    ' Nothing entries are skipped without output, so the printed members can be
                    ' fewer than the array length.
                    For ID = 0 To Scene.AllSceneData_Array.Length - 1
                        zwSceneData = Scene.AllSceneData_Array(ID)
                        dvSceneName = ""
                        hsDev = Nothing
                        If Not zwSceneData Is Nothing Then
                            ' A positive dvRef is looked up in DeviceListSL under "K" plus the ref
                            ' (ref 42 gives "K42"). A failed lookup counts as a missing device. A
                            ' found device is green when its node ID matches the entry's node and
                            ' red when it differs, with both IDs shown.
                            If (zwSceneData.dvRef > 0) Then
                                hsDev = Nothing
                                Try
                                    hsDev = CType(DeviceListSL.Item("K" & zwSceneData.dvRef.ToString), DeviceClass)
                                Catch ex As Exception
                                    hsDev = Nothing
                                End Try
                                If hsDev Is Nothing Then
                                    dvSceneName = HTML_StartFont("#FF0000") & "INVALID/MISSING Device"
                                ElseIf zwSceneData.NodeID = hsDev.zwave_nodeid Then
                                    dvSceneName = HTML_StartFont("#008000") & DeviceName(hsDev)
                                Else
                                    dvSceneName = HTML_StartFont("#FF0000") & DeviceName(hsDev) & " [Device node=" & hsDev.zwave_nodeid.ToString & ", Scene node=" & zwSceneData.NodeID.ToString & "]"
                                End If
                                dvSceneName += " (Node " & zwSceneData.NodeID.ToString & ")</font>"
                            Else
                                ' With no device ref, the name comes from the node reference text.
                                ' If that text contains "INVALID", its own closing tag is removed
                                ' so that only the one appended below closes the line. Otherwise a
                                ' green font is opened here.
                                If ZW_Constants.ValidNode(zwSceneData.NodeID) Then
                                    dvSceneName = Get_ZWave_Node_Reference(zwSceneData.NodeID)
                                    If dvSceneName.ToUpper.Contains("INVALID") Then
                                        dvSceneName = Replace(dvSceneName, "</font>", "") ' strip out end font if device is invalid
                                    Else
                                        dvSceneName = HTML_StartFont("#008000") & dvSceneName
                                    End If
                                    dvSceneName += "</font>"
                                Else
                                    dvSceneName = HTML_StartFont("#FF0000") & "INVALID/MISSING Device"
                                End If
                            End If

                            ' hsDev is only set in the dvRef branch above, so an entry named from
                            ' its node alone gets its name and no action text.
                            If hsDev Is Nothing Then
                                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & dvSceneName & "<br>" & vbCrLf & vbCrLf)
                            Else
                                Dim strLine As String = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member:" & dvSceneName & ": "
                                ' Thermostat test: generic thermostat node type or command class
                                ' 64, excluding any device IsDanfossANYTHING accepts. The
                                ' parentheses make the exclusion apply to both conditions.
                                If ((hsDev.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT) Or (hsDev.ZWave_CommandClass = 64)) And Not Global_Vars.gZwave.IsDanfossANYTHING(hsDev) Then

                                    ' An entry without thermostat settings gets a default object
                                    ' stored on it: fan and mode -1, setpoint 0, and the scene ID
                                    ' chosen by the rule used for the summary. The entry keeps
                                    ' this object after the display.
                                    If zwSceneData.ThermScene Is Nothing Then
                                        zwSceneData.ThermScene = New Cooper_Therm_Scene
                                        zwSceneData.ThermScene.dvRef = hsDev.ref
                                        If Scene.InController Then
                                            If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then zwSceneData.ThermScene.SceneID = Scene.AspireScene
                                        Else
                                            If Scene.HomeScene > 0 And Scene.HomeScene < 256 Then zwSceneData.ThermScene.SceneID = Scene.HomeScene
                                        End If
                                        zwSceneData.ThermScene.ThermFanMode = -1
                                        zwSceneData.ThermScene.ThermMode = -1
                                        zwSceneData.ThermScene.ThermSetpoint = 0
                                        zwSceneData.ThermScene.ZWNodeID = hsDev.zwave_nodeid
                                    End If

                                    ' Thermostats in the plug are numbered from 1. The first one
                                    ' whose trimmed address equals the node ID as text wins, so
                                    ' node 12 matches " 12 ".
                                    Dim ThermPlugID As Integer = -1
                                    If Not Global_Vars.ThermPlug Is Nothing Then
                                        For ThermIndex As Integer = 1 To Global_Vars.ThermPlug.NThermostats()
                                            Dim strTherm As String = Global_Vars.ThermPlug.ThermAddress(ThermIndex).Trim
                                            If strTherm = hsDev.zwave_nodeid.ToString Then
                                                ThermPlugID = ThermIndex
                                                Exit For
                                            End If
                                        Next
                                        ' When the plug is loaded but no thermostat matches,
                                        ' nothing is added and the line ends after the device
                                        ' name.
                                        If ThermPlugID > 0 Then ' found the thermostat id
                                            Dim CAPIFanModes() As CAPIControl = Global_Vars.ThermPlug.GetCAPIFanModes(ThermPlugID, 1)
                                            Dim CAPIModes() As CAPIControl = Global_Vars.ThermPlug.GetCAPIModes(ThermPlugID, 1)
                                            Dim CAPISPModes() As CAPIControl = Global_Vars.ThermPlug.GetCAPISPModes(ThermPlugID, 1)

                                            ' A fan or mode label is printed only when the stored
                                            ' value equals a control's ControlValue. The default
                                            ' -1 prints nothing unless some control uses -1.
                                            If Not CAPIFanModes Is Nothing Then
                                                If CAPIFanModes.Length > 0 Then
                                                    For FanID As Integer = 1 To CAPIFanModes.Length
                                                        If zwSceneData.ThermScene.ThermFanMode = CInt(CAPIFanModes(FanID - 1).ControlValue) Then
                                                            strLine += "Set Fan to " & CAPIFanModes(FanID - 1).Label & " "
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                            End If

                                            If Not CAPIModes Is Nothing Then
                                                If CAPIModes.Length > 0 Then
                                                    For ModeID As Integer = 1 To CAPIModes.Length
                                                        If zwSceneData.ThermScene.ThermMode = CInt(CAPIModes(ModeID - 1).ControlValue) Then
                                                            strLine += "Set Mode to " & CAPIModes(ModeID - 1).Label & " "
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                            End If

                                            If Not CAPISPModes Is Nothing Then
                                                If CAPISPModes.Length > 0 Then
                                                    ' Only the presence of setpoint controls is checked.
                                                    ' The stored setpoint is printed when it is 1-199,
                                                    ' otherwise "(N/A)" is printed.
                                                    If zwSceneData.ThermScene.ThermSetpoint > 0 And zwSceneData.ThermScene.ThermSetpoint < 200 Then
                                                        strLine += "Set Mode Setpoint to " & zwSceneData.ThermScene.ThermSetpoint.ToString & " "
                                                    Else
                                                        strLine += "Set Mode Setpoint to (N/A) "
                                                    End If
                                                End If

                                            End If
                                        End If
                                    Else
                                        ' With no thermostat plug, the stored values are checked
                                        ' against the ZwaveAPI enums and printed through ToString.
                                        ' A comma separates the parts only when a fan mode came
                                        ' first.
                                        Dim hadFirstOne As Boolean = False
                                        If System.Enum.IsDefined(GetType(ZwaveAPI.ZW_Therm_Fan_Modes), zwSceneData.ThermScene.ThermFanMode) Then
                                            strLine += "Set Fan Mode to " & zwSceneData.ThermScene.ThermFanMode.ToString & " "
                                            hadFirstOne = True
                                        End If

                                        ' The setpoint is printed only together with a defined
                                        ' mode, so a setpoint with an undefined mode is not shown.
                                        If System.Enum.IsDefined(GetType(ZwaveAPI.ZW_Therm_Modes), zwSceneData.ThermScene.ThermMode) Then
                                            If hadFirstOne Then strLine += ", "
                                            strLine += "Set Mode to " & zwSceneData.ThermScene.ThermMode.ToString
                                            strLine += ", Set Setpoint to " & zwSceneData.ThermScene.ThermSetpoint.ToString
                                        End If
                                    End If

                                ElseIf hsDev.can_dim Then
                                    ' Levels 0, 99 and 255 get fixed wording. Any other value is
                                    ' printed as a percent, and &#37; is the HTML entity for the
                                    ' percent sign.
                                    Select Case zwSceneData.Level
                                        Case 0
                                            strLine += "Off"
                                        Case 99
                                            strLine += "On Full"
                                        Case 255
                                            strLine += "On at Last Level"
                                        Case Else
                                            strLine += "Set to " & zwSceneData.Level.ToString & "&#37;"
                                    End Select
                                Else
                                    ' For non-dimming devices every nonzero level reads "On", so
                                    ' 99 and 255 give the same text.
                                    Select Case zwSceneData.Level
                                        Case 0
                                            strLine += "Off"
                                        Case Else
                                            strLine += "On"
                                    End Select
                                End If
                                ' Each member with a found device produces exactly one line,
                                ' whichever branch built its action text.
                                bup.Append(strLine & "<br>" & vbCrLf & vbCrLf)
                            End If

                        End If
                    Next

                End If

            Catch ex As Exception
                ' The members already appended stay in the builder. The remaining entries are
                ' dropped and this error line follows them.
                bup.Append(HTML_StartFont("#FF0000") & "Exception working with scene data: </font>" & ex.Message & "<br>" & vbCrLf & vbCrLf)
            End Try

        Catch ex As Exception
            bup.Append(HTML_StartFont("#FF0000") & "Exception working with scene: </font>" & ex.Message & "<br>" & vbCrLf & vbCrLf)
        End Try

    End Sub

    ''' <summary>
    ''' Reads ZWave_Scene_Manual as "scene:ramp:members", with members separated by commas and each
    ''' member written as "node-level-x-flag". For example, "12:5:4-99-0-1,7-0-0-0" gives Scene ID
    ''' 12, a ramp of 5 Seconds, node 4 to On Full with " (ns)", and node 7 Off. On an exception,
    ''' text already appended stays, the rest is dropped, and one red error line is appended.
    ''' </summary>
    Friend Sub DisplayManualScene_ForAudit(ByRef dvButton As DeviceClass, ByRef bup As Text.StringBuilder)

        Dim NodeArray() As String = Nothing
        Try

            ' A Nothing button throws here, and the outer Catch turns that into one red error
            ' line.
            Dim SceneParts() As String = Split(dvButton.ZWave_Scene_Manual, ":")
            If SceneParts.Length > 0 Then
                For iCtr As Integer = 0 To SceneParts.Length - 1
                    ' Empty strings instead of Nothing keep the later Trim and Val calls from
                    ' failing on a missing element.
                    If SceneParts(iCtr) Is Nothing Then SceneParts(iCtr) = ""
                Next
            End If

            Dim iScene As Integer = 0
            Try
                ' Val reads the leading number and yields 0 for non-numeric text, so "12abc" gives
                ' scene 12.
                iScene = Val(SceneParts(0))
            Catch ex As Exception
                iScene = 0
            End Try

            ' Unlike the saved-scene routine, ID 0 is not treated as available automatically. It
            ' is flagged only if the free list contains it.
            Dim FreeSceneList() As Integer = Global_Utils.FreeSceneList()
            Dim CurSceneOk As Boolean = False
            If Not FreeSceneList Is Nothing Then
                If FreeSceneList.Length > 0 Then
                    For i As Integer = 0 To FreeSceneList.Length - 1
                        If FreeSceneList(i) = iScene Then
                            CurSceneOk = True
                            Exit For
                        End If
                    Next
                End If
            End If

            Dim sRampTime As String = ""
            Dim iRampRate As Integer = 0
            Try
                ' A string with no colon has no second part. The index error is caught and the
                ' ramp falls back to 0, so "12" reads as scene 12, Instant.
                iRampRate = Val(SceneParts(1).Trim)
            Catch ex As Exception
                iRampRate = 0
            End Try


            ' The ramp is decoded as for saved scenes: 0 instant, 1-127 seconds, 128-254 minus 127
            ' minutes, 255 device default. Values outside 0-255 leave the text empty.
            If iRampRate = 0 Then
                sRampTime = "Instant"
            ElseIf iRampRate >= 1 AndAlso iRampRate <= 127 Then
                sRampTime = iRampRate.ToString & " Seconds"
            ElseIf iRampRate >= 128 AndAlso iRampRate <= 254 Then
                Dim Minutes As Integer = iRampRate - 127
                sRampTime = Minutes.ToString & " Minutes"
            ElseIf iRampRate = 255 Then
                sRampTime = "Device Default"
            End If


            If CurSceneOk Then
                bup.Append(", Scene ID " & iScene.ToString & HTML_StartFont("#FF0000") & " WHICH APPEARS TO BE AVAILABLE - NOT PROGRAMMED YET</font>, with a Ramp Rate of " & sRampTime & ", and has these nodes in the scene: " & "<br>" & vbCrLf & vbCrLf)
            Else
                bup.Append(", Scene ID " & iScene.ToString & ", with a Ramp Rate of " & sRampTime & ", and has these nodes in the scene: " & "<br>" & vbCrLf & vbCrLf)
            End If

            ' At least three colon-separated parts are needed for members. Any parts after the
            ' third are ignored.
            If UBound(SceneParts) >= 2 Then 'this manual scene has node information
                NodeArray = Split(SceneParts(2), ",")
                If NodeArray.Length > 0 Then
                    For iCtr As Integer = 0 To NodeArray.Length - 1
                        If NodeArray(iCtr) Is Nothing Then NodeArray(iCtr) = ""
                    Next
                End If
                For iCtr As Integer = 0 To UBound(NodeArray)
                    ' Empty entries, for example from a trailing comma, are skipped.
                    If NodeArray(iCtr) <> "" Then
                        ' Member fields are node, level, an unread third field, and the flag. With
                        ' fewer than four fields, arr(3) throws and the outer Catch ends the whole
                        ' listing, so "4-99" stops the output at that member.
                        Dim arr() As String = Split(NodeArray(iCtr), "-")
                        If arr.Length > 0 Then
                            For iCtr2 As Integer = 0 To arr.Length - 1
                                If arr(iCtr2) Is Nothing Then arr(iCtr2) = ""
                            Next
                        End If
                        Dim sDevName As String = ""
                        sDevName = Get_ZWave_Node_Reference(Val(arr(0)))
                        If arr(3).Trim = "1" Then sDevName += " (ns)"
                        Dim sLevel As String = ""

                        ' Here 255 reads "On or Last Level", unlike the saved-scene wording. Other
                        ' levels print the raw trimmed text, so "50" gives "50%". Non-numeric text
                        ' gives 0 and reads "Off".
                        Dim Level As Integer = Val(arr(1).Trim)
                        If Level = 0 Then
                            sLevel = "Off"
                        ElseIf Level = 255 Then
                            sLevel = "On or Last Level"
                        ElseIf Level = 99 Then
                            sLevel = "On Full"
                        Else
                            sLevel = arr(1).Trim & "&#37;"
                        End If

                        ' Every member line is green, even when the node reference text reports an
                        ' invalid node.
                        bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & HTML_StartFont("#008000") & sDevName & " to level " & sLevel & "</font><br>" & vbCrLf & vbCrLf)
                    End If
                Next

            End If

        Catch ex As Exception
            bup.Append(HTML_StartFont("#FF0000") & "Exception working with manual scene data: </font>" & ex.Message & "<br>" & vbCrLf & vbCrLf)
        End Try

    End Sub

#End Region

#End Region


End Class
