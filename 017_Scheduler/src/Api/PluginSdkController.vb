' Declares the controller contract between the core and the plug-ins or scripts: devices and their
' features are addressed by Integer references (devRef, featRef, devOrFeatRef) or by address or
' code, created from NewDeviceData and NewFeatureData, read as HsDevice and HsFeature, and changed
' through dictionaries of EProperty values. Status controls and status graphics are added to a
' reference one at a time, looked up by value, label or range, and cleared as a whole. Events go
' by evRef, while plug-in triggers and actions travel as TrigActInfo. Energy data, speech and
' media, scripts, INI settings and logging complete the set, with the Imports supplying the SDK's
' short type names.
Imports System.Collections.Generic
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Energy
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk.Logging

Namespace Global.HomeSeer.PluginSdk

    ''' <summary>
    ''' The controller interface that the core's application object (hsapplication) implements for
    ''' the newer plug-ins and the scripts (the script object "hs4"). Members follow the Implements
    ''' clauses of hsapplication.
    ''' </summary>
        Public Interface IHsController
        Sub AddActionRunScript(ByVal ref As Integer, ByVal script As String, ByVal method As String, ByVal parms As String)
        ''' <summary>
        ''' Attaches a device action, described by a ControlEvent, to the event whose reference is
        ''' evRef, and answers with a String.
        ''' </summary>
        Function AddDeviceActionToEvent(evRef As Integer, CC As ControlEvent) As String
        Sub AddStatusControlToFeature(ByVal devRef As Integer, ByVal statusControl As StatusControl)
        Sub AddStatusGraphicToFeature(ByVal devRef As Integer, ByVal statusGraphic As StatusGraphic)
        Function CheckRegistrationStatus(piname As String) As Integer
        ''' <summary>
        ''' Clearing removes every status control or graphic of the reference at once, whereas
        ''' DeleteStatusControlByValue and DeleteStatusGraphicByValue below remove a single one by
        ''' its value.
        ''' </summary>
        Sub ClearStatusControlsByRef(ByVal devRef As Integer)
        Sub ClearStatusGraphicsByRef(ByVal devRef As Integer)
        Function CreateCategory(name As String, image As String) As String
        ''' <summary>
        ''' CreateDevice and CreateFeatureForDevice return the new Integer reference; a feature
        ''' takes no separate device reference parameter, so its owner has to travel inside
        ''' NewFeatureData.
        ''' </summary>
        Function CreateDevice(deviceData As NewDeviceData) As Integer
        Function CreateEventWithNameInGroup(name As String, group As String) As Integer
        Function CreateFeatureForDevice(featureData As NewFeatureData) As Integer
        ''' <summary>
        ''' DeleteAfterTrigger_Set and DeleteAfterTrigger_Clear form a pair on the same evRef.
        ''' </summary>
        Sub DeleteAfterTrigger_Clear(evRef As Integer)
        Sub DeleteAfterTrigger_Set(evRef As Integer)
        Function DeleteDevice(devRef As Integer) As Boolean
        Function DeleteDevicesByInterface(interfaceName As String) As Boolean
        Function DeleteFeature(featRef As Integer) As Boolean
        Function DeleteImageFile(targetFile As String) As Boolean
        Function DeleteStatusControlByValue(ByVal devRef As Integer, ByVal value As Double) As Boolean
        Function DeleteStatusGraphicByValue(devRef As Integer, value As Double) As Boolean
        ''' <summary>
        ''' Both calculator forms take a name and two TimeSpans, Range and StartBack, and return a
        ''' String; the EvenDay variant has the identical signature.
        ''' </summary>
        Function Energy_AddCalculator(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan) As String
        Function Energy_AddCalculatorEvenDay(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan) As String
        Function Energy_AddData(ByVal dvRef As Integer, ByVal Data As EnergyData) As Boolean
        ''' <summary>
        ''' Takes an array of EnergyData where Energy_AddData takes a single one; both return a
        ''' Boolean.
        ''' </summary>
        Function Energy_AddDataArray(ByVal dvRef As Integer, ByVal colData As EnergyData()) As Boolean
        Function Energy_CalcCount(ByVal dvRef As Integer) As Integer
        Function Energy_GetArchiveData(ByVal dvRef As Integer, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As List(Of EnergyData)
        ''' <summary>
        ''' Takes the device references as one String, dvRefs, instead of the single Integer that
        ''' Energy_GetArchiveData takes.
        ''' </summary>
        Function Energy_GetArchiveDatas(ByVal dvRefs As String, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As List(Of EnergyData)
        ''' <summary>
        ''' A calculator can be read by Integer index or by name, and Energy_CalcCount gives the
        ''' count that bounds the index.
        ''' </summary>
        Function Energy_GetCalcByIndex(ByVal dvRef As Integer, ByVal Index As Integer) As EnergyCalcData
        Function Energy_GetCalcByName(ByVal dvRef As Integer, ByVal Name As String) As EnergyCalcData
        Function Energy_GetData(ByVal dvRef As Integer, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As List(Of EnergyData)
        Function Energy_GetGraphData(ByVal ID As Integer) As EnergyGraphData
        Function Energy_RemoveData(ByVal dvRef As Integer, ByVal dteStart As Date) As Integer
        Function Energy_SaveGraphData(ByVal Data As EnergyGraphData) As Integer
        Function Energy_SetEnergyDevice(ByVal dvRef As Integer, ByVal DeviceType As Constants.enumEnergyDevice) As Boolean
        ''' <summary>
        ''' Frequency is a TimeSpan, and the two Booleans Once_Per_Hour and Reference_To_Hour are
        ''' passed alongside it.
        ''' </summary>
        Function EventSetRecurringTrigger(ByVal evRef As Integer, ByVal Frequency As TimeSpan, ByVal Once_Per_Hour As Boolean, ByVal Reference_To_Hour As Boolean) As Boolean
        Function GetActionsByInterface(pluginId As String) As List(Of Events.TrigActInfo)
        Function GetAllCategories() As Dictionary(Of String, String)
        Function GetAllDeviceRefs() As List(Of Integer)
        Function GetAllDevices(withFeatures As Boolean) As List(Of HsDevice)
        Function GetAllEventGroups() As List(Of EventGroupData)
        Function GetAllEvents() As List(Of EventData)
        Function GetAllFeatureRefs() As List(Of Integer)
        ''' <summary>
        ''' GetAllRefs, GetAllDeviceRefs and GetAllFeatureRefs each return a List(Of Integer);
        ''' IsRefDevice tests a single reference.
        ''' </summary>
        Function GetAllRefs() As List(Of Integer)
        Function GetAppPath() As String
        Function GetDeviceByAddress(devAddress As String) As HsDevice
        Function GetDeviceByCode(devCode As String) As Devices.HsDevice
        Function GetDeviceByRef(ref As Integer) As Devices.HsDevice
        Function GetDeviceWithFeaturesByRef(ByVal devRef As Integer) As HsDevice
        Function GetEventByRef(eventRef As Integer) As EventData
        Function GetEventGroupById(GroupRef As Integer) As EventGroupData
        Function GetEventsByGroup(GroupId As Integer) As List(Of EventData)
        Function GetEventTriggerTime(ByVal evref As Integer) As Date
        Function GetEventVoiceCommand(ByVal evref As Integer) As String
        Function GetFeatureByAddress(ByVal featAddress As String) As HsFeature
        Function GetFeatureByCode(ByVal featCode As String) As HsFeature
        Function GetFeatureByRef(ByVal featRef As Integer) As HsFeature
        Function GetFirstLocationList() As List(Of String)
        Function GetFirstLocationName() As String
        Function GetHSEdition() As Constants.editions
        ''' <summary>
        ''' GetIniSection returns a whole section as key/value strings, while SaveINISetting writes
        ''' one key; both name the file explicitly.
        ''' </summary>
        Function GetIniSection(section As String, fileName As String) As Dictionary(Of String, String)
        Function GetIpAddress() As String
        Function GetLocation1Name() As String
        Function GetLocation2Name() As String
        ''' <summary>
        ''' These lists come back as non-generic SortedList, while GetFirstLocationList and
        ''' GetSecondLocationList return List(Of String).
        ''' </summary>
        Function GetLocations2List() As SortedList
        Function GetLocationsList() As SortedList
        Function GetNameByRef(ByVal devRef As Integer) As String
        Function GetOsType() As Integer
        Function GetPluginVersionById(plugId As String) As String
        Function GetPluginVersionByName(plugName As String) As String
        ''' <summary>
        ''' deviceOnly is Optional and defaults to False; the result is keyed by the Integer
        ''' reference, with each property value held as Object.
        ''' </summary>
        Function GetPropertyByInterface(ByVal interfaceName As String, ByVal devProp As EProperty, Optional ByVal deviceOnly As Boolean = False) As Dictionary(Of Integer, Object)
        Function GetPropertyByRef(ByVal devOrFeatRef As Integer, ByVal prop As EProperty) As Object
        Function GetRefsByInterface(ByVal interfaceName As String, Optional ByVal deviceOnly As Boolean = False) As List(Of Integer)
        Function GetSecondLocationList() As List(Of String)
        Function GetSecondLocationName() As String
        Function GetSpeakerInstanceList() As String
        ''' <summary>
        ''' Status controls can be fetched as the SDK collection, as a List, as a count, or singly
        ''' by label or value, and the range form takes a min and max Double.
        ''' </summary>
        Function GetStatusControlCollectionByRef(devRef As Integer) As Devices.Controls.StatusControlCollection
        Function GetStatusControlCountByRef(devRef As Integer) As Integer
        Function GetStatusControlForLabel(devRef As Integer, label As String) As Devices.Controls.StatusControl
        Function GetStatusControlForValue(devRef As Integer, value As Double) As Devices.Controls.StatusControl
        Function GetStatusControlsByRef(devRef As Integer) As List(Of Devices.Controls.StatusControl)
        Function GetStatusControlsForRange(devRef As Integer, min As Double, max As Double) As List(Of Devices.Controls.StatusControl)
        Function GetStatusGraphicCountByRef(devRef As Integer) As Integer
        ''' <summary>
        ''' Status graphics are fetched the same ways as controls, except that there is no lookup by
        ''' label.
        ''' </summary>
        Function GetStatusGraphicForValue(devRef As Integer, value As Double) As StatusGraphic
        Function GetStatusGraphicsByRef(ByVal devRef As Integer) As List(Of StatusGraphic)
        Function GetStatusGraphicsForRange(devRef As Integer, min As Double, max As Double) As List(Of StatusGraphic)
        ''' <summary>
        ''' GetTriggersByInterface takes a plug-in name, GetTriggersByType narrows that by trigger
        ''' id, and TriggerMatches further down adds a sub-trigger id.
        ''' </summary>
        Function GetTriggersByInterface(PIName As String) As TrigActInfo()
        Function GetTriggersByType(pluginName As String, trigId As Integer) As TrigActInfo()
        Function GetVolume(Host As String) As Integer
        Function IsFeatureValueValid(ByVal devRef As Integer) As Boolean
        Function IsFlagOnRef(ByVal devOrFeatRef As Integer, ByVal miscFlag As Devices.EMiscFlag) As Boolean
        Function IsLocation1First() As Boolean
        Function IsMediaPlaying(host As String) As Boolean
        Function IsRefDevice(ByVal devRef As Integer) As Boolean
        Function IsScriptRunning(scr As String) As Boolean
        Function IsSpeakerBusy(host As String) As Boolean
        ''' <summary>
        ''' The legacy calls identify a plug-in by name and instance string, whereas PluginFunction,
        ''' PluginPropertyGet and PluginPropertySet use one plugId.
        ''' </summary>
        Function LegacyPluginFunction(plugName As String, plugInstance As String, procName As String, params() As Object) As Object
        Function LegacyPluginPropertyGet(plugName As String, plugInstance As String, propName As String) As Object
        Sub LegacyPluginPropertySet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal value As Object)
        Sub PlayWavFile(FileName As String, Host As String, Wait As Boolean)
        Function PluginFunction(plugId As String, procName As String, params() As Object) As Object
        Function PluginPropertyGet(plugId As String, propName As String) As Object
        Sub PluginPropertySet(plugId As String, propName As String, propValue As Object)
        Sub RaiseGenericEventCB(GenericType As String, Parms() As Object, pluginId As String)
        Sub RegisterDeviceIncPage(pluginId As String, pageFilename As String, linkText As String)
        Sub RegisterEventCB(evType As Constants.HSEvent, pluginId As String)
        Sub RegisterFeaturePage(PluginId As String, pageFilename As String, LinkText As String)
        Sub RegisterGenericEventCB(GenericType As String, pluginId As String)
        Function RegisterPlugin(PluginId As String, PluginName As String) As Boolean
        Sub RegisterProxySpeakPlug(pluginId As String)
        Function ReplaceVariables(strIn As String) As String
        Sub RestartSystem()
        ''' <summary>
        ''' RunScript and RunScriptFunc both take the Wait and SingleInstance flags and return
        ''' Object; RunScriptFunc also names the function and passes one param Object.
        ''' </summary>
        Function RunScript(scr As String, Wait As Boolean, SingleInstance As Boolean) As Object
        Function RunScriptFunc(scr As String, func As String, param As Object, Wait As Boolean, SingleInstance As Boolean) As Object
        Function SaveImageFile(imageBytes() As Byte, destinationFile As String, overwriteExistingFile As Boolean) As Boolean
        Sub SaveINISetting(section As String, key As String, Value As String, FileName As String)
        ''' <summary>
        ''' One form sends both a control value and a control string, the other sends the value
        ''' alone; both accept either a device or a feature reference and return a Boolean.
        ''' </summary>
        Function SendControlForFeatureByString(devOrFeatRef As Integer, controlValue As Double, controlString As String) As Boolean
        Function SendControlForFeatureByValue(devOrFeatRef As Integer, value As Double) As Boolean
        Sub SetVolume(level As Integer, Host As String)
        Sub ShutDown()
        ReadOnly Property SolarNoon As Date
        Sub Speak(speechDevice As Integer, spokenText As String, wait As Boolean, Optional host As String = "")
        Sub SpeakProxy(speechDevice As Integer, spokenText As String, wait As Boolean, Optional host As String = "")
        Function SpeakToFile(Text As String, Voice As String, FileName As String) As Boolean
        ''' <summary>
        ''' Sunrise, Sunset and SolarNoon are all Date here, whereas _hsapplication gives Sunrise
        ''' and Sunset as String and puts the Date forms under the names SunriseDt and SunsetDt.
        ''' </summary>
        ReadOnly Property Sunrise As Date
        ReadOnly Property Sunset As Date
        Function TriggerEventByRef(ByVal evRef As Integer) As Boolean
        Sub TriggerFire(Plug_Name As String, TrigInfo As TrigActInfo)
        Function TriggerMatches(pluginName As String, trigId As Integer, subTrigId As Integer) As TrigActInfo()
        Sub UnregisterDeviceIncPage(pluginId As String)
        Sub UnregisterFeaturePage(pluginId As String, pageFilename As String)
        Sub UnRegisterGenericEventCB(GenericType As String, pluginId As String)
        Sub UnRegisterProxySpeakPlug(pluginId As String)
        ''' <summary>
        ''' Several changes go in at once as a Dictionary from EProperty to Object, and the updated
        ''' HsDevice or HsFeature comes back, whereas UpdatePropertyByRef changes one property and
        ''' returns nothing.
        ''' </summary>
        Function UpdateDeviceByRef(ByVal devRef As Integer, ByVal changes As Dictionary(Of EProperty, Object)) As HsDevice
        Function UpdateFeatureByRef(featRef As Integer, changes As Dictionary(Of EProperty, Object)) As HsFeature
        ''' <summary>
        ''' UpdateFeatureValueByRef sets a Double and UpdateFeatureValueStringByRef sets a String;
        ''' both return a Boolean.
        ''' </summary>
        Function UpdateFeatureValueByRef(devRef As Integer, value As Double) As Boolean
        Function UpdateFeatureValueStringByRef(devRef As Integer, value As String) As Boolean
        Function UpdatePlugAction(plugName As String, evRef As Integer, actInfo As TrigActInfo) As String
        Function UpdatePlugTrigger(PlugName As String, evRef As Integer, actInfo As TrigActInfo) As String
        Sub UpdatePropertyByRef(devOrFeatRef As Integer, prop As EProperty, value As Object)
        Function Version() As String
        Sub WindowsLogoffSystem()
        Sub WindowsRebootSystem()
        Sub WindowsShutdownSystem()
        ''' <summary>
        ''' Only the ELogType form of WriteLog is declared here, with the plug-in name required and
        ''' color Optional.
        ''' </summary>
        Sub WriteLog(logType As ELogType, message As String, pluginName As String, Optional color As String = "")
    End Interface

End Namespace
