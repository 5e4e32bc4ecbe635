Imports System.Collections.Generic
Imports System.IO

Imports System.Web
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Scheduler.Classes

''' <summary>
''' Writes every device and feature ref to a CSV file named with the run time, marking entries that
''' share a device and feature name.
''' </summary>
Public Class SaveHs4Devices
	''' <summary>
	''' This script will save hs4 devices/features to text file
	''' </summary>
	''' <param name="Parms">Parms(0) --> Save To File Folder
	''' </param>
	Public Sub Main(ByVal Parms As Object)

		Dim parts(15) As String

		' A string parameter is split on "|". Any other type must be a String array, or CType
		' throws InvalidCastException.
		If Parms.GetType.ToString = "System.String" Then
			' This is the old way of passing a string parameter
			' and may not be needed any longer
			parts(0) = ""
			If Parms.ToString.Contains("|") Then
				parts = Parms.ToString.Split(Convert.ToChar("|"))
			Else
				parts(0) = Parms.ToString
			End If
		Else
			parts = CType(Parms, String())
		End If

		' Declarations
		Dim DeventryList As New Dictionary(Of String, Integer)
		Dim DuplicateKey As String
		Dim IsDupInt As Integer

		Dim DevSortedDList As New SortedDictionary(Of Integer, String)
		Dim LineToAdd As String
		Dim aryLine(6) As String
		Dim DevEntryByRef As New Dictionary(Of Integer, DeviceEntry)
		Dim DevCount As Integer
		DevCount = 0

		'Parameter 1 Should be Save to File Folder
		hs4.WriteLog(Logging.ELogType.Info, "Script Started", "SaveHs4Devices")

		' A folder under three characters is refused, so "C:" stops here but "C:\" is accepted.
		If (parts(0).Length < 3) Then
			hs4.WriteLog(Logging.ELogType.Error, "Invalid script parameter, Folder: " & parts(0), "SaveHs4Devices")
			hs4.WriteLog(Logging.ELogType.Error, "__terminating ....", "SaveHs4Devices")
			Exit Sub
		End If

		Dim SaveToFileFolder As String = parts(0)
		' A backslash is added only when the path does not already end in "/" or "\". For example,
		' "D:\Exports" becomes "D:\Exports\".
		If SaveToFileFolder.Substring(SaveToFileFolder.Length - 1, 1) = "/" Or SaveToFileFolder.Substring(SaveToFileFolder.Length - 1, 1) = "\" Then
		Else
			SaveToFileFolder = SaveToFileFolder + "\"
		End If

		' The name takes the date as yyyyMMdd and the time as HHmmss, separated by two spaces. Two
		' runs in the same second produce the same name.
		Dim FileToSave As String = SaveToFileFolder & "SavedHs4Devices Created  " & Format(DateAndTime.Now, "yyyyMMdd") & "  " & Format(DateAndTime.Now, "HHmmss") & ".csv"

		If Directory.Exists(SaveToFileFolder) = False Then
			hs4.WriteLog(Logging.ELogType.Error, "Folder " & SaveToFileFolder & " does not exist, terminating", "SaveHs4Devices")
			Exit Sub
		End If

		' False means an existing file of that name is overwritten, not appended to.
		Dim writer As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(FileToSave, False)
		Try
		' The column order must match LineToAdd, because the duplicate fix rewrites field index 4
		' (IsDuplicate).
		writer.WriteLine("DevRef" & "," & "IsFeature" & "," & "DeviceName" & "," & "FeatureName" & "," & "IsDuplicate" & "," & "Address" & "," & "Interface")

		Dim entireList As List(Of Integer)
		entireList = hs4.GetAllRefs()

		Dim DevEntries As DeviceEntry
		For Each item As Integer In entireList

			DevEntries = BuildDeviceEntry(item)

			' A plain device has an empty feature name, so its key ends in "~", as in "Kitchen
			' Light~".
			DuplicateKey = DevEntries.DeviceName.Trim & "~" & DevEntries.FeatureName.Trim

			' DevEntrylist keeps only the first ref seen for each key. Later matches are flagged
			' but never added.
			If DevEntrylist.Keys.Contains(DuplicateKey) Then
				'This IS a Duplicate

				'Log it
				hs4.WriteLog(Logging.ELogType.Warning, "Duplicate: " & DuplicateKey & "(" & item.ToString & ")", "SaveHs4Devices")
				IsDupInt = 1

				'Fix original item in dictionary (sorteddictionary)
				Dim i As Integer = DevEntrylist(DuplicateKey)
				' Rebuilds the first entry's line with IsDuplicate set to "1", so the original and
				' every later copy are all marked. The fields are taken from the stored entry, so a
				' comma inside a field does not shift them.
				Dim OrigEntry As DeviceEntry = DevEntryByRef(i)
				aryLine = New String() {Format(OrigEntry.DevRef, "00000"), OrigEntry.IsFeature.ToString(), OrigEntry.DeviceName.ToString, OrigEntry.FeatureName.ToString(), "0", OrigEntry.Address, OrigEntry.PluginInterface}
				DevSortedDList.Remove(i)
				aryLine(4) = "1"
				Dim UpdateLine As String = ""
				For t As Integer = 0 To 5
					UpdateLine = UpdateLine & aryLine(t) & ","
				Next
				UpdateLine = UpdateLine & aryLine(6)
				' The same ref key is re-added after removal, so the entry keeps its place in ref
				' order.
				DevSortedDList.Add(i, UpdateLine)


			Else
				DevEntrylist.Add(DuplicateKey, item)
				IsDupInt = 0

			End If

			' The count includes duplicates, because every ref from GetAllRefs is written.
			DevCount = DevCount + 1
			' The ref is zero-padded to five digits, so 42 becomes "00042". Refs with more digits
			' print in full.
			LineToAdd = Format(DevEntries.DevRef, "00000") & "," & DevEntries.IsFeature.ToString() & "," & DevEntries.DeviceName.ToString & "," & DevEntries.FeatureName.ToString() & "," & IsDupInt.ToString() & "," & DevEntries.Address & "," & DevEntries.PluginInterface
			' Keying by ref makes the output come out in ascending ref order, whatever order
			' GetAllRefs returns.
			DevSortedDList.Add(item, LineToAdd)
			DevEntryByRef(item) = DevEntries

		Next

		' Write the entries sorted by device reference
		For Each kvp As KeyValuePair(Of Integer, String) In DevSortedDList
			writer.WriteLine(kvp.Value)
		Next

		Finally
			writer.Close()
		End Try
		hs4.WriteLog(Logging.ELogType.Info, "Processed " & DevCount.ToString & " Devices/Features and saved to file " & FileToSave, "SaveHs4Devices")

		hs4.WriteLog(Logging.ELogType.Info, "Script Ended", "SaveHs4Devices")

	End Sub 'Main


	''' <summary>
	''' This builds a single DeviceEntry objects
	''' It identifies the DeviceName and Feature Name correctly.
	''' If a device, then DeviceName is field from device and Feature Name is set to blank
	''' if a Feature, then FeatureName is feature name and the DeviceName is set the the parent
	''' of the feature device.  Note that the feature is expected to have a parent, in that the
	''' feature seems to point back to a GUI device.
	''' </summary>
	''' <param name="DevRef"></param>
	''' <returns></returns>
	Private Function BuildDeviceEntry(ByVal DevRef As Integer) As DeviceEntry

		' Every field is set explicitly, so an entry returned early still has empty strings and
		' zeros.
		Dim BuildDE As DeviceEntry

		BuildDE.DeviceName = ""
		BuildDE.DevRef = 0
		BuildDE.FeatureName = ""
		BuildDE.IsFeature = 0
		BuildDE.Address = ""
		BuildDE.PluginInterface = ""


		Dim WholeDeviceName As String
		Dim AssociatedDevices() As Integer
		Dim AssociatedDevice As Integer
		Dim DevName As String
		Dim DevCode As String
		Dim DevLocation1 As String

		Dim DevLocation2 As String
		Dim DevAddress As String
		Dim DevRelationship As ERelationship
		Dim DevPlugInAction As String


		' This flag alone decides whether the entry is treated as a device or a feature.
		Dim IsDevice As Boolean = hs4.IsRefDevice(DevRef)
		BuildDE.DevRef = DevRef

		'Get Device Properties
		DevName = hs4.GetPropertyByRef(DevRef, HomeSeer.PluginSdk.Devices.EProperty.Name).ToString
		DevCode = hs4.GetPropertyByRef(DevRef, HomeSeer.PluginSdk.Devices.EProperty.Code).ToString
		DevLocation1 = hs4.GetPropertyByRef(DevRef, HomeSeer.PluginSdk.Devices.EProperty.Location).ToString

		DevLocation2 = hs4.GetPropertyByRef(DevRef, HomeSeer.PluginSdk.Devices.EProperty.Location2).ToString
		DevAddress = hs4.GetPropertyByRef(DevRef, HomeSeer.PluginSdk.Devices.EProperty.Address).ToString
		DevPlugInAction = hs4.GetPropertyByRef(DevRef, HomeSeer.PluginSdk.Devices.EProperty.Interface).ToString

		' The trim removes only the outer spaces. Location "" + Location2 "Den" + Name "Lamp"
		' gives "Den Lamp", but Location "Main" + Location2 "" + Name "Lamp" gives "Main  Lamp".
		WholeDeviceName = (DevLocation1 & " " & DevLocation2 & " " & DevName).Trim

		''' Now ReDefine the DeviceName to be the PARENT or the GUI
		' Is the device a Feature?
		' How do I know?  Well Get Property "related device" will return that
		DevRelationship = hs4.GetPropertyByRef(DevRef, HomeSeer.PluginSdk.Devices.EProperty.Relationship)

		''' Old way to get the Associated Device(s) and then the info ABOUT the Assocaited Device(s)
		Dim MyDevice As DeviceClass = hs.GetDeviceByRef(DevRef)

		If IsDevice = True Then
			BuildDE.IsFeature = 0
			BuildDE.DeviceName = WholeDeviceName
			BuildDE.FeatureName = ""
		Else
			'Is a Feature (at this point we assume the device is a feature and 
			' has a parent and that parent is a device (or a GUI device]
			' according to my testing, even these type of devices (not a Z-Wave [or related device types]
			' have a GUI device that shows up in the Devices Tab
			' So when I get a "list" of devices and want a device name
			' then use the device name of the parent device,
			' This will resolve the problem with the "related devices" not resolving in the ASPI code, which uses the older
			' Scheduler classes
			BuildDE.IsFeature = 1
			BuildDE.FeatureName = WholeDeviceName

			'Get the AssociatedDevice

			AssociatedDevices = MyDevice.AssociatedDevices(hs)

			' A feature needs exactly one association. Otherwise the entry comes back with only
			' DevRef, IsFeature and FeatureName filled, and with an empty Address and Interface.
			If AssociatedDevices.Count <> 1 Then
				hs4.WriteLog(Logging.ELogType.Error, "****** Feature has " & AssociatedDevices.Count.ToString + " Associations", "SaveHs4Devices")
				hs4.WriteLog(Logging.ELogType.Error, "__should always be 1 for a Feature", "SaveHs4Devices")
				Return BuildDE
			Else
				' The single associated ref is used as the parent whose location and name become
				' DeviceName.
				AssociatedDevice = AssociatedDevices(0)
			End If

			'Get Device Properties
			DevName = hs4.GetPropertyByRef(AssociatedDevice, HomeSeer.PluginSdk.Devices.EProperty.Name).ToString
			DevCode = hs4.GetPropertyByRef(AssociatedDevice, HomeSeer.PluginSdk.Devices.EProperty.Code).ToString
			DevLocation1 = hs4.GetPropertyByRef(AssociatedDevice, HomeSeer.PluginSdk.Devices.EProperty.Location).ToString
			DevLocation2 = hs4.GetPropertyByRef(AssociatedDevice, HomeSeer.PluginSdk.Devices.EProperty.Location2).ToString

			'This is the PARENT  or GUI device, that is associated with the Feature device.
			'In reality, the Feature device may be associated with more than 1 device if the "related" device is a GUI device
			'So for the AssociatedDevices(0) [whis is a feature], the 0 element would be the device thta is the GUI device
			'So in reality, the 0 element in the AssociatedDevices may not be the parent device.

			WholeDeviceName = (DevLocation1 & " " & DevLocation2 & " " & DevName).Trim

			' this will be the Parent (or GUI) device

			BuildDE.DeviceName = WholeDeviceName

		End If

		' Record the Address, which is the same for either a Device, or a Feature.
		' note the features of a Device, via AddressO(1)

		BuildDE.Address = DevAddress
		' Address and Interface always come from this ref itself, even for a feature, never from
		' its parent.
		BuildDE.PluginInterface = DevPlugInAction

		Return BuildDE

		' NOtes:
		' If a "Device", then 
		' IsFeature Flag = 0
		' Device Name is device name
		' Feature Name is blank


		' If a "Feature", then
		' IsFeature Flag = 1
		' Device name is its parent device
		' Feature Name is the unique name of the feature
		' Address is the same as the parent device AND the feature.

	End Function

	''' <summary>
	''' One CSV row. It is a value type, so each call to BuildDeviceEntry returns its own copy.
	''' </summary>
	Public Structure DeviceEntry

		' Key componets:
		'   for features
		'        Device Name is the PARENT (or GUI) device
		'        Feature Name is the actual feature name for the device (it name)
		' 
		'   for devices
		'        Device Name is the device name itself
		'        And there are NO features

		' This is a unique identifier of a DEVICE.  It does not change and can be 
		' used transparently in PlugIn code or Scripts code.  
		' That is, no matter what the device name is or changes to become
		' its device REF remains the same.  

		Public DevRef As Integer

		' If the device entry is a DEVICE (root device), then
		' the IsFeature flag is set to 0 (false).  TrueIF the device
		' is a FEATURE, then DeviceName holds the parents name (GUI device)
		' The featuer name is the key component of the entry, descriptively, 
		' as illustrated by the StatusGraphic Pairs devices (and many other
		' plugin devices)
		' example is "Dimmer 2 Status Graphic"
		Public IsFeature As Integer

		' DeviceName is the IDENTIFYING or the root top level 
		' of a device.  A device and its features can be identified by
		' the DeviceName plus the Feature Name (it is unique within the
		' structure). If there is no Feature then the FeatureName is just blank
		Public DeviceName As String

		' Feature Name is the simply the unique identifier of that FEATURE.
		' Must be unique only within that DEVICE.
		' If the "Device" entry in IsFeature = 0, then this field will be BLANK
		' Otherwise, this field with contain the feature name
		Public FeatureName As String

		' This is the address verbatim shown in the DevicesTab
		' when viewing the "Properties" of the DEVICE.
		' It shows in the Devices tab as [Address] -> [Value]
		' Even though these Properties are the same for a GUI Parent Device
		' any Feature associated with that Device, the DeviceName in the 
		' structure holds the Parent values if IsFeature = 1  (true/or yes)
		Public Address As String

		''' <summary>
		''' Holds the Interface property text, written as the last CSV column.
		''' </summary>
		Public PluginInterface As String


	End Structure
End Class
