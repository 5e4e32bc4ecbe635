' Helpers that the device list and filter pages use to read per-user filter selections, hand out
' session numbers, group devices by their two location levels, and pick a device's primary
' feature. The device list for a session is built in devices, sorted there, and cached on the
' SessionItem in SessionsList under current_session. device_by_ref and feature_by_device then
' search that cached list, so they only find entries after devices has run for the same session.
' AddDeviceToChangeQueue pushes a device ref to every open session, and NewSession issues the
' numbers those sessions are keyed by.
Imports System.Web
Imports System.Threading
Imports HomeSeerAPI
Imports System.Collections.Concurrent

Partial Module Global_UtilsHS4

    Partial Public Class functions

        ''' <summary>
        ''' Returns only the location2 names that SetLocationsList fills into the second sorted
        ''' list, in that list's key order. The other two lists are filled but not used here.
        ''' </summary>
        Public Shared Function locations2() As String()
            Try
                'column 2
                Dim loc1 As New SortedList
                Dim loc2 As New SortedList
                Dim loc3 As New SortedList
                Global_Utils.SetLocationsList(loc1, loc2, loc3, state.UserName, False)
                ' With an empty list Count - 1 is -1, and an array declared with upper bound -1
                ' has zero length, so CopyTo still succeeds and an empty array is returned.
                Dim s2(loc2.Count - 1) As String
                loc2.Values.CopyTo(s2, 0)
                Return s2

            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' The filter getters below read the current user's entry in FiltersList and return a new
        ''' empty list when the lookup throws, for example when the user has no entry yet.
        ''' </summary>
        Public Shared Function selected_location2() As List(Of String)
            Try
                Return FiltersList(user).selected_location2
            Catch ex As Exception
            End Try
            Return New List(Of String)
        End Function

        Public Shared Function selected_location() As List(Of String)
            Try
                Return FiltersList(user).selected_location
            Catch ex As Exception
            End Try
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Reads the feature count that devices stored on the session; when the session is missing
        ''' the exception is swallowed and the Integer default of 0 comes back.
        ''' </summary>
        Public Shared Function total_devices_features(session As Integer) As Integer
            Try
                Return SessionsList(session).TotalDevicesFeatures
            Catch ex As Exception
            End Try
        End Function

        Public Shared Function selected_category() As List(Of String)
            Try
                Return FiltersList(user).selected_category
            Catch ex As Exception
            End Try
            Return New List(Of String)
        End Function

        Public Shared Function selected_filter() As List(Of String)
            Try
                Return FiltersList(user).selected_filter
            Catch ex As Exception
            End Try
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Encodes text as UTF-8 for use in a URL, so a space becomes "+" and characters outside
        ''' ASCII become percent-escaped bytes.
        ''' </summary>
        Public Shared Function urlencode(txt As String) As String
            Try
                Return HttpUtility.UrlEncode(txt, System.Text.Encoding.UTF8)
            Catch ex As Exception

            End Try
        End Function


        ''' <summary>
        ''' Reads the session's flag, giving the Boolean default False when the session lookup
        ''' throws.
        ''' </summary>
        Public Shared Function bulk_edit_enabled(session As Integer) As Boolean
            Try
                Return SessionsList(session).bulk_edit_enabled
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Getter falls back to 0 when the user has no filter entry. The setter has no such check,
        ''' so it expects FiltersList to already hold an entry for user.
        ''' </summary>
        Public Shared Property sort_mode_current As Integer
            Get
                Try
                    If FiltersList.ContainsKey(user) Then Return FiltersList(user).SortDevices
                Catch ex As Exception
                End Try
                Return 0
            End Get
            Set(value As Integer)
                ' The integer is cast to sort_mode without range checking, so any integer is
                ' stored as-is.
                FiltersList(user).SortDevices = CType(value, sort_mode)
            End Set
        End Property

        Public Shared Property active_search_string As String
            Get
                Return mvarSearchString
            End Get
            Set(value As String)
                ' Leading and trailing whitespace is removed before storing, so "  lamp " and
                ' "lamp" become the same search.
                mvarSearchString = value.Trim
            End Set
        End Property

        Private Shared _refid As String

        Public Shared Property refid As String
            Get
                Return _refid
            End Get
            Set(value As String)
                _refid = value
            End Set
        End Property

        Private Shared _plugin_html As String

        Public Shared Property plugin_html As String
            Get
                Return _plugin_html
            End Get
            Set(value As String)
                _plugin_html = value
            End Set
        End Property

        Private Shared _plugwrapper_pluginid As String

        Public Shared Property plugwrapper_pluginid As String
            Get
                Return _plugwrapper_pluginid
            End Get
            Set(value As String)
                _plugwrapper_pluginid = value
            End Set
        End Property

        ''' <summary>
        ''' Queues a changed device ref on every session in SessionsList. The Contains check keeps
        ''' each ref at most once per queue, so several changes to one device before a session
        ''' drains its queue leave one entry.
        ''' </summary>
        Public Shared Sub AddDeviceToChangeQueue(ref As Integer)
            Try
                For Each item In SessionsList
                    If Not item.Value.ChangeQueue.Contains(ref) Then
                        item.Value.ChangeQueue.Enqueue(ref)
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Guards the read, increment and save in NewSession so two callers in this process cannot
        ''' get the same number.
        ''' </summary>
        Private Shared ReadOnly _session_lock As New Object

        ''' <summary>
        ''' Issues the next session number from the persisted last_session setting. A stored "250"
        ''' becomes 251, which is saved and returned; a value that fails to convert is treated as
        ''' 100, so 101 is issued.
        ''' </summary>
        Public Shared Function NewSession() As Integer
            SyncLock _session_lock
            ' The last argument is the default used when the setting is absent.
            Dim s As String = Global_Utils.GetConfigSetting("", "Settings", "last_session", 100)
            Try
                _session = Convert.ToInt32(s)
            Catch ex As Exception
                _session = 100
            End Try
            _session += 1
            ' The new number is saved before it is returned, so the counter keeps going across
            ' restarts instead of reissuing numbers.
            Global_Utils.SaveConfigSetting("", "Settings", "last_session", _session.ToString, False, "")
            Return _session
            End SyncLock
        End Function


#Region "Device List Filter Stuff"
        ''' <summary>
        ''' Groups devices into a two-level tree keyed first by location2 and then by location, with
        ''' a list of device_item at each leaf. SortedDictionary keeps both levels in key order. On
        ''' an error the message goes to the console and whatever was built so far is returned.
        ''' </summary>
        Public Shared Function devices_with_locations() As SortedDictionary(Of String, SortedDictionary(Of String, List(Of functions.device_item)))
            Dim x As New SortedDictionary(Of String, SortedDictionary(Of String, List(Of functions.device_item)))
            Try

                Dim temp_root_list As New List(Of Integer)

                For Each kvp As DictionaryEntry In Global_Lists.DeviceListSync

                    Dim oDev As Classes.DeviceClass = kvp.Value

                    ' Entries with no device object are skipped rather than added.
                    If oDev Is Nothing Then Continue For

                    Dim l2 As String = ""
                    Dim l1 As String = ""
                    Dim add_it As Boolean = False
                    Dim i As New device_item
                    ' Parent roots carry their features as children. Child devices fall into the
                    ' empty branch and are not added on their own, because they already appear
                    ' under their parent. Standalone and Not_Set devices are added without
                    ' children.
                    If oDev.HSRelationship = Enums.eRelationship.Parent_Root Then
                        'add root
                        i.ref = oDev.HSRef
                        i.name = oDev.HSName


                        ' Each associated ref is looked up again, and refs that no longer resolve
                        ' to a device are dropped.
                        If oDev.HSAssociatedDevices IsNot Nothing AndAlso oDev.HSAssociatedDevices.Count > 0 Then

                            For Each child_ref As Integer In oDev.HSAssociatedDevices
                                Dim dc As Classes.DeviceClass = Global_Utils.GetDeviceByRef(child_ref)
                                If dc Is Nothing Then Continue For

                                Dim i2 As New device_item
                                i2.ref = dc.HSRef
                                i2.name = dc.HSName

                                i.children.Add(i2)
                            Next
                        End If

                        l2 = oDev.HSLocation2
                        ' An empty location is filed under "Blank", so a device with location2 ""
                        ' and location "Kitchen" lands in x("Blank")("Kitchen").
                        If l2 = "" Then l2 = "Blank"
                        l1 = oDev.HSLocation
                        If l1 = "" Then l1 = "Blank"

                        add_it = True
                    ElseIf oDev.HSRelationship = Enums.eRelationship.Child Then

                    ElseIf oDev.HSRelationship = Enums.eRelationship.Standalone Or oDev.HSRelationship = Enums.eRelationship.Not_Set Then
                        'add root
                        i.ref = oDev.HSRef
                        i.name = oDev.HSName

                        l2 = oDev.HSLocation2
                        If l2 = "" Then l2 = "Blank"
                        l1 = oDev.HSLocation
                        If l1 = "" Then l1 = "Blank"
                        add_it = True
                    Else
                        ' Relationship values other than the three handled above are gathered here
                        ' and are not placed into the tree.
                        temp_root_list.Add(oDev.HSRef)

                    End If

                    ' The tree is filled lazily: a location2 bucket and a location sub-bucket are
                    ' created only when the first device needs them, and later devices are
                    ' appended to the existing list.
                    If add_it Then
                        If x.ContainsKey(l2) Then
                            'exists, see if device already there first
                            If x(l2).ContainsKey(l1) Then
                                'exists
                                x(l2)(l1).Add(i)
                            Else
                                'create new
                                Dim l1c As New SortedDictionary(Of String, List(Of functions.device_item))

                                'add device
                                x(l2).Add(l1, New List(Of functions.device_item) From {
                                    i
                                })
                            End If
                        Else
                            'add 
                            Dim l1c As New SortedDictionary(Of String, List(Of functions.device_item))
                            Dim l2c As New List(Of functions.device_item)

                            'add device
                            l2c.Add(i)

                            l1c.Add(l1, l2c)
                            x.Add(l2, l1c)
                        End If
                    End If
                Next

            Catch ex As Exception
                Console.WriteLine("Error in devices_with_locations: " & ex.Message)
            End Try
            Return x
        End Function
#End Region

        ''' <summary>
        ''' Rebuilds the device list for current_session, caches it on the session's SessionItem,
        ''' records the feature total and sort mode, and sorts it. The returned list is the same
        ''' object stored in session_object.Devices, so the sort affects both. If anything throws,
        ''' including a missing filter entry for user, an empty list is returned.
        ''' </summary>
        Public Shared Function devices(sort As Integer, do_primary As Boolean) As List(Of device)
            Dim total_features As Integer
            Try
                Dim session_object As SessionItem = Nothing
                Dim temp As List(Of device)

                'see if the list exists
                If SessionsList.TryGetValue(current_session, session_object) Then
                    'exists

                    temp = BuildDeviceList(state, True, current_session, do_primary, total_features)
                    ' LastAccessed is refreshed on every rebuild, whether the session existed
                    ' already or is new.
                    session_object.LastAccessed = Date.Now
                    session_object.Devices = temp

                Else
                    'add it
                    session_object = New SessionItem
                    session_object.LastAccessed = Date.Now

                    ' The session is registered before the build runs, so it is already present in
                    ' SessionsList when BuildDeviceList is called with current_session.
                    SessionsList.TryAdd(current_session, session_object)
                    temp = BuildDeviceList(state, True, current_session, do_primary, total_features)
                    session_object.Devices = temp
                End If

                ' Stores the total that came back in total_features so total_devices_features can
                ' report it without rebuilding.
                SessionsList(current_session).TotalDevicesFeatures = total_features
                ' Records the chosen sort so sort_mode_current reflects it on later requests.
                FiltersList(user).SortDevices = sort

                Select Case sort

                    Case sort_mode.name_ascending
                        ' Each comparator first pushes devices whose filter_match_root is False to
                        ' the end. Among matches, a Nothing key sorts first, then names compare
                        ' with String.CompareTo. Rows "b" (match), "a" (no match) and "c" (match)
                        ' ascending give "b", "c", "a".
                        session_object.Devices.Sort(Function(x As device, y As device)
                                                        If Not x.filter_match_root AndAlso Not y.filter_match_root Then
                                                            Return 0
                                                        ElseIf Not x.filter_match_root Then
                                                            Return 1
                                                        ElseIf Not y.filter_match_root Then
                                                            Return -1
                                                        ElseIf x.name Is Nothing AndAlso y.name Is Nothing Then
                                                            Return 0
                                                        ElseIf x.name Is Nothing Then
                                                            Return -1
                                                        ElseIf y.name Is Nothing Then
                                                            Return 1
                                                        Else
                                                            Return x.name.CompareTo(y.name)
                                                        End If
                                                    End Function)

                    Case sort_mode.name_descending
                        session_object.Devices.Sort(Function(x As device, y As device)
                                                        If Not x.filter_match_root AndAlso Not y.filter_match_root Then
                                                            Return 0
                                                        ElseIf Not x.filter_match_root Then
                                                            Return 1
                                                        ElseIf Not y.filter_match_root Then
                                                            Return -1
                                                        ElseIf x.name Is Nothing AndAlso y.name Is Nothing Then
                                                            Return 0
                                                        ElseIf x.name Is Nothing Then
                                                            Return -1
                                                        ElseIf y.name Is Nothing Then
                                                            Return 1
                                                        Else
                                                            ' Descending swaps the operands of CompareTo only;
                                                            ' the match and Nothing rules stay as in the
                                                            ' ascending case.
                                                            Return y.name.CompareTo(x.name)
                                                        End If
                                                    End Function)

                    Case sort_mode.location2_ascending
                        session_object.Devices.Sort(Function(x As device, y As device)
                                                        If Not x.filter_match_root AndAlso Not y.filter_match_root Then
                                                            Return 0
                                                        ElseIf Not x.filter_match_root Then
                                                            Return 1
                                                        ElseIf Not y.filter_match_root Then
                                                            Return -1
                                                        ElseIf x.location2 Is Nothing AndAlso y.location2 Is Nothing Then
                                                            Return 0
                                                        ElseIf x.location2 Is Nothing Then
                                                            Return -1
                                                        ElseIf y.location2 Is Nothing Then
                                                            Return 1
                                                        Else
                                                            Return x.location2.CompareTo(y.location2)
                                                        End If
                                                    End Function)

                    Case sort_mode.location2_descending
                        session_object.Devices.Sort(Function(x As device, y As device)
                                                        If Not x.filter_match_root AndAlso Not y.filter_match_root Then
                                                            Return 0
                                                        ElseIf Not x.filter_match_root Then
                                                            Return 1
                                                        ElseIf Not y.filter_match_root Then
                                                            Return -1
                                                        ElseIf x.location2 Is Nothing AndAlso y.location2 Is Nothing Then
                                                            Return 0
                                                        ElseIf x.location2 Is Nothing Then
                                                            Return -1
                                                        ElseIf y.location2 Is Nothing Then
                                                            Return 1
                                                        Else
                                                            Return y.location2.CompareTo(x.location2)
                                                        End If
                                                    End Function)

                    Case sort_mode.location_ascending
                        session_object.Devices.Sort(Function(x As device, y As device)
                                                        If Not x.filter_match_root AndAlso Not y.filter_match_root Then
                                                            Return 0
                                                        ElseIf Not x.filter_match_root Then
                                                            Return 1
                                                        ElseIf Not y.filter_match_root Then
                                                            Return -1
                                                        ElseIf x.location Is Nothing AndAlso y.location Is Nothing Then
                                                            Return 0
                                                        ElseIf x.location Is Nothing Then
                                                            Return -1
                                                        ElseIf y.location Is Nothing Then
                                                            Return 1
                                                        Else
                                                            Return x.location.CompareTo(y.location)
                                                        End If
                                                    End Function)

                    Case sort_mode.location_descending
                        session_object.Devices.Sort(Function(x As device, y As device)
                                                        If Not x.filter_match_root AndAlso Not y.filter_match_root Then
                                                            Return 0
                                                        ElseIf Not x.filter_match_root Then
                                                            Return 1
                                                        ElseIf Not y.filter_match_root Then
                                                            Return -1
                                                        ElseIf x.location Is Nothing AndAlso y.location Is Nothing Then
                                                            Return 0
                                                        ElseIf x.location Is Nothing Then
                                                            Return -1
                                                        ElseIf y.location Is Nothing Then
                                                            Return 1
                                                        Else
                                                            Return y.location.CompareTo(x.location)
                                                        End If
                                                    End Function)

                    ' The last-change sorts compare last_change alone and ignore
                    ' filter_match_root, so non-matching devices are mixed in by date.
                    Case sort_mode.root_last_change_asc
                        session_object.Devices.Sort(Function(x As device, y As device) x.last_change.CompareTo(y.last_change))

                    Case sort_mode.root_last_change_desc
                        session_object.Devices.Sort(Function(x As device, y As device) y.last_change.CompareTo(x.last_change))

                End Select
                Return temp
            Catch
            End Try
            Return New List(Of device)
        End Function


        Public Shared Function device_by_ref(ref As String) As device
            Try
                Dim s As Integer = Convert.ToInt32(ref)

                ' Linear search of the list cached by devices for current_session; it returns
                ' Nothing when ref is not numeric, the session has no list, or no root has that
                ' ref.
                For Each item As device In SessionsList(current_session).Devices
                    If item.ref = s Then Return item
                Next
            Catch
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Finds a feature under a root device in the cached list. When the device exists but has
        ''' no child with child_ref, a child built from the root's own ref, name and locations is
        ''' returned, so a root without features can stand in as its own feature.
        ''' </summary>
        Public Shared Function feature_by_device(device_ref As String, child_ref As String) As child
            Dim oDevice As device = Nothing

            oDevice = device_by_ref(device_ref)

            Try
                If oDevice IsNot Nothing Then
                    Dim s As Integer = Convert.ToInt32(child_ref)

                    For Each item As child In oDevice.children
                        If item.ref = s Then Return item
                    Next
                End If


            Catch

            End Try
            If oDevice Is Nothing Then Return Nothing
            Return New child With {
                .ref = oDevice.ref,
            .name = oDevice.name,
            .location = oDevice.location,
            .location2 = oDevice.location2,
            .filter_match_child = oDevice.filter_match_root
        }
        End Function


        ''' <summary>
        ''' Picks the feature ref that best represents a device, trying candidates in order: the
        ''' root when it has controls, a child of one specific type, a child with on/off or color
        ''' controls, a notification, lock, motion or security child with status pairs, then
        ''' fallbacks. A result of 0 means no feature was chosen.
        ''' </summary>
        Public Shared Function FindBestPrimaryFeature(source_ref As Integer) As Integer
            Dim control_child As Integer
            Dim first_child As Integer
            Try
                'have a feature determine between addor alert.,
                Dim d As Classes.DeviceClass = Global_Utils.GetDeviceByRef(source_ref)
                ' Missing devices, devices with the thermostat API, and devices with Device_Type 8
                ' all return 0.
                If d Is Nothing Then Return 0
                If d.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Or d.HSDeviceType.Device_Type = 8 Then
                    Return 0
                End If

                Dim controls_raw As List(Of CAPI.CAPIControl)

                ' Only parent roots with at least one associated device run the child search;
                ' other devices go straight to the fallback checks.
                If d.HSAssociatedDevices IsNot Nothing AndAlso d.HSAssociatedDevices.Count > 0 And d.HSRelationship = Enums.eRelationship.Parent_Root Then

                    '6-1-2018 Changed for AV Devices
                    controls_raw = CAPICode.CAPIGetAllControls(d.HSRef, True)
                    ' Controls on the root win over anything its children offer.
                    If controls_raw.Count > 0 Then Return d.HSRef

                    For Each cref As Integer In d.HSAssociatedDevices
                        Dim check As Classes.DeviceClass = Global_Utils.GetDeviceByRef(cref)
                        If check Is Nothing Then Continue For

                        ' Hidden children are skipped only while gHideDevices is set.
                        If check.dvMISC_Check(Enums.dvMISC.HIDDEN) And Global_Vars.gHideDevices Then
                            Continue For
                        End If

                        ' Remembers the first visible child that resolves, used later as a
                        ' fallback.
                        If first_child = 0 Then first_child = cref

                        ' A child with this exact API, type and subtype combination is returned at
                        ' once, ahead of children scanned later.
                        If (CInt(check.HSDeviceType.Device_API) = 513 And check.HSDeviceType.Device_Type = 32 And check.HSDeviceType.Device_SubType = 14) Then
                            Return check.HSRef
                        End If

                        controls_raw = CAPICode.CAPIGetAllControls(check.HSRef, True)
                        If controls_raw.Count > 0 Then

                            For Each cd As CAPI.CAPIControl In controls_raw
                                ' A child is returned as soon as one of its controls has On or Off
                                ' use, color control use, or an "on" or "off" label in any letter
                                ' case.
                                If cd.ControlUse = ePairControlUse._On Or cd.ControlUse = ePairControlUse._Off Then
                                    Return check.HSRef
                                End If
                                If cd.ControlUse = ePairControlUse._ColorControl Then
                                    Return check.HSRef
                                End If
                                If cd.Label.ToLower = "on" Or cd.Label.ToLower = "off" Then
                                    Return check.HSRef
                                End If
                            Next


                            ' A child whose controls match none of those tests is kept as a
                            ' fallback; when several qualify, the last one scanned is kept.
                            control_child = check.HSRef

                        End If
                    Next

                    ' Second pass over the same visible children looks for status-type devices by
                    ' a case-insensitive match on their type string.
                    For Each cref As Integer In d.HSAssociatedDevices
                        Dim check As Classes.DeviceClass = Global_Utils.GetDeviceByRef(cref)
                        If check Is Nothing Then Continue For

                        If check.dvMISC_Check(Enums.dvMISC.HIDDEN) And Global_Vars.gHideDevices Then
                            Continue For
                        End If

                        ' A matching child is returned only if it has at least one status pair,
                        ' and it then beats any fallback control child kept in the first pass.
                        If check.HSDevice_Type_String.ToLower.Contains("notification") Or
                            check.HSDevice_Type_String.ToLower.Contains("door lock") Or
                            check.HSDevice_Type_String.ToLower.Contains("motion sensor") Or
                            check.HSDevice_Type_String.ToLower.Contains("home security") Then

                            Dim pairs As VSVGPairs.VSPair() = check.VSPairs.GetStatusPairs()
                            If Not pairs Is Nothing AndAlso pairs.Count > 0 Then
                                Return check.HSRef
                            End If
                        End If
                    Next
                End If

                ' Without a control child, devices with Version below 4 are checked on the root
                ' itself for controls or status pairs.
                If control_child = 0 Then

                    If d.Version < 4 Then
                        'v4, controls should be on root device
                        'hmm, not sure v3 plugins have controls on the root yet

                        controls_raw = CAPICode.CAPIGetAllControls(d.HSRef, True)

                        Dim pairs As VSVGPairs.VSPair() = d.VSPairs.GetStatusPairs()
                        If ((controls_raw IsNot Nothing AndAlso controls_raw.Count > 0) Or (pairs IsNot Nothing AndAlso pairs.Count > 0)) Then
                            Return d.HSRef
                        End If

                        ' An older device with no visible child returns its own ref.
                        If first_child = 0 Then Return d.HSRef  'I don't think this is right
                    End If

                    ' Otherwise the first visible child is returned, which is 0 when no child
                    ' resolved.
                    Return first_child
                End If
                ' A fallback control child from the first pass is returned only when nothing above
                ' returned earlier.
                Return control_child

            Catch ex As Exception

            End Try
            Return 0

        End Function


        ''' <summary>
        ''' Converts the ref string and looks the device up directly, not through the session cache;
        ''' a non-numeric ref returns Nothing.
        ''' </summary>
        Public Shared Function deviceclass_by_ref(ref As String) As Classes.DeviceClass
            Try
                Dim s As Integer = Convert.ToInt32(ref)

                Return Global_Utils.GetDeviceByRef(s)

            Catch
            End Try
            Return Nothing
        End Function

        Public Shared Function device_priority_order(ref As String) As String
            Try
                Dim s As Integer = Convert.ToInt32(ref)

                ' A missing device throws here, and that case, like a non-numeric ref, is caught
                ' and gives "".
                Return Global_Utils.GetDeviceByRef(s).DisplayIndex.ToString()

            Catch
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Holds the last number NewSession issued; it is only read and written inside
        ''' _session_lock.
        ''' </summary>
        Private Shared _session As Integer

        ''' <summary>
        ''' Shared by every caller in the process; devices, device_by_ref and feature_by_device all
        ''' key SessionsList by this field, so it must be set before they are called.
        ''' </summary>
        Public Shared current_session As Integer

    End Class

End Module
