''' <summary>
''' The class interface of hsapplication: the members that the class itself exposes to COM and
''' remoting clients besides the two API interfaces.
''' </summary>
Public Interface _hsapplication

    ''' <summary>
    ''' Takes the event as an Integer reference, and the script file, the method inside it and that
    ''' method's parameters as strings; IHsController declares the same signature.
    ''' </summary>
    Sub AddActionRunScript(ByVal ref As Integer, ByVal script As String, ByVal method As String, ByVal parms As String)
    ''' <summary>
    ''' Counters are keyed only by their name string: increment, decrement and reset take nothing
    ''' else, and CounterValue reads the count back as a Double.
    ''' </summary>
    Sub CounterDecrement(ByVal CounterName As String)
    Sub CounterIncrement(ByVal CounterName As String)
    Sub CounterReset(ByVal CounterName As String)
    Function CounterValue(ByVal CounterName As String) As Double
    ''' <summary>
    ''' CreateCategory returns a String, and GetAllCategories returns the categories as a
    ''' String-to-String Dictionary; IHsController declares both with identical signatures.
    ''' </summary>
    Function CreateCategory(name As String, image As String) As String
    Function DaysInMonth(ByVal inDate As Date) As Integer
    Function DaysLeftInMonth() As Integer
    Function DaysLeftInYear() As Integer
    Function DeleteImageFile(ByVal DeleteFile As String) As Boolean
    ''' <summary>
    ''' EvenOddDay and EvenOddMonth both answer with the same CD_DAY_EvenOdd enumeration, one judged
    ''' on the day of the given date and one on its month.
    ''' </summary>
    Function EvenOddDay(ByVal inDate As Date) As HomeSeerAPI.CD_DAY_EvenOdd
    Function EvenOddMonth(ByVal indate As Date) As HomeSeerAPI.CD_DAY_EvenOdd
    Function GetAllCategories() As System.Collections.Generic.Dictionary(Of String, String)
    Function GetFirstLocationList() As System.Collections.Generic.List(Of String)
    Function GetFirstLocationName() As String
    Function GetLastWeekday(ByVal ForMonth As Date) As Date
    Function GetLocation1Name() As String
    Function GetLocation2Name() As String
    Function GetPluginVersionById(plugId As String) As String
    Function GetPluginVersionByName(plugName As String) As String
    Function GetSecondLocationList() As System.Collections.Generic.List(Of String)
    Function GetSecondLocationName() As String
    Function GetSpeakerInstanceList() As String
    ''' <summary>
    ''' GetSpecialDay builds a Date from a weekday, an instance kind of type CD_DAY_IS_TYPE and the
    ''' month, with GetNext as an extra flag; IsSpecialDay takes the same three plus the date to
    ''' test and answers with a Boolean.
    ''' </summary>
    Function GetSpecialDay(ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date, ByVal GetNext As Boolean) As Date
    Function GetTriggers(PIName As String) As HomeSeer.PluginSdk.Events.TrigActInfo()
    ''' <summary>
    ''' This member and the IHsController_-prefixed ones below have the same parameter lists and
    ''' return types as GetIpAddress, DeleteImageFile, PluginFunction, ReplaceVariables, Speak and
    ''' SpeakProxy in IHsController, while DeleteImageFile above names its parameter DeleteFile.
    ''' </summary>
    Function HsController_GetIpAddress() As String
    Function IHsController_DeleteImageFile(targetFile As String) As Boolean
    Function IHsController_PluginFunction(plugId As String, procName As String, params() As Object) As Object
    Function IHsController_ReplaceVariables(strIn As String) As String
    Sub IHsController_Speak(speechDevice As Integer, spokenText As String, wait As Boolean, Optional host As String = "")
    Sub IHsController_SpeakProxy(speechDevice As Integer, spokenText As String, wait As Boolean, Optional host As String = "")
    Function IsLocation1First() As Boolean
    Function IsMediaPlaying(host As String) As Boolean
    Function IsSpecialDay(ByVal inDate As Date, ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date) As Boolean
    Function IsWeekday(ByVal inDate As Date) As Boolean
    Function IsWeekend(ByVal inDate As Date) As Boolean
    ''' <summary>
    ''' The legacy plug-in calls name a plug-in by both a name and an instance string, whereas
    ''' PluginPropertyGet and PluginPropertySet take one plugId.
    ''' </summary>
    Function LegacyPluginFunction(plugName As String, plugInstance As String, procName As String, params() As Object) As Object
    Function LegacyPluginPropertyGet(plugName As String, plugInstance As String, propName As String) As Object
    Function LocalTimeZone() As Integer
    Function PluginLicenseMode(ByVal IfaceName As String) As HomeSeerAPI.Enums.REGISTRATION_MODES
    Function PluginPropertyGet(plugId As String, propName As String) As Object
    Sub PluginPropertySet(plugId As String, propName As String, propValue As Object)
    Sub RaiseGenericEventCB(GenericType As String, Parms() As Object, pluginId As String)
    Sub RegisterEventCB(evType As HomeSeer.PluginSdk.Constants.HSEvent, pluginId As String)
    Sub RegisterGenericEventCB(GenericType As String, pluginId As String)
    Sub RegisterProxySpeakPlug(pluginId As String)
    Function SaveImageFile(imageBytes() As Byte, destinationFile As String, overwriteExistingFile As Boolean) As Boolean
    ''' <summary>
    ''' Sunrise and Sunset come back here as String, with SunriseDt and SunsetDt as their Date
    ''' forms; SolarNoon is a Date only.
    ''' </summary>
    ReadOnly Property SolarNoon As Date
    Function SpeakToFileV2(Text As String, Voice As String, FileName As String) As Boolean
    ReadOnly Property Sunrise As String
    ReadOnly Property SunriseDt As Date
    ReadOnly Property Sunset As String
    ReadOnly Property SunsetDt As Date
    Sub TimerReset(ByVal TimerName As String)
    Function TimerValue(ByVal TimerName As String) As TimeSpan
    ReadOnly Property TimeZoneName As String
    Sub TriggerFire(Plug_Name As String, TrigInfo As HomeSeer.PluginSdk.Events.TrigActInfo)
    ''' <summary>
    ''' Two overloads: one matches by trigger id alone and one also by sub-trigger id; IHsController
    ''' declares only the three-argument form.
    ''' </summary>
    Function TriggerMatches(pluginName As String, trigId As Integer, subTrigId As Integer) As HomeSeer.PluginSdk.Events.TrigActInfo()
    Function TriggerMatches(pluginName As String, trigId As Integer) As HomeSeer.PluginSdk.Events.TrigActInfo()
    Sub UnRegisterGenericEventCB(GenericType As String, pluginId As String)
    Sub UnRegisterProxySpeakPlug(pluginId As String)
    Function UpdatePlugAction(plugName As String, evRef As Integer, actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String
    Function UpdatePlugTrigger(PlugName As String, evRef As Integer, actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String
    ''' <summary>
    ''' WeekDays and WeekEndDays both return an Integer for the span between a start and an end
    ''' date.
    ''' </summary>
    Function WeekDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
    Function WeekEndDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
    Function WeekNumber(ByVal inDate As Date) As Integer
    ''' <summary>
    ''' The Ex forms take an Integer WeekMode that WeekNumber and WeeksLeftInYear lack.
    ''' </summary>
    Function WeekNumberEx(ByVal inDate As Date, ByVal WeekMode As Integer) As Integer
    Function WeeksLeftInYear() As Integer
    Function WeeksLeftInYearEx(ByVal WeekMode As Integer) As Integer
    Sub WindowsRebootSystem()
    Sub WindowsShutdownSystem()
    ''' <summary>
    ''' The string-typed WriteLog, WriteLogEx with a color, and WriteLogDetail with color, priority,
    ''' source and error code sit beside the ELogType overload, which takes a plug-in name and an
    ''' optional color and is the only form IHsController declares.
    ''' </summary>
    Sub WriteLog(ByVal mtype As String, ByVal message As String)
    Sub WriteLog(logType As HomeSeer.PluginSdk.Logging.ELogType, message As String, pluginName As String, Optional color As String = "")
    Sub WriteLogDetail(ByVal mType As String, ByVal Message As String, ByVal Color As String, ByVal Priority As Integer, ByVal mFrom As String, ByVal ErrorCode As Integer)
    Sub WriteLogEx(ByVal mtype As String, ByVal message As String, ByVal Color As String)

End Interface
