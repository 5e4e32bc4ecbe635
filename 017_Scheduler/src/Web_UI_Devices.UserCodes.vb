' Builds and handles a web page for managing the user codes stored at numbered locations on a
' Z-Wave device. ZWave_User_Codes resolves the device from the link or the posted "dvref" pair and
' finds out how many code locations the device has. It then renders a form with a location
' dropdown and, for the chosen location, the code's status with Add and Remove buttons. The form
' carries the hidden fields "dvref" and "ref_page"="zwuc". Handle_ZWave_User_Code_Post reads those
' posted pairs, encodes any entered code, and sends a set or clear for one location through
' gZwave.
Imports Scheduler.Global_Utils
Imports Scheduler.Global_Enums
Imports Scheduler.Classes
Imports System.Text
Imports Zensys.ZWave.CommandClasses
Imports Scheduler.Web_UI_Util
Imports Scheduler.Global_Definitions

Partial Module Web_UI_Devices

    ''' <summary>
    ''' Returns the whole page as an HTML string. Every early exit still returns the page title plus
    ''' a message, so callers always get displayable markup.
    ''' </summary>
    Public Function ZWave_User_Codes(ByRef State As StateObject, ByVal Link As String) As String

        Dim sb As New StringBuilder
        Dim sNum As String
        Dim d As DeviceClass = Nothing
        Dim iRef As Integer = -1
        Dim index As Integer
        Dim Code As Byte()
        Dim Setup As Boolean = False
        Dim pairs() As pair
        Dim tStr As String
        Dim iTemp As Integer
        Dim iStatus As ZW_Constants.USER_CODE_ID_STATUS
        Dim sCode As String, sTemp2 As String
        Dim ii As Integer
        Dim gParent As DeviceClass
        Dim iAccess As Integer
        Dim Temp_Hex2 As Byte()
        Dim iRow As Integer

        ' Setup means no usable device number came from the link; the posted form pairs are then
        ' checked as a fallback.
        If String.IsNullOrEmpty(Link) Then
            Setup = True
        Else
            If Link.ToLower.Contains("dvref=") Then
                'dvref specified

                iTemp = InStr(Link.ToLower, "dvref=")
                If iTemp = 0 Then
                    Setup = True
                Else
                    sNum = ""
                    ' InStr is 1-based, so iTemp + 6 is the first character after "dvref=".
                    sNum = Mid(Link, iTemp + 6)

                    If sNum.Length < 1 Then
                        Setup = True
                    Else
                        tStr = ""
                        ii = 1
                        ' Takes the first run of digits after "dvref=", skipping leading
                        ' non-digits and stopping at the first non-digit after them. For
                        ' "dvref=x12&y" it skips "x", collects "12", stops at "&" and gives 12.
                        Do
                            iTemp = Asc(Mid(sNum, ii, 1))
                            If iTemp > 47 And iTemp < 58 Then
                                tStr = tStr & Chr(iTemp)
                            ElseIf tStr <> "" Then
                                Exit Do
                            End If
                            ii = ii + 1
                            If ii > Len(sNum) Then Exit Do
                        Loop
                        Try
                            ' Val of an empty tStr is 0, which the next test turns into Setup
                            ' rather than a lookup.
                            iRef = CInt(Val(tStr))
                        Catch ex As Exception
                            iRef = -1
                        End Try

                        If iRef < 1 Then
                            Setup = True
                        Else
                            Try
                                ' Devices are keyed as "K" followed by the reference number. Any
                                ' exception from the lookup is treated as not found.
                                d = DeviceListSL.Item("K" & iRef.ToString)
                            Catch ex As Exception
                                d = Nothing
                            End Try
                        End If
                    End If
                End If
            Else
                Setup = True
            End If

        End If

        ' A device found from the link is never replaced, because this fallback only runs when
        ' Setup is set. The first posted "dvref" pair wins.
        If Setup = True Then
            'got here without a device reference ? maybe we can identify it from the pair data.

            For ii = 0 To State.lPairs - 1
                If Not String.IsNullOrEmpty(State.tPair(ii).Name) Then
                    If State.tPair(ii).Name.Trim.ToLower = "dvref" Then
                        iRef = CInt(Val(State.tPair(ii).Value.Trim))
                        Exit For
                    End If
                End If
            Next
            If iRef > 0 Then
                Try
                    d = DeviceListSL.Item("K" & iRef.ToString)
                Catch ex As Exception
                    d = Nothing
                End Try
            End If
        End If

        If d Is Nothing Then
            sb.Append(PageTitle("Z-Wave User Code Configuration", State, "", "", False, False, False, False, False))
        Else
            sb.Append(PageTitle("Z-Wave User Code Configuration for " & DeviceName(d), State, "", "", False, False, False, False, False))
        End If

        iAccess = 1
        ' If CheckUserAccess returns True for access level 1, only the title and the refusal
        ' message are returned.
        If CheckUserAccess(iAccess) Then
            'only full control users may access z-wave setup.
            sb.Append("<p><b>Guests are not authorized to access these settings.</b></p>" & vbCrLf)
            Return sb.ToString
        End If

        If d Is Nothing Then
            sb.Append("<p><b>Z-Wave User Code Page was called without a device reference - cannot continue.</b></p>" & vbCrLf)
            Return sb.ToString
        End If

        'if this is a multi-instance component then we'll need to get the parent.

        gParent = Nothing
        ' Only devices with bit 262144 set in misc get the parent lookup and the USER_CODE class
        ' check. Other devices go straight to the form.
        If (d.misc And 262144) <> 0 Then
            Try
                gParent = Get_ZWave_Parent(d)
            Catch ex As Exception
                gParent = Nothing
            End Try

            If gParent Is Nothing Then
                sb.Append("<p><b>Z-Wave User Code Page was called with " & DeviceName(d) & " but its parent device cannot be found - cannot continue.</b></p>" & vbCrLf)
                Return sb.ToString
            End If

            If gParent.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.USER_CODE) = False Then
                sb.Append("<p><b>Z-Wave User Code Page was called with " & DeviceName(d) & " but its parent device does not support the USER CODE class - cannot continue.</b></p>" & vbCrLf)
                Return sb.ToString
            End If

        End If

        ' The form, table and hidden fields opened here are closed together after the if/else
        ' below, so both branches must leave the table open.
        sb.Append("<p>" & HTML_StartForm("") & vbCrLf)
        sb.Append(HTML_StartTable(0, 0, 50) & vbCrLf)

        sb.Append("<tr>" & vbCrLf)
        sb.Append(HTML_StartCell("tableheader", 8, 0, False, 0) & vbCrLf)
        sb.Append("<b>" & vbCrLf)
        sb.Append("User Codes and Status" & vbCrLf)
        sb.Append("</b>" & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append("</tr>" & vbCrLf & vbCrLf)

        sb.Append("<tr>" & vbCrLf)
        sb.Append(HTML_StartCell("", 8, 0, False, 0) & vbCrLf)
        sb.Append("<hr noshade>" & vbCrLf)
        sb.Append("<br>" & vbCrLf & vbCrLf)
        sb.Append(HTML_StartFont("#000080") & vbCrLf)
        sb.Append("Use this page to configure user codes for this device.  Some user codes are in occupied locations, some are")
        sb.Append("&nbsp;available, and some are reserved by the device.<br>To change a code, please delete the existing code at")
        sb.Append("&nbsp;the location and then add the new code at the same location.<br>")
        sb.Append("The size and acceptable characters for a user code is device specific, and cannot be retrieved from")
        sb.Append("&nbsp;the device, so please be aware of the code requirements for your device before adding a new")
        sb.Append("&nbsp;code to avoid unknown errors.")
        sb.Append("</font>" & vbCrLf)
        sb.Append("<br>" & vbCrLf & vbCrLf)

        sb.Append("<hr noshade>" & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append("</tr>" & vbCrLf & vbCrLf)


        Dim tCodeCount As Integer = 0
        Dim tLoc As String = ""
        sCode = ""
        Dim tPoint As Integer = 0

        ' Reads the location picked in the previous submit. If it is absent, tPoint stays 0 and
        ' only the dropdown is shown.
        For ii = 0 To State.lPairs - 1
            If Not String.IsNullOrEmpty(State.tPair(ii).Name) Then
                If State.tPair(ii).Name.Trim.ToLower = "user_code_current" Then
                    tPoint = CInt(Val(State.tPair(ii).Value.Trim))
                    Exit For
                End If
            End If
        Next

        ' A stored quantity of 0 means unknown. A query that also returns 0 or less is not cached,
        ' so the device is asked again on the next render.
        If d.ZWave_Quantity_User_Codes = 0 Then 'we don't yet know the quantity of codes supported... Need to query the device.

            tCodeCount = gZwave.Get_User_Code_Count_Real(d, d.ZWave_CommandClass_Instance, False)
            If tCodeCount > 0 Then d.ZWave_Quantity_User_Codes = tCodeCount
        Else
            tCodeCount = d.ZWave_Quantity_User_Codes
        End If

        If tCodeCount > 0 Then
            'we know the number of available codes - let's show them.

            ReDim pairs(tCodeCount)
            ' ReDim pairs(n) makes n+1 entries: entry 0 is blank and entries 1..n are the
            ' locations. For 30 codes the dropdown gets 31 entries, and tPoint selects the entry.
            pairs(0).Name = ""
            pairs(0).Value = ""

            For index = 1 To tCodeCount
                pairs(index).Name = index.ToString()
                pairs(index).Value = index.ToString()
            Next

            sb.Append("<tr>")
            sb.Append(HTML_StartCell(trclass(iTR), 8, 0, False, 0))
            sb.Append("Choose the user code location to work with: ")
            sb.Append(FormDropDown("", "user_code_current", pairs, pairs.Length, tPoint, True, False))
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)


            If tPoint > 0 Then

                ' Queries the device for the single selected location. Only one location is read
                ' per page render.
                Code = gZwave.Get_User_Code_Real(d, CByte(tPoint), False)

                ' Three outcomes are shown as the same retry message: no reply, the 5-byte "ERROR"
                ' placeholder, and a reply whose header does not match. A reply is accepted only
                ' if byte 0 is 99, byte 1 is 3 and byte 2 equals the requested location.
                If Code Is Nothing Then
                    'nothing came back from the device.
                    sb.Append("<tr>")
                    sb.Append(HTML_StartCell("", 8, 0, False, 0))

                    sb.Append("There was an error retrieving the user code information - please try again.")

                    sb.Append("</td>")
                    sb.Append("</tr>" & vbCrLf)
                ElseIf Code.Length = 5 And System.Text.Encoding.Default.GetString(Code) = "ERROR" Then
                    'was error - placeholder.
                    sb.Append("<tr>")
                    sb.Append(HTML_StartCell("", 8, 0, False, 0))

                    sb.Append("There was an error retrieving the user code information - please try again.")

                    sb.Append("</td>")
                    sb.Append("</tr>" & vbCrLf)
                ElseIf Code(0) = 99 And Code(1) = 3 And Code(2) = tPoint Then
                    'a valid Report.

                    iStatus = Code(3)
                    ' Byte 3 is the status. The code bytes start at index 4, and ReDim(Length - 5)
                    ' sizes Temp_Hex2 to exactly Length - 4 bytes. A 10-byte reply therefore
                    ' yields 6 code bytes.
                    Try
                        ReDim Temp_Hex2(Code.Length - 5)
                        Array.Copy(Code, 4, Temp_Hex2, 0, Temp_Hex2.Length)

                        ' Manufacturer ID 59 with a Version1 lock stores each digit as its numeric
                        ' value, not as ASCII. The handler below encodes codes the same way before
                        ' sending.
                        If d.zwave_MFG_ID = 59 Then
                            'schlage uses an unconventional coding system.
                            If Schlage_Lock(d) = Schlage_Lock_Enum.Version1 Then

                                'note, this does not have the leading 9 that other schlage systems do.

                                sCode = ""
                                ' Adds 48 to each of the first four bytes to get ASCII digits, so
                                ' {1,2,3,4} becomes "1234". A reply with fewer than four code
                                ' bytes throws and lands in the Catch.
                                For index = 0 To 3
                                    sCode = sCode & Chr(Temp_Hex2(index) + 48)
                                Next
                            Else
                                ' NUL bytes are removed after decoding because Trim does not strip
                                ' them. A padded reply therefore shows only its printable
                                ' characters.
                                sCode = System.Text.Encoding.ASCII.GetString(Temp_Hex2).Trim
                                sCode = Replace(sCode, Chr(0), "")
                            End If
                        Else
                            sCode = System.Text.Encoding.ASCII.GetString(Temp_Hex2).Trim
                            sCode = Replace(sCode, Chr(0), "")
                        End If

                    Catch ex As Exception
                        ' On failure sCode becomes "ERROR", so an occupied slot would show five X
                        ' characters.
                        sCode = "ERROR"
                    End Try

                    sb.Append("<tr>" & vbCrLf)

                    sb.Append(HTML_StartCell(trclass(iRow), 2, 0, False, 0))

                    ' Pads the location to three characters with non-breaking spaces so rows line
                    ' up. For location 7, "7" becomes "XX7" and then "&nbsp;&nbsp;7".
                    tLoc = tPoint.ToString
                    tLoc = tLoc.PadLeft(3, "X"c)
                    tLoc = Replace(tLoc, "X", "&nbsp;")

                    sb.Append("User&nbsp;Code&nbsp;" & tLoc & vbCrLf)
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell(trclass(iRow), 3, 0, False, 0))

                    ' Only an AVAILABLE slot gets the "user_code" text box. The handler reads that
                    ' field when Add is pressed.
                    Select Case iStatus
                        Case ZW_Constants.USER_CODE_ID_STATUS.AVAILABLE
                            sb.Append(FormTextBox("", "user_code", "", 8))

                        Case ZW_Constants.USER_CODE_ID_STATUS.OCCUPIED
                            sTemp2 = ""

                            ' An occupied code is never shown. Each of its characters is rendered
                            ' as one X, so "1234" shows as "XXXX".
                            For index = 1 To sCode.Length
                                sTemp2 = sTemp2 & "X"
                            Next
                            sb.Append(sTemp2 & vbCrLf)

                        Case ZW_Constants.USER_CODE_ID_STATUS.RESERVED_ADMIN
                            sb.Append("(Reserved)")

                        Case ZW_Constants.USER_CODE_ID_STATUS.STATUS_NOT_AVAILABLE
                            sb.Append("(Unknown Status)")

                        Case Else
                            sb.Append("(Error)")

                    End Select

                    sb.Append("</td>")

                    sb.Append(HTML_StartCell(trclass(iRow), 1, 0, False, 0))

                    ' The button name carries the location after a fixed prefix. The handler
                    ' recovers the location by cutting off that prefix, so the prefix text and its
                    ' length must stay in step with the handler.
                    sb.Append(FormButton("user_code_add_" & tPoint.ToString, "Add", "Add the user code at location " & tPoint.ToString, "", "formbutton", True, -1) & vbCrLf)

                    sb.Append("</td>")

                    sb.Append(HTML_StartCell(trclass(iRow), 1, 0, False, 0))

                    sb.Append(FormButton("user_code_remove_" & tPoint.ToString, "Remove", "Remove this user code from location " & tPoint.ToString & " making it available.", "", "formbutton", True, -1) & vbCrLf)

                    sb.Append("</td>")

                    sb.Append(HTML_StartCell(trclass(iRow), 1, 0, False, 0))

                    sb.Append("&nbsp;" & vbCrLf)

                    sb.Append("</td>")

                    sb.Append("</tr>" & vbCrLf & vbCrLf)


                    ' iRow starts at 0 and toggles between 0 and 1 for each rendered row, which
                    ' alternates the row class passed to trclass.
                    iRow = iRow Xor 1

                Else
                    'not a valid report.

                    sb.Append("<tr>")
                    sb.Append(HTML_StartCell("", 8, 0, False, 0))

                    sb.Append("There was an error retrieving the user code information - please try again.")

                    sb.Append("</td>")
                    sb.Append("</tr>" & vbCrLf)

                End If
            End If

            ' Writes the device reference into the form so that both the next render and the post
            ' handler can find the device without a link.
            sb.Append(AddHidden("dvref", d.ref.ToString))
        Else

            ' Reached when the count is still 0 or less after the query. No dvref is written in
            ' this case, so a resubmit depends on the link again.
            sb.Append(HTML_StartFont("#FF0000") & vbCrLf)

            sb.Append("The number of user codes could not be retrieved from the device." & vbCrLf)

            sb.Append("</font>" & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)

            sb.Append("<br>" & vbCrLf & vbCrLf)
        End If

        sb.Append("</table>" & vbCrLf & vbCrLf)

        ' Marks the post as coming from this page; "zwuc" is the tag the form submits under the
        ' name ref_page.
        sb.Append(AddHidden("ref_page", "zwuc"))
        sb.Append("</form>" & vbCrLf & vbCrLf)
        sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

        sb.Append(PageFooter(False))

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Reads every posted pair in one pass and then performs at most one add or one remove on one
    ''' location. Problems are reported through WriteMon and no value is returned.
    ''' </summary>
    Public Sub Handle_ZWave_User_Code_Post(ByRef state As StateObject)

        Dim ii As Integer
        Dim iRef As Integer = -1
        Dim d As DeviceClass = Nothing
        Dim bAdd As Boolean = False
        Dim bRemove As Boolean = False
        Dim User_Code As Byte
        Dim sCode As String = ""
        Dim bUSER_CODE As Byte() = Nothing

        ' When a name appears more than once, the last occurrence wins, because the loop does not
        ' stop at the first match.
        For ii = 0 To state.lPairs - 1
            If Not String.IsNullOrEmpty(state.tPair(ii).Name) Then
                If state.tPair(ii).Name.Trim.ToLower = "dvref" Then
                    iRef = CInt(Val(state.tPair(ii).Value.Trim))
                ElseIf state.tPair(ii).Name.Trim = "user_code" Then
                    sCode = state.tPair(ii).Value
                ElseIf state.tPair(ii).Name.StartsWith("user_code_add_") Then
                    Dim sTryCount As String = ""
                    ' "user_code_add_" is 14 characters long, so Mid from position 15 leaves just
                    ' the location number.
                    sTryCount = Mid(state.tPair(ii).Name, 15)
                    Try
                        User_Code = CByte(Val(sTryCount.Trim))
                    Catch ex As Exception
                        User_Code = 0
                    End Try
                    bAdd = True
                ElseIf state.tPair(ii).Name.StartsWith("user_code_remove_") Then
                    Dim sTryCount As String = ""
                    ' "user_code_remove_" is 17 characters long, so the location starts at
                    ' position 18. A value above 255 makes CByte throw, which leaves 0.
                    sTryCount = Mid(state.tPair(ii).Name, 18)
                    Try
                        User_Code = CByte(Val(sTryCount.Trim))
                    Catch ex As Exception
                        User_Code = 0
                    End Try
                    bRemove = True
                End If
            End If
        Next

        ' Devices are looked up with the same "K" key format used by the page builder.
        If iRef > 0 Then
            Try
                d = DeviceListSL.Item("K" & iRef.ToString)
            Catch ex As Exception
                d = Nothing
            End Try
        End If

        If d Is Nothing Then
            WriteMon("Error", "An attempt was made to modify user codes for a Z-Wave device that could not be found.", "")
            fDEBUG_SERVER("Handle_ZWave_User_Code could not find the device for device reference " & iRef.ToString)
        Else

            ' Location 0 means no button was found or its number did not parse. In that case the
            ' sub returns without any message.
            If User_Code = 0 Then
                Exit Sub
            End If
            ' Both buttons at once is treated as an error, and nothing is sent.
            If bAdd And bRemove Then
                WriteMon("Error", "Z-Wave User Code Add/Remove internal error.", "")
            Else

                ' A code is encoded only when text was entered. An empty box leaves bUSER_CODE as
                ' Nothing, and the Add branch rejects that.
                If Not String.IsNullOrEmpty(sCode) Then
                    If d.zwave_MFG_ID = 59 Then
                        'schlage uses an unconventional coding system.
                        If Schlage_Lock(d) = Schlage_Lock_Enum.Version1 Then
                            'these locks don't have a leading 9.

                            ReDim bUSER_CODE(3) 'only uses four digits - could accept more but no need

                            sCode = sCode.Trim

                            ' Encodes at most four characters, and each byte is the digit's
                            ' numeric value. Unused trailing bytes stay 0 from the ReDim. Any
                            ' non-digit, including "0", also becomes 0, so "12a" gives {1,2,0,0}.
                            Dim tCount As Integer = sCode.Length - 1
                            If tCount > 3 Then tCount = 3
                            For ii = 0 To tCount
                                If ii + 1 > Len(sCode) Then
                                    bUSER_CODE(ii) = 0
                                Else
                                    Dim S As String = Mid(sCode, ii + 1, 1)
                                    If S = "1" Then
                                        bUSER_CODE(ii) = 1
                                    ElseIf S = "2" Then
                                        bUSER_CODE(ii) = 2
                                    ElseIf S = "3" Then
                                        bUSER_CODE(ii) = 3
                                    ElseIf S = "4" Then
                                        bUSER_CODE(ii) = 4
                                    ElseIf S = "5" Then
                                        bUSER_CODE(ii) = 5
                                    ElseIf S = "6" Then
                                        bUSER_CODE(ii) = 6
                                    ElseIf S = "7" Then
                                        bUSER_CODE(ii) = 7
                                    ElseIf S = "8" Then
                                        bUSER_CODE(ii) = 8
                                    ElseIf S = "9" Then
                                        bUSER_CODE(ii) = 9
                                    Else
                                        bUSER_CODE(ii) = 0
                                    End If
                                End If

                            Next
                        Else
                            ' All other devices get the trimmed text as ASCII bytes, which matches
                            ' the ASCII decoding on the display page.
                            bUSER_CODE = System.Text.Encoding.ASCII.GetBytes(sCode.Trim)
                        End If
                    Else
                        bUSER_CODE = System.Text.Encoding.ASCII.GetBytes(sCode.Trim)
                    End If

                End If

                ' Add writes the code with OCCUPIED status. It returns early with a logged error
                ' when no code bytes were produced.
                If bAdd Then
                    If bUSER_CODE Is Nothing Then
                        WriteMon("Error", "Z-Wave User Code Add - User code was not provided.", "")
                        Exit Sub
                    End If
                    If bUSER_CODE.Length = 0 Then
                        WriteMon("Error", "Z-Wave User Code Add - User code was not provided.", "")
                        Exit Sub
                    End If

                    gZwave.Set_User_Code_Real(d.zwave_nodeid, User_Code, ZW_Constants.USER_CODE_ID_STATUS.OCCUPIED, bUSER_CODE, False)
                    If d.zwave_MFG_ID = 59 Then wait(6)
                ElseIf bRemove Then
                    ' Remove ignores any entered text and sends no code bytes with AVAILABLE
                    ' status, which frees the location.
                    bUSER_CODE = Nothing

                    gZwave.Set_User_Code_Real(d.zwave_nodeid, User_Code, ZW_Constants.USER_CODE_ID_STATUS.AVAILABLE, bUSER_CODE, False)
                    ' For manufacturer ID 59, both the add and the remove call wait(6) after the
                    ' set command before the sub returns.
                    If d.zwave_MFG_ID = 59 Then wait(6)
                End If

            End If

        End If

    End Sub

End Module
