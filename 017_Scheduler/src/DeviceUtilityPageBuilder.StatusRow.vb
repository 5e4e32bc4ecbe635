' Builds the HTML for one device's row on the device management page, along with the markup for
' that device's controls. GetStatusRow writes the cells in a fixed order: select checkbox,
' optional ref, image, status, categories, locations, name link, optional code, type and
' last-change cells, and controls. As a side effect it records sort data into the view state. The
' control cell comes from GetStatusPage_Control, which returns nothing, a single popup button, or
' the result of AddControlsRow. AddControlsRow turns each CAPI control into HTML, bumping the
' shared iUnique counter for every control built, and lays the pieces out either in a row/column
' grid or one after another.
Imports Newtonsoft.Json
Imports Scheduler.Classes

Imports Scheduler.clsDeviceUtility

Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Device_Utility"

    ''' <summary>
    ''' Gets status row for device management page
    ''' </summary>
    ''' <param name="dv">The device.</param>
    ''' <param name="VD">The view sort state data.</param>
    ''' <param name="tablecellclass">The tablecellclass.</param>
    ''' <returns>System.String.</returns>
    Private Function GetStatusRow(ByRef dv As DeviceClass, ByRef VD As clsSelector.clsViewSortStateData, ByVal tablecellclass As String) As String

        Dim stb As New System.Text.StringBuilder
        Dim VDD As clsSelector.clsViewSortStateData.ViewDeviceStateData
        Dim sAppend As New System.Text.StringBuilder
        Dim sDevLastChange As New System.Text.StringBuilder
        Dim sdev As New System.Text.StringBuilder

        stb.Append("<tr id='row_" & dv.HSRef.ToString & "'>")

        ' row select checkbox
        stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1, HTML_Align.CENTER, True))
        ' The checkbox id "chkop_<ref>" ties the selection to the device ref. Its checked state is
        ' restored from checkedDevices, and any failure there is swallowed so the row still
        ' renders, unchecked.
        Dim cbSelectToggle As New clsJQuery.jqCheckBox("chkop_" & dv.HSRef.ToString, "", PAGE_NAME, True, False) With {
            .className = "checkselect"
        }
        Try
            If checkedDevices.Contains(dv.HSRef.ToString) Then
                cbSelectToggle.checked = True
            End If
        Catch ex As Exception

        End Try

        stb.Append(cbSelectToggle.Build)

        'capture what is needed for sorting on VD 
        VDD = Nothing
        ' Copies the ref, value, string, last-change time and invalid flag into the view state so
        ' rows can be sorted later. If VDDAdd fails, the error is ignored and the row is still
        ' built.
        VDD.ref = dv.HSRef
        VDD.Value = dv.HSdevValue
        VDD.sString = dv.HSdevString
        VDD.Last = dv.HSLast_Change
        VDD.InvalidValue = dv.InvalidValue
        Try
            VD.VDDAdd(VDD)
        Catch ex As Exception
        End Try

        ' Closes the checkbox cell that was opened before the sort capture; the capture writes no
        ' HTML.
        stb.Append("</td>")
        'device ref
        If gEnableDeviceRefColumn Then
            stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1, HTML_Align.LEFT, True))
            stb.Append(dv.HSRef.ToString)
            stb.Append("</td>")
        End If

        ' device image
        If gColShowDeviceImage Then
            stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1))
            Dim url, astring As String
            url = ""
            astring = ""

            ' Fills url and astring by reference, but only astring is used. When it is empty, the
            ' image cell is left empty.
            GetDeviceImagePathsForHTML(dv, url, astring)

            'put the alt status in the img tag.
            Dim sALT As String = astring

            If sALT <> "" Then
                stb.Append("<img style='vertical-align:middle;max-width:32px; max-height:32px;' src='" & sALT & "' >")
            End If

            stb.Append("</td>" & vbCrLf)
        End If

        ' sAppend is shared between the status cell and the control cell, so it is cleared before
        ' each use.
        sAppend.Length = 0

        ' Uses per-device ids ("dv<ref>" on the cell, "dv_Status<ref>" on the span) so each row's
        ' status element is distinct.
        stb.Append("<td id=""dv" & dv.HSRef.ToString & """ Class=""" & tablecellclass & """>")
        GetStatusPage_Status(dv, sAppend)
        stb.Append(Web_UI_Util.HTML_WrapSpan("dv_Status" & dv.HSRef.ToString, sAppend.ToString))
        stb.Append("</td>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1, , , , , , , "cell_category"))

        'replace the categories with the grouped version
        stb.Append("<div id='div_category'>")
        ' Categories are joined with "<br>" so each one shows on its own line. A Nothing or empty
        ' array leaves the div empty.
        Dim cat() As String = gCategories.GetCategoriesForDevice(dv.HSRef)
        If cat IsNot Nothing AndAlso cat.Count > 0 Then
            Dim newcategory = String.Join("<br>", cat)
            stb.Append(newcategory)
        End If

        stb.Append("</div>")
        stb.Append("</td>" & vbCrLf)

        ' bLocationFirst picks the column order: Location then Location2 when True, otherwise
        ' Location2 then Location. Location is emitted either way; Location2 only when
        ' bUseLocation2 is set.
        If bLocationFirst = True Then

            stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1))
            stb.Append(dv.HSLocation)
            stb.Append("</td>" & vbCrLf)

            If bUseLocation2 = True Then

                stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1))
                stb.Append(dv.HSLocation2)
                stb.Append("</td>" & vbCrLf)

            End If

        Else

            If bUseLocation2 = True Then

                stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1))
                stb.Append(dv.HSLocation2)
                stb.Append("</td>" & vbCrLf)

            End If

            stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1))
            stb.Append(dv.HSLocation)
            stb.Append("</td>" & vbCrLf)

        End If

        stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass & "_frn", 1))

        ' A blank or whitespace-only name is shown as underscores so the link still has visible
        ' text.
        Dim sDevName As String = IIf(dv.HSName.Trim = "", "______", dv.HSName)
        ' Only names over 30 characters with no space are passed to BreakString with 20, since
        ' names with spaces can already wrap. For example, a 35-character name without spaces is
        ' broken, but a 35-character name containing a space is not.
        If sDevName.Length > 30 And (Not sDevName.Contains(" ")) Then
            sDevName = BreakString(sDevName, 20)
        End If
        ' device name
        Dim bname As New clsJQuery.jqButton("name" & dv.HSRef.ToString, sDevName, PAGE_NAME, False)
        ' The name renders as a hyperlink button that opens this device in edit mode.
        bname.url = "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1"
        bname.hyperlink = True
        bname.className = "device_management_name"
        stb.Append(bname.Build)
        stb.Append("</td>" & vbCrLf)

        ' device code
        If gColCode Then
            stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1))

            ' An empty or whitespace-only address gets a non-breaking space so the cell is not
            ' blank.
            If dv.HSAddress.Trim = "" Then
                stb.Append(Web_UI_Util.AddNBSP(1))
            Else
                stb.Append(dv.HSAddress)
            End If

            stb.Append("</td>" & vbCrLf)
        End If

        ' device type
        If gColType Then
            stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1))
            ' Reuses sDevName for the type string. Unlike the name, any type over 30 characters is
            ' broken, whether or not it contains spaces.
            sDevName = dv.HSDevice_Type_String
            If sDevName.Length > 30 Then
                sDevName = BreakString(sDevName, 20)
            End If
            stb.Append(sDevName)
            stb.Append("</td>" & vbCrLf)
        End If

        'last change
        If gColLastChange Then
            stb.Append(Web_UI_Util.HTML_StartCell(tablecellclass, 1))
            sDevLastChange.Length = 0
            ' When TimeLastChange reports "unknown" (ignoring case and surrounding spaces), ten
            ' non-breaking spaces fill the cell. Otherwise the formatted date is split at its
            ' first space into two lines, so "A B C" becomes "A<br>B C".
            If TimeLastChange(dv).Trim.ToLower = "unknown" Then
                sDevLastChange.Append(Web_UI_Util.AddNBSP(10))
            Else
                Dim sLast_Change As String = FormatDate(dv.HSLast_Change, True)
                Dim iSplit As Integer = sLast_Change.IndexOf(" ")
                sLast_Change = sLast_Change.Substring(0, iSplit) & "<br>" & sLast_Change.Substring(iSplit + 1)
                sDevLastChange.Append(sLast_Change)
            End If
            sdev.Length = 0
            sdev.Append(sDevLastChange.ToString)
            stb.Append(Web_UI_Util.HTML_WrapSpan("dv_Time" & dv.HSRef.ToString, sdev.ToString))
            stb.Append("</td>" & vbCrLf)
        Else
            ' With the column hidden, the "dv_Time<ref>" span is still emitted, empty because sdev
            ' was never filled, with False passed to HTML_WrapSpan.
            stb.Append(Web_UI_Util.HTML_WrapSpan("dv_Time" & dv.HSRef.ToString, sdev.ToString, False))
        End If

        ' The control cell begins with a "bm<ref>" anchor and a hidden "bookmark" field holding
        ' the ref, followed by the controls markup.
        stb.Append("<td id=""dx" & dv.HSRef.ToString & """ class=""" & tablecellclass & """>" & vbCrLf)
        sAppend.Length = 0
        sAppend.Append("<a name=""bm" & dv.HSRef.ToString & """></a>" & vbCrLf)
        sAppend.Append(Web_UI_Util.AddHidden("bookmark", dv.HSRef.ToString) & vbCrLf)
        sAppend.Append(GetStatusPage_Control(dv))
        stb.Append(Web_UI_Util.HTML_WrapSpan("dv_Control" & dv.HSRef.ToString, sAppend.ToString))
        stb.Append("</td>" & vbCrLf)

        stb.Append("</tr>" & vbCrLf)

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Returns an empty string when the device is missing, is status-only, has no controls, or
    ''' CheckUserAccess(USER_GUEST) returns True.
    ''' </summary>
    Friend Function GetStatusPage_Control(ByRef dv As DeviceClass) As String
        ' The guest check runs before the Nothing check, so guests get an empty string whatever
        ' device is passed.
        If Global_Utils.CheckUserAccess(USER_GUEST) Then Return ""
        If dv Is Nothing Then Return ""
        ' Tests the STATUS_ONLY bit of Misc; any device with that bit set gets no controls.
        If (dv.Misc And HomeSeerAPI.Enums.dvMISC.STATUS_ONLY) > 0 Then Return ""
        Dim html = New Text.StringBuilder
        Dim colCC As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)
        ' With CONTROL_POPUP set and at least one control, only a "Control..." button with id
        ' "popupbutton_<ref>" is returned and no controls are rendered inline.
        If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP) AndAlso colCC.Count > 0 Then
            ' Add a button so the control can be clicked to show the popup list
            Dim jbutton As New clsJQuery.jqButton("popupbutton_" & dv.HSRef.ToString, "Control...", PageName, False)
            html.Append(jbutton.Build)
            Return html.ToString
        ElseIf colCC.Count > 0 Then
            Return AddControlsRow(dv, colCC, PAGE_NAME)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Builds the HTML for a device's controls. colcc entries have a Nothing ControlString (and, in
    ''' the second pass, an empty Label) replaced with "" in place.
    ''' </summary>
    Public Function AddControlsRow(ByRef dv As DeviceClass, ByRef colcc As List(Of HomeSeerAPI.CAPI.CAPIControl), ByVal PageName As String) As String

        Dim stb As New System.Text.StringBuilder
        Dim cc As HomeSeerAPI.CAPI.CAPIControl
        Dim colSort As New Collection
        Dim colStatusJSON As New List(Of HomeSeerAPI.CAPI.CAPIControl)
        Dim colListControls As New List(Of HomeSeerAPI.CAPI.CAPIControl)

        Dim maxrow, maxcol As Integer

        ' First pass: text boxes, buttons, ranges and color pickers are built to HTML immediately,
        ' each with a fresh iUnique. List-text controls are held back so they can be grouped, and
        ' Nothing entries are skipped.
        For Each cc In colcc
            If cc IsNot Nothing Then
                If cc.ControlString Is Nothing Then
                    cc.ControlString = ""
                End If
                Select Case cc.ControlType
                    Case HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List
                        colListControls.Add(cc)
                    Case HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List
                        colListControls.Add(cc)
                    Case HomeSeerAPI.Enums.CAPIControlType.TextBox_Number, HomeSeerAPI.Enums.CAPIControlType.TextBox_String
                        iUnique = iUnique + 1
                        colSort.Add(New ControlSort(BuildCAPIControlForScreen(cc, dv, iUnique, PageName, Nothing, True), cc.ControlLoc_Row, cc.ControlLoc_Column, cc.ControlLoc_ColumnSpan, False))
                    Case HomeSeerAPI.Enums.CAPIControlType.Button, HomeSeerAPI.Enums.CAPIControlType.Button_Script
                        iUnique = iUnique + 1
                        colSort.Add(New ControlSort(BuildCAPIControlForScreen(cc, dv, iUnique, PageName, Nothing, True), cc.ControlLoc_Row, cc.ControlLoc_Column, cc.ControlLoc_ColumnSpan, False))
                    Case HomeSeerAPI.Enums.CAPIControlType.ValuesRange, HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider
                        iUnique = iUnique + 1
                        colSort.Add(New ControlSort(BuildCAPIControlForScreen(cc, dv, iUnique, PageName, Nothing, True), cc.ControlLoc_Row, cc.ControlLoc_Column, cc.ControlLoc_ColumnSpan, False))
                    Case HomeSeerAPI.Enums.CAPIControlType.Color_Picker
                        iUnique = iUnique + 1
                        colSort.Add(New ControlSort(BuildCAPIControlForScreen(cc, dv, iUnique, PageName, Nothing, True), cc.ControlLoc_Row, cc.ControlLoc_Column, cc.ControlLoc_ColumnSpan, False))
                End Select
            End If
        Next

        ' Second pass: Values controls join the list group after the list-text ones, and
        ' Radio_Option controls form their own group. This order fixes which control comes first
        ' in each group.
        For Each cc In colcc
            If cc IsNot Nothing Then
                If cc.ControlString Is Nothing Then
                    cc.ControlString = ""
                End If
                If Global_Utils.StringIsNullOrEmpty(cc.Label) Then
                    cc.Label = ""
                End If
                Select Case cc.ControlType
                    Case HomeSeerAPI.Enums.CAPIControlType.Values
                        colListControls.Add(cc)
                    Case HomeSeerAPI.Enums.CAPIControlType.Radio_Option
                        colStatusJSON.Add(cc)
                End Select
            End If
        Next

        'use the first control in the list to build all of the possible values arrays
        If colListControls.Count > 0 Then
            ' One widget is built for the whole list group. The first control supplies its
            ' position and the full list is passed in to supply all the values.
            cc = colListControls(0)
            iUnique = iUnique + 1
            colSort.Add(New ControlSort(BuildCAPIControlForScreen(cc, dv, iUnique, PageName, colListControls, True), cc.ControlLoc_Row, cc.ControlLoc_Column, cc.ControlLoc_ColumnSpan, False))
        End If


        If colStatusJSON.Count > 0 Then
            cc = colStatusJSON(0)
            iUnique = iUnique + 1
            ' The radio options are built the same way, as one widget positioned by the first
            ' radio option and given the whole group.
            colSort.Add(New ControlSort(BuildCAPIControlForScreen(cc, dv, iUnique, PageName, colStatusJSON, True), cc.ControlLoc_Row, cc.ControlLoc_Column, cc.ControlLoc_ColumnSpan, False))
        End If

        Dim bUsePositionTable As Boolean = True
        Dim foundlocation As Boolean = False
        ' Grid layout is used only if at least one control has both a row and a column above zero.
        ' Otherwise the HTML pieces are concatenated in collection order.
        For Each co As ControlSort In colSort
            If co.row > 0 AndAlso co.col > 0 Then
                foundlocation = True
                Exit For
            End If
        Next
        If foundlocation = False Then
            bUsePositionTable = False
        End If

        If foundlocation = True Then
            For Each co As ControlSort In colSort
                ' maxrow and maxcol start at zero and grow to the largest row and column found,
                ' which sets the grid size.
                If co.row > maxrow Then maxrow = co.row
                If co.col > maxcol Then maxcol = co.col
            Next
        End If


        If bUsePositionTable = True Then

            stb.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "UnPaddedCell", "control_inline_table"))

            ' Rows and columns are walked from 1, so a control with a zero row or column is never
            ' placed in the grid. Empty slots get a non-breaking space.
            For r As Integer = 1 To maxrow

                stb.Append(Web_UI_Util.HTML_StartRow())

                For c As Integer = 1 To maxcol 'cols

                    Dim bfound As Boolean = False

                    For Each co As ControlSort In colSort
                        If co.row = r And co.col = c Then
                            stb.Append(Web_UI_Util.HTML_StartCell("UnPaddedCell", IIf(co.colspan > 0, co.colspan, 1)))
                            stb.Append(co.html)
                            stb.Append("</td>")
                            bfound = True
                            ' Advancing c past the spanned columns stops them being padded. For
                            ' example, a control at column 1 with colspan 2 sets c to 2, and Next
                            ' moves on to column 3.
                            If co.colspan > 1 Then
                                c = c + co.colspan - 1
                            End If
                        End If
                    Next

                    If bfound = False Then
                        stb.Append(Web_UI_Util.HTML_StartCell("UnPaddedCell", 1))
                        stb.Append(Web_UI_Util.AddNBSP(1))
                        stb.Append("</td>")
                    End If
                Next
                stb.Append("</tr>" & vbCrLf)
            Next
            stb.Append("</table>" & vbCrLf)
        Else
            For Each co As ControlSort In colSort
                ' In the fallback path, controls whose HTML is empty are skipped and the rest are
                ' appended one after another.
                If co.html <> "" Then
                    stb.Append(co.html)
                End If
            Next
        End If

        Return stb.ToString

    End Function

#End Region

End Class
