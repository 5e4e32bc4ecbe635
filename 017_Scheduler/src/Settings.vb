' Loads, saves and resets the program's persisted configuration through GetConfigSetting and
' SaveConfigSetting, copying each stored value into a module-level global. RestoreSettings is the
' startup path: it first applies a pending reset request through DefaultSettings, then reads every
' setting, writes some values back to migrate or normalize them, loads users, reminders, backups
' and webhooks, and finally sets gSettingsRestored. SaveSettings and SaveOptionSettings write
' selected globals back out. SaveReminders writes gReminders under contiguous indexes, which is
' the layout RestoreSettings' reminder loop needs because it stops at the first missing index.
Imports Scheduler.Classes
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.IO
Imports System.Web
Imports HomeSeerAPI

Module Settings

    Public Sub SaveSettings()
        ' Stores the running executable's version as gLastRunVersion, so the next RestoreSettings
        ' call can read the version that last ran.
        SaveConfigSetting("HomeSeer", "Settings", "gLastRunVersion", EXEVersion, False, "")
        SaveConfigSetting("HomeSeer", "Display", "gSelectedGroupWeb", gSelectedGroupWeb, False, "")
    End Sub

    Public Sub SaveOptionSettings()
        ' With On Error Resume Next, a write that fails is skipped and the remaining writes still
        ' run, so one bad value cannot stop the others from being saved.
        On Error Resume Next

        SaveConfigSetting("HomeSeer", "Settings", "EnablePowerfail", EnablePowerfail, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailHours", PowerfailHours, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailNoScripts", PowerfailNoScripts, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailDelay", PowerfailDelay, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gLatitude", gLatitude, False, "")
        ' Save Log Settings
        SaveConfigSetting("HomeSeer", "Settings", "gLogEnabled", gLogEnabled.ToString, False, "")
        ' Writes the fixed value 100000 for gLogSize rather than a global; the size that
        ' RestoreSettings reads comes from gLogSizeMB instead.
        SaveConfigSetting("HomeSeer", "Settings", "gLogSize", CInt(100000).ToString, False, "")

        SaveConfigSetting("HomeSeer", "Settings", "gAlwaysMinToTray", gAlwaysMinToTray, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrPort", gWebSvrPort, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrLogErrorsEnabled", gWebSvrLogErrorsEnabled, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrLogLoginsEnabled", gWebSvrLogLoginsEnabled, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebPassword", gWebPassword, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebVoiceEnabled", gWebVoiceEnabled, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebVoiceDisplayDevices", gWebVoiceDisplayDevices, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gInactivityLogin", gInactivityLogin, False, "")

        SaveConfigSetting("HomeSeer", "Settings", "gSpeechPort", gSpeechPort, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gSpeakCommands", gSpeakCommands, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gUseAtt", gUseAtt, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gLogSpeech", gLogSpeech, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gAlwaysListenForCommands", gAlwaysListenForCommands, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gNewEventDisabled", gNewEventDisabled, False, "")
    End Sub

    Public Sub RestoreSettings()
        ' Declared once and replaced with a new Reminder_People on each pass of the reminder loop,
        ' so every entry added to gReminders is a separate object.
        Dim reminder_info As Reminder_People

        Dim s3 As String

        s3 = EXEVersion


        ' A stored restore value of 1 requests a reset to defaults. The flag is cleared before
        ' DefaultSettings runs, so even if the reset throws, later starts do not reset again.
        If CInt(GetConfigSetting("HomeSeer", "Settings", "restore", 0)) = 1 Then
            Try
                SaveConfigSetting("HomeSeer", "Settings", "restore", 0, False, "")
                DefaultSettings()
            Catch ex As Exception

            End Try
        End If
        ' The product name comes from a separate ini file and defaults to the literal passed here;
        ' it is used later to build the default data file name and web page title.
        sOEMProduct = GetSettingWithFile("", "Settings", "product", "HomeSeer", "oemsettings.ini")

        ' Get last use number
        GenDevRef_LastUsed = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "LastDevRef", "2"))
        ' Any stored counter above 50,000,000 restarts at 2; for example, 60000000 becomes 2 while
        ' 49999999 is kept.
        If GenDevRef_LastUsed > 50000000 Then
            ' Clean up outrageous nubmer
            GenDevRef_LastUsed = 2
        End If

        ' Get debug setting
        gDebug = CInt(Val(GetConfigSetting("HomeSeer", "Settings", "gDebug", "0").Trim))

        ' Each Try below guards one conversion; when CBool or Convert cannot parse the stored
        ' text, the exception is dropped and the global keeps whatever value it already held.
        Try
            gSWWatchdogEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gSWWatchdogEnabled", "False"))
        Catch ex As Exception

        End Try

        Try
            gFirstTimeRun = CBool(GetConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", "True"))
        Catch ex As Exception

        End Try

        ' Read before anything is written, so the value reflects what SaveSettings stored during
        ' the previous run.
        gLastRunVersion = GetConfigSetting("HomeSeer", "Settings", "gLastRunVersion", "").Trim
        Try
            ' This is the shutdown flag read from the previous run; together with gFirstTimeRun it
            ' decides whether the warning further down is logged.
            gLastShutdownOK = CBool(GetConfigSetting("HomeSeer", "Settings", "gLastShutdownOK", "False").Trim)
        Catch ex As Exception

        End Try

        ' Flag that we will no longer be emergency shutdown
        SaveConfigSetting("HomeSeer", "Settings", "gLastShutdownOK", "False", False, "")

        ' Writing False right after the read means only the very first start ever sees
        ' gFirstTimeRun as True; every later start reads False.
        SaveConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", "False", False, "")


        Try
            ' The default is passed as a Boolean rather than text; CBool still gets whatever
            ' GetConfigSetting returns.
            gLogLocalLogins = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogLocalLogins", True))
        Catch ex As Exception

        End Try

        Try
            ' Creates the Logs folder under the executable path when it is missing; a failure,
            ' such as a lack of write permission, is ignored and startup continues.
            If Not Directory.Exists(FixPath(gExePath & "\Logs")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Logs"))
            End If
        Catch ex As Exception

        End Try

        ' get config file name
        gConfigFilename = GetConfigSetting("HomeSeer", "Settings", "gConfigFilename", "")
        ' An empty setting becomes the product name plus "Data.hsd", for example
        ' "AlvoTra.hsd", and is saved back.
        If gConfigFilename = "" Then
            gConfigFilename = sOEMProduct & "Data.hsd"
            SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", gConfigFilename, False, "")
        Else
            ' A stored name that contains a drive colon or either slash is cut down to its file
            ' name; for example, C:\temp\MyData.hsd becomes MyData.hsd. The shortened name is
            ' saved back so the path is dropped permanently.
            If gConfigFilename.Contains(":") Or gConfigFilename.Contains("\") Or gConfigFilename.Contains("/") Then
                gConfigFilename = Path.GetFileName(gConfigFilename)
                SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", gConfigFilename, False, "")
            End If
        End If
        ' access complete file name, path + filename
        gConfigFilename = FixPath(gExePath & "\Data\" & gConfigFilename)

        If (Not gFirstTimeRun) And (Not gLastShutdownOK) Then
            WriteMon("Warning", "HomeSeer was not shut down successfully the previous time it was started.", "", 0, "HomeSeer", 0, True)
        End If

        Try
            ' added for soa 192.168.0.x security hole
            gUserListScriptAccess = CBool(GetConfigSetting("HomeSeer", "Settings", "gUserListScriptAccess", "True"))
        Catch ex As Exception

        End Try

        Try
            ' Val reads the leading number and ignores trailing text, so 15min gives 15 and text
            ' with no number gives 0; no upper or lower limit is applied to this value.
            IPBlock_BlockTimeMinutes = CInt(Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_BlockTimeMinutes", "10").Trim))
        Catch ex As Exception

        End Try
        ' f starts at 0, so if the read throws, the clamp below still gives it a usable value.
        Dim f As Integer
        Try
            f = CInt(Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Failures", "8").Trim))
        Catch ex As Exception

        End Try
        ' IPBlock_Failures is kept within 1 to 20; for example, 0 (or a failed read) becomes 1, 35
        ' becomes 20, and 8 stays 8.
        If f < 1 Then f = 1
        If f > 20 Then f = 20
        IPBlock_Failures = f

        Try
            IPBlock_Fail_IntervalSeconds = CInt(Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Fail_IntervalSeconds", "10").Trim))
        Catch ex As Exception

        End Try

        Try
            IPBlock_Enabled = CBool(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Enabled", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            ' Convert.ToInt32 throws on non-numeric text, which leaves gWebAllowFileAccess
            ' unchanged because the Try drops the exception.
            gWebAllowFileAccess = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gWebAllowFileAccess", "0"))
        Catch ex As Exception

        End Try

        gSelectedGroup = GetConfigSetting("HomeSeer", "Settings", "gSelectedGroup", "All Groups")

        ' Location Stuff

        If gFirstTimeRun Then  ' loc label keys are not here the 1st time
            gLocLabel = GetConfigSetting("HomeSeer", "Settings", "gLocLabel", "Room").Trim
            gLocLabel2 = GetConfigSetting("HomeSeer", "Settings", "gLocLabel2", "Floor").Trim
            Try
                bLocationFirst = CBool(GetConfigSetting("HomeSeer", "Settings", "bLocationFirst", "False").Trim)
            Catch ex As Exception

            End Try
            SaveConfigSetting("HomeSeer", "Settings", "gLocLabel", gLocLabel, False, "")
            SaveConfigSetting("HomeSeer", "Settings", "gLocLabel2", gLocLabel2, False, "")
            SaveConfigSetting("HomeSeer", "Settings", "bLocationFirst", bLocationFirst.ToString, False, "")
        Else
            ' On later runs these defaults apply only when the keys are absent, which normally
            ' cannot happen after the first-run branch has saved them.
            gLocLabel = GetConfigSetting("HomeSeer", "Settings", "gLocLabel", "Location").Trim
            gLocLabel2 = GetConfigSetting("HomeSeer", "Settings", "gLocLabel2", "Location 2").Trim
            Try
                bLocationFirst = CBool(GetConfigSetting("HomeSeer", "Settings", "bLocationFirst", "True").Trim)
            Catch ex As Exception

            End Try
        End If

        Try
            bUseLocation2 = CBool(GetConfigSetting("HomeSeer", "Settings", "bUseLocation2", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            bUseLocDrillDown = CBool(GetConfigSetting("HomeSeer", "Settings", "bUseLocDrillDown", "True").Trim)
        Catch ex As Exception

        End Try

        Try
            ' Both values share one Try, so if gSecurityMode fails to convert, gSecurityOffset is
            ' not read either. CBool of the text 0 gives False.
            gSecurityMode = CBool(GetConfigSetting("HomeSeer", "Settings", "gSecurityMode", "0"))
            gSecurityOffset = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSecurityOffset", 30))
        Catch ex As Exception

        End Try

        ' The defaults are 42.22 and 71.03. Both values are saved back before the longitude sign
        ' is changed, so the store keeps the unflipped form.
        gLatitude = GetConfigSetting("HomeSeer", "Settings", "gLatitude", "42.22")
        gLongitude = GetConfigSetting("HomeSeer", "Settings", "gLongitude", "71.03")

        SaveConfigSetting("HomeSeer", "Settings", "gLongitude", gLongitude, False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gLatitude", gLatitude, False, "")


        ' Flips the longitude sign after saving; for example, 71.03 becomes -71.03 and -71.03
        ' becomes 71.03. Saving after the flip would invert the stored value on every start.
        If gLongitude <> "" Then
            gLongitude = gLongitude.Trim
            If gLongitude.StartsWith("-") Then
                gLongitude = gLongitude.Substring(1)
            Else
                gLongitude = "-" & gLongitude
            End If
        End If

        gLocationSelection = GetConfigSetting("HomeSeer", "Settings", "gLocationSelection", "Manually Enter Longitude and Latitude")

        ' Run Time Log Options
        Try
            ' All the reads in this block share one Try, so the first value that fails to convert
            ' skips every read after it in the block; the same holds for the other grouped blocks
            ' below.
            gLogEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogEnabled", "True"))
            gLogSizeMB = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gLogSizeMB", "50"))
            gEnergySizeMB = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gEnergySizeMB", "50"))
            gLogDaysToKeep = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gLogDaysToKeep", "14"))
            gLogMemEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogMemEnabled", "True"))
            gLogOrderBottom = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogOrderBottom", "False"))
            gLogShortTime = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogShortTime", "False"))
            gNoScriptTimeout = CBool(GetConfigSetting("HomeSeer", "Settings", "gNoScriptTimeout", "0"))
            gUseIEBrowser = CBool(GetConfigSetting("HomeSeer", "Settings", "gUseIEBrowser", "True"))
            gLaunchWebStartup = CBool(GetConfigSetting("HomeSeer", "Settings", "gLaunchWebStartup", "True"))
        Catch ex As Exception

        End Try

        Try
            gInactivityLogin = CBool(GetConfigSetting("HomeSeer", "Settings", "gInactivityLogin", False))
        Catch ex As Exception

        End Try

        gSMTPUserName = GetConfigSetting("HomeSeer", "Settings", "gSMTPUserName", "")
        gSMTPDomain = GetConfigSetting("HomeSeer", "Settings", "gSMTPDomain", "")
        ' The stored text is hex-decoded and then decrypted with CRYPTO_PW. When that yields an
        ' empty result, the same stored text is decrypted again with the key arguments empty.
        gSMTPPassword = DecryptData(DecodeHex(GetConfigSetting("HomeSeer", "Settings", "gSMTPPassword", ""), Nothing), CRYPTO_PW, "", "")
        If gSMTPPassword = "" Then
            gSMTPPassword = DecryptData(DecodeHex(GetConfigSetting("HomeSeer", "Settings", "gSMTPPassword", ""), Nothing), "", "", "")
        End If
        gSMTPServer = GetConfigSetting("HomeSeer", "Settings", "gSMTPServer", "")
        gSMTPTo = GetConfigSetting("HomeSeer", "Settings", "gSMTPTo", "")
        gSMTPDefSubj = GetConfigSetting("HomeSeer", "Settings", "gSMTPDefSubj", "")
        gSMTPDefMess = GetConfigSetting("HomeSeer", "Settings", "gSMTPDefMess", "")
        gSMTPFrom = GetConfigSetting("HomeSeer", "Settings", "gSMTPFrom", "")
        gPOPServer = GetConfigSetting("HomeSeer", "Settings", "gPOPServer", "")
        gPOPUsername = GetConfigSetting("HomeSeer", "Settings", "gPOPUsername", "")
        Try
            gPOPPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gPOPPort", "110"))
            ' For the POP password the fallback differs from the SMTP one: when decryption gives
            ' an empty result, the raw stored text is used as is.
            gPOPPassword = DecryptData(DecodeHex(GetConfigSetting("HomeSeer", "Settings", "gPOPPassword", ""), Nothing), CRYPTO_PW, "", "")
            If gPOPPassword = "" Then
                gPOPPassword = GetConfigSetting("HomeSeer", "Settings", "gPOPPassword", "")
            End If
            gPOPCheckTime = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gPOPCheckTime", 10))
            gPOPCheckForMail = CBool(GetConfigSetting("HomeSeer", "Settings", "gPOPCheckForMail", "False"))
            gEmailUseGmail = CBool(GetConfigSetting("HomeSeer", "Settings", "gEmailUseGmail", "False"))

        Catch ex As Exception

        End Try

        gGmailUser = GetConfigSetting("HomeSeer", "Settings", "gGmailUser", "")
        ' Uses the same two-step decryption as the SMTP password: first with CRYPTO_PW, then again
        ' with empty key arguments if the result is empty.
        gGmailPass = DecryptData(DecodeHex(GetConfigSetting("HomeSeer", "Settings", "gGmailPass", ""), Nothing), CRYPTO_PW, "", "")
        If gGmailPass = "" Then
            gGmailPass = DecryptData(DecodeHex(GetConfigSetting("HomeSeer", "Settings", "gGmailPass", ""), Nothing), "", "", "")
        End If
        ' get various settings


        Try
            gPOPUseSSL = CBool(GetConfigSetting("HomeSeer", "Settings", "gPOPUseSSL", "False"))
            gSMTPUseSSL = CBool(GetConfigSetting("HomeSeer", "Settings", "gSMTPUseSSL", False))
            gSMTPPortNumber = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSMTPPortNumber", 25))
            gWebPostOnly = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebPostOnly", False))
            gWebSvrPort = CInt(GetConfigSetting("HomeSeer", "Settings", "gWebSvrPort", "80"))
            ' Unlike the reads around it, this one passes a different first argument to
            ' GetConfigSetting. It is trimmed, and it defaults to the text (No Binding).
            gServerAddressBind = GetConfigSetting("BravoBex", "Settings", "gServerAddressBind", "(No Binding)").Trim
            gWebSvrSSLPort = CInt(GetConfigSetting("HomeSeer", "Settings", "gWebSvrSSLPort", "443"))
            gWebSvrSSLEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebSvrSSLEnabled", "0"))

            ' added for logging errors
            gWebSvrLogErrorsEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebSvrLogErrorsEnabled", "1"))
            gWebSvrLogLoginsEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebSvrLogLoginsEnabled", "1"))

            ' Read in plain form, unlike the mail passwords, and inside the same Try as the port
            ' settings above it, so an earlier conversion failure leaves it unread.
            gWebPassword = GetConfigSetting("HomeSeer", "Settings", "gWebPassword", "")

        Catch ex As Exception

        End Try


        Try
            ' LoadUsers runs after the web and security settings above have been read; if it
            ' throws, the exception is dropped and restore continues.
            LoadUsers()
        Catch ex As Exception

        End Try


        Try

            gCustomPageFile1 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile1", "")
            gStartWithCustom = CBool(GetConfigSetting("HomeSeer", "Settings", "gStartWithCustom", 0))
            gCustomPassword = CBool(GetConfigSetting("HomeSeer", "Settings", "gCustomPassword", False))
            gNoPW192 = CBool(GetConfigSetting("HomeSeer", "Settings", "gNoPW192", True))
        Catch ex As Exception

        End Try

        ' Read outside any Try, so a missing key simply gives the empty default.
        gWebSubnets = GetConfigSetting("HomeSeer", "Settings", "gWebSubnets", "")

        gWebPageTitle = GetConfigSetting("HomeSeer", "Settings", "gWebPageTitle", sOEMProduct & " Web Control")

        ' Stored under the Display section, the same place SaveSettings and DefaultSettings write
        ' it.
        gSelectedGroupWeb = GetConfigSetting("HomeSeer", "Display", "gSelectedGroupWeb", "All Groups")

        ' Read from Settings
        BODY_OnLoad = GetConfigSetting("HomeSeer", "Settings", "BODY_OnLoad", "")


        Try

            ' These column flags get Boolean defaults, and a failed conversion skips the rest of
            ' this block.
            gColShowDeviceImage = CBool(GetConfigSetting("HomeSeer", "Settings", "gColShowDeviceImage", False))
            gColLastChange = CBool(GetConfigSetting("HomeSeer", "Settings", "gColLastChange", True))
            gColType = CBool(GetConfigSetting("HomeSeer", "Settings", "gColType", False))
            gColCode = CBool(GetConfigSetting("HomeSeer", "Settings", "gColCode", False))
        Catch ex As Exception

        End Try
        ' This read sits outside any Try; if CBool cannot convert the stored text, the exception
        ' leaves RestoreSettings at this point.
        gEnableDeviceRefColumn = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableDeviceRefColumn", False))

        ' custom xml stuff
        gCustomPageDesc1 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc1", "")
        gCustomPageFile1 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile1", "")
        gCustomPageDesc2 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc2", "")
        gCustomPageDesc3 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc3", "")
        gCustomPageDesc4 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc4", "")

        ' custom arb page

        gCustomPageFile2 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile2", "")
        gCustomPageFile3 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile3", "")
        gCustomPageFile4 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile4", "")
        ' The startup script defaults to Startup.vb, while the shutdown script defaults to empty.
        gStartupScript = GetConfigSetting("HomeSeer", "Settings", "gStartupScript", "Startup.vb")
        gShutdownScript = GetConfigSetting("HomeSeer", "Settings", "gShutdownScript", "")

        Try
            gWebVoiceEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebVoiceEnabled", 0))
            gWebVoiceDisplayDevices = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebVoiceDisplayDevices", 0))
        Catch ex As Exception

        End Try

        ' Read Voice Command Stuff
        Try
            ' When the key is missing, SPEECH_PORT_DEFAULT is the fallback, and Convert.ToInt32
            ' turns it into the port number.
            gSpeechPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSpeechPort", SPEECH_PORT_DEFAULT))
            gDefaultSpeakerClients = GetConfigSetting("HomeSeer", "Settings", "gDefaultSpeakerClients", "").Trim
            ' This is stored as a Short through CShort instead of a Boolean; SaveOptionSettings
            ' writes the same global back.
            gAlwaysListenForCommands = CShort(GetConfigSetting("HomeSeer", "Settings", "gAlwaysListenForCommands", 0))
            gSpeakCommands = CBool(GetConfigSetting("HomeSeer", "Settings", "gSpeakCommands", 1))
            gVerifyAllCommands = CBool(GetConfigSetting("HomeSeer", "Settings", "gVerifyAllCommands", "True"))
            gVerifyDateTimeCommands = CBool(GetConfigSetting("HomeSeer", "Settings", "gVerifyDateTimeCommands", "True"))
            gIgnoreTimeout = CShort(GetConfigSetting("HomeSeer", "Settings", "gIgnoreTimeout", "1"))
            gIgnoreTimeoutSecs = CShort(GetConfigSetting("HomeSeer", "Settings", "gIgnoreTimeoutSecs", "30"))
            gUseAtt = CBool(GetConfigSetting("HomeSeer", "Settings", "gUseAtt", 1))
            gLogSpeech = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogSpeech", True))
            gTTSDevice = GetConfigSetting("HomeSeer", "Settings", "gTTSDevice", "System Default")
        Catch ex As Exception

        End Try

        ' These are spoken reply templates. The {phrase}, {event} and {device} placeholders are
        ' kept as literal text here, and each default applies only when its key is absent.
        gDeviceVRInConfirm = GetConfigSetting("HomeSeer", "Settings", "gDeviceVRInConfirm", "Do you want me to {phrase}")
        gDeviceVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gDeviceVRConfirm", "Please confirm {phrase}")
        gEventInVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gEventInVRConfirm", "Please confirm {phrase}")
        gEventVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gEventVRConfirm", "Do you want me to {phrase}")
        gEventInNameConfirm = GetConfigSetting("HomeSeer", "Settings", "gEventInNameConfirm", "Please confirm {phrase}")
        gEventNameConfirm = GetConfigSetting("HomeSeer", "Settings", "gEventNameConfirm", "Do you want me to {phrase}")
        gRemindInVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gRemindInVRConfirm", "Please confirm {phrase}")
        gRemindVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gRemindVRConfirm", "Do you want me to {phrase}")
        gRemoveDelayDeviceEx = GetConfigSetting("HomeSeer", "Settings", "gRemoveDelayDeviceEx", "OK, removing delayed device action events for {device}")
        gRemoveDelayEventEx = GetConfigSetting("HomeSeer", "Settings", "gRemoveDelayEventEx", "OK, removing delayed action events for {event}")
        gRemoveDelayDeviceConfirm = GetConfigSetting("HomeSeer", "Settings", "gRemoveDelayDeviceConfirm", "Do you want me to {phrase}")
        gRemoveDelayEventConfirm = GetConfigSetting("HomeSeer", "Settings", "gRemoveDelayEventConfirm", "Do you want me to {phrase}")
        gDeviceVRInEx = GetConfigSetting("HomeSeer", "Settings", "gDeviceVRInEx", "OK, I will {phrase}")
        gDeviceVREx = GetConfigSetting("HomeSeer", "Settings", "gDeviceVREx", "OK, I will {phrase}")
        gEventInVREx = GetConfigSetting("HomeSeer", "Settings", "gEventInVREx", "OK, scheduling {event} to be run in the future.")
        gEventVREx = GetConfigSetting("HomeSeer", "Settings", "gEventVREx", "OK, running the event {event}")
        gEventInNameEx = GetConfigSetting("HomeSeer", "Settings", "gEventInNameEx", "OK, scheduling {event} to be run in the future.")
        gEventNameEx = GetConfigSetting("HomeSeer", "Settings", "gEventNameEx", "OK, running the event {event}")
        gRemindEx = GetConfigSetting("HomeSeer", "Settings", "gRemindEx", "OK, scheduling the reminder to")
        ' Trimmed before conversion, so stored text with surrounding spaces, such as " True ",
        ' still converts.
        Try
            gDialByMicrophone = CBool(GetConfigSetting("HomeSeer", "Settings", "gDialByMicrophone", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            gNewEventDisabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gNewEventDisabled", "False").Trim)
            gTimeVarUS_EN = CBool(GetConfigSetting("HomeSeer", "Settings", "gTimeVarUS_EN", "True").Trim)
            gDateVarUS_EN = CBool(GetConfigSetting("HomeSeer", "Settings", "gDateVarUS_EN", "True").Trim)
            ' LastWANIP is read inside the same Try as the time and date format flags, so a
            ' conversion failure above it leaves it unread.
            LastWANIP = GetConfigSetting("HomeSeer", "Settings", "LastWANIP", "")
        Catch ex As Exception

        End Try

        ' Get Flag if we will allow JSON Requests for HSTouch
        gAllowJSONRequests = CBool(GetConfigSetting("HomeSeer", "Settings", "gAllowJSONRequests", "True").Trim)


        Try


            ' num_reminders is the index suffix of the keys, starting at 0; it is not a count read
            ' from storage.
            Dim num_reminders As Integer = 0
            Dim type As Integer = 0
            Dim ReminderLabel As String = ""


            ' Reads Label_0, Label_1 and so on until a key returns the sentinel default, which
            ' marks the end. For example, with Label_0 and Label_1 stored and no Label_2, two
            ' reminders load. A gap in the numbering hides every entry after it.
            ReminderLabel = GetConfigSetting("HomeSeer", "Reminders", "Label_" & num_reminders.ToString, "NadaZilch")
            Do While Not ReminderLabel = "NadaZilch"

                ' try to add the reminder
                reminder_info = New Reminder_People
                reminder_info.Label = ReminderLabel

                ' check type
                type = Val(GetConfigSetting("HomeSeer", "Reminders", "Type_" & num_reminders.ToString, "0"))
                reminder_info.Type = CType(type, Reminder_Type)

                ' get destination info (phone email)
                ReminderLabel = GetConfigSetting("HomeSeer", "Reminders", "Dest_" & num_reminders.ToString, "")
                reminder_info.Dest_Info = ReminderLabel

                ' get phone line
                type = Val(GetConfigSetting("HomeSeer", "Reminders", "Line_" & num_reminders.ToString, "0"))
                reminder_info.Phone_Line = type

                ' The key is the label trimmed and lowercased, so labels that differ only in case
                ' or spacing collide. Any exception, such as one from Add, ends the loop, and
                ' reminders already added stay in gReminders.
                gReminders.Add(reminder_info.Label.Trim.ToLower, reminder_info)

                num_reminders = num_reminders + 1
                ReminderLabel = GetConfigSetting("HomeSeer", "Reminders", "Label_" & num_reminders.ToString, "NadaZilch")
            Loop

        Catch ex As Exception

        End Try
        ' Read from Settings, if enabled allow UPNP to discover homeseer link for hstouch
        Try
            gUPNPDiscoverEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gUPNPDiscoverEnabled", "False").Trim)
        Catch ex As Exception

        End Try

        ' Check for temp scale
        Try
            Dim scale_str As String = ""
            ' The default X means this older key is not set, so the existing gGlobalTempScaleF
            ' preference is used. A value starting with F, in any case, selects Fahrenheit; any
            ' other first letter selects the other scale.
            scale_str = GetConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "X")
            scale_str = Left(scale_str.Trim, 1).ToUpper
            If scale_str = "X" Then
                ' not set yet, get current preference
                gGlobalTempScaleF = CBool(GetConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "True").Trim)
            ElseIf scale_str = "F" Then
                gGlobalTempScaleF = True
                ' The preference is stored under gGlobalTempScaleF and the older key is blanked,
                ' so its value is moved over only once.
                SaveConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "True", False, "")
                SaveConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "", False, "")
            Else
                gGlobalTempScaleF = False
                SaveConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "False", False, "")
                SaveConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "", False, "")
            End If

        Catch ex As Exception

        End Try

        ' Read size parameters for Device Status images
        Try
            gStatusImageSizeWidth = Convert.ToInt32(GetConfigSetting("HomeSeer", "Display", "StatusImageSizeWidth", 32))
            gStatusImageSizeHeight = Convert.ToInt32(GetConfigSetting("HomeSeer", "Display", "StatusImageSizeHeight", 32))
            ' When either stored dimension is 0, no size attribute is produced. Otherwise the text
            ' is built for use in markup; for example, 32 and 32 give  width="32" height="32" with
            ' a leading space.
            If gStatusImageSizeWidth = 0 Or gStatusImageSizeHeight = 0 Then
                gStatusImageSize = ""
            Else
                gStatusImageSize = " width=""" & gStatusImageSizeWidth.ToString & """ height=""" & gStatusImageSizeHeight.ToString & """"
            End If
            ' HSTouch Cert File Name
            server_cert_file = GetConfigSetting("HomeSeer", "Settings", "server_cert_file", "server.pfx")
            ' server_cert_file and gCertPW both fall back to the literal defaults shown when their
            ' keys are absent.
            gCertPW = GetConfigSetting("HomeSeer", "Settings", "gCertPW", "test")
            gStartSpeakerClient = CBool(GetConfigSetting("HomeSeer", "Settings", "gStartSpeakerClient", "False").Trim)
            gPhoneEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gPhoneEnabled", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            gEnergyRatekwh = Convert.ToDouble(GetConfigSetting("HomeSeer", "Settings", "gEnergyRatekwh", ".13"))
        Catch ex As Exception

        End Try

        ' FireFox video list and certain images will expire from the browsers internal cache in a few seconds
        ' even if set lower. For the video monitor plugin we added a way to allow the images to be cached.
        'SA-838
        gAllowBrowserImageCaching = CBool(GetConfigSetting("HomeSeer", "Settings", "gAllowBrowserImageCaching", "False").Trim)

        ' Set any legacy settingss from versions prior to 1.6
        gEnableASCIIPort = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableASCIIPort", "False").Trim)
        ' Outside any Try, so a stored port that is not a valid integer throws out of
        ' RestoreSettings.
        gASCIIPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gASCIIPort", "11000").Trim)

        'SA-267
        gCreateVirtDevicesForCountersTimers = CBool(GetConfigSetting("HomeSeer", "Settings", "gCreateVirtDevicesForCountersTimers", "True").Trim)

        ' Option to disable Energy
        gEnableEnergy = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableEnergy", "True").Trim)

        ' Option to disable the Status Page
        gEnableDeviceStatusPage = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableDeviceStatusPage", "False").Trim)

        ' Option to disable Event processing
        gEnableEventProcessing = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableEventProcessing", "True").Trim)
        ' Setting to start plugins when not an admin user
        gStartPluginsInBackground = CBool(GetConfigSetting("HomeSeer", "Settings", "gStartPluginsInBackground", "False").Trim)

        ' Find HSTouch and WebSocket services disable Flag
        Dim UseFindService As Boolean = CBool(GetConfigSetting("HomeSeer", "Settings", "gUseFindService", "True").Trim)
        ' The older gUseFindService key is folded in here: if it is False, the service is forced
        ' to disabled whatever gDisableFindService says.
        gDisableFindService = CBool(GetConfigSetting("HomeSeer", "Settings", "gDisableFindService", "False").Trim)
        ' Migrated legacy setting 
        If UseFindService = False Then gDisableFindService = True
        ' The older key is deleted after it is read, so later starts read its True default and no
        ' longer override gDisableFindService.
        DeleteSettingWithFile("settings", "gUseFindService", "")

        ' Option tp hide the Features bar
        gHideFeaturesBar = CBool(GetConfigSetting("HomeSeer", "Settings", "gHideFeaturesBar", "False").Trim)

        Try
            ' Scans the subfolders of html\images\HomeSeer for one named status (compared in
            ' lowercase), then looks inside it for setname.txt. Exit Try stops at the first match.
            ' A missing folder throws and is ignored, which leaves gIconSet unchanged.
            For Each TargetFolder As String In System.IO.Directory.GetDirectories(FixPath(gExePath & "\html\images\HomeSeer\"))
                System.IO.Path.GetFileNameWithoutExtension(TargetFolder)
                If System.IO.Path.GetFileNameWithoutExtension(TargetFolder).ToLower = "status" Then

                    For Each FoundFile As String In
                        System.IO.Directory.GetFiles(TargetFolder)
                        ' The file-name test is case-sensitive, unlike the folder-name test above
                        ' it.
                        If System.IO.Path.GetFileName(FoundFile) = "setname.txt" Then
                            gIconSet = System.IO.File.ReadAllText(FoundFile)
                            Exit Try
                        End If
                    Next
                End If
            Next
        Catch ex As Exception

        End Try

        gTunnelServer = GetConfigSetting("HomeSeer", "Settings", "gTunnelServer", "Default")


        Try
            ' The stored number is cast straight to DeviceViewFormat; blank or non-numeric text
            ' throws and is dropped, which keeps the current value.
            gDeviceViewFormat = CType(Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gDeviceViewFormat", 0).Trim), HomeSeerAPI.DeviceViewFormat)
        Catch
            ' it's either blank or an invalid number, don't bother with it
        End Try

        PluginDebug = CBool(GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False"))

        Try
            gMaxDevicesForDisplay = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gMaxDevicesForDisplay", 500).Trim)
        Catch ex As Exception

        End Try

        Try
            ' Read from a separate ini file and kept as trimmed text, not converted to a Boolean.
            gUploadRecordings = Trim(GetSettingWithFile("", "Settings", "gUploadRecordings", "False", "hspi_HSTouch.ini"))
        Catch ex As Exception

        End Try

        Try
            gLogAutoUpdate = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogAutoUpdate", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            gFirstTimeStartup = CBool(GetConfigSetting("HomeSeer", "Settings", "gFirstTimeStartup", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            gDisableWindowsUpdates = CBool(GetConfigSetting("HomeSeer", "Settings", "gDisableWindowsUpdates", "False").Trim)
            ' SetWindowsUpdates(False) is called only when the flag is True; a False flag makes no
            ' call at all.
            If gDisableWindowsUpdates = True Then
                SetWindowsUpdates(False)
            End If
        Catch ex As Exception

        End Try

        Try
            gShowBetaPlugins = CBool(GetConfigSetting("HomeSeer", "Settings", "gShowBetaPlugins", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            gAckLabsUsage = CBool(GetConfigSetting("HomeSeer", "Settings", "gAckLabsUsage", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            gHSTouchTTSVoice = GetConfigSetting("HomeSeer", "Settings", "gHSTouchTTSVoice", "").Trim
        Catch ex As Exception

        End Try

        'Backups inits 
        BackupManager.Init()

        'webhooks
        Call WebHooksLoad()

        ' Set only after every earlier step finished without an escaping exception, so a failed
        ' conversion outside a Try leaves this flag unset.
        gSettingsRestored = True
    End Sub

    Public Sub SaveReminders()
        Try
            ' The whole Reminders section is cleared first. Without that, a list that got shorter
            ' would leave old higher-index keys behind, and RestoreSettings would read them back.
            With gSettingsINI
                .ClearSection("Reminders")
                ' With gReminders missing or empty, the section is left cleared and nothing is
                ' written.
                If gReminders Is Nothing Then Exit Sub
                If gReminders.Count = 0 Then Exit Sub
                Dim i As Integer
                Dim i2 As Integer = 0
                Dim info As Reminder_People
                ' i walks gReminders by position, while i2 numbers only the entries that are
                ' actually written. Entries that are Nothing, or whose label is Nothing or blank,
                ' are skipped without leaving a gap. For example, if position 0 has a blank label
                ' and position 1 is labelled door, door is written as Label_0.
                For i = 0 To gReminders.Count - 1
                    info = gReminders.GetByIndex(i)
                    If Not info Is Nothing Then
                        If Not info.Label Is Nothing Then
                            If Not info.Label.Trim = "" Then
                                SaveConfigSetting("HomeSeer", "Reminders", "Label_" & i2.ToString, info.Label, False, "")
                                ' The Reminder_Type enum is written as its integer value, which
                                ' matches the Val plus CType conversion RestoreSettings uses on
                                ' load.
                                SaveConfigSetting("HomeSeer", "Reminders", "Type_" & i2.ToString, CInt(info.Type).ToString, False, "")
                                SaveConfigSetting("HomeSeer", "Reminders", "Dest_" & i2.ToString, info.Dest_Info, False, "")
                                SaveConfigSetting("HomeSeer", "Reminders", "Line_" & i2.ToString, info.Phone_Line.ToString, False, "")
                                i2 = i2 + 1
                            End If
                        End If
                    End If
                Next
            End With

        Catch ex As Exception
            ' Unlike most of RestoreSettings, a failure here is reported to WriteMon as an error
            ' instead of being silently dropped.
            WriteMon("Error", "Exception saving Reminders info: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a fixed set of starting values. RestoreSettings calls it when the stored restore flag
    ''' is 1, before reading anything, so the values read afterwards include these defaults.
    ''' </summary>
    Public Sub DefaultSettings()
        SaveConfigSetting("HomeSeer", "Settings", "gLogName", "HOMESEER.LOG", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebLinks", 182271, False, "")
        SaveConfigSetting("HomeSeer", "Display", "gSelectedLocationUse", "0", False, "")
        SaveConfigSetting("HomeSeer", "Display", "gSelectedGroupWeb", "All Groups", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gSelectedGroup", "All Groups", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "smtp_from", "user@HomeSeer", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "smtp_def_subj", "HomeSeer Event", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebSubnets", "", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "ack_string", "yes sire", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "ignoreack_string", "ignoreack_string", False, "")

        SaveConfigSetting("HomeSeer", "Settings", "att_string", "computer", False, "")

    End Sub


End Module
