Imports System.Globalization

''' <summary>
''' The program-wide settings and state that the engine, the web pages, the Z-Wave, phone, speech
''' and mail code share (the rest of the shared state is in Global_Vars2, Scheduler.vb). The settings
''' fields keep the names of their keys in the settings file; SettingsManager sets the plain-variable
''' settings by those names. Fields start at their type's default unless the code implies another
''' starting value (noted where it does).
''' </summary>
Module Global_Vars

#Region "Settings"
    ' Settings.RestoreSettings reads these from the settings file, Settings.SaveSettings and the
    ' setup pages write them back.
    Friend gAckLabsUsage As Boolean
    Friend gAllowBrowserImageCaching As Boolean
    Friend gAllowJSONRequests As Boolean
    Friend gAlwaysListenForCommands As Short
    Friend gASCIIPort As Integer
    Friend gCertPW As String = ""
    Friend gColCode As Boolean
    Friend gColLastChange As Boolean
    Friend gColShowDeviceImage As Boolean
    Friend gColType As Boolean
    Friend gConfigFilename As String = ""
    Friend gCreateVirtDevicesForCountersTimers As Boolean
    Friend gCustomPageDesc1 As String = ""
    Friend gCustomPageDesc2 As String = ""
    Friend gCustomPageDesc3 As String = ""
    Friend gCustomPageDesc4 As String = ""
    Friend gCustomPageFile1 As String = ""
    Friend gCustomPageFile2 As String = ""
    Friend gCustomPageFile3 As String = ""
    Friend gCustomPageFile4 As String = ""
    Friend gCustomPassword As Boolean
    Friend gDateVarUS_EN As Boolean
    Friend gDefaultSpeakerClients As String = ""
    Friend gDeviceVRConfirm As String = ""
    Friend gDeviceVREx As String = ""
    Friend gDeviceVRInConfirm As String = ""
    Friend gDeviceVRInEx As String = ""
    Friend gDialByMicrophone As Boolean
    Friend gDisableFindService As Boolean
    Friend gDisableWindowsUpdates As Boolean
    Friend gEmailUseGmail As Boolean
    Friend gEnableASCIIPort As Boolean
    Friend gEnableDeviceRefColumn As Boolean
    Friend gEnableDeviceStatusPage As Boolean
    Friend gEnableEnergy As Boolean
    Friend gEnableEventProcessing As Boolean
    Friend gEnergySizeMB As Integer
    Friend gEventInNameConfirm As String = ""
    Friend gEventInNameEx As String = ""
    Friend gEventInVRConfirm As String = ""
    Friend gEventInVREx As String = ""
    Friend gEventNameConfirm As String = ""
    Friend gEventNameEx As String = ""
    Friend gEventVRConfirm As String = ""
    Friend gEventVREx As String = ""
    Friend gFirstTimeRun As Boolean
    Friend gFirstTimeStartup As Boolean
    Friend gGlobalTempScaleF As Boolean
    Friend gGmailPass As String = ""
    Friend gGmailUser As String = ""
    Friend gHideFeaturesBar As Boolean
    Friend gHSTouchTTSVoice As String = ""
    Friend gIgnoreTimeout As Short
    Friend gIgnoreTimeoutSecs As Short
    Friend gInactivityLogin As Boolean
    Friend gLastRunVersion As String = ""
    Friend gLastShutdownOK As Boolean
    Friend gLatitude As String = ""
    Friend gLaunchWebStartup As Boolean
    Friend gLocationSelection As String = ""
    Friend gLocLabel As String = ""
    Friend gLocLabel2 As String = ""
    Friend gLogAutoUpdate As Boolean
    Friend gLogDaysToKeep As Integer
    Friend gLogEnabled As Boolean
    Friend gLogLocalLogins As Boolean
    Friend gLogMemEnabled As Boolean
    Friend gLogOrderBottom As Boolean
    Friend gLogShortTime As Boolean
    Friend gLogSizeMB As Integer
    Friend gLogSpeech As Boolean
    Friend gLongitude As String = ""
    Friend gMaxDevicesForDisplay As Integer
    Friend gNewEventDisabled As Boolean
    Friend gNoPW192 As Boolean
    Friend gNoScriptTimeout As Boolean
    Friend gPhoneEnabled As Boolean
    Friend gPOPCheckForMail As Boolean
    Friend gPOPCheckTime As Integer
    Friend gPOPPassword As String = ""
    Friend gPOPPort As Integer
    Friend gPOPServer As String = ""
    Friend gPOPUsername As String = ""
    Friend gPOPUseSSL As Boolean
    Friend gRemindEx As String = ""
    Friend gRemindInVRConfirm As String = ""
    Friend gRemindVRConfirm As String = ""
    Friend gRemoveDelayDeviceConfirm As String = ""
    Friend gRemoveDelayDeviceEx As String = ""
    Friend gRemoveDelayEventConfirm As String = ""
    Friend gRemoveDelayEventEx As String = ""
    Friend gSecurityMode As Boolean
    Friend gSecurityOffset As Integer
    Friend gShowBetaPlugins As Boolean
    Friend gShutdownScript As String = ""
    Friend gSMTPDefMess As String = ""
    Friend gSMTPDefSubj As String = ""
    Friend gSMTPDomain As String = ""
    Friend gSMTPFrom As String = ""
    Friend gSMTPPassword As String = ""
    Friend gSMTPPortNumber As Integer
    Friend gSMTPServer As String = ""
    Friend gSMTPTo As String = ""
    Friend gSMTPUserName As String = ""
    Friend gSMTPUseSSL As Boolean
    Friend gSpeakCommands As Boolean
    Friend gSpeechPort As Integer
    Friend gStartPluginsInBackground As Boolean
    Friend gStartSpeakerClient As Boolean
    Friend gStartupScript As String = ""
    Friend gStartWithCustom As Boolean
    Friend gSWWatchdogEnabled As Boolean
    Friend gTimeVarUS_EN As Boolean
    Friend gTTSDevice As String = ""
    Friend gTunnelServer As String = ""
    Friend gUPNPDiscoverEnabled As Boolean
    Friend gUseAtt As Boolean
    Friend gUseIEBrowser As Boolean
    Friend gUserListScriptAccess As Boolean
    Friend gVerifyAllCommands As Boolean
    Friend gVerifyDateTimeCommands As Boolean
    Friend gWebAllowFileAccess As Integer
    Friend gWebPageTitle As String = ""
    Friend gWebPassword As String = ""
    Friend gWebPostOnly As Boolean
    Friend gWebSubnets As String = ""
    Friend gWebSvrLogErrorsEnabled As Boolean
    Friend gWebSvrLogLoginsEnabled As Boolean
    Friend gWebSvrPort As Integer
    Friend gWebSvrSSLEnabled As Boolean
    Friend gWebSvrSSLPort As Integer
    Friend gWebVoiceDisplayDevices As Boolean
    Friend gWebVoiceEnabled As Boolean
#End Region

#Region "Backups (BackupManager and the backup setup page)"
    Friend gAutoBackup As Boolean
    Friend gAutoBackupDays As Integer
    Friend gAutoBackupFolder As String = ""
    Friend gAutoBackupMaxToKeep As Integer
    Friend gAutoBackupStartTime As Date
    Friend gAutoCloudBackup As Boolean
    Friend gMyHomeSeerEnabled As Boolean
    Friend gUseFindService As Boolean
#End Region

#Region "Web pages and the web server"
    Friend gWebServer As Web_Server
    Friend gServerAddressBind As String = ""
    Friend gRegDeviceIncLinks As New Dictionary(Of String, HomeSeerAPI.WebPageDesc)
    Friend gAlwaysMinToTray As Boolean
    Friend gAPIWarning As Boolean
    Friend gCustomNoPassword As Boolean
    Friend gDisplayRegistrationPage As Boolean
    Friend gGuestAccessEvents As Boolean
    Friend gHideDevices As Boolean
    Friend gLogDir As String = ""
    Friend gLogName As String = ""
    Friend gLogPrune As Boolean
    Friend gLogPruneDays As Integer
    Friend gLogShowBalloon As Boolean
    Friend gNavigationLoc As String = ""
    Friend gNeedToLogIn As Boolean
    Friend gNoLogLocalLogins As Boolean
    Friend gPageViews As Integer
    Friend gRefresh As Integer
    Friend gRegLinksCount As Integer
    Friend gStartWithStartPage As Boolean
    Friend gStatRefresh As Boolean
    Friend gWebLinks As Integer
    Friend gWebSvrEnabled As Boolean
    Friend gWideScreen As Boolean
    Friend gDeviceViewFormat As HomeSeerAPI.DeviceViewFormat
    Friend gIconSet As String = ""
    Friend gDetailedLog As Boolean
    Friend gSelectedGroupWebPrev As String = ""
    Friend gSelectedGroupWebPrevPrev As String = ""
    Friend gSelectedLocationWeb As String = ""
    Friend gSelectedLocation2Web As String = ""
    Friend gSelectedLocationUse As Integer
    ' -1 means none; the code resets it to -1 after use.
    Friend gConditionAdd As Integer = -1
    ' -1 means none; the code resets it to -1 after use.
    Friend gConditionAddGroup As Integer = -1
    Friend gTimeCondSelect As Integer
    Friend gWebTempCondRef As Integer
    Friend gTempDV As Classes.DeviceClass
    Friend gPendDevUpdate As Boolean
    Friend gLastConfigError As String = ""
    Friend gLastConfigMessage As String = ""
    Friend gMultiConfigResult As String = ""
    Friend gStatusCommand As Integer
    Friend gSupportsIRMatch As Boolean
    Friend gMaxKeys As Integer
    Friend gMaxZones As Integer
    Friend gGroupsList As New SortedList
    Friend gLastGenericNode As Integer
    ' -1 means none; the code resets it to -1 after use.
    Friend gLastGenericParmNumber As Integer = -1
#End Region

#Region "Interfaces and plug-ins"
    Friend gSelectedIRInterface As String = ""
    Friend gSelectedX10Interface As String = ""
    Friend gPluginDebug As Integer
    Friend gPluginDebugNoRestart As Integer
    Friend gHSTouchPlug As AbstractPluginHolder
    Friend gHSTouchEnabled As Boolean
    Friend gDebugHSTouch As Boolean
    Friend gFoscamDiscover As Boolean
    Friend gFrameRate As Integer
    Friend gKeepRecordings As Boolean
    Friend gUploadRecordings As Boolean
    Friend gMaxDaysToKeepRecordings As Integer = 7
#End Region

#Region "Engine and configuration state"
    Friend gPauseSystem As Boolean
    Friend gProgStartTime As Date
    Friend gSaveConfigPending As Boolean
    Friend gLastSaveConfigTime As Date
    Friend gParentChildFixEnable As Boolean
    Friend gBravoBexUpgrade As Boolean
    Friend gTimeLastDeviceAdded As Date
    Friend gTimeLastDeviceRemoved As Date
    Friend gScriptVariables As New Hashtable
    Friend gWaitScript As String = ""
    Friend gUseOutlook As Integer
    ''' <summary>
    ''' Reset while device status changes are committed (ExecCommand waits on it before running a
    ''' queued command); set, that is free, at start.
    ''' </summary>
    Friend MREV_CommitBusy_EV As New Threading.ManualResetEvent(True)
#End Region

#Region "Folders"
    Friend gAppPath As String = ""
    Friend gPath As String = ""
    Friend gTempPath As String = ""
    Friend gWWWRoot As String = ""
#End Region

#Region "Network settings of a Linux box (LinuxNetwork)"
    Friend gEthDHCP As Boolean
    Friend gIPDNS As String = ""
    Friend gIPGateway As String = ""
    Friend gIPSubnetMask As String = ""
    Friend gLocationTimeZone As String = ""
    Friend gWIFIDHCP As Boolean
    Friend gWIFIIPAddress As String = ""
    Friend gWIFIIPDNS As String = ""
    Friend gWIFIIPGateway As String = ""
    Friend gWIFIIPSubnetMask As String = ""
    Friend gWIFIPhrase As String = ""
    Friend gWIFISecurity As String = ""
    Friend gWIFISSID As String = ""
#End Region

#Region "Voice recognition and phone"
    Friend gCleanPhrase As String = ""
    Friend gCleanVRPhrase As String = ""
    Friend gLastPhrase As String = ""
    Friend gLastVR_ID As Integer
    Friend gStringEx As String = ""
    Friend gStringVR As String = ""
    Friend gEvDTMF As Boolean
    Friend gWdOff As Boolean
    Friend gDialer As clsDialer
#End Region

#Region "Z-Wave"
    Friend gZwave As clsZwave
    Friend gZwaveInitialized As Boolean
    Friend gSelectedZwaveInterface As String = ""
    Friend gZwaveComPort As Integer
    Friend gZwaveEthernetPort As Integer
    Friend gZwaveIPAddress As String = ""
    Friend gZwaveRemoteCol As New List(Of ZwaveAPI)
    Friend gZwaveAssociationStatus As String = ""
    Friend gZwaveNodeNeighborStatus As String = ""
    ' -1 means none; the code resets it to -1 after use.
    Friend gZwaveNodeRemovalNumber As Integer = -1
    Friend gZwaveNodeRemovalStatus As String = ""
    Friend gZwavePollFailures As Integer
    Friend gLogZWPollErrors As Boolean
    Friend gNoHSZWave As Boolean
    Friend gZHealth As Boolean
    Friend gZHealth_Start As Integer
    Friend gZHealth_Stop As Integer
    Friend gLastControllerSceneProg_Date As Date
    Friend gLastControllerSceneProg_ID As Integer
#End Region

#Region "Start-up, licence and shut-down state (SC_main)"
    ''' <summary>
    ''' Debug output switches, one bit per area (tested as gDebug And n).
    ''' </summary>
    Friend gDebug As Integer
    ''' <summary>
    ''' The API object of the program (SC_main.CreateClasses_1), for the local callers.
    ''' </summary>
    Friend hsiface As hsapplication
    ''' <summary>
    ''' True while the program starts up (SC_main.Init until StartUp is done).
    ''' </summary>
    Friend gloading As Boolean
    Friend ThreadLogging As Boolean
    ''' <summary>
    ''' The culture the program's own worker threads run with; the culture the program started in.
    ''' </summary>
    Friend HSCulture As CultureInfo = CultureInfo.CurrentCulture
    Friend sOEMProduct As String = ""
    Friend PluginDebug As Boolean
    Friend Phone_Licensed As Boolean
    Friend gsystem As phone0
    Friend gcpuxa As cpuxa
    Friend ThermPlug As HSPI_ZWAVETHERM.HSPI
    Friend giNoResponseTimeOut As Integer
    Friend gvrDevId As Integer
#End Region

#Region "Display and network"
    Friend gIsHomeTroller As Boolean
    Friend gComPort As Integer
    Friend bUseLocation2 As Boolean
    Friend gIPAddress As String = ""
    ''' <summary>
    ''' When the program started; the log pages' default start date.
    ''' </summary>
    Friend AppStartDateTime As Date = Now
    ' gLocationsList and gLocations2List are declared with SetLocationsList (Global_Utils.StartUp.vb).
#End Region

#Region "Z-Wave controller replication"
    Friend Replicate_Transfer_Primary As Boolean
    Friend Skip_Next_Cooper_Exchange As Boolean
    Friend ReplicateKillThread As Threading.Thread
    Friend Replication_Thermostats As List(Of clsZwave.Cooper_Therm_Obj)
#End Region

#Region "Energy and voice"
    ''' <summary>
    ''' The energy price per kWh (setting gEnergyRatekwh) used when a reading has no rate.
    ''' </summary>
    Friend gEnergyRatekwh As Double
    ''' <summary>
    ''' The last voice command heard locally (phone0.LastVoiceCommand without a remote host).
    ''' </summary>
    Friend gLastVoiceCommand As String = ""
#End Region

#Region "Power failure recovery"
    Friend EnablePowerfail As Boolean
    Friend PowerfailHours As Integer
    Friend PowerfailDelay As Integer
    Friend PowerfailNoScripts As Boolean
#End Region

#Region "Dynamic DNS"
    ''' <summary>
    ''' Minutes between updates; negative values count as their absolute value.
    ''' </summary>
    Friend DYNDNSUpdateInterval As Integer
    Friend DYDNSUpdateIntervalChanged As Boolean
    Friend DYNDNSLastUpdate As Date
    Friend LastWANIP As String = ""
#End Region

#Region "Web server access"
    Friend IPBlock_Enabled As Boolean
    Friend IPBlock_Failures As Integer
    Friend IPBlock_Fail_IntervalSeconds As Integer
    Friend IPBlock_BlockTimeMinutes As Integer
    Friend server_cert_file As String = ""
    Friend BODY_OnLoad As String = ""
    Friend bLocationFirst As Boolean
    Friend bUseLocDrillDown As Boolean
    Friend groupPhysical As Boolean
    ''' <summary>
    ''' The interfaces page, for the plug-in status column of the templates.
    ''' </summary>
    Friend WebUIInterfacesPage As WebUIInterfaces
#End Region

#Region "Touch-screen server settings"
    Friend speakeruser As String = ""
    Friend speakerpass As String = ""
    Friend weatherapikey As String = ""
    Friend screenpasscode As String = ""
    Friend hres As Integer
    Friend vres As Integer
#End Region

#Region "X10 status table"
    ''' <summary>
    ''' Status of every X10 unit: 16 house codes (A-P as 0-15) by unit 0-16 (units 1-16; 0 for the
    ''' house code as a whole). x10codes_temp is the working copy.
    ''' </summary>
    Friend x10codes(15, 16) As x10type
    Friend x10codes_temp(15, 16) As x10type

    ''' <summary>
    ''' Status of an X10 unit (x10type.Status).
    ''' </summary>
    Friend Enum XTIF_STATUS
        UNKNOWN = 0
    End Enum

    ''' <summary>
    ''' The name of an X10 device command (DEVICE_COMMAND) for the event descriptions; "" for a
    ''' number that is not a command.
    ''' </summary>
    Friend Function gCodeStr(ByVal Command As Integer) As String
        If [Enum].IsDefined(GetType(DEVICE_COMMAND), Command) Then Return [Enum].GetName(GetType(DEVICE_COMMAND), Command)
        Return ""
    End Function
#End Region

#Region "Backup days"
    ''' <summary>
    ''' The days automatic backups run on, as bits of gAutoBackupDays.
    ''' </summary>
    <Flags()>
    Friend Enum BACK_DAYS
        BACKUP_DAY_SUN = &H1
        BACKUP_DAY_MON = &H2
        BACKUP_DAY_TUE = &H4
        BACKUP_DAY_WED = &H8
        BACKUP_DAY_THU = &H10
        BACKUP_DAY_FRI = &H20
        BACKUP_DAY_SAT = &H40
    End Enum
#End Region

#Region "Web hooks"
    ''' <summary>
    ''' What a web hook is posted for.
    ''' </summary>
    Friend Enum WebHookType
        DeviceStatusValue = 1
    End Enum

    ''' <summary>
    ''' A URL that device changes are posted to (Global_Utils.WebHookThreadProc).
    ''' </summary>
    Friend Class WebHook
        Public HookType As WebHookType = WebHookType.DeviceStatusValue
        Public url As String = ""
    End Class

    Friend WebHookList As New List(Of WebHook)

    ''' <summary>
    ''' Reads the web hooks from the settings file (section WebHooks: Count, then TypeN and UrlN).
    ''' </summary>
    Friend Sub WebHooksLoad()
        SyncLock WebHookList
            WebHookList.Clear()
            Dim count As Integer = 0
            Integer.TryParse(GetConfigSetting("BravoBex", "WebHooks", "Count", "0"), count)
            For i As Integer = 0 To count - 1
                Dim url As String = GetConfigSetting("BravoBex", "WebHooks", "Url" & i.ToString, "").Trim
                If url = "" Then Continue For
                Dim t As Integer = CInt(WebHookType.DeviceStatusValue)
                Integer.TryParse(GetConfigSetting("BravoBex", "WebHooks", "Type" & i.ToString, t.ToString), t)
                WebHookList.Add(New WebHook With {.HookType = CType(t, WebHookType), .url = url})
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes the web hooks to the settings file.
    ''' </summary>
    Friend Sub WebHookSave()
        SyncLock WebHookList
            SaveConfigSetting("BravoBex", "WebHooks", "Count", WebHookList.Count.ToString)
            For i As Integer = 0 To WebHookList.Count - 1
                SaveConfigSetting("BravoBex", "WebHooks", "Type" & i.ToString, CInt(WebHookList(i).HookType).ToString)
                SaveConfigSetting("BravoBex", "WebHooks", "Url" & i.ToString, WebHookList(i).url)
            Next
        End SyncLock
    End Sub
#End Region

End Module
