' Builds HTML fragments for the device utility page. BuildCAPIControlForScreen turns one CAPI
' control into a small posted form. Each handled type gets hidden fields for the device ref, an
' action of "devicecontrol" and the control index, plus a widget chosen by control type.
' GetStatusPage_Status appends a status box for a device, with an optional caution tooltip and a
' status image scaled to the configured limits. GetStatusPage_UpdateScript emits a per-device
' JavaScript function that rewrites that device's time, status and control markup and CSS class on
' the top window. The control builder shares a form counter with its caller through the ByRef
' cref, and it returns "" when a type is unhandled or an error occurs.
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.Mail
Imports HomeSeerAPI

Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Page Building Stuff"

    ''' <summary>
    ''' Returns the markup for one control, or "" for an unhandled type or after any exception,
    ''' which is logged through WriteMon. cref numbers the form as "devicecontrol_&lt;cref&gt;" and
    ''' some widget ids. It is ByRef and only the text-box branch changes it, so the caller sees
    ''' that change. CCValues supplies the sibling controls listed by the Values, Radio_Option and
    ''' Single_Text_from_List cases. CC.Range drives both range cases.
    ''' </summary>
    Public Shared Function BuildCAPIControlForScreen(ByRef CC As CAPI.CAPIControl, ByRef dv As Scheduler.Classes.DeviceClass, ByRef cref As Integer, ByVal strPageName As String, ByRef CCValues As List(Of CAPI.CAPIControl), ByVal inline As Boolean) As String
        Dim st As New System.Text.StringBuilder
        Dim sCurrentRef As String = ""
        Dim sInline As String = ""

        ' inline styles the form inline-block so controls sit side by side, and otherwise centers
        ' it. inline also suppresses the default button width of 100 for short labels and adds
        ' trailing spaces after a slider.
        If inline Then
            sInline = "display: inline-block;"
        Else
            sInline = "text-align:center;"
        End If

        Try

            ' Every handled branch opens a form with three hidden fields: ref (the device ref),
            ' action=devicecontrol and CAPIControl (CC.CCIndex). The post handler can therefore
            ' tell which device and which control was used. Each branch returns its own markup
            ' directly.
            Select Case CC.ControlType
                Case Enums.CAPIControlType.Color_Picker

                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    st.Append("<input name='CAPIControl' value='" & CC.CCIndex.ToString & "' type='hidden'>")

                    ' The device value is converted to Int32 and written as six uppercase hex
                    ' digits to seed the picker, for example 16711680 becomes "FF0000".
                    ' Convert.ToInt32 rounds a fractional value and throws on overflow, which ends
                    ' in the outer catch and an empty result.
                    Dim DimmerValue As Integer = Convert.ToInt32(dv.HSdevValue)
                    Dim oCPicker As New clsJQuery.jqColorPicker("colorpicker_" & dv.HSRef.ToString, strPageName, 8, DimmerValue.ToString("X6"))
                    ' submitForm is set before Build so the setting is part of the generated
                    ' picker markup.
                    oCPicker.submitForm = True

                    st.Append(oCPicker.Build)

                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())


                    Return st.ToString

                Case Enums.CAPIControlType.TextBox_Number, Enums.CAPIControlType.TextBox_String

                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    sCurrentRef = CC.CCIndex.ToString
                    st.Append("<input name='CAPIControl' value='" & sCurrentRef & "' type='hidden'>")

                    Dim oText As clsJQuery.jqTextBox
                    ' Number boxes show the value formatted by SetDecPlacesForDouble for this
                    ' device ref, while string boxes show HSdevString instead of the numeric
                    ' value.
                    If CC.ControlType = Enums.CAPIControlType.TextBox_Number Then
                        oText = New clsJQuery.jqTextBox("textbox_" & dv.HSRef.ToString, "text", Global_Utils.SetDecPlacesForDouble(dv.HSRef, dv.HSdevValue).ToString, strPageName, 20, True)
                    Else
                        oText = New clsJQuery.jqTextBox("textbox_" & dv.HSRef.ToString, "text", dv.HSdevString, strPageName, 20, True)
                    End If

                    oText.label = CC.Label
                    oText.editable = True
                    st.Append(oText.Build)
                    ' Moving cref on gives the submit button the next number as its id, distinct
                    ' from the form's number. Because cref is ByRef, the caller's counter is one
                    ' higher on return.
                    cref += 1

                    Dim oButton As New clsJQuery.jqButton(cref.ToString, "Submit", strPageName, True)
                    st.Append(oButton.Build)
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())

                    Return st.ToString()
                Case Enums.CAPIControlType.Button, Enums.CAPIControlType.Button_Script
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    sCurrentRef = CC.CCIndex.ToString
                    st.Append("<input name='CAPIControl' value='" & sCurrentRef & "' type='hidden'>")

                    Dim bname As String = ""
                    ' A plain button whose ControlValue equals the current device value has its
                    ' label wrapped in a button_selected span to mark the active state. Script
                    ' buttons are never marked. For example, a device value of 100 and an "On"
                    ' button with control value 100 shows On as selected.
                    If ((dv.HSdevValue = CC.ControlValue) AndAlso (CC.ControlType <> Enums.CAPIControlType.Button_Script)) Then
                        bname = "<span class='button_selected'>" & CC.Label & "</span>"
                    Else
                        bname = CC.Label
                    End If

                    Dim obutton As New clsJQuery.jqButton(cref.ToString, bname, strPageName, True)

                    ' The button's look comes from one of three sources: a custom image path, the
                    ' value/graphic pair image for ControlValue, or the label alone. Whenever no
                    ' image path is found, a label under 6 characters on a non-inline layout gets
                    ' width 100.
                    If CC.ControlButtonType = Enums.CAPIControlButtonImage.Use_Custom Then
                        ' can be any image
                        If (CC.ControlButtonCustom Is Nothing) Then CC.ControlButtonCustom = ""
                        If (String.IsNullOrEmpty(CC.ControlButtonCustom.Trim) = False) Then

                            obutton.imagePathNormal = CC.ControlButtonCustom
                            obutton.imagePathPressed = CC.ControlButtonCustom

                            ' The disk path is built under gExePath\HTML. A leading slash or
                            ' backslash is appended directly, otherwise "/" is inserted. For
                            ' example, "images/b.png" becomes <exe>\HTML/images/b.png before
                            ' FixPath normalizes it.
                            Dim i_path As String = gExePath & "\HTML"
                            If CC.ControlButtonCustom.Trim.StartsWith("/") Or CC.ControlButtonCustom.Trim.StartsWith("\") Then
                                i_path = i_path & CC.ControlButtonCustom.Trim
                            Else
                                i_path = i_path & "/" & CC.ControlButtonCustom.Trim
                            End If
                            i_path = Global_Utils.FixPath(i_path)

                            ' The button takes the image's pixel size only when the file exists
                            ' and a positive width is read. Otherwise no size is set and
                            ' jqButton's own sizing applies.
                            If IO.File.Exists(i_path) Then
                                Dim id As ImageDimensions = Global_Utils.GetGraphicDimensions(i_path)
                                If id.Width > 0 Then
                                    obutton.width = id.Width
                                    obutton.height = id.Height
                                End If
                            End If
                        Else
                            ' set to a default width
                            If inline = False And CC.Label.Length < 6 Then
                                obutton.width = 100
                            End If
                        End If
                    ElseIf CC.ControlButtonType = Enums.CAPIControlButtonImage.Use_Status_Value Then
                        ' define the image


                        If dv Is Nothing Then
                            ' try to load it
                            Try
                                ' Reloads the device by the control's Ref. A lookup failure leaves
                                ' dv Nothing, which leads to the default-width fallback. Since dv
                                ' is ByRef, a loaded device also replaces the caller's variable.
                                dv = Global_Utils.GetDeviceByRef(CC.Ref)
                            Catch ex As Exception
                                dv = Nothing
                            End Try
                        End If

                        If dv Is Nothing Then
                            ' set to a default width
                            If inline = False And CC.Label.Length < 6 Then
                                obutton.width = 100
                            End If
                        Else
                            ' Holds the graphic path paired with ControlValue in VGPairs. A
                            ' Nothing or blank result means no image, so the default-width rule
                            ' applies.
                            Dim i As String = ""

                            ' try the value graphic
                            i = dv.VGPairs.GetGraphic(CC.ControlValue)

                            ' set the size
                            If (i Is Nothing) OrElse String.IsNullOrEmpty(i.Trim) Then
                                ' set to a default width
                                If inline = False And CC.Label.Length < 6 Then
                                    obutton.width = 100
                                End If
                            Else
                                ' The graphic's path is resolved under gExePath\HTML the same way
                                ' as a custom image, and its size is applied only if the file
                                ' exists and reports a positive width.
                                obutton.imagePathNormal = i
                                obutton.imagePathPressed = i
                                Dim i_path As String = gExePath & "\HTML"
                                If i.Trim.StartsWith("/") Or i.Trim.StartsWith("\") Then
                                    i_path = i_path & i.Trim
                                Else
                                    i_path = i_path & "/" & i.Trim
                                End If
                                i_path = Global_Utils.FixPath(i_path)

                                ' get the image dimensions
                                If IO.File.Exists(i_path) Then
                                    Dim id As ImageDimensions = Global_Utils.GetGraphicDimensions(i_path)
                                    If id.Width > 0 Then
                                        obutton.width = id.Width
                                        obutton.height = id.Height
                                    End If
                                End If

                            End If

                        End If

                    Else
                        ' just use the label for the width if inline = false
                        If inline = False And CC.Label.Length < 6 Then
                            obutton.width = 100
                        End If
                    End If

                    ' The button markup is placed inside the form opened above, so clicking it
                    ' posts the three hidden fields.
                    st.Append(obutton.Build)
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())

                    Return st.ToString()


                Case Enums.CAPIControlType.ValuesRange
                    ' Clears the builder before the form is written.
                    st.Length = 0

                    ' This drop list's id uses cref, while the Values and Single_Text_from_List
                    ' lists use the device ref.
                    Dim dControl As New clsJQuery.jqDropList("droplist_" & cref.ToString, strPageName, True)

                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    sCurrentRef = CC.CCIndex.ToString
                    st.Append("<input name='CAPIControl' value='" & sCurrentRef & "' type='hidden'>")

                    ' is this the Range type?
                    If Not (CC.Range Is Nothing) Then
                        Dim Start As Double = CC.Range.RangeStart
                        ' DropListRangeCalculator expands start, end and divisor into the list of
                        ' selectable values. Each value becomes an item labeled by
                        ' VSPairs.GetStringControl with the device's scale text and additional
                        ' display data. Only an exact match with the current value is selected.
                        ' With no Range the list is built empty.
                        Dim r() As Double = Global_Utils.DropListRangeCalculator(CC.Range.RangeStart, CC.Range.RangeEnd, CC.Range.RangeStatusDivisor)

                        For i As Integer = 0 To r.Length - 1
                            Dim b As Boolean
                            If dv.HSdevValue = r(i) Then
                                b = True
                            Else
                                b = False
                            End If
                            dControl.AddItem(dv.VSPairs.GetStringControl(r(i), dv.HSScaleText, dv.HSAdditionalDisplayData), r(i), b)
                        Next
                    End If

                    st.Append(dControl.Build)
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())

                    Return st.ToString()


                Case Enums.CAPIControlType.ValuesRangeSlider

                    ' Three non-breaking spaces precede the slider form. When inline, three more
                    ' follow it.
                    st.Append(Web_UI_Util.AddNBSP(3))
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    sCurrentRef = CC.CCIndex.ToString
                    st.Append("<input name='CAPIControl' value='" & sCurrentRef & "' type='hidden'>")

                    ' Starts as the raw device value and is used unchanged unless a control pair
                    ' is found.
                    Dim iDevValue As Double = dv.HSdevValue

                    ' check for a RangeStatusControl type
                    If Not (CC.Range Is Nothing) Then
                        Dim p_control As VSVGPairs.VSPair = Nothing

                        ' try to load the control value - this was stored when this was added to this device (worst case: device deleted, it was changed and we get warnings)
                        p_control = dv.VSPairs.GetPairByValue(CC.Range.RangeStart, ePairStatusControl.Control)

                        ' Load the range control from the value and then calculate its percent value
                        If Not (p_control Is Nothing) Then
                            iDevValue = p_control.ReverseRangeStatusToControl(iDevValue)
                        End If

                    End If

                    ' Slider bounds are RangeStart and RangeEnd, and the position is the mapped
                    ' value, all rounded to Int32. CC.Range is read again here without a Nothing
                    ' check, so a missing Range throws into the outer catch and yields "".
                    Dim oSlider As New clsJQuery.jqSlider("slider_" & cref.ToString, CInt(CC.Range.RangeStart), CInt(CC.Range.RangeEnd), Convert.ToInt32(iDevValue), clsJQuery.jqSlider.jqSliderOrientation.horizontal, 95, strPageName, True)
                    st.Append(oSlider.build)
                    If inline Then st.Append(Web_UI_Util.AddNBSP(3))
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())
                    Return st.ToString()

                Case Enums.CAPIControlType.Values


                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    st.Append("<input name='CAPIControl' value='" & CC.CCIndex.ToString & "' type='hidden'>")

                    ' Each sibling control becomes an item with its label as text and its numeric
                    ' value as the item value. It is selected when that value equals the device
                    ' value. A failing item is logged and skipped while the rest are still added.
                    Dim dl As New clsJQuery.jqDropList("droplist_" & dv.HSRef.ToString, strPageName, True)


                    For Each c As CAPI.CAPIControl In CCValues
                        Try
                            ' IIf evaluates both branches and returns an Object holding the
                            ' Boolean selection flag.
                            dl.AddItem(c.Label, c.ControlValue.ToString, IIf(c.ControlValue = dv.HSdevValue, True, False))
                        Catch ex As Exception
                            fDEBUG_SERVER("Exception serializing CAPIControl object for " & CC.ControlType.ToString & ". Ex=" & ex.Message)
                        End Try
                    Next

                    st.Append(dl.Build)
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd)
                    Return st.ToString

                Case Enums.CAPIControlType.Radio_Option


                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    st.Append("<input name='CAPIControl' value='" & CC.CCIndex.ToString & "' type='hidden'>")

                    ' Radio buttons are grouped under one name per device. Each value from
                    ' CCValues becomes an option keyed and captioned by its number rather than its
                    ' label.
                    Dim r As New clsJQuery.jqRadioButton("capi_action_radio_" & dv.HSRef.ToString, strPageName, True)

                    For Each c As CAPI.CAPIControl In CCValues
                        Try
                            ' checked is overwritten on every match, so when several controls
                            ' share the device value the last one in CCValues is checked.
                            r.values.Add(c.ControlValue.ToString, CStr(c.ControlValue))
                            If (dv.HSdevValue = c.ControlValue) Then
                                r.checked = c.ControlValue.ToString
                            End If
                        Catch ex As Exception
                            fDEBUG_SERVER("Exception serializing CAPIControl object for " & CC.ControlType.ToString & ". Ex=" & ex.Message)
                        End Try
                    Next

                    st.Append(r.Build)
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd)
                    Return st.ToString

                Case Enums.CAPIControlType.List_Text_from_List
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    st.Append("<input name='CAPIControl' value='" & CC.CCIndex.ToString & "' type='hidden'>")

                    ' Lists every string in ControlStringList. An item is selected when any entry
                    ' of HSStringSelected equals it exactly. A Nothing selection list leaves every
                    ' item unselected. A non-string entry makes DirectCast throw, and the inner
                    ' catch then adds that item unselected.
                    Dim oControl As New clsJQuery.jqMultiSelect("multiselect_" & dv.HSRef.ToString, strPageName, True)

                    For Each s As String In CC.ControlStringList
                        Try
                            If (dv.HSStringSelected IsNot Nothing) Then
                                Try
                                    Dim selected As Boolean = False
                                    For Each selectionhs As Object In dv.HSStringSelected
                                        If DirectCast(selectionhs, String) = s Then selected = True
                                    Next
                                    oControl.AddItem(s, s, selected)
                                    ' Continue For skips the unselected add below, so each string
                                    ' is added exactly once.
                                    Continue For
                                Catch exh As Exception
                                    oControl.AddItem(s, s, False)
                                    Continue For
                                End Try
                            End If
                            oControl.AddItem(s, s, False)

                        Catch ex As Exception
                            fDEBUG_SERVER("Exception serializing CAPIControl object for " & CC.ControlType.ToString & ". Ex=" & ex.Message)
                        End Try
                    Next

                    st.Append(oControl.Build)
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd)
                    Return st.ToString

                Case Enums.CAPIControlType.Single_Text_from_List

                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", sInline))
                    st.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    st.Append("<input name='CAPIControl' value='" & CC.CCIndex.ToString & "' type='hidden'>")

                    Dim dl As New clsJQuery.jqDropList("droplist_" & dv.HSRef.ToString, strPageName, True)


                    For Each c As CAPI.CAPIControl In CCValues
                        Try
                            ' Works like the Values case except that CStr produces the item value,
                            ' and it is selected when it equals the device value.
                            dl.AddItem(c.Label, CStr(c.ControlValue), IIf(c.ControlValue = dv.HSdevValue, True, False))
                        Catch ex As Exception
                            fDEBUG_SERVER("Exception serializing CAPIControl object for " & CC.ControlType.ToString & ". Ex=" & ex.Message)
                        End Try
                    Next

                    st.Append(dl.Build)
                    st.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd)
                    Return st.ToString


                ' Unhandled control types fall through to the empty return.
                Case Else

            End Select


        Catch ex As Exception
            ' The error is reported to the monitor as "Error", and execution falls through to
            ' return "".
            Global_Utils.WriteMon("Error", "Building CAPI control for screen: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try


        Return ""

    End Function


    ''' <summary>
    ''' Appends one status div for the device, classed with the ClassName from CAPIGetStatus.
    ''' Nothing is appended when the device or its status is Nothing.
    ''' </summary>
    Friend Sub GetStatusPage_Status(ByRef dv As Scheduler.Classes.DeviceClass, ByRef st_Status As System.Text.StringBuilder)
        If (dv Is Nothing) Then Exit Sub

        Dim cv As CAPI.CAPIStatus = CAPICode.CAPIGetStatus(dv)

        If cv Is Nothing Then Exit Sub

        st_Status.Append("<div class='device_status_box " & cv.ClassName & "'>")


        ' StatusHTML that already contains "img", matched without regard to case, is written
        ' as-is. The caution tooltip and the status-image table are then skipped.
        If Not Global_Utils.StringIsNullOrEmpty(cv.StatusHTML) AndAlso cv.StatusHTML.ToLower.Contains("img") Then
            st_Status.Append(cv.StatusHTML)
        Else
            ' Non-empty attention text is shown as a tooltip behind the yellow caution icon,
            ' placed before the status.
            If dv.HSAttention <> "" Then
                Dim tt As New clsJQuery.jqToolTip(dv.HSAttention)
                tt.image = "images/HomeSeer/ui/Caution-yellow.png"
                st_Status.Append(tt.build)
            End If

            ' Without an image file, StatusHTML is preferred and Status is the fallback text.
            If Global_Utils.StringIsNullOrEmpty(cv.ImageFile) Then
                If Not Global_Utils.StringIsNullOrEmpty(cv.StatusHTML) Then
                    st_Status.Append(cv.StatusHTML)
                Else
                    st_Status.Append(cv.Status)
                End If
            Else
                ' si starts as the configured size attribute string and is replaced only when the
                ' image file exists and reports positive dimensions.
                Dim si As String = Global_Vars2.gStatusImageSize
                Dim i As String = Global_Vars2.gExePath & "/HTML"
                If cv.ImageFile.Trim.StartsWith("/") Or cv.ImageFile.Trim.StartsWith("\") Then
                    i = i & cv.ImageFile.Trim
                Else
                    i = i & "/" & cv.ImageFile.Trim
                End If
                i = Global_Utils.FixPath(i)
                ' get the image dimensions
                If IO.File.Exists(i) Then
                    Dim id As ImageDimensions = Global_Utils.GetGraphicDimensions(i)
                    If id.Height > 0 And id.Width > 0 Then
                        ' If either configured limit is 0, the image's natural size is used.
                        ' Otherwise the height is fitted first and then the width, each time
                        ' keeping the aspect ratio. For example, a 200x100 (width x height) image
                        ' with limits of height 50 and width 40 becomes 100x50 after the height
                        ' step, then 40x20 after the width step.
                        If gStatusImageSizeHeight = 0 Or gStatusImageSizeWidth = 0 Then
                            si = " width=""" & id.Width.ToString & """ height=""" & id.Height.ToString & """"
                        Else
                            Dim ih As Integer = id.Height
                            Dim iw As Integer = id.Width
                            Dim scale As Double
                            If ih > gStatusImageSizeHeight Then
                                scale = ih / gStatusImageSizeHeight
                                ih = gStatusImageSizeHeight
                                iw = Convert.ToInt32(iw / scale)
                            End If
                            If iw > gStatusImageSizeWidth Then
                                scale = iw / gStatusImageSizeWidth
                                iw = gStatusImageSizeWidth
                                ih = Convert.ToInt32(ih / scale)
                            End If
                            si = " width=""" & iw.ToString & """ height=""" & ih.ToString & """"
                        End If
                    End If
                End If


                ' The image and the status text sit in a one-row table: an image cell, then a text
                ' cell with 5px left padding.
                st_Status.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "device_status_image_table", Scheduler.Classes.HTML_TableAlign.blank, -1, -1))
                st_Status.Append(Web_UI_Util.HTML_StartRow("", "", Scheduler.Classes.HTML_Align.blank, "", Scheduler.Classes.HTML_VertAlign.blank))
                st_Status.Append(Web_UI_Util.HTML_StartCell("device_status_image", 1, Scheduler.Classes.HTML_Align.blank, False, 0, "", Scheduler.Classes.HTML_VertAlign.blank, 0, ""))
                ' The src is the ImageFile as given, not the disk path built above, which is used
                ' only to read the size.
                st_Status.Append("<img align=""absmiddle"" src=""" & cv.ImageFile & """ " & si & ">")
                st_Status.Append("</td>")

                st_Status.Append(Web_UI_Util.HTML_StartCell("device_status_image", 1, Scheduler.Classes.HTML_Align.blank, False, 0, "padding-left:5px", Scheduler.Classes.HTML_VertAlign.blank, 0, ""))
                ' The text cell shows StatusHTML when it is present and contains no "img", and
                ' otherwise shows Status.
                If Not Global_Utils.StringIsNullOrEmpty(cv.StatusHTML) Then
                    ' check if this is an image
                    If Not cv.StatusHTML.ToLower.Contains("img") Then
                        st_Status.Append(cv.StatusHTML)
                    End If
                Else
                    st_Status.Append(cv.Status)
                End If
                st_Status.Append("</td>")
                st_Status.Append("</tr>" & vbCrLf)
                st_Status.Append("</table>" & vbCrLf)
            End If

        End If

        ' Closes the status div on every path past the Nothing checks, so the opening and closing
        ' tags stay balanced.
        st_Status.Append("</div>")


    End Sub

    ''' <summary>
    ''' Returns a script block defining updatedev&lt;ref&gt;(NewST, NewTI, NewCT, NewCL). The
    ''' function unescapes the status, time and control markup. The elements dv_Time&lt;ref&gt;,
    ''' dv_Status&lt;ref&gt;, dv_Control&lt;ref&gt; and dv&lt;ref&gt; must exist on window.top.
    ''' </summary>
    Friend Function GetStatusPage_UpdateScript(ByRef dv As Scheduler.Classes.DeviceClass) As String

        Dim st_Status As New System.Text.StringBuilder
        ' A failing statement is skipped and the later appends still run, so this function never
        ' throws and may return a partial script.
        On Error Resume Next
        ' do the function
        st_Status.Append("<Script Language=""JavaScript"">" & vbCrLf)
        st_Status.Append("function updatedev" & dv.HSRef.ToString & "( NewST, NewTI, NewCT, NewCL ) {" & vbCrLf)
        st_Status.Append("        uNewST = unescape(NewST);" & vbCrLf)
        st_Status.Append("        uNewTI = unescape(NewTI);" & vbCrLf)
        st_Status.Append("        uNewCT = unescape(NewCT);" & vbCrLf)
        ' Updates happen only when the time, CSS class or status differs. A change in control
        ' markup alone does not trigger a rewrite. NewCL is compared without unescaping.
        st_Status.Append("    if((window.top.dv_Time" & dv.HSRef.ToString & ".innerHTML != uNewTI) || (window.top.dv" & dv.HSRef.ToString & ".className != NewCL) || (window.top.dv_Status" & dv.HSRef.ToString & ".innerHTML != uNewST)) {" & vbCrLf)
        st_Status.Append("        window.top.dv_Time" & dv.HSRef.ToString & ".innerHTML = uNewTI;" & vbCrLf)
        st_Status.Append("        window.top.dv_Status" & dv.HSRef.ToString & ".innerHTML = uNewST;" & vbCrLf)
        st_Status.Append("        window.top.dv_Control" & dv.HSRef.ToString & ".innerHTML = uNewCT;" & vbCrLf)
        st_Status.Append("        window.top.dv" & dv.HSRef.ToString & ".className = NewCL;" & vbCrLf)
        st_Status.Append("    }" & vbCrLf)
        st_Status.Append("}" & vbCrLf)

        st_Status.Append("</SCRIPT>" & vbCrLf)
        Return st_Status.ToString
    End Function

#End Region

End Class
