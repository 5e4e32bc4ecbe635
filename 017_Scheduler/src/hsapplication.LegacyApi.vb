Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' The members of the legacy API that scripts, plug-ins and the remote clients call on hs and that
''' the other pieces do not hold: device lookups and values, the control API (CAPI), INI settings,
''' global variables, URL fetch, the old link registration forms, energy graphs and calculators.
''' </summary>
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IHSApplication

    ''' <summary>
    ''' The version of this API that clients and plug-ins compare against (APIVersion,
    ''' InterfaceVersion).
    ''' </summary>
    Private Const LEGACY_API_VERSION As Integer = 3

    ''' <summary>
    ''' One event callback waiting in cbqueue for the callback thread.
    ''' </summary>
    Friend Class objCallback
        Public Event_Type As HomeSeerAPI.Enums.HSEvent
        Public Parms As Object
    End Class

    ''' <summary>
    ''' In-process plug-ins by name, for Plugin and the plug-in pages.
    ''' </summary>
    Friend Shared plugin_coll As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Called once by the engine after it made the API object: clears what a previous run left in
    ''' the callback queue and the status change script list.
    ''' </summary>
    Friend Sub InitGC()
        Dim o As Object = Nothing
        Do While cbqueue.TryDequeue(o)
        Loop
        If gStatusChangeCBScript Is Nothing Then gStatusChangeCBScript = New List(Of Global_Vars2.StatusChangeItem)
    End Sub

#Region "Devices"

    Private Function DeviceByName(ByVal device_name As String) As DeviceClass
        If String.IsNullOrEmpty(device_name) Then Return Nothing
        Try
            Return GetDeviceRefUsingName(device_name)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The reference of the device with this name ("location name", "location2 name", ... or the
    ''' bare name), -1 when there is none.
    ''' </summary>
    Public Function GetDeviceRefByName(ByVal device_name As String) As Integer Implements IHSApplication.GetDeviceRefByName
        Dim dv As DeviceClass = DeviceByName(device_name)
        If dv Is Nothing Then Return -1
        Return dv.HSRef
    End Function

    ''' <summary>
    ''' The reference of the device with this address (or code, or name), -1 when there is none.
    ''' </summary>
    Public Function GetDeviceRef(ByVal sAddress As String) As Integer Implements IHSApplication.GetDeviceRef
        If String.IsNullOrEmpty(sAddress) Then Return -1
        Dim dv As DeviceClass = Nothing
        Try
            dv = Global_Utils.GetDeviceByAddress(sAddress)
            If dv Is Nothing Then dv = Global_Utils.GetDeviceByCode(sAddress)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then dv = DeviceByName(sAddress)
        If dv Is Nothing Then Return -1
        Return dv.HSRef
    End Function

    ''' <summary>
    ''' The device with this reference, Nothing when there is none.
    ''' </summary>
    Public Function GetDeviceByRef(ByVal dvRef As Integer) As DeviceClass Implements IHSApplication.GetDeviceByRef
        If dvRef < 1 Then Return Nothing
        Return Global_Utils.GetDeviceByRef(dvRef)
    End Function

    Public Function GetDevice(ByVal dvRef As Integer) As DeviceClass Implements IHSApplication.GetDevice
        Return GetDeviceByRef(dvRef)
    End Function

    ''' <summary>
    ''' An enumeration of all devices (clsDeviceEnumeration).
    ''' </summary>
    Public Function GetDeviceEnumerator() As Object Implements IHSApplication.GetDeviceEnumerator
        Return DV_Request(DeviceList_Request.Get_Enumerator, "")
    End Function

    ''' <summary>
    ''' An enumeration of the devices the user may see.
    ''' </summary>
    Public Function GetDeviceEnumeratorUser(ByVal user As String) As Object Implements IHSApplication.GetDeviceEnumeratorUser
        Return DV_Request(DeviceList_Request.Get_Enumerator, If(user, ""))
    End Function

    ''' <summary>
    ''' The reference of the device with this address (or code or name), -1 when there is none.
    ''' </summary>
    Public Function DeviceExists(ByVal sAddress As String) As Integer Implements IHSApplication.DeviceExists
        Return GetDeviceRef(sAddress)
    End Function

    ''' <summary>
    ''' Deletes the device; False when there is no such device.
    ''' </summary>
    Public Function DeleteDevice(ByVal dvRef As Integer) As Boolean Implements IHSApplication.DeleteDevice
        If Not Global_Utils.DeviceExists(dvRef) Then Return False
        Return DV_Request(DeviceList_Request.Delete_Device, dvRef)
    End Function

    Public Function DeviceValue(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceValue
        Return CInt(Math.Round(DeviceValueEx(dvRef)))
    End Function

    ''' <summary>
    ''' The value of the device, 0 when there is no such device.
    ''' </summary>
    Public Function DeviceValueEx(ByVal dvRef As Integer) As Double Implements IHSApplication.DeviceValueEx
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing Then Return 0
        Return dv.HSdevValue
    End Function

    Public Function DeviceValueByName(ByVal device_name As String) As Integer Implements IHSApplication.DeviceValueByName
        Dim dv As DeviceClass = DeviceByName(device_name)
        If dv Is Nothing Then Return 0
        Return CInt(Math.Round(dv.HSdevValue))
    End Function

    ''' <summary>
    ''' The string of the device, "" when there is no such device.
    ''' </summary>
    Public Function DeviceString(ByVal dvRef As Integer) As String Implements IHSApplication.DeviceString
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing Then Return ""
        Return Global_Utils.GetDeviceString(dv)
    End Function

    ''' <summary>
    ''' The string of the device with this address (or code or name).
    ''' </summary>
    Public Function DeviceString(ByVal sAddress As String) As String Implements IHSApplication.DeviceString
        Dim ref As Integer = GetDeviceRef(sAddress)
        If ref < 1 Then Return ""
        Return DeviceString(ref)
    End Function

    Public Function DeviceStringByName(ByVal device_name As String) As String Implements IHSApplication.DeviceStringByName
        Dim dv As DeviceClass = DeviceByName(device_name)
        If dv Is Nothing Then Return ""
        Return Global_Utils.GetDeviceString(dv)
    End Function

    ''' <summary>
    ''' Minutes since the device last changed, 0 when there is no such device.
    ''' </summary>
    Public Function DeviceTime(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceTime
        If GetDeviceByRef(dvRef) Is Nothing Then Return 0
        Return Global_Utils.GetDeviceTimeSinceChange(dvRef, Now)
    End Function

    Public Function DeviceTimeByName(ByVal device_name As String) As Integer Implements IHSApplication.DeviceTimeByName
        Dim dv As DeviceClass = DeviceByName(device_name)
        If dv Is Nothing Then Return 0
        Return Global_Utils.GetDeviceTimeSinceChange(dv, Now)
    End Function

    ''' <summary>
    ''' When the device last changed, Date.MinValue when there is no such device.
    ''' </summary>
    Public Function DeviceDateTime(ByVal dvRef As Integer) As Date Implements IHSApplication.DeviceDateTime
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing Then Return Date.MinValue
        Return dv.HSLast_Change
    End Function

    Public Function DeviceLastChangeRef(ByVal dvRef As Integer) As Date Implements IHSApplication.DeviceLastChangeRef
        Return DeviceDateTime(dvRef)
    End Function

    ''' <summary>
    ''' The reference of the device's parent: the root device that lists it among its associated
    ''' devices. 0 for a device that is no child, -1 when there is no such device.
    ''' </summary>
    Public Function GetDeviceParentRefByRef(ByVal dvRef As Integer) As Integer Implements IHSApplication.GetDeviceParentRefByRef
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing Then Return -1
        If dv.HSRelationship <> HomeSeerAPI.Enums.eRelationship.Child Then Return 0
        Dim kids() As Integer = dv.HSAssociatedDevices
        If kids IsNot Nothing Then
            For Each r As Integer In kids
                Dim p As DeviceClass = GetDeviceByRef(r)
                If p IsNot Nothing AndAlso p.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then Return r
            Next
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Sets the value of the device with this name (the old form of a status) and triggers what a
    ''' value change triggers.
    ''' </summary>
    Public Sub SetDeviceStatusByName(ByVal device_name As String, ByVal status As Integer) Implements IHSApplication.SetDeviceStatusByName
        fDEBUG_PI_CALLS("Calling SetDeviceStatusByName: Name: " & device_name & " Status: " & status.ToString)
        Dim dv As DeviceClass = DeviceByName(device_name)
        If dv Is Nothing Then Exit Sub
        SetDevValue(dv, status, True)
    End Sub

    ''' <summary>
    ''' The device with this name has a value other than 0.
    ''' </summary>
    Public Function IsOnByName(ByVal device_name As String) As Boolean Implements IHSApplication.IsOnByName
        Dim dv As DeviceClass = DeviceByName(device_name)
        If dv Is Nothing Then Return False
        Return dv.HSdevValue <> 0
    End Function

    ''' <summary>
    ''' The status pairs (Status or Both) of the device, Nothing when there is no such device.
    ''' </summary>
    Public Function DeviceVSP_GetAllStatus(ByVal dvRef As Integer) As VSVGPairs.VSPair() Implements IHSApplication.DeviceVSP_GetAllStatus
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing Then Return Nothing
        Return dv.VSPairs.GetStatusPairs()
    End Function

    ''' <summary>
    ''' The text the device's pair of the given kind gives for the value, "" when none covers it.
    ''' </summary>
    Public Function DeviceVSP_GetStatus(ByVal dvRef As Integer, ByVal Value As Double, ByVal ePairType As ePairStatusControl) As String Implements IHSApplication.DeviceVSP_GetStatus
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing Then Return ""
        Dim p As VSVGPairs.VSPair = dv.VSPairs.GetPairByValue(Value, ePairType)
        If p Is Nothing Then Return ""
        Return p.GetPairString(Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
    End Function

    ''' <summary>
    ''' The image the device's graphic pairs give for the value, "" when none covers it.
    ''' </summary>
    Public Function DeviceVGP_GetGraphic(ByVal dvRef As Integer, ByVal Value As Double) As String Implements IHSApplication.DeviceVGP_GetGraphic
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing Then Return ""
        Dim g As String = dv.VGPairs.GetGraphic(Value)
        If g Is Nothing Then Return ""
        Return g
    End Function

#End Region

#Region "Device properties set by a remote DeviceClass"

    ''' <summary>
    ''' The device for a property change of a remote DeviceClass; Nothing when there is none.
    ''' </summary>
    Private Function PropertyDevice(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty) As DeviceClass
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing Then
            WriteMon("Warning", "A device property (" & prop.ToString & ") was set for device " & dvRef.ToString & ", which does not exist.")
        End If
        Return dv
    End Function

    Private Sub PropertyChanged(ByVal dv As DeviceClass)
        SaveDevice(dv)
        SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, "Device Property Changed")
    End Sub

    Public Sub DeviceProperty_Int(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty, ByVal Value As Integer) Implements IHSApplication.DeviceProperty_Int
        Dim dv As DeviceClass = PropertyDevice(dvRef, prop)
        If dv Is Nothing Then Exit Sub
        Select Case prop
            Case HomeSeerAPI.Enums.eDeviceProperty.LinkedDevice
                dv.HSLinkedDevice = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Ref
                dv.HSRef = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Relationship
                dv.HSRelationship = CType(Value, HomeSeerAPI.Enums.eRelationship)
            Case HomeSeerAPI.Enums.eDeviceProperty.AssociatedDevices_Add
                dv.AssociatedDevice_Add(Nothing, Value)
            Case HomeSeerAPI.Enums.eDeviceProperty.AssociatedDevices_Remove
                dv.AssociatedDevice_Remove(Nothing, Value)
            Case HomeSeerAPI.Enums.eDeviceProperty.AssociatedDevices_ClearAll
                dv.AssociatedDevice_ClearAll(Nothing)
            Case Else
                Exit Sub
        End Select
        PropertyChanged(dv)
    End Sub

    Public Sub DeviceProperty_String(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty, ByVal Value As String) Implements IHSApplication.DeviceProperty_String
        Dim dv As DeviceClass = PropertyDevice(dvRef, prop)
        If dv Is Nothing Then Exit Sub
        Select Case prop
            Case HomeSeerAPI.Enums.eDeviceProperty.VoiceCommand : dv.HSVoiceCommand = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Attention : dv.HSAttention = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Address : dv.HSAddress = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Code : dv.HSCode = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Device_Type_String : dv.HSDevice_Type_String = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Image : dv.HSImage = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.ImageLarge : dv.HSImageLarge = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Interface : dv.HSInterface = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.InterfaceInstance : dv.HSInterfaceInstance = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Name : dv.HSName = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Location : dv.HSLocation = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Location2 : dv.HSLocation2 = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.ScaleText : dv.HSScaleText = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.ScriptName : dv.HSScriptName = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.ScriptFunc : dv.HSScriptFunc = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.StringSelected : dv.HSStringSelected = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.UserNote : dv.HSUserNote = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.UserAccess : dv.HSUserAccess = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.OLD_Values : dv.OLD_Values(Nothing) = Value
            Case Else
                Exit Sub
        End Select
        PropertyChanged(dv)
    End Sub

    Public Sub DeviceProperty_StrArray(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty, ByVal Value As String()) Implements IHSApplication.DeviceProperty_StrArray
        Dim dv As DeviceClass = PropertyDevice(dvRef, prop)
        If dv Is Nothing Then Exit Sub
        Select Case prop
            Case HomeSeerAPI.Enums.eDeviceProperty.AdditionalDisplayData : dv.HSAdditionalDisplayData = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.StringSelected : dv.HSStringSelected = Value
            Case Else
                Exit Sub
        End Select
        PropertyChanged(dv)
    End Sub

    Public Sub DeviceProperty_Boolean(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty, ByVal Value As Boolean) Implements IHSApplication.DeviceProperty_Boolean
        Dim dv As DeviceClass = PropertyDevice(dvRef, prop)
        If dv Is Nothing Then Exit Sub
        Select Case prop
            Case HomeSeerAPI.Enums.eDeviceProperty.Can_Dim : dv.HSCan_Dim = Value
            Case HomeSeerAPI.Enums.eDeviceProperty.Status_Support : dv.HSStatus_Support = Value
            Case Else
                Exit Sub
        End Select
        PropertyChanged(dv)
    End Sub

    Public Sub DeviceProperty_Date(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty, ByVal Value As Date) Implements IHSApplication.DeviceProperty_Date
        Dim dv As DeviceClass = PropertyDevice(dvRef, prop)
        If dv Is Nothing Then Exit Sub
        If prop <> HomeSeerAPI.Enums.eDeviceProperty.Last_Change Then Exit Sub
        dv.HSLast_Change = Value
        PropertyChanged(dv)
    End Sub

    Public Sub DeviceProperty_DevType(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty, ByVal Value As DeviceTypeInfo_m.DeviceTypeInfo) Implements IHSApplication.DeviceProperty_DevType
        Dim dv As DeviceClass = PropertyDevice(dvRef, prop)
        If dv Is Nothing Then Exit Sub
        If prop <> HomeSeerAPI.Enums.eDeviceProperty.DeviceType Then Exit Sub
        dv.HSDeviceType = Value
        PropertyChanged(dv)
    End Sub

    Public Sub DeviceProperty_PlugData(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty, ByVal Value As PlugExtraData.clsPlugExtraData) Implements IHSApplication.DeviceProperty_PlugData
        Dim dv As DeviceClass = PropertyDevice(dvRef, prop)
        If dv Is Nothing Then Exit Sub
        If prop <> HomeSeerAPI.Enums.eDeviceProperty.PlugExtraData Then Exit Sub
        dv.HSPlugExtraData = Value
        PropertyChanged(dv)
    End Sub

    Public Sub DeviceProperty_dvMISC(ByVal dvRef As Integer, ByVal prop As HomeSeerAPI.Enums.eDeviceProperty, ByVal Value As HomeSeerAPI.Enums.dvMISC) Implements IHSApplication.DeviceProperty_dvMISC
        Dim dv As DeviceClass = PropertyDevice(dvRef, prop)
        If dv Is Nothing Then Exit Sub
        Select Case prop
            Case HomeSeerAPI.Enums.eDeviceProperty.MISC_Set : dv.dvMISC_Set(Value)
            Case HomeSeerAPI.Enums.eDeviceProperty.MISC_Clear : dv.dvMISC_Clear(Value)
            Case Else
                Exit Sub
        End Select
        PropertyChanged(dv)
    End Sub

#End Region

#Region "Control API"

    Public Function CAPIGetStatus(ByVal dvRef As Integer) As CAPI.CAPIStatus Implements IHSApplication.CAPIGetStatus
        Return CAPICode.CAPIGetStatus(dvRef)
    End Function

    ''' <summary>
    ''' The controls of the device, one for each value of a range.
    ''' </summary>
    Public Function CAPIGetControl(ByVal dvRef As Integer) As CAPI.CAPIControl() Implements IHSApplication.CAPIGetControl
        Return CAPIGetControlEx(dvRef, False)
    End Function

    Public Function CAPIGetControlEx(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As CAPI.CAPIControl() Implements IHSApplication.CAPIGetControlEx
        Dim list As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dvRef, SingleRangeEntry)
        If list Is Nothing Then Return Nothing
        Return list.ToArray
    End Function

    ''' <summary>
    ''' The device's control with this label (case ignored unless ExactCase; the label only has to
    ''' contain the text when Contains), Nothing when there is none.
    ''' </summary>
    Public Function CAPIGetSingleControl(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean, ByVal Label As String, Optional ByVal ExactCase As Boolean = False, Optional ByVal Contains As Boolean = False) As CAPI.CAPIControl Implements IHSApplication.CAPIGetSingleControl
        If Label Is Nothing Then Return Nothing
        Dim list As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dvRef, SingleRangeEntry)
        If list Is Nothing Then Return Nothing
        Dim cmp As StringComparison = If(ExactCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        For Each cc As CAPI.CAPIControl In list
            Dim l As String = If(cc.Label, "")
            If Contains Then
                If l.IndexOf(Label, cmp) >= 0 Then Return cc
            ElseIf String.Equals(l.Trim, Label.Trim, cmp) Then
                Return cc
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The device's control for the use (on, off, dim ...), Nothing when there is none.
    ''' </summary>
    Public Function CAPIGetSingleControlByUse(ByVal dvRef As Integer, ByVal UseType As ePairControlUse) As CAPI.CAPIControl Implements IHSApplication.CAPIGetSingleControlByUse
        Dim list As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dvRef, True)
        If list Is Nothing Then Return Nothing
        For Each cc As CAPI.CAPIControl In list
            If cc.ControlUse = UseType Then Return cc
        Next
        Return Nothing
    End Function

    Public Function CAPIControlHandler(ByVal CC As CAPI.CAPIControl) As CAPI.CAPIControlResponse Implements IHSApplication.CAPIControlHandler
        If CC IsNot Nothing Then fDEBUG_PI_CALLS("Calling CAPIControlHandler: Ref: " & CC.Ref.ToString & " Label: " & CC.Label)
        Return CAPICode.CAPIControlHandler(CC)
    End Function

#End Region

#Region "Settings, variables, URLs, scripts"

    ''' <summary>
    ''' A value of an INI file in the config folder (the main settings file when FileName is "").
    ''' </summary>
    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String Implements IHSApplication.GetINISetting
        Return GetSettingWithFile("", section, key, default_val, FileName)
    End Function

    Public Function CreateVar(ByVal Name As String) As String Implements IHSApplication.CreateVar
        Return CreateVar_Real(Name)
    End Function

    Public Function SaveVar(ByVal Name As String, ByVal obj As Object) As String Implements IHSApplication.SaveVar
        Return SaveVar_Real(Name, obj)
    End Function

    Public Function GetVar(ByVal Name As String) As Object Implements IHSApplication.GetVar
        Return GetVar_Real(Name)
    End Function

    Public Sub DeleteVar(ByVal Name As String) Implements IHSApplication.DeleteVar
        DeleteVar_Real(Name)
    End Sub

    ''' <summary>
    ''' Fetches a page over HTTP and returns its text (without tags when strip_tags is set).
    ''' </summary>
    Public Function GetURL(ByVal host As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, Optional ByVal UTF8 As Boolean = False) As String Implements IHSApplication.GetURL
        Return UpdaterGetURL(host, page, strip_tags, port, UTF8)
    End Function

    ''' <summary>
    ''' Backs the configuration up (locally) before the updater replaces files.
    ''' </summary>
    Public Sub _s74jbkup2() Implements IHSApplication._s74jbkup2
        Try
            BackupManager.BackupConfigStart(True)
        Catch ex As Exception
            WriteMon("Warning", "Backing up the configuration before the update failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a script file into the scripts folder (or into dest when given).
    ''' </summary>
    Public Function InstallScript(ByVal source As String, ByVal dest As String) As Boolean Implements IHSApplication.InstallScript
        Try
            If String.IsNullOrEmpty(source) OrElse Not IO.File.Exists(source) Then Return False
            Dim folder As String = dest
            If String.IsNullOrEmpty(folder) Then folder = IO.Path.Combine(gExePath, "scripts")
            If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
            IO.File.Copy(source, IO.Path.Combine(folder, IO.Path.GetFileName(source)), True)
            Return True
        Catch ex As Exception
            WriteMon("Error", "Installing script " & source & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A script of this name (path or file name) is running.
    ''' </summary>
    Public Function IsScriptRunning(ByVal scr As String) As Boolean Implements IHSApplication.IsScriptRunning
        If String.IsNullOrEmpty(scr) Then Return False
        Dim name As String = IO.Path.GetFileName(scr.Trim)
        SyncLock gScrActiveLock
            For ct As Integer = 0 To UBound(gScrActive)
                Dim s As String = gScrActive(ct)
                If String.IsNullOrEmpty(s) Then Continue For
                If String.Equals(s, scr, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(IO.Path.GetFileName(s), name, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' The text with its replacement variables filled in.
    ''' </summary>
    Public Function ReplaceVariables(ByVal strIn As String) As String Implements IHSApplication.ReplaceVariables
        If strIn Is Nothing Then Return ""
        Return ReplacementVariables(strIn)
    End Function

    ''' <summary>
    ''' The address this computer serves on.
    ''' </summary>
    Public Function GetIPAddress() As String Implements IHSApplication.GetIPAddress
        Return gHostIP
    End Function

    ''' <summary>
    ''' The event with this name, Nothing when there is none.
    ''' </summary>
    Public Function GetEventEx(ByVal Name As String) As EventClass Implements IHSApplication.GetEventEx
        If String.IsNullOrEmpty(Name) OrElse EventManager Is Nothing Then Return Nothing
        Return EventManager.GetEvent(Name)
    End Function

#End Region

#Region "Connection, versions, plug-ins"

    Public ReadOnly Property APIVersion() As Double Implements IHSApplication.APIVersion
        Get
            Return LEGACY_API_VERSION
        End Get
    End Property

    Public ReadOnly Property InterfaceVersion() As Integer Implements IHSApplication.InterfaceVersion
        Get
            Return LEGACY_API_VERSION
        End Get
    End Property

    ''' <summary>
    ''' The version of the Z-Wave controller's serial API, 0 without a controller.
    ''' </summary>
    Public Function ZwaveAPIVersion() As Integer Implements IHSApplication.ZwaveAPIVersion
        Try
            If gZwave Is Nothing OrElse gZwave.zwave1 Is Nothing Then Return 0
            Return gZwave.zwave1.SerialAPIVersion
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The engine is still starting up.
    ''' </summary>
    Public Function AppStarting(ByVal wait As Boolean) As Boolean Implements IHSApplication.AppStarting
        If wait Then
            Do While gloading
                Threading.Thread.Sleep(100)
            Loop
        End If
        Return gloading
    End Function

    ''' <summary>
    ''' A remote client logs on: "" when the user and password are valid, else the reason. A
    ''' plug-in process that connects without an address registers under its name (user).
    ''' </summary>
    Public Function Connect(ByVal user As String, ByVal password As String, Optional ByVal ipaddr As String = "") As String Implements IHSApplication.Connect
        If String.IsNullOrEmpty(ipaddr) Then
            If String.IsNullOrEmpty(user) Then Return "No name given"
            WriteMon("Info", "Remote plug-in connected: " & user)
            gHSPI.AddRemotePlugin(user, "", CurrentClient)
            Return ""
        End If
        If Not CheckUser(user, password) Then
            WriteMon("Warning", "Remote client connection refused from " & ipaddr & " User: " & user)
            Return "Not Authorized"
        End If
        WriteMon("Info", "Remote client connected from " & ipaddr & " User: " & user)
        RemoteClients.AddCaller()
        Return ""
    End Function

    ''' <summary>
    ''' The in-process plug-in of this name, Nothing when none is loaded.
    ''' </summary>
    Public Function Plugin(ByVal plugin_name As String) As Object Implements IHSApplication.Plugin
        If String.IsNullOrEmpty(plugin_name) Then Return Nothing
        SyncLock plugin_coll
            Dim o As Object = Nothing
            If plugin_coll.TryGetValue(plugin_name, o) Then Return o
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' The licence of the program is registered (or in its trial).
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IHSApplication.IsLicensed
        Return clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED
    End Function

    ''' <summary>
    ''' The old form of RegisterLinkEx: an in-process plug-in registers an object with link,
    ''' linktext and page_title fields as its page.
    ''' </summary>
    Public Sub RegisterLinkEx(ByVal obj As Object, ByVal plugin_name As String) Implements IHSApplication.RegisterLinkEx
        Dim wpd As WebPageDesc = LinkFromObject(obj, plugin_name)
        If wpd Is Nothing Then Exit Sub
        SyncLock plugin_coll
            If Not plugin_coll.ContainsKey(plugin_name) Then plugin_coll.Add(plugin_name, obj)
        End SyncLock
        gWebServer.RegisterLinkEx(wpd, obj)
    End Sub

    ''' <summary>
    ''' Registers the plug-in's configuration page (an object with link, linktext and page_title)
    ''' in the configuration links, one a plug-in, with the object that registered it.
    ''' </summary>
    Public Sub RegisterConfigLink(ByVal obj As Object, ByVal plugin_name As String) Implements IHSApplication.RegisterConfigLink
        Dim wpd As WebPageDesc = LinkFromObject(obj, plugin_name)
        If wpd Is Nothing Then Exit Sub
        SyncLock plugin_coll
            If Not plugin_coll.ContainsKey(plugin_name) Then plugin_coll.Add(plugin_name, obj)
        End SyncLock
        SyncLock gRegConfLinks.SyncRoot
            gRegConfLinks(wpd.plugInName) = New Web_Server.RegLinks With {.wpdObj = wpd, .obj_ref = obj, .plugin_name = wpd.plugInName}
        End SyncLock
    End Sub

    ''' <summary>
    ''' The old form of RegisterHelpLink: a plug-in's help page by URL and text.
    ''' </summary>
    Public Sub RegisterHelpLink(ByVal url As String, ByVal link_text As String, ByVal plugin_name As String, ByVal plugin_instance As String) Implements IHSApplication.RegisterHelpLink
        Dim wpd As New WebPageDesc
        wpd.link = If(url, "")
        wpd.linktext = If(link_text, "")
        wpd.page_title = wpd.linktext
        wpd.plugInName = If(plugin_name, "")
        wpd.plugInInstance = If(plugin_instance, "")
        RegisterHelpLink(wpd)
    End Sub

    Private Function LinkFromObject(ByVal obj As Object, ByVal plugin_name As String) As WebPageDesc
        If obj Is Nothing Then Return Nothing
        Dim wpd As New WebPageDesc
        Try
            wpd.link = CStr(obj.link)
            wpd.linktext = CStr(obj.linktext)
            wpd.page_title = CStr(obj.page_title)
        Catch ex As Exception
            WriteMon("Error", "Registering a page of " & plugin_name & ": the object has no link, linktext or page_title (" & ex.Message & ")")
            Return Nothing
        End Try
        wpd.plugInName = If(plugin_name, "")
        Return wpd
    End Function

#End Region

#Region "Energy"

    ''' <summary>
    ''' The calculator of the device with this name, Nothing when there is none.
    ''' </summary>
    Public Function Energy_GetCalcByName(ByVal dvRef As Integer, ByVal Name As String) As EnergyAPIModule.EnergyCalcData Implements IHSApplication.Energy_GetCalcByName
        Dim oEnergy As EnergyMod.Energy = EnergyOf(dvRef)
        If oEnergy Is Nothing Then Return Nothing
        Return oEnergy.GetCalcByName(Name)
    End Function

    ''' <summary>
    ''' The calculator of the device at this position, Nothing when there is none.
    ''' </summary>
    Public Function Energy_GetCalcByIndex(ByVal dvRef As Integer, ByVal Index As Integer) As EnergyAPIModule.EnergyCalcData Implements IHSApplication.Energy_GetCalcByIndex
        Dim oEnergy As EnergyMod.Energy = EnergyOf(dvRef)
        If oEnergy Is Nothing Then Return Nothing
        Return oEnergy.GetCalcByIndex(Index)
    End Function

    Private Function EnergyOf(ByVal dvRef As Integer) As EnergyMod.Energy
        Try
            If EnergyList.ContainsKey("K" & dvRef.ToString) Then Return CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Function Energy_GetGraphData(ByVal ID As Integer) As EnergyAPIModule.EnergyGraphData Implements IHSApplication.Energy_GetGraphData
        If HSDBEnergy Is Nothing Then Return Nothing
        Return HSDBEnergy.GetGraphData(ID)
    End Function

    ''' <summary>
    ''' Saves the graph data (a new one when its ID is 0) and returns its ID.
    ''' </summary>
    Public Function Energy_SaveGraphData(ByVal Data As EnergyAPIModule.EnergyGraphData) As Integer Implements IHSApplication.Energy_SaveGraphData
        If HSDBEnergy Is Nothing OrElse Data Is Nothing Then Return -1
        Return HSDBEnergy.SaveGraphData(Data)
    End Function

    ''' <summary>
    ''' The IDs and names of all graph data.
    ''' </summary>
    Public Function Energy_GetGraphDataIDs() As SortedList(Of Integer, String) Implements IHSApplication.Energy_GetGraphDataIDs
        Dim ret As New SortedList(Of Integer, String)
        If HSDBEnergy Is Nothing Then Return ret
        Dim dt As System.Data.DataTable = HSDBEnergy.ProcessSQL("SELECT [ID], [Name] FROM [GraphData]")
        If dt Is Nothing Then Return ret
        For Each row As System.Data.DataRow In dt.Rows
            Dim id As Integer = Convert.ToInt32(row("ID"))
            If Not ret.ContainsKey(id) Then ret.Add(id, Convert.ToString(row("Name")))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The references of the energy devices with their names (with location when
    ''' include_location is set).
    ''' </summary>
    Public Function Energy_GetEnergyRefs(ByVal include_location As Boolean) As SortedList(Of Integer, String) Implements IHSApplication.Energy_GetEnergyRefs
        Dim ret As New SortedList(Of Integer, String)
        If HSDBEnergy Is Nothing Then Return ret
        Dim refs As List(Of Integer) = HSDBEnergy.GetEnergy_Refs()
        If refs Is Nothing Then Return ret
        For Each r As Integer In refs
            If ret.ContainsKey(r) Then Continue For
            Dim dv As DeviceClass = GetDeviceByRef(r)
            If dv Is Nothing Then Continue For
            If include_location Then
                ret.Add(r, Global_Utils.DeviceName(dv))
            Else
                ret.Add(r, dv.HSName)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' A bar graph of the device's energy between two dates (days back from today when the
    ''' numbers are small, else yyyyMMdd), one bar per day. reftype "1" graphs the cost (amount
    ''' times rate), else the amount. colorspec is the bar color (name or #RRGGBB).
    ''' </summary>
    Public Function Energy_GetGraph(ByVal dvRef As Integer, ByVal reftype As String, ByVal startdate As Integer, ByVal enddate As Integer, ByVal colorspec As String) As System.Drawing.Image Implements IHSApplication.Energy_GetGraph
        Dim dStart As Date = GraphDate(startdate)
        Dim dEnd As Date = GraphDate(enddate)
        If dEnd < dStart Then
            Dim t As Date = dStart : dStart = dEnd : dEnd = t
        End If
        dEnd = dEnd.Date.AddDays(1)
        Dim data As List(Of EnergyAPIModule.EnergyData) = Energy_GetArchiveData(dvRef, dStart, dEnd)
        Dim days As Integer = Math.Max(1, CInt((dEnd - dStart.Date).TotalDays))
        Dim sums(days - 1) As Double
        If data IsNot Nothing Then
            For Each d As EnergyAPIModule.EnergyData In data
                Dim i As Integer = CInt(Math.Floor((d.Amount_Start.Date - dStart.Date).TotalDays))
                If i < 0 OrElse i >= days Then Continue For
                sums(i) += If(reftype = "1", d.Amount * d.Rate, d.Amount)
            Next
        End If
        Dim barColor As System.Drawing.Color = System.Drawing.Color.SteelBlue
        Try
            If Not String.IsNullOrEmpty(colorspec) Then barColor = System.Drawing.ColorTranslator.FromHtml(colorspec)
        Catch ex As Exception
        End Try
        Dim w As Integer = 400, h As Integer = 200
        Dim bmp As New System.Drawing.Bitmap(w, h)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
            g.Clear(System.Drawing.Color.White)
            Dim max As Double = 0
            For Each v As Double In sums
                If v > max Then max = v
            Next
            Dim bw As Single = CSng(w) / days
            Using br As New System.Drawing.SolidBrush(barColor)
                For i As Integer = 0 To days - 1
                    If max <= 0 Then Exit For
                    Dim bh As Single = CSng(sums(i) / max * (h - 10))
                    g.FillRectangle(br, i * bw + 1, h - bh, Math.Max(1.0F, bw - 2), bh)
                Next
            End Using
        End Using
        Return bmp
    End Function

    Private Function GraphDate(ByVal n As Integer) As Date
        If n > 19000000 Then
            Dim d As Date
            If Date.TryParseExact(n.ToString, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
        End If
        Return Now.Date.AddDays(-Math.Abs(n))
    End Function

#End Region

End Class
