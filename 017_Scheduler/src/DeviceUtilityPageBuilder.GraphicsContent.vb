' Builds the HTML for a device's status-text and status-graphic editing section. The status table
' lists each value/status pair with editable cells and per-pair forms. The graphic table lists
' each value/graphic pair with its image, path and edit/delete buttons. Both lists are keyed and
' sorted by value or range start, while every form carries the pair's original array position in a
' hidden 'index' field. The shared counter Me.idindex is advanced after each form so generated
' form and control ids do not repeat. Protection flags and misc flags on the device can suppress
' either section or end the output early.
#Region "Imports"
Imports System.Text
Imports Scheduler.clsDeviceEnum
Imports HomeSeerAPI

#End Region

Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Functions"


    ''' <summary>
    ''' Returns one HTML string; it reads and advances Me.idindex throughout and resets and advances
    ''' Me.rowindex once per status row. On a missing device it returns only a message, and on any
    ''' exception it returns an error string instead of the page.
    ''' </summary>
    Private Function StatusGraphicsContent(ByRef dv As Classes.DeviceClass) As String
        Dim stb As New StringBuilder


        ' Any exception thrown while building is logged and turned into an "error:" string, so
        ' callers receive text in every case rather than an exception.
        Try
            ' Used twice: first as the running array position while keys are built, then reloaded
            ' with each sorted row's original position so hidden fields and AddCell point back to
            ' the right pair.
            Dim index As Integer

            ' The empty branch skips only the status table; execution still falls through to the
            ' graphic checks and table below.
            If dv IsNot Nothing AndAlso dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_STATUS_DISPLAY) Then

            ElseIf dv Is Nothing Then
                ' Nothing else is rendered for a null device, since every later step dereferences
                ' dv.
                stb.Append("Bad or missing device reference was passed to this page.")
                Return stb.ToString
            ElseIf (Not dv.VSPairs Is Nothing) AndAlso dv.VSPairs.PairsProtected AndAlso Not String.IsNullOrEmpty(dv.HSInterface.Trim) Then
                stb.Append("<b>" & Web_UI_Util.HTML_StartFont("#FF0000"))
                stb.Append("<br>" & vbNewLine & "The status pairs for this device are protected from editing by the plug-in " & dv.HSInterface & "<br>" & vbNewLine)
                stb.Append("</font></b>")

            Else
                ' The header cell spans 7 columns to cover the seven column headings written next:
                ' Value, Status, Row, Column, Column Span, Status-Control and a blank column for
                ' the Delete button.
                stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100) & vbNewLine)
                stb.Append(Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tableheader", 7) & "Edit Status Text for device " & dv.HSName)
                stb.Append("</td></tr>" & vbCrLf)

                stb.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Value" & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Status" & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Row" & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Column" & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Column<br>Span" & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Status-Control" & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "" & "</td></tr>" & vbCrLf)


                ' If this returns Nothing or an empty array, no pair rows are written but the "Add
                ' New" buttons below still are.
                Dim vsp() As HomeSeerAPI.VSVGPairs.VSPair = dv.VSPairs.GetAllPairs
                If Not vsp Is Nothing Then
                    If vsp.Count > 0 Then
                        ' Keys have the form value-or-range-start, underscore, control letter(s);
                        ' the stored clsSort keeps the pair and its original array position.
                        Dim so As New Dictionary(Of String, clsSort)

                        For Each v As HomeSeerAPI.VSVGPairs.VSPair In vsp
                            Dim onetime As New clsSort
                            Dim cntrl As String = ""

                            ' The letter B, C or S distinguishes pairs that share a value but
                            ' differ in control/status role, so they get separate keys.
                            Select Case v.ControlStatus
                                Case ePairStatusControl.Both : cntrl = "B"
                                Case ePairStatusControl.Control : cntrl = "C"
                                Case ePairStatusControl.Status : cntrl = "S"
                            End Select

                            ' Captured before sorting because the display order differs from the
                            ' array order that the hidden 'index' fields must report.
                            onetime.index = index
                            onetime.vsp = v

                            If v.PairType = VSVGPairs.VSVGPairType.Range Then
                                ' On a key collision the letters double rather than grow by one.
                                ' Example: three single pairs of value 5 with Status role give
                                ' keys "5_S", then "5_SS", then "5_SSSS" (since "5_S" and "5_SS"
                                ' are both taken).
                                Do While so.ContainsKey(String.Concat(v.RangeStart.ToString, "_", cntrl))
                                    cntrl &= cntrl
                                Loop

                                so.Add(String.Concat(v.RangeStart.ToString, "_", cntrl), onetime)
                            Else

                                Do While so.ContainsKey(String.Concat(v.Value.ToString, "_", cntrl))
                                    cntrl &= cntrl
                                Loop
                                so.Add(String.Concat(v.Value.ToString, "_", cntrl), onetime)
                            End If

                            index += 1
                        Next

                        ' Rows are emitted in the order produced by NumericComparer.Compare over
                        ' these string keys, not in the array order of GetAllPairs.
                        Dim sorted As List(Of String) = so.Keys.ToList
                        Dim ns As NumericComparer = New NumericComparer()
                        sorted.Sort(AddressOf ns.Compare)

                        ' Counts rendered status rows, starting from zero for each build.
                        Me.rowindex = 0

                        For Each key As String In sorted
                            Dim item As clsSort = so(key)

                            ' Restores the pair's array position so every control in this row
                            ' refers to the pair as stored, not to its display position.
                            index = item.index
                            Dim pair = item.vsp

                            stb.Append(Web_UI_Util.HTML_StartRow())

                            ' A range pair fills the Value and Status columns with nested tables
                            ' of sub-fields; a single pair fills them with one text cell each, so
                            ' both layouts line up under the same headers.
                            If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                'Range Pair
                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & Web_UI_Util.HTML_StartTable(0, -1, -1))
                                stb.Append(Web_UI_Util.HTML_StartRow())
                                ' Start and end of the range get separate editors, each tagged
                                ' with its own field name and the pair's array position.
                                stb.Append(AddCell("Start:", "setrangestart", pair.RangeStart.ToString, index, dv, 10))
                                stb.Append("</tr>" & vbCrLf)
                                stb.Append(Web_UI_Util.HTML_StartRow())
                                stb.Append(AddCell("End:", "setrangeend", pair.RangeEnd.ToString, index, dv, 10))
                                stb.Append("</tr>" & vbCrLf)
                                stb.Append("</table>" & vbCrLf)
                                stb.Append("</td>")

                                ' This second cell holds every range-specific setting: prefix,
                                ' suffix, decimal places, the three flag checkboxes, value offset,
                                ' control type and control use.
                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & Web_UI_Util.HTML_StartTable(0, -1, -1))
                                stb.Append(Web_UI_Util.HTML_StartRow())
                                stb.Append(AddCell("Prefix:", "RangeStatusPrefix", pair.RangeStatusPrefix, index, dv, 10))
                                stb.Append("</tr>" & vbCrLf)
                                stb.Append(Web_UI_Util.HTML_StartRow())
                                stb.Append(AddCell("Suffix:", "RangeStatusSufix", pair.RangeStatusSuffix, index, dv, 10))
                                stb.Append("</tr>" & vbCrLf)
                                stb.Append(Web_UI_Util.HTML_StartRow())
                                stb.Append(AddCell("Dec Places:", "RangeStatusDecimals", pair.RangeStatusDecimals.ToString, index, dv, 10))
                                stb.Append("</tr>" & vbCrLf)

                                stb.Append(Web_UI_Util.HTML_StartRow())
                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                ' Each checkbox sits in its own form with a distinct action name
                                ' plus ref and index, and idindex is bumped after each so the next
                                ' form and checkbox ids differ.
                                stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                stb.Append("<input name='action' value='IncludeValues' type='hidden'>")
                                stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")

                                Dim cb As New clsJQuery.jqCheckBox("IncludeValues_" & idindex.ToString, "Include Values", PAGE_NAME, True, True)
                                idindex += 1
                                ' The checkbox starts unchecked, and is checked only when the
                                ' pair's flag is set.
                                If pair.IncludeValues Then cb.checked = True
                                stb.Append(cb.Build)


                                stb.Append(FormEnd())

                                stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                stb.Append("<input name='action' value='HasAdditionalData' type='hidden'>")
                                stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")

                                Dim adcb As New clsJQuery.jqCheckBox("HasAdditionalData_" & idindex.ToString, "Has Additional Data", PAGE_NAME, True, True)
                                idindex += 1
                                If pair.HasAdditionalData Then adcb.checked = True
                                stb.Append(adcb.Build)
                                stb.Append(FormEnd())

                                stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                stb.Append("<input name='action' value='HasScale' type='hidden'>")
                                stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")

                                Dim scb As New clsJQuery.jqCheckBox("HasScale_" & idindex.ToString, "Has Scale", PAGE_NAME, True, True)
                                idindex += 1
                                If pair.HasScale Then scb.checked = True
                                stb.Append(scb.Build)
                                stb.Append(FormEnd())

                                stb.Append("</td>")


                                stb.Append("</tr>" & vbCrLf)

                                stb.Append(Web_UI_Util.HTML_StartRow())
                                ' Value Offset is passed as pair.ValueOffset directly, without the
                                ' ToString used for the range bounds.
                                stb.Append(AddCell("Value Offset:", "ValueOffset", pair.ValueOffset, index, dv, 10))
                                stb.Append("</tr>" & vbCrLf)


                                ' The control-type selector is offered only for pairs that can act
                                ' as controls (Both or Control); status-only ranges skip this row.
                                If pair.ControlStatus = ePairStatusControl.Both Or pair.ControlStatus = ePairStatusControl.Control Then
                                    stb.Append(Web_UI_Util.HTML_StartRow())
                                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & "Control Type:" & "</td>")

                                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                    stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                                    stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                    stb.Append("<input name='action' value='ControlType' type='hidden'>")
                                    stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")


                                    Dim ddl As New clsJQuery.jqDropList("controltype_" & idindex.ToString, PAGE_NAME, True)
                                    ' sel is cleared before each item so only the entry matching
                                    ' pair.Render is preselected; if Render matches none of the
                                    ' four types, no entry is marked selected.
                                    Dim sel As Boolean = False
                                    If pair.Render = Enums.CAPIControlType.TextBox_Number Then sel = True
                                    ddl.AddItem("Text Box", Enums.CAPIControlType.TextBox_Number, sel)
                                    sel = False
                                    If pair.Render = Enums.CAPIControlType.ValuesRange Then sel = True
                                    ddl.AddItem("Drop List", Enums.CAPIControlType.ValuesRange, sel)
                                    sel = False
                                    If pair.Render = Enums.CAPIControlType.ValuesRangeSlider Then sel = True
                                    ddl.AddItem("Slider", Enums.CAPIControlType.ValuesRangeSlider, sel)
                                    sel = False
                                    If pair.Render = Enums.CAPIControlType.Color_Picker Then sel = True
                                    ddl.AddItem("Color Picker", Enums.CAPIControlType.Color_Picker, sel)
                                    stb.Append(ddl.Build())

                                    stb.Append(FormEnd())
                                    idindex += 1
                                    stb.Append("</td>")
                                    stb.Append("</tr>" & vbCrLf)
                                End If

                                stb.Append(Web_UI_Util.HTML_StartRow())
                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & "Control Use:" & "</td>")

                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                                stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                stb.Append("<input name='action' value='SetControlUse' type='hidden'>")
                                stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")


                                ' The droplist comes from BuildControlUseDropList using the pair
                                ' and its array position; this method only wraps it in a form.
                                Dim dl As clsJQuery.jqDropList = BuildControlUseDropList(pair, index)
                                stb.Append(dl.Build())
                                stb.Append(FormEnd())

                                idindex += 1
                                stb.Append("</td>")
                                stb.Append("</tr>" & vbCrLf)


                                stb.Append("</table>" & vbCrLf)
                                stb.Append("</td>")
                            Else

                                'Single Value Pair
                                stb.Append(AddCell("", "setsinglevalue", pair.Value.ToString, index, dv, 10))

                                ' The status cell shows the text produced by GetPairString for the
                                ' pair's own value, using the device's scale text and additional
                                ' display data, and the pair itself is also passed to AddCell.
                                stb.Append(AddCell("", "setstring", pair.GetPairString(pair.Value, dv.HSScaleText, dv.HSAdditionalDisplayData), index, dv, 40, pair))


                            End If
                            ' Row, column and column span come from the pair's Render_Location and
                            ' are rendered identically for range and single pairs.
                            stb.Append(AddCell("", "setrow", CStr(pair.Render_Location.Row), index, dv, 4))
                            stb.Append(AddCell("", "setcol", CStr(pair.Render_Location.Column), index, dv, 4))
                            stb.Append(AddCell("", "setcolspan", CStr(pair.Render_Location.ColumnSpan), index, dv, 4))

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))

                            stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                            stb.Append("<input name='action' value='SetControlStatus' type='hidden'>")
                            stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")

                            ' The three radio options mirror the B/C/S roles used when building
                            ' sort keys; the current role picks which option starts checked.
                            Dim rb As New clsJQuery.jqRadioButton("StatusControl_" & idindex.ToString, PAGE_NAME, True)
                            rb.values.Add("both", "Both")
                            rb.values.Add("control", "Control")
                            rb.values.Add("status", "Status")

                            Select Case pair.ControlStatus
                                Case ePairStatusControl.Both
                                    rb.checked = "both"
                                Case ePairStatusControl.Control
                                    rb.checked = "control"
                                Case ePairStatusControl.Status
                                    rb.checked = "status"
                            End Select

                            stb.Append(rb.Build)
                            stb.Append(FormEnd())
                            idindex += 1
                            stb.Append("</td>")


                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))

                            ' Unlike the other per-pair forms, this one carries no action field;
                            ' only ref, index and the delvsp_ button id identify what is
                            ' submitted.
                            stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                            stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                            Dim deletebutton As New clsJQuery.jqButton("delvsp_" & idindex.ToString, "Delete", PAGE_NAME, True)
                            idindex += 1
                            stb.Append(deletebutton.Build())
                            stb.Append(FormEnd())
                            stb.Append("</td></tr>" & vbCrLf)


                            ' Incremented only after a full row, including its Delete cell, has
                            ' been written.
                            Me.rowindex += 1

                        Next
                    End If
                End If

                'Add Buttons to add new status value pairs
                stb.Append(Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tablecolumn", 7, Classes.HTML_Align.CENTER) & "<b>Add New Status Text</b>")
                stb.Append("</td></tr>" & vbCrLf)
                ' The two add buttons sit in a nested table spanning all 7 status columns and
                ' carry only the device ref, with fixed button ids.
                stb.Append(Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tablecell", 7) & Web_UI_Util.HTML_StartTable(0, -1, -1))
                stb.Append(Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tablecell", 1))
                ' Here idindex is advanced right after FormStart, so the next form still gets a
                ' fresh id.
                stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                Me.idindex += 1
                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                Dim newbutton As New clsJQuery.jqButton("addvspsingle", "Add New Single Value", PAGE_NAME, True)
                stb.Append(newbutton.Build())
                stb.Append(FormEnd())
                stb.Append("</td>")

                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                Me.idindex += 1
                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                Dim newRangebutton As New clsJQuery.jqButton("addvsprange", "Add New Range Value", PAGE_NAME, True)
                stb.Append(newRangebutton.Build())
                stb.Append(FormEnd())
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)

                stb.Append("<br>")

            End If


            ' Graphic pairs are checked separately from status pairs. When they are protected, a
            ' notice is appended and the method returns at once, so neither the graphic table nor
            ' the Done form is emitted.
            If (Not dv.VGPairs Is Nothing) AndAlso dv.VGPairs.PairsProtected AndAlso Not String.IsNullOrEmpty(dv.HSInterface.Trim) Then

                stb.Append("<br>" & vbNewLine & "<br>" & vbNewLine & vbNewLine)

                stb.Append("<b>" & Web_UI_Util.HTML_StartFont("#FF0000"))
                stb.Append("<br>" & vbNewLine & "The graphic pairs for this device are protected from editing by the plug-in " & dv.HSInterface & "<br>" & vbNewLine)
                stb.Append("</font></b>")
                Return stb.ToString

            ElseIf (dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_GRAPHICS_DISPLAY)) Then
                ' This flag also returns early, leaving out the graphic table and the Done button.
                stb.Append("Device settings prevent editing/adding value/graphics pairs")
                Return stb.ToString

            End If


            ' The graphic table has four columns: Value, Graphic, Graphic Path and a buttons
            ' column.
            stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100) & vbNewLine)
            stb.Append(Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tableheader", 7) & "Edit Status Graphic for device " & dv.HSName)
            stb.Append("</td></tr>" & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow & Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Value")
            stb.Append("</td>" & Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Graphic")
            stb.Append("</td>" & Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "Graphic Path")
            stb.Append("</td>" & Web_UI_Util.HTML_StartCell("tablecolumn", 1) & "")
            stb.Append("</td></tr>" & vbCrLf)


            ' Reset so the array positions recorded for graphic pairs start at zero, independent
            ' of the status loop above.
            index = 0

            ' When this is Nothing, the table keeps only its headers and the add buttons below.
            Dim vgp() As HomeSeerAPI.VSVGPairs.VGPair = dv.VGPairs.GetAllPairs
            If Not vgp Is Nothing Then
                ' Each key pairs the value or range start with the array position, so graphic
                ' pairs that share a value or range start each get their own row.
                Dim ht As New SortedList

                ' SortedList orders Tuple keys by the first item, then by the second. Example:
                ' values 5, 2, 5 at positions 0, 1, 2 display as 2 (pos 1), 5 (pos 0), 5 (pos 2).
                For Each v As HomeSeerAPI.VSVGPairs.VGPair In vgp
                    Dim item As New clsSort
                    item.index = index

                    item.vgp = v

                    If v.PairType = VSVGPairs.VSVGPairType.Range Then
                        'Range Pair
                        ht.Add(Tuple.Create(v.RangeStart, index), item)
                    Else
                        ht.Add(Tuple.Create(v.Value, index), item)
                    End If

                    index += 1
                Next

                ' Enumerating the SortedList yields entries in key order, which is the display
                ' order of the graphic rows.
                Dim pairenum As IDictionaryEnumerator = ht.GetEnumerator

                While pairenum.MoveNext
                    Dim pair As DictionaryEntry = pairenum.Current
                    Dim item As clsSort = pair.Value
                    Dim v = item.vgp

                    ' As in the status table, hidden fields and control ids carry the pair's
                    ' original array position.
                    index = item.index

                    stb.Append(Web_UI_Util.HTML_StartRow())

                    If v.PairType = VSVGPairs.VSVGPairType.Range Then
                        'Range Pair
                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & Web_UI_Util.HTML_StartTable(0, -1, -1))
                        stb.Append(Web_UI_Util.HTML_StartRow())
                        stb.Append(AddCell("Start:", "setrangestartvg", v.RangeStart.ToString, index, dv, 10))
                        stb.Append(AddCell("End:", "setrangeendvg", v.RangeEnd.ToString, index, dv, 10))
                        stb.Append("</tr>" & vbCrLf)
                        stb.Append("</table>" & vbCrLf)
                        stb.Append("</td>")

                    Else

                        'Single Value Pair
                        stb.Append(AddCell("", "setsinglevaluevg", v.Value.ToString, index, dv, 10))

                    End If

                    stb.Append("</td>" & Web_UI_Util.HTML_StartCell("tablecell", 1))
                    ' The graphic is looked up with the pair's Value for both single and range
                    ' pairs; the same lookup fills both the image cell and the path text.
                    Dim graphicfile As String = v.GetGraphic(v.Value)
                    ' The wrapper id is built from the array position, giving each graphic pair's
                    ' image a distinct element id.
                    stb.Append("<div id='image" & index.ToString & "'>")
                    stb.Append(Web_UI_Util.HTML_Graphic(graphicfile, 0, 0))
                    stb.Append("</div>")

                    stb.Append("</td>" & Web_UI_Util.HTML_StartCell("tablecell", 1))
                    stb.Append(v.GetGraphic(v.Value))

                    stb.Append("</td>" & Web_UI_Util.HTML_StartCell("tablecell", 1))

                    stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
                    stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                    ' Edit and Delete button ids use the array position rather than idindex, so
                    ' the position can be read back from the button name.
                    Dim editbutton As New clsJQuery.jqButton("editvsg_" & index.ToString, "Edit", PAGE_NAME, True)
                    stb.Append(editbutton.Build())
                    Dim deletebutton As New clsJQuery.jqButton("deletevsg_" & index.ToString, "Delete", PAGE_NAME, True)
                    stb.Append(deletebutton.Build())
                    stb.Append(FormEnd())
                    stb.Append("</td></tr>" & vbCrLf)
                    ' idindex still advances once per graphic row to keep the next form id unique.
                    idindex += 1
                End While

            End If

            'Add Buttons to add new status graphic pairs
            stb.Append(Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tablecell", 4) & Web_UI_Util.HTML_StartTable(0, -1, -1))
            ' As for status pairs, two fixed-id buttons add a single or range graphic, each in its
            ' own form carrying only the device ref.
            stb.Append(Web_UI_Util.HTML_StartRow() & Web_UI_Util.HTML_StartCell("tablecell", 3))
            stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
            Me.idindex += 1
            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
            Dim newGraphicButton As New clsJQuery.jqButton("addvsgsingle", "Add New Single Graphic", PAGE_NAME, True)
            stb.Append(newGraphicButton.Build())
            stb.Append(FormEnd())
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 4))
            stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
            Me.idindex += 1
            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
            Dim newRangeGraphicButton As New clsJQuery.jqButton("addvsgrange", "Add New Range Graphic", PAGE_NAME, True)
            stb.Append(newRangeGraphicButton.Build())
            stb.Append(FormEnd())
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)

            stb.Append("<br>")

            ' This form posts back with action edit_device and the device ref; it is reached only
            ' when neither early return above was taken.
            stb.Append(FormStart("mod_device_info", "ModDeviceInfo", "Post"))
            stb.Append("<input name='action' value='edit_device' type='hidden'>")
            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
            Dim DeviceInfoDone As New clsJQuery.jqButton("devdonestatusgraphics", "Done", PAGE_NAME, True)
            stb.Append(DeviceInfoDone.Build())
            stb.Append(FormEnd())
        Catch ex As Exception
            ' The failure is logged through WriteMon, and the returned text includes both the
            ' message and the stack trace.
            WriteMon("Error", "Building page deviceutility: " & ex.Message)
            Return "error: " & ex.Message & ":" & ex.StackTrace
        End Try

        ' Reached on the normal path, including when the NO_STATUS_DISPLAY branch skipped the
        ' status table.
        Return stb.ToString

    End Function
#End Region

End Class
