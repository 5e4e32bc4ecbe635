' Renders a device's controls as Bootstrap HTML fragments and supplies a set of Linux and platform
' status helpers. controls_row and controlsall first confirm that the device has controls, then
' call BuildControls. BuildControls looks up the device and places each control into a
' two-dimensional col_item grid, using the control's own row and column, a three-wide stacked
' fallback, or a single column. It builds each control's markup and then emits either one grid row
' or the whole grid. The sizing steps at the start set the col_items array and the
' max_rows/max_cols bounds that placement and rendering both use, so they must run before any
' control is placed. The Linux helpers are independent of the rendering code, and the
' authorization check reads the shared last_authorized timestamp.
Imports System
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI
Imports HomeSeerAPI
Imports HS_Raspberry.Linux
Imports Scheduler.Classes
Imports Scheduler.User_Defined_Trigger_Selection
Imports System.Text.RegularExpressions

Partial Module Global_UtilsHS4

    Partial Class functions
        ''' <summary>
        ''' Time of the last Linux tools authorization, which linux_tools_authorized treats as valid
        ''' for ten minutes. Because it is Shared, one value serves every caller; until it is
        ''' assigned it holds DateTime.MinValue, so the check fails.
        ''' </summary>
        Public Shared last_authorized As DateTime

        ''' <summary>
        ''' Builds the HTML for a device's controls. When honor_row_col is True, row selects the
        ''' output: 0 gives the full grid and n gives only grid row n. When it is False, every
        ''' control goes down a single column. ignore_misc_control_popup bypasses the device's
        ''' CONTROL_POPUP flag, which would otherwise replace everything with one modal button. Any
        ''' exception lands in the empty Catch and falls out of the function without a Return, so
        ''' the caller then receives Nothing rather than an empty string.
        ''' </summary>
        Private Shared Function BuildControls(ByVal ref As String, ByVal row As Integer, ByVal honor_row_col As Boolean, ByVal ignore_misc_control_popup As Boolean) As String
            Try

                ' An unknown device reference yields an empty string before any controls are
                ' fetched.
                Dim dv As DeviceClass = Global_Utils.GetDeviceByRef(ref)
                If (dv Is Nothing) Then
                    Return ""
                End If
                Dim s As StringBuilder = New StringBuilder


                Dim controls_as_modals As List(Of HomeSeerAPI.CAPI.CAPIControl) = New List(Of HomeSeerAPI.CAPI.CAPIControl)
                Dim controls_as_buttons As List(Of HomeSeerAPI.CAPI.CAPIControl) = New List(Of HomeSeerAPI.CAPI.CAPIControl)

                ' Missing grid positions, labels and control strings on these controls are filled
                ' in further down before they are used.
                Dim all_controls As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(ref, True)
                ' control_count is the next free row in single-column mode, and
                ' stack_row/stack_col are the next free cell in stacked mode. controls_built makes
                ' sure the grouped Values drop-down or the list select is built only once per
                ' device.
                Dim control_count As Integer = 0
                Dim stack_row As Integer = 0
                Dim stack_col As Integer = 0
                Dim controls_built As Boolean = False

                Dim is_tile_control As Boolean = False

                ' col_items holds the built markup for each zero-based grid cell. col_filled marks
                ' the cells that are already claimed, so that two controls declaring the same
                ' position can be detected.
                Dim col_items(,) As col_item
                Dim max_rows As Integer = 0
                Dim max_cols As Integer = 0
                Dim col_filled(,) As Integer
                ' Set when the declared positions cannot be used (a duplicate cell, an
                ' out-of-range index or an error while sizing). The controls are then packed three
                ' per row in list order.
                Dim do_stacked As Boolean = False

                ' A device whose first control is Single_Text_from_List is drawn as a single
                ' drop-down tile that only appears on the first row, so requests for rows 2 and 3
                ' return nothing. The Count here is read before the Nothing test on the next If,
                ' so a Nothing list throws and ends in the outer Catch.
                If all_controls.Count > 0 AndAlso all_controls(0).ControlType = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Then
                    is_tile_control = True
                    If row = 2 Or row = 3 Then
                        Return ""
                    End If
                End If

                If Not all_controls Is Nothing AndAlso all_controls.Count > 0 Then

                    If is_tile_control Then 'this control should not be honoring the row/col
                        honor_row_col = False
                        ' Tile controls ignore grid positions, and only cell (0,0) is ever used,
                        ' so a one-by-two array is enough.
                        ReDim col_items(0, 1)
                        ReDim col_filled(0, 1)
                    Else
                        If honor_row_col Then
                            ' Controls without a position get one: row 0 becomes the current
                            ' automatic row, and column 0 takes the next automatic column,
                            ' wrapping after column 3. For example, four unplaced controls get
                            ' (1,1), (1,2), (1,3) and (2,1). Only automatically assigned columns
                            ' advance the counters. max_rows and max_cols end up as the largest
                            ' row and column seen.
                            Dim c_row As Integer = 1
                            Dim c_col As Integer = 1
                            'determine if any controls conflict with each other meaning they got placed in the same grid location
                            Try
                                For Each cc As HomeSeerAPI.CAPI.CAPIControl In all_controls
                                    If cc.ControlLoc_Row = 0 Then cc.ControlLoc_Row = c_row
                                    If cc.ControlLoc_Row > max_rows Then max_rows = cc.ControlLoc_Row
                                    If cc.ControlLoc_Column = 0 Then
                                        cc.ControlLoc_Column = c_col
                                        c_col += 1
                                        If c_col = 4 Then
                                            c_row += 1
                                            c_col = 1
                                        End If
                                    End If
                                    If cc.ControlLoc_Column > max_cols Then max_cols = cc.ControlLoc_Column

                                Next
                                ' ReDim takes upper bounds, so with one-based positions these
                                ' arrays carry a spare row and column, and positions are indexed
                                ' with minus one.
                                ReDim col_items(max_rows, max_cols)
                                ReDim col_filled(max_rows, max_cols)
                            Catch ex As Exception
                                do_stacked = True
                                Console.WriteLine("Bad grid values: " & ex.Message)
                            End Try
                        Else
                            ' Single-column mode uses one array row per control in column 0.
                            ' col_filled is only sized here, because the collision check below
                            ' runs only when positions are honored.
                            ReDim col_items(all_controls.Count - 1, 1)
                            ReDim col_filled(max_rows, max_cols)
                        End If
                    End If

                    ' Each grid-producing control type claims its cell. A second control on a
                    ' claimed cell, or a position outside the array (for example row or column 0
                    ' after a failed sizing), switches to stacked layout. Color_Picker is not
                    ' checked because it is placed by control_count rather than by its position.
                    If honor_row_col Then
                        For Each cc As HomeSeerAPI.CAPI.CAPIControl In all_controls
                            Select Case cc.ControlType
                                Case HomeSeerAPI.Enums.CAPIControlType.Values,
                                     HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List,
                                     HomeSeerAPI.Enums.CAPIControlType.Button,
                                     HomeSeerAPI.Enums.CAPIControlType.ValuesRange,
                                     HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider,
                                     HomeSeerAPI.Enums.CAPIControlType.TextBox_Number,
                                     HomeSeerAPI.Enums.CAPIControlType.TextBox_String,
                                     HomeSeerAPI.Enums.CAPIControlType.Button_Script,
                                     HomeSeerAPI.Enums.CAPIControlType.Color_Picker
                                    Try
                                        ' A control at row 2, column 3 claims col_filled(1, 2).
                                        If col_filled(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = 1 Then
                                            do_stacked = True
                                            Exit For
                                        Else
                                            col_filled(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = 1
                                        End If
                                    Catch ex As Exception
                                        do_stacked = True
                                        Exit For
                                    End Try
                            End Select

                        Next
                    End If


                    ' Stacked layout sizes the grid as three columns and enough rows for every
                    ' control. The counter starts at column 1 and wraps on reaching 4, so the row
                    ' count rounds up: 2 controls give 1 row, 3 give 2 and 5 give 2. A full-grid
                    ' render can therefore emit an empty trailing row div.
                    If do_stacked Then
                        Dim c_row As Integer = 1
                        Dim c_col As Integer = 1
                        Try
                            For Each cc As HomeSeerAPI.CAPI.CAPIControl In all_controls
                                c_col += 1
                                If c_col = 4 Then
                                    c_row += 1
                                    c_col = 1
                                End If
                            Next

                            max_cols = 3
                            max_rows = c_row
                            ReDim col_items(max_rows, max_cols)
                        Catch ex As Exception
                            do_stacked = True
                            Console.WriteLine("Bad grid values: " & ex.Message)
                        End Try
                    End If


                    Dim be_button_html As String
                    ' Launcher markup: a Controls button that calls update_devicecontrol with the
                    ' reference and opens the #devicecontrol dialog. It replaces the inline
                    ' controls in the two cases below.
                    be_button_html = "<button onclick='update_devicecontrol(" & ref.ToString & ")' data-toggle='modal' data-target='#devicecontrol' id='but_" & ref & "' ref='" & ref & "' action='control' type='button' class='btn btn-default'>Controls</button>"
                    ' Devices flagged CONTROL_POPUP show only the launcher unless the caller asks
                    ' to ignore the flag. Both public callers in this class pass False.
                    If Not ignore_misc_control_popup And dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP) Then
                        Return be_button_html
                    End If

                    ' When positions are honored and a specific row is requested, the launcher
                    ' replaces the grid on row 1 and leaves later rows empty. This happens if the
                    ' grid exceeds 4 rows or 3 columns, or if the device has the popup flag. A
                    ' device whose first control is a Values drop-down is exempt. In stacked mode
                    ' max_cols is 3, so only the row count can trigger this.
                    If honor_row_col And (max_rows > 4 Or max_cols > 3 Or dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP)) And row > 0 And all_controls(0).ControlType <> HomeSeerAPI.Enums.CAPIControlType.Values Then
                        If row = 1 Then
                            Return be_button_html
                        Else
                            Return ""
                        End If
                    End If

                    ' Builds markup for each control according to its type and stores it in the
                    ' grid. Every branch places its cell the same way: stacked mode fills the next
                    ' cell, grid mode uses the control's own one-based row and column, and
                    ' single-column mode appends at control_count. Types that are not listed are
                    ' skipped.
                    For Each cc As HomeSeerAPI.CAPI.CAPIControl In all_controls
                        If cc Is Nothing Then Continue For
                        If cc.ControlString Is Nothing Then cc.ControlString = ""
                        Select Case cc.ControlType
                            Case HomeSeerAPI.Enums.CAPIControlType.TextBox_Number, HomeSeerAPI.Enums.CAPIControlType.TextBox_String
                                Dim col_item As New col_item
                                col_item.CC = cc

                                Dim ass_value As String
                                ' The text box is prefilled with the device's current value. A
                                ' numeric box shows the value with decimal places applied by
                                ' SetDecPlacesForDouble, and a string box shows the device string.
                                If cc.ControlType = HomeSeerAPI.Enums.CAPIControlType.TextBox_Number Then
                                    Dim vt As Double = Global_Utils.SetDecPlacesForDouble(dv.HSRef, dv.HSdevValue)
                                    ass_value = vt.ToString
                                Else
                                    ass_value = dv.HSdevString
                                End If

                                col_item.control_html.Append("<form id='devicecontrol_" & ref.ToString & "'>" & vbCrLf)
                                col_item.control_html.Append("<div class='md-form input-group'>")
                                ' The prefilled value is HTML-encoded because it sits inside a
                                ' quoted attribute.
                                col_item.control_html.Append("<input type='text' class='form-control' id='textvalue'' name='textvalue' value='" & HttpUtility.HtmlEncode(ass_value) & "'>" & vbCrLf)
                                col_item.control_html.Append("<label for='value_" & ref.ToString & "'></label>" & vbCrLf)
                                col_item.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' ccindex='" & cc.CCIndex.ToString & "' action='control' type='button' class='mr-1 ml-1 btn btn-default flex-fill' >Submit</button>")
                                col_item.control_html.Append("</div>" & vbCrLf)
                                col_item.control_html.Append("</form>")
                                If honor_row_col Then
                                    If do_stacked Then
                                        ' Stacked cells fill columns 0 to 2 and then move to the
                                        ' next row, so the fourth stacked control lands in (1,0).
                                        ' Every branch below repeats this step.
                                        col_items(stack_row, stack_col) = col_item
                                        stack_col += 1
                                        If stack_col > 2 Then
                                            stack_col = 0
                                            stack_row += 1
                                        End If

                                    Else
                                        col_items(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = col_item
                                    End If
                                Else
                                    col_items(control_count, 0) = col_item
                                    control_count += 1
                                End If

                            Case HomeSeerAPI.Enums.CAPIControlType.Values
                                ' All Values controls of the device become one drop-down, built
                                ' when the first Values control is met. Later Values controls are
                                ' skipped through controls_built, and the drop-down sits at the
                                ' grid cell of that first one.
                                If controls_built Then
                                    Continue For
                                End If
                                controls_built = True

                                ' Values controls go into the menu list and Radio_Option controls
                                ' are kept apart; any other type is ignored in this pass.
                                For Each acc As HomeSeerAPI.CAPI.CAPIControl In all_controls
                                    If acc Is Nothing Then Continue For
                                    If acc.ControlString Is Nothing Then acc.ControlString = ""
                                    If Global_Utils.StringIsNullOrEmpty(acc.Label) Then acc.Label = ""
                                    Select Case acc.ControlType
                                        Case HomeSeerAPI.Enums.CAPIControlType.Values
                                            controls_as_buttons.Add(acc)
                                        Case HomeSeerAPI.Enums.CAPIControlType.Radio_Option
                                            controls_as_modals.Add(acc)
                                    End Select
                                Next

                                If (controls_as_buttons.Count > 0) Then
                                    Dim col_item As New col_item
                                    col_item.CC = controls_as_buttons(0)
                                    ' The toggle shows the device's current status text. Each menu
                                    ' item carries the control index and value that the click
                                    ' handler needs, with its label HTML-encoded.
                                    col_item.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' class='btn btn-default dropdown-toggle flex-fill' type='button' id='dropdownMenuButton' data-toggle='dropdown' aria-haspopup='true' aria-expanded='false'>" & CAPICode.CAPIGetStatus(dv.HSRef).Status & "</button>")
                                    col_item.control_html.Append("<div class='dropdown-menu' aria-labelledby='dropdownMenuButton'>" & vbCrLf)
                                    For Each acc As HomeSeerAPI.CAPI.CAPIControl In controls_as_buttons
                                        col_item.control_html.Append("<button ccindex='" & acc.CCIndex.ToString & "' ref='" & ref & "' value='" & acc.ControlValue.ToString & "' action='control' class='dropdown-item' type='button'>" & HttpUtility.HtmlEncode(acc.Label) & "</button>" & vbCrLf)
                                    Next
                                    col_item.control_html.Append("</div>" & vbCrLf)
                                    If honor_row_col Then
                                        If do_stacked Then
                                            col_items(stack_row, stack_col) = col_item
                                            stack_col += 1
                                            If stack_col > 2 Then
                                                stack_col = 0
                                                stack_row += 1
                                            End If

                                        Else
                                            col_items(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = col_item
                                        End If
                                    Else
                                        col_items(control_count, 0) = col_item
                                        control_count += 1
                                    End If
                                End If

                            Case HomeSeerAPI.Enums.CAPIControlType.Button, HomeSeerAPI.Enums.CAPIControlType.Button_Script
                                Dim col_item As New col_item
                                ' The label is HTML-encoded, while ControlValue is written
                                ' directly into the value attribute.
                                col_item.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' ccindex='" & cc.CCIndex.ToString & "' action='control' type='button' class='mr-1 ml-1 btn btn-default flex-fill'  value='" & cc.ControlValue & "'>" & HttpUtility.HtmlEncode(cc.Label) & "</button>")
                                col_item.CC = cc
                                If honor_row_col Then
                                    If do_stacked Then
                                        col_items(stack_row, stack_col) = col_item
                                        stack_col += 1
                                        If stack_col > 2 Then
                                            stack_col = 0
                                            stack_row += 1
                                        End If

                                    Else
                                        col_items(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = col_item
                                    End If
                                Else
                                    col_items(control_count, 0) = col_item
                                    control_count += 1
                                End If

                            Case HomeSeerAPI.Enums.CAPIControlType.ValuesRange

                                Dim col_item As New col_item
                                col_item.control_html.Append("<Select Class='browser-default custom-select hs-select-input mx-2 '>")
                                Dim ss As String

                                If (Not cc.Range Is Nothing) Then
                                    Dim vv As Double = cc.Range.RangeStart

                                    ' Options come from DropListRangeCalculator over the range
                                    ' start, end and divisor, and the option equal to the device's
                                    ' current value is marked selected. A control without a Range
                                    ' yields an empty select.
                                    Dim arr() As Double = Global_Utils.DropListRangeCalculator(cc.Range.RangeStart, cc.Range.RangeEnd, cc.Range.RangeStatusDivisor)
                                    Dim modernFeature = Scheduler.Util.Devices.Converters.ToModernFeature(dv)

                                    For i As Integer = 0 To arr.Length - 1


                                        If dv.HSdevValue = arr(i) Then
                                            ss = "selected"
                                        Else
                                            ss = ""
                                        End If
                                        Dim txt As String = ""
                                        ' Version 4 devices take option labels from the modern
                                        ' feature's status controls. Older devices use the legacy
                                        ' value/status pairs with scale text and additional
                                        ' display data.
                                        If dv.Version >= 4 Then
                                            txt = modernFeature.StatusControls(arr(i)).GetLabelForValue(arr(i), modernFeature.AdditionalStatusData.ToArray())
                                        Else
                                            txt = dv.VSPairs.GetStringControl(arr(i), dv.HSScaleText, dv.HSAdditionalDisplayData)
                                        End If

                                        col_item.control_html.Append("<option " & ss & " action='control' value='" & arr(i).ToString & "' ref='" & ref & "' ccindex='" & cc.CCIndex.ToString & "' >" & HttpUtility.HtmlEncode(txt) & "</Option> ")
                                    Next
                                End If
                                col_item.control_html.Append("</select>")
                                col_item.CC = cc
                                If honor_row_col Then
                                    If do_stacked Then
                                        col_items(stack_row, stack_col) = col_item
                                        stack_col += 1
                                        If stack_col > 2 Then
                                            stack_col = 0
                                            stack_row += 1
                                        End If

                                    Else
                                        col_items(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = col_item
                                    End If
                                Else
                                    col_items(control_count, 0) = col_item
                                    control_count += 1
                                End If
                            Case HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider
                                ' The slider starts at the device value, converted back to control
                                ' units by the control pair whose value is the range start. With
                                ' no Range, or no such pair, the raw value is used and min and max
                                ' are left empty.
                                Dim vv As Double = dv.HSdevValue
                                If (Not cc.Range Is Nothing) Then
                                    Dim vp As VSVGPairs.VSPair = Nothing
                                    vp = dv.VSPairs.GetPairByValue(cc.Range.RangeStart, ePairStatusControl.Control)
                                    If Not vp Is Nothing Then
                                        vv = vp.ReverseRangeStatusToControl(vv)
                                    End If

                                End If
                                Dim col_item As New col_item
                                col_item.control_html.Append("<input type='range' class='custom-range flex-fill' id='slider_" & ref & "' ref='" & ref & "' ccindex='" & cc.CCIndex.ToString & "' action='control' min='" & If(cc.Range Is Nothing, "", cc.Range.RangeStart.ToString) & "' max='" & If(cc.Range Is Nothing, "", cc.Range.RangeEnd.ToString) & "' step='1' value='" & vv.ToString & "'/>")
                                col_item.CC = cc
                                If honor_row_col Then
                                    If do_stacked Then
                                        col_items(stack_row, stack_col) = col_item
                                        stack_col += 1
                                        If stack_col > 2 Then
                                            stack_col = 0
                                            stack_row += 1
                                        End If

                                    Else
                                        col_items(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = col_item
                                    End If
                                Else
                                    col_items(control_count, 0) = col_item
                                    control_count += 1
                                End If

                            Case HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List
                                If controls_built Then
                                    Continue For
                                End If
                                controls_built = True
                                ' The list control gathers every control of the device, whatever
                                ' its type, into one select with the current value selected.
                                For Each acc2 As HomeSeerAPI.CAPI.CAPIControl In all_controls
                                    controls_as_buttons.Add(acc2)
                                Next
                                If controls_as_buttons.Count > 0 Then
                                    Dim cci As HomeSeerAPI.CAPI.CAPIControl = controls_as_buttons(0)
                                    Dim col_item As New col_item
                                    col_item.control_html.Append("<Select Class='browser-default custom-select hs-select-input mx-2 '>")
                                    Dim ss As String = ""
                                    For Each cc2 As HomeSeerAPI.CAPI.CAPIControl In controls_as_buttons
                                        If cc2.ControlValue = dv.HSdevValue Then
                                            ss = "selected"
                                        Else
                                            ss = ""
                                        End If
                                        col_item.control_html.Append("<option " & ss & " action='control' value='" & cc2.ControlValue.ToString & "' ref='" & ref & "' ccindex='" & cc2.CCIndex.ToString & "' >" & HttpUtility.HtmlEncode(cc2.Label) & "</Option> ")
                                    Next
                                    col_item.control_html.Append("</select>")
                                    col_item.CC = cc
                                    If honor_row_col Then
                                        If do_stacked Then
                                            col_items(stack_row, stack_col) = col_item
                                            stack_col += 1
                                            If stack_col > 2 Then
                                                stack_col = 0
                                                stack_row += 1
                                            End If

                                        Else
                                            col_items(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = col_item
                                        End If
                                    Else
                                        col_items(control_count, 0) = col_item
                                        control_count += 1
                                    End If
                                End If
                                ' Exit For ends the outer loop, so no other control of this device
                                ' is built after the list.
                                Exit For
                            Case HomeSeerAPI.Enums.CAPIControlType.Color_Picker
                                Dim col_item As New col_item
                                col_item.CC = cc
                                ' Color pickers ignore their declared position. In single-column
                                ' mode they take the next row; do_stacked is never set in that
                                ' mode, so the stacked branch is not reached.
                                If Not honor_row_col Then
                                    col_item.control_html.Append("<button onclick='ShowColorPicker(" & ref & "," & cc.CCIndex.ToString & ");' type='button' id='color-picker-control_" & ref.ToString & "' Class='hscolor-picker btn btn-default'>Color</button>" & vbCrLf)
                                    If do_stacked Then
                                        col_items(stack_row, 0) = col_item
                                        stack_row += 1
                                    Else
                                        col_items(control_count, 0) = col_item
                                        control_count += 1
                                    End If
                                Else
                                    col_item.control_html.Append("<button onclick='ShowColorPicker(" & ref & "," & cc.CCIndex.ToString & ");' type='button' id='color-picker-control_" & ref.ToString & "' Class='hscolor-picker btn btn-default'>Color</button>" & vbCrLf)
                                    ' In grid mode the picker is written to row control_count,
                                    ' column 0, and only pickers advance that counter there, so
                                    ' the first picker lands in cell (0,0).
                                    col_items(control_count, 0) = col_item
                                    control_count += 1
                                End If
                            Case Else
                                Continue For
                        End Select

                    Next


                End If
                If honor_row_col Then
                    ' Row rendering runs only if the requested row exists in the array; a row
                    ' beyond it returns an empty string.
                    If row - 1 <= UBound(col_items, 1) Then
                        ' Counts the filled cells of the requested row (row 1 when row is 0) to
                        ' size sliders. width_pct is 100 divided by that count and rounded to an
                        ' integer: three cells give 33, two give 50 and none gives 100. Reads
                        ' outside the array are caught and treated as empty.
                        Dim rn As Integer = row
                        If rn = 0 Then rn = 1
                        Dim rc As Integer = 0
                        For icol As Integer = 0 To max_cols - 1
                            Dim asd As col_item = Nothing
                            Try
                                asd = col_items(rn - 1, icol)
                            Catch ex As Exception
                                asd = Nothing
                            End Try
                            If Not asd Is Nothing Then
                                rc += 1
                            End If
                        Next
                        Dim width_pct As Integer
                        If rc > 0 Then
                            width_pct = 1 / rc * 100
                        Else
                            width_pct = 100
                        End If
                        ' Row 0 emits the whole grid with one row div per grid row, while
                        ' width_pct still comes from the first row.
                        If row = 0 Then

                            For irow As Integer = 0 To max_rows - 1
                                s.Append("<div class='row no-gutters justify-content-center align-items-center'>")
                                For icol As Integer = 0 To max_cols - 1
                                    Dim ci As col_item = col_items(irow, icol)
                                    If Not ci Is Nothing Then
                                        ' Only sliders are wrapped in a div with the computed
                                        ' width; other controls are appended unchanged.
                                        If ci.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                            s.Append("<div class='mr-1 ml-1 flex-fill' style='width:" & width_pct & "%; '>" & vbCrLf)
                                        End If
                                        s.Append(ci.control_html.ToString)

                                        If ci.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                            s.Append("</div>")
                                        End If
                                    End If

                                Next
                                s.Append("</div>")
                            Next
                        Else
                            ' A specific row emits just its cells with no outer row div. Reads
                            ' outside the array are swallowed and leave the cell empty.
                            For icol As Integer = 0 To max_cols - 1
                                Dim ci As col_item = Nothing
                                Try
                                    ci = col_items(row - 1, icol)
                                Catch ex As Exception

                                End Try
                                If Not ci Is Nothing Then
                                    If ci.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                        s.Append("<div class='mr-1 ml-1 flex-fill' style='width:" & width_pct & "%; '>" & vbCrLf)
                                    End If
                                    s.Append(ci.control_html.ToString)

                                    If ci.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                        s.Append("</div>")
                                    End If
                                End If

                            Next
                        End If
                    End If
                Else
                    If is_tile_control Then
                        ' Tile devices render only cell (0,0), the single select built for the
                        ' list control.
                        Dim ci As col_item = col_items(0, 0)
                        s.Append("<div class='row no-gutters justify-content-center align-items-center'>")
                        s.Append(ci.control_html.ToString)
                        s.Append("</div>")
                    Else
                        ' Single-column mode walks one array row per control and skips empty rows.
                        ' Each control gets its own centred row div, except color pickers, which
                        ' are appended without one; sliders take the full width.
                        Dim width_pct As Integer = 100
                        max_cols = 1
                        For irow As Integer = 0 To all_controls.Count - 1
                            If irow <= UBound(col_items, 1) Then
                                Dim ci As col_item = col_items(irow, 0)
                                If Not ci Is Nothing Then


                                    If ci.CC.ControlType <> Enums.CAPIControlType.Color_Picker Then
                                        s.Append("<div class='row justify-content-center'>")
                                    End If


                                    If ci.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                        s.Append("<div class='mr-1 ml-1 flex-fill' style='width:" & width_pct & "%; '>" & vbCrLf)
                                    End If
                                    s.Append(ci.control_html.ToString)

                                    If ci.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                        s.Append("</div>")
                                    End If

                                    If ci.CC.ControlType <> Enums.CAPIControlType.Color_Picker Then
                                        s.Append("</div>")
                                    End If

                                End If
                            End If
                        Next
                    End If
                End If
                Return s.ToString
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Returns the inline markup for one grid row of a device's controls, honoring positions
        ''' and the CONTROL_POPUP flag. A non-numeric ref, a device with no controls or any
        ''' exception yields an empty string. And evaluates both operands, so a Nothing list throws,
        ''' is caught and gives the same empty result.
        ''' </summary>
        Public Shared Function controls_row(ByVal ref As String, ByVal row As Integer) As String
            Try
                Dim all_controls As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(CInt(ref), True)
                If all_controls IsNot Nothing And all_controls.Count > 0 Then
                    Return functions.BuildControls(ref, row, True, False)
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns the whole control grid for a device by passing row 0, with the same guards and
        ''' empty-string fallback as controls_row.
        ''' </summary>
        Public Shared Function controlsall(ByVal ref As String) As String
            Try
                Dim all_controls As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(CInt(ref), True)
                If all_controls IsNot Nothing And all_controls.Count > 0 Then
                    Return functions.BuildControls(ref, 0, True, False)
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Function linux_tools_authorized() As Boolean
            Try
                ' True only while fewer than ten minutes have passed since last_authorized,
                ' compared in local time.
                If last_authorized.AddMinutes(10) > DateTime.Now Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Always returns a new, empty menu list.
        ''' </summary>
        Public Shared Function linux_menu_items() As List(Of menu_item)
            Dim items As List(Of menu_item) = New List(Of menu_item)
            Return items
        End Function

        ''' <summary>
        ''' Reports a changed system password by the presence of a marker file, and treats any file
        ''' error as not changed.
        ''' </summary>
        Public Shared Function linux_pw_was_changed() As Boolean
            Try
                If File.Exists("/home/homeseer/system_password_changed") Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Always False.
        ''' </summary>
        Public Shared Function is_linux_zee() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns the global HomeTroller flag unchanged.
        ''' </summary>
        Public Shared Function is_hometroller() As Boolean
            Return Global_Vars.gIsHomeTroller
        End Function

        ''' <summary>
        ''' Empty body; calling it loads nothing.
        ''' </summary>
        Public Shared Sub load_linux_network_settings()
        End Sub

        ''' <summary>
        ''' Always False.
        ''' </summary>
        Public Shared Function is_wifi_installed() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns a new empty list on each call.
        ''' </summary>
        Public Shared Function list_wifi_networks() As List(Of String)
            Return New List(Of String)
        End Function

    End Class

End Module
