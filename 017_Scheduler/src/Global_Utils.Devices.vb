Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports System.Reflection
Imports Scheduler.Classes

''' <summary>
''' The device helpers that the Z-Wave code, the device and event pages and the command queue call
''' with a house code and a device code (the device's code is the house code followed by the unit
''' code, "Q12"), and the small lists and sorts they share. Each hands on to the device list
''' (Global_Lists.DeviceListSync) and to the helpers that take a DeviceClass or a reference.
''' </summary>
Partial Module Global_Utils

#Region "Device status"
    ' The status codes of the callers (the command codes of ExecWork): 0 all units off, 1 all
    ' lights on, 2 on, 3 off, 4 dim, 5 bright, 6 all lights off, 7 extended code, 17 unknown, 19
    ' value set.
    Private Const STATUS_ALL_UNITS_OFF As Integer = 0
    Private Const STATUS_ALL_LIGHTS_ON As Integer = 1
    Private Const STATUS_ON As Integer = 2
    Private Const STATUS_OFF As Integer = 3
    Private Const STATUS_DIM As Integer = 4
    Private Const STATUS_BRIGHT As Integer = 5
    Private Const STATUS_ALL_LIGHTS_OFF As Integer = 6
    Private Const STATUS_EXTENDED As Integer = 7
    Private Const STATUS_VALUE_SET As Integer = 19
    ''' <summary>
    ''' The extended code that presets a dim level (ExecCommand sends it with the level on a 0-63
    ''' scale).
    ''' </summary>
    Private Const EXTENDED_PRESET_DIM As Integer = 49

    ''' <summary>
    ''' The device whose code is house code and unit code ("Q" and "12" find the device "Q12").
    ''' </summary>
    Public Function GetDV(ByVal hc As String, ByVal dc As String) As DeviceClass
        If hc Is Nothing Then hc = ""
        If dc Is Nothing Then dc = ""
        Return GetDeviceByCode(hc.Trim & dc.Trim)
    End Function

    ''' <summary>
    ''' Sets a device's status and value by its codes, as a command to it or a report from it
    ''' does. Status 2 (on) sets the value given, or 100 when none is given; 3 (off) sets 0; 4 (dim)
    ''' and 5 (bright) set the level given (a step down or up from the present value for a device
    ''' that is not Z-Wave); 7 with data2 49 presets the dim level given on a 0-63 scale; 19 sets
    ''' the value only; 0, 1 and 6 switch the devices of the house code; any other status (17
    ''' unknown, a failed send) is kept without changing the value. With MarkChanged the change is
    ''' committed with its triggers (now with CommitNow, else at the next commit); without it the
    ''' value is taken at the next commit without triggering events.
    ''' </summary>
    Public Sub UpdateValueStatusArray(ByVal hc As String, ByVal dc As String, ByVal status As Integer, ByVal value As Double, ByVal data2 As Integer, Optional ByVal MarkChanged As Boolean = True, Optional ByVal CommitNow As Boolean = False)
        Try
            Select Case status
                Case STATUS_ALL_UNITS_OFF, STATUS_ALL_LIGHTS_ON, STATUS_ALL_LIGHTS_OFF
                    For Each dv As DeviceClass In DevicesOfHouseCode(hc)
                        If status = STATUS_ALL_UNITS_OFF Then
                            SetStatusAndValue(dv, STATUS_OFF, 0, MarkChanged)
                        ElseIf dv.HSCan_Dim Then
                            If status = STATUS_ALL_LIGHTS_ON Then
                                SetStatusAndValue(dv, STATUS_ON, 100, MarkChanged)
                            Else
                                SetStatusAndValue(dv, STATUS_OFF, 0, MarkChanged)
                            End If
                        End If
                    Next
                Case Else
                    Dim dv As DeviceClass = GetDV(hc, dc)
                    If dv Is Nothing Then Exit Sub
                    Dim absolute As Boolean = (dv.Misc And (4096UI Or 262144UI Or 8192UI)) <> 0
                    Dim cur As Double = CurrentValue(dv)
                    Select Case status
                        Case STATUS_VALUE_SET
                            SetValueKeepStatus(dv, value, MarkChanged)
                        Case STATUS_ON
                            SetStatusAndValue(dv, STATUS_ON, If(value > 0, value, 100), MarkChanged)
                        Case STATUS_OFF
                            SetStatusAndValue(dv, STATUS_OFF, 0, MarkChanged)
                        Case STATUS_DIM, STATUS_BRIGHT
                            Dim level As Double = value
                            If Not absolute Then
                                If status = STATUS_DIM Then level = Math.Max(cur - value, 0) Else level = Math.Min(cur + value, 100)
                            End If
                            SetStatusAndValue(dv, If(level <= 0, STATUS_OFF, STATUS_DIM), level, MarkChanged)
                        Case STATUS_EXTENDED
                            If data2 = EXTENDED_PRESET_DIM Then
                                Dim level As Double = Math.Round(value * 100 / 63)
                                SetStatusAndValue(dv, If(level <= 0, STATUS_OFF, STATUS_DIM), level, MarkChanged)
                            Else
                                SetStatusOnly(dv, status)
                            End If
                        Case Else
                            SetStatusOnly(dv, status)
                    End Select
            End Select
        Catch ex As Exception
            WriteMon("Error", "Updating the status of device " & hc & dc & ": " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
        If CommitNow Then CommitDeviceStatusNow()
    End Sub

    ''' <summary>
    ''' Sets a device's status and value by its codes (as UpdateValueStatusArray does) to be taken
    ''' with its triggers at the next commit.
    ''' </summary>
    Public Sub SetDeviceStatus(ByVal hc As String, ByVal dc As String, ByVal status As Integer, ByVal value As Double)
        UpdateValueStatusArray(hc, dc, status, value, 0, True, False)
    End Sub

    ''' <summary>
    ''' The status of a device by its codes: the one last set through these helpers while the value
    ''' is still the one set with it, otherwise as its value shows it (17 unknown for an invalid
    ''' value, 3 off at 0, 4 dim between 0 and 100 on a dimmable device, else 2 on). 17 when there
    ''' is no such device.
    ''' </summary>
    Public Function GetDeviceStatus(ByVal hc As String, ByVal dc As String) As Integer
        Dim dv As DeviceClass = GetDV(hc, dc)
        If dv Is Nothing Then
            ' An X10 address without a device: the status table's entry, when one was set.
            Dim house, unit As Integer
            If X10Address(hc, dc, house, unit) AndAlso x10codes(house, unit).Status <> XTIF_STATUS.UNKNOWN Then Return x10codes(house, unit).Status
            Return 17
        End If
        Return dv.LegacyStatus_Get
    End Function

    ''' <summary>
    ''' True for an address of the X10 status table (house code A to P, unit 0 to 16), with its
    ''' indexes.
    ''' </summary>
    Private Function X10Address(ByVal hc As String, ByVal dc As String, ByRef house As Integer, ByRef unit As Integer) As Boolean
        Dim h As String = If(hc, "").Trim.ToUpper
        If h.Length <> 1 OrElse Not Integer.TryParse(If(dc, "").Trim, unit) Then Return False
        house = Asc(h) - Asc("A")
        Return house >= 0 AndAlso house <= UBound(x10codes, 1) AndAlso unit >= 0 AndAlso unit <= UBound(x10codes, 2)
    End Function

    ''' <summary>
    ''' Keeps the X10 status table (Global_Vars.x10codes) of a device with an X10 address in step
    ''' with the device's status and value.
    ''' </summary>
    Private Sub UpdateX10Table(ByVal dv As DeviceClass)
        Dim house, unit As Integer
        If Not X10Address(dv.hc, dv.dc, house, unit) Then Exit Sub
        x10codes(house, unit).Status = dv.LegacyStatus_Get
        x10codes(house, unit).Value = CInt(Math.Max(Math.Min(dv.NewDevValue, Integer.MaxValue), Integer.MinValue))
        x10codes(house, unit).Changed = True
        x10codes(house, unit).InUse = True
        x10codes(house, unit).Last_Change = Now
        x10codes(house, unit).DevObj = dv
    End Sub

    Private Function CurrentValue(ByVal dv As DeviceClass) As Double
        If dv.ChangedValueORString Then Return dv.NewDevValue
        Return dv.HSdevValue
    End Function

    Private Sub SetPending(ByVal dv As DeviceClass, ByVal value As Double, ByVal MarkChanged As Boolean)
        dv.NewDevValue = value
        If MarkChanged Then dv.ChangedValueORString = True
    End Sub

    Private Sub SetStatusAndValue(ByVal dv As DeviceClass, ByVal status As Integer, ByVal value As Double, ByVal MarkChanged As Boolean)
        SetPending(dv, value, MarkChanged)
        SetStatusOnly(dv, status)
    End Sub

    Private Sub SetValueKeepStatus(ByVal dv As DeviceClass, ByVal value As Double, ByVal MarkChanged As Boolean)
        Dim st As Integer = dv.LegacyStatus_Get
        SetPending(dv, value, MarkChanged)
        SetStatusOnly(dv, st)
    End Sub

    Private Sub SetStatusOnly(ByVal dv As DeviceClass, ByVal status As Integer)
        dv.LegacyStatus_Set(status)
        UpdateX10Table(dv)
    End Sub

    ''' <summary>A copy of the device list, taken under its lock.</summary>
    Friend Function AllDevices() As List(Of DeviceClass)
        Dim l As New List(Of DeviceClass)
        SyncLock DeviceListSync.SyncRoot
            For Each de As DictionaryEntry In DeviceListSync
                Dim dv As DeviceClass = TryCast(de.Value, DeviceClass)
                If dv IsNot Nothing Then l.Add(dv)
            Next
        End SyncLock
        Return l
    End Function

    ''' <summary>
    ''' The devices whose code starts with the house code (case ignored).
    ''' </summary>
    Private Function DevicesOfHouseCode(ByVal hc As String) As List(Of DeviceClass)
        Dim l As New List(Of DeviceClass)
        If hc Is Nothing OrElse hc.Trim = "" Then Return l
        Dim h As String = hc.Trim.ToUpper
        SyncLock DeviceListSync.SyncRoot
            For Each de As DictionaryEntry In DeviceListSync
                Dim dv As DeviceClass = TryCast(de.Value, DeviceClass)
                If dv Is Nothing OrElse dv.HSCode Is Nothing Then Continue For
                If dv.HSCode.Trim.ToUpper.StartsWith(h) AndAlso dv.HSCode.Trim.Length > h.Length Then l.Add(dv)
            Next
        End SyncLock
        Return l
    End Function
#End Region

#Region "Value, string and last change by codes"
    Public Function GetDeviceValue(ByVal hc As String, ByVal dc As String) As Double
        Dim dv As DeviceClass = GetDV(hc, dc)
        If dv Is Nothing Then Return -1
        Return dv.HSdevValue
    End Function

    Public Sub SetDevValue(ByVal hc As String, ByVal dc As String, ByVal Value As Double, ByVal trigger_event As Boolean)
        Dim dv As DeviceClass = GetDV(hc, dc)
        If dv Is Nothing Then Exit Sub
        Dim st As Integer = dv.LegacyStatus_Get
        SetDevValue(dv, Value, trigger_event)
        SetStatusOnly(dv, st)
    End Sub

    Public Function GetDeviceString(ByVal hc As String, ByVal dc As String) As String
        Return GetDeviceString(GetDV(hc, dc))
    End Function

    Public Function GetDeviceStringPure(ByVal hc As String, ByVal dc As String) As String
        Return GetDeviceStringPure(GetDV(hc, dc))
    End Function

    Public Sub SetDevString(ByVal hc As String, ByVal dc As String, ByVal str As String, ByVal change As Boolean)
        Dim dv As DeviceClass = GetDV(hc, dc)
        If dv Is Nothing Then Exit Sub
        SetDevString(dv, str, change)
    End Sub

    Public Function TimeLastChange(ByVal hc As String, ByVal dc As String) As String
        Return TimeLastChange(GetDV(hc, dc))
    End Function
#End Region

#Region "House codes"
    ''' <summary>
    ''' True when a device of the house code belongs to an interface (a plug-in's IO device).
    ''' </summary>
    Public Function DeviceIsIO(ByVal hc As String) As Boolean
        For Each dv As DeviceClass In DevicesOfHouseCode(hc)
            If DeviceIsIO(dv) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the codes name a virtual device: a device of no interface, or no device at an
    ''' address outside the X10 range (house codes A to P, units 1 to 16).
    ''' </summary>
    Public Function DeviceIsVirtual(ByVal hc As String, ByVal dc As String) As Boolean
        Dim dv As DeviceClass = GetDV(hc, dc)
        If dv IsNot Nothing Then Return DeviceIsVirtual(dv)
        If hc Is Nothing OrElse dc Is Nothing Then Return True
        Dim h As String = hc.Trim.ToUpper
        Dim u As Integer
        If h.Length <> 1 OrElse h < "A" OrElse h > "P" Then Return True
        If Not Integer.TryParse(dc.Trim, u) Then Return True
        Return u < 1 Or u > 16
    End Function

    ''' <summary>
    ''' A code no device has yet, for a new virtual device: house codes Q to Z and then the six
    ''' signs after Z with units 1 to 99, then A to P with units 17 to 99 (beyond the X10 units).
    ''' Returned as house code and unit code without a separator ("Q12"); "" when all are taken.
    ''' </summary>
    Public Function GetFreeVirtualCode(ByVal dv As DeviceClass) As String
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        SyncLock DeviceListSync.SyncRoot
            For Each de As DictionaryEntry In DeviceListSync
                Dim d As DeviceClass = TryCast(de.Value, DeviceClass)
                If d IsNot Nothing AndAlso d.HSCode IsNot Nothing AndAlso d.HSCode.Trim <> "" Then used.Add(d.HSCode.Trim)
            Next
        End SyncLock
        For h As Integer = Asc("Q") To Asc("`")
            For u As Integer = 1 To 99
                Dim code As String = Chr(h) & u.ToString
                If Not used.Contains(code) Then Return code
            Next
        Next
        For h As Integer = Asc("A") To Asc("P")
            For u As Integer = 17 To 99
                Dim code As String = Chr(h) & u.ToString
                If Not used.Contains(code) Then Return code
            Next
        Next
        Return ""
    End Function
#End Region

#Region "Saving"
    ''' <summary>
    ''' Queues the store work for an item (Database_Utils.DoDBConfigItem): a device (Item the
    ''' device, or its Ref), events, timers, the Z-Wave scenes, a deleted event or device, or everything.
    ''' A deleted Z-Wave scene (Item its scene or name) is dropped from the scene list.
    ''' </summary>
    Public Sub SaveConfigItem(ByVal SaveWhat As DBSaveWhat, Optional ByVal Item As Object = Nothing, Optional ByVal ShowProgress As Boolean = False, Optional ByVal Ref As Integer = 0)
        Try
            Select Case SaveWhat
                Case DBSaveWhat.Everything
                    AlvoTra.DoDBConfigItem(DBDoWhat.SaveEverything, Nothing)
                Case DBSaveWhat.Devices
                    Dim dv As DeviceClass = TryCast(Item, DeviceClass)
                    If dv Is Nothing AndAlso Ref > 0 Then dv = GetDeviceByRef(Ref)
                    AlvoTra.DoDBConfigItem(DBDoWhat.SaveDevice, dv, Ref)
                Case DBSaveWhat.DeleteDevice
                    AlvoTra.DoDBConfigItem(DBDoWhat.DeleteDevice, TryCast(Item, DeviceClass), Ref)
                Case DBSaveWhat.Events, DBSaveWhat.DeleteEventActions
                    AlvoTra.DoDBConfigItem(DBDoWhat.SaveEvents, Item, Ref)
                Case DBSaveWhat.DeleteEvent
                    AlvoTra.DoDBConfigItem(DBDoWhat.DeleteEvent, Item, Ref)
                Case DBSaveWhat.TVTimers
                    AlvoTra.DoDBConfigItem(DBDoWhat.SaveTimer, Item, Ref)
                Case DBSaveWhat.DeleteZWScene
                    Dim name As String = ""
                    If TypeOf Item Is clsZWScene Then
                        name = CType(Item, clsZWScene).SceneName
                    ElseIf TypeOf Item Is String Then
                        name = CStr(Item)
                    End If
                    If HSDB IsNot Nothing Then HSDB.DeleteZWScene(name)
                Case DBSaveWhat.ZWScenes
                    AlvoTra.DoDBConfigItem(DBDoWhat.SaveZWScenes, Item, Ref)
            End Select
        Catch ex As Exception
            WriteMon("Error", "Saving configuration item " & SaveWhat.ToString & ": " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the configuration now (Database_Utils.SaveConfigDBReal).
    ''' </summary>
    Public Function SaveConfigDB(ByVal FileName As String, Optional ByVal SaveWhat As DBSaveWhat = DBSaveWhat.Everything) As Boolean
        Return AlvoTra.SaveConfigDBReal(FileName, False, CInt(SaveWhat))
    End Function

    ''' <summary>
    ''' Refreshes what the pages show of the event list after events were added or removed: the
    ''' event groups.
    ''' </summary>
    Public Sub UpdateEventList()
        SetGroupsList()
    End Sub

    Public Function GenEvRef() As Integer
        Return EventManager.GenEvRef
    End Function

    Public Function MakeNameUnique(ByVal Name As String) As String
        Return EventManager.MakeNameUnique(Name)
    End Function
#End Region

#Region "Z-Wave scenes"
    ''' <summary>
    ''' The saved Z-Wave scene of that name (surrounding spaces and case ignored), or Nothing.
    ''' </summary>
    Public Function GetZWaveScene(ByVal SceneName As String) As clsZWScene
        If SceneName Is Nothing OrElse SceneName.Trim = "" Then Return Nothing
        SyncLock ZWaveScenesSL.SyncRoot
            For i As Integer = 0 To ZWaveScenesSL.Count - 1
                Dim s As clsZWScene = TryCast(ZWaveScenesSL.GetByIndex(i), clsZWScene)
                If s IsNot Nothing AndAlso String.Equals(s.SceneName.Trim, SceneName.Trim, StringComparison.OrdinalIgnoreCase) Then Return s
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' The scene numbers 1 to 255 that no saved scene (home or controller number) and no scene
    ''' controller button (named scene number, or the first field of a manual scene) uses; Nothing
    ''' when all are used.
    ''' </summary>
    Public Function FreeSceneList() As Integer()
        Dim used As New HashSet(Of Integer)
        SyncLock ZWaveScenesSL.SyncRoot
            For i As Integer = 0 To ZWaveScenesSL.Count - 1
                Dim s As clsZWScene = TryCast(ZWaveScenesSL.GetByIndex(i), clsZWScene)
                If s Is Nothing Then Continue For
                used.Add(s.HomeScene)
                used.Add(s.AspireScene)
            Next
        End SyncLock
        SyncLock DeviceListSync.SyncRoot
            For Each de As DictionaryEntry In DeviceListSync
                Dim dv As DeviceClass = TryCast(de.Value, DeviceClass)
                If dv Is Nothing Then Continue For
                If dv.ZWave_Scene_Number > 0 Then used.Add(dv.ZWave_Scene_Number)
                If Not String.IsNullOrEmpty(dv.ZWave_Scene_Manual) Then
                    Dim n As Integer
                    If Integer.TryParse(dv.ZWave_Scene_Manual.Split(":"c)(0).Trim, n) Then used.Add(n)
                End If
            Next
        End SyncLock
        Dim free As New List(Of Integer)
        For n As Integer = 1 To 255
            If Not used.Contains(n) Then free.Add(n)
        Next
        If free.Count = 0 Then Return Nothing
        Return free.ToArray
    End Function

    ''' <summary>
    ''' The lowest free scene number (FreeSceneList), or 0 when none is free.
    ''' </summary>
    Public Function FindFreeSceneID() As Integer
        Dim l() As Integer = FreeSceneList()
        If l Is Nothing OrElse l.Length = 0 Then Return 0
        Return l(0)
    End Function

    ''' <summary>
    ''' What a scene controller button runs: a manual scene, a saved scene, a scene programmed in a
    ''' Cooper controller (Aspire), or nothing but the button itself (Standalone). NotAScene for a
    ''' device that is not a scene controller button.
    ''' </summary>
    Public Function GetDeviceZWaveSceneType(ByVal dv As DeviceClass) As ZWave_Scene_Type
        If dv Is Nothing OrElse Not clsZwave.IsSceneControllerButton(dv) Then Return ZWave_Scene_Type.NotAScene
        Dim manual As String = If(dv.ZWave_Scene_Manual, "").Trim
        If manual = "0:0:" Then manual = ""
        If dv.ZWave_Scene_Is_Manual AndAlso manual <> "" Then Return ZWave_Scene_Type.Manual
        If If(dv.ZWave_Scene_Named, "").Trim <> "" Then Return ZWave_Scene_Type.SavedHSDevice
        If manual <> "" Then Return ZWave_Scene_Type.Manual
        If clsZwave.IsCooperSceneController(dv) Then Return ZWave_Scene_Type.Aspire
        Return ZWave_Scene_Type.Standalone
    End Function
#End Region

#Region "Z-Wave node lists"
    ''' <summary>
    ''' What a location list starts with: "All" (Add_All), or an empty entry and "All"
    ''' (Add_Blank_and_All).
    ''' </summary>
    Public Enum All_None_Nothing
        Add_All = 1
        Add_Blank_and_All = 2
    End Enum

    ''' <summary>
    ''' The nodes of the Z-Wave devices in the location and second location ("All" for any) that
    ''' support the command class, once each, joined with commas ("5,9,12"); "" when none.
    ''' </summary>
    Public Function NodeList_ClassMatch(ByVal CommandClass As Zensys.ZWave.CommandClasses.Types, ByVal Location As String, ByVal Location2 As String) As String
        Dim nodes As New SortedSet(Of Integer)
        For Each dv As DeviceClass In ZWaveDevices(CommandClass)
            If Not LocationMatches(dv.HSLocation, Location) Then Continue For
            If Not LocationMatches(dv.HSLocation2, Location2) Then Continue For
            Dim node As Integer = dv.zwave_nodeid
            If Not ZW_Constants.ValidNode(node) Then
                Dim p As DeviceClass = Get_ZWave_Parent(dv)
                If p IsNot Nothing Then node = p.zwave_nodeid
            End If
            If ZW_Constants.ValidNode(node) Then nodes.Add(node)
        Next
        Return String.Join(",", nodes)
    End Function

    Private Function LocationMatches(ByVal DeviceLocation As String, ByVal Wanted As String) As Boolean
        If Wanted Is Nothing OrElse Wanted.Trim = "" OrElse Wanted.Trim.ToLower = "all" Then Return True
        Return String.Equals(If(DeviceLocation, "").Trim, Wanted.Trim, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The Z-Wave devices (node devices and their child devices) that support the class; any class
    ''' when it is 0.
    ''' </summary>
    Private Function ZWaveDevices(ByVal CommandClass As Zensys.ZWave.CommandClasses.Types) As List(Of DeviceClass)
        Dim l As New List(Of DeviceClass)
        SyncLock DeviceListSync.SyncRoot
            For Each de As DictionaryEntry In DeviceListSync
                Dim dv As DeviceClass = TryCast(de.Value, DeviceClass)
                If dv Is Nothing OrElse (dv.Misc And (4096UI Or 262144UI)) = 0 Then Continue For
                If CInt(CommandClass) <> 0 AndAlso Not dv.ZWave_CheckClass(CommandClass) Then Continue For
                l.Add(dv)
            Next
        End SyncLock
        Return l
    End Function

    ''' <summary>
    ''' The locations (or second locations) of the Z-Wave devices that support the class (any when
    ''' it is left out), sorted, each once, after the entries the mode asks for.
    ''' </summary>
    Public Function LocationList_ZWave(ByVal Mode As All_None_Nothing, Optional ByVal CommandClass As Zensys.ZWave.CommandClasses.Types = CType(0, Zensys.ZWave.CommandClasses.Types)) As Global_Enums.pair()
        Return ZWaveLocationPairs(Mode, CommandClass, False)
    End Function

    Public Function Location2List_ZWave(ByVal Mode As All_None_Nothing, Optional ByVal CommandClass As Zensys.ZWave.CommandClasses.Types = CType(0, Zensys.ZWave.CommandClasses.Types)) As Global_Enums.pair()
        Return ZWaveLocationPairs(Mode, CommandClass, True)
    End Function

    Private Function ZWaveLocationPairs(ByVal Mode As All_None_Nothing, ByVal CommandClass As Zensys.ZWave.CommandClasses.Types, ByVal Second As Boolean) As Global_Enums.pair()
        Dim names As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each dv As DeviceClass In ZWaveDevices(CommandClass)
            Dim loc As String = If(If(Second, dv.HSLocation2, dv.HSLocation), "").Trim
            If loc <> "" AndAlso Not names.ContainsKey(loc) Then names.Add(loc, loc)
        Next
        Dim l As New List(Of Global_Enums.pair)
        If Mode = All_None_Nothing.Add_Blank_and_All Then l.Add(MakePair("", ""))
        l.Add(MakePair("All", "All"))
        For Each loc As String In names.Values
            l.Add(MakePair(loc, loc))
        Next
        Return l.ToArray
    End Function

    Private Function MakePair(ByVal Name As String, ByVal Value As String) As Global_Enums.pair
        Dim p As New Global_Enums.pair
        p.Name = Name
        p.Value = Value
        Return p
    End Function
#End Region

#Region "Sorting"
    ''' <summary>
    ''' The devices of a device list page in the order it shows them (filled and sorted by the
    ''' pages and the remote-control transfer).
    ''' </summary>
    Public DeviceListSort As New Collection

    ''' <summary>
    ''' Sorts the items of a collection by a property or field (name in any case, e.g. "Name",
    ''' "location", "SortTime"), ascending or descending; numbers compare as numbers, text without
    ''' case. Items that compare equal keep their order (so a sort by name and then by location
    ''' leaves each location sorted by name), or follow ThenBy when a second name is given.
    ''' </summary>
    Public Sub SortCollection(ByVal col As Collection, ByVal PropertyName As String, ByVal Ascending As Boolean, Optional ByVal ThenBy As String = "")
        If col Is Nothing OrElse col.Count < 2 Then Exit Sub
        Dim items As New List(Of Object)
        For Each o As Object In col
            items.Add(o)
        Next
        Dim keyed As New List(Of KeyValuePair(Of Integer, Object))
        For i As Integer = 0 To items.Count - 1
            keyed.Add(New KeyValuePair(Of Integer, Object)(i, items(i)))
        Next
        keyed.Sort(Function(a, b)
                       Dim r As Integer = CompareMember(a.Value, b.Value, PropertyName)
                       If r = 0 AndAlso Not String.IsNullOrEmpty(ThenBy) Then r = CompareMember(a.Value, b.Value, ThenBy)
                       If Not Ascending Then r = -r
                       If r = 0 Then r = a.Key.CompareTo(b.Key)
                       Return r
                   End Function)
        col.Clear()
        For Each kv As KeyValuePair(Of Integer, Object) In keyed
            col.Add(kv.Value)
        Next
    End Sub

    Private Function CompareMember(ByVal a As Object, ByVal b As Object, ByVal Name As String) As Integer
        Dim va As Object = MemberValue(a, Name)
        Dim vb As Object = MemberValue(b, Name)
        Dim da, db As Double
        If va IsNot Nothing AndAlso vb IsNot Nothing AndAlso Not TypeOf va Is String AndAlso Not TypeOf vb Is String AndAlso Double.TryParse(Convert.ToString(va), da) AndAlso Double.TryParse(Convert.ToString(vb), db) Then
            Return da.CompareTo(db)
        End If
        Return String.Compare(If(Convert.ToString(va), ""), If(Convert.ToString(vb), ""), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The value of an item's property (one without parameters) or field of that name, any case and
    ''' access; Nothing when it has none.
    ''' </summary>
    Private Function MemberValue(ByVal o As Object, ByVal Name As String) As Object
        If o Is Nothing OrElse String.IsNullOrEmpty(Name) Then Return Nothing
        Const flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase
        Try
            For Each p As PropertyInfo In o.GetType.GetProperties(flags)
                If String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso p.CanRead AndAlso p.GetIndexParameters.Length = 0 Then Return p.GetValue(o, Nothing)
            Next
            Dim f As FieldInfo = o.GetType.GetField(Name, flags)
            If f IsNot Nothing Then Return f.GetValue(o)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

#Region "Bytes"
    ''' <summary>
    ''' Bytes as ASCII text ("ERROR" for the bytes a node's error reply is given as); "" for none.
    ''' </summary>
    Public Function ByteArrayToString(ByVal bytes() As Byte) As String
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return ""
        Return System.Text.Encoding.ASCII.GetString(bytes)
    End Function
#End Region

End Module
