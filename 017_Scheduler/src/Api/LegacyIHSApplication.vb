' Declares the contract of the scheduler's scripting and plug-in API. Each member is a bare
' signature, so any implementing class must supply every one of them, and callers reach devices,
' events, energy data, audio, serial ports, files and the log only through these members. Devices
' are addressed by an integer reference, an address string or a name, and events by reference or
' name, so many groups come in variants keyed those ways. Typed arguments use the enums of this
' namespace, such as CD_DAY_IS_TYPE, ePairStatusControl, ePairControlUse, Enums.HSEvent and
' Enums.eDeviceProperty, so their numeric values are part of the contract.
Imports System.Collections.Generic

Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' The API object that local scripts get as hs, and that plug-ins and remote clients call.
    ''' The core's hsapplication class implements it.
    ''' </summary>
    Public Interface IHSApplication

        Sub AddActionRunScript(ByVal ref As Integer, ByVal script As String, ByVal method As String, ByVal parms As String)
        ''' <summary>
        ''' The three counter procedures and CounterValue share the CounterName key. CounterValue
        ''' returns a Double, so this signature does not limit a counter read to whole numbers.
        ''' </summary>
        Sub CounterDecrement(ByVal CounterName As String)
        Sub CounterIncrement(ByVal CounterName As String)
        Sub CounterReset(ByVal CounterName As String)
        Function CounterValue(ByVal CounterName As String) As Double
        Function DaysInMonth(ByVal inDate As Date) As Integer
        Function DaysLeftInMonth() As Integer
        Function DaysLeftInYear() As Integer
        ''' <summary>
        ''' DeleteAfterTrigger_Clear and DeleteAfterTrigger_Set form a pair keyed by the same event
        ''' reference.
        ''' </summary>
        Sub DeleteAfterTrigger_Clear(evRef As Integer)
        Sub DeleteAfterTrigger_Set(evRef As Integer)
        Function DeleteImageFile(ByVal DeleteFile As String) As Boolean
        Function DeviceNoLog(ByVal dvRef As Integer) As Boolean
        ''' <summary>
        ''' Energy_AddCalculator and Energy_AddCalculatorEvenDay take identical parameters: Range
        ''' and StartBack are both TimeSpans, not dates, and each call returns a String.
        ''' </summary>
        Function Energy_AddCalculator(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan) As String
        Function Energy_AddCalculatorEvenDay(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan) As String
        Function Energy_AddData(ByVal dvRef As Integer, ByVal Data As EnergyAPIModule.EnergyData) As Boolean
        ''' <summary>
        ''' Energy_AddDataArray is the batch form of Energy_AddData: it takes an array of EnergyData
        ''' for one device reference.
        ''' </summary>
        Function Energy_AddDataArray(ByVal dvRef As Integer, ByVal colData() As EnergyAPIModule.EnergyData) As Boolean
        Function Energy_CalcCount(ByVal dvRef As Integer) As Integer
        Function Energy_GetArchiveData(ByVal dvRef As Integer, ByVal dteStart As Date, ByVal dteEnd As Date) As System.Collections.Generic.List(Of EnergyAPIModule.EnergyData)
        ''' <summary>
        ''' Energy_GetArchiveDatas takes the devices as a single String, dvRefs, where
        ''' Energy_GetArchiveData takes one Integer reference. Both return a List of EnergyData
        ''' bounded by the two dates.
        ''' </summary>
        Function Energy_GetArchiveDatas(ByVal dvRefs As String, ByVal dteStart As Date, ByVal dteEnd As Date) As System.Collections.Generic.List(Of EnergyAPIModule.EnergyData)
        Function Energy_GetData(ByVal dvRef As Integer, ByVal dteStart As Date, ByVal dteEnd As Date) As System.Collections.Generic.List(Of EnergyAPIModule.EnergyData)
        ''' <summary>
        ''' Energy_RemoveData takes only a start date, with no end date, and returns an Integer.
        ''' </summary>
        Function Energy_RemoveData(ByVal dvRef As Integer, ByVal dteStart As Date) As Integer
        Function Energy_SetEnergyDevice(ByVal dvRef As Integer, ByVal DeviceType As EnergyAPIModule.enumEnergyDevice) As Boolean
        ''' <summary>
        ''' EvenOddDay and EvenOddMonth return CD_DAY_EvenOdd, in which Even is 0 and Odd is 1.
        ''' </summary>
        Function EvenOddDay(ByVal inDate As Date) As CD_DAY_EvenOdd
        Function EvenOddMonth(ByVal indate As Date) As CD_DAY_EvenOdd
        Function Event_Group_Info(ByVal GroupRef As Integer) As strEventGroupData
        Function Event_Group_Info_All() As strEventGroupData()
        Function Event_Info(ByVal evRef As Integer) As strEventData
        Function Event_Info_All() As strEventData()
        Function Event_Info_Group(ByVal GroupID As Integer) As strEventData()
        ''' <summary>
        ''' Frequency is a TimeSpan. Once_Per_Hour and Reference_To_Hour are independent Boolean
        ''' flags.
        ''' </summary>
        Function EventSetRecurringTrigger(ByVal evRef As Integer, ByVal Frequency As TimeSpan, ByVal Once_Per_Hour As Boolean, ByVal Reference_To_Hour As Boolean) As Boolean
        ''' <summary>
        ''' VRFor is Enums.enumVCMDType, whose only member is Equals (0).
        ''' </summary>
        Function EventSetVRTrigger(ByVal evRef As Integer, ByVal VR As String, ByVal VRFor As Enums.enumVCMDType) As Boolean
        Function GetEventTriggerTime(ByVal evref As Integer) As Date
        Function GetEventVoiceCommand(ByVal evref As Integer) As String
        Function GetLastWeekday(ByVal ForMonth As Date) As Date
        Function GetPluginsList() As String()
        ''' <summary>
        ''' GetPreviousEventRan has no return value. It hands back its result through the two ByRef
        ''' arguments, so the caller passes variables that receive the event text and its time.
        ''' </summary>
        Sub GetPreviousEventRan(ByRef sEvent As String, ByRef dtEvent As Date)
        Function GetRemoteTimeout() As Integer
        ''' <summary>
        ''' inst is a CD_DAY_IS_TYPE in which LAST is 5 and FIFTH is 6, so comparing inst
        ''' numerically puts FIFTH after LAST. For example, the last Monday of a month is asked for
        ''' with DayOfWeek.Monday, CD_DAY_IS_TYPE.LAST (5) and a date inside that month as ForMonth.
        ''' </summary>
        Function GetSpecialDay(ByVal DOW As DayOfWeek, ByVal inst As CD_DAY_IS_TYPE, ByVal ForMonth As Date, ByVal GetNext As Boolean) As Date
        Function HSMemoryUsed() As String
        Function HSModules() As Integer
        Function HSThreads() As Integer
        ''' <summary>
        ''' IsSpecialDay takes the same DOW, inst and ForMonth as GetSpecialDay, plus the inDate to
        ''' test against them.
        ''' </summary>
        Function IsSpecialDay(ByVal inDate As Date, ByVal DOW As DayOfWeek, ByVal inst As CD_DAY_IS_TYPE, ByVal ForMonth As Date) As Boolean
        Function IsWeekday(ByVal inDate As Date) As Boolean
        Function IsWeekend(ByVal inDate As Date) As Boolean
        Function LANIP() As String
        Function LocalTimeZone() As Integer
        Function LogGet() As String
        ''' <summary>
        ''' Each audio and media procedure takes an optional Host string. MEDIAVolume is a property
        ''' with a parameter, so its value is read and set per Host.
        ''' </summary>
        Sub MEDIAPlay(Optional ByVal FileName As String = "", Optional ByVal Host As String = "")
        Sub MEDIAStop(Optional ByVal Host As String = "")
        Sub MEDIAUnPause(Optional ByVal Host As String = "")
        Property MEDIAVolume(Optional ByVal Host As String = "") As Integer
        Sub MuteAudio(Optional ByVal Host As String = "")
        Property MuteSpeech As Boolean
        ''' <summary>
        ''' NewDevice and NewDeviceRef both take only a name and return an Integer. NewEventEx and
        ''' NewEventGetRef below likewise share one signature: a name, a group and a type string.
        ''' </summary>
        Function NewDevice(Name As String) As Integer
        Function NewDeviceRef(Name As String) As Integer
        Function NewEventEx(ByVal Name As String, ByVal Group As String, ByVal sType As String) As Integer
        Function NewEventGetRef(ByVal Name As String, ByVal Group As String, ByVal sType As String) As Integer
        Property NoLog As Boolean
        ''' <summary>
        ''' OpenComPort returns a String and names its callback by a script file (cb_script) and a
        ''' function (cb_func). OpenComPortTerm adds one argument, term.
        ''' </summary>
        Function OpenComPort(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String) As String
        Function OpenComPortTerm(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String, ByVal term As String) As String
        Sub PauseAudio(Optional ByVal Host As String = "")
        Function ping(ByVal host As String, Optional ByVal timeout As Integer = 0) As Integer
        Sub PlayWavFile(ByVal FileName As String, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False)
        Sub PlayWavFileVol(ByVal FileName As String, ByVal vol_left As Integer, ByVal vol_right As Integer, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False)
        ''' <summary>
        ''' Because parms is a ParamArray, callers may list the plug-in function's arguments
        ''' directly after func. PluginPropertyGet, by contrast, takes a plain array that the caller
        ''' must build.
        ''' </summary>
        Function PluginFunction(ByVal plugname As String, ByVal pluginstance As String, ByVal func As String, ByVal ParamArray parms() As Object) As Object
        Function PluginLicenseMode(ByVal IfaceName As String) As Enums.REGISTRATION_MODES
        Function PluginPropertyGet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal parms() As Object) As Object
        Sub PluginPropertySet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal value As Object)
        Sub PowerFailRecover()
        Function RecurseFiles(ByVal SourceDir As String) As String
        Function RecurseFilesEx(ByVal SourceDir As String) As String()
        ''' <summary>
        ''' evtype is an Enums.HSEvent, whose values are single bits from 1 to 1048576. For example,
        ''' CONFIG_CHANGE is 32 and VALUE_CHANGE is 1024.
        ''' </summary>
        Sub RegisterEventCB(ByVal evtype As Enums.HSEvent, ByVal ScriptFile As String, ByVal ScriptProc As String)
        ''' <summary>
        ''' RegisterHelpLink and RegisterLinkEx each have a second overload further down that takes
        ''' loose arguments instead of a WebPageDesc.
        ''' </summary>
        Sub RegisterHelpLink(ByVal cbo As WebPageDesc)
        Sub RegisterLinkEx(cbo As WebPageDesc)
        Function RegisterStatusChangeCB(script As String, func As String) As Boolean
        Sub RemoveDelayedEvent(dvRef As Integer, event_name As String)
        Sub RestartSystem()
        ''' <summary>
        ''' RunScript returns an Object. RunScriptFunc adds the procedure name and passes every
        ''' argument as a single Object, Params.
        ''' </summary>
        Function RunScript(Script As String, Wait As Boolean, SingleInstance As Boolean) As Object
        Function RunScriptFunc(Script As String, Proc As String, Params As Object, Wait As Boolean, SingleInstance As Boolean) As Object
        Sub SaveEventsDevices()
        Sub SaveINISetting(section As String, key As String, Value As String, FileName As String)
        Property ScheduleFile As String
        Function ScriptsRunning() As String
        Function SendMessage(ByVal message As String, ByVal host As String, showballoon As Boolean) As Integer
        ''' <summary>
        ''' The serial port is named by the same Integer port number used by OpenComPort. Data is
        ''' sent either as a String (SendToComPort) or as raw bytes (SendToComPortBytes).
        ''' </summary>
        Sub SendToComPort(ByVal port As Integer, ByVal str1 As String)
        Sub SendToComPortBytes(ByVal port As Integer, ByVal Data As Byte())
        Sub SetComPortRTSDTR(ByVal port As Integer, rtsval As Boolean, dtrval As Boolean)
        ''' <summary>
        ''' The device setters come keyed by reference, by name or by Address. SetDeviceString has a
        ''' reset flag, and SetDeviceStringByName has reset_lastchange.
        ''' </summary>
        Sub SetDeviceLastChange(ByVal dvRef As Integer, change_time As DateTime)
        Sub SetDeviceString(ByVal dvRef As Integer, st As String, reset As Boolean)
        Sub SetDeviceStringByName(ByVal devname As String, strval As String, reset_lastchange As Boolean)
        Sub SetDeviceValue(Address As String, Value As Double)
        Sub SetDeviceValueByName(ByVal devname As String, ByVal Value As Double)
        ''' <summary>
        ''' SetDeviceValueByRef is the only value setter here that carries a trigger flag.
        ''' SetDeviceValue and SetDeviceValueByName take just the value.
        ''' </summary>
        Sub SetDeviceValueByRef(ByVal dvRef As Integer, ByVal Valuenum As Double, ByVal trigger As Boolean)
        Sub SetRemoteTimeout(ByVal timeout_seconds As Integer)
        Sub SetSecurityMode(ByVal mode As Boolean)
        Sub SetSpeaker(ByVal speaker_name As String, ByVal host As String)
        Function SetSpeakingSpeed(ByVal Speed As Integer, Optional ByVal Host As String = "") As Integer
        Function SetVoice(ByVal VoiceName As String, Optional ByVal Host As String = "") As Integer
        Sub SetVolume(ByVal level As Integer, Optional ByVal Host As String = "")
        Sub ShutDown()
        ''' <summary>
        ''' ShuttingDown, SolarNoon and the sun times are read-only. Sunrise and Sunset come as
        ''' Strings, and SunriseDt and SunsetDt give the same times as Dates.
        ''' </summary>
        ReadOnly Property ShuttingDown As Boolean
        ReadOnly Property SolarNoon As Date
        Sub Speak(ByVal Text As String, Optional ByVal Wait As Boolean = False, Optional ByVal Host As String = "")
        Sub SpeakEx(ByVal Device As Integer, ByVal Text As String, ByVal Wait As Boolean, Optional ByVal Host As String = "")
        Sub SpeakProxy(ByVal Device As Integer, ByVal Text As String, ByVal Wait As Boolean, Optional ByVal Host As String = "")
        Sub SpeakToFile(ByVal Text As String, ByVal Voice As String, ByVal FileName As String)
        Sub StartListen(ByVal Host As String)
        Sub StopListen(ByVal Host As String)
        Sub StopSpeaking(Optional ByVal Host As String = "")
        ReadOnly Property Sunrise As String
        ReadOnly Property SunriseDt As Date
        ReadOnly Property Sunset As String
        ReadOnly Property SunsetDt As Date
        Function SystemUpTime() As String
        Function SystemUpTimeTS() As TimeSpan
        ''' <summary>
        ''' Timers are keyed by TimerName, and TimerValue returns a TimeSpan rather than a number.
        ''' </summary>
        Sub TimerReset(ByVal TimerName As String)
        Function TimerValue(ByVal TimerName As String) As TimeSpan
        ReadOnly Property TimeZoneName As String
        ''' <summary>
        ''' TriggerEvent, TriggerEventAndWait and TriggerEventEx return an Integer, while
        ''' TriggerEventByRef returns a Boolean.
        ''' </summary>
        Function TriggerEvent(ByVal Name As String) As Integer
        Function TriggerEventAndWait(ByVal Name As String) As Integer
        Function TriggerEventByRef(ByVal evRef As Integer) As Boolean
        Function TriggerEventEx(ByVal line As Integer, ByVal Name As String, ByVal voice_command As String) As Integer
        Sub UnMuteAudio(Optional ByVal Host As String = "")
        Sub UnPauseAudio(Optional ByVal Host As String = "")
        Sub UnRegisterHelpLinks(ByVal plugin_name As String, ByVal plugin_instance As String)
        Sub UnRegisterLinkEx(cbo As WebPageDesc)
        Sub UnRegisterStatusChangeCB(ByVal script As String)
        ''' <summary>
        ''' Each UnZip variant adds arguments to the one before. UnZip takes only the file,
        ''' UnZipDest adds the destination, UnZipDestIgnore adds IgnoreZipDirs, and UnZipEx adds
        ''' OverWrite and a password. Every variant returns a String.
        ''' </summary>
        Function UnZip(ByVal filename As String) As String
        Function UnZipDest(ByVal filename As String, ByVal destination As String) As String
        Function UnZipDestIgnore(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean) As String
        Function UnZipEx(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean, ByVal OverWrite As Boolean, ByVal password As String) As String
        Function URLAction(ByVal url As String, ByVal action As String, ByVal data As String, ByVal headers As String) As String
        Function ValidateScriptLicense(ByVal LicenseID As String, ByVal ProductID As String) As Integer
        Function ValidateScriptLicenseDisplay(ByVal LicenseID As String, ByVal ProductID As String, ByVal bDisplay As Boolean) As Integer
        Function Version() As String
        Sub WaitEvents()
        Sub WaitSecs(ByVal secs As Double)
        Function WANIP() As String
        Function WEBCheckUserRights(ByVal rights As Integer) As Boolean
        Function WEBLoggedInUser() As String
        Function WebServerPort() As Integer
        Function WebServerSSLPort() As Integer
        Property WEBStatsPageViews As Integer
        Function WEBValidateUser(ByVal username As String, ByVal password As String) As Boolean
        ''' <summary>
        ''' WeekNumberEx and WeeksLeftInYearEx each take an extra Integer, WeekMode, that WeekNumber
        ''' and WeeksLeftInYear lack.
        ''' </summary>
        Function WeekDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
        Function WeekEndDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
        Function WeekNumber(ByVal inDate As Date) As Integer
        Function WeekNumberEx(ByVal inDate As Date, ByVal WeekMode As Integer) As Integer
        Function WeeksLeftInYear() As Integer
        Function WeeksLeftInYearEx(ByVal WeekMode As Integer) As Integer
        Sub WindowsLockSystem()
        Sub WindowsLogoffSystem()
        Sub WindowsRebootSystem()
        Sub WindowsShutdownSystem()
        ''' <summary>
        ''' WriteHTMLImage takes a System.Drawing.Image, while WriteHTMLImageFile takes the image as
        ''' a byte array. Both take Dest and an OverWrite flag.
        ''' </summary>
        Function WriteHTMLImage(ByVal Image As System.Drawing.Image, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean
        Function WriteHTMLImageFile(ByVal ImageFile() As Byte, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean
        ''' <summary>
        ''' The log procedures grow by steps. WriteLogEx adds Color, and WriteLogDetail also adds
        ''' Priority, mFrom and ErrorCode.
        ''' </summary>
        Sub WriteLog(ByVal mtype As String, ByVal message As String)
        Sub WriteLogDetail(ByVal mType As String, ByVal Message As String, ByVal Color As String, ByVal Priority As Integer, ByVal mFrom As String, ByVal ErrorCode As Integer)
        Sub WriteLogEx(ByVal mtype As String, ByVal message As String, ByVal Color As String)
        ''' <summary>
        ''' The zip functions also grow by steps. ZipPass adds pass, ZipLevel adds level, and ZipEx
        ''' adds RemoveBase and Flatten. Each returns a String.
        ''' </summary>
        Function Zip(ByVal WhatToZip As String, ByVal zipFileName As String) As String
        Function ZipEx(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Integer, ByVal pass As String, ByVal RemoveBase As Boolean, ByVal Flatten As Boolean) As String
        Function ZipLevel(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Integer, ByVal pass As String) As String
        Function ZipPass(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal pass As String) As String

        ' Members that scripts, plug-ins and the remote clients call besides the ones above.
        Function GetDeviceRefByName(ByVal device_name As String) As Integer
        Function GetDeviceRef(ByVal sAddress As String) As Integer
        ''' <summary>
        ''' GetDeviceByRef and GetDevice have the same parameter and the same DeviceClass return
        ''' type.
        ''' </summary>
        Function GetDeviceByRef(ByVal dvRef As Integer) As Global.Scheduler.Classes.DeviceClass
        Function GetDevice(ByVal dvRef As Integer) As Global.Scheduler.Classes.DeviceClass
        ''' <summary>
        ''' Both enumerator functions are typed As Object, so callers must cast the result. The user
        ''' variant takes a user name.
        ''' </summary>
        Function GetDeviceEnumerator() As Object
        Function GetDeviceEnumeratorUser(ByVal user As String) As Object
        ''' <summary>
        ''' DeviceExists returns an Integer, not a Boolean.
        ''' </summary>
        Function DeviceExists(ByVal sAddress As String) As Integer
        Function DeleteDevice(ByVal dvRef As Integer) As Boolean
        ''' <summary>
        ''' DeviceValue returns an Integer and cannot carry a fractional value. DeviceValueEx
        ''' returns the same reading as a Double.
        ''' </summary>
        Function DeviceValue(ByVal dvRef As Integer) As Integer
        Function DeviceValueEx(ByVal dvRef As Integer) As Double
        Function DeviceValueByName(ByVal device_name As String) As Integer
        ''' <summary>
        ''' DeviceString is overloaded on the argument's type. An Integer selects lookup by
        ''' reference and a String selects lookup by address, so a numeric string still takes the
        ''' address overload.
        ''' </summary>
        Function DeviceString(ByVal dvRef As Integer) As String
        Function DeviceString(ByVal sAddress As String) As String
        Function DeviceStringByName(ByVal device_name As String) As String
        Function DeviceTime(ByVal dvRef As Integer) As Integer
        Function DeviceTimeByName(ByVal device_name As String) As Integer
        Function DeviceDateTime(ByVal dvRef As Integer) As Date
        Function DeviceLastChangeRef(ByVal dvRef As Integer) As Date
        Function GetDeviceParentRefByRef(ByVal dvRef As Integer) As Integer
        Sub SetDeviceStatusByName(ByVal device_name As String, ByVal status As Integer)
        Function IsOnByName(ByVal device_name As String) As Boolean
        Function DeviceVSP_GetAllStatus(ByVal dvRef As Integer) As VSVGPairs.VSPair()
        ''' <summary>
        ''' ePairType is an ePairStatusControl: Status is 1, Control is 2 and Both is 3.
        ''' </summary>
        Function DeviceVSP_GetStatus(ByVal dvRef As Integer, ByVal Value As Double, ByVal ePairType As ePairStatusControl) As String
        Function DeviceVGP_GetGraphic(ByVal dvRef As Integer, ByVal Value As Double) As String
        ''' <summary>
        ''' The DeviceProperty_ procedures are one setter per value type, and prop picks the
        ''' property. eDeviceProperty has no explicit values, so its members are numbered from 0 in
        ''' declaration order (AdditionalDisplayData 0, Address 1, ...). Inserting a member
        ''' therefore renumbers every later one.
        ''' </summary>
        Sub DeviceProperty_Int(ByVal dvRef As Integer, ByVal prop As Enums.eDeviceProperty, ByVal Value As Integer)
        Sub DeviceProperty_String(ByVal dvRef As Integer, ByVal prop As Enums.eDeviceProperty, ByVal Value As String)
        Sub DeviceProperty_StrArray(ByVal dvRef As Integer, ByVal prop As Enums.eDeviceProperty, ByVal Value As String())
        Sub DeviceProperty_Boolean(ByVal dvRef As Integer, ByVal prop As Enums.eDeviceProperty, ByVal Value As Boolean)
        Sub DeviceProperty_Date(ByVal dvRef As Integer, ByVal prop As Enums.eDeviceProperty, ByVal Value As Date)
        Sub DeviceProperty_DevType(ByVal dvRef As Integer, ByVal prop As Enums.eDeviceProperty, ByVal Value As DeviceTypeInfo_m.DeviceTypeInfo)
        Sub DeviceProperty_PlugData(ByVal dvRef As Integer, ByVal prop As Enums.eDeviceProperty, ByVal Value As PlugExtraData.clsPlugExtraData)
        ''' <summary>
        ''' Value is an Enums.dvMISC, whose members are bit flags. Its older names alias the same
        ''' bits; for example, POWERFAIL equals INCLUDE_POWERFAIL (&amp;H80).
        ''' </summary>
        Sub DeviceProperty_dvMISC(ByVal dvRef As Integer, ByVal prop As Enums.eDeviceProperty, ByVal Value As Enums.dvMISC)
        Function CAPIGetStatus(ByVal dvRef As Integer) As CAPI.CAPIStatus
        Function CAPIGetControl(ByVal dvRef As Integer) As CAPI.CAPIControl()
        Function CAPIGetControlEx(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As CAPI.CAPIControl()
        ''' <summary>
        ''' Label is the text to match. ExactCase and Contains are optional and both default to
        ''' False.
        ''' </summary>
        Function CAPIGetSingleControl(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean, ByVal Label As String, Optional ByVal ExactCase As Boolean = False, Optional ByVal Contains As Boolean = False) As CAPI.CAPIControl
        ''' <summary>
        ''' UseType is an ePairControlUse: _On is 1, _Off is 2, _Dim is 3, _ColorControl is 4, and
        ''' Not_Specified is 0.
        ''' </summary>
        Function CAPIGetSingleControlByUse(ByVal dvRef As Integer, ByVal UseType As ePairControlUse) As CAPI.CAPIControl
        Function CAPIControlHandler(ByVal CC As CAPI.CAPIControl) As CAPI.CAPIControlResponse
        ''' <summary>
        ''' GetINISetting takes default_val alongside the section and key, and its FileName is
        ''' optional. SaveINISetting, by contrast, requires FileName.
        ''' </summary>
        Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String
        ''' <summary>
        ''' CreateVar, SaveVar, GetVar and DeleteVar share the Name key. SaveVar stores any Object,
        ''' so GetVar returns an Object that the caller casts.
        ''' </summary>
        Function CreateVar(ByVal Name As String) As String
        Function SaveVar(ByVal Name As String, ByVal obj As Object) As String
        Function GetVar(ByVal Name As String) As Object
        Sub DeleteVar(ByVal Name As String)
        Function GetURL(ByVal host As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, Optional ByVal UTF8 As Boolean = False) As String
        Sub _s74jbkup2()
        Function InstallScript(ByVal source As String, ByVal dest As String) As Boolean
        Function IsScriptRunning(ByVal scr As String) As Boolean
        Function ReplaceVariables(ByVal strIn As String) As String
        Function GetIPAddress() As String
        Function GetEventEx(ByVal Name As String) As Global.Scheduler.Classes.EventClass
        ''' <summary>
        ''' APIVersion is a Double, while InterfaceVersion is an Integer.
        ''' </summary>
        ReadOnly Property APIVersion() As Double
        ReadOnly Property InterfaceVersion() As Integer
        Function ZwaveAPIVersion() As Integer
        Function AppStarting(ByVal wait As Boolean) As Boolean
        Function Connect(ByVal user As String, ByVal password As String, Optional ByVal ipaddr As String = "") As String
        Function Plugin(ByVal plugin_name As String) As Object
        Function IsLicensed() As Boolean
        ''' <summary>
        ''' These overloads take a plug-in name with a loosely typed Object or plain strings, unlike
        ''' the WebPageDesc forms above.
        ''' </summary>
        Sub RegisterLinkEx(ByVal obj As Object, ByVal plugin_name As String)
        Sub RegisterConfigLink(ByVal obj As Object, ByVal plugin_name As String)
        Sub RegisterHelpLink(ByVal url As String, ByVal link_text As String, ByVal plugin_name As String, ByVal plugin_instance As String)
        ''' <summary>
        ''' A calculation is fetched either by its Name or by an Integer Index.
        ''' </summary>
        Function Energy_GetCalcByName(ByVal dvRef As Integer, ByVal Name As String) As EnergyAPIModule.EnergyCalcData
        Function Energy_GetCalcByIndex(ByVal dvRef As Integer, ByVal Index As Integer) As EnergyAPIModule.EnergyCalcData
        Function Energy_GetGraphData(ByVal ID As Integer) As EnergyAPIModule.EnergyGraphData
        Function Energy_SaveGraphData(ByVal Data As EnergyAPIModule.EnergyGraphData) As Integer
        ''' <summary>
        ''' Both lookups return a SortedList keyed by Integer, so entries come back in ascending key
        ''' order.
        ''' </summary>
        Function Energy_GetGraphDataIDs() As System.Collections.Generic.SortedList(Of Integer, String)
        Function Energy_GetEnergyRefs(ByVal include_location As Boolean) As System.Collections.Generic.SortedList(Of Integer, String)
        ''' <summary>
        ''' startdate and enddate are Integers here, unlike the Date bounds of Energy_GetData. The
        ''' graph comes back as a System.Drawing.Image.
        ''' </summary>
        Function Energy_GetGraph(ByVal dvRef As Integer, ByVal reftype As String, ByVal startdate As Integer, ByVal enddate As Integer, ByVal colorspec As String) As System.Drawing.Image

    End Interface

End Namespace
