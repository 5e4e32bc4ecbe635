' Turns posted device-page form fields into device changes. One routine rebuilds a device's
' value/status and value/graphic lists and saves them. Another replaces one device with another,
' and a third programs ramp rate and on-level by sending command sequences. Every routine reads
' the posted name/value pairs from state.tPair, indexes 0 to state.lPairs - 1, and looks up
' devices in DeviceListSL under the key "K" & ref. The first routine always edits gTempDV, and the
' third falls back to gTempDV when the ref is not in the list.
Imports Scheduler.Classes
Imports System.Data.SqlClient
Imports System
Imports System.Web
Imports System.Net.Sockets
Imports System.Web.HttpUtility
Imports Microsoft.Vsa
Imports Microsoft.JScript
Imports Scheduler.JavaScriptDebugger


Partial Module Web_UI_Devices

#Region "Device Packages.... Switch/Dimmers, V/GVs, ThermostatControls"

    ''' <summary>
    ''' Returns the device ref followed by query-style flags such as "&amp;stayonpage=yes" and
    ''' "&amp;error=...", or "0&amp;error=..." when no device or dvref field was posted. If an
    ''' exception is thrown, it returns whatever had been built before the exception.
    ''' </summary>
    Public Function HandleDeviceValuesGraphicsPagePost(ByRef state As StateObject, ByRef page As String) As String
        'finaliza values and graphic links to associate with the device status type

        Dim saveforindex As Integer
        Dim lForVal As triple
        Dim retStr As String = ""
        Dim nextValue As String
        Dim showGraphics As Boolean = False
        Dim active As Boolean = True
        Dim hasrow As Boolean = False
        Dim dv As DeviceClass = Nothing
        Dim newstatus As String = ""
        Dim newgraphic As String = ""
        Dim newvalue As String = ""
        Dim forval As triple
        ' Keys are four-digit zero-padded strings, so the sorted order is numeric for 0 to 9999:
        ' index 7 becomes "0007" and sorts before 12 ("0012").
        Dim lDictValues As New SortedList
        Dim sKey As String = ""
        Dim lIndex As Integer
        Dim errStr As String = ""
        Dim curValues As String = ""
        Dim curGraphics As String = ""
        Try

            dv = Nothing

            If state.lPairs > 0 Then
                For pair = 0 To state.lPairs - 1
                    ' The value of the device/dvref field is ignored; the first such field simply
                    ' selects gTempDV.
                    If (state.tPair(pair).Name = "device" Or state.tPair(pair).Name = "dvref") And dv Is Nothing Then
                        dv = gTempDV
                        retStr = gTempDV.Ref.ToString
                    ElseIf state.tPair(pair).Name.ToLower = "subreturn" Then
                        hasrow = True
                    ElseIf state.tPair(pair).Name.ToLower = "newrow" Then
                        ' The newrow text is used twice: as the sort key of a new entry, via
                        ' GetDVGPairKey, and as that entry's stored value.
                        saveforindex = Val(GetDVGPairKey(state.tPair(pair).Value))
                        newvalue = state.tPair(pair).Value.Trim
                    ElseIf state.tPair(pair).Name.ToLower = "newvalue" Then
                        newstatus = state.tPair(pair).Value.Trim
                    ElseIf state.tPair(pair).Name.ToLower = "newgraphic" Then
                        newgraphic = state.tPair(pair).Value.Trim
                    ElseIf state.tPair(pair).Name.ToLower = "show" Then
                        If state.tPair(pair).Value.ToLower = "on" Then showGraphics = True
                    End If
                    If Len(state.tPair(pair).Name) > 6 Then
                        ' Mid from character 7 is the text after "value_", and Val keeps its
                        ' leading digits, so "value_12" gives key "0012". The entry is fetched, or
                        ' started empty, then given the status, then removed and re-added so the
                        ' updated copy is what stays in the list.
                        If Left(state.tPair(pair).Name.ToLower, 6) = "value_" Then 'graphics info for a particular device/value pair
                            lIndex = Val(Mid(state.tPair(pair).Name, 7))
                            sKey = Format(lIndex, "0000")
                            forval = Nothing
                            Try
                                forval = lDictValues.Item(sKey)
                            Catch ex As Exception
                                forval = Nothing
                            End Try
                            forval.Status = state.tPair(pair).Value
                            Try
                                lDictValues.Remove(sKey)
                            Catch ex As Exception
                            End Try
                            lDictValues.Add(sKey, forval)
                        End If
                    End If
                    If Len(state.tPair(pair).Name) > 8 Then
                        ' Same read, update and re-add steps as for value_ fields, but the text
                        ' after "graphic_" selects the entry and the field sets its graphic.
                        If Left(state.tPair(pair).Name.ToLower, 8) = "graphic_" Then 'graphics info for a particular device/value pair
                            lIndex = Val(Mid(state.tPair(pair).Name, 9))
                            sKey = Format(lIndex, "0000")
                            forval = Nothing
                            Try
                                forval = lDictValues.Item(sKey)
                            Catch ex As Exception
                                forval = Nothing
                            End Try
                            forval.Graphic = state.tPair(pair).Value
                            Try
                                lDictValues.Remove(sKey)
                            Catch ex As Exception
                            End Try
                            lDictValues.Add(sKey, forval)
                        End If
                    End If
                Next
            End If

            ' The "0" prefix stands in place of a device ref in the returned string.
            If dv Is Nothing Then Return "0" & "&error=Invalid device reference was passed in the data post.  Please return to the device properties page for this device."

            ' Bit 256 is cleared first and set again only when show=on was posted, so an unchecked
            ' box, which is absent from the post, turns it off.
            dv.misc = dv.misc And (Not 256)
            If showGraphics = True Then
                dv.misc = dv.misc Or 256
            End If

            ' Null is normalized to "" so the change check near the end compares strings, not
            ' Nothing.
            If String.IsNullOrEmpty(dv.values) Then dv.values = ""
            If String.IsNullOrEmpty(dv.graphics) Then dv.graphics = ""
            curValues = dv.values
            curGraphics = dv.graphics
            'process the graphics/value information
            For pair = 0 To state.lPairs - 1
                If Len(state.tPair(pair).Name) > 4 Then
                    If Left(state.tPair(pair).Name.ToLower, 4) = "row_" Then
                        lIndex = Val(Mid(state.tPair(pair).Name, 5))
                        sKey = GetDVGPairKey(state.tPair(pair).Value)
                        forval = Nothing
                        Try
                            forval = lDictValues.Item(Format(lIndex, "0000"))
                        Catch ex As Exception
                            forval = Nothing
                        End Try

                        Try
                            lDictValues.Remove(Format(lIndex, "0000"))
                        Catch ex As Exception
                        End Try
                        forval.Value = state.tPair(pair).Value.Trim
                        Try
                            lDictValues.Add(sKey, forval)
                        Catch ex As Exception
                            errStr &= " Error saving value " & forval.Value & " - make sure each value is unique and a whole value."
                        End Try
                    End If
                End If
            Next

            For pair = 0 To state.lPairs - 1
                If Len(state.tPair(pair).Name) > 7 Then
                    ' delete_N removes the entry whose key is Format(N, "0000").
                    If Left(state.tPair(pair).Name.ToLower, 7) = "delete_" Then
                        Try
                            lIndex = Val(Mid(state.tPair(pair).Name, 8).Trim)
                        Catch
                            lIndex = -1
                        End Try
                        sKey = Format(lIndex, "0000")
                        Try
                            lDictValues.Remove(sKey)
                        Catch ex As Exception
                            errStr &= " Error removing value " & sKey
                        End Try
                        active = True
                    End If
                End If
            Next

            ' A new pair is added when either a status or a graphic was typed. Its key comes from
            ' the newrow index, and a duplicate key adds an error.
            If Len(Trim(newstatus) & Trim(newgraphic)) > 0 Then
                lForVal = Nothing
                lForVal.Value = newvalue
                lForVal.Status = newstatus
                lForVal.Graphic = newgraphic
                sKey = Format(saveforindex, "0000")
                Try
                    lDictValues.Add(sKey, lForVal)
                Catch ex As Exception
                    errStr &= " Error adding new value/graphic pair - make sure the value is unique and a whole value."
                End Try
                active = True
            End If

            ' These three variables are reused below as accumulators for the rebuilt strings.
            newstatus = ""
            newgraphic = ""
            newvalue = ""

            ' Entries are joined in key order as text Chr(2) value, separated by Chr(1). For
            ' example, {"0001": Status "Off", Value ""} and {"0100": Status "On", Value "100"}
            ' give "Off"&Chr(2)&"1"&Chr(1)&"On"&Chr(2)&"100". An empty Value falls back to the
            ' key's number.
            If lDictValues.Count > 0 Then
                For index = 0 To lDictValues.Count - 1
                    lForVal = lDictValues.GetByIndex(index)
                    sKey = lDictValues.GetKey(index)
                    saveforindex = Val(sKey.Trim)
                    nextValue = lForVal.Value
                    If String.IsNullOrEmpty(nextValue) Then nextValue = saveforindex.ToString
                    ' Status and graphic are collected separately, so an entry with only a graphic
                    ' appears in the graphics string alone.
                    If lForVal.Status <> "" Then 'status 
                        If newstatus = "" Then
                            newstatus = lForVal.Status & Chr(2) & nextValue
                        Else
                            newstatus = newstatus & Chr(1) & lForVal.Status & Chr(2) & nextValue
                        End If
                    End If
                    If lForVal.Graphic <> "" Then 'graphic 
                        If newgraphic = "" Then
                            newgraphic = lForVal.Graphic & Chr(2) & nextValue
                        Else
                            newgraphic = newgraphic & Chr(1) & lForVal.Graphic & Chr(2) & nextValue
                        End If
                    End If
                Next

                dv.values = newstatus
                dv.graphics = newgraphic
            Else
                dv.values = ""
                dv.graphics = ""
            End If
            ' The device is persisted only when either string changed. The edited copy is copied
            ' into the listed device, its Ref is set again, and the edited device is saved.
            If dv.values <> curValues Or dv.graphics <> curGraphics Then
                Dim tDv = CType(DeviceListSL.Item("K" & gTempDV.Ref), DeviceClass)
                If tDv IsNot Nothing Then
                    Global_Lists.CopyDeviceClass(tDv, dv)
                    tDv.Ref = dv.Ref
                    Global_Utils.SaveConfigItem(DBSaveWhat.Devices, dv, False, 0)
                End If
            End If

            If active = True Then
                ' The stay-on-page flag is left off only when a subreturn field was posted and no
                ' error was collected.
                If hasrow = True And errStr = "" Then
                Else
                    retStr &= "&stayonpage=yes"
                End If
            End If

            If errStr <> "" Then
                retStr &= "&error=" & errStr
            End If
        Catch ex As Exception
            WriteMon("Warning", "Exception saving device value/status pairs (" & Erl().ToString & "): " & ex.Message, "")
        End Try

        Return retStr

    End Function

    ''' <summary>
    ''' Returns "" unless replace_submit was posted; otherwise it returns a status or validation
    ''' message. On success, the kept device's settings live on under the deleted device's ref. For
    ''' example, keep 20 and delete 15: ref 15 then holds device 20's data and ref 20 no longer
    ''' exists.
    ''' </summary>
    Public Function HandleReplaceDevicePost(ByRef state As StateObject) As String

        Dim replaceRow As Boolean = False
        Dim curDevice As DeviceClass = Nothing
        Dim newDevice As DeviceClass = Nothing
        Dim keepdevval, deldevval As Integer
        ' A field that is not posted stays -1, which matches none of the validation messages
        ' below. A posted ref that is missing from DeviceListSL, or that parses to 0, becomes 0.
        deldevval = -1
        keepdevval = -1
        replaceRow = False

        If state.lPairs > 0 Then
            For index = 0 To state.lPairs - 1
                Dim TempType As String = state.tPair(index).Name.ToLower
                If TempType = "replace_delete" Then
                    deldevval = Val(state.tPair(index).Value.Trim)
                ElseIf TempType = "replace_keep" Then
                    keepdevval = Val(state.tPair(index).Value.Trim)
                ElseIf TempType = "replace_submit" Then
                    replaceRow = True
                End If
            Next
        End If

        If deldevval > 0 Then
            Try
                curDevice = CType(DeviceListSL.Item("K" & deldevval.ToString), DeviceClass)
            Catch ex As Exception
                curDevice = Nothing
            End Try
            If curDevice Is Nothing Then deldevval = 0
        End If

        If keepdevval > 0 Then
            Try
                newDevice = CType(DeviceListSL.Item("K" & keepdevval.ToString), DeviceClass)
            Catch ex As Exception
                newDevice = Nothing
            End Try
            If newDevice Is Nothing Then keepdevval = 0
        End If

        If replaceRow = True Then
            If keepdevval <> deldevval And keepdevval > 0 And deldevval > 0 Then
                If Not newDevice Is Nothing And Not curDevice Is Nothing Then
                    Dim tempDV As DeviceClass
                    ' The copy is taken before both deletes, so the kept device's data survives
                    ' removing its own ref.
                    tempDV = New DeviceClass(hsiface)
                    CopyDeviceClass(tempDV, newDevice)
                    Dim dRef As Integer = curDevice.Ref
                    curDevice = Nothing
                    Try
                        ' Errors from deleting are swallowed, and the replacement continues with
                        ' the next step.
                        SaveConfigItem(DBSaveWhat.DeleteDevice, 0, False, dRef)
                        DV_Request(DeviceList_Request.Delete_Device, dRef)
                    Catch ex As Exception
                    End Try
                    ' The copy takes over the deleted device's ref before the kept device's
                    ' original ref is deleted.
                    tempDV.Ref = dRef
                    dRef = newDevice.Ref
                    newDevice = Nothing
                    Try
                        SaveConfigItem(DBSaveWhat.DeleteDevice, 0, False, dRef)
                        DV_Request(DeviceList_Request.Delete_Device, dRef)
                    Catch ex As Exception
                    End Try
                    ' After the copy is re-added and saved, the dependent lists, voice commands
                    ' and phone app are refreshed. A pending config save is then flagged.
                    DV_Request(DeviceList_Request.Add_Device, tempDV)
                    SaveConfigItem(DBSaveWhat.Devices, tempDV, False, tempDV.Ref)
                    SaveDeviceState()
                    CleanEventList()
                    SetGroupsList()
                    gSpeech.CreateVoiceCommands()
                    SetLocationsList()
                    If Not gPhoneApp Is Nothing Then gPhoneApp.ConfigChange()
                    gSaveConfigPending = True
                    ' The pairs are cleared through the ByRef state, so later handlers for this
                    ' post see no fields.
                    state.lPairs = 0
                    Return "Done - Please verify the change made."
                Else
                    If newDevice Is Nothing Then
                        Return "The device to be kept could not be found in the system. (Was it removed?)"
                    End If
                    If curDevice Is Nothing Then
                        Return "The device to be deleted at the end of the operation could not be found in the system. (Was it removed already?)"
                    End If
                End If
            Else
                ' Equality is tested first, so when both refs are 0 the message is "cannot be the
                ' same" rather than a request to pick a device.
                If keepdevval = deldevval Then
                    Return "Your Keep and Delete devices cannot be the same."
                End If
                If keepdevval = 0 Then
                    Return "Please specify the device you wish to keep."
                End If
                If deldevval = 0 Then
                    Return "Please specify the device that will be deleted at the end of the operation."
                End If
            End If
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Looks up the device by devnum, or falls back to gTempDV, and returns "" if neither exists. A
    ''' "back" field stops the loop, so later fields are skipped, and makes the return value "done".
    ''' </summary>
    Public Function HandleSwitchLincOptionsPost(ByRef state As StateObject, devnum As Integer) As String
        Dim curDevice As DeviceClass = Nothing
        Dim rampRate, onLevel As Integer
        Dim newRampFound As Boolean = False
        Dim curType As String

        Try
            curDevice = CType(DeviceListSL.Item("K" & devnum.ToString), DeviceClass)
        Catch ex As Exception
            curDevice = Nothing
        End Try

        If curDevice Is Nothing Then curDevice = gTempDV
        If curDevice Is Nothing Then Return ""

        If state.lPairs > 0 Then
            For pair = 0 To state.lPairs - 1
                curType = state.tPair(pair).Name.ToLower
                If curType = "back" Then
                    newRampFound = True
                    Exit For
                ElseIf curType = "ramp_rate" Then
                    Try
                        ' The posted rate is inverted: 0 becomes 32 and 31 becomes 1. If
                        ' conversion fails, rampRate keeps its previous value, 0 at first.
                        rampRate = CInt(32 - Val(state.tPair(pair).Value))
                    Catch
                    End Try
                    ' A fixed series of "16" commands from the CAL source is sent before and after
                    ' the command to the device's own address, which carries the rate as its
                    ' level. The series differs from the on-level one, and each call is issued in
                    ' the order written.
                    ExecCommand.Exec(curDevice, "O", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "N", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "M", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "P", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "M", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, curDevice.hc, curDevice.dc, CommandSource.Web, rampRate, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "O", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "P", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "N", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "M", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "M", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                ElseIf curType = "on_level" Then
                    Try
                        onLevel = CInt(Val(state.tPair(pair).Value))
                        ' The percentage is also stored on the device in sldim before the command
                        ' series is sent.
                        curDevice.sldim = onLevel
                    Catch
                    End Try
                    ExecCommand.Exec(curDevice, "O", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "N", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "M", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "P", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "M", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ' The percentage is scaled to 0..31: 100 gives 31, and 50 gives CInt(15.5) =
                    ' 16, because CInt rounds halves to the nearest even number.
                    ExecCommand.Exec(curDevice, curDevice.hc, curDevice.dc, CommandSource.Web, CInt(31 * (onLevel / 100)), 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "P", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "N", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "M", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "O", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                    ExecCommand.Exec(curDevice, "M", "16", CommandSource.CAL, 0, 0, 0, True, False, 0, "", "")
                End If
            Next
        End If

        ' "done" is returned only when a back field was seen; otherwise the caller gets "".
        If newRampFound = True Then Return "done"

        Return ""

    End Function

#End Region 'Device Packages.... Switch/Dimmers, V/GVs, ThermostatControls

End Module
