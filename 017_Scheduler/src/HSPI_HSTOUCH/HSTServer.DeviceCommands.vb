' Answers device queries from touch-screen clients by reading devices through the HomeSeer
' interface and turning them into delimited text replies. Each handler gets a Command_Data holding
' the sender connection, request id and parameters. It builds a payload, often in its sRet field,
' and sends it back as the id, a "|", the payload and a closing Chr(2). Fields inside a payload
' are split by Chr(3), while records are split by Chr(6), Chr(4) or Chr(7) depending on the
' command. The list handlers walk the device enumerator returned for the sending user, and a
' HomeSeer lookup that throws for one device gives a default value or drops that device without
' ending the reply.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace HSPI_HSTOUCH

    Partial Friend Class HSTServer

#Region "Commands"

#Region "Devices"
        ''' <summary>
        ''' Sends one record per device that passes the flag check, with records joined by Chr(6)
        ''' and fields by Chr(3). The client reads fields by position, so the field order below must
        ''' not change.
        ''' </summary>
        Protected Sub DeviceCommand_GetAllDevices(ByVal Command_Args As Command_Data)
            Dim devices As New Text.StringBuilder

            Try
                Dim is_dev As Boolean

                WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)

                ' The enumerator is fetched for the sending user. If none comes back, an empty
                ' payload is still framed with the id and Chr(2), so the client always gets a
                ' reply.
                Dim de As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
                If de Is Nothing Then
                    WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True)
                    Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
                    Exit Sub
                End If

                For Each cDV As DeviceClass In de.LocalCopy
                    ' The loop stores each device in Command_Args.dv, so after the loop that field
                    ' holds the last enumerated device, whether or not it was sent.
                    Command_Args.dv = cDV
                    is_dev = True
                    ' Or evaluates both MISC_Check calls, and a device with either flag set is
                    ' left out of the reply.
                    If (Command_Args.dv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Or Command_Args.dv.MISC_Check(Nothing, CType(2097152, Enums.dvMISC))) Then
                        is_dev = False 'items with the HIDDEN property true or DELETED are not returned 
                    End If
                    If (is_dev = True AndAlso Not (Command_Args.dv Is Nothing)) Then
                        ' The separator goes only before the second and later records. One device
                        ' gives no Chr(6), and no visible devices gives the payload "id|" followed
                        ' by Chr(2).
                        If devices.Length > 0 Then
                            devices.Append(Chr(6)) ' add a x06 sepearator between device data
                        End If
                        ' The literal values "1", "A", "1" and "0" written here are fixed
                        ' positional fields that every record carries, whatever the device.
                        devices.Append("1" & Chr(3)) 'is device - cynorel code
                        devices.Append(Command_Args.dv.Name(Nothing) & Chr(3))
                        devices.Append(Command_Args.dv.Location(Nothing) & Chr(3))
                        devices.Append(Command_Args.dv.Location2(Nothing) & Chr(3))
                        devices.Append(Command_Args.dv.Ref(Nothing).ToString & Chr(3))
                        devices.Append("A" & Chr(3)) 'Device Type = Switch
                        devices.Append("1" & Chr(3))
                        devices.Append(Command_Args.dv.Can_Dim(Nothing).ToString & Chr(3))
                        devices.Append("0" & Chr(3))
                        Dim val As Double
                        ' If the value lookup throws, the field is sent as 0, so one failing
                        ' device does not abort the whole list.
                        Try
                            val = hsiface.DeviceValueEx(Command_Args.dv.Ref(Nothing))
                        Catch ex As Exception
                            val = 0
                        End Try

                        devices.Append(val.ToString & Chr(3))
                        ' A parent-root device whose API is Thermostat gets the fixed type text
                        ' instead of its own Device_Type_String. For example, a thermostat root
                        ' device is sent as "Z-Wave Thermostat" even if its type string says
                        ' something else.
                        If (Command_Args.dv.Relationship(Nothing) = Enums.eRelationship.Parent_Root) And (Command_Args.dv.DeviceType_Get(Nothing).Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat) = True Then
                            devices.Append("Z-Wave Thermostat" & Chr(3)) 'type
                        Else
                            devices.Append(Command_Args.dv.Device_Type_String(Nothing) & Chr(3)) 'type
                        End If
                        devices.Append(Command_Args.dv.Interface(Nothing) & Chr(3))
                        ' The API, type and subtype are sent as the integer values of their enums,
                        ' not as names.
                        devices.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_API).ToString & Chr(3))
                        devices.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_Type).ToString & Chr(3))
                        devices.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_SubType).ToString & Chr(3))

                        ' Builds a comma list of associated device refs, for example {12, 15}
                        ' gives "12,15". A Nothing or empty array gives an empty string.
                        Dim x As String = ""
                        Dim iArray() As Integer = Command_Args.dv.AssociatedDevices(Nothing)
                        If Not iArray Is Nothing Then
                            If iArray.Length > 0 Then
                                For i As Integer = 0 To iArray.Length - 1
                                    If x <> "" Then
                                        x &= ","
                                    End If
                                    x &= iArray(i).ToString
                                Next
                            End If
                        End If
                        ' The relationship integer comes before the associated list. That list is
                        ' the last field and has no closing Chr(3).
                        devices.Append(Convert.ToInt32(Command_Args.dv.Relationship(Nothing)).ToString & Chr(3))
                        devices.Append(x)
                    End If
                Next
                Command_Args.sender.SendData(Command_Args.id & "|" & devices.ToString & Chr(2))
            Catch ex As Exception
                ' Any exception still sends an empty, framed payload so the client is not left
                ' waiting, then logs the error to debug and to the monitor.
                Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
                WriteDebug("Exception in GetAllDevices: " & ex.Message)
                WriteMon("HSTouch Server", "Error getting devices, do you have more than one device added to HomeSeer?", "", 0, "HomeSeer", 0, True)
            End Try
        End Sub
        ''' <summary>
        ''' Returns the status text and image for one device ref. Val reads only the leading number
        ''' of parms, so "12abc" gives 12 and non-numeric text gives 0.
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceCAPIStatus(ByVal Command_Args As Command_Data)
            Dim Status As CAPI.CAPIStatus = Nothing

            Try
                Status = hsiface.CAPIGetStatus(CInt(Val(Command_Args.parms.Trim))) 'will fail if the client does not have 'Status Graphics' enabled
            Catch ex As Exception
                Status = Nothing
            End Try
            If Not (Status Is Nothing) Then
                ' Status text is HTML-decoded before sending, so "&amp;" reaches the client as
                ' "&". The image path is sent as HomeSeer returns it.
                Command_Args.sRet = HttpUtility.HtmlDecode(Status.Status) & Chr(3) & Status.ImageFile
            Else
                ' The literal "NOTHING" is the reply when the status lookup threw or returned
                ' Nothing.
                Command_Args.sRet = "NOTHING"
            End If
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Sub
        ''' <summary>
        ''' Sends one record per device that passes the flag check: ref, Chr(3), decoded status,
        ''' Chr(3), image path. Each record, including the last, is followed by Chr(4).
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceCAPIStatusAll(ByVal Command_Args As Command_Data)
            Dim sbRet As New Text.StringBuilder
            Dim sRet As String
            Try
                WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)
                Dim de As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
                If de Is Nothing Then
                    WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True)
                    Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
                    Exit Sub
                End If

                For Each cDV As DeviceClass In de.LocalCopy
                    If Not (cDV.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Or cDV.MISC_Check(Nothing, CType(2097152, Enums.dvMISC))) Then
                        Dim Status As CAPI.CAPIStatus = Nothing
                        Dim devref As Integer
                        Dim img As String
                        Try
                            devref = cDV.Ref(Nothing)
                            Status = hsiface.CAPIGetStatus(devref) 'will fail if the client does not have 'Status Graphics' enabled
                        Catch ex As Exception
                            Status = Nothing
                            ' A device whose status lookup throws is skipped entirely, not sent
                            ' with default values.
                            Continue For
                        End Try
                        ' Works out the image path. For example, "images/a.gif" becomes
                        ' "/images/a.gif". Because it has no "http" in any case, the code checks
                        ' for the file under gExePath plus "\html", with forward slashes turned
                        ' into backslashes. If that file is missing, the device's own Image is
                        ' used, or the default custom.gif when Image is empty. Paths that contain
                        ' "http" are sent unchanged.
                        img = Status.ImageFile
                        If Not img Is Nothing Then
                            If Not img.StartsWith("/") Then
                                img = "/" & img
                            End If
                            If img.ToLower.Contains("http") = False Then
                                Dim sFilePath As String = FixPath((gExePath & "\html" & img).Replace("/", "\"))
                                If Not IO.File.Exists(sFilePath) Then
                                    If Not cDV.Image(Nothing) = "" Then
                                        img = cDV.Image(Nothing)
                                    Else
                                        img = "/images/HomeSeer/status/custom.gif"
                                    End If
                                End If
                            End If
                        Else
                            ' A Nothing ImageFile falls back to the same default image.
                            img = "/images/HomeSeer/status/custom.gif"
                        End If
                        ' The status text is HTML-decoded here too, matching the single-device
                        ' status reply.
                        sRet = devref.ToString & Chr(3) & HttpUtility.HtmlDecode(Status.Status) & Chr(3) & img
                        sbRet.Append(sRet)
                        sbRet.Append(Chr(4))
                    End If
                Next
                Command_Args.sRet = sbRet.ToString
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
            Catch ex As Exception
                ' On an exception here, the error is only written to the monitor.
                WriteMon("HSTouch Server Error", "Exception in GetAllDevices: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End Sub
        ''' <summary>
        ''' Sends the control choices for one device ref. Convert.ToInt32 throws on non-numeric
        ''' parms, and the catch turns that into the "NOTHING" reply. Clients flagged IsVer3_1 get
        ''' the extended call with child devices included.
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceControl(ByVal Command_Args As Command_Data)
            Dim Control() As CAPI.CAPIControl = Nothing

            Try
                If Command_Args.sender.IsVer3_1 Then
                    Control = hsiface.CAPIGetControlEx(Convert.ToInt32(Command_Args.parms.Trim), True) 'include child devices if an array control
                Else
                    Control = hsiface.CAPIGetControl(Convert.ToInt32(Command_Args.parms.Trim))
                End If
            Catch ex As Exception
                Control = Nothing
            End Try
            If Not (Control Is Nothing) Then
                Command_Args.sRet = "" 'start with empty string 
                Try
                    ' Counts the controls labelled "on" or "off" (any case) or whose use is _On or
                    ' _Off. A control that matches several tests in the same If still counts once.
                    Dim buttoncount As Integer = 0 'count buttons on|off = 1, anything else = 2
                    Dim s As String = ""
                    For Each cCCobj As CAPI.CAPIControl In Control
                        If Not (cCCobj Is Nothing) Then
                            ' The first record gets no leading Chr(6) because s is still blank at
                            ' that point.
                            If s.Trim <> "" Then
                                s &= Chr(6)
                            End If
                            If Not cCCobj.Label Is Nothing Then
                                s &= cCCobj.Label & Chr(3)
                                If (cCCobj.Label.ToLower = "off") Or (cCCobj.Label.ToLower = "on") Or (cCCobj.ControlUse = HomeSeerAPI.ePairControlUse._On) Or
                                    (cCCobj.ControlUse = HomeSeerAPI.ePairControlUse._Off) Then
                                    buttoncount += 1
                                End If
                            Else
                                ' A single space stands in for a missing label so the field
                                ' positions stay aligned.
                                s &= " " & Chr(3)
                            End If
                            'code 1 = a setbutton
                            'code 2 = a setrange
                            If cCCobj.Range Is Nothing Then
                                s &= Convert.ToInt32(1).ToString & Chr(3) 'code = setbutton
                            Else
                                s &= Convert.ToInt32(2).ToString & Chr(3) 'code = setrange
                            End If
                            ' Each control record has seven fields, each ending in Chr(3): label,
                            ' code, value, control type, use, range start and range end.
                            s &= cCCobj.ControlValue.ToString & Chr(3) 'button value
                            s &= Convert.ToInt32(cCCobj.ControlType).ToString & Chr(3) 'cynorel control type = button
                            s &= Convert.ToInt32(cCCobj.ControlUse).ToString & Chr(3) 'use: none, ononly, offonly, statuscontroldlg (cynorel only)
                            If Not cCCobj.Range Is Nothing Then
                                Dim cv As HomeSeerAPI.CAPI.CAPIControl.clsValueRange = cCCobj.Range
                                s &= cv.RangeStart.ToString & Chr(3) 'range start
                                s &= cv.RangeEnd.ToString & Chr(3) 'range end
                            Else
                                ' Controls without a range send "0" and "0" so the record keeps
                                ' seven fields.
                                s &= "0" & Chr(3) 'range start
                                s &= "0" & Chr(3) 'range end
                            End If
                        End If
                    Next
                    ' When two or more on/off style controls were found, for example labels "On"
                    ' and "Off", a synthetic toggle record is added with value 9000, type 5 and
                    ' use 0. It carries five fields, not seven, because no range fields are
                    ' written for it.
                    If buttoncount >= 2 Then
                        'add a toggle button if there is no segment
                        s &= Chr(6) 'button delimiter = chr(6)
                        s &= "Toggle On/Off" & Chr(3) 'button name
                        s &= Convert.ToInt32(1).ToString & Chr(3) 'code = setbutton
                        s &= "9000" & Chr(3) 'Button Value
                        s &= Convert.ToInt32(5).ToString & Chr(3) 'Control Type = button
                        s &= Convert.ToInt32(0).ToString & Chr(3) 'use: none
                    End If
                    Command_Args.sRet &= s
                Catch ex As Exception
                    ' An exception in the loop replaces the whole reply with this error text. Any
                    ' records already built in s are not sent.
                    Command_Args.sRet = "ERROR IN CCobj LOOP"
                    WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True)
                End Try
            Else
                Command_Args.sRet = "NOTHING"
            End If
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Sub
        ''' <summary>
        ''' Sends controls for every device in the enumeration, with no hidden-flag filtering and
        ''' always through the basic CAPIGetControl call. Each device record starts with its ref,
        ''' each control is preceded by Chr(6), and each device record ends with Chr(7).
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceControlAllNew(ByVal Command_Args As Command_Data)
            Dim s As New System.Text.StringBuilder
            Dim control_details As New System.Text.StringBuilder
            Dim cDV As DeviceClass
            Dim ref As Integer
            Dim Control() As CAPI.CAPIControl = Nothing

            Dim de As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
            If de Is Nothing Then
                WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True)
                Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
                Exit Sub
            End If
            Command_Args.sRet = ""
            Dim buttoncount As Integer
            Dim isFirst As Boolean = True

            For Each cDV In de.LocalCopy
                If Not cDV Is Nothing Then
                    ref = cDV.Ref(Nothing)
                End If
                Try
                    Control = hsiface.CAPIGetControl(ref)
                Catch ex As Exception
                    Control = Nothing
                End Try
                ' The button count is reset for each device, so the toggle decision is made per
                ' device.
                buttoncount = 0
                If Not Control Is Nothing Then
                    Try
                        ' The shared builder is cleared before each device so that records from
                        ' earlier devices do not carry over.
                        s.Length = 0
                        s.Append(ref.ToString)
                        For Each c As CAPI.CAPIControl In Control
                            If Not c Is Nothing Then
                                ' The ref is appended first, so s is never empty here and every
                                ' control, including the first, is preceded by Chr(6).
                                If s.Length > 0 Then
                                    s.Append(Chr(6))
                                    isFirst = False
                                End If
                                If Not c.Label Is Nothing Then
                                    s.Append(c.Label & Chr(3))
                                    If (c.Label.ToLower = "off") Or (c.Label.ToLower = "on") Or (c.ControlUse = HomeSeerAPI.ePairControlUse._On) Or
                                        (c.ControlUse = HomeSeerAPI.ePairControlUse._Off) Then
                                        buttoncount += 1
                                    End If
                                Else
                                    s.Append(" " & Chr(3))
                                End If
                                ' Each control is written as label, "2", value, an empty field and
                                ' the use integer, followed by a closing Chr(3). No range or
                                ' control type is sent in this layout.
                                s.Append("2" & Chr(3)) 'code = setslider
                                s.Append(c.ControlValue.ToString & Chr(3))
                                s.Append(Chr(3))
                                s.Append(Convert.ToInt32(c.ControlUse).ToString)
                                s.Append(Chr(3))
                            End If
                        Next
                        ' The toggle record here has only label, "2", "9000" and an empty field.
                        If buttoncount >= 2 Then
                            'add a toggle button if there is no segment
                            s.Append(Chr(6))
                            s.Append("Toggle On/Off" & Chr(3))
                            s.Append("2" & Chr(3))
                            s.Append("9000" & Chr(3))
                            s.Append(Chr(3))
                        End If

                        ' Chr(7) follows every device record, including the last. Devices whose
                        ' control lookup gave Nothing add nothing to the reply.
                        control_details.Append(s.ToString)
                        control_details.Append(Chr(7))
                        s.Length = 0
                    Catch ex As Exception
                        Command_Args.sRet = "ERROR IN CCobj LOOP"
                        WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True)
                    End Try
                End If
            Next
            ' The reply is the joined device records, or an empty payload if no device returned
            ' controls.
            Command_Args.sRet = control_details.ToString
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Sub
        ''' <summary>
        ''' Sends controls for every device in the enumeration in the same seven-field layout as the
        ''' single-device control reply, with each device record prefixed by its ref and ended by
        ''' Chr(7). The IsVer3_1 choice is the same as in the single-device command.
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceControlAll(ByVal Command_Args As Command_Data)
            Dim str_main As String = ""
            Dim cDV As DeviceClass
            Dim ref As Integer
            Dim Control() As CAPI.CAPIControl = Nothing

            Dim de As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
            If de Is Nothing Then
                WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True)
                Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
                Exit Sub
            End If
            Command_Args.sRet = ""
            Dim buttoncount As Integer
            Dim control_details As New System.Text.StringBuilder

            For Each cDV In de.LocalCopy
                If Not cDV Is Nothing Then
                    ref = cDV.Ref(Nothing)
                End If
                Try
                    If Command_Args.sender.IsVer3_1 Then
                        Control = hsiface.CAPIGetControlEx(ref, True)
                    Else
                        Control = hsiface.CAPIGetControl(ref)
                    End If
                Catch ex As Exception
                    Control = Nothing
                End Try
                buttoncount = 0
                If Not Control Is Nothing Then
                    Try
                        ' Because the record starts with the ref, Chr(6) precedes every control.
                        ' For example, ref 42 with "On" and "Off" gives "42", then Chr(6) and the
                        ' On fields, Chr(6) and the Off fields, Chr(6) and the toggle, then
                        ' Chr(7).
                        str_main = ref.ToString
                        For Each c As CAPI.CAPIControl In Control
                            If Not c Is Nothing Then
                                If str_main <> "" Then str_main &= Chr(6)
                                If Not c.Label Is Nothing Then
                                    str_main &= c.Label & Chr(3)
                                    If (c.Label.ToLower = "off") Or (c.Label.ToLower = "on") Or (c.ControlUse = HomeSeerAPI.ePairControlUse._On) Or
                                        (c.ControlUse = HomeSeerAPI.ePairControlUse._Off) Then
                                        buttoncount += 1
                                    End If
                                Else
                                    str_main &= " " & Chr(3)
                                End If
                                If c.Range Is Nothing Then
                                    str_main &= Convert.ToInt32(1).ToString & Chr(3) 'code = setbutton
                                Else
                                    str_main &= Convert.ToInt32(2).ToString & Chr(3) 'code = setrange
                                End If
                                str_main &= c.ControlValue.ToString & Chr(3) 'button value
                                str_main &= Convert.ToInt32(c.ControlType).ToString & Chr(3) 'cynorel control type = button
                                str_main &= Convert.ToInt32(c.ControlUse).ToString & Chr(3) 'use: none, ononly, offonly, statuscontroldlg (cynorel only)
                                If Not c.Range Is Nothing Then
                                    Dim cv As HomeSeerAPI.CAPI.CAPIControl.clsValueRange = c.Range
                                    str_main &= cv.RangeStart.ToString & Chr(3) 'range start
                                    str_main &= cv.RangeEnd.ToString & Chr(3) 'range end
                                Else
                                    str_main &= "0" & Chr(3) 'range start
                                    str_main &= "0" & Chr(3) 'range end
                                End If
                            End If
                        Next
                        If buttoncount >= 2 Then
                            'add a toggle button if there is no segment
                            str_main &= Chr(6) 'button delimiter = chr(6)
                            str_main &= "Toggle On/Off" & Chr(3) 'button name
                            str_main &= Convert.ToInt32(1).ToString & Chr(3) 'code = setbutton
                            str_main &= "9000" & Chr(3) 'Button Value
                            str_main &= Convert.ToInt32(5).ToString & Chr(3) 'Control Type = button
                            str_main &= Convert.ToInt32(0).ToString & Chr(3) 'use: none
                        End If

                        control_details.Append(str_main)
                        control_details.Append(Chr(7))
                        ' Clearing the string here makes the next device start from its own ref.
                        str_main = ""
                    Catch ex As Exception
                        Command_Args.sRet = "ERROR IN CCobj LOOP"
                        WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True)
                    End Try
                End If
            Next
            Command_Args.sRet = control_details.ToString
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Sub
        ''' <summary>
        ''' Sends one device's details with the same first twelve fields as the device list. There
        ''' is no thermostat substitution and no API, type, relationship or associated fields, and
        ''' interface is the last field with no closing Chr(3).
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceInfo(ByVal Command_Args As Command_Data)

            Try
                Command_Args.dv = Nothing
                Try
                    ' Val gives 0 for non-numeric parms. If the lookup throws or returns Nothing,
                    ' dv stays Nothing and the client gets an empty, framed payload.
                    Command_Args.dv = hsiface.GetDeviceByRef(CInt(Val(Command_Args.parms.Trim)))
                Catch ex As Exception
                    Command_Args.dv = Nothing
                End Try

                Command_Args.sRet = ""
                If Not Command_Args.dv Is Nothing Then
                    Command_Args.sRet &= "1" & Chr(3) 'is device - cynorel code
                    Command_Args.sRet &= Command_Args.dv.Name(Nothing) & Chr(3)
                    Command_Args.sRet &= Command_Args.dv.Location(Nothing) & Chr(3)
                    Command_Args.sRet &= Command_Args.dv.Location2(Nothing) & Chr(3)
                    Command_Args.sRet &= Command_Args.dv.Ref(Nothing).ToString & Chr(3)
                    Command_Args.sRet &= "A" & Chr(3) 'Device Type = Switch
                    Command_Args.sRet &= "1" & Chr(3)
                    Command_Args.sRet &= Command_Args.dv.Can_Dim(Nothing).ToString & Chr(3)
                    Command_Args.sRet &= "0" & Chr(3)
                    Dim val As Double
                    Try
                        val = hsiface.DeviceValueEx(Command_Args.dv.Ref(Nothing))
                    Catch ex As Exception
                        val = 0
                    End Try
                    Command_Args.sRet &= val.ToString & Chr(3)
                    Command_Args.sRet &= Command_Args.dv.Device_Type_String(Nothing) & Chr(3) 'type
                    Command_Args.sRet &= Command_Args.dv.Interface(Nothing)
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

            Catch ex As Exception
                ' An exception after the lookup is only logged here.
                WriteMon("HSTouch Server Error", "Exception in GetDeviceInfo: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End Sub

#End Region

#End Region

    End Class

End Namespace
