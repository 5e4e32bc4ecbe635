' Builds the HTML editor page that pairs a device's numeric values with their status strings and
' graphics files. GetDeviceValuesGraphicsPage first checks access and the link. It then reads an
' optional error message from the link and takes the device from the shared gTempDV. Its values
' and graphics strings are parsed into one SortedList keyed by GetDVGPairKey, so a status and a
' graphic for the same value land on one row. It then emits one editable row per key, a blank row
' for a new value, an optional error line and the submit buttons.
Partial Module Web_UI_Devices
    Friend ZConfig_Location As String = ""
    Friend ZConfig_Location2 As String = ""

    Private iTR As Integer = 0

    ''' <summary>
    ''' Turns a value string into a four-digit zero-padded sort key. Empty input, or text Val reads
    ''' as zero, gives "0000". When the text contains "...", only the piece Global_Utils.MidString
    ''' returns for index 1 is used. Val reads leading digits, so "12 Open" gives "0012". The
    ''' padding makes SortedList's string order match numeric order for 0 to 9999.
    ''' </summary>
    Friend Function GetDVGPairKey(ByRef sVal As String) As String
        If String.IsNullOrEmpty(sVal) Then Return "0000"

        Dim iRef As Integer = 0
        If sVal.Contains("...") Then
            Dim sARef As String = Global_Utils.MidString(sVal, 1, "...")
            If String.IsNullOrEmpty(sARef.Trim) Then Return "0000"
            Try
                iRef = Val(sARef.Trim)
            Catch ex As Exception
                Return "0000"
            End Try
            Return Format(iRef, "0000")

        Else
            Try
                iRef = Val(sVal.Trim)
            Catch ex As Exception
                Return "0000"
            End Try
            Return Format(iRef, "0000")
        End If
    End Function
    Friend Function GetDeviceValuesGraphicsPage(ByRef lnk As String, ByRef state As StateObject) As String
        Dim pstr As New System.Text.StringBuilder
        Dim dev As Classes.DeviceClass = Nothing
        Dim dict As New SortedList
        Dim err As String = ""
        ' A single space, so the error row further down stays hidden unless an error= parameter is
        ' present.
        Dim xErr As String = " "
        Dim maxV As Integer = 0
        ' Both conditions are evaluated, since And does not short-circuit. When guest event access
        ' is off and CheckUserAccess(1) is True, the page shows only a refusal.
        If gGuestAccessEvents = False And CheckUserAccess(1) = True Then
            'Not authorized to access Events
            pstr.Append(Web_UI_Util.PageTitle("Device Values-Status/Graphics", state, "", "", False, False, False, False, False))

            pstr.Append("<p><b>Guests are not authorized to view events</b></p>")
            pstr.Append(Web_UI_Util.PageFooter(False))
            Return pstr.ToString
        End If

        ' The link must carry a dvref= parameter, matched case-insensitively. Otherwise a refusal
        ' stub is returned and no device is read.
        If InStr(lnk.ToLower, "dvref=") = 0 Then
            pstr.Append(Web_UI_Util.PageTitle("Device Values-Status/Graphics", state, "", "", False, False, False, False, False))

            pstr.Append("<p><b>Guests are not authorized to view device values/graphics pages.</b></p>")
            pstr.Append(Web_UI_Util.PageFooter(False))
            Return pstr.ToString
        End If

        If InStr(lnk.ToLower, "error=") > 0 Then
            ' Takes the text after "error=" and cuts it at the first ?, & or =, so
            ' "x?dvref=5&error=Bad value&y=1" yields "Bad value". xErr keeps this text because err
            ' is reused as a dictionary key below.
            err = Mid(lnk, InStr(lnk.ToLower, "error=") + 6)
            Dim m As Integer = InStr(err, "?")
            If m > 0 Then err = Left(err, m - 1)
            m = InStr(err, "&")
            If m > 0 Then err = Left(err, m - 1)
            m = InStr(err, "=")
            If m > 0 Then err = Left(err, m - 1)
            xErr = err
        End If
        dev = Nothing
        ' The device comes from the shared gTempDV, not from the dvref number in the link. If it
        ' is Nothing, the page reports an invalid reference.
        dev = gTempDV

        If dev Is Nothing Then
            pstr.Append(Web_UI_Util.PageTitle("Device Values-Status/Graphics", state, "", "", False, False, False, False, False))

            pstr.Append("<p><b>Invalid device reference passed to this page.</b></p>")
            pstr.Append("<br>" + vbCrLf)
            ' err is escaped before it goes into the HTML because it comes straight from the
            ' request link.
            pstr.Append("Ref Not in Col:" + System.Security.SecurityElement.Escape(err))
            pstr.Append(Web_UI_Util.PageFooter(False))
            Return pstr.ToString
        End If
        pstr.Append(Web_UI_Util.PageTitle("Device Values-Status/Graphics for " + Global_Utils.DeviceName(dev), state, "", "", False, False, False, False, False))

        If Not dev.values Is Nothing Then
            ' dev.values holds records split by Chr(1). Each record holds a status in field 0 and
            ' the value in field 1, split by Chr(2). It is parsed only if at least one Chr(2)
            ' exists.
            If InStr(dev.values, Chr(2)) > 0 Then
                Dim as1() As String = Split(dev.values, Chr(1))
                For m As Integer = 0 To UBound(as1)
                    Dim rowx() As String = Split(as1(m), Chr(2))
                    err = GetDVGPairKey(rowx(1))
                    Dim x As New triple
                    x.Status = rowx(0).Trim
                    x.Value = rowx(1).Trim
                    Dim y As New triple
                    Try
                        ' Reuses the entry already stored under this key, so a graphic added for
                        ' the same value is kept. Remove then Add replaces the entry, and a later
                        ' record with the same key overwrites the earlier status.
                        y = dict.Item(err)
                    Catch ex As Exception
                        y = New triple
                    End Try
                    y.Status = x.Status
                    y.Value = x.Value
                    Try
                        dict.Remove(err)
                    Catch

                    End Try
                    dict.Add(err, y)
                Next
            End If
        End If

        If Not dev.graphics Is Nothing Then
            If InStr(dev.graphics, Chr(2)) > 0 Then
                Dim as1() As String = Split(dev.graphics, Chr(1))
                For m As Integer = 0 To UBound(as1)
                    Dim rowx() As String = Split(as1(m), Chr(2))
                    ' Graphics records are merged into the same keys. Each one sets Value again,
                    ' so for a shared key the graphics record's value text replaces the values
                    ' record's.
                    err = GetDVGPairKey(rowx(1))
                    Dim x As New triple
                    x.Graphic = rowx(0).Trim
                    x.Value = rowx(1).Trim
                    Dim y As New triple
                    Try
                        y = dict.Item(err)
                    Catch ex As Exception
                        y = New triple
                    End Try
                    y.Graphic = x.Graphic
                    y.Value = x.Value
                    Try
                        dict.Remove(err)
                    Catch

                    End Try
                    dict.Add(err, y)
                Next
            End If
        End If

        pstr.Append(HTML_StartForm(""))
        pstr.Append(HTML_StartTable(2, 0, 100))
        Dim tr As Integer = 0
        pstr.Append("<tr>")
        pstr.Append(HTML_StartCell("tableheader", 4, 0, True, 0))
        pstr.Append("<br>" + vbCrLf + "Device Values and associated Status Strings and Graphics Files" + "<br>" + vbCrLf + "&nbsp;")
        pstr.Append("</td>")
        pstr.Append("</tr>" + vbCrLf)

        pstr.Append("<tr>")
        pstr.Append(HTML_StartCell("tablecolumn", 1, 0, True, 0))
        pstr.Append("Value")
        pstr.Append("</td>")
        pstr.Append(HTML_StartCell("tablecolumn", 1, 0, True, 0))
        pstr.Append("Display Status")
        pstr.Append("</td>")
        pstr.Append(HTML_StartCell("tablecolumn", 1, 0, True, 0))
        pstr.Append("Graphics File")
        pstr.Append("</td>")
        pstr.Append(HTML_StartCell("tablecolumn", 1, 0, True, 0))
        pstr.Append("Function")
        pstr.Append("</td>")
        pstr.Append("</tr>" + vbCrLf)


        ' Rows come out in ascending key order. Field names use the numeric key, so key "0007"
        ' produces Row_7, Value_7, Graphic_7 and Delete_7.
        For m As Integer = 0 To dict.Count - 1
            Dim y As New triple
            y = dict.GetByIndex(m)
            Dim key As String = dict.GetKey(m)
            Dim iVal As Integer = Val(key)
            pstr.Append("<tr>")
            ' tr Mod 2 alternates the row style between trclass(0) and trclass(1), and the blank
            ' row below continues the pattern.
            pstr.Append(HTML_StartCell(trclass((tr Mod 2)), 1, 0, False, 0))
            pstr.Append(FormTextBox("", "Row_" + iVal.ToString, y.Value, 7))
            pstr.Append("</td>")
            pstr.Append(HTML_StartCell(trclass((tr Mod 2)), 1, 0, False, 0))
            pstr.Append(FormTextArea("", "Value_" + iVal.ToString, y.Status, 2, 40))
            pstr.Append("</td>")
            pstr.Append(HTML_StartCell(trclass((tr Mod 2)), 1, 0, False, 0))
            pstr.Append(FormTextArea("", "Graphic_" + iVal.ToString, y.Graphic, 2, 60))
            pstr.Append("</td>")
            pstr.Append(HTML_StartCell(trclass((tr Mod 2)), 1, 0, False, 0))
            pstr.Append(FormButton("Delete_" + iVal.ToString, "Delete " + iVal.ToString, "Delete Status and Graphics for Value " + y.Value, "", "formbutton", True, -1))
            pstr.Append("</td>")
            pstr.Append("</tr>" + vbCrLf)
            tr += 1
            ' Because keys are ascending, maxV ends as the largest key other than 999. Keys 0000,
            ' 0001 and 0999 give maxV 1, so the new row suggests 2. With no entries it suggests 1.
            If iVal <> 999 Then
                maxV = iVal
            End If
        Next

        pstr.Append("<tr>")
        pstr.Append(HTML_StartCell(trclass((tr Mod 2)), 1, 0, False, 0))
        pstr.Append(FormTextBox("", "NewRow", (maxV + 1).ToString, 7))
        pstr.Append("</td>")
        pstr.Append(HTML_StartCell(trclass((tr Mod 2)), 1, 0, False, 0))
        pstr.Append(FormTextArea("", "NewValue", "", 2, 40))
        pstr.Append("</td>")
        pstr.Append(HTML_StartCell(trclass((tr Mod 2)), 1, 0, False, 0))
        pstr.Append(FormTextArea("", "NewGraphic", "", 2, 60))
        pstr.Append("</td>")
        pstr.Append(HTML_StartCell(trclass((tr Mod 2)), 1, 0, False, 0))
        pstr.Append("&nbsp;")
        pstr.Append("</td>")
        pstr.Append("</tr>" + vbCrLf)

        ' Shown only when the link carried a non-blank error text, which is escaped like the
        ' message above.
        If Len(Trim(xErr)) > 0 Then
            pstr.Append("<tr>")
            pstr.Append(HTML_StartCell("", 4, 2, True, 0))
            pstr.Append("<font color=" + Chr(34) + "#FF0000" + Chr(34) + ">" + System.Security.SecurityElement.Escape(xErr) + "</font>")
            pstr.Append("</td>")
            pstr.Append("</tr>" + vbCrLf)
        End If
        pstr.Append("<tr>")
        pstr.Append(HTML_StartCell("", 4, 2, True, 0))
        pstr.Append("Show status values drop-down selector in the control column of the device status page?")
        ' The checkbox is ticked when bit 256 of dev.misc is set.
        pstr.Append(FormCheckBox("", "show", "ON", IIf((dev.misc And 256) > 0, True, False), False))
        pstr.Append("</td>")
        pstr.Append("</tr>" + vbCrLf)


        pstr.Append("</table>" + vbCrLf)

        ' These hidden fields send the page id "dvgp" and the device reference back with the
        ' submitted form.
        pstr.Append(AddHidden("ref_page", "dvgp"))
        pstr.Append(AddHidden("device", dev.ref.ToString))

        pstr.Append("<br>" + vbCrLf)

        pstr.Append(FormButton("Submit", "Submit Changes", "Submit Changes", "", "formbutton", True, -1))

        ' The two buttons post under different names, Submit and SubReturn, so the posted data
        ' shows which one was pressed.
        pstr.Append(FormButton("SubReturn", "Submit-Back to Device", "Submit changes and return to the device properties.", "", "formbutton", True, -1))
        pstr.Append("</form>" + vbCrLf)

        Return pstr.ToString
    End Function


End Module
