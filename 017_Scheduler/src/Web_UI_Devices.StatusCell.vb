' Builds the HTML for one device's status table cell and the JavaScript that later refreshes that
' cell in place. GetStatusPage_Status tries its cases in a fixed order: a plain status string, a
' value list matched against the current device value, an infrared device, an IO device, and
' finally the numeric status code. It writes the opening td tag and the cell contents, and returns
' the chosen CSS class through strClass. GetStatusPage_UpdateScript writes a per-device update
' function that finds elements by the same "dv" plus ref id that the td tag carries. Both
' procedures run under On Error Resume Next, so a failing statement is skipped rather than raised.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Text
Imports Scheduler.Classes

Partial Module Web_UI_Devices
    ''' <summary>
    ''' Appends the opening td, with id "dv" plus the device ref, to Table_RowClass, and the status
    ''' HTML to st_Status. It sets strClass to the class it wrote. The callers' builders are
    ''' appended to, not cleared. If the device has values but none matches the current value, the
    ''' td is written and st_Status receives nothing.
    ''' </summary>
    Private Sub GetStatusPage_Status(ByRef dv As DeviceClass, ByRef Table_RowClass As StringBuilder, ByRef st_Status As StringBuilder, ByRef strClass As String)
        ' fills in st_Status with the html of the device's current status
        ' html is e.g. "<img src=""onoff.gif""/>On"
        ' For the table cells holding the device status to appear when active.

        Dim image As String
        Dim ControlString As String
        Dim i As Integer
        Dim i2 As Integer
        Dim vals() As String
        Dim j As Integer
        Dim status As Integer
        Dim dev_val As Integer
        Dim range As Boolean
        Dim tstr As String
        Dim temp1 As String
        Dim temp2 As String

        image = ""
        ControlString = ""
        temp1 = ""
        temp2 = ""
        tstr = ""
        ' When a lookup fails, its assignment is skipped. For example, status keeps its default of
        ' 0 and reaches the Case Else "Unknown" branch.
        On Error Resume Next

        status = GetDeviceStatus(dv.hc, dv.dc)
        ControlString = GetDeviceString(dv.hc, dv.dc)


        ' Applies only when bit 4096 of misc is set and there is neither a control string nor
        ' values. If the status is not 2, 3 or 4 and Kid_Count reports at least one child, the
        ' label "Root Device" is used. That label then takes the plain-status path below.
        If (dv.misc And 4096) <> 0 Then
            If (ControlString.Trim = "") And (dv.values.Trim = "") Then
                'no control_string and no values, should be a root only device
                If (status = 2) Or (status = 3) Or (status = 4) Then
                    'no thing happens
                Else
                    If (Kid_Count(dv) > 0) Then
                        ControlString = "Root Device"
                    End If
                End If
            End If

        End If


        ' Plain-status path. The icon name is the control string lowercased, with spaces removed
        ' and ".gif" added, so "Root Device" becomes "rootdevice.gif".
        If (ControlString <> "") And (dv.values = "") Then
            ' just a status, no buttons
            image = LCase(Replace(Trim(ControlString), " ", "") & ".gif")
            Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecellcustom"">")
            strClass = "tablecellcustom"
            ' Lowercasing makes this check catch "<IMG" as well. If the string already carries
            ' markup, it is output unchanged with no extra icon.
            If InStr(1, image, "<img") = 0 Then
                ' The icon is searched in html, then html\images, then html\images\BravoBex. If
                ' none is found, custom.gif is shown.
                If My.Computer.FileSystem.FileExists(gExePath & "\html\" & image) Then
                    ' Each location uses its own src form: a bare name, "images\" with a
                    ' backslash, or the rooted "/images/BravoBex/". gStatusImageSize is inserted
                    ' straight into the tag.
                    st_Status.Append("<img align=""absmiddle"" src=""" & image & """" & gStatusImageSize & ">&nbsp;")
                    st_Status.Append(ControlString)
                ElseIf My.Computer.FileSystem.FileExists(gExePath & "\html\images\" & image) Then
                    st_Status.Append("<img align=""absmiddle"" src=""images\" & image & """" & gStatusImageSize & ">&nbsp;")
                    st_Status.Append(ControlString)
                ElseIf My.Computer.FileSystem.FileExists(gExePath & "\html\images\BravoBex\" & image) Then
                    st_Status.Append("<img align=""absmiddle"" src=""/images/BravoBex/" & image & """" & gStatusImageSize & ">&nbsp;")
                    st_Status.Append(ControlString)
                Else
                    st_Status.Append("<img align=""absmiddle"" src=""images/BravoBex/custom.gif""" & gStatusImageSize & ">&nbsp;")
                    st_Status.Append(ControlString)
                End If
            Else
                st_Status.Append(ControlString)
            End If
            ' Without this jump, the infrared, IO or status-code branches below could still run
            ' for this device. They would write a second td and a second status.
            GoTo p_exit
        End If

        If dv.values <> "" Then
            dev_val = GetDeviceValue(dv.hc, dv.dc)
            ' Entries are split on Chr(1), and each entry's fields are split on Chr(2). The first
            ' field is the label, unless a control string overrides it, and the second field is
            ' the value or range to match.
            vals = Split(dv.values, Chr(1))
            Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecellcustom"">")
            strClass = "tablecellcustom"
            For j = 0 To UBound(vals)
                If ControlString = "" Then
                    temp2 = MidString(vals(j), 1, Chr(2))
                Else
                    temp2 = ControlString
                End If
                ' A leading "~" is dropped from the label before it is shown or used for the icon
                ' name.
                If Mid(temp2, 1, 1) = "~" Then temp2 = Mid(temp2, 2)
                temp1 = MidString(vals(j), 2, Chr(2))
                ' Unlike the plain path, this icon name is not lowercased and keeps its spaces.
                ' Only the HTML is stripped from the label.
                image = StripHTML(temp2, False)
                image = image & ".gif"
                range = False
                ' A range is written "low...high". For example, "10...20" gives i=10 and i2=20, so
                ' a device value of 15 matches. If high is not greater than low, range stays False
                ' and the entry is compared as a single value with Val.
                If InStr(temp1, "...") > 0 Then
                    ' value is range
                    i = Val(Trim(Left(temp1, InStr(temp1, "...") - 1)))
                    i2 = Val(Trim(Mid(temp1, InStr(temp1, "...") + 3)))
                    If i2 > i Then
                        range = True
                    Else
                        range = False
                    End If
                End If
                ' The first matching entry wins and ends the procedure. Later entries are not
                ' examined.
                If (range And ((dev_val >= i) And (dev_val <= i2))) Or ((Not range) And (Val(temp1) = dev_val)) Then
                    ' A graphic assigned to this value through dv.graphics takes precedence over
                    ' the icon derived from the label. If that file is not under html\images, the
                    ' graphic string is used directly as the src.
                    tstr = GetGraphicForValue(dev_val.ToString, dv.graphics)
                    If tstr <> "" Then
                        If File.Exists(gExePath & "\html\images\" & tstr) Then
                            st_Status.Append("<img align=""absmiddle"" class=""stat_image"" src=""/images/" & tstr & """ " & gStatusImageSize & ">&nbsp;")
                            st_Status.Append(temp2)
                        Else
                            st_Status.Append("<img align=""absmiddle"" class=""stat_image"" src=""" & tstr & """ " & gStatusImageSize & ">&nbsp;")
                            st_Status.Append(temp2)
                        End If
                    Else
                        If My.Computer.FileSystem.FileExists(gExePath & "\html\" & image) Then
                            st_Status.Append("<img align=""absmiddle"" class=""stat_image"" src=""" & image & """ " & gStatusImageSize & ">&nbsp;")
                            st_Status.Append(temp2)
                        ElseIf My.Computer.FileSystem.FileExists(gExePath & "\html\images\" & image) Then
                            st_Status.Append("<img align=""absmiddle"" class=""stat_image"" src=""images\" & image & """ " & gStatusImageSize & ">&nbsp;")
                            st_Status.Append(temp2)
                        ElseIf My.Computer.FileSystem.FileExists(gExePath & "\html\images\BravoBex\" & image) Then
                            st_Status.Append("<img align=""absmiddle"" class=""stat_image"" src=""/images/BravoBex/" & image & """ " & gStatusImageSize & ">&nbsp;")
                            st_Status.Append(temp2)
                        Else
                            ' No icon was found. Only the label is shown, with no custom.gif
                            ' fallback as in the plain path.
                            st_Status.Append(temp2)
                        End If
                    End If
                    GoTo p_exit
                End If
            Next
        ElseIf dv.dev_type_string = "Infrared Device" Then
            ' For infrared devices, a non-empty result is used as an image src. An empty result
            ' falls back to a text label with no image.
            ControlString = GetImageFromValue(dv)
            If ControlString = "" Then
                ' no graphic, default to label
                ControlString = GetLabelFromValue(dv)
                Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecellcustom"">")
                strClass = "tablecellcustom"
                st_Status.Append(ControlString)
            Else
                Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecellcustom"">")
                strClass = "tablecellcustom"
                st_Status.Append("<img align=""absmiddle"" src=""" & ControlString & """>" & "&nbsp;")
            End If

        ElseIf ((DeviceIsIO(dv.hc)) And (dv.iotype = 2)) Or (dv.iotype = 3) Then
            ' IO devices are treated differently
            Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecellon"">")
            strClass = "tablecellon"
            st_Status.Append(Str(GetDeviceValue(dv.hc, dv.dc)))

        Else
            ' Status codes map to cell classes and icons: 2 is on, 3 is off and 4 is dim with a
            ' percentage. Code 17 and every other code produce the same "Unknown" cell.
            Select Case status
                Case 2
                    Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecellon"">")
                    strClass = "tablecellon"
                    st_Status.Append("<img align=""absmiddle"" src=""/images/BravoBex/on.gif"" " & gStatusImageSize & ">&nbsp;")
                    st_Status.Append("On")
                Case 3
                    Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecelloff"">")
                    strClass = "tablecelloff"
                    st_Status.Append("<img align=""absmiddle"" src=""/images/BravoBex/off.gif"" " & gStatusImageSize & ">&nbsp;")
                    st_Status.Append("Off")
                Case 4
                    dev_val = GetDeviceValue(dv.hc, dv.dc)
                    Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecelldim"">")
                    strClass = "tablecelldim"
                    st_Status.Append("<img align=""absmiddle"" src=""/images/BravoBex/dim.gif"" " & gStatusImageSize & ">&nbsp;")
                    st_Status.Append("Dim, ")
                    ' Dim levels above 100 are shown as 100. &#37; is the percent sign.
                    If dev_val > 100 Then dev_val = 100
                    st_Status.Append(dev_val.ToString & "&#37;")
                Case 17
                    Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecellunknown"">")
                    strClass = "tablecellunknown"
                    st_Status.Append("<img align=""absmiddle"" src=""/images/BravoBex/unknown.gif"" " & gStatusImageSize & ">&nbsp;")
                    st_Status.Append("Unknown")
                Case Else
                    Table_RowClass.Append("<td id=""dv" & dv.ref.ToString & """ Class=""tablecellunknown"">")
                    strClass = "tablecellunknown"
                    st_Status.Append("<img align=""absmiddle"" src=""/images/BravoBex/unknown.gif"" " & gStatusImageSize & ">&nbsp;")
                    st_Status.Append("Unknown")
            End Select
        End If
p_exit:
    End Sub

    ''' <summary>
    ''' Returns a script block that defines updatedev&lt;ref&gt;(NewST, NewTI, NewCT, NewCL). For
    ''' ref 9, it reads and writes dv_Time9, dv_Status9, dv_Control9 and the td dv9 that
    ''' GetStatusPage_Status produced.
    ''' </summary>
    Friend Function GetStatusPage_UpdateScript(ByRef dv As DeviceClass) As String
        ' String Builder
        Dim updateScript As New StringBuilder()
        On Error Resume Next

        updateScript.Append("<Script Language=""JavaScript"">" & vbCrLf)
        updateScript.Append("function updatedev" & dv.ref.ToString & "( NewST, NewTI, NewCT, NewCL ) {" & vbCrLf)
        updateScript.Append("        uNewST = unescape(NewST);" & vbCrLf)
        updateScript.Append("        uNewTI = unescape(NewTI);" & vbCrLf)
        updateScript.Append("        uNewCT = unescape(NewCT);" & vbCrLf)
        ' Only time, class and status are compared, and NewCL is compared without unescaping. A
        ' change to the control HTML alone is therefore not applied. When any compared value
        ' differs, all four are rewritten.
        updateScript.Append("    if((window.top.dv_Time" & dv.ref.ToString & ".innerHTML != uNewTI) || (window.top.dv" & dv.ref.ToString & ".className != NewCL) || (window.top.dv_Status" & dv.ref.ToString & ".innerHTML != uNewST)) {" & vbCrLf)
        updateScript.Append("        window.top.dv_Time" & dv.ref.ToString & ".innerHTML = uNewTI;" & vbCrLf)
        updateScript.Append("        window.top.dv_Status" & dv.ref.ToString & ".innerHTML = uNewST;" & vbCrLf)
        updateScript.Append("        window.top.dv_Control" & dv.ref.ToString & ".innerHTML = uNewCT;" & vbCrLf)
        updateScript.Append("        window.top.dv" & dv.ref.ToString & ".className = NewCL;" & vbCrLf)
        updateScript.Append("    }" & vbCrLf)
        updateScript.Append("}" & vbCrLf)

        'This sets the time stamp for each DV on the page.
        'They use this ID name: dv_Time<ref no>
        '       e.g. <SPAN ID="dv_Time9">8/20/2004 2:06:52 PM</SPAN>

        'This sets the Status image state for each device on the page on this page.
        'They use this ID name: dv_Status<ref no>
        '       e.g. <SPAN ID="dv_Status9"><IMG src="custom.gif">Power O/C</SPAN>

        'This sets the on/off/dimmer control for each device on this page.
        'They use this ID name: dv_Control<ref no>
        '       e.g. <SPAN ID="dv_Control9"><IMG src="custom.gif">Power O/C</SPAN>

        updateScript.Append("</SCRIPT>" & vbCrLf)
        ' The script is returned as a string for the caller to embed in the page.
        GetStatusPage_UpdateScript = updateScript.ToString

    End Function

End Module
