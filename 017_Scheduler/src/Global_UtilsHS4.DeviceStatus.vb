' Reads device data and turns it into lists and strings for the scheduler's pages: a device's
' value/graphic pairs in ascending value order, root devices grouped by location with their
' features, a device's child features, control-use names, and status image, text and last-change
' values. sort_vgpairs is the base that get_sgpair and get_vgpair search, matching on the original
' position stored in each entry rather than the sorted position. The device methods look devices
' up with GetDeviceByRef and read live status through CAPICode. Errors are caught inside each
' method, which then returns an empty list, an empty string or Nothing.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Scheduler.Classes

Partial Module Global_UtilsHS4
    Partial Public Class functions

#Region "Vars"
        ''' <summary>
        ''' These are Shared, so all callers read and write one value each; two edits at once would
        ''' overwrite each other.
        ''' </summary>
        Public Shared Property edit_pair_ref As Integer
        Public Shared Property edit_vgpair_ref As Integer
        Public Shared Property edit_pair_index As Integer
        Public Shared Property pair_expanded_ref As Integer

#End Region

#Region "Group Help functions"
        ''' <summary>
        ''' Returns the device's graphics as clsSort entries in ascending value order. Each entry's
        ''' index keeps its position in the source collection before sorting, so callers can find an
        ''' item again by that position. A range is sorted by its minimum and a single value by that
        ''' value. Example: source values 100, 0, 255 get indexes 0, 1, 2 and come back in the order
        ''' 0 (index 1), 100 (index 0), 255 (index 2).
        ''' </summary>
        Public Shared Function sort_vgpairs(ref As Integer) As List(Of clsSort)
            Try
                Dim device = GetDeviceByRef(ref)
                If device Is Nothing Then Return New List(Of clsSort)
                Dim alist As New List(Of clsSort)

                ' Version 4 and later devices read the StatusGraphic collection and attach the
                ' VGPair at the matching value; older devices read their VGPairs directly.
                If device.Version >= 4 Then
                    Dim graphic_device = GetDeviceByRef(ref)
                    ' A missing device gives Nothing here, so the check below returns an empty
                    ' list both for a missing device and for one with no graphics.
                    Dim list = If(graphic_device Is Nothing, Nothing, Util.Devices.Graphics.GetStatusGraphicCollection(graphic_device))

                    If list Is Nothing OrElse list.Count = 0 Then Return New List(Of clsSort)

                    Dim count As Integer = 0
                    Dim alist2 As New List(Of clsSort)

                    For Each sg In list
                        Dim c As New clsSort
                        c.index = count
                        c.sg = sg
                        c.range_start = sg.RangeMin
                        c.range_end = sg.RangeMax
                        c.graphic = sg.Graphic
                        c.label = sg.Label
                        If sg.IsRange Then
                            c.compare_value = sg.RangeMin
                            c.is_range = True
                            c.value = sg.RangeMin
                            c.vgp = device.VGPairs.GetPairByValue(sg.RangeMin)
                            alist2.Add(c)
                        Else
                            c.compare_value = sg.Value
                            c.is_range = False
                            c.value = sg.Value
                            c.vgp = device.VGPairs.GetPairByValue(sg.Value)
                            alist2.Add(c)
                        End If
                        count += 1
                    Next
                    ' List.Sort is not stable, so entries with equal compare_value may come back
                    ' in any order relative to each other.
                    alist2.Sort(Function(x, y) x.compare_value.CompareTo(y.compare_value))
                    Return alist2
                Else

                    ' On this path sg is not set; graphic is taken from the pair at its start or
                    ' single value.
                    Dim vgpairs As VSVGPairs.VGPair() = device.VGPairs.GetAllPairs

                    If vgpairs IsNot Nothing Then
                        Dim count As Integer = 0
                        Dim alist2 As New List(Of clsSort)
                        For Each p As VSVGPairs.VGPair In vgpairs
                            Dim c As New clsSort
                            c.index = count
                            c.vgp = p
                            c.range_start = p.RangeStart
                            c.range_end = p.RangeEnd

                            If p.PairType = VSVGPairs.VSVGPairType.Range Then
                                c.compare_value = p.RangeStart
                                c.is_range = True
                                c.value = p.RangeStart
                                c.graphic = p.GetGraphic(p.RangeStart)
                                alist2.Add(c)
                            Else
                                c.compare_value = p.Value
                                c.is_range = False
                                c.value = p.Value
                                c.graphic = p.GetGraphic(p.Value)
                                alist2.Add(c)
                            End If
                            count += 1
                        Next
                        alist2.Sort(Function(x, y) x.compare_value.CompareTo(y.compare_value))
                        Return alist2
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Reached after an exception, or when an older device returns no pairs.
            Return New List(Of clsSort)
        End Function
        ''' <summary>
        ''' Unlike the two lookups below, this indexes the list from sort_vspairs by position. An
        ''' index outside the list throws, and the catch turns that into Nothing.
        ''' </summary>
        Public Shared Function get_vspair(pair_ref As Integer, index As Integer) As VSVGPairs.VSPair
            Try
                If GetDeviceByRef(pair_ref) Is Nothing Then Return Nothing

                Dim pairs = sort_vspairs(pair_ref)
                Return pairs(index)
            Catch ex As Exception

            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Scans the sorted list for the entry whose stored index equals the one given, so index
        ''' means position in the device's graphic collection, not in sorted order. Returns Nothing
        ''' when no entry has that index.
        ''' </summary>
        Public Shared Function get_sgpair(pair_ref As Integer, index As Integer) As HomeSeer.PluginSdk.Devices.StatusGraphic
            Try
                If GetDeviceByRef(pair_ref) Is Nothing Then Return Nothing

                Dim pairs As List(Of clsSort) = sort_vgpairs(pair_ref)
                For Each p In pairs
                    If p.index = index Then
                        Return p.sg
                    End If
                Next
            Catch ex As Exception

            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Same lookup as get_sgpair, but returns the VGPair that sort_vgpairs attached to the
        ''' entry.
        ''' </summary>
        Public Shared Function get_vgpair(pair_ref As Integer, index As Integer) As VSVGPairs.VGPair
            Try
                If Global_Utils.GetDeviceByRef(pair_ref) Is Nothing Then Return Nothing

                Dim pairs As List(Of clsSort) = functions.sort_vgpairs(pair_ref)
                For Each p In pairs
                    If p.index = index Then
                        Return p.vgp
                    End If
                Next
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

#End Region

#Region "Devices"
        ''' <summary>
        ''' Builds the device tree shown by location. It loops over every location2, then every
        ''' location, then every device in DeviceListSL, and keeps only root, standalone or
        ''' unset-relationship devices whose trimmed locations match. Each kept device gets its
        ''' associated devices as features, sorted by name.
        ''' </summary>
        Public Shared Function root_devices_by_location() As List(Of devicedesc)
            Dim alist As New List(Of devicedesc)
            Try
                Dim de As DeviceClass

                Dim LocationsList As New SortedList
                Dim LocationList2 As New SortedList
                Dim zonelist As SortedList = New SortedList
                SetLocationsList(LocationsList, LocationList2, zonelist, "any", False)
                ' Without location2 the list stays empty: one pass whose blank location2 matches every device.
                If Not bUseLocation2 Then LocationList2.Add("", "")

                For Each de2 As Object In LocationList2
                    Dim oDE As DictionaryEntry = CType(de2, DictionaryEntry)
                    ' Values are trimmed because the device locations they are compared with are
                    ' trimmed too.
                    Dim loc2 As String = oDE.Value.trim

                    For Each oDE1 As DictionaryEntry In LocationsList
                        Dim loc As String = oDE1.Value.trim

                        For Each de3 As Object In DeviceListSL
                            Dim de1 As DictionaryEntry = CType(de3, DictionaryEntry)
                            de = de1.Value
                            ' A blank device location matches the "Unknown" entry, so a device
                            ' with no HSLocation is listed under "Unknown". A blank loc2 matches
                            ' every device, which lets the pass added above cover all devices.
                            If (((de.HSLocation.Trim = loc) Or (de.HSLocation.Trim = "" And loc = "Unknown")) And (loc2 = "" Or (de.HSLocation2.Trim = loc2) Or (de.HSLocation2.Trim = "" And loc2 = "Unknown")) And (de.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Or de.HSRelationship = HomeSeerAPI.Enums.eRelationship.Standalone Or de.HSRelationship = HomeSeerAPI.Enums.eRelationship.Not_Set)) Then
                                Dim d As New devicedesc
                                Dim devpairs As VSVGPairs.VSPair() = CType(de, DeviceClass).VSPairs.GetControlPairs()
                                d.location = loc
                                d.location2 = loc2
                                d.ref = de.HSRef
                                d.relationship = de.HSRelationship
                                d.name = de.HSName
                                d.linked_device = de.HSLinkedDevice
                                d.version = de.Version
                                ' has_controls is set when the device has button scripts or at
                                ' least one control pair; otherwise it keeps its default.
                                If de.ButtonScriptsCount > 0 Then d.has_controls = True

                                If Not devpairs Is Nothing AndAlso devpairs.Count > 0 Then d.has_controls = True
                                ' Only control pairs are stored here, while child_devices stores
                                ' all pairs.
                                d.vspairs = devpairs

                                alist.Add(d)

                                If Not de.HSAssociatedDevices Is Nothing AndAlso de.HSAssociatedDevices.Count > 0 Then
                                    For Each ref2 As Integer In de.HSAssociatedDevices
                                        Dim d2 = GetDeviceByRef(ref2)
                                        If Not d2 Is Nothing Then
                                            Dim d1 As New devicedesc

                                            Dim devpairs2 As VSVGPairs.VSPair() = d2.VSPairs.GetControlPairs()
                                            If Not devpairs2 Is Nothing AndAlso devpairs2.Count > 0 Then d1.has_controls = True
                                            d1.vspairs = devpairs2

                                            ' Features keep their own locations rather than the
                                            ' loc and loc2 their root was matched under.
                                            d1.location = d2.HSLocation
                                            d1.location2 = d2.HSLocation2
                                            d1.ref = d2.HSRef
                                            d1.relationship = d2.HSRelationship
                                            d1.name = d2.HSName
                                            d1.linked_device = d2.HSLinkedDevice
                                            d1.version = d2.Version
                                            d.features.Add(d1)
                                        End If
                                    Next

                                    ' Features with a Nothing name sort first. Other names use
                                    ' String.CompareTo, which compares by the current culture.
                                    d.features.Sort(Function(x, y)
                                                        If x.name Is Nothing AndAlso y.name Is Nothing Then
                                                            Return 0
                                                        ElseIf x.name Is Nothing Then
                                                            Return -1
                                                        ElseIf y.name Is Nothing Then
                                                            Return 1
                                                        Else
                                                            Return x.name.CompareTo(y.name)
                                                        End If
                                                    End Function)
                                End If
                            End If
                        Next
                    Next
                Next
                Return alist
            Catch ex As Exception
                Console.WriteLine("Error building device list in root_devices_by_location: " & ex.Message)
            End Try
            Return alist
        End Function
        ''' <summary>
        ''' Returns a device's features as devicedesc entries ordered by display_index, with
        ''' optional filters and an optional root entry. A child ref is first moved to its parent. A
        ''' non-numeric ref throws in Convert.ToInt32 and, through the outer catch, gives an empty
        ''' list.
        ''' </summary>
        Public Shared Function child_devices(ref As String, Optional with_controls_only As Boolean = False, Optional include_standalone As Boolean = False, Optional include_root_if_has_controls As Boolean = False, Optional include_root_if_has_values As Boolean = False, Optional always_include_root As Boolean = False) As List(Of devicedesc)
            Dim alist As New List(Of devicedesc)
            Try
                Dim de As DeviceClass

                de = GetDeviceByRef(Convert.ToInt32(ref))
                If de Is Nothing Then Return alist

                ' For a child device, the first associated device is taken as its parent, and the
                ' rest of the method works on that parent.
                If de.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then de = GetDeviceByRef(de.HSAssociatedDevices()(0))
                If de Is Nothing Then Return alist

                ' The standalone branch runs only when the associated list exists, is empty and
                ' include_standalone is set. A standalone device without that flag falls to the
                ' Else branch, where the loop adds nothing and only the root options can add it.
                If Not de.HSAssociatedDevices Is Nothing AndAlso de.HSAssociatedDevices.Count = 0 AndAlso include_standalone Then
                    Dim hasctrl As Boolean = True


                    ' with_controls_only keeps the device only when CAPIGetAllControls returns at
                    ' least one control.
                    If with_controls_only Then
                        Dim children As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(de, True)
                        If children Is Nothing Then hasctrl = False
                        If children.Count = 0 Then hasctrl = False
                    End If
                    If hasctrl Then
                        Dim d As New devicedesc
                        d.location = de.HSLocation
                        d.location2 = de.HSLocation2
                        d.ref = de.HSRef
                        d.relationship = de.HSRelationship
                        d.name = de.HSName
                        d.linked_device = de.HSLinkedDevice
                        ' Unlike the feature entries below, the standalone entry also carries
                        ' linked_device.
                        d.vspairs = de.VSPairs.GetAllPairs()
                        d.vgpairs = de.VGPairs.GetAllPairs()
                        d.display_index = de.DisplayIndex
                        alist.Add(d)
                    End If
                Else


                    For Each de1 As Integer In de.HSAssociatedDevices
                        Dim de_2 As DeviceClass = GetDeviceByRef(de1)
                        If Not de_2 Is Nothing Then

                            ' Features with no CAPI controls are skipped when with_controls_only
                            ' is set.
                            If with_controls_only Then
                                Dim children As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(de_2, True)
                                If children Is Nothing Then Continue For
                                If children.Count = 0 Then Continue For
                            End If

                            Dim d As New devicedesc
                            d.location = de_2.HSLocation
                            d.location2 = de_2.HSLocation2
                            d.ref = de_2.HSRef
                            d.relationship = de_2.HSRelationship
                            d.name = de_2.HSName
                            d.vspairs = de_2.VSPairs.GetAllPairs()
                            d.vgpairs = de_2.VGPairs.GetAllPairs()
                            d.display_index = de_2.DisplayIndex
                            alist.Add(d)
                        End If
                    Next

                    ' The flags are checked in the order always, controls, values, and only the
                    ' first one set is tested. Example: with include_root_if_has_controls and
                    ' include_root_if_has_values both True, a root with values but no controls is
                    ' not added, because the values test is never reached.
                    If always_include_root Or include_root_if_has_controls Or include_root_if_has_values Then
                        Dim add_root As Boolean = False
                        'first see if we add the root device
                        If always_include_root = True Then
                            add_root = True
                        ElseIf include_root_if_has_controls Then
                            Dim children As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(de, True)
                            If Not children Is Nothing Then
                                If children.Count > 0 Then
                                    add_root = True
                                End If
                            End If
                        ElseIf include_root_if_has_values Then
                            ' Counts status pairs plus graphic pairs, so a root with either one is
                            ' added.
                            If de.VSPairs.CountStatus + de.VGPairs.Count > 0 Then add_root = True
                        End If
                        If add_root Then
                            Dim d As New devicedesc
                            d.location = de.HSLocation
                            d.location2 = de.HSLocation2
                            d.ref = de.HSRef
                            d.relationship = de.HSRelationship
                            d.name = de.HSName
                            d.vspairs = de.VSPairs.GetAllPairs()
                            d.vgpairs = de.VGPairs.GetAllPairs()
                            d.display_index = de.DisplayIndex
                            alist.Add(d)
                        End If
                    End If

                End If

                'order
                Try
                    ' OrderBy is stable, so features and the root with equal display_index keep
                    ' the order they were added in. If ordering fails, the unordered list is
                    ' returned.
                    Dim olist = alist.OrderBy(Function(e) e.display_index)
                    Return olist.ToList
                Catch ex As Exception
                    Console.WriteLine("Error ordering features in child_devices: " & ex.Message)
                End Try
                Return alist
            Catch ex As Exception
                Console.WriteLine("Error in child_devices: " & ex.Message)
            End Try
            Return alist
        End Function

        ''' <summary>
        ''' Gives one NameValue per EControlUse member: Name is the member name and Value its
        ''' integer as text. Enum.GetValues lists the members in order of their numeric value.
        ''' </summary>
        Public Shared Function control_use_values() As List(Of NameValue)
            Dim list As New List(Of NameValue)
            Try
                For Each value As HomeSeer.PluginSdk.Devices.Controls.EControlUse In [Enum].GetValues(GetType(HomeSeer.PluginSdk.Devices.Controls.EControlUse))
                    Dim list1 As New NameValue
                    list1.Name = value.ToString
                    list1.Value = CStr(CInt(value))
                    list.Add(list1)
                Next
            Catch ex As Exception

            End Try
            Return list
        End Function
        ''' <summary>
        ''' Converting an integer to the enum never fails; a number with no matching member comes
        ''' back from ToString as the number itself.
        ''' </summary>
        Public Shared Function control_use_string(value As Integer) As String
            Try
                Dim use As New HomeSeer.PluginSdk.Devices.Controls.EControlUse
                use = CType(value, HomeSeer.PluginSdk.Devices.Controls.EControlUse)
                Return use.ToString
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Gives the web path of the device's current status image, stripping any query string and
        ''' falling back to nostatus.gif when the path is blank or the file is not under gExePath's
        ''' html folder. Example: "/images/a.png?x=1" is checked and returned as "/images/a.png".
        ''' Returns Nothing for a missing device or an error.
        ''' </summary>
        Public Shared Function status_image_file(sref As String) As String
            Try


                Dim device As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))
                If Not device Is Nothing Then

                    Dim statuspair = CAPICode.CAPIGetStatus(device.HSRef)
                    Dim statusImage = statuspair.ImageFile
                    If statusImage = "" Then
                        statusImage = "/images/HomeSeer/status/nostatus.gif"
                    End If
                    If statusImage.Contains("?") Then
                        statusImage = statusImage.Substring(0, statusImage.IndexOf("?"))
                    End If
                    ' The file check uses the path with the query removed; without that step a
                    ' path with a query string would never be found on disk.
                    If Not File.Exists(FixPath(gExePath & "\html\" & statusImage)) Then
                        statusImage = "/images/HomeSeer/status/nostatus.gif"
                    End If
                    Return statusImage
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Wraps the status image in a square img tag of the given size. Unlike status_image_file,
        ''' it keeps any query string and does not check that the file exists; a missing device
        ''' gives "".
        ''' </summary>
        Public Shared Function status_image(sref As String, size As Integer) As String
            Dim str As String
            Try


                Dim device As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))
                If Not device Is Nothing Then

                    Dim statuspair = CAPICode.CAPIGetStatus(device.HSRef)
                    Dim statusImage = statuspair.ImageFile
                    If statusImage = "" Then
                        statusImage = "/images/HomeSeer/status/nostatus.gif"
                    End If
                    str = "<img src='" & statusImage & "' width='" & size.ToString & "' height='" & size.ToString & "'>"
                    Return str
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Returns the plain Status text, never the HTML form, or "" for a missing device or a bad
        ''' ref.
        ''' </summary>
        Public Shared Function status_text_no_html(sref As String) As String
            Dim sb As System.Text.StringBuilder
            Try
                Dim device As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))
                sb = New System.Text.StringBuilder
                If Not device Is Nothing Then

                    Dim statuspair = CAPICode.CAPIGetStatus(device.HSRef)
                    Return statuspair.Status

                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Prefers StatusHTML and falls back to Status when the HTML is empty. A missing device
        ''' gives Nothing here, not "".
        ''' </summary>
        Public Shared Function status_text(sref As String) As String
            Dim sb As System.Text.StringBuilder
            Try
                Dim device As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))
                sb = New System.Text.StringBuilder
                If Not device Is Nothing Then

                    Dim statuspair = CAPICode.CAPIGetStatus(device.HSRef)
                    Dim statusText = statuspair.Status
                    If statuspair.StatusHTML <> "" Then
                        Return statuspair.StatusHTML
                    Else
                        Return statuspair.Status
                    End If
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' A missing device makes HSAddress throw on Nothing; the catch turns that into "".
        ''' </summary>
        Public Shared Function device_address(ref As Integer) As String
            Try
                Return GetDeviceByRef(ref).HSAddress
            Catch ex As Exception

            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Returns the voice command only when the AUTO_VOICE_COMMAND flag is set, using the device
        ''' name when the command is blank. Otherwise it returns "".
        ''' </summary>
        Public Shared Function device_enabled_for_voice(sref As String) As String
            Try
                Dim device As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))
                If Not device Is Nothing Then
                    If device.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND) Then
                        Dim vc As String = device.HSVoiceCommand
                        If vc = "" Then vc = device.HSName
                        Return vc
                    End If
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Returns the device's own last change formatted by FormatDate, or "" if the device is
        ''' missing.
        ''' </summary>
        Public Shared Function last_change(sref As String) As String
            Dim lc = ""
            Try
                Dim device As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))
                If Not device Is Nothing Then
                    lc = FormatDate(device.HSLast_Change, True)
                End If
            Catch ex As Exception

            End Try
            Return lc
        End Function

        ''' <summary>
        ''' Returns the latest HSLast_Change among the device's associated devices; the device's own
        ''' time is not considered. Example: features changed at 10:00 and 10:05 give 10:05.
        ''' </summary>
        Public Shared Function last_change_root(sref As String) As String
            Dim lc = ""
            Dim maxdatetime As DateTime = DateTime.MinValue
            Try
                Dim device As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))
                If Not device Is Nothing Then
                    For Each ref In device.HSAssociatedDevices
                        Dim dev2 As DeviceClass = GetDeviceByRef(ref)
                        If Not dev2 Is Nothing Then
                            If dev2.HSLast_Change > maxdatetime Then
                                maxdatetime = dev2.HSLast_Change
                            End If
                        End If
                    Next
                    ' MinValue means no associated device was found or none had a later time, so
                    ' "" is returned instead of a formatted MinValue.
                    If maxdatetime <> DateTime.MinValue Then
                        Return FormatDate(maxdatetime, True)
                    End If

                End If
            Catch ex As Exception

            End Try
            Return lc
        End Function
#End Region

    End Class
End Module
