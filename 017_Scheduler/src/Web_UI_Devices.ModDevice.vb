' Builds the HTML page used both to add a device and to edit an existing one, and returns it as a
' string from ModDevice. The number in the link picks the mode. Zero builds a fresh device with
' default codes. Any other value works on the shared gTempDV working copy, which is rebuilt from
' the stored device only when no copy exists or the link carries edit=1, so choices stored on it
' by earlier requests carry into later renders. The page has three spans (configuration, options,
' additional information) switched by inline script inside one form named ModDevice. Z-Wave
' controller globals add extra rows, and some global status strings are shown once and then
' cleared.
#Region "Imports"
Imports System.IO
Imports System.Text
Imports System.Web.HttpUtility
Imports Zensys.ZWave.CommandClasses
#End Region

''' <summary>
''' A Module, so ModDevice is implicitly Shared and the rest of the web UI calls it without
''' qualification; it reads and writes module-level state such as gTempDV and iTR that lives outside
''' this function.
''' </summary>
Module Web_UI_Devices

#Region "Modify Device Functions"
    ''' <summary>
    ''' Builds the page to add or modify a device
    ''' </summary>
    ''' <returns>HTML string for web page</returns>
    Function ModDevice(ByRef lnk As String, ByRef state As StateObject) As String
        ' Mid drops the first four characters of the link, and Val reads only the leading digits
        ' of the rest. A tail of 42?edit=1 gives 42. A tail with no leading digits gives 0, which
        ' selects add mode below. Val returns a Double, which is narrowed to Integer here.
        Dim iRef As Integer = Val(Mid(lnk, 5))
        Dim stb As New StringBuilder
        Dim DIDF As Classes.DeviceClass
        Dim oid As String
        Dim sel_room As Integer
        Dim sel_loc2 As Integer
        Dim sel_interface As Integer
        Dim loop1 As Integer
        Dim max_locs As Integer
        Dim max_locs2 As Integer
        Dim DispName As String
        Dim sdv As Integer
        Dim add_device As Boolean
        Dim i As Integer
        Dim DimStatus As Integer
        Dim IsIRD As Boolean
        Dim DevString As String

        DIDF = Nothing

        Dim LDevices As Collections.SortedList

        Dim ZWDevVals As New Collection
        DispName = ""
        oid = ""

        Dim temp As pair
        ' DevLoc2 starts as a one-slot array and is only resized and read when bUseLocation2 is
        ' set.
        Dim DevLoc2(0) As pair
        Dim pairs() As pair

        Dim sType As String
        Dim status As String

        status = ""
        sType = ""

        ' if the id passed is 0 then add a new device
        If iRef = 0 Then
            ' Add mode builds a brand-new working device, so nothing from a previous edit in
            ' gTempDV survives into the add page.
            add_device = True

            'prepare the temp device for adding a new device
            DIDF = New Classes.DeviceClass(CType(hsiface, hsapplication))

            ' CustomStatus and its ItemStatus collection are created up front so code that walks
            ' the key list, such as the infrared-key section, finds an empty collection instead of
            ' Nothing.
            DIDF.CustomStatus = New Classes.CustomStatus
            DIDF.CustomStatus.ItemStatus = New Collection

            ' Defaults of letter code A and unit code 1 make the code drop-downs preselect their
            ' first entries, and Lamp Module preselects that type if it is in DeviceTypes.
            DIDF.hc = "A"
            DIDF.dc = "1"

            DIDF.dev_type_string = "Lamp Module"

            ' GenDevRef supplies the ref shown under Additional Information and used in the links
            ' built later. Empty strings rather than Nothing for the location and text fields let
            ' the later Trim calls and comparisons run without failing.
            DIDF.ref = GenDevRef() ' get the next free ref number
            DIDF.location2 = ""
            DIDF.location = ""
            DIDF.values = ""
            DIDF.graphics = ""


            'set the global temp device to this one
            gTempDV = DIDF

        Else

            ' to edit an existing device
            add_device = False

            ' The Try covers both the lookup and the copy: any exception, for example when the ref
            ' is no longer in DeviceListSL, returns a short error page instead of the form.
            Try
                ' this device is currently being edited, so get the global dv from the interface
                Dim bChange As Boolean
                ' bChange decides whether the working copy is rebuilt from the stored device.
                ' Otherwise gTempDV is kept as it is, so values stored on it by an earlier
                ' request, such as a chosen Add New location, show up in this render.
                If gTempDV Is Nothing Then
                    ' The first time we edit it, the global device will be null
                    bChange = True
                End If

                If InStr(lnk, "edit=1") <> 0 Then
                    bChange = True
                End If

                If bChange Then
                    ' The first time we edit it, the global device should be set to the device being edited
                    DIDF = Global_Lists.DeviceListSL("K" + iRef.ToString)

                    ' clear out the old temp device
                    gTempDV = Nothing
                    ' The working copy is a new DeviceClass filled by CopyDeviceClass, with
                    ' suppress_change_callbacks set before the fill and the ref assigned
                    ' separately afterwards.
                    gTempDV = New Classes.DeviceClass(CType(hsiface, hsapplication))
                    gTempDV.suppress_change_callbacks = True
                    Global_Lists.CopyDeviceClass(gTempDV, DIDF)
                    gTempDV.ref = DIDF.ref
                End If

                ' From here on DIDF points at gTempDV in both modes. Every change this page makes
                ' to DIDF, such as clearing an Add New location, assigning a virtual code or
                ' zeroing poll values, lands on the shared working copy.
                DIDF = gTempDV
            Catch ex As Exception
                ' Error page for a device that cannot be loaded; the early return skips all form
                ' building.
                stb.Append(PageTitle("Error", state, "", "", False, False, False, False, False))
                stb.Append("<p>")
                stb.Append("<b>Device not found, possibly deleted. Please refresh the status page</b><br><br>")
                stb.Append("</p>")
                stb.Append(PageFooter(False))
                Return stb.ToString
            End Try

        End If

        'get a sorted list of locations
        max_locs = gLocationsList.Count
        ' pairs is first sized to the raw location count. Entries that are All or blank are
        ' skipped, so i counts the filled slots and any trailing slots keep a Nothing name.
        ReDim pairs(max_locs - 1)
        i = 0

        For loop1 = 0 To max_locs - 1
            If gLocationsList.GetByIndex(loop1) <> "All" Then

                Dim sLocDo As String = gLocationsList.GetByIndex(loop1) ' this will be the location in the dv
                If sLocDo Is Nothing Then sLocDo = ""

                If Not sLocDo.Trim = "" Then
                    pairs(i).Name = sLocDo
                    pairs(i).Value = sLocDo
                    i += 1
                End If
            End If
        Next

        ' LDevices serves as a sorted, de-duplicating set keyed by location name. Adding a key
        ' already present throws, and so does a Nothing key from an unfilled slot. The empty Catch
        ' blocks drop both, so each name appears once, in sorted order.
        LDevices = New Collections.SortedList 'We know this is sorted here

        ' use the fixed_locations array
        If Cooper_Controller_Exchange And Not (FixedLocations Is Nothing) Then

            ' With the exchange flag on, FixedLocations are added before the discovered locations,
            ' so the fixed names are always offered even when no device uses them. A discovered
            ' name equal to a fixed one is dropped as a duplicate.
            If Not FixedLocations Is Nothing Then
                For loop1 = 0 To UBound(FixedLocations)
                    temp = New pair
                    temp.Name = FixedLocations(loop1)
                    temp.Value = temp.Name
                    Try
                        LDevices.Add(temp.Name, temp)
                    Catch ex As Exception

                    End Try
                Next
            End If


            For loop1 = 0 To UBound(pairs)
                Try
                    LDevices.Add(pairs(loop1).Name, pairs(loop1))
                Catch ex As Exception

                End Try
            Next

            'resize the pairs array to the right size using the LDevices sorted list, 
            ReDim pairs(LDevices.Count + 1)
            ' The rebuilt list is two slots longer than the set. Slot 0 is a blank choice, slot 1
            ' the Add New entry, and the sorted names follow from slot 2. For locations Kitchen
            ' and Den with label Room the list reads blank, Add New Room, Den, Kitchen.
            pairs(0).Name = ""
            pairs(0).Value = ""
            pairs(1).Name = "Add New " & gLocLabel
            pairs(1).Value = "Add New " & gLocLabel

            For loop1 = 0 To LDevices.Count - 1
                temp = CType(LDevices.GetByIndex(loop1), pair)
                pairs(loop1 + 2) = temp
                ' sel_room is the index of the device's location, matched after trimming and
                ' lower-casing. A stored location of kitchen selects Kitchen at index 3 in the
                ' example above; with no match it stays 0, the blank choice.
                If DIDF.location.Trim.ToLower = pairs(loop1 + 2).Name.Trim.ToLower Then
                    sel_room = loop1 + 2
                End If
            Next
        Else
            ' Same de-duplication and list layout as the branch above, without the fixed names.
            For loop1 = 0 To pairs.Length - 1
                Try
                    LDevices.Add(pairs(loop1).Name, pairs(loop1))
                Catch ex As Exception

                End Try
            Next

            'resize the pairs array to the right size using the LDevices sorted list, 
            ReDim pairs(LDevices.Count + 1)
            pairs(0).Name = ""
            pairs(0).Value = ""
            pairs(1).Name = "Add New " & gLocLabel
            pairs(1).Value = "Add New " & gLocLabel

            For loop1 = 0 To LDevices.Count - 1
                pairs(loop1 + 2) = CType(LDevices.GetByIndex(loop1), pair)
                If DIDF.location.Trim.ToLower = pairs(loop1 + 2).Name.Trim.ToLower Then
                    sel_room = loop1 + 2
                End If
            Next
        End If

        max_locs = pairs.Length

        If bUseLocation2 Then
            ' get a sorted list of room2s
            max_locs2 = gLocations2List.Count
            ' DevLoc2 gets max_locs2 + 2 slots: blank at 0, Add New at 1, then the non-blank names
            ' other than All in the list's own order from index 2. i tracks the next free slot and
            ' sel_loc2 the matching one.
            ReDim DevLoc2(max_locs2 + 1)
            DevLoc2(0).Name = ""
            DevLoc2(0).Value = ""
            DevLoc2(1).Name = "Add New " & gLocLabel2
            DevLoc2(1).Value = "Add New " & gLocLabel2

            ' get all the room2s
            i = 2
            For loop1 = 0 To max_locs2 - 1
                Dim sLocy As String = gLocations2List.GetByIndex(loop1) ' this will be the location in the dv
                If sLocy Is Nothing Then sLocy = ""
                If Not sLocy.Trim = "" Then
                    If Not sLocy = "All" Then
                        DevLoc2(i).Name = sLocy
                        DevLoc2(i).Value = sLocy
                        Try
                            ' The Try guards the Trim on location2, which fails if it is Nothing.
                            ' The match is case-insensitive and ignores surrounding spaces.
                            If (DIDF.location2.Trim.ToLower = DevLoc2(i).Name.Trim.ToLower) Then sel_loc2 = i
                        Catch ex As Exception

                        End Try
                        i = i + 1
                    End If
                End If
            Next
            ' if no room2 is selected but it is defined, re-create the array with the additional value
            If sel_loc2 = 0 And Not DIDF.location2 = "" Then
                ' A location2 that is set but not in the list is appended so the drop-down can
                ' still preselect it. With entries Downstairs and Upstairs and a location2 of
                ' Attic, slots 0 to 3 are filled and i is 4. The array grows to five slots, Attic
                ' goes to slot 4, and sel_loc2 and max_locs2 both become 4, so the drop-down is
                ' given a count of 5.
                ReDim Preserve DevLoc2(max_locs2 + 2)
                DevLoc2(i).Name = DIDF.location2
                DevLoc2(i).Value = DIDF.location2
                sel_loc2 = i
                max_locs2 = i
            End If
        End If

        If add_device Then
            stb.Append(PageTitle("Add Device", state, "", "OpenConfig();", True, False, False, False, False))
        Else

            ' Only the modify path turns Nothing into empty strings here; the add path set
            ' location and location2 to empty strings when it built the device.
            If DIDF.location Is Nothing Then DIDF.location = ""
            If DIDF.location2 Is Nothing Then DIDF.location2 = ""
            If DIDF.Name Is Nothing Then DIDF.Name = ""
            stb.Append(PageTitle("Modify Device " & DeviceName(DIDF), state, "", "OpenConfig();", False, False, False, False, False))
        End If


        ' Javascript here is used to toggle visibility of the 3 span objects
        stb.Append("<script>" & vbCrLf)

        'Config. Javascript
        stb.Append("function OpenConfig()" & vbCrLf)
        ' Each of the three script functions shows exactly one span and hides the other two,
        ' reaching the spans by id as script globals. The ids DevConfig, DevOptions and DevAddInfo
        ' must match the spans written below, and OpenConfig is passed to PageTitle in both modes.
        stb.Append("{" & vbCrLf)
        stb.Append("" + vbTab + "DevConfig.style.display='';" & vbCrLf)
        stb.Append("" + vbTab + "DevOptions.style.display='none';" & vbCrLf)
        stb.Append("" + vbTab + "DevAddInfo.style.display='none';" & vbCrLf)
        stb.Append("}" & vbCrLf)

        'Options Javascript
        stb.Append("function OpenOptions()" & vbCrLf)
        stb.Append("{" & vbCrLf)
        stb.Append("" + vbTab + "DevConfig.style.display='none';" & vbCrLf)
        stb.Append("" + vbTab + "DevOptions.style.display='';" & vbCrLf)
        stb.Append("" + vbTab + "DevAddInfo.style.display='none';" & vbCrLf)
        stb.Append("}" & vbCrLf)

        'Additional Info Javascript
        stb.Append("function OpenAddInfo()" & vbCrLf)
        stb.Append("{" & vbCrLf)
        stb.Append("" + vbTab + "DevConfig.style.display='none';" & vbCrLf)
        stb.Append("" + vbTab + "DevOptions.style.display='none';" & vbCrLf)
        stb.Append("" + vbTab + "DevAddInfo.style.display='';" & vbCrLf)
        stb.Append("}" & vbCrLf)

        stb.Append("</script>" + vbCrLf)

        ' start of main content
        stb.Append("<br>" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)

        ' Device Configuration Button
        stb.Append("<a onClick=""OpenConfig();"" href=""javascript://""><img src=""/images/BravoBex/butConfiguration.gif"" alt=""Display Configuration Settings for " & HtmlAttributeEncode(DIDF.Name) & """ border=""0""></a>" & vbCrLf)
        ' The three image links come before the form starts and only call the show/hide functions.
        ' The device name in each alt text goes through HtmlAttributeEncode, so quotes in a name
        ' cannot end the attribute.
        stb.Append("&nbsp;" & vbCrLf)

        'Device Options Button
        stb.Append("<a onClick=""OpenOptions();"" href=""javascript://""><img src=""/images/BravoBex/butOptions.gif"" alt=""Display Options for " & HtmlAttributeEncode(DIDF.Name) & """ border=""0""></a>" & vbCrLf)
        stb.Append("&nbsp;" & vbCrLf)

        'Addition Info Button
        stb.Append("<a onClick=""OpenAddInfo();"" href=""javascript://""><img src=""/images/BravoBex/butAddInfo.gif"" alt=""Display Additional Information for " & HtmlAttributeEncode(DIDF.Name) & """ border=""0""></a>" & vbCrLf)
        stb.Append("<br>" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)

        'start of form content
        stb.Append(HTML_StartForm("ModDevice") & vbCrLf)

        ' start of the new Devices/Config span container
        stb.Append("<span id=""DevConfig"">" & vbCrLf)

        ' Opens the configuration table that holds the name, location, type, code and Z-Wave rows;
        ' it is closed once the Z-Wave block ends.
        stb.Append(HTML_StartTable(0, 3, 0))

        'First show a text box for the device name
        stb.Append("<tr>")
        ' trclass(iTR) picks the row style, and each row ends by flipping iTR with Xor 1. iTR
        ' therefore alternates 0, 1, 0 and rows keep alternating however many optional rows
        ' appear. iTR is not declared here, so the first row's style follows whatever value it
        ' holds on entry.
        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        If add_device Then
            ' A new device proposes Unknown as its name; an existing one shows its current name.
            DispName = "Unknown"
        Else
            DispName = DIDF.Name
        End If

        stb.Append("Device Name:")
        stb.Append("</td>")
        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
        stb.Append(FormTextBox("", "devname", DispName, 32))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        iTR = iTR Xor 1

        'Next show a drop down for selecting the location
        stb.Append("<tr>")
        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, True, 0))
        ' A location equal to the Add New entry means that entry was chosen on an earlier post and
        ' stored on the working copy. The location is cleared, and a free-text devloc box replaces
        ' the sel_loc drop-down so the user can type the new name.
        If DIDF.location = "Add New " & gLocLabel Then
            DIDF.location = ""
            stb.Append("New " & gLocLabel & ":")
            stb.Append("</td>")
            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, True, 0))
            stb.Append(FormTextBox("", "devloc", "", 32))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        Else
            stb.Append("Select " & gLocLabel & ": ")
            stb.Append("</td>")
            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, True, 0))
            ' The drop-down receives the whole rebuilt list, with sel_room preselected.
            stb.Append(FormDropDown("", "sel_loc", pairs, pairs.Length, sel_room, True, False))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If
        iTR = iTR Xor 1

        ' show room2 if there are any items or any exist 
        If bUseLocation2 Then
            stb.Append("<tr>")
            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, True, 0))
            ' Same Add New handling for the second location, using the devloc2 text box in place
            ' of the sel_loc2 drop-down.
            If DIDF.location2 = "Add New " & gLocLabel2 Then
                DIDF.location2 = ""
                stb.Append("New " & gLocLabel2 & ":")
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(iTR), 1, 0, True, 0))
                stb.Append(FormTextBox("", "devloc2", "", 32))
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            Else
                stb.Append("Select " & gLocLabel2 & ": ")
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(iTR), 1, 0, True, 0))
                ' max_locs2 + 1 is the entry count passed for DevLoc2; after a location2 has been
                ' appended, it also covers the new slot.
                stb.Append(FormDropDown("", "sel_loc2", DevLoc2, max_locs2 + 1, sel_loc2, True, False))
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If
            iTR = iTR Xor 1
        End If


        stb.Append("<tr>")
        ' I/O devices and Z-Wave parent or child devices show their type as plain text; all others
        ' get a sel_type drop-down. The Or of the masked misc values is true when any of these
        ' bits is set.
        If (DeviceIsIO(DIDF.hc) Or (DIDF.misc And dvMISC.ZWAVE_CHILD) Or (DIDF.misc And dvMISC.ZWAVE)) Then
            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 24))
            stb.Append("Device Type:")
            stb.Append("</td>")
            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 24))
            stb.Append(DIDF.dev_type_string)
            stb.Append("</td>")
        Else
            ' The type list has DeviceTypes.Count + 2 slots, with a blank at 0 and the 1-based
            ' DeviceTypes collection copied from 1. sType is searched before SortAscending and
            ' again after it, because sorting moves entries. The search after sorting gives the
            ' final index whenever the type is present; with no match the blank is chosen.
            ReDim pairs(Global_Lists.DeviceTypes.Count + 1)
            pairs(0).Name = ""
            pairs(0).Value = ""
            sType = 0
            Try
                For loop1 = 1 To Global_Lists.DeviceTypes.Count
                    pairs(loop1).Name = Global_Lists.DeviceTypes.Item(loop1).dev_type
                    pairs(loop1).Value = Global_Lists.DeviceTypes.Item(loop1).dev_type
                    If Global_Lists.DeviceTypes.Item(loop1).dev_type = DIDF.dev_type_string Then
                        sType = loop1
                    End If
                Next
                SortAscending(pairs)
                For loop1 = 1 To Global_Lists.DeviceTypes.Count
                    If pairs(loop1).Name = DIDF.dev_type_string Then
                        sType = loop1
                    End If
                Next
            Catch e2 As Exception
                ' A failure while building the type list is logged and the page still renders,
                ' with whatever entries were filled.
                WriteMon("Error", "ModDevice DT Processing Section, " & e2.Message, "")
            End Try
            If add_device Then
                DispName = ""
            Else
                DispName = DIDF.dev_type_string
            End If
            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
            stb.Append("Device Type:")
            stb.Append("</td>")
            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
            stb.Append(FormDropDown("", "sel_type", pairs, Global_Lists.DeviceTypes.Count + 1, CShort(sType), True, False))
            ' With misc bit 4 set and the device already present in DeviceListSL under K plus its
            ' ref, a /swlo link carrying the device number is added. A device still being added
            ' has no entry yet, so it gets no link.
            If (DIDF.misc And 4) Then
                If Global_Lists.DeviceListSL.ContainsKey("K" & DIDF.ref.ToString) = True Then
                    stb.Append(AddLink("/swlo?hsdevicenumber=" & DIDF.ref.ToString, "SwitchLinc Options", Nothing, 0, 0, ""))
                End If
            End If
            stb.Append("</td>")
        End If

        ' end of device type/devtype string
        stb.Append("</tr>" & vbCrLf)
        iTR = iTR Xor 1

        ' I/O devices skip the letter/unit code rows and the entire Z-Wave block.
        If DeviceIsIO(DIDF.hc) Then

        Else
            '------------------
            ReDim pairs(26)
            ' Letter codes: slots 0 to 15 hold A to P (65 to 80), and slots 16 to 25 hold
            ' lower-case q to z (16 + 97 is q), giving 26 choices in a 27-slot array. A stored
            ' code maps back through UCase, so q becomes Q, 81 - 65 = 16, its own slot.
            For loop1 = 0 To 15
                pairs(loop1).Name = Chr(loop1 + 65)
                pairs(loop1).Value = Chr(loop1 + 65)
            Next

            For loop1 = 16 To 25
                pairs(loop1).Name = Chr(loop1 + 97)
                pairs(loop1).Value = Chr(loop1 + 97)
            Next
            '------------------
            Dim sb(99) As pair
            ' Unit codes 1 to 99 fill slots 0 to 98, so unit code 1 is index 0 and the drop-down
            ' is given 99 entries.
            For loop1 = 0 To 98
                sb(loop1).Name = Trim(Str(loop1 + 1))
                sb(loop1).Value = Trim(Str(loop1 + 1))
            Next
            ' Infrared devices show a read-only reference code instead of code drop-downs. A
            ' numeric unit code below 17 is replaced by a free code from GetFreeVirtualCode, whose
            ' first character becomes hc and the rest dc. Codes of 17 and above are kept, and CInt
            ' needs dc to be numeric.
            If DIDF.dev_type_string = "Infrared Device" Then
                stb.Append("<tr>")
                stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                stb.Append("Reference Code: " & oid)
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                If CInt(DIDF.dc) < 17 Then
                    oid = GetFreeVirtualCode(DIDF)
                    DIDF.hc = Mid(oid, 1, 1)
                    DIDF.dc = Mid(oid, 2)
                Else
                    oid = DIDF.hc & DIDF.dc
                End If
                stb.Append(oid)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                iTR = iTR Xor 1
            Else
                ' Because And binds tighter than Or, this branch runs for any Z-Wave parent, or
                ' for a Z-Wave child that IsSceneControllerButton accepts. Unlike the branch
                ' below, it always reads the stored codes, even when adding.
                If ((DIDF.misc And dvMISC.ZWAVE) Or (DIDF.misc And dvMISC.ZWAVE_CHILD) And clsZwave.IsSceneControllerButton(DIDF)) Then
                    ' Asc reads only the first character, and appending A makes an empty hc read
                    ' as A, index 0. An hc of C gives 67 - 65 = 2.
                    sdv = Asc(UCase(DIDF.hc & "A")) - Asc("A")
                    stb.Append("<tr>")
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                    stb.Append("Lettercode/Unitcode:<br>")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                    stb.Append(FormDropDown("", "housecode", pairs, 26, sdv, False, False)) ' X10 House Code
                    ' Val of dc minus one converts the unit code to its slot, so unit code 12
                    ' selects index 11.
                    loop1 = Val(DIDF.dc) - 1
                    stb.Append(FormDropDown("", "unitcode", sb, 99, loop1, False, False)) ' X10 Unit Code
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1
                Else
                    ' A new device preselects the first letter and first unit code (A and 1); an
                    ' existing device maps its stored codes as above.
                    If add_device Then
                        sdv = 0
                    Else
                        sdv = Asc(UCase(DIDF.hc & "A")) - Asc("A")
                    End If
                    'start of Letter Code/Unit Code row
                    stb.Append("<tr>")
                    'begin with cell for label
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                    stb.Append("Lettercode/Unitcode:<br>")
                    stb.Append("</td>")
                    'start another cell to contain the drop downs
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                    stb.Append(FormDropDown("", "housecode", pairs, 26, sdv, False, False)) ' X10 House Code
                    If add_device Then
                        loop1 = 0
                    Else
                        loop1 = Val(DIDF.dc) - 1
                    End If
                    stb.Append(FormDropDown("", "unitcode", sb, 99, loop1, False, False)) ' X10 Unit Code
                    'end the drop downs cell
                    stb.Append("</td>")
                    'end the letter code/unit code row
                    stb.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1
                End If

            End If

            ' show Z-Wave Interface option if zwave is enabled and device is Z-Wave device
            If gZwaveInitialized And ((DIDF.misc And dvMISC.ZWAVE) Or (DIDF.misc And dvMISC.ZWAVE_CHILD)) Then

                ' Z-Wave options appear only once the Z-Wave layer is initialised and only for
                ' Z-Wave parents or children. pairs is reused here for the node list, beginning
                ' with a blank choice whose value is 0.
                sel_interface = 0

                ReDim pairs(0)
                pairs(0).Name = " "
                pairs(0).Value = "0"

                Try
                    ' Each ;-separated entry of GetNodeList adds one slot, taking the text before
                    ' its first comma as both value and name, and sel_interface ends as the number
                    ' of entries. An empty node list still yields one empty entry, because Split
                    ' of an empty string returns one element. A failure mid-way is logged and the
                    ' entries added so far are kept.
                    Dim OID_A As String() = Split(gZwave.zwave1.GetNodeList, ";")
                    Dim OID_B As String()

                    sel_interface = 0

                    For loop1 = 0 To OID_A.Length - 1
                        OID_B = Split(OID_A(loop1), ",")
                        sel_interface += 1
                        ReDim Preserve pairs(sel_interface)
                        pairs(sel_interface).Name = OID_B(0) ' if we use name, it will match against the zwave address
                        pairs(sel_interface).Value = OID_B(0)
                        ' Names are left-padded to three digits, so the list shows 005 and 012.
                        ' Sorting these texts gives numeric order, which plain 5 and 12 would not.
                        If Len(pairs(sel_interface).Name) = 1 Then pairs(sel_interface).Name = "00" & pairs(sel_interface).Name
                        If Len(pairs(sel_interface).Name) = 2 Then pairs(sel_interface).Name = "0" & pairs(sel_interface).Name
                    Next

                Catch ex As Exception
                    WriteMon("Error", "ModDevice ZWN Split Section, " & ex.Message, "")
                End Try

                If ((DIDF.misc And dvMISC.ZWAVE_CHILD)) Then
                    ' Z-Wave child devices need no node number, it belongs to the parent device
                Else

                    If ((DIDF.misc And dvMISC.ZWAVE)) Then

                        stb.Append("<tr>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                        stb.Append("Z-Wave Node Number:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))

                        If gZwaveInitialized Then

                            ' After sorting, the loop looks for the entry whose numeric value
                            ' equals zwave_nodeid and jumps to stfound with loop1 holding that
                            ' index. Values that cannot be read as numbers are skipped by the
                            ' empty Catch, and a node id of 0 matches the blank entry.
                            SortAscending(pairs)

                            For loop1 = 0 To sel_interface
                                Try
                                    If CDbl(pairs(loop1).Value) = DIDF.zwave_nodeid Then GoTo stfound
                                Catch

                                End Try
                            Next

stfound:
                            ' sel_interface + 1 counts the blank entry plus every node.
                            stb.Append(FormDropDown("", "ZWNode", pairs, sel_interface + 1, loop1, False, False))
                        Else
                            stb.Append("<br>" & vbCrLf & "&nbsp;<br>" & vbCrLf)
                        End If

                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        iTR = iTR Xor 1

                    End If
                End If

                ' Pollable parent devices get a seconds box in which 0 turns polling off.
                ' Otherwise pollrate and polltimer are zeroed on the working copy, so it carries
                ' no polling for devices that cannot be polled or are children.
                If (gZwave.IsPollable(DIDF) And Not (DIDF.misc And dvMISC.ZWAVE_CHILD)) Then

                    stb.Append("<tr>")
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                    stb.Append("Poll device for status every # seconds (0=no poll): <br>" & vbCrLf)
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                    stb.Append(FormTextBox("", "zpollvalue", DIDF.zwave_pollrate.ToString, 4))

                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                Else
                    DIDF.zwave_pollrate = 0
                    DIDF.zwave_polltimer = 0
                End If


                If (DIDF.misc And dvMISC.ZWAVE_CHILD) = 0 Then 'Only show remote options for non-child devices

                    If (DIDF.misc And dvMISC.ZWAVE) Then

                        ' Handheld controllers get no interface choice. For other parents the row
                        ' appears only when gZwaveRemoteCol holds at least one extra interface.
                        If Not clsZwave.IsHandheldController(DIDF) Then
                            ' all device types should be able to be set to any remote (automatic or any specific remote)

                            If gZwaveRemoteCol.Count > 0 Then
                                ' There are Additional Z-Wave Interfaces installed
                                ' send commands directly to the controller or a remote unit

                                stb.Append("<tr>")
                                stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                                stb.Append("Z-Wave Interface to Use:")
                                stb.Append("</td>")
                                stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))

                                ' p has room for the fixed entries plus one per remote. Controller
                                ' nodes (generic or static) get only (Main Interface) at slot 0,
                                ' with no (Automatic) choice. Other nodes get (Automatic), valued
                                ' 0, at slot 0 and (Main Interface) at slot 1.
                                Dim p(gZwaveRemoteCol.Count + 1) As pair
                                Dim nr As Integer = 0
                                Dim sr As Integer = 0
                                Dim zw1 As ZwaveAPI

                                If (DIDF.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER) Or
                                   (DIDF.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER) Then
                                    p(0).Name = "(Main Interface)"
                                    p(0).Value = gZwave.zwave1.NodeID.ToString
                                    ' For controller nodes a remote id equal to the main node id,
                                    ' zero or a negative value all select the main interface.
                                    If DIDF.zwave_remote_id = gZwave.zwave1.NodeID Then sr = 0
                                    If DIDF.zwave_remote_id = 0 Then sr = 0
                                    If DIDF.zwave_remote_id < 0 Then sr = 0
                                    nr = 1
                                Else
                                    p(0).Name = "(Automatic)"
                                    p(0).Value = "0"
                                    p(1).Name = "(Main Interface)"
                                    p(1).Value = gZwave.zwave1.NodeID.ToString
                                    ' For other nodes a remote id equal to the main node id, or
                                    ' zero, selects (Main Interface) at slot 1, while a negative
                                    ' id selects (Automatic) at slot 0. The negative check runs
                                    ' last, so it wins.
                                    If DIDF.zwave_remote_id = gZwave.zwave1.NodeID Then sr = 1
                                    If DIDF.zwave_remote_id = 0 Then sr = 1
                                    If DIDF.zwave_remote_id < 0 Then sr = 0
                                    nr = 2
                                End If

                                ' Remotes follow from nr in collection order, valued by NodeID. A
                                ' blank friendly name is replaced on the remote object itself, so
                                ' the generated Remote Location name stays on that shared object
                                ' after this page. For a non-controller pointing at the second
                                ' remote, sr becomes 3.
                                For Each zw1 In gZwaveRemoteCol
                                    If zw1.gFriendlyName Is Nothing Then zw1.gFriendlyName = ""
                                    If zw1.gFriendlyName.Trim = "" Then zw1.gFriendlyName = "Remote Location " & zw1.gRemoteIFID.ToString
                                    p(nr).Name = zw1.gFriendlyName
                                    p(nr).Value = zw1.NodeID.ToString
                                    If DIDF.zwave_remote_id = zw1.NodeID And zw1.NodeID > 0 Then
                                        sr = nr
                                    End If
                                    nr = nr + 1
                                Next

                                stb.Append(FormDropDown("", "zremoteinterface", p, p.Length, sr, True, False)) ' Select Remote Unit
                                ' A negative remote id marks a device still on automatic
                                ' selection. The red hint names the action that settles it: Find
                                ' Interface for controller nodes and Optimize for other nodes.
                                If DIDF.zwave_remote_id < 0 Then
                                    stb.Append("&nbsp;&nbsp;" & HTML_StartFont("#FF0000"))

                                    If (DIDF.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER) Or
                                       (DIDF.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER) Then
                                        stb.Append("Click 'Find Interface' to establish the best Z-Wave interface.")
                                    Else
                                        stb.Append("Optimize this device to establish the best Z-Wave interface.")
                                    End If
                                    stb.Append("</font>")
                                End If
                                stb.Append("</td>")
                                stb.Append("</tr>" & vbCrLf)
                                iTR = iTR Xor 1

                            End If

                        End If

                    End If

                End If

                ' The Configure button depends on whether ModDevice_Zwave's output for this device
                ' contains name="ZWCONFIG" value="TRUE", compared without regard to case. That
                ' whole page is rendered just to be searched, and if rendering throws, the button
                ' is shown anyway.
                If ((clsZwave.IsSceneControllerButton(DIDF) Or (DIDF.misc And dvMISC.ZWAVE))) Then

                    Dim adv_config As Boolean = False

                    Try

                        Dim as_dt As String = ""
                        Dim w As String

                        w = "name=""ZWCONFIG"" value=""TRUE"""
                        as_dt = ModDevice_Zwave("/zwcf?dvref=" & DIDF.ref.ToString, state, True)
                        If as_dt.ToUpper.Contains(w.ToUpper) Then
                            adv_config = True
                        End If

                    Catch
                        adv_config = True
                    End Try

                    If adv_config Then

                        stb.Append("<tr>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                        stb.Append("Click to configure options for this device:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                        stb.Append(FormLinkButton("/zwcf?dvref=" & DIDF.ref.ToString, "Configure", 150))
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        iTR = iTR Xor 1

                    End If

                End If

                ' Only Z-Wave Devices will have user codes
                'add a button to do user code configuration
                If (DIDF.misc And dvMISC.ZWAVE_CHILD) = 0 Then
                    ' User codes are offered only on parent devices whose command-class list
                    ' includes User_Code.
                    If DIDF.ZWave_CheckClass(Types.User_Code) Then
                        stb.Append("<tr>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                        stb.Append("Click to configure user codes for this device:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                        stb.Append(FormLinkButton("/zwuc?dvref=" & DIDF.ref.ToString, "User Codes", 150))
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        iTR = iTR Xor 1

                    End If

                End If
                If (DIDF.misc And dvMISC.ZWAVE_CHILD) = 0 Then 'No need to re-scan a child device
                    ' Every Z-Wave parent gets the Rescan link to /zwsn with its ref; children are
                    ' left out.
                    stb.Append("<tr>")
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                    stb.Append("Click to have BravoBex query the device for the<br>")
                    stb.Append("classes it supports and re-set the device<br>properties accordingly.")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                    stb.Append(FormLinkButton("/zwsn?dvref=" & DIDF.ref.ToString, "Rescan", 150))
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                    ' The optimise options need this controller to be primary. ok_to_optimize is
                    ' cleared for an invalid node id and for generic or static controller nodes,
                    ' which may get the Find Interface row further down instead.
                    If gZwave.zwave1.m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_PRIMARY Then

                        Dim ok_to_optimize As Boolean = True

                        If ZW_Constants.InvalidNode(DIDF.zwave_nodeid) Then ok_to_optimize = False
                        If DIDF.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Then ok_to_optimize = False
                        If DIDF.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then ok_to_optimize = False

                        If ok_to_optimize Then
                            stb.Append("<tr>")
                            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                            stb.Append("Click to force node to re-discover neighbors:")
                            stb.Append("</td>")
                            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                            stb.Append(FormButton("repair_node", "Optimize Node", "Optimize Node", "", "formbutton", True, 150))
                            stb.Append("</td>")
                            stb.Append("</tr>" & vbCrLf)
                            iTR = iTR Xor 1

                            stb.Append("<tr>")
                            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                            stb.Append("Click to force node to re-discover neighbors and set return routes:")
                            stb.Append("</td>")
                            stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                            stb.Append(FormButton("repair_node_full", "Full Optimize Node", "Full Optimize Node", "", "formbutton", True, 150))
                            stb.Append("</td>")
                            stb.Append("</tr>" & vbCrLf)
                            iTR = iTR Xor 1

                            ' gZwaveNodeNeighborStatus is a shared result string shown once. It is
                            ' drawn in red when it contains error in any case, then cleared so a
                            ' reload does not repeat it. It carries no node number, so whichever
                            ' optimisable device's page renders next shows it.
                            If gZwaveNodeNeighborStatus <> "" Then
                                stb.Append("<tr>")
                                stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                                stb.Append("Optimization Status:")
                                stb.Append("</td>")
                                stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                                stb.Append("<br>")

                                If gZwaveNodeNeighborStatus.ToLower.Contains("error") Then
                                    stb.Append(HTML_StartFont("#FF0000") & vbCrLf)
                                    stb.Append(gZwaveNodeNeighborStatus)
                                    stb.Append("</font>" & vbCrLf)
                                Else
                                    stb.Append(gZwaveNodeNeighborStatus)
                                End If

                                gZwaveNodeNeighborStatus = ""
                                stb.Append("</td>")
                                stb.Append("</tr>" & vbCrLf)
                                iTR = iTR Xor 1
                            End If

                        End If

                        ' Find Interface is offered only when optimising is off because the node
                        ' is a controller, extra interfaces exist, and the remote id is negative,
                        ' meaning automatic selection.
                        If Not ok_to_optimize Then

                            If ((DIDF.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER) Or
                                    (DIDF.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER)) Then

                                If ((gZwaveRemoteCol.Count > 0)) Then
                                    ' There are Additional Z-Wave Interfaces installed

                                    If DIDF.zwave_remote_id < 0 Then
                                        'This device is an auto interface device, offer to find the interface
                                        stb.Append("<tr>")
                                        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                                        stb.Append("Click to send a frame to the node to")
                                        stb.Append("<br>attempt to discover which interface")
                                        stb.Append("<br>is best to use with this node:")
                                        stb.Append("</td>")
                                        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                                        stb.Append(FormButton("find_interface", "Find Interface", "Find Best Interface", "", "formbutton", True, 150))
                                        stb.Append("</td>")
                                        stb.Append("</tr>" & vbCrLf)
                                        iTR = iTR Xor 1

                                    End If

                                End If

                            End If

                        End If

                    End If

                    ' The failed-node removal button also needs a primary controller, and it is
                    ' shown for every Z-Wave parent, including controller nodes.
                    If gZwave.zwave1.m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_PRIMARY Then
                        stb.Append("<tr>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, True, 0))
                        stb.Append("Click to have BravoBex send a signal to the<br>")
                        stb.Append("node and if it fails to respond, it will be<br>")
                        stb.Append("added to the failed node list, and then BravoBex<br>")
                        stb.Append("will remove all nodes from that list.")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                        stb.Append(FormButton("remove_node", "Remove Failed Nodes", "Remove this node and any other nodes that have failed from the Interface", "", "formbutton", True, 150))
                        ' By De Morgan, the condition means the status is non-empty AndAlso
                        ' gZwaveNodeRemovalNumber equals this device's node id. After showing the
                        ' status, both globals are reset to empty and -1, so the message appears
                        ' once and only on the matching device's page.
                        If Not (gZwaveNodeRemovalStatus = "" OrElse Not gZwaveNodeRemovalNumber = DIDF.zwave_nodeid) Then
                            stb.Append("<br>")
                            stb.Append("Node Removal Status: " & gZwaveNodeRemovalStatus)
                            gZwaveNodeRemovalStatus = ""
                            gZwaveNodeRemovalNumber = -1
                        End If
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        iTR = iTR Xor 1
                    End If

                End If

                ' Associations for associating one device to send commands to another device

                Dim bClass As Boolean = False

                ' bClass is true only for parents whose node supports Association, and a failing
                ' lookup counts as no support. The link goes to /mnza followed directly by the
                ' ref, with no query string.
                Try

                    bClass = gZwave.NodeSupportsClass(DIDF, Types.Association)

                Catch
                    bClass = False
                End Try

                If (DIDF.misc And dvMISC.ZWAVE_CHILD) Then 'Associations are set on the parent device
                    bClass = False
                End If

                If bClass Then

                    stb.Append("<tr>")
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                    stb.Append("Z-Wave association options:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                    stb.Append(FormLinkButton("/mnza" & DIDF.ref.ToString, "Associations...", 150))
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1

                Else
                    ' Child devices whose node supports Association get a note pointing to the
                    ' parent instead of a link.
                    If gZwave.NodeSupportsClass(DIDF, Types.Association) Then
                        stb.Append("<tr>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                        stb.Append("Z-Wave association options:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell(trclass(iTR), 1, 0, False, 0))
                        stb.Append("Set associations on the parent device.")
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        iTR = iTR Xor 1

                    End If


                End If


            End If

            'end of Z-Wave options
        End If


        ' The configuration table closes here; what follows inside DevConfig depends on the kind
        ' of device.
        stb.Append("</table>" & vbCrLf)

        Dim status2 As String = ""
        Dim name As String = ""

        If DeviceIsIO(DIDF.hc) Then

            ' I/O devices with an iotype other than 4 get a single radio group, input_type, whose
            ' value is the iotype: 0 digital input, 2 analog input, 1 digital output, 3 interface
            ' variable. The one matching the current iotype is checked. Str adds a leading space
            ' for non-negative numbers, so the values are written as " 0", " 2" and so on.
            If DIDF.iotype <> 4 Then
                stb.Append("<p>")
                IsIRD = IIf(DIDF.iotype = 0, True, False)
                stb.Append(FormRadio("Digital Input:", "input_type", Str(0), IsIRD, False) & "<br>" & vbCrLf)
                IsIRD = IIf(DIDF.iotype = 2, True, False)
                stb.Append(FormRadio("Analog Input:", "input_type", Str(2), IsIRD, False) & "<br>" & vbCrLf)
                IsIRD = IIf(DIDF.iotype = 1, True, False)
                stb.Append(FormRadio("Digital Output:", "input_type", Str(1), IsIRD, False) & "<br>" & vbCrLf)
                IsIRD = IIf(DIDF.iotype = 3, True, False)
                stb.Append(FormRadio("Interface Variable:", "input_type", Str(3), IsIRD, False) & "<br>" & vbCrLf)
                stb.Append("</p>" & vbCrLf)
            End If

        Else

            If DIDF.dev_type_string = "Infrared Device" Then
                ' Infrared devices list their keys from CustomStatus.ItemStatus and offer a row to
                ' add one more.
                stb.Append("<FIELDSET style=""WIDTH: 350px""><LEGEND>Infrared Keys</LEGEND><blockquote>")

                Try

                    If DIDF.CustomStatus.ItemStatus.Count > 0 Then

                        stb.Append("<b>Currently defined keys:</b><br>" & vbCrLf & "<br>" & vbCrLf)
                        ReDim pairs(DIDF.CustomStatus.ItemStatus.Count + 1)

                        ' ir_col numbers the fields of each key from 1 in enumeration order, so
                        ' the first key gets keydel1, keylabel1, keycommand1, ir_row1, ir_column1
                        ' and ir_image1. The number is what ties each field to its key.
                        Dim ir_col As Integer = 1

                        stb.Append(HTML_StartTable(1, 0, 0))

                        For Each s1 As ItemStatus In DIDF.CustomStatus.ItemStatus
                            name = s1.label
                            status2 = s1.ircommand
                            stb.Append("<tr>")

                            stb.Append(HTML_StartCell("", 1, 0, False, 0))
                            stb.Append(FormButton("keydel" & Trim(Str(ir_col)), "Delete Key", "Delete this Key", "", "formbutton", True, -1))
                            stb.Append("</td>")

                            stb.Append(HTML_StartCell("", 1, 0, False, 0))
                            stb.Append(FormTextBox("Label:", "keylabel" & Trim(Str(ir_col)), name, 16))
                            stb.Append("</td>")

                            stb.Append(HTML_StartCell("", 1, 0, False, 0))
                            stb.Append(FormTextBox("IR Command:", "keycommand" & Trim(Str(ir_col)), status2, 16))
                            stb.Append("</td>")

                            stb.Append(HTML_StartCell("", 1, 0, False, 0))
                            stb.Append(FormTextBox("Row:", "ir_row" & Trim(Str(ir_col)), Trim(Str(s1.ir_row)), 3))
                            stb.Append("</td>")

                            stb.Append(HTML_StartCell("", 1, 0, False, 0))
                            stb.Append(FormTextBox("Column:", "ir_column" & Trim(Str(ir_col)), Trim(Str(s1.ir_column)), 3))
                            stb.Append("</td>")

                            stb.Append(HTML_StartCell("", 1, 0, False, 0))
                            stb.Append(FormTextBox("Image:", "ir_image" & Trim(Str(ir_col)), s1.image, 16))
                            stb.Append("</td>")

                            stb.Append("</tr>" & vbCrLf)

                            ir_col = ir_col + 1

                        Next

                        stb.Append("</table>" & vbCrLf)
                    Else
                        stb.Append("<b>Currently defined keys:</b><br>" & vbCrLf & "<br>" & vbCrLf)
                        stb.Append("No keys defined")
                    End If
                Catch e As Exception
                    WriteMon("Error", "ModDevice CS Processing Section, " & e.Message, "")
                End Try

                stb.Append("<br>" & vbCrLf & "<b>Add a key:</b><br>" & vbCrLf & "<br>" & vbCrLf)

                Try
                    ' The add-key drop-down lists the non-empty names from ir.GetCommandName for 0
                    ' to gMaxKeys - 1. loop1 counts the kept names and is passed as the entry
                    ' count, so a failure mid-way still leaves a usable list of the names gathered
                    ' so far.
                    ReDim pairs(gMaxKeys)
                    loop1 = 0

                    For i1 As Integer = 0 To gMaxKeys - 1
                        status = ir.GetCommandName(i1)
                        If status <> "" Then
                            pairs(loop1).Name = status
                            pairs(loop1).Value = status
                            loop1 = loop1 + 1
                        End If
                    Next
                Catch e As Exception
                    WriteMon("Error", "ModDevice gMaxKeys Section, " & e.Message, "")
                End Try

                stb.Append(HTML_StartTable(1, 0, 0))

                stb.Append("<tr>")

                stb.Append(HTML_StartCell("", 1, 0, False, 0))
                stb.Append(FormButton("addkey", "Add", "Add this Key", "", "formbutton", True, -1))
                stb.Append("</td>")

                stb.Append(HTML_StartCell("", 1, 0, False, 0))
                stb.Append(FormDropDown("Select IR Command:", "ircommand", pairs, loop1, 0, False, False))
                stb.Append("</td>")

                Try
                    ' A zone drop-down appears only when there is more than one zone. It has a
                    ' blank at slot 0 and zones 1 to gMaxZones after it, so gMaxZones + 1 entries.
                    If gMaxZones > 1 Then

                        ReDim pairs(gMaxZones)
                        pairs(0).Name = ""
                        pairs(0).Value = ""

                        For zone_counter As Integer = 1 To gMaxZones
                            pairs(zone_counter).Name = Trim(Str(zone_counter))
                            pairs(zone_counter).Value = Trim(Str(zone_counter))
                        Next

                        stb.Append(HTML_StartCell("", 1, 0, False, 0))
                        stb.Append(FormDropDown("Select Zone:", "irzone", pairs, gMaxZones + 1, 0, False, False))
                        stb.Append("</td>")
                    End If
                Catch e As Exception
                    WriteMon("Error", "ModDevice gMaxZones Section, " & e.Message, "")
                End Try

                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)
                stb.Append("</blockquote></fieldset><br><br>")

            Else

                ' Z-Wave parents get nothing more here. Other devices with misc bit 64 set get the
                ' thermostat COM-port row.
                If (DIDF.misc And dvMISC.ZWAVE) Then

                Else

                    If (DIDF.misc And 64) = 64 Then    ' show options for thermostat
                        'Thermo Start
                        stb.Append("<br>" & vbCrLf)
                        stb.Append(HTML_StartTable(0, 0, 0))

                        ' An iomisc of ERR marks a rejected port number. The error line is shown,
                        ' and the text box below is refilled with that same value.
                        If DIDF.iomisc = "ERR" Then
                            stb.Append("<tr>")
                            stb.Append(HTML_StartCell("", 5, 0, False, 0))
                            stb.Append("<p><font color=""#FF0000"">Error: Invalid COM port number entered.</font></p>")
                            stb.Append("</td>")
                            stb.Append("</tr>" & vbCrLf)
                        End If

                        stb.Append("<tr>")
                        stb.Append(HTML_StartCell("", 5, 0, False, 0))
                        stb.Append("Thermostat COM Port (If Applicable):")
                        stb.Append(FormTextBox("", "thermport", DIDF.iomisc, 3))
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)

                        stb.Append("</table>" & vbCrLf)
                        stb.Append("<br>" & vbCrLf)
                    End If
                End If
            End If
        End If

        Try
            ' The plug-in's configuration HTML is appended inside DevConfig. A failure is logged
            ' with the device name and its letter and unit code, and the rest of the page still
            ' renders.
            stb.Append(gHSPI.GetPlugConfigDevice(DIDF))
        Catch e As Exception
            WriteMon("Error", "ConfigDevice when modifying " & DIDF.Name & " (" & DIDF.hc & DIDF.dc & "): " & e.Message, "")
        End Try

        stb.Append("</span>" & vbCrLf)

        'Options Span (Actually contains options, not the other spans)
        stb.Append("<span style=""display:none;"" id=""DevOptions"">" & vbCrLf)
        ' Each checkbox is checked from one misc bit: 32 hide, 8 no logging, 512 voice command,
        ' 1024 voice confirm, 128 power-fail recovery. Every box uses V1 as its value.
        stb.Append("<FIELDSET style=""WIDTH: 400px""><LEGEND>Options</LEGEND><blockquote>")
        stb.Append(FormCheckBox("Hide device from views", "hide_device", "V1", IIf((DIDF.misc And 32) <> 0, True, False), False))
        stb.Append("<br>" & vbCrLf)
        stb.Append(FormCheckBox("Do not log commands from this device", "no_logging", "V1", IIf((DIDF.misc And 8) <> 0, True, False), False) & "<br>" & vbCrLf)
        stb.Append(FormCheckBox("Voice command", "voice_command", "V1", IIf((DIDF.misc And 512) <> 0, True, False), False) & "<br>" & vbCrLf)
        stb.Append(FormCheckBox("Confirm voice command", "voice_confirm", "V1", IIf((DIDF.misc And 1024) <> 0, True, False), False))

        Dim bo As Boolean = False

        ' The extra sensor query box appears only for the two models that clsZwave.IsHSM100 and
        ' IsHSM101 recognise. It is checked when ZWave_SensorSubType is 99.
        bo = clsZwave.IsHSM100(DIDF) Or clsZwave.IsHSM101(DIDF)

        If bo Then
            stb.Append("<br>" & vbCrLf)
            stb.Append(FormCheckBox("Query HSM100 Light and Temp when Motion", "hsm100_query", "V1", IIf(DIDF.ZWave_SensorSubType = 99, True, False), False))
        End If

        stb.Append("<br>" & vbCrLf)
        stb.Append(FormCheckBox("Include in power fail recovery", "include_pf", "V1", IIf((DIDF.misc And 128) <> 0, True, False), False) & "<br>" & vbCrLf)
        stb.Append("</blockquote></FIELDSET>")
        stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
        stb.Append("</span>" & vbCrLf)

        'Additional Info (Actually contains status value/string/imagefile)
        stb.Append("<span style=""display:none;"" id=""DevAddInfo"">" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)
        ' The Additional Information table is read-only; none of its cells are form fields.
        stb.Append(HTML_StartTable(1, 0, 100) & vbCrLf)


        'Device Reference
        stb.Append("<tr>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
        stb.Append("<b>Reference ID</b>")
        stb.Append("</td>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
        stb.Append(DIDF.ref.ToString)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        iTR = iTR Xor 1

        'Status Value
        stb.Append("<tr>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
        stb.Append("<b>Status</b>")
        stb.Append("</td>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
        ' The status is read by letter and unit code, not by ref. 2, 3 and 4 are labelled ON, OFF
        ' and Dim, and anything else is Unknown.
        DimStatus = GetDeviceStatus(DIDF.hc, DIDF.dc)
        Select Case DimStatus
            Case Is = 2
                stb.Append(HtmlEncode(DimStatus.ToString & " = ON"))
            Case Is = 3
                stb.Append(HtmlEncode(DimStatus.ToString & " = OFF"))
            Case Is = 4
                stb.Append(HtmlEncode(DimStatus.ToString & " = Dim"))
            Case Else
                stb.Append(HtmlEncode(DimStatus.ToString & " = Unknown"))
        End Select
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        iTR = iTR Xor 1

        'Value
        stb.Append("<tr>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
        stb.Append("<b>Value</b>")
        stb.Append("</td>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
        ' -1 stands for a failed read and shows as a blank, so a value that really is -1 looks the
        ' same. When the device has a values string, GetNameForValue maps the number to a display
        ' name, and an empty or failed mapping shows a blank.
        Try
            DimStatus = GetDeviceValue(DIDF.hc, DIDF.dc)
        Catch ex As Exception
            DimStatus = -1
        End Try
        If DimStatus = -1 Then
            stb.Append("&nbsp;")
        Else
            stb.Append(DimStatus.ToString)
        End If
        If Not String.IsNullOrEmpty(DIDF.values) Then
            Dim DispStr As String
            Try
                DispStr = GetNameForValue(DimStatus.ToString, DIDF.values)
            Catch ex As Exception
                DispStr = ""
            End Try

            If String.IsNullOrEmpty(DispStr) Then
                stb.Append("&nbsp;")
            Else
                stb.Append(HtmlEncode(" = """ & DispStr & """"))
            End If
        End If
        stb.Append("&nbsp;")
        Dim svp As CAPIStatus
        svp = Nothing
        ' A failed CAPIGetStatus_Real call, a Nothing result or an empty ImageFile all leave a
        ' blank instead of an image.
        Try
            svp = CAPIGetStatus_Real(DIDF.ref)
        Catch ex As Exception
            svp = Nothing
        End Try
        If svp Is Nothing Then
            stb.Append("&nbsp;")
        Else
            If String.IsNullOrEmpty(svp.ImageFile) Then
                stb.Append("&nbsp;")
            Else
                ' The image file is tried in three places. First comes gExePath\html\images,
                ' served as /images plus the name, then the name appended to gExePath, then the
                ' name as a path on its own; the last two use the name itself as the src. The
                ' first existing file wins, no match leaves a blank, and gStatusImageSize is
                ' inserted as raw attribute text.
                If File.Exists(gExePath & "\html\images\" & svp.ImageFile.Trim) Then
                    stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""/images/" & svp.ImageFile.Trim & """ " & gStatusImageSize & ">")
                ElseIf File.Exists(gExePath & svp.ImageFile.Trim) Then
                    stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""" & svp.ImageFile.Trim & """ " & gStatusImageSize & ">")
                ElseIf File.Exists(svp.ImageFile.Trim) Then
                    stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""" & svp.ImageFile.Trim & """ " & gStatusImageSize & ">")
                Else
                    stb.Append("&nbsp;")
                End If

            End If
        End If
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        iTR = iTR Xor 1

        'String
        stb.Append("<tr>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
        stb.Append("<b>String</b>")
        stb.Append("</td>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
        ' The device string is also read by letter and unit code, and an empty one shows as a
        ' blank cell.
        DevString = GetDeviceStringPure(DIDF.hc, DIDF.dc)
        If String.IsNullOrEmpty(DevString) Then
            stb.Append("&nbsp;")
        Else
            stb.Append(DevString)
        End If
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        iTR = iTR Xor 1

        'Supports Status
        stb.Append("<tr>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
        stb.Append("<b>Supports Status</b>")
        stb.Append("</td>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
        stb.Append(DIDF.status_support.ToString)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        iTR = iTR Xor 1

        'Dimmable
        stb.Append("<tr>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
        stb.Append("<b>Dimmable</b>")
        stb.Append("</td>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
        stb.Append(DIDF.can_dim.ToString)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        iTR = iTR Xor 1

        'Interface
        If Not String.IsNullOrEmpty(DIDF.HSInterface) Then
            stb.Append("<tr>" & vbCrLf)
            stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
            stb.Append("<b>Interface</b>")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
            stb.Append(HtmlEncode(DIDF.HSInterface))
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            iTR = iTR Xor 1
        End If

        If Not String.IsNullOrEmpty(DIDF.iomisc) Then
            stb.Append("<tr>" & vbCrLf)
            stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
            stb.Append("<b>Misc IO Settings</b>")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
            stb.Append(HtmlEncode(DIDF.iomisc))
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            iTR = iTR Xor 1
        End If

        'Misc settings
        stb.Append("<tr>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
        stb.Append("<b>Misc Settings</b>")
        stb.Append("</td>" & vbCrLf)
        stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
        Dim misc As String = ""
        Dim dvMiscValue As dvMISC
        ' Each dvMISC member is tested with MISC_Check, and the names of those set are joined with
        ' commas in the order Enum.GetValues returns, which is by value.
        For Each dvMiscValue In [Enum].GetValues(GetType(dvMISC))
            If DIDF.MISC_Check(dvMiscValue) Then
                If String.IsNullOrEmpty(misc) Then
                    misc = dvMISCName(dvMiscValue)
                Else
                    misc &= ", " & dvMISCName(dvMiscValue)
                End If
            End If
        Next
        stb.Append(misc)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        iTR = iTR Xor 1

        If DIDF.MISC_Check(dvMISC.ZWAVE) Or DIDF.MISC_Check(dvMISC.ZWAVE_CHILD) Then

            'Zwave associated device (for parent or child devices)
            stb.Append("<tr>" & vbCrLf)
            stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
            stb.Append("<b>Assoc Devices</b>")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))

            Dim assoc_dev As String = ""

            ' A child shows its parent from Get_ZWave_Parent, and a parent shows the devices from
            ' Find_Associated_Devices. A failed lookup, Nothing or an empty array all give (None).
            If DIDF.MISC_Check(dvMISC.ZWAVE_CHILD) Then

                Dim pd As Classes.DeviceClass = Nothing

                Try
                    pd = ZWave_Utils.Get_ZWave_Parent(DIDF)
                Catch ex As Exception
                    pd = Nothing
                End Try

                If pd Is Nothing Then
                    assoc_dev = "(None)"
                Else
                    assoc_dev = "Parent: " & DeviceName(pd)
                End If

            ElseIf DIDF.MISC_Check(dvMISC.ZWAVE) Then

                Dim dv() As Classes.DeviceClass

                Try
                    dv = clsZwave.Find_Associated_Devices(DIDF.zwave_nodeid, DIDF)
                Catch ex1 As Exception
                    dv = Nothing
                End Try

                If dv Is Nothing Then
                    assoc_dev = "(None)"
                Else
                    If dv.Length < 1 Then
                        assoc_dev = "(None)"
                    Else
                        ' Nothing entries in the associated list are skipped, and the names that
                        ' remain are joined with commas.
                        For i = 0 To dv.Length - 1
                            If Not dv(i) Is Nothing Then
                                If String.IsNullOrEmpty(assoc_dev) Then
                                    assoc_dev = DeviceName(dv(i))
                                Else
                                    assoc_dev = assoc_dev & ", " & DeviceName(dv(i))
                                End If
                            End If
                        Next
                    End If
                End If

            End If

            stb.Append(HtmlEncode(assoc_dev))

            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            iTR = iTR Xor 1

            ' -1 marks an unset sensor type, subtype or instance. The sensor row appears when
            ' either sensor field is set.
            If DIDF.ZWave_SensorType > -1 Or DIDF.ZWave_SensorSubType > -1 Then
                'Z-Wave Sensor Type & SubType
                stb.Append("<tr>" & vbCrLf)
                stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
                stb.Append("<b>Sensor Type/SubType</b>")
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
                stb.Append(DIDF.ZWave_SensorType.ToString & " / " & DIDF.ZWave_SensorSubType.ToString)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
                iTR = iTR Xor 1
            End If

            If DIDF.ZWave_CommandClass_Instance > -1 Then
                'Z-Wave Instance or EP
                stb.Append("<tr>" & vbCrLf)
                stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
                stb.Append("<b>Instance or Endpoint</b>")
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
                stb.Append(DIDF.ZWave_CommandClass_Instance.ToString)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
                iTR = iTR Xor 1
            End If

            ' For devices with the Wake_Up class, only the queue length and the type of the first
            ' item are shown; the items themselves are not listed.
            If DIDF.ZWave_CheckClass(Types.Wake_Up) Then
                'Z-Wave Wake_Up Class
                ' When battery powered Z-Wave devices need to have commands sent to them,
                ' the command is queued until the device wakes up
                stb.Append("<tr>" & vbCrLf)
                stb.Append(HTML_StartCell(trclass(iTR), 1, 2, False, 0))
                stb.Append("<b>Queued Z-Wave Commands</b>")
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(trclass(iTR), 9, 2, False, 0))
                If DIDF.zwave_wakeup_queue Is Nothing Then
                    stb.Append("(None)")
                Else
                    If DIDF.zwave_wakeup_queue.Count = 0 Then
                        stb.Append("(None)")
                    Else
                        Dim s2 As String = ""
                        Dim qi As Classes.DeviceClass.zwave_wakeup_queue_item
                        qi = DirectCast(DIDF.zwave_wakeup_queue.Peek, Classes.DeviceClass.zwave_wakeup_queue_item)
                        If qi Is Nothing Then
                            s2 = DIDF.zwave_wakeup_queue.Count.ToString & " Items waiting."
                        Else
                            s2 = DIDF.zwave_wakeup_queue.Count.ToString & " Items waiting, first is type: " & qi.item_type.ToString
                        End If

                        If String.IsNullOrEmpty(s2) Then
                            stb.Append("(None)")
                        Else
                            stb.Append(s2)
                        End If
                    End If
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
                iTR = iTR Xor 1
            End If
        End If

        stb.Append("</table>" & vbCrLf & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)
        stb.Append("</span>" & vbCrLf)
        stb.Append("<br>" & vbCrLf & vbCrLf)
        ' Save and Delete are appended for new and existing devices alike.
        stb.Append(FormGraphicInputButton("editdevice", "/images/BravoBex/button_save.gif", "Save", "Save Device", ""))
        stb.Append(FormGraphicInputButton("del_device", "/images/BravoBex/button_delete.gif", "Delete Device", "Delete this Device", ""))

        If Not add_device Then
            ' The graphics-pairs image is offered only for saved devices with no HSInterface. It
            ' navigates with location.href instead of posting, so unsaved form input is not sent
            ' with it.
            If String.IsNullOrEmpty(DIDF.HSInterface) Then
                stb.Append("<img border=""0"" src=""/images/BravoBex/button_edit_graphics_pairs.gif"" " _
                & "OnClick=""location.href='/dvgp?dvref=" & DIDF.ref.ToString & "'"" >")
                stb.Append("&nbsp;")
            End If
        End If
        stb.Append(FormGraphicInputButton("Cancel", "/images/BravoBex/button_cancel_bg.gif", "Cancel", "Cancel Editing", ""))
        ' ref_page posts the original link back with the form, including any edit=1 it carried.
        stb.Append(AddHidden("ref_page", lnk))
        stb.Append("</form>" & vbCrLf)
        stb.Append(PageFooter(False))
        ' The function returns the whole page through its own name, once the form and footer are
        ' closed.
        ModDevice = stb.ToString
    End Function
#End Region

End Module
