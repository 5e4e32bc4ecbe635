Option Strict Off
Option Explicit On
Imports Scheduler.Classes

''' <summary>
''' The names the device pages call and no piece of the module holds: the X10 codes of the
''' programming sequences, the Z-Wave node naming, the per-user frame list, the value lookups of
''' the status and graphics strings, the keys of infrared devices, the status poll, and the
''' clean-up after devices change.
''' </summary>
Partial Module Web_UI_Devices

    ''' <summary>
    ''' The command codes the ramp-rate and on-level sequences send (ExecCommand.Exec, X10 function
    ''' codes of DEVICE_COMMAND): CAL addresses unit 16 of a house code with no function (the
    ''' programming lead-in and trailer), Web sends the level to the device's own address as a
    ''' preset dim.
    ''' </summary>
    Friend Enum CommandSource As Short
        CAL = DEVICE_COMMAND.No_Cmd
        Web = DEVICE_COMMAND.Preset_Dim1
    End Enum

    ''' <summary>What Program_NodeName writes to the node (command class &amp;H77).</summary>
    Friend Enum Program_NodeName_Function
        Name = 1
        Location = 2
        Both = 3
    End Enum

    ''' <summary>
    ''' Per user name, the device list and the position of the device frame (IFrameData) that the
    ''' status page shows in turns.
    ''' </summary>
    Friend colIFrame As New Hashtable

    ''' <summary>
    ''' Offers every Z-Wave node in a controller's scene list, also those without Basic or Scene
    ''' Activation support (setting AlwaysAllowNonSceneDevices of section Settings, default False).
    ''' </summary>
    Friend ReadOnly Property AlwaysAllowNonSceneDevices As Boolean
        Get
            Try
                Return CBool(GetConfigSetting("AutoHome", "Settings", "AlwaysAllowNonSceneDevices", "False"))
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>A node of the scene's add list: the device name and its node id.</summary>
    Friend Class NodeStuff
        Public NName As String = ""
        Public NNum As String = ""
    End Class

    ''' <summary>
    ''' Writes the device's name and/or location to its Z-Wave node (node naming class). The
    ''' location is location or location2 as the pages show them (bUseLocation2, bLocationFirst).
    ''' </summary>
    Friend Sub Program_NodeName(ByVal dv As DeviceClass, ByVal what As Program_NodeName_Function, ByVal NoQueue As Boolean)
        If dv Is Nothing OrElse gZwave Is Nothing Then Exit Sub
        Try
            If (what And Program_NodeName_Function.Name) <> 0 Then
                gZwave.Set_NodeName_Name_Real(dv.zwave_nodeid, dv.Name, True, NoQueue)
            End If
            If (what And Program_NodeName_Function.Location) <> 0 Then
                Dim strLoc As String = dv.location
                If bUseLocation2 AndAlso Not bLocationFirst Then strLoc = dv.location2
                gZwave.Set_NodeName_Location_Real(dv.zwave_nodeid, If(strLoc, ""), True, NoQueue)
            End If
        Catch ex As Exception
            WriteMon("Error", "Programming the Z-Wave node name or location for " & DeviceName(dv) & ": " & ex.Message, "")
        End Try
    End Sub

#Region "Value lookups"

    ''' <summary>
    ''' True when the device value matches the value of a pair: a number, or a range "low...high"
    ''' (inclusive; a range whose high end is not above its low end is compared as the number).
    ''' </summary>
    Private Function PairValueMatches(ByVal pairValue As String, ByVal value As Double) As Boolean
        If pairValue Is Nothing Then Return False
        Dim p As Integer = InStr(pairValue, "...")
        If p > 0 Then
            Dim lo As Double = Val(Trim(Left(pairValue, p - 1)))
            Dim hi As Double = Val(Trim(Mid(pairValue, p + 3)))
            If hi > lo Then Return value >= lo AndAlso value <= hi
        End If
        If Trim(pairValue) = "" Then Return False
        Return Val(pairValue) = value
    End Function

    ''' <summary>
    ''' The first field of the pair (entries joined by Chr(1), text and value by Chr(2)) whose value
    ''' matches value; "" when none does.
    ''' </summary>
    Private Function TextForValue(ByVal value As String, ByVal pairs As String) As String
        If String.IsNullOrEmpty(pairs) Then Return ""
        Dim v As Double = Val(value)
        For Each entry As String In Split(pairs, Chr(1))
            Dim f() As String = Split(entry, Chr(2))
            If f.Length < 2 Then Continue For
            If PairValueMatches(f(1), v) Then Return f(0).Trim
        Next
        Return ""
    End Function

    ''' <summary>The graphic (dv.graphics) shown for the value, "" when none is set.</summary>
    Friend Function GetGraphicForValue(ByVal value As String, ByVal graphics As String) As String
        Return TextForValue(value, graphics)
    End Function

    ''' <summary>The status text (dv.values) of the value, "" when none is set.</summary>
    Friend Function GetNameForValue(ByVal value As String, ByVal values As String) As String
        Dim s As String = TextForValue(value, values)
        If s.StartsWith("~") Then s = s.Substring(1)
        Return s
    End Function

    ''' <summary>The key of an infrared device whose value is the device's value, or Nothing.</summary>
    Private Function ItemForValue(ByVal dv As DeviceClass) As ItemStatus
        If dv Is Nothing OrElse dv.CustomStatus Is Nothing OrElse dv.CustomStatus.ItemStatus Is Nothing Then Return Nothing
        Dim v As Double = GetDeviceValue(dv.hc, dv.dc)
        For Each s As ItemStatus In dv.CustomStatus.ItemStatus
            If s IsNot Nothing AndAlso s.value = v Then Return s
        Next
        Return Nothing
    End Function

    ''' <summary>The image of the infrared key the device's value names ("" when it has none).</summary>
    Friend Function GetImageFromValue(ByVal dv As DeviceClass) As String
        Dim s As ItemStatus = ItemForValue(dv)
        If s Is Nothing OrElse s.image Is Nothing Then Return ""
        Return s.image.Trim
    End Function

    ''' <summary>The label of the infrared key the device's value names ("" when none).</summary>
    Friend Function GetLabelFromValue(ByVal dv As DeviceClass) As String
        Dim s As ItemStatus = ItemForValue(dv)
        If s Is Nothing OrElse s.label Is Nothing Then Return ""
        Return s.label
    End Function

    ''' <summary>A value that no key of the collection has yet (the lowest above 0).</summary>
    Friend Function KeyUniqueValue(ByVal keys As Collection) As Integer
        Dim used As New HashSet(Of Integer)
        If keys IsNot Nothing Then
            For Each s As ItemStatus In keys
                If s IsNot Nothing Then used.Add(s.value)
            Next
        End If
        Dim v As Integer = 1
        Do While used.Contains(v)
            v += 1
        Loop
        Return v
    End Function

    ''' <summary>The next unique number for a new key of the device (one above the highest).</summary>
    Friend Function GenCSRef(ByVal dv As DeviceClass) As Integer
        Dim top As Integer = 0
        If dv IsNot Nothing AndAlso dv.CustomStatus IsNot Nothing AndAlso dv.CustomStatus.ItemStatus IsNot Nothing Then
            For Each s As ItemStatus In dv.CustomStatus.ItemStatus
                If s IsNot Nothing AndAlso s.Unique > top Then top = s.Unique
            Next
        End If
        Return top + 1
    End Function

#End Region

    ''' <summary>
    ''' Polls a device that has no plug-in. A Z-Wave device is asked for its level: "true" with
    ''' gStatusCommand 13 (on) or 14 (off), "false" when it does not answer. Any other device gets
    ''' an X10 status request, and "true" when the interface reports the answer in gStatusCommand
    ''' within three seconds.
    ''' </summary>
    Friend Function CheckStatus(ByVal dv As DeviceClass) As String
        If dv Is Nothing Then Return ""
        Try
            If (dv.misc And 4096) <> 0 OrElse (dv.misc And 262144) <> 0 Then
                If gZwave Is Nothing Then Return "false"
                Dim level As Integer = gZwave.Request_Node_Level(dv, True)
                If level < 0 Then Return "false"
                gStatusCommand = If(level > 0, DEVICE_COMMAND.Status_On, DEVICE_COMMAND.Status_Off)
                Return "true"
            End If
            gStatusCommand = 0
            ExecCommand.Exec(dv, dv.hc, dv.dc, DEVICE_COMMAND.Status_Request, 0, 0, 0, True, False, 0, "", "")
            Dim sw As Stopwatch = Stopwatch.StartNew
            Do While sw.ElapsedMilliseconds < 3000
                If gStatusCommand = DEVICE_COMMAND.Status_On OrElse gStatusCommand = DEVICE_COMMAND.Status_Off Then Return "true"
                Threading.Thread.Sleep(50)
            Loop
            Return "false"
        Catch ex As Exception
            Return "(Error: " & ex.Message & ")"
        End Try
    End Function

    ''' <summary>
    ''' After devices were deleted, replaced or moved: drops the event groups that no event uses
    ''' any more and refreshes the lists the pages show of the events.
    ''' </summary>
    Friend Sub CleanEventList()
        Try
            EventManager.RemoveOrphanGroups()
        Catch ex As Exception
        End Try
        UpdateEventList()
    End Sub

#Region "Infrared"

    ''' <summary>
    ''' The chosen infrared interface plug-in (gSelectedIRInterface), Nothing when none runs. Its
    ''' object is reached by name, as the older interface plug-ins are.
    ''' </summary>
    Private Function IRHolder() As PluginHolder
        If gHSPI Is Nothing OrElse String.IsNullOrEmpty(gSelectedIRInterface) Then Return Nothing
        Try
            Return TryCast(gHSPI.FindHolder(gSelectedIRInterface.Trim, ""), PluginHolder)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The object of the infrared interface plug-in (Nothing when none runs).</summary>
    Friend ReadOnly Property IRobj As Object
        Get
            Dim ph As PluginHolder = IRHolder()
            If ph Is Nothing Then Return Nothing
            Return ph.obj_ref
        End Get
    End Property

    ''' <summary>
    ''' The infrared commands: sent, named and matched by the infrared interface plug-in, which
    ''' holds the learned keys (index 0 to gMaxKeys - 1).
    ''' </summary>
    Friend Class IRCommands
        ''' <summary>Sends a command ("[zone]device,key") through the interface.</summary>
        Public Sub SendIRCommand(ByVal cmd As String, Optional ByVal host As String = "", Optional ByVal voice_command As String = "")
            Dim ph As PluginHolder = IRHolder()
            If ph Is Nothing OrElse Not ph.HasMember("SendIR") Then
                WriteMon("Warning", "No infrared interface to send " & cmd, "")
                Exit Sub
            End If
            ph.CallByNameOld("SendIR", cmd)
        End Sub

        ''' <summary>The name of learned key index ("" when the interface has none).</summary>
        Public Function GetCommandName(ByVal index As Integer) As String
            Dim ph As PluginHolder = IRHolder()
            If ph Is Nothing OrElse Not ph.HasMember("GetCommandName") Then Return ""
            Dim o As Object = ph.CallByNameOld("GetCommandName", index)
            If o Is Nothing Then Return ""
            Return CStr(o)
        End Function

        ''' <summary>True when key index can be matched when it is received.</summary>
        Public Function IsMatchable(ByVal index As Integer) As Boolean
            Dim ph As PluginHolder = IRHolder()
            If ph Is Nothing OrElse Not ph.HasMember("IsMatchable") Then Return False
            Dim o As Object = ph.CallByNameOld("IsMatchable", index)
            If o Is Nothing Then Return False
            Return CBool(o)
        End Function
    End Class

    Friend ir As New IRCommands

#End Region

#Region "Device export"

    ''' <summary>The file the device page exports the chosen devices to (multi-device Export).</summary>
    Friend HSDB_IE As BravoBexDB

    ''' <summary>
    ''' A device export file: the chosen devices in the store's device format (devices by "K" and
    ''' their reference, as the configuration keeps them), written when the export is closed.
    ''' </summary>
    Friend Class BravoBexDB
        Private mFile As String = ""
        Private mDevices As New SortedList(Of String, JsonDevice)

        ''' <summary>Creates an empty export file.</summary>
        Public Function CreateDB(ByVal dbname As String) As String
            Try
                Dim folder As String = IO.Path.GetDirectoryName(FixPath(dbname))
                If folder <> "" AndAlso Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
                IO.File.WriteAllText(FixPath(dbname), "{}")
                Return ""
            Catch ex As Exception
                WriteMon("Multi-Device Export", "Could not create " & dbname & ": " & ex.Message, "")
                Return ex.Message
            End Try
        End Function

        ''' <summary>Exports to this file from now on (its devices are kept and added to).</summary>
        Public Sub SetDB(ByVal sDatapath As String)
            mFile = FixPath(sDatapath)
            mDevices = New SortedList(Of String, JsonDevice)
            Try
                If IO.File.Exists(mFile) Then
                    Dim s As New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto}
                    Dim old As SortedList(Of String, JsonDevice) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SortedList(Of String, JsonDevice))(IO.File.ReadAllText(mFile), s)
                    If old IsNot Nothing Then mDevices = old
                End If
            Catch ex As Exception
                mDevices = New SortedList(Of String, JsonDevice)
            End Try
        End Sub

        ''' <summary>Adds (or replaces) a device of the export; False when it cannot be kept.</summary>
        Public Function SaveDevice(ByVal dv As DeviceClass) As Boolean
            If dv Is Nothing OrElse mFile = "" Then Return False
            Try
                mDevices("K" & dv.ref.ToString) = New JsonDevice(dv)
                Return True
            Catch ex As Exception
                WriteMon("Multi-Device Export", "Device " & dv.ref.ToString & " could not be exported: " & ex.Message, "")
                Return False
            End Try
        End Function

        ''' <summary>Closes the export: writes the devices to the file.</summary>
        Public Sub CDConnection()
            If mFile = "" Then Exit Sub
            Try
                Dim s As New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto}
                IO.File.WriteAllText(mFile, Newtonsoft.Json.JsonConvert.SerializeObject(mDevices, s))
                WriteMon("Multi-Device Export", mDevices.Count.ToString & " device(s) exported to " & mFile, "")
            Catch ex As Exception
                WriteMon("Multi-Device Export", "Export to " & mFile & " failed: " & ex.Message, "")
            End Try
        End Sub

        ''' <summary>The export file is plain text: it takes no password.</summary>
        Public Sub ChangePassword(ByVal pw As String)
        End Sub
    End Class

#End Region

End Module
