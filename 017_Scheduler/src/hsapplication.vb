' Serves as the host-side controller object that connected plugins call through the SCS service,
' answering modern SDK requests by translating them onto the legacy device list, plugin registry
' and web server. A plugin first calls RegisterPlugin, which records the calling client and its
' proxy so later calls can find the plugin by ID. Page registration goes through the shared web
' server and the gRegDeviceIncLinks dictionary. Device creation builds legacy DeviceClass records
' in DeviceListSync, links parents and features through AssociatedDevices and saves each record to
' the database. Lookups convert legacy devices back to HsDevice and return Nothing instead of
' throwing.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk.Logging
Imports HSCF.Communication.Scs.Communication.Messages
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeerUtil
Imports Microsoft.VisualBasic.CompilerServices
Imports Scheduler.Classes
Imports Scheduler.AlvoTra
Imports Scheduler.Modules
Imports Scheduler.Util.Devices
Imports HS=HomeSeerAPI
Imports HA=HomeSeerAPI.Variants
Imports Constants = HomeSeer.PluginSdk.Constants
Imports System.Collections.Concurrent
Imports System.Threading


<Serializable()>
<ComClass(hsapplication.ClassId, hsapplication.InterfaceId, hsapplication.EventsId)>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Partial Public Class hsapplication
	Inherits ScsService
    Implements IHsController
    Implements HS.IHSApplication


	''' <summary>
	''' ClassId, EventsId and InterfaceId are the identifiers handed to the ComClass attribute, so
	''' changing any of them changes the COM identity of this class.
	''' </summary>
	Public Const ClassId As String = "64349124-0582-498A-A54F-C5C61984D633"

	Public Const EventsId As String = "15BAEFB2-37FA-450F-9DCD-AC9ED3C7B4C0"

	Public Const InterfaceId As String = "26A29DBD-B67D-445A-AF26-374F69B52B6B"

	' Events
	Public Event dummy As dummyEventHandler

	Public evref As Integer

	Public gLastX10 As String

	''' <summary>
	''' Shared, so a single list is seen by every instance of this class.
	''' </summary>
	Public Shared RemotePages As New SortedList

    Friend Shared gStatusChangeCBScript As List(Of Global_Vars2.StatusChangeItem)

	Private gMEDIAFilename As String

	Private Const MAX_DYN_COM_PORTS As Integer = 8

	''' <summary>
	''' The per-port buffers are declared with an upper bound of MAX_DYN_COM_PORTS, so each array
	''' has 9 slots, indexed 0 through 8.
	''' </summary>
	Private msbuf(MAX_DYN_COM_PORTS) As String

	Private mscfunc(MAX_DYN_COM_PORTS) As String

	Private mscmode(MAX_DYN_COM_PORTS) As Integer

	Private mscscript(MAX_DYN_COM_PORTS) As String

	Private mscterm(MAX_DYN_COM_PORTS) As String

	''' <summary>
	''' ConcurrentQueue lets several threads enqueue without locking; the AutoResetEvent below
	''' releases one waiting thread per Set and then resets itself.
	''' </summary>
	Public cbqueue As New ConcurrentQueue(Of Object)

	Private cbth As Thread

	Private cbev As New AutoResetEvent(False)

	Private CbQueueFullMessageDisplayed As Boolean

	''' <summary>
	''' Resolves the requested file against the Config folder and refuses any path that ends up
	''' outside it. For example, fileName "..\x.ini" normalizes to gExePath\x.ini, which does not
	''' start with configDir, so an empty dictionary comes back.
	''' </summary>
	Public Function GetIniSectionDict(section As String, fileName As String) As Dictionary(Of String, String) Implements IHsController.GetIniSection
		Dim configDir As String = System.IO.Path.GetFullPath(gExePath & "\Config\")
		Dim path As String = System.IO.Path.GetFullPath(configDir & fileName)
		If Not path.StartsWith(configDir, StringComparison.OrdinalIgnoreCase) Then
			Return New Dictionary(Of String, String)
		End If
		Dim api As New CiniFile() With {.INIFile = path}
		Return api.GetSectionDict(section)

	End Function

	''' <summary>
	''' Returns True only when the plugin was added; both the colon check and the Catch fall through
	''' to End Function, which returns the Boolean default False.
	''' </summary>
	Public Function RegisterPlugin(PluginId As String, PluginName As String) As Boolean Implements IHsController.RegisterPlugin

		Try
            If PluginName Is Nothing Then
                PluginName = ""
            End If

			' Exit Try skips the AddExePlugin call, so a name such as "Foo:1" is rejected with
			' nothing recorded.
			If PluginName.Contains(":") Then
				WriteMon("Error", $"Plugin cannot connect, plugin name cannot contain "":"". IP:{ Me.CurrentClient.ipaddress.ToString()}")
				Exit Try
			End If

			Dim client = CurrentClient
			' Stores the client's callback proxy together with the client and its IP, which is
			' what GetPluginHolderByID and the registration lookups later read.
			gHSPI.AddExePlugin(PluginId, client.GetClientProxy(Of IPlugin), client, client.ipaddress)


			If Not PluginName = "" Then
				WriteMon("Info", $"Plugin { PluginId} with instance { PluginName} has connected. IP:{ CurrentClient.ipaddress.ToString()}")
			Else
				WriteMon("Info", $"Plugin { PluginId} has connected. IP:{ CurrentClient.ipaddress.ToString()}")
			End If
			Return True

		Catch ex As Exception
			WriteMon("Error", "When plugin attempted to connect:" & " " & ex.Message & " IP:" + CurrentClient.ipaddress.ToString())
		End Try

	End Function

	''' <summary>
	''' Builds a non-JUI link of the form "PluginId/pageFilename", for example
	''' "MyPlugin/config.html", and labels it with the registered plugin name. Any exception,
	''' including one caused by an unknown PluginId, is discarded and no link is added.
	''' </summary>
	Public Sub RegisterFeaturePage(PluginId As String, pageFilename As String, LinkText As String) Implements IHsController.RegisterFeaturePage
		Try

			Dim pp = gHSPI.GetPluginHolderByID(PluginId)
			Dim wpd As New HomeSeerAPI.WebPageDesc
			wpd.link = PluginId & "/" & pageFilename
			wpd.linktext = LinkText
			wpd.PluginID = PluginId
			wpd.plugInName = pp.PluginName
			wpd.IsJUI = False
			wpd.JUIPageType = 2 ' PageType.FeaturePage
			gWebServer.RegisterLinkEx(wpd)


		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Rebuilds the same link string and IDs that RegisterFeaturePage used, so the web server can
	''' match the entry to remove; link text is not set here.
	''' </summary>
	Public Sub UnregisterFeaturePage(pluginId As String, pageFilename As String) Implements IHsController.UnregisterFeaturePage
		Try
			Dim pp = gHSPI.GetPluginHolderByID(pluginId)
			Dim wpd As New HomeSeerAPI.WebPageDesc
			wpd.link = pluginId & "/" & pageFilename
			wpd.PluginID = pluginId
			wpd.plugInName = pp.PluginName
			wpd.IsJUI = False
			wpd.JUIPageType = 2 'PageType.FeaturePage
			gWebServer.UnRegisterLink(wpd)
		Catch ex As Exception

		End Try
	End Sub


	''' <summary>
	''' Keeps one device-inclusion link per plugin and also registers the same page as a feature
	''' page. If the plugin is not found by GetCLSPlugin, plugInName stays unset.
	''' </summary>
	Public Sub RegisterDeviceIncPage(pluginId As String, pageFilename As String, linkText As String) Implements IHsController.RegisterDeviceIncPage
		Try
			Dim wpd As New HomeSeerAPI.WebPageDesc
			wpd.PluginID = pluginId
			wpd.link = pluginId & "/" & pageFilename
			wpd.linktext = linkText

			Dim clsp As clsPlugInfo = gHSPI.GetCLSPlugin(pluginId)
			If clsp IsNot Nothing Then
				wpd.plugInName = clsp.PluginName
			End If

			' A second registration by the same plugin replaces the earlier descriptor instead of
			' adding another one.
			If gRegDeviceIncLinks.ContainsKey(pluginId) Then
				gRegDeviceIncLinks(pluginId) = wpd
			Else
				gRegDeviceIncLinks.Add(pluginId, wpd)
			End If

			RegisterFeaturePage(pluginId, pageFilename, linkText)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Only the dictionary entry is removed; the feature page registered alongside it by
	''' RegisterDeviceIncPage stays listed until UnregisterFeaturePage is called.
	''' </summary>
	Public Sub UnregisterDeviceIncPage(pluginId As String) Implements IHsController.UnregisterDeviceIncPage
		Try
			If gRegDeviceIncLinks.ContainsKey(pluginId) Then
				gRegDeviceIncLinks.Remove(pluginId)
			End If
		Catch ex As Exception

		End Try
	End Sub

    ''' <summary>
    ''' Maps the legacy edition value to the SDK enum through PluginLegacyTypeUtil.
    ''' </summary>
    Public Function IHsController_GetHSEdition() As Constants.editions Implements IHsController.GetHSEdition
        Return PluginLegacyTypeUtil.ToModernType(GetHSEdition())
    End Function


    ''' <summary>
    ''' SetLocationsList fills three lists in one pass; this method returns the first list and
    ''' discards the other two.
    ''' </summary>
    Public Function GetLocationsList() As SortedList Implements IHsController.GetLocationsList
        Dim LocationsList As New SortedList
        Dim Locations2List As New SortedList
        Dim zoneslist As New SortedList

        SetLocationsList(LocationsList, Locations2List, zoneslist, "Any", False)
        Return LocationsList
    End Function

    ''' <summary>
    ''' Same call as GetLocationsList, but returns the second list.
    ''' </summary>
    Public Function GetLocations2List() As SortedList Implements IHsController.GetLocations2List
        Dim LocationsList As New SortedList
        Dim Locations2List As New SortedList
        Dim zoneslist As New SortedList

        SetLocationsList(LocationsList, Locations2List, zoneslist, "Any", False)
        Return Locations2List
    End Function


	''' <summary>
	''' Result codes: 0 when the plugin is not in TifList or the lookup throws, 4 ready, 3 licensed,
	''' 2 trial, 1 unlicensed or any other mode. RegistrationStatus on the plugin record is updated
	''' to the matching text.
	''' </summary>
	Public Function CheckRegistrationStatus(piname As String) As Integer Implements IHsController.CheckRegistrationStatus
		' TifList keys carry a trailing colon, so plugin "Foo" is looked up as "Foo:".
		Dim pi As clsPlugInfo = DirectCast(gHSPI.TifList.Item(piname & ":"), clsPlugInfo)
		If pi Is Nothing Then
			Return 0
		End If
		If pi.AccessLevel = 1 Then
			Return 3
		End If        'Enterprise makes us licensed
		Dim ipr As HS.Enums.REGISTRATION_MODES = HS.Enums.REGISTRATION_MODES.E_UNLICENSED
		pi.RegistrationStatus = "Unlicensed"
		Try
			ipr = GetRegistrationStatus(pi.PluginName, False, False, pi.HSOwned, pi.ID)
		Catch ex As Exception
			Return 0
		End Try
		Select Case ipr
			Case HS.Enums.REGISTRATION_MODES.E_READY
				pi.RegistrationStatus = "Ready to License"
				Return 4
			Case HS.Enums.REGISTRATION_MODES.E_LICENSED
				pi.RegistrationStatus = "Licensed"
				Return 3
			Case HS.Enums.REGISTRATION_MODES.E_TRIAL
				pi.RegistrationStatus = "Trial"
				Return 2
			Case HS.Enums.REGISTRATION_MODES.E_UNLICENSED
				pi.RegistrationStatus = "Unlicensed"
				Return 1
		End Select
		Return 1
	End Function

    Public Function Modern_GetOsType() As Integer Implements IHsController.GetOsType
        Return Convert.ToInt32(GetOSType())
    End Function

    ''' <summary>
    ''' Creates the root device and then one legacy device per feature, linking them both ways
    ''' before saving. Each feature is saved inside the loop; the root is saved last, once it holds
    ''' every feature ref.
    ''' </summary>
    Public Function CreateDevice(deviceData As NewDeviceData) As Integer Implements IHsController.CreateDevice

        Dim dv = NewDeviceEx(CStr(deviceData.Device(EProperty.Name)))
        ' The object returned by NewDeviceEx is replaced by the entry stored in DeviceListSync
        ' under "K" plus the ref, so the changes below land on the listed record.
        dv = CType(DeviceListSync.Item("K" & dv.HSRef), DeviceClass)
        dv.Version = 4
        For Each de As KeyValuePair(Of EProperty, Object) In deviceData.Device
            Try
                ' Skipped here because the root's associations and attributes are set from the
                ' features after the loop.
                If de.Key = EProperty.AssociatedDevices Or de.Key = EProperty.Attributes Then Continue For
                DeviceExtensions.SetPropertyByType(dv, de.Key, de.Value)
            Catch ex1 As Exception
            End Try
        Next

        Dim associatedDevices As New HashSet(Of Integer)
        Dim childDevices As New HashSet(Of Integer)
        ' Holds only the root's ref and becomes the AssociatedDevices value of every feature.
        childDevices.Add(dv.HSRef)
        Dim attribute As Integer = 1
        For Each dr As Dictionary(Of EProperty, Object) In deviceData.FeatureData
            Dim dc = NewDeviceEx(CStr(dr(EProperty.Name)))
            associatedDevices.Add(dc.HSRef)
            dc = CType(DeviceListSync("K" & dc.HSRef), DeviceClass)
            dc.Version = 4
            DeviceExtensions.SetPropertyByType(dc, EProperty.AssociatedDevices, childDevices)
            ' Features are numbered in input order; with two features, the first gets Attributes 1
            ' and the second gets 2, and the root then holds AssociatedDevices {ref1, ref2}.
            DeviceExtensions.SetPropertyByType(dc, EProperty.Attributes, attribute) : attribute += 1
            For Each de As KeyValuePair(Of EProperty, Object) In dr
                Select Case de.Key
                    Case EProperty.StatusControls
                        Dim slist = DirectCast(de.Value, Devices.Controls.StatusControlCollection)
                        For Each sc As Devices.Controls.StatusControl In slist.Values
                            Me.AddStatusControlToFeature(dc.HSRef, sc)
                        Next

                    Case EProperty.StatusGraphics
                        Dim glist = DirectCast(de.Value, StatusGraphicCollection)
                        For Each sg As StatusGraphic In glist.Values
                            Me.AddStatusGraphicToFeature(dc.HSRef, sg)
                        Next

                    Case EProperty.Value
                        'there is a legacy issue with setting the value for a feature: there are two places 
                        'where it needs to set, in the feature object and in the newdevvalue object
                        'see ticket 840
                        DeviceExtensions.SetPropertyByType(dc, de.Key, de.Value)
                        dc.NewDevValue = CDbl(de.Value)

                    Case Else
                        DeviceExtensions.SetPropertyByType(dc, de.Key, de.Value)
                End Select
            Next
            Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dc, dc.HSRef)
        Next
        ' Set only after all features exist, because their refs are not known until NewDeviceEx
        ' has run for each one.
        DeviceExtensions.SetPropertyByType(dv, EProperty.AssociatedDevices, associatedDevices)
        Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)

        Return dv.HSRef
    End Function


    ''' <summary>
    ''' Create a new device feature
    ''' </summary>
    Public Function CreateFeatureForDevice(featureData As NewFeatureData) As Integer Implements IHsController.CreateFeatureForDevice

        ' The feature must name exactly one parent in AssociatedDevices; zero or several parents
        ' make it throw before any device is created.
        Dim associatedDevice = DirectCast(featureData.Feature(EProperty.AssociatedDevices), HashSet(Of Integer))
        If associatedDevice.Count <> 1 Then Throw New Exception("Cannot create feature: A feature can only be associated with one device.")

        Dim dc = NewDeviceEx(CStr(featureData.Feature(EProperty.Name)))
        dc = CType(DeviceListSync(("K" & dc.HSRef)), DeviceClass)
        dc.Version = 4
        For Each de As KeyValuePair(Of EProperty, Object) In featureData.Feature
            Select Case de.Key
                Case EProperty.StatusControls
                    Dim slist = DirectCast(de.Value, Devices.Controls.StatusControlCollection)
                    For Each sc As Devices.Controls.StatusControl In slist.Values
                        Me.AddStatusControlToFeature(dc.HSRef, sc)
                    Next
                Case EProperty.StatusGraphics
                    Dim glist = DirectCast(de.Value, StatusGraphicCollection)
                    For Each sg As StatusGraphic In glist.Values
                        Me.AddStatusGraphicToFeature(dc.HSRef, sg)
                    Next
                Case EProperty.Value
                    'there is a legacy issue with setting the value for a feature: there are two places 
                    'where it needs to set, in the feature object and in the newdevvalue object
                    'see ticket 840
                    DeviceExtensions.SetPropertyByType(dc, de.Key, de.Value)
                    dc.NewDevValue = CDbl(de.Value)

                Case Else
                    DeviceExtensions.SetPropertyByType(dc, de.Key, de.Value)

            End Select

        Next

        ' Adds the new feature to its parent's association list, so the parent and the feature
        ' point to each other.
        Dim dch = CType(DeviceListSync(("K" & System.Linq.Enumerable.First(associatedDevice))), DeviceClass)
        dch.HSAssociatedDevice_Add(dc.HSRef)
        ' Attribute numbering continues from the parent's current count; a parent that already had
        ' two features gives the new one Attributes 3.
        DeviceExtensions.SetPropertyByType(dc, EProperty.Attributes, dch.HSAssociatedDevices_Count)
        Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dc, dc.HSRef)
        Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dch, dch.HSRef)
        Return dc.HSRef
    End Function

    ''' <summary>
    ''' Any failure in the lookup or in the conversion returns Nothing instead of an exception.
    ''' </summary>
    Public Function IHsController_GetDeviceByRef(ref As Integer) As HomeSeer.PluginSdk.Devices.HsDevice Implements IHsController.GetDeviceByRef

        Try

            Return ToModernDevice(CType(DeviceListSync(("K" & (ref.ToString))), DeviceClass))

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike GetDeviceByCode, a missing address returns Nothing without writing to the log.
    ''' </summary>
    Public Function Modern_GetDeviceByAddress(devAddress As String) As HsDevice Implements IHsController.GetDeviceByAddress
        Try
            Dim dv = Global_Utils.GetDeviceByAddress(devAddress)
            If dv Is Nothing Then Return Nothing
            Return ToModernDevice(dv)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Modern_GetDeviceByCode(devCode As String) As HomeSeer.PluginSdk.Devices.HsDevice Implements IHsController.GetDeviceByCode
        Try
            Dim dv = Global_Utils.GetDeviceByCode(devCode)
            If dv Is Nothing Then
                ' A missing code is logged as a warning; an exception is logged as an error, and
                ' both return Nothing.
                WriteMon(ELogType.Warning, "Plugin", $"GetDeviceByCode: No device found with code {devCode}")
                Return Nothing
            End If

            Return ToModernDevice(dv)

        Catch ex As Exception
            WriteMon("Error", $"GetDeviceByCode: Error while getting device with code {devCode} : {ex.Message}")
            Return Nothing

        End Try

    End Function

End Class
