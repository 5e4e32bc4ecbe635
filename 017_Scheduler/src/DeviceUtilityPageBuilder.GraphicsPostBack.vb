' Handles postbacks from the status and graphics editor of the device utility page: the posted
' query string is parsed, the device is found by ref and a pair by index, and the request is
' applied to that device's value/status pairs (VSPairs) and value/graphic pairs (VGPairs). Button
' ids (delete, edit graphic, add single or range) are handled first, then the separate action
' field (edits to values, text, ranges and render settings), so one post can trigger both. After
' most changes the whole status graphics block is re-rendered into divToUpdate, and the device is
' saved at the end. Editing a graphic path opens a file-selection dialog built here. That dialog
' carries hidden action, ref and index fields, so a post of its form reaches the setvsgpath case.
Imports Scheduler.Classes
Imports Scheduler.AlvoTra
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports PageBuilderAndMenu
#If SOLVIMEX Then
Imports HSTCommonClass = Scheduler.HSTCommon
#Else
Imports HSTCommonClass = Scheduler.clsDeviceTypeCodeBase
#End If

Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    ' Public Const PAGE_NAME As String = "deviceutility" ' declared in DeviceUtilityPageBuilder.vb

#Region "Status Graphics"

    ''' <summary>
    ''' Data is URL-encoded form data. Any exception is logged to the monitor and swallowed. Changes
    ''' already made in memory stay in place, but the save at the end is skipped because it sits
    ''' inside the same Try.
    ''' </summary>
    Private Sub postBackProcStatusGraphics(ByRef state As StateObject, ByVal Data As String)
        Try

            Dim parts As Collections.Specialized.NameValueCollection 'provides a convenient way to get values

            ' Keys that were not posted come back as Nothing from the collection rather than
            ' throwing.
            parts = HttpUtility.ParseQueryString(Data) 'get the properties of the object they want to change


            ' Convert.ToInt32 turns a missing (Nothing) ref or index into 0, so a post without
            ' index acts on the first pair.
            Dim devRef As Integer = Convert.ToInt32(parts("ref"))
            Dim dev As DeviceClass = GetDeviceByRef(devRef)

            Dim index As Int32 = Convert.ToInt32(parts("index"))

            Dim id As String = parts("id")
            ' When no device matches the ref, nothing is changed, re-rendered or saved.
            If dev IsNot Nothing Then
                If Not id Is Nothing Then

                    ' A graphic pair is removed by its key value: the Value of a single pair, or
                    ' the RangeStart of a range. For example, a range covering 10 to 20 is cleared
                    ' by passing 10.
                    If id.StartsWith("deletevsg_") Then
                        If dev.VGPairs.GetAllPairs(index).PairType = VSVGPairs.VSVGPairType.SingleValue Then
                            dev.VGPairs.ClearValue(dev.VGPairs.GetAllPairs(index).Value)
                        Else
                            dev.VGPairs.ClearValue(dev.VGPairs.GetAllPairs(index).RangeStart)
                        End If
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))
                    End If

                    If id.StartsWith("editvsg_") Then
                        Dim temppath As String
                        ' The current graphic of the indexed pair, looked up with its Value,
                        ' prefills the path box and preview in the dialog.
                        temppath = dev.VGPairs.GetAllPairs(index).GetGraphic(dev.VGPairs.GetAllPairs(index).Value)

                        Dim values As New clsPageBuilder.clsKeyValueCollection
                        values.Add("action", "setvsgpath")
                        values.Add("ref", devRef.ToString)
                        values.Add("index", index.ToString)

                        ' The 32 by 32 sizes are passed, but sizing is disabled, so the width and
                        ' height inputs are not rendered.
                        BuildAndShowFileSelectionDialogStatusGraphics(temppath, "textinputdialog", "status", values, 32, 32, False)
                    End If

                    ' Status pairs are deleted like graphic pairs, keyed by Value or RangeStart.
                    ' The clear call must also match the pair's ControlStatus, because the same
                    ' value may exist once as a Status pair and once as a Control pair.
                    If id.StartsWith("delvsp") Then
                        If dev.VSPairs.GetAllPairs(index).PairType = 1 Then
                            Select Case dev.VSPairs.GetAllPairs(index).ControlStatus
                                Case ePairStatusControl.Both
                                    dev.VSPairs.ClearBothOnlyValue(dev.VSPairs.GetAllPairs(index).Value)
                                Case ePairStatusControl.Control
                                    dev.VSPairs.ClearControlOnlyValue(dev.VSPairs.GetAllPairs(index).Value)
                                Case ePairStatusControl.Status
                                    dev.VSPairs.ClearStatusOnlyValue(dev.VSPairs.GetAllPairs(index).Value)
                            End Select
                        Else
                            Select Case dev.VSPairs.GetAllPairs(index).ControlStatus
                                Case ePairStatusControl.Both
                                    dev.VSPairs.ClearBothOnlyValue(dev.VSPairs.GetAllPairs(index).RangeStart)
                                Case ePairStatusControl.Control
                                    dev.VSPairs.ClearControlOnlyValue(dev.VSPairs.GetAllPairs(index).RangeStart)
                                Case ePairStatusControl.Status
                                    dev.VSPairs.ClearStatusOnlyValue(dev.VSPairs.GetAllPairs(index).RangeStart)
                            End Select
                        End If

                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))
                    End If

                    'this is an add button
                    If parts("id") = "addvspsingle" Then

                        'create a new value status pair
                        Dim psp As New VSVGPairs.VSPair(ePairStatusControl.Both)
                        ' New single pairs start at value 0 with placeholder text and a button
                        ' render, in the Both role.
                        psp.PairType = VSVGPairs.VSVGPairType.SingleValue
                        psp.Value = 0
                        psp.Status = "Change Me"
                        psp.Render = Enums.CAPIControlType.Button
                        ' Values are probed upward until one is free for the Both role. For
                        ' example, with pairs already at 0 and 1, the loop stops at 2 and the new
                        ' pair gets value 2.
                        Do While dev.VSPairs.GetPairByValue(psp.Value, psp.ControlStatus) IsNot Nothing
                            psp.Value += 1
                        Loop

                        Default_VS_Pairs_AddUpdateUtil(dev.VSPairs, psp)
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))

                    End If

                    If parts("id") = "addvsprange" Then

                        'create a new value ranged pair
                        Dim psp As New VSVGPairs.VSPair(ePairStatusControl.Both)
                        ' New range pairs start as the window 0 to 1 with a "Value" prefix and an
                        ' empty suffix.
                        psp.PairType = VSVGPairs.VSVGPairType.Range
                        psp.RangeStart = 0
                        psp.RangeEnd = 1
                        psp.Status = "Change Me"
                        psp.Render = Enums.CAPIControlType.ValuesRange
                        psp.RangeStatusPrefix = "Value"
                        psp.RangeStatusSuffix = ""

                        'try for up to 10 seconds to find ranges with free space
                        Dim blnAddFailed As Boolean
                        Dim sw As New Stopwatch
                        sw.Start()
                        ' Each pass shifts the whole window up by one (0-1, then 1-2, then 2-3)
                        ' while a pair is found for psp.Value.
                        Do While dev.VSPairs.GetPairByValue(psp.Value, psp.ControlStatus) IsNot Nothing
                            psp.RangeStart += 1
                            psp.RangeEnd += 1
                            ' The search is bounded by wall-clock time rather than a count. After
                            ' 10 seconds a warning is logged and the add is skipped.
                            If sw.ElapsedMilliseconds > 10000 Then
                                sw.Stop()
                                WriteMon("Warning", "Unable to add new value range pair, no space.", "", 0, "HomeSeer", 0, True)
                                blnAddFailed = True
                                Exit Do
                            End If
                        Loop

                        'add the new pair
                        If Not blnAddFailed Then Default_VS_Pairs_AddUpdateUtil(dev.VSPairs, psp)

                        ' The block is re-rendered even when the add was skipped, so the page
                        ' still reflects the current pairs.
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))

                    End If

                    'this is an add button
                    If parts("id") = "addvsgsingle" Then

                        'create a new value status pair
                        Dim pg As New VSVGPairs.VGPair
                        pg.PairType = VSVGPairs.VSVGPairType.SingleValue
                        pg.Set_Value = 0
                        pg.Graphic = "/images/HomeSeer/status/custom.gif"
                        ' Set_Value is the setter, and the loop reads the result back through
                        ' Value. Probing works as for status pairs, minus the role argument.
                        Do While dev.VGPairs.GetPairByValue(pg.Value) IsNot Nothing
                            pg.Set_Value = pg.Value + 1
                        Loop

                        Default_VG_Pairs_AddUpdateUtil(dev.VGPairs, pg)
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))

                    End If

                    ' New range graphics start at 0 to 1 and shift up by one while the candidate
                    ' value hits an existing pair.
                    If parts("id") = "addvsgrange" Then

                        'create a new value ranged pair
                        Dim existing As VSVGPairs.VGPair = Nothing
                        Dim pg As New VSVGPairs.VGPair
                        pg.PairType = VSVGPairs.VSVGPairType.Range
                        pg.RangeStart = 0
                        pg.RangeEnd = 1
                        pg.Graphic = "/images/HomeSeer/status/custom.gif"
                        Do
                            existing = dev.VGPairs.GetPairByValue(pg.Value)
                            If existing Is Nothing Then Exit Do

                            'if the range exists and it is REALLY BIG then there is no point continuing to add new ones
                            If existing.PairType = VSVGPairs.VSVGPairType.Range And existing.RangeEnd > 500000 Then
                                pg.RangeStart = 0 : pg.RangeEnd = 100
                                Exit Do
                            Else
                                pg.RangeStart += 1
                                pg.RangeEnd += 1
                            End If
                        Loop

                        'add the new pair
                        If Not Default_VG_Pairs_AddUpdateUtil(dev.VGPairs, pg) Then
                            ' The add call's Boolean result, not the search loop, decides whether
                            ' the user sees this warning.
                            Me.pageCommands.Add("popwarningmessage", "Unable to add range, could not find a free range to add. Adjust current ranges first to create space.")
                        End If
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))

                    End If

                End If

                'actions
                Select Case parts("action")
                    ' The new role is read from the first field whose key begins with
                    ' StatusControl. If no such key exists, value is left holding the last field's
                    ' value.
                    Case "SetControlStatus"
                        Dim controlId = parts("id")

                        Dim key As String = ""
                        Dim value As String = ""
                        For i = 0 To parts.Count - 1
                            key = parts.GetKey(i)
                            value = parts(key).Trim
                            If key.StartsWith("StatusControl") Then Exit For
                        Next

                        'which one are we handling?
                        Dim psp As VSVGPairs.VSPair = dev.VSPairs.GetAllPairs(index)
                        ' -1 marks an unrecognised role. Exit Select then skips the change, but
                        ' the device is still saved below.
                        Dim ePSC As ePairStatusControl = -1
                        Dim listpairs = dev.VSPairs.GetAllPairs
                        If value = "Control" Then ePSC = ePairStatusControl.Control
                        If value = "Status" Then ePSC = ePairStatusControl.Status
                        If value = "Both" Then ePSC = ePairStatusControl.Both
                        If ePSC = -1 Then Exit Select

                        'ensure that this is not a dupe
                        For Each lp In listpairs
                            If lp.Value = psp.Value Then
                                ' The pair being edited is recognised by having the same value and
                                ' the same current role.
                                If lp.Value = psp.Value And lp.ControlStatus = psp.ControlStatus Then Continue For 'this is us
                                If lp.ControlStatus = ePSC Or ePSC = ePairStatusControl.Both Then
                                    Me.pageCommands.Add("popwarningmessage", "Cannot have two equal values with the same status/control setting. Please delete or modify an existing value.")
                                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))
                                    Exit Select
                                End If
                            End If
                        Next

                        'change the status
                        dev.VSPairs.ChangePairStatusControl(dev.VSPairs.GetAllPairs(index), ePSC)

                        'update the device visual elements
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))

                    ' Only the image element of the edited row (image plus index) is replaced, not
                    ' the whole status graphics block.
                    Case "setvsgpath"
                        dev.VGPairs.GetAllPairs(index).Graphic = parts("path")
                        Me.divToUpdate.Add("image" & parts("index"), HTML_Graphic(dev.VGPairs.GetAllPairs(index).GetGraphic(dev.VGPairs.GetAllPairs(index).Value), 0, 0))
                    ' The conflict rule differs from the role change above. The same value is
                    ' refused if either side is Both or both share a role. For example, setting a
                    ' Status pair to 5 is allowed beside a Control pair at 5, but refused beside a
                    ' Both pair at 5.
                    Case "setsinglevalue"

                        Dim psp As VSVGPairs.VSPair = dev.VSPairs.GetAllPairs(index)

                        'test for duplicates
                        Dim v As Double = Convert.ToDouble(getValue("setsinglevalue", parts))
                        For Each pair In dev.VSPairs.GetAllPairs
                            If pair.Value = v Then 'this exists already!?
                                If pair.Value = psp.Value And pair.ControlStatus = psp.ControlStatus Then Continue For 'this is us
                                If (pair.ControlStatus = psp.ControlStatus) Or (pair.ControlStatus = ePairStatusControl.Both) Or (psp.ControlStatus = ePairStatusControl.Both) Then
                                    Me.pageCommands.Add("popwarningmessage", "Value already exists. Please delete the current value first or choose a different value.")
                                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))
                                    Exit Select
                                End If
                            End If
                        Next

                        ' The pair is removed under its old value before Value changes, then
                        ' stored again with SetValue under the new one.
                        dev.VSPairs.ClearValue(psp.Value) 'remove old value
                        psp.Value = v
                        dev.VSPairs.SetValue(psp)

                        'update the device visual elements
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))
                    ' Saving the status text also stores the control-use field, which becomes an
                    ' empty string when it was not posted.
                    Case "setstring"
                        dev.VSPairs.GetAllPairs(index).Status = getValue("setstring", parts)
                        dev.VSPairs.GetAllPairs(index).ControlUse = getValue("controluse", parts)
                    Case "SetControlUse"
                        dev.VSPairs.GetAllPairs(index).ControlUse = getValue("controluse", parts)
                    ' The range start is the key for a range pair, so it is re-stored with the
                    ' same remove-then-set sequence. The range end, below, is only edited in
                    ' place.
                    Case "setrangestart"
                        Dim psp As VSVGPairs.VSPair = dev.VSPairs.GetAllPairs(index)
                        dev.VSPairs.ClearValue(psp.RangeStart) 'remove old start value
                        psp.RangeStart = Convert.ToDouble(getValue("setrangestart", parts))
                        dev.VSPairs.SetValue(psp)
                    Case "setrangeend"
                        ' The string is converted implicitly to the numeric RangeEnd, so an empty
                        ' or non-numeric field throws and the Catch logs it.
                        dev.VSPairs.GetAllPairs(index).RangeEnd = getValue("setrangeend", parts)
                    Case "RangeStatusPrefix"
                        dev.VSPairs.GetAllPairs(index).RangeStatusPrefix = getValue("RangeStatusPrefix", parts)
                    ' The action and field name are matched as RangeStatusSufix, exactly as posted
                    ' by the page.
                    Case "RangeStatusSufix"
                        dev.VSPairs.GetAllPairs(index).RangeStatusSuffix = getValue("RangeStatusSufix", parts)
                    Case "RangeStatusDecimals"
                        dev.VSPairs.GetAllPairs(index).RangeStatusDecimals = Convert.ToInt32(getValue("RangeStatusDecimals", parts))
                    Case "IncludeValues"
                        ' Checkbox fields count as true only when their posted value is exactly
                        ' "checked". Anything else, including a missing field, gives False.
                        dev.VSPairs.GetAllPairs(index).IncludeValues = Convert.ToBoolean(IIf(getValue("IncludeValues", parts) = "checked", True, False))
                    Case "ValueOffset"
                        dev.VSPairs.GetAllPairs(index).ValueOffset = Convert.ToDouble(getValue("ValueOffset", parts))
                    Case "HasAdditionalData"
                        dev.VSPairs.GetAllPairs(index).HasAdditionalData = Convert.ToBoolean(IIf(getValue("HasAdditionalData", parts) = "checked", True, False))
                    Case "HasScale"
                        dev.VSPairs.GetAllPairs(index).HasScale = Convert.ToBoolean(IIf(getValue("HasScale", parts) = "checked", True, False))
                    Case "ControlType"
                        ' The posted controltype field is converted with CInt into the render
                        ' type.
                        dev.VSPairs.GetAllPairs(index).Render = CInt(getValue("controltype", parts))
                        If dev.VSPairs.GetAllPairs(index).ControlStatus = ePairStatusControl.Both Or dev.VSPairs.GetAllPairs(index).ControlStatus = ePairStatusControl.Control Then
                            dev.VSPairs.GetAllPairs(index).Render = CInt(getValue("controltype", parts))
                        End If
                    Case "setrow"
                        ' Row, column and column span are assigned from the posted strings by
                        ' implicit conversion.
                        dev.VSPairs.GetAllPairs(index).Render_Location.Row = getValue("setrow", parts)
                    Case "setcol"
                        dev.VSPairs.GetAllPairs(index).Render_Location.Column = getValue("setcol", parts)
                    Case "setcolspan"
                        dev.VSPairs.GetAllPairs(index).Render_Location.ColumnSpan = getValue("setcolspan", parts)

                    ' Graphic values are re-keyed with the same remove-then-set sequence as status
                    ' values, but without a duplicate check.
                    Case "setsinglevaluevg"
                        Dim psp As VSVGPairs.VGPair = dev.VGPairs.GetAllPairs(index)
                        dev.VGPairs.ClearValue(psp.Value) 'remove old value
                        psp.Set_Value = Convert.ToDouble(getValue("setsinglevaluevg", parts))
                        dev.VGPairs.SetValue(psp)
                        'update the device visual elements
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))
                    Case "setrangestartvg"
                        Dim psp As VSVGPairs.VGPair = dev.VGPairs.GetAllPairs(index)
                        dev.VGPairs.ClearValue(psp.RangeStart) 'remove old start value
                        psp.RangeStart = Convert.ToDouble(getValue("setrangestartvg", parts))
                        dev.VGPairs.SetValue(psp)
                        'update the device visual elements
                        Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dev))
                    ' Range end is not a key, so it is assigned in place without clearing.
                    Case "setrangeendvg"
                        dev.VGPairs.GetAllPairs(index).RangeEnd = getValue("setrangeendvg", parts)
                End Select

                ' Whenever the device was found, it is saved after every postback, including ones
                ' where a case exited early or nothing matched.
                Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dev, dev.HSRef)
            End If

        Catch ex As Exception
            ' The message states what was being edited, since the exception alone would not show
            ' it.
            WriteMon("Error", "Editing status/value/graphics pairs: " & ex.Message, "", 0, "HomeSeer", 0, True)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the value of the first posted key that begins with id, in the order the keys were
    ''' posted, or an empty string if none does. Prefix matching lets control names carry suffixes:
    ''' for example, id setrangestart also matches a key named setrangestartvg.
    ''' </summary>
    Private Function getValue(ByVal id As String, ByRef parts As Collections.Specialized.NameValueCollection) As String
        Dim index As Int32 = Convert.ToInt32(parts("index"))
        Dim key As String
        For Each key In parts.AllKeys
            If key.StartsWith(id) Then
                getValue = parts(key)
                Exit Function
            End If
        Next
        getValue = ""
    End Function

    ''' <summary>
    ''' Builds the HTML for the dialog and shows it through divToUpdate and the opendialog page
    ''' command. The empty return value carries nothing.
    ''' </summary>
    Private Function BuildAndShowFileSelectionDialogStatusGraphics(ByVal path As String, ByVal dialogDIV As String, ByVal page As String,
                                                      ByVal values As clsPageBuilder.clsKeyValueCollection, ByVal size_width As String, ByVal size_height As String, ByVal enablesizing As Boolean) As String

        Dim stb As New StringBuilder
        stb.Append("<script>" & vbCrLf)
        stb.Append("$(function() {" & vbCrLf)
        ' The jQuery file tree is rooted at html/images/. Choosing a file strips the leading html/
        ' and copies the resulting path into both the path input and the preview image.
        stb.Append("$('#files').fileTree({ root: 'html/images/',script: 'status'  }, function(file) {" & vbCrLf)
        stb.Append(" file=file.replace('html/','');" & vbCrLf)
        stb.Append(" $('#_filepath').val(file);" & vbCrLf)
        stb.Append(" $('#image').attr('src', file);" & vbCrLf)
        stb.Append(" });" & vbCrLf)
        stb.Append("});" & vbCrLf)
        stb.Append("</script>" & vbCrLf)

        stb.Append(FormStart("fileselectiondialog", "controlform", "post", ""))
        ' An empty path is replaced by "/" before it is written into the path input.
        If path = "" Then path = "/"

        Dim ikvpair As clsPageBuilder.clsKeyValue = Nothing
        If Not values Is Nothing Then
            ' Each key/value pair becomes a hidden input, attribute-encoded, so a submit of this
            ' form posts it back with the path field.
            For Each ikvpair In values.col
                stb.Append("<input  name='" & HttpUtility.HtmlAttributeEncode(ikvpair.Key) & "' value='" & HttpUtility.HtmlAttributeEncode(ikvpair.Value) & "' type='hidden'>")
            Next
        End If

        stb.Append("Current status image:<br>" & vbCrLf)
        stb.Append("<input id='_filepath' name='path' value='" & HttpUtility.HtmlAttributeEncode(path) & "'>")
        If enablesizing = True Then
            stb.Append("<br>Image Width:<br>")
            stb.Append("<input id='_sizewidth' name='sizewidth' value='" & HttpUtility.HtmlAttributeEncode(size_width) & "'>")
            stb.Append("<br>Image Height:<br>")
            stb.Append("<input id='_sizeheight' name='sizeheight' value='" & HttpUtility.HtmlAttributeEncode(size_height) & "'>")
        End If

        stb.Append("<br><br>")

        If Not path = "" Then
            ' The preview falls back to unknown.gif when no file exists under the html folder next
            ' to the executable. For example, a path of "/" names a folder rather than a file, so
            ' the fallback image is shown.
            If Not IO.File.Exists(Global_Utils.FixPath(Global_Vars2.gExePath + "\html\" + path)) Then
                path = "images\HomeSeer\status\unknown.gif"
            End If
            stb.Append("<img id='image' class='filetree-image' height='64' width='64' src=""" & HttpUtility.HtmlAttributeEncode(path) & """/>")
        End If

        stb.Append("<br><br>")

        ' The empty files div is filled by the fileTree script above.
        stb.Append(DivStart("files", "class='filetreeview'"))
        stb.Append(DivEnd())

        stb.Append(clsJQuery.AddDialog(dialogDIV, "", 0, True,
                     PAGE_NAME, "", "Select Status Graphic Image", "Submit", -1, -1, False, False, False))

        stb.Append(FormEnd())

        'pop the dialog
        Me.divToUpdate.Add(dialogDIV, stb.ToString)
        ' The dialog content is queued before the opendialog command that shows it.
        Me.pageCommands.Add("opendialog", dialogDIV)

        Return ""

    End Function


#End Region '"Status Graphics"

End Class
