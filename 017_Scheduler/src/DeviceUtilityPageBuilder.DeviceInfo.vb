' Builds the HTML for a device detail panel from one DeviceClass: a two-column table of label and
' value rows, followed by a small posted form with a thumbnail button and a Done button.
' DeviceInfo is the single entry point. It appends the rows in a fixed order to one StringBuilder
' and returns the finished markup. Optional properties are read inside Try blocks, and their rows
' are skipped when the value is empty or the read throws, so one bad property drops only its own
' row. The scratch variable tVal is shared by the rows and is reassigned before each use.
Imports System.IO
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports PageBuilderAndMenu
Imports Scheduler.Classes

Partial Public Class DeviceUtilityPageBuilder
    Inherits clsPageBuilder


    ''' <summary>
    ''' dv must not be Nothing, since HSRef is read unguarded in the first row and again in the form
    ''' at the end.
    ''' </summary>
    Private Function DeviceInfo(dv As DeviceClass) As String

        Dim tStr As New Text.StringBuilder
        ' tVal holds the text for each optional row in turn; every section sets it before testing
        ' it for emptiness.
        Dim tVal As String = ""

        tStr.Append("<br>" & vbCrLf & vbCrLf)
        tStr.Append(HTML_StartTable() & vbCrLf)

        'device ref
        tStr.Append(HTML_StartRow & vbCrLf)
        ' Only the first label cell passes a fixed 150px width, which in normal table layout sets
        ' the label column width for all the rows below.
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "width:150px"))
        tStr.Append("Reference ID")
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        tStr.Append(dv.HSRef.ToString)
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'device address
        Try
            ' The address read is wrapped so that a failing getter only removes this row, not the
            ' whole panel.
            tVal = dv.HSAddress
        Catch ex As Exception
            tVal = ""
        End Try
        If String.IsNullOrEmpty(tVal) = False Then
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append("Technology Address")
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            tStr.Append(HttpUtility.HtmlEncode(tVal))
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'device current status
        tStr.Append(HTML_StartRow & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
        tStr.Append("Status")
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        ' Maps the raw value to a word: 0 is OFF, 1 through 98 is Dim, and 99, 100 and 255 are ON.
        ' Anything else, such as 150 or -1, is Unknown. For example, 50 renders as "50 = Dim".
        Select Case dv.HSdevValue
            Case 99, 100, 255
                tStr.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = ON"))
            Case 0
                tStr.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = OFF"))
            Case 1 To 98
                tStr.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = Dim"))
            Case Else
                tStr.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = Unknown"))
        End Select
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'device value / status value
        tStr.Append(HTML_StartRow & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
        tStr.Append("Value")
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        ' The Value cell combines three parts in order: the number, the quoted status text from
        ' the value/status pairs, and the status image.
        tStr.Append(dv.HSdevValue.ToString)

        ' The text lookup is tried only when status pairs exist, and it passes the current value
        ' along with the scale text and additional display data. For example, value 0 with pair
        ' text Off renders 0 = "Off", with the quotes HTML-encoded.
        If dv.VSPairs.CountStatus > 0 Then
            Dim tString As String
            Try
                tString = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
            Catch ex As Exception
                tString = ""
            End Try
            If String.IsNullOrEmpty(tString) Then
                tStr.Append("&nbsp;")
            Else
                tStr.Append(HttpUtility.HtmlEncode(" = " & Chr(34) & tString & Chr(34)))
            End If

        End If

        tStr.Append("&nbsp;")

        ' The status image comes from the CAPI status of the device; a throw or a Nothing result
        ' leaves only a non-breaking space.
        Dim tStatus As HomeSeerAPI.CAPI.CAPIStatus = Nothing
        Try
            tStatus = CAPICode.CAPIGetStatus(dv)
        Catch ex As Exception
            tStatus = Nothing
        End Try

        If tStatus Is Nothing Then
            tStr.Append("&nbsp;")
        ElseIf String.IsNullOrEmpty(tStatus.ImageFile) Then
            tStr.Append("&nbsp;")
        Else
            'resize image to match dimensions requested
            Dim tSizeImageString As String = gStatusImageSize
            Dim ImagePath As String = ""

            ' The lookup order is: under the html\images folder of gExePath, then gExePath joined
            ' directly with the name, then the name as a full path. The first existing file wins,
            ' and the same order is repeated at DISPLAY_IMAGE to choose the src.
            If System.IO.File.Exists(gExePath & "\html\images\" & tStatus.ImageFile.Trim) = True Then
                ImagePath = gExePath & "\html\images\" & tStatus.ImageFile.Trim
            ElseIf System.IO.File.Exists(gExePath & tStatus.ImageFile.Trim) = True Then
                ImagePath = gExePath & tStatus.ImageFile.Trim
            ElseIf System.IO.File.Exists(tStatus.ImageFile.Trim) = True Then
                ImagePath = tStatus.ImageFile.Trim
            Else
                ' When no candidate exists, sizing is skipped; the checks after the label then
                ' also fail, and a space is written instead of an image.
                GoTo DISPLAY_IMAGE  'no image to resize
            End If

            If System.IO.File.Exists(ImagePath) = True Then
                Dim imgDims As ImageDimensions = GetGraphicDimensions(ImagePath)
                ' If the dimensions do not both read as positive, the default size string from
                ' gStatusImageSize stays in place.
                If imgDims.Height > 0 And imgDims.Width > 0 Then
                    ' A zero configured height or width means no limit, so the image's native size
                    ' is written.
                    If gStatusImageSizeHeight = 0 Or gStatusImageSizeWidth = 0 Then
                        tSizeImageString = " width=" & Chr(34) & imgDims.Width.ToString & Chr(34) & " height=" & Chr(34) & imgDims.Height.ToString & Chr(34)
                    Else
                        ' Scales down in two passes that keep the aspect ratio: height first, then
                        ' width. For example, a 64x32 image with 16x16 limits becomes 32x16 after
                        ' the height pass and 16x8 after the width pass. Images already within the
                        ' limits are never enlarged, and Convert.ToInt32 rounds to the nearest
                        ' integer.
                        Dim height As Integer = imgDims.Height
                        Dim width As Integer = imgDims.Width
                        If height > gStatusImageSizeHeight Then
                            Dim percentage As Double = height / gStatusImageSizeHeight
                            height = gStatusImageSizeHeight
                            width = Convert.ToInt32(width / percentage)
                        End If
                        If width > gStatusImageSizeWidth Then
                            Dim percentage As Double = width / gStatusImageSizeWidth
                            width = gStatusImageSizeWidth
                            height = Convert.ToInt32(height / percentage)
                        End If
                        tSizeImageString = " width=" & Chr(34) & width.ToString & Chr(34) & " height=" & Chr(34) & height.ToString & Chr(34)
                    End If
                End If
            End If
DISPLAY_IMAGE:
            ' Only a file found in html\images gets a rewritten web path, /images/ plus the name.
            ' The other two cases use the name unchanged as the src, and all three reuse
            ' tSizeImageString.
            If System.IO.File.Exists(gExePath & "\html\images\" & tStatus.ImageFile.Trim) = True Then
                tStr.Append("<img align=" & Chr(34) & "absmiddle" & Chr(34) & " class=" & Chr(34) & "stat_image" & Chr(34) & " src=" & Chr(34) & HttpUtility.HtmlAttributeEncode("/images/" & tStatus.ImageFile.Trim) & Chr(34) & " " & tSizeImageString & ">")
            ElseIf System.IO.File.Exists(gExePath & tStatus.ImageFile.Trim) = True Then
                tStr.Append("<img align=" & Chr(34) & "absmiddle" & Chr(34) & " class=" & Chr(34) & "stat_image" & Chr(34) & " src=" & Chr(34) & HttpUtility.HtmlAttributeEncode(tStatus.ImageFile.Trim) & Chr(34) & " " & tSizeImageString & ">")
            ElseIf System.IO.File.Exists(tStatus.ImageFile.Trim) = True Then
                tStr.Append("<img align=" & Chr(34) & "absmiddle" & Chr(34) & " class=" & Chr(34) & "stat_image" & Chr(34) & " src=" & Chr(34) & HttpUtility.HtmlAttributeEncode(tStatus.ImageFile.Trim) & Chr(34) & " " & tSizeImageString & ">")
            Else
                tStr.Append("&nbsp;")
            End If
        End If
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'device value pure
        tStr.Append(HTML_StartRow & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
        ' The label comes from RM.GS with the key as written. GetDeviceStringPure supplies the
        ' value, which is appended here without further encoding.
        tStr.Append(RM.GS("Stringx"))
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        Dim tStr2 As String = GetDeviceStringPure(dv)
        If String.IsNullOrEmpty(tStr2) Then
            tStr.Append("&nbsp;")
        Else
            tStr.Append(tStr2)
        End If
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'supports status
        tStr.Append(HTML_StartRow & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
        tStr.Append(RM.GS("Supports_Status"))
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        ' Both flag rows write the property's ToString text directly.
        tStr.Append(dv.HSStatus_Support.ToString)
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'dimmable
        tStr.Append(HTML_StartRow & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
        tStr.Append(RM.GS("Dimmable"))
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        tStr.Append(dv.HSCan_Dim.ToString)
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'interface with instance
        If String.IsNullOrEmpty(dv.HSInterface) = False Then
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append(RM.GS("Interface1"))
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            tStr.Append(HttpUtility.HtmlEncode(dv.HSInterface))
            If dv.HSInterfaceInstance IsNot Nothing AndAlso String.IsNullOrEmpty(dv.HSInterfaceInstance.Trim) = False Then
                tStr.Append(" (Instance=" & HttpUtility.HtmlEncode(dv.HSInterfaceInstance) & ")")
            End If
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)

            'extra data for homeseer
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append("Extra Data Store")
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            ' Only the counts of named and unnamed entries are shown, not their contents. tVal is
            ' cleared afterwards so the next section starts empty.
            tVal = dv.HSPlugExtraData.NamedCount.ToString() & " Named entries, " & dv.HSPlugExtraData.UnNamedCount.ToString() & " UnNamed entries."
            tStr.Append(HttpUtility.HtmlEncode(tVal))
            tVal = ""
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'misc io
        Try
            ' Reads the named entry iomisc from the extra data. A Nothing result or a failed
            ' conversion gives empty text, and the row is skipped.
            tVal = CStr(dv.HSPlugExtraData.GetNamed("iomisc"))
            If tVal Is Nothing Then
                tVal = ""
            End If
        Catch ex As Exception
            tVal = ""
        End Try
        If String.IsNullOrEmpty(tVal) = False Then
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append(RM.GS("Misc_IO"))
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            tStr.Append(HttpUtility.HtmlEncode(tVal))
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'device type description
        Try
            ' The three descriptions are joined into one string. If any part throws, the whole row
            ' is dropped rather than shown partly filled.
            tVal = dv.HSDeviceType.Device_API_Description
            tVal = tVal & ", Type: " & dv.HSDeviceType.Device_Type_Description
            tVal = tVal & ", SubType: " & dv.HSDeviceType.Device_SubType_Description
        Catch ex As Exception
            tVal = ""
        End Try
        If String.IsNullOrEmpty(tVal) = False Then
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append("Device Type Internal")
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            tStr.Append(HttpUtility.HtmlEncode(tVal))
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'device type string
        tVal = dv.HSDevice_Type_String
        If tVal Is Nothing Then tVal = ""
        tStr.Append(HTML_StartRow & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
        tStr.Append("Device Type (String)")
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        ' The text box id carries the device reference, for example devicetypestring_42, so a
        ' posted change can be tied to this device.
        Dim tStringBuilder As New clsJQuery.jqTextBox("devicetypestring_" & dv.HSRef.ToString, "text", tVal, PAGE_NAME, 30, False) With {
            .toolTip = "Change the device type string for this device. Warning, changing this for plugin owned devices may cause the device to stop working."
        }
        tStr.Append(tStringBuilder.Build)
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'misc settings
        tStr.Append(HTML_StartRow & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
        tStr.Append(RM.GS("Misc_Settings"))
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        Dim sMisc As String = ""
        Dim tMISC As Enums.dvMISC
        ' Every dvMISC value is tested with dvMISC_Check, and the names of those that are set are
        ' joined with ", ". If none is set, the cell is left empty.
        For Each tMISC In [Enum].GetValues(GetType(Enums.dvMISC))
            If (dv.dvMISC_Check(tMISC) = True) Then
                If (String.IsNullOrEmpty(sMisc)) Then
                    sMisc = dvMISCName(tMISC)
                Else
                    sMisc = sMisc & ", " & dvMISCName(tMISC)
                End If
            End If
        Next
        tStr.Append(sMisc)
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'device image full
        Try
            ' The large image is listed by path only, with no preview.
            tVal = dv.HSImageLarge
        Catch ex As Exception
            tVal = ""
        End Try
        If String.IsNullOrEmpty(tVal) = False Then
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append("Device Image File")
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            tStr.Append(HttpUtility.HtmlEncode(tVal))
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'device image thumbnail
        Dim image_small_generated As Boolean = False
        Try
            ' When the thumbnail property is empty, the small path from GetDeviceImagePathsForHTML
            ' is used instead, and the cell shows a note in place of the path. If that also yields
            ' nothing, the row is skipped.
            tVal = dv.HSImage
            If tVal = "" Then
                image_small_generated = True
                Dim orgImage As String = ""
                Dim smallImage As String = ""
                GetDeviceImagePathsForHTML(dv, orgImage, smallImage)
                If smallImage <> "" Then tVal = smallImage
            End If
        Catch ex As Exception
            tVal = ""
        End Try
        If String.IsNullOrEmpty(tVal) = False Then
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append("Thumbnail Image File")
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            If image_small_generated Then
                tStr.Append("Auto generated based on device image")
            Else
                tStr.Append(HttpUtility.HtmlEncode(tVal))
            End If
            ' The preview is capped at 16px in each direction by inline style, whatever the size
            ' of the source image.
            tStr.Append("&nbsp&nbsp" & "<img  style='max-width:16px; max-height:16px;'  src=" & Chr(34) & HttpUtility.HtmlAttributeEncode(tVal) & Chr(34) & "/>")
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'device relationship
        tStr.Append(HTML_StartRow & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
        tStr.Append("Relationship Status")
        tStr.Append("</td>" & vbCrLf)
        tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
        ' The relationship value's name is shown with underscores turned into spaces, so a name
        ' such as A_B displays as A B.
        tStr.Append(dv.HSRelationship.ToString.Replace("_", " "))
        tStr.Append("</td>" & vbCrLf)
        tStr.Append("</tr>" & vbCrLf & vbCrLf)

        'associated devices
        If dv.HSAssociatedDevices_Count > 0 Then
            tVal = ""
            ' References below 1 are skipped, and each remaining one is listed as its DeviceName
            ' followed by the reference. For example, refs 12, 0 and 34 give "A (12), B (34)". If
            ' no reference is 1 or above, the row is omitted.
            For Each aRef As Integer In dv.HSAssociatedDevices
                If aRef >= 1 Then
                    If String.IsNullOrEmpty(tVal.Trim) Then
                        tVal = DeviceName(aRef) & " (" & aRef.ToString & ")"
                    Else
                        tVal = tVal & ", " & DeviceName(aRef) & " (" & aRef.ToString & ")"
                    End If
                End If
            Next
            If String.IsNullOrEmpty(tVal) = False Then
                tStr.Append(HTML_StartRow & vbCrLf)
                tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
                tStr.Append("Associated Devices")
                tStr.Append("</td>" & vbCrLf)
                tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
                tStr.Append(HttpUtility.HtmlEncode(tVal))
                tStr.Append("</td>" & vbCrLf)
                tStr.Append("</tr>" & vbCrLf & vbCrLf)
            End If
        End If

        'scale display text
        Try
            tVal = dv.HSScaleText
        Catch ex As Exception
            tVal = ""
        End Try
        If String.IsNullOrEmpty(tVal) = False Then
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append("Scale Display Text")
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            tStr.Append(HttpUtility.HtmlEncode(tVal))
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        'additional display data
        Try
            tVal = ""
            ' Each non-blank item is encoded on its own and followed by a line break, so the
            ' assembled tVal is appended below without being encoded again.
            If dv.HSAdditionalDisplayData IsNot Nothing AndAlso dv.HSAdditionalDisplayData.Count > 0 Then
                For Each revItem As String In dv.HSAdditionalDisplayData
                    If revItem IsNot Nothing AndAlso String.IsNullOrEmpty(revItem.Trim) = False Then
                        tVal = tVal & HttpUtility.HtmlEncode(revItem) & "<br>" & vbCrLf
                    End If
                Next
            End If
        Catch ex As Exception
            tVal = ""
        End Try
        If String.IsNullOrEmpty(tVal) = False Then
            tStr.Append(HTML_StartRow & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT))
            tStr.Append("Additional Display Data")
            tStr.Append("</td>" & vbCrLf)
            tStr.Append(HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            tStr.Append(tVal)
            tStr.Append("</td>" & vbCrLf)
            tStr.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        ' The table is closed before the form starts, so the form follows the table rather than
        ' sitting inside a row.
        tStr.Append("</table>" & vbCrLf & vbCrLf)

        'device image small
        tStr.Append("<br>")
        ' The form carries the hidden fields action=edit_device and the device reference, tying
        ' the buttons below to this device.
        tStr.Append(clsPageBuilder.FormStart("mod_device_info", "ModDeviceInfo", "Post", ""))
        tStr.Append("<input name='action' value='edit_device' type='hidden'>")
        tStr.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")

        ' The ids deveditdeviceimagesmall and devdoneadvanced distinguish the two buttons; both
        ' are created with PAGE_NAME.
        Dim jb_edit_image_small As New clsJQuery.jqButton("deveditdeviceimagesmall", "Select Thumbnail Image", PAGE_NAME, True)
        tStr.Append(jb_edit_image_small.Build())

        Dim jb_done_advanced As New clsJQuery.jqButton("devdoneadvanced", "Done", PAGE_NAME, True)
        tStr.Append(jb_done_advanced.Build())

        tStr.Append(clsPageBuilder.FormEnd())

        Return tStr.ToString

    End Function

End Class
