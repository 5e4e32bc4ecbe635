' Copies live configuration into the module's T-prefixed working fields so that one web
' configuration page can show and edit it, and loads the list of selectable locations.
' GetConfTempValues picks a page by its numeric code and fills only that page's fields, mostly
' from g-prefixed globals and partly from the config store through GetConfigSetting. The
' interfaces page also writes its tidied port lists back through SaveConfigSetting.
' LoadSSLocations reads a locations file into LocPairs, with a manual-entry placeholder at index 0
' whose text matches the location page's fallback. Both routines use On Error Resume Next, so a
' failing statement is skipped and the rest still runs.
#Region "Imports"
Imports BravoBexAPI
Imports System.IO
Imports Scheduler.Classes
#End Region
Partial Module Web_UI_Config
    ''' <summary>
    ''' Fills the temp fields for the page whose code is pagetype: 0 events, 1 location, 3 email, 4
    ''' web server, 5 web format, 6 device types, 9 interfaces, 10 power failure, 11 web users, 12
    ''' phones. Codes with no Case, such as 2, 7 and 8, leave every temp value untouched. Only the
    ''' chosen page's fields are refreshed, so fields of other pages keep whatever they held before.
    ''' </summary>
    Private Sub GetConfTempValues(ByRef pagetype As Short)
        ' A failing copy or config read is skipped rather than aborting, so the other fields of
        ' the page are still filled and the failed field keeps its earlier value.
        On Error Resume Next
        Select Case pagetype
            Case 0 'events
                TevLogFile = gLogEnabled
                TNewEventDisabled = gNewEventDisabled
                TAPIWarning = gAPIWarning
                TevLogName = gLogName
                TevLogView = gLogMemEnabled
                TevLogOrder = gLogOrderBottom
                TLogPrune = gLogPrune
                TevLogDir = gLogDir
                TLogPruneDays = gLogPruneDays
                TevMaxLogSize = gLogSize
                TscrCannotTimeout = gNoScriptTimeout
                TUseIEBrowser = gUseIEBrowser
                TLaunchWebStartup = gLaunchWebStartup
                TStartWithStartPage = gStartWithStartPage
                TssMinTray = gAlwaysMinToTray
                TotSecOffset = gSecurityOffset
                TgUPNPDiscoverEnabled = gUPNPDiscoverEnabled
                TgGlobalTempScaleF = gGlobalTempScaleF
                TotSpeakCommands = gSpeakCommands
                TotVerifyAllCommands = gVerifyAllCommands
                TotVerifyDateTimeCommands = gVerifyDateTimeCommands
                ' The restore flag is stored as a number. 0, or a missing key that falls back to
                ' 0, gives False, and any other value, such as 1 or -1, gives True.
                Dim b As Short = GetConfigSetting("AutoHome", "Settings", "restore", 0)
                If b = 0 Then TotGoDefault = False Else TotGoDefault = True
                TttsLogSpeech = gLogSpeech
                TsecMode = gSecurityMode
                TSWWatchdogEnabled = gSWWatchdogEnabled
                TevLogShowBalloon = gLogShowBalloon
                TttsSpeakerPort = gSpeechPort
                TDefaultSpeakerClients = gDefaultSpeakerClients
                TgDeviceVRInConfirm = gDeviceVRInConfirm
                TgDeviceVRConfirm = gDeviceVRConfirm
                TgEventInVRConfirm = gEventInVRConfirm
                TgEventVRConfirm = gEventVRConfirm
                TgEventInNameConfirm = gEventInNameConfirm
                TgEventNameConfirm = gEventNameConfirm
                TgRemindInVRConfirm = gRemindInVRConfirm
                TgRemindVRConfirm = gRemindVRConfirm
                TgRemoveDelayDeviceConfirm = gRemoveDelayDeviceConfirm
                TgRemoveDelayEventConfirm = gRemoveDelayEventConfirm
                TgRemoveDelayDeviceEx = gRemoveDelayDeviceEx
                TgRemoveDelayEventEx = gRemoveDelayEventEx
                TgDeviceVRInEx = gDeviceVRInEx
                TgDeviceVREx = gDeviceVREx
                TgEventInVREx = gEventInVREx
                TgEventVREx = gEventVREx
                TgEventInNameEx = gEventInNameEx
                TgEventNameEx = gEventNameEx
                TgRemindEx = gRemindEx

            Case 1 'location
                ' A stored location that is empty or only spaces is replaced by the same
                ' placeholder text that LoadSSLocations puts in LocPairs(0), so the page can match
                ' it against the manual-entry choice.
                TlocLocation = GetConfigSetting("AutoHome", "Settings", "location", "")
                If Len(Trim(TlocLocation)) = 0 Then
                    TlocLocation = "(Manually enter Latitude and Longitude)"
                End If
                TlocLatitude = gLatitude
                TlocLongitude = gLongitude
            Case 3 'email
                TemSubject = gSMTPDefSubj
                TemMessage = gSMTPDefMess
                TemSServer = gSMTPServer
                TemFrom = gSMTPFrom
                TemSUsername = gSMTPUserName
                TemSPassword = gSMTPPassword
                TemCheckForMail = gPOPCheckForMail
                TemCheckTime = gPOPCheckTime
                TemUseMAPI = gUseOutlook
                TemTo = gSMTPTo
                TemPServer = gPOPServer
                TemPUsername = gPOPUsername
                TemPPassword = gPOPPassword
            Case 4 'web server
                TwsEnableServer = gWebSvrEnabled
                TwsLogErrors = gWebSvrLogErrorsEnabled
                TwsLogLogins = gWebSvrLogLoginsEnabled
                TwsLocalNoPass = gNoPW192
                TwsLocalNoLog = gNoLogLocalLogins
                TwsLocalNets = gWebSubnets
                TwsAutoRefresh = gRefresh
                TwsStatRefresh = gStatRefresh
                TwsInactivityLogin = gInactivityLogin
                TwsGuestEvents = gGuestAccessEvents
                TwsAccessFile = gWebAllowFileAccess
                TwsVWEnabled = gWebVoiceEnabled
                TwsVWDevices = gWebVoiceDisplayDevices
                TwsServerPort = gWebSvrPort
                TwsServerIPBind = gServerAddressBind
                ' The TimeSpan settings are shown as whole numbers. The block time is in minutes
                ' and the fail interval in seconds, and CInt rounds any fraction, so 90 seconds of
                ' block time shows as 2 minutes.
                TwsIPBlockTime = CInt(IPBlock_BlockTime.TotalMinutes)
                TwsIPBlockFailCount = IPBlock_Failures
                TwsIPBlockInterval = CInt(IPBlock_Fail_Interval.TotalSeconds)
                TwsIPBlockEnabled = IPBlock_Enabled
                TwsDomainAccountUser = GetConfigSetting("AutoHome", "Settings", "wsDomainAccountUser", "")
                Dim tmppw As String
                Dim tmppw1 As String
                ' The stored password goes through up to three readings. First it is hex-decoded
                ' with DecodeHex and decrypted with a key built from the user name around the word
                ' "seed". If that gives an empty result, the stored text is decrypted without the
                ' hex step. If that is also empty, the stored text is used as it is. Every result
                ' is trimmed.
                tmppw = GetConfigSetting("AutoHome", "Settings", "wsDomainAccountPass", "")
                tmppw = DecodeHex(tmppw)
                tmppw1 = CryptoAPI.DecryptData(tmppw, TwsDomainAccountUser & "seed" & TwsDomainAccountUser)
                TwsDomainAccountPass = tmppw1.Trim()
                ' An empty result here also covers a decrypt that failed and was skipped by On
                ' Error Resume Next.
                If TwsDomainAccountPass = "" Then
                    tmppw = GetConfigSetting("AutoHome", "Settings", "wsDomainAccountPass", "")
                    TwsDomainAccountPass = CryptoAPI.DecryptData(tmppw, TwsDomainAccountUser & "seed" & TwsDomainAccountUser)
                    TwsDomainAccountPass = TwsDomainAccountPass.Trim()
                End If
                ' The last fallback treats the stored value as plain text, which also covers the
                ' case where no password is stored, leaving an empty string.
                If TwsDomainAccountPass = "" Then
                    TwsDomainAccountPass = GetConfigSetting("AutoHome", "Settings", "wsDomainAccountPass", "")
                    TwsDomainAccountPass = TwsDomainAccountPass.Trim()
                End If
                TwsDYDNSUpdateInterval = GetConfigSetting("AutoHome", "Settings", "DNSUpdateInterval", 10)
                TwsDYNDNSUseUPNP = GetConfigSetting("AutoHome", "Settings", "wsDYNDNSUseUPNP", "false")
                TwsDomainName = GetConfigSetting("AutoHome", "Settings", "wsDomainName", "")
                ' Two trims each cut the text at its last dot, so the last two labels are removed.
                ' For "home.sub.net", LastIndexOf(".") is 8, which gives "home.sub", and the
                ' second pass (index 4) gives "home". A name with fewer dots makes LastIndexOf
                ' return -1, Mid rejects the negative length, and that assignment is skipped.
                TwsDomainName = Mid(TwsDomainName, 1, TwsDomainName.LastIndexOf("."))
                TwsDomainName = Mid(TwsDomainName, 1, TwsDomainName.LastIndexOf("."))
                TwsDomainEmailTo = GetConfigSetting("AutoHome", "Settings", "wsDomainEmailTo", "")
                TwsEnableSSLServer = gWebSvrSSLEnabled
                TwsSSLServerPort = gWebSvrSSLPort
                ' When the keys are missing, the certificate file falls back to server.pfx and its
                ' password to the literal default given here.
                TwsSSLCert = GetConfigSetting("AutoHome", "Settings", "server_cert_file", "server.pfx")
                TwsSSLCertPW = GetConfigSetting("AutoHome", "Settings", "gCertPW", "test")
            Case 5 'web format
                TwsPageTitle = gWebPageTitle
                ' The navigation location is lower-cased and trimmed, so later comparisons don't
                ' depend on how it was typed.
                TwsNavigationLoc = Trim(LCase(gNavigationLoc))
                ' The four custom page descriptions and files are copied into slots 1 to 4, and
                ' slot 0 of each array is not set here.
                TwsCustomPage(1) = gCustomPageDesc1
                TwsCustomPage(2) = gCustomPageDesc2
                TwsCustomPage(3) = gCustomPageDesc3
                TwsCustomPage(4) = gCustomPageDesc4
                TwsCustomLink(1) = gCustomPageFile1
                TwsCustomLink(2) = gCustomPageFile2
                TwsCustomLink(3) = gCustomPageFile3
                TwsCustomLink(4) = gCustomPageFile4
                TwsStartWithCustom = gStartWithCustom
                TwsCustomNoPassword = gCustomNoPassword
                TwsBodyOnload = BODY_OnLoad
                ' The custom-default flag is always reset to False when this page loads, not read
                ' from a global.
                TwsCustomDefault = False
                TwsShowLastChange = gColLastChange
                TwsShowType = gColType
                TwsShowCode = gColCode
                ' This column flag comes straight from the Display section of the config store,
                ' with "False" as the default when the key is absent.
                TwsShowEVLR = GetConfigSetting("AutoHome", "Display", "DisplayEventLastRan", "False")
                TwsShowLink = gWebLinks
                TgLocLabel = gLocLabel
                TgLocLabel2 = gLocLabel2
                TbUseLocation2 = bUseLocation2
                TbUseLocDrillDown = bUseLocDrillDown
                TbLocationFirst = bLocationFirst

            Case 11 'web users

                TwuWULScriptAccess = gUserListScriptAccess
                ' The old entries are removed from the front of the 1-based collection before it
                ' is refilled, so the page does not show users twice.
                For Each TwuUser In TwuWebUsers
                    TwuWebUsers.Remove(1)
                Next
                ' Each UserList entry is a DictionaryEntry whose Value is cast to Users and added
                ' in the dictionary's enumeration order.
                For Each UDE As DictionaryEntry In UserList
                    TwuUser = CType(UDE.Value, Users)
                    TwuWebUsers.Add(TwuUser)
                Next
            Case 6 'device types
                ' LoadDeviceTypes runs first so that DeviceTypes is current before its entries are
                ' copied into TdvDeviceTypes.
                LoadDeviceTypes()
                For Each Tdv In TdvDeviceTypes
                    TdvDeviceTypes.Remove(1)
                Next
                For Each Tdv In DeviceTypes
                    TdvDeviceTypes.Add(Tdv)
                Next
                ' The copied list is sorted on its dev_type property so the page lists types in a
                ' stable order.
                SortCollection(TdvDeviceTypes, "dev_type", True)

            Case 9 'interfaces
                ' TOComport is emptied on every visit to this page.
                TOComport.Clear()

                'load the selected port strings
                sIOList = Trim(GetConfigSetting("AutoHome", "Settings", "io_interfaces", ""))
                sIRList = Trim(GetConfigSetting("AutoHome", "Settings", "gSelectedIRInterface", ""))
                sX10List = Trim(GetConfigSetting("AutoHome", "Settings", "gSelectedX10Interface", ""))
                ' Unlike the other interface keys, a missing Z-Wave key falls back to "None"
                ' rather than an empty string.
                TgSelectedZwaveInterface = Trim(GetConfigSetting("AutoHome", "Settings", "gSelectedZwaveInterface", "None"))
                TgSelectedZwaveComPort = gZwaveComPort
                TgZwaveEthernetPort = gZwaveEthernetPort
                TgZwaveIPAddress = gZwaveIPAddress
                TgLogZWPollErrors = gLogZWPollErrors
                ' The remote Z-Wave arrays are set to Nothing so they rebuild from scratch. If
                ' gZwaveRemoteCol is empty they stay Nothing, and the page has to allow for that.
                TgZWInterfaceRemote = Nothing
                TgZWComPortRemote = Nothing
                TgZWEthernetPortRemote = Nothing
                TgZWIPAddressRemote = Nothing
                TGZWAPIRemote = Nothing
                TgZWInterfaceRemoteChanged = Nothing
                TgZWaveInterface_Add = ""

                ' x is the shared index into the seven parallel arrays, so that entry x of each
                ' one describes the same remote interface.
                Dim x As Integer = 0
                For Each zwi As ZwaveAPI In gZwaveRemoteCol
                    If TgZWInterfaceRemote Is Nothing Then
                        ' The first remote allocates single-element arrays, and each later one
                        ' grows every array by one with ReDim Preserve, keeping the earlier
                        ' entries.
                        ReDim TgZWInterfaceRemote(0)
                        ReDim TgZWComPortRemote(0)
                        ReDim TgZWEthernetPortRemote(0)
                        ReDim TgZWIPAddressRemote(0)
                        ReDim TGZWAPIRemote(0)
                        ReDim TgZWInterfaceRemoteChanged(0)
                        ReDim TgZWInterfaceFriendlyRemote(0)
                    Else
                        ReDim Preserve TgZWInterfaceRemote(UBound(TgZWInterfaceRemote) + 1)
                        ReDim Preserve TgZWComPortRemote(UBound(TgZWComPortRemote) + 1)
                        ReDim Preserve TgZWEthernetPortRemote(UBound(TgZWEthernetPortRemote) + 1)
                        ReDim Preserve TgZWIPAddressRemote(UBound(TgZWIPAddressRemote) + 1)
                        ReDim Preserve TGZWAPIRemote(UBound(TGZWAPIRemote) + 1)
                        ReDim Preserve TgZWInterfaceRemoteChanged(UBound(TGZWAPIRemote) + 1)
                        ReDim Preserve TgZWInterfaceFriendlyRemote(UBound(TgZWInterfaceFriendlyRemote) + 1)
                    End If
                    ' The interface name, friendly name, COM port, Ethernet port and IP address
                    ' are copied from the ZwaveAPI object, and the object itself is kept in
                    ' TGZWAPIRemote so the page can act on it later.
                    TgZWInterfaceRemote(x) = zwi.gSelectedRemoteZwaveInterface
                    TgZWInterfaceFriendlyRemote(x) = zwi.gFriendlyName
                    TgZWComPortRemote(x) = zwi.gCOMPort
                    TgZWEthernetPortRemote(x) = zwi.gEthernetPort
                    TgZWIPAddressRemote(x) = zwi.gIPAddress
                    TGZWAPIRemote(x) = zwi
                    ' Every remote starts unchanged, so only edits made on the page mark an entry
                    ' as changed.
                    TgZWInterfaceRemoteChanged(x) = False
                    x += 1
                Next

                'sanitize our selected interface list.  Make sure there are no extra commas.
                sIOList = sIOList.Trim
                sIRList = sIRList.Trim
                sX10List = sX10List.Trim
                ' TrimStart and TrimEnd remove every leading and trailing comma, so ",COM1,COM3,"
                ' becomes "COM1,COM3". Empty entries in the middle, as in "COM1,,COM3", are left
                ' as they are.
                If sIOList.StartsWith(",") Then sIOList = sIOList.TrimStart(","c)
                If sIRList.StartsWith(",") Then sIRList = sIRList.TrimStart(","c)
                If sX10List.StartsWith(",") Then sX10List = sX10List.TrimStart(","c)

                If sIOList.EndsWith(",") Then sIOList = sIOList.TrimEnd(","c)
                If sIRList.EndsWith(",") Then sIRList = sIRList.TrimEnd(","c)
                If sX10List.EndsWith(",") Then sX10List = sX10List.TrimEnd(","c)
                ' Loading this page writes the tidied lists back to the config store, so opening
                ' it can change stored settings.
                SaveConfigSetting("AutoHome", "Settings", "io_interfaces", sIOList)
                SaveConfigSetting("AutoHome", "Settings", "gSelectedIRInterface", sIRList)
                SaveConfigSetting("AutoHome", "Settings", "gSelectedX10Interface", sX10List)

            Case 10 'power failure
                ' The three power-failure values are reread from the config store into their
                ' globals before being copied, so the page shows stored values even if the globals
                ' were changed elsewhere.
                EnablePowerfail = GetConfigSetting("AutoHome", "Settings", "EnablePowerfail", 0)
                ' The default for the hours setting is the CONF_PHONE constant.
                PowerfailHours = GetConfigSetting("AutoHome", "Settings", "PowerfailHours", CONF_PHONE)
                PowerfailNoScripts = GetConfigSetting("AutoHome", "Settings", "PowerfailNoScripts", 1)
                ' The delay comes from the PowerfailDelay global and, unlike the other three
                ' values, is not reread from the config store.
                TpwDelay = PowerfailDelay
                TpwEventRecover = EnablePowerfail
                TpwHours = PowerfailHours
                TpwNoScripts = PowerfailNoScripts
            Case 12 'phones
                ' All phone settings are taken from gPhoneApp, so when it is Nothing none of them
                ' are refreshed.
                If gPhoneApp Is Nothing = False Then
                    TgSortByTimeAscending = gPhoneApp.gSortByTimeAscending
                    TgMaxRecordTime = gPhoneApp.gMaxRecordTime
                    TgMinRecordTime = gPhoneApp.gMinRecordTime
                    TgEmailFrom = gPhoneApp.gEmailFrom
                    TgEmailSubj = gPhoneApp.gEmailSubj
                    TgEmailBody = gPhoneApp.gEmailBody
                    TgLocalAC = gPhoneApp.gLocalAC
                    TgExtExitPhrase = gPhoneApp.gExtExitPhrase
                    Tg10DigitDialing = gPhoneApp.g10DigitDialing
                    TgMessagePlaybackHost = gPhoneApp.gMessagePlaybackHost
                    TgDialByMicrophone = gDialByMicrophone
                    ' ReDim gives indices 0 to 2. Only 1 and 2 are filled, matching the 1-based
                    ' labels on gPhoneApp.
                    ReDim TgCustomLabel(2)
                    TgCustomLabel(1) = gPhoneApp.gCustomLabel(1)
                    TgCustomLabel(2) = gPhoneApp.gCustomLabel(2)

                    ' TLineWorkOn chooses the phone line being edited, and a negative value means
                    ' no line is chosen, so no line object is built.
                    If TLineWorkOn >= 0 = True Then
                        ' A new clsLineWork replaces any earlier one, so settings from a
                        ' previously edited line never carry over.
                        TclsLineWork = New Scheduler.Classes.clsLineWork
                        ' If the lines are not configured, or GetLineRef finds no line for the
                        ' index, the new object keeps its default values.
                        If bLineConfigured = True Then
                            Dim pchk As hspLine = gPhoneApp.GetLineRef(TLineWorkOn)
                            If pchk Is Nothing = False Then
                                TclsLineWork.gLineName = pchk.gLineName
                                TclsLineWork.gLineNumber = pchk.gLineNumber
                                TclsLineWork.gModemName = pchk.gModemName
                                ' The modem type and answer mode are converted with CType into
                                ' this module's own enums, because the line object uses its own
                                ' types.
                                TclsLineWork.gModemType = CType(pchk.gModemType, Scheduler.Classes.hspenum_modemtypes)
                                TclsLineWork.gSpeakerApp = pchk.gSpeakerApp
                                TclsLineWork.gDetailedLogging = pchk.gDetailedLogging
                                TclsLineWork.gIVRDebug = pchk.gIVRDebug
                                TclsLineWork.gAnnUnknownCaller = pchk.gAnnUnknownCaller
                                TclsLineWork.gPhoneSWInstalled = pchk.gPhoneSWInstalled
                                TclsLineWork.gNumRings = pchk.gNumRings
                                TclsLineWork.gNoResetCID = pchk.gNoResetCID
                                TclsLineWork.gModemType = CType(pchk.gModemType, Scheduler.Classes.hspenum_modemtypes)
                                TclsLineWork.gExtTTSPrompt = pchk.gExtTTSPrompt
                                TclsLineWork.gMultAnnounce = pchk.gMultAnnounce
                                TclsLineWork.gNoMatchDump = pchk.gNoMatchDump
                                TclsLineWork.gSPWithMessage = pchk.gSPWithMessage
                                TclsLineWork.gPopupUnknownCaller = pchk.gPopupUnknownCaller
                                TclsLineWork.gCIDAnnounceProceed = pchk.gCIDAnnounceProceed
                                TclsLineWork.gAnswerScript = pchk.gAnswerScript
                                TclsLineWork.gAutoAddCallers = pchk.gAutoAddCallers
                                TclsLineWork.gAutoAddAnnounce = pchk.gAutoAddAnnounce
                                TclsLineWork.gAnswerModeExternal = CType(pchk.gAnswerModeExternal, Scheduler.Classes.clsLineWork.answer_mode_values)
                                TclsLineWork.gAnswerInternalAsExternal = pchk.gAnswerInternalAsExternal
                                TclsLineWork.gHangUpTimer = pchk.gHangUpTimer
                                TclsLineWork.gIgnoreCallerID = pchk.gIgnoreCallerID
                                TclsLineWork.gAnswerInternalEnabled = pchk.gAnswerInternalEnabled
                                TclsLineWork.gInternalScript = pchk.gInternalScript
                                TclsLineWork.gTTSPrompt = pchk.gTTSPrompt
                                TclsLineWork.gFeatHSCommands = pchk.gFeatHSCommands
                                TclsLineWork.gFeatAutodial = pchk.gFeatAutodial
                                TclsLineWork.gFeatDTMFControl = pchk.gFeatDTMFControl
                                TclsLineWork.gIntExitCommand = pchk.gIntExitCommand
                                TclsLineWork.gYesPhrase = pchk.gYesPhrase
                                TclsLineWork.gNoPhrase = pchk.gNoPhrase
                                TclsLineWork.gIntExitAck = pchk.gIntExitAck
                                TclsLineWork.gMsgCommand = pchk.gMsgCommand
                                TclsLineWork.gHelpVRCommand = pchk.gHelpVRCommand
                                TclsLineWork.gCommandKey = pchk.gCommandKey
                                TclsLineWork.gPlayVRTone = pchk.gPlayVRTone
                                TclsLineWork.gPlayVRToneError = pchk.gPlayVRToneError
                                TclsLineWork.gEchoVRCommands = pchk.gEchoVRCommands
                                TclsLineWork.gPrefixAll = pchk.gPrefixAll
                                TclsLineWork.gPrefixLD = pchk.gPrefixLD
                                TclsLineWork.gLogOutgoingCalls = pchk.gLogOutgoingCalls
                                TclsLineWork.gVoice = pchk.gVoice
                                TclsLineWork.gRaiseVolume = pchk.gRaiseVolume
                                TclsLineWork.gEnableVolumeBoost = pchk.gEnableVolumeBoost
                                TclsLineWork.gVoiceVolume = pchk.gVoiceVolume
                                TclsLineWork.gVoiceSpeed = pchk.gVoiceSpeed
                                TclsLineWork.gModemPlayVolume = pchk.gModemPlayVolume
                                TclsLineWork.gModemRecordGain = pchk.gModemRecordGain
                                TclsLineWork.gRecordMP3 = pchk.gRecordMP3
                                TclsLineWork.gSoftSilenceDetection = pchk.gSoftSilenceDetection
                                TclsLineWork.gMuteAllRings = pchk.gMuteAllRings
                                TclsLineWork.gMuteRings = pchk.gMuteRings
                                TclsLineWork.gFullDuplex = pchk.gFullDuplex
                                TclsLineWork.gAnswerOffHook = pchk.gAnswerOffHook
                                TclsLineWork.gSilenceThreshold = pchk.gSilenceThreshold
                                TclsLineWork.gSilenceLen = pchk.gSilenceLen
                                TclsLineWork.gPowerExternal = pchk.gPowerExternal
                            End If
                        End If
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds LocPairs, the array of selectable locations: index 0 holds the manual-entry
    ''' placeholder, and each later entry holds one location line read from the first locations file
    ''' found.
    ''' </summary>
    Private Sub LoadSSLocations()

        Dim fName As String = ""
        Dim fnum As Short
        Dim vers As String
        Dim s As String = ""
        Dim i As Short
        ' Under On Error Resume Next, Err.Number is checked by hand after the steps that can fail,
        ' which is why Err is cleared just before them.
        On Error Resume Next

        Err.Clear()

        ' Loading happens only once. An array whose upper bound is above 2, so at least four
        ' entries, counts as already loaded and the method returns. A shorter array is rebuilt.
        If LocPairs Is Nothing = False Then
            If UBound(LocPairs) > 2 Then
                If Err.Number = 0 Then
                    'we've already loaded the locations
                    Exit Sub
                Else
                    Err.Clear()
                End If
            End If
        End If

        If IO.File.Exists(gExePath & "\config\locations.csv") = True Then
            fName = gExePath & "\config\locations.csv"
        Else
            If IO.File.Exists(gExePath & "\config\us.txt") = True Then
                fName = gExePath & "\config\us.txt"
            Else
                If IO.File.Exists(gExePath & "\us.txt") = True Then
                    fName = gExePath & "\us.txt"
                Else
                    WriteMon("Error", "Cannot find the locations file ""locations.csv"", try re-installing BravoBex.", "")
                    Exit Sub
                End If
            End If
        End If

        ' FreeFile hands out an unused file number for the legacy FileOpen, EOF, LineInput and
        ' FileClose calls.
        fnum = FreeFile()

        ' Err is cleared right before FileOpen so that the check below reflects only the open. On
        ' failure LocPairs is left as it was.
        Err.Clear()

        FileOpen(fnum, fName, OpenMode.Input)
        If Err.Number <> 0 Then
            WriteMon("Error", "Cannot open the locations file """ & fName & """, try re-installing BravoBex.", "")
            Exit Sub
        End If

        Err.Clear()

        i = 0
        vers = ""

        ' The array is cut to one element and rebuilt from index 0, so a partly loaded earlier
        ' list is dropped.
        ReDim Preserve LocPairs(0)
        ' The placeholder's Name and Value are the same text that GetConfTempValues uses for an
        ' empty location, so the two match.
        LocPairs(0).Name = "(Manually enter Latitude and Longitude)"
        LocPairs(0).Value = "(Manually enter Latitude and Longitude)"

        Do Until EOF(fnum)
            s = LineInput(fnum)
            ' Blank lines are skipped without changing the version or the count.
            If String.IsNullOrEmpty(s) = True Then Continue Do
            ' A line starting with "version=" in any letter case sets the format for the lines
            ' after it, and its value is trimmed. For example, "Version= 1" gives "1".
            If LCase(Left(s, 8)) = "version=" Then
                vers = Trim(Mid(s, 9))
            Else
                ' Data lines are parsed only under version "1" or before any version line appears.
                ' Under any other version they are read but ignored.
                If vers = "1" Or vers = "" Then
                    'version 1
                    If Len(Trim(s)) > 5 Then
                        ' Lines of five characters or fewer after trimming are skipped. For each
                        ' kept line, i advances and the array grows by one, so entry i matches the
                        ' i-th kept line.
                        i += 1
                        ReDim Preserve LocPairs(i)
                        With LocPairs(i)
                            ' The display name joins MidString pieces 1 to 4 taken with a comma
                            ' delimiter into the form "p1, p2 (p3, p4)".
                            .Name = MidString(s, 1, ",") & ", " & MidString(s, 2, ",") & " (" & MidString(s, 3, ",") & ", " & MidString(s, 4, ",") & ")" 'this is what gets seen by the user
                            ' Value keeps the whole raw line so later code can read any of its
                            ' fields, not just the four shown in Name.
                            LocPairs(i).Value = s
                        End With
                    End If
                End If
            End If
        Loop
        ' The file number is released once every line has been read.
        FileClose(fnum)

    End Sub


End Module
