' Reads the fields posted by the setup form into module-level working copies (the T-prefixed
' variables) and later writes the copies of the page being edited into the settings and the
' running program. ModConfigSettings_ProcessPairs is the entry point for a post. It refuses a form
' from an earlier run, then passes each name/value pair to a prefix handler, to a phone-line field
' found by reflection, or to a Select Case, and finishes with the steps that need the whole post.
' The interface and phone-line buttons act at once and set bConfigSaved themselves.
' ModConfigSettings_bConfigSaved does the deferred save, chosen by gCurrentConfPage, and it is
' skipped once bDoNotSaveData is set. Device types and phone lines are edited through one working
' item each (TdvW, TclsLineWork), which an earlier post selects.
Option Strict Off
Option Explicit On
Imports System.Reflection
Imports Scheduler.Classes

''' <summary>
''' The pieces of the setup page that its other pieces call: the reading of the posted fields into
''' the working copies (T...), the saving of the working copies of the page that was edited, and
''' the list of device types.
''' </summary>
Partial Module Web_UI_Config

    ' Working copies the pages show straight from the settings (no T value of their own).
    Private TgTimeVarUS_EN As Boolean
    Private TgDateVarUS_EN As Boolean
    ''' <summary>
    ''' Set when either culture field arrives in a post. The general page then saves the two culture
    ''' flags only after a form actually carried them, and the save clears the flag again.
    ''' </summary>
    Private bTimeDateVarPosted As Boolean
    ''' <summary>The name the selected device type had when it was picked (TdvW is edited).</summary>
    Private TdvWOriginal As String = ""

#Region "Field values"

    ''' <summary>
    ''' Trims and upper-cases the text, so " on " gives True, while "no", "2" or Nothing (read as
    ''' "") give False. Every value other than YES, TRUE, ON or 1 counts as not ticked.
    ''' </summary>
    Private Function PostedYes(ByVal v As String) As Boolean
        Dim s As String = If(v, "").Trim.ToUpper
        Return s = "YES" OrElse s = "TRUE" OrElse s = "ON" OrElse s = "1"
    End Function

    ''' <summary>
    ''' Each SetT overload writes through the ByRef target only when the value differs, and only
    ''' then raises bChanged, so reposting an unchanged form leaves bChanged as it was. A Nothing
    ''' value is stored as "", so a missing string compared with an empty copy is no change.
    ''' </summary>
    Private Sub SetT(ByRef t As String, ByVal v As String)
        If v Is Nothing Then v = ""
        If t <> v Then
            t = v
            bChanged = True
        End If
    End Sub

    ''' <summary>
    ''' The Boolean, Integer, Short and Single overloads follow the same compare-then-assign rule.
    ''' Callers convert the posted text first (PostedYes, PostedInt, CShort, CSng), so overload
    ''' resolution picks the overload matching the target's type.
    ''' </summary>
    Private Sub SetT(ByRef t As Boolean, ByVal v As Boolean)
        If t <> v Then
            t = v
            bChanged = True
        End If
    End Sub

    Private Sub SetT(ByRef t As Integer, ByVal v As Integer)
        If t <> v Then
            t = v
            bChanged = True
        End If
    End Sub

    Private Sub SetT(ByRef t As Short, ByVal v As Short)
        If t <> v Then
            t = v
            bChanged = True
        End If
    End Sub

    Private Sub SetT(ByRef t As Single, ByVal v As Single)
        If t <> v Then
            t = v
            bChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Val reads the leading number and ignores the rest, so "8080abc" gives 8080, while "" or
    ''' "abc" give 0. CInt rounds "12.7" to 13. A number beyond the Integer range throws, and
    ''' ProcessPairs catches that per field.
    ''' </summary>
    Private Function PostedInt(ByVal v As String) As Integer
        Return CInt(Val(If(v, "").Trim))
    End Function

    ''' <summary>
    ''' Turns a posted choice into the 1/0 integers that several working copies use instead of
    ''' Booleans. For example "Yes" gives 1 and "" gives 0.
    ''' </summary>
    Private Function YesNo(ByVal v As String) As Integer
        Return If(PostedYes(v), 1, 0)
    End Function

#End Region

#Region "Reading the posted fields"

    ''' <summary>
    ''' Reads the posted fields of the setup page into the working copies (bChanged when one
    ''' changes). A page of an earlier run of the program (its uniqueHSSession is not this run's
    ''' start) is not read and sets bDoNotSaveData. The buttons that act at once (web users,
    ''' interfaces, configuration file) do so here.
    ''' </summary>
    Friend Sub ModConfigSettings_ProcessPairs(ByRef state As StateObject)
        ' Without pairs there is nothing to read. This exits before the session check, so
        ' bDoNotSaveData keeps whatever value it had.
        If state Is Nothing OrElse state.lPairs <= 0 Then Exit Sub
        ' The session check runs over all pairs before any field is applied, so a stale form
        ' changes nothing. The token is the tick count of gProgStartTime, so a page rendered
        ' before a restart carries a different number.
        For i As Integer = 0 To state.lPairs - 1
            If state.tPair(i).Name = "uniqueHSSession" AndAlso state.tPair(i).Value.Trim <> CStr(gProgStartTime.Ticks) Then
                ' Setting bDoNotSaveData makes ModConfigSettings_bConfigSaved return at once.
                ' Clearing bChanged and bConfigSaved leaves no pending edit from the refused post.
                bDoNotSaveData = True
                bConfigSaved = False
                bChanged = False
                Exit Sub
            End If
        Next

        ' The rights chosen for a new web user are kept until the loop ends, because RightsOf is
        ' applied to TwuNewUser only after all pairs are read.
        Dim newUserRights As String = ""
        ' Device type feature boxes cannot be applied pair by pair. An unposted box means
        ' unticked, which is known only after the whole post has been seen and dtsel has picked
        ' the type.
        Dim devTypeForm As Boolean = False
        Dim devTypeChecks As New List(Of String)

        For i As Integer = 0 To state.lPairs - 1
            Dim name As String = If(state.tPair(i).Name, "")
            Dim v As String = If(state.tPair(i).Value, "")
            ' Each pair has its own Try. A field that fails to convert, such as a too-large value
            ' in CShort, is logged by name and the rest of the post is still read.
            Try
                ' the users of the web users page
                If name.StartsWith("wuUSER") Then
                    ' Every field whose name starts with wuUSER goes whole to UpdateWUUser, which
                    ' reads the user and part from the name itself.
                    UpdateWUUser(name, v)
                    Continue For
                End If
                ' the interface buttons (image inputs post name.x and name.y)
                If name.EndsWith(".x") AndAlso (name.StartsWith("DISABLE-") OrElse name.StartsWith("DENABLE-") OrElse name.StartsWith("CONFIG-")) Then
                    InterfaceButton(name.Substring(0, name.Length - 2))
                    Continue For
                End If
                If name.StartsWith("TOComport__") Then
                    ' The text after the 11-character prefix "TOComport__" is the key into
                    ' TOComport. The value is stored trimmed and compared as text, so " 3 " and
                    ' "3" count as the same port.
                    Dim pn As String = name.Substring(11)
                    If CStr(TOComport(pn)) <> v.Trim Then
                        TOComport(pn) = v.Trim
                        bChanged = True
                    End If
                    Continue For
                End If
                If name.StartsWith("wsShowLink") Then
                    ' The suffix after the 10-character "wsShowLink" is a bit value. For example,
                    ' wsShowLink4 posted as "on" sets bit 4 of TwsShowLink, and posted as "no"
                    ' clears it with And Not. A suffix of 0 or non-numeric text is ignored.
                    Dim bit As Integer = PostedInt(name.Substring(10))
                    If bit > 0 Then SetT(TwsShowLink, If(PostedYes(v), TwsShowLink Or bit, TwsShowLink And Not bit))
                    Continue For
                End If
                If name.StartsWith("wsCustomPage") OrElse name.StartsWith("wsCustomLink") Then
                    ' Both prefixes are 12 characters long, so the suffix is the page number. Only
                    ' 1 to 4 are accepted, matching the four custom page slots.
                    Dim n As Integer = PostedInt(name.Substring(12))
                    If n >= 1 AndAlso n <= 4 Then
                        If name.StartsWith("wsCustomPage") Then SetT(TwsCustomPage(n), v.Trim) Else SetT(TwsCustomLink(n), v.Trim)
                    End If
                    Continue For
                End If
                If name.StartsWith("DeleteLine") Then
                    ' The DeleteLineN button deletes line N at once, using the number from the
                    ' name rather than the value.
                    PhoneDeleteLine(PostedInt(name.Substring(10)))
                    Continue For
                End If
                ' Every other field starting with "dv" is a feature box of the selected device
                ' type. The excluded names are the fields the Select handles below, plus the
                ' change button's image coordinates.
                If name.StartsWith("dv") AndAlso name <> "dvNewName" AndAlso name <> "dvThermScript" AndAlso name <> "dvDelete" AndAlso name <> "dvUnDelete" AndAlso name <> "dvCheckChange.x" AndAlso name <> "dvCheckChange.y" Then
                    devTypeChecks.Add(name)
                    Continue For
                End If
                ' PhoneLineField consumes any name that is a public field of clsLineWork. Because
                ' it runs before the Select, a name listed in both places goes to the edited line
                ' when clsLineWork has that field.
                If PhoneLineField(name, v) Then Continue For

                Select Case name
                    ' general
                    Case "evLogFile" : SetT(TevLogFile, PostedYes(v))
                    Case "evLogName" : SetT(TevLogName, v)
                    Case "evLogPrune" : SetT(TLogPrune, PostedYes(v))
                    ' CShort throws for a number outside the Short range, which the per-field Try
                    ' logs.
                    Case "evLogPruneDays" : SetT(TLogPruneDays, CShort(PostedInt(v)))
                    Case "evLogView" : SetT(TevLogView, PostedYes(v))
                    Case "evLogDir" : SetT(TevLogDir, PostedYes(v))
                    Case "evLogOrder" : SetT(TevLogOrder, PostedYes(v))
                    Case "evMaxLogSize" : SetT(TevMaxLogSize, PostedInt(v))
                    Case "ttsLogSpeech" : SetT(TttsLogSpeech, YesNo(v))
                    Case "evLogShowBalloon" : SetT(TevLogShowBalloon, PostedYes(v))
                    Case "StartWithStartPage" : SetT(TStartWithStartPage, PostedYes(v))
                    Case "LaunchWebStartup" : SetT(TLaunchWebStartup, PostedYes(v))
                    Case "UseIEBrowser" : SetT(TUseIEBrowser, PostedYes(v))
                    Case "scrCannotTimeout" : SetT(TscrCannotTimeout, PostedYes(v))
                    Case "gNewEventDisabled" : SetT(TNewEventDisabled, PostedYes(v))
                    ' The stored value is inverted, so a ticked box leaves TAPIWarning False.
                    Case "gAPIWarning" : SetT(TAPIWarning, Not PostedYes(v))
                    ' Besides the value, the flag records that the post carried this field.
                    Case "TimeVarCulture" : SetT(TgTimeVarUS_EN, PostedYes(v)) : bTimeDateVarPosted = True
                    Case "DateVarCulture" : SetT(TgDateVarUS_EN, PostedYes(v)) : bTimeDateVarPosted = True
                    Case "otSecOffset" : SetT(TotSecOffset, PostedInt(v))
                    Case "secMode" : SetT(TsecMode, PostedYes(v))
                    ' Only the exact text "1" turns the watchdog on. "YES" or "ON" do not.
                    Case "SWWatchdogEnabled" : SetT(TSWWatchdogEnabled, v.Trim = "1")
                    Case "gUPNPDiscoverEnabled" : SetT(TgUPNPDiscoverEnabled, PostedYes(v))
                    ' Only the text fahrenheit, in any case, selects the F scale. Any other value,
                    ' for example "celsius", gives False.
                    Case "gGlobalTempScaleF" : SetT(TgGlobalTempScaleF, v.Trim.ToLower = "fahrenheit")
                    Case "otSpeakCommands" : SetT(TotSpeakCommands, PostedYes(v))
                    Case "otVerifyAllCommands" : SetT(TotVerifyAllCommands, PostedYes(v))
                    Case "otVerifyDateTimeCommands" : SetT(TotVerifyDateTimeCommands, PostedYes(v))
                    Case "gDeviceVRInConfirm" : SetT(TgDeviceVRInConfirm, v)
                    Case "gDeviceVRConfirm" : SetT(TgDeviceVRConfirm, v)
                    Case "gEventInVRConfirm" : SetT(TgEventInVRConfirm, v)
                    Case "gEventVRConfirm" : SetT(TgEventVRConfirm, v)
                    Case "gEventInNameConfirm" : SetT(TgEventInNameConfirm, v)
                    Case "gEventNameConfirm" : SetT(TgEventNameConfirm, v)
                    Case "gRemindInVRConfirm" : SetT(TgRemindInVRConfirm, v)
                    Case "gRemindVRConfirm" : SetT(TgRemindVRConfirm, v)
                    Case "gRemoveDelayDeviceConfirm" : SetT(TgRemoveDelayDeviceConfirm, v)
                    Case "gRemoveDelayEventConfirm" : SetT(TgRemoveDelayEventConfirm, v)
                    Case "gRemoveDelayDeviceEx" : SetT(TgRemoveDelayDeviceEx, v)
                    Case "gRemoveDelayEventEx" : SetT(TgRemoveDelayEventEx, v)
                    Case "gDeviceVRInEx" : SetT(TgDeviceVRInEx, v)
                    Case "gDeviceVREx" : SetT(TgDeviceVREx, v)
                    Case "gEventInVREx" : SetT(TgEventInVREx, v)
                    Case "gEventVREx" : SetT(TgEventVREx, v)
                    Case "gEventInNameEx" : SetT(TgEventInNameEx, v)
                    Case "gEventNameEx" : SetT(TgEventNameEx, v)
                    Case "gRemindEx" : SetT(TgRemindEx, v)
                    ' otGoDefault and otNoGoDefault are two buttons. The name alone decides the
                    ' value, and the posted text is ignored.
                    Case "otGoDefault" : SetT(TotGoDefault, True)
                    Case "otNoGoDefault" : SetT(TotGoDefault, False)
                    Case "ttsPort" : SetT(TttsSpeakerPort, PostedInt(v))
                    Case "DefaultSpeakerClients" : SetT(TDefaultSpeakerClients, v.Trim)
                    ' LoadConfigFile searches the whole post again for configfile, so it works
                    ' wherever that field sits in the order of pairs.
                    Case "LoadConfig.x" : LoadConfigFile(state)
                    ' location
                    Case "locLocation" : SetT(TlocLocation, v)
                    Case "locLatitude" : SetT(TlocLatitude, v.Trim)
                    Case "locLongitude" : SetT(TlocLongitude, v.Trim)
                    ' e-mail
                    Case "emCheckForMail" : SetT(TemCheckForMail, YesNo(v))
                    Case "emCheckTime" : SetT(TemCheckTime, PostedInt(v))
                    Case "emUseMAPI" : SetT(TemUseMAPI, YesNo(v))
                    Case "emSServer" : SetT(TemSServer, v.Trim)
                    Case "emSUsername" : SetT(TemSUsername, v.Trim)
                    Case "emSPassword" : SetT(TemSPassword, v)
                    Case "emPServer" : SetT(TemPServer, v.Trim)
                    Case "emPUsername" : SetT(TemPUsername, v.Trim)
                    Case "emPPassword" : SetT(TemPPassword, v)
                    Case "emTo" : SetT(TemTo, v.Trim)
                    Case "emFrom" : SetT(TemFrom, v.Trim)
                    Case "emSubject" : SetT(TemSubject, v)
                    Case "emMessage" : SetT(TemMessage, v)
                    ' web server
                    Case "wsEnableServer" : SetT(TwsEnableServer, PostedYes(v))
                    Case "wsEnableSSLServer" : SetT(TwsEnableSSLServer, PostedYes(v))
                    Case "wsServerPort" : SetT(TwsServerPort, PostedInt(v))
                    Case "wsServerSSLPort" : SetT(TwsSSLServerPort, PostedInt(v))
                    Case "wsServerIPBind" : SetT(TwsServerIPBind, v.Trim)
                    Case "wsSSLCert" : SetT(TwsSSLCert, v.Trim)
                    Case "wsSSLCertPW" : SetT(TwsSSLCertPW, v)
                    Case "wsAutoRefresh" : SetT(TwsAutoRefresh, PostedInt(v))
                    Case "wsStatRefresh" : SetT(TwsStatRefresh, PostedYes(v))
                    Case "wsLogErrors" : SetT(TwsLogErrors, PostedYes(v))
                    Case "wsLogLogins" : SetT(TwsLogLogins, PostedYes(v))
                    ' The local-login options are kept inverted, as 0 when ticked and 1 otherwise.
                    ' The web server save turns TwsLocalNoPass back into a Boolean with <> 0.
                    Case "wsLocalNoLog" : SetT(TwsLocalNoLog, If(PostedYes(v), 0, 1))
                    Case "wsLocalNoPass" : SetT(TwsLocalNoPass, If(PostedYes(v), 0, 1))
                    Case "wsForceLogin" : SetT(TwsInactivityLogin, PostedYes(v))
                    Case "wsGuestEvents" : SetT(TwsGuestEvents, PostedYes(v))
                    Case "wsVWEnabled" : SetT(TwsVWEnabled, PostedYes(v))
                    Case "wsVWDevices" : SetT(TwsVWDevices, PostedYes(v))
                    Case "wsLocalNets" : SetT(TwsLocalNets, v.Trim)
                    Case "wsIPBlockEnabled" : SetT(TwsIPBlockEnabled, PostedYes(v))
                    Case "wsIPBlockTime" : SetT(TwsIPBlockTime, PostedInt(v))
                    Case "wsIPBlockFailCount" : SetT(TwsIPBlockFailCount, PostedInt(v))
                    Case "wsIPBlockInterval" : SetT(TwsIPBlockInterval, PostedInt(v))
                    Case "wsDomainAccountUser" : SetT(TwsDomainAccountUser, v.Trim)
                    Case "wsDomainAccountPass" : SetT(TwsDomainAccountPass, v)
                    Case "wsDomainName" : SetT(TwsDomainName, v.Trim)
                    Case "wsDomainEmailTo" : SetT(TwsDomainEmailTo, v.Trim)
                    Case "wsDYDNSUpdateInterval" : SetT(TwsDYDNSUpdateInterval, PostedInt(v))
                    ' web site
                    Case "wsPageTitle" : SetT(TwsPageTitle, v)
                    Case "wsNavigationLoc" : SetT(TwsNavigationLoc, v.Trim.ToLower)
                    Case "wsStartWithCustom" : SetT(TwsStartWithCustom, PostedYes(v))
                    Case "wsCustomNoPassword" : SetT(TwsCustomNoPassword, If(PostedYes(v), 0, 1))
                    ' The default button empties all four custom pages and links and turns off
                    ' starting with a custom page. TwsCustomDefault is assigned directly, so by
                    ' itself it does not raise bChanged, and the web site save clears it.
                    Case "wsCustomDefault"
                        For n As Integer = 1 To 4
                            SetT(TwsCustomPage(n), "")
                            SetT(TwsCustomLink(n), "")
                        Next
                        SetT(TwsStartWithCustom, False)
                        TwsCustomDefault = True
                    Case "wsShowLastChange" : SetT(TwsShowLastChange, YesNo(v))
                    Case "wsShowType" : SetT(TwsShowType, YesNo(v))
                    Case "wsShowCode" : SetT(TwsShowCode, YesNo(v))
                    Case "wsShowEVLR" : SetT(TwsShowEVLR, PostedYes(v))
                    Case "wsBodyOnload" : SetT(TwsBodyOnload, v)
                    Case "TgLocLabel" : SetT(TgLocLabel, v.Trim)
                    Case "TgLocLabel2" : SetT(TgLocLabel2, v.Trim)
                    Case "TbUseLocation2" : SetT(TbUseLocation2, PostedYes(v))
                    Case "TbLocationFirst" : SetT(TbLocationFirst, PostedYes(v))
                    Case "TbUseLocDrillDown" : SetT(TbUseLocDrillDown, PostedYes(v))
                    ' web users
                    Case "wuWULScriptAccess" : SetT(TwuWULScriptAccess, If(PostedYes(v), 0, 1))
                    ' The new user's name and password go straight into TwuNewUser without raising
                    ' bChanged. The user is added where bwuAddUser is read.
                    Case "wuNEWUSERNAME" : TwuNewUser.username = v.Trim
                    Case "wuNEWUSERPASS" : TwuNewUser.password = v
                    Case "wuNEWUSERRIGHTS" : newUserRights = v
                    Case "wuNEWUSERADD" : bwuAddUser = True
                    ' power failure
                    Case "pwEventRecover" : SetT(TpwEventRecover, YesNo(v))
                    ' Val keeps the fraction, so "1.5" becomes 1.5 hours as a Single.
                    Case "pwHours" : SetT(TpwHours, CSng(Val(v)))
                    Case "pwNoScripts" : SetT(TpwNoScripts, If(PostedYes(v), 0, 1))
                    Case "pwDelay" : SetT(TpwDelay, CShort(PostedInt(v)))
                    ' interfaces
                    Case "TXComport" : SetT(TXComport, PostedInt(v))
                    Case "TIComport" : SetT(TIComport, PostedInt(v))
                    Case "ZWIFACE" : SetT(TgSelectedZwaveInterface, v.Trim)
                    Case "gZwaveIPAddress" : SetT(TgZwaveIPAddress, v.Trim)
                    Case "gZwaveEthernetPort" : SetT(TgZwaveEthernetPort, PostedInt(v))
                    Case "ZWaveComPort" : SetT(TgSelectedZwaveComPort, PostedInt(v))
                    Case "LogZWPollErrors" : SetT(TgLogZWPollErrors, PostedYes(v))
                    ' device types
                    Case "dtsel" : SelectDeviceType(v) : devTypeForm = True
                    Case "dvNewName" : SetT(TdvNewName, v.Trim)
                    Case "dvDelete" : SetT(TdvDelete, True)
                    Case "dvUnDelete" : SetT(TdvDelete, False)
                    ' The thermostat script is written straight into the working type when it
                    ' differs. It reaches the list only through SaveDeviceType.
                    Case "dvThermScript" : If TdvW IsNot Nothing AndAlso TdvW.script <> v Then TdvW.script = v : bChanged = True
                    ' phone
                    Case "gMaxRecordTime" : SetT(TgMaxRecordTime, PostedInt(v))
                    Case "gMinRecordTime" : SetT(TgMinRecordTime, PostedInt(v))
                    Case "gEmailFrom" : SetT(TgEmailFrom, v.Trim)
                    Case "gEmailSubj" : SetT(TgEmailSubj, v)
                    Case "gEmailBody" : SetT(TgEmailBody, v)
                    Case "g10DigitDialing" : SetT(Tg10DigitDialing, PostedYes(v))
                    Case "gLocalAC" : SetT(TgLocalAC, v.Trim)
                    Case "gExtExitPhrase" : SetT(TgExtExitPhrase, v)
                    Case "gMessagePlaybackHost" : SetT(TgMessagePlaybackHost, v.Trim)
                    Case "gCustomLabel1" : SetT(TgCustomLabel(1), v)
                    Case "gCustomLabel2" : SetT(TgCustomLabel(2), v)
                    Case "gDialByMicrophone" : SetT(TgDialByMicrophone, PostedYes(v))
                    Case "ModemSelected" : SelectModem(v.Trim)
                    ' "Add Line", with its space, is the button's own name. It creates the line at
                    ' once from the current working line.
                    Case "Add Line" : PhoneAddLine()
                End Select
            Catch ex As Exception
                ' Only the field name and the message are logged, and the loop goes on with the
                ' next pair.
                WriteMon("Warning", "Setup: the field " & name & " could not be read: " & ex.Message, "")
            End Try
        Next

        ' A rights choice that RightsOf does not know gives 0 rights.
        If newUserRights <> "" Then TwuNewUser.Rights = RightsOf(newUserRights)
        ' Device type attributes change only when the post carried dtsel. A post from another page
        ' cannot clear the feature bits through missing boxes.
        If devTypeForm Then ApplyDeviceTypeChecks(devTypeChecks)
    End Sub

    ''' <summary>The rights bits of a rights choice of the web users page (as UpdateWUUser maps them).</summary>
    Private Function RightsOf(ByVal choice As String) As Integer
        ' The choice is compared trimmed and lower-cased. For example, "Admin + Local" gives
        ' USER_ADMIN Or USER_LOCAL, and an unknown text falls through to 0.
        Select Case LCase(Trim(choice))
            Case "guest" : Return USER_GUEST
            Case "normal" : Return USER_NORMAL
            Case "admin" : Return USER_ADMIN
            Case "guest + local" : Return USER_GUEST Or USER_LOCAL
            Case "normal + local" : Return USER_NORMAL Or USER_LOCAL
            Case "admin + local" : Return USER_ADMIN Or USER_LOCAL
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Loads the configuration file chosen in configfile: it becomes the configuration the
    ''' program loads at its next start.
    ''' </summary>
    Private Sub LoadConfigFile(ByRef state As StateObject)
        ' Only an administrator may switch the configuration file. Anyone else is turned away
        ' silently.
        If Not CheckUserAccess(SecurityOptions.Administrator) Then Exit Sub
        For i As Integer = 0 To state.lPairs - 1
            ' The first non-empty configfile pair wins. The file is only recorded here and loaded
            ' at the next start, which bRestartSystem asks for.
            If state.tPair(i).Name = "configfile" AndAlso state.tPair(i).Value.Trim <> "" Then
                gConfigFilename = state.tPair(i).Value.Trim
                SaveConfigSetting("BravoBex", "Settings", "gConfigFilename", gConfigFilename)
                WriteMon("Setup", "Configuration file set to " & gConfigFilename & "; it is loaded at the next start.", "")
                bRestartSystem = True
                Exit For
            End If
        Next
    End Sub

#End Region

#Region "Interfaces"

    ''' <summary>
    ''' Splits on commas, trims each item, and drops blanks and every case-insensitive match of
    ''' item. For example, "A, b ,,B" minus "b" gives "A". The result is joined without spaces.
    ''' </summary>
    Private Function RemoveFromList(ByVal list As String, ByVal item As String) As String
        Dim kept As New List(Of String)
        For Each s As String In Split(If(list, ""), ",")
            If s.Trim <> "" AndAlso Not String.Equals(s.Trim, item.Trim, StringComparison.OrdinalIgnoreCase) Then kept.Add(s.Trim)
        Next
        Return String.Join(",", kept)
    End Function

    ''' <summary>
    ''' Removes the item first, so it appears only once, at the end. For example, "A,B" plus "a"
    ''' gives "B,a", and an empty list gives just the trimmed item.
    ''' </summary>
    Private Function AddToList(ByVal list As String, ByVal item As String) As String
        Dim s As String = RemoveFromList(list, item)
        If s = "" Then Return item.Trim
        Return s & "," & item.Trim
    End Function

    ''' <summary>
    ''' An interface button: DISABLE-/DENABLE- (off/on) of an X10 (XT), infrared (IR) or other (IO)
    ''' interface plug-in, which is stopped or started at once and kept in the settings, or
    ''' CONFIG- which opens the plug-in's own configuration.
    ''' </summary>
    Private Sub InterfaceButton(ByVal button As String)
        ' Plug-in start, stop and configuration are for administrators only.
        If Not CheckUserAccess(SecurityOptions.Administrator) Then Exit Sub
        ' The name has the layout ACTION-KK-NAME. For example, "DISABLE-IO-Pump" gives action
        ' DISABLE, kind IO and pname Pump. The length check keeps the Substring calls within
        ' shorter names.
        If button.Length < 11 Then Exit Sub
        Dim action As String = button.Substring(0, button.IndexOf("-"c))
        Dim kind As String = button.Substring(action.Length + 1, 2)
        Dim pname As String = button.Substring(action.Length + 4)
        ' Nothing happens for an empty plug-in name or when no plug-in host exists.
        If pname.Trim = "" OrElse gHSPI Is Nothing Then Exit Sub
        Select Case action
            Case "CONFIG"
                ' CONFIG only opens the plug-in's own configuration and returns before the saved
                ' flags below, because no setting changed.
                Dim ph As PluginHolder = TryCast(gHSPI.FindHolder(pname, ""), PluginHolder)
                If ph IsNot Nothing Then
                    WriteMon("ConfigIO", "Calling ConfigIO for " & pname, "")
                    ph.CallByNameOld("ConfigIO")
                End If
                Exit Sub
            Case "DISABLE"
                Select Case kind
                    Case "XT"
                        ' The XT and IR branches shut down through gHSPI without the plug-in name.
                        ' They drop pname from their comma list, which becomes the selected
                        ' interface value and is saved. IO stops and disables only the named
                        ' plug-in.
                        gHSPI.ShutDownX10()
                        sX10List = RemoveFromList(sX10List, pname)
                        gSelectedX10Interface = sX10List
                        SaveConfigSetting("BravoBex", "Settings", "gSelectedX10Interface", sX10List)
                    Case "IR"
                        gHSPI.ShutDownIR()
                        sIRList = RemoveFromList(sIRList, pname)
                        gSelectedIRInterface = sIRList
                        SaveConfigSetting("BravoBex", "Settings", "gSelectedIRInterface", sIRList)
                    Case "IO"
                        gHSPI.ShutdownPluginAndDisable(pname)
                        sIOList = RemoveFromList(sIOList, pname)
                        SaveConfigSetting("BravoBex", "Settings", "io_interfaces", sIOList)
                End Select
                WriteMon("Setup", "Interface " & pname & " disabled.", "")
            Case "DENABLE"
                Select Case kind
                    Case "XT"
                        ' Enabling XT or IR replaces the list with this single name, while IO
                        ' appends through AddToList. The setting is saved before the interface is
                        ' started.
                        sX10List = pname
                        gSelectedX10Interface = pname
                        SaveConfigSetting("BravoBex", "Settings", "gSelectedX10Interface", sX10List)
                        gHSPI.InitX10Interface()
                    Case "IR"
                        sIRList = pname
                        gSelectedIRInterface = pname
                        SaveConfigSetting("BravoBex", "Settings", "gSelectedIRInterface", sIRList)
                        gHSPI.InitIRInterface()
                    Case "IO"
                        sIOList = AddToList(sIOList, pname)
                        SaveConfigSetting("BravoBex", "Settings", "io_interfaces", sIOList)
                        gHSPI.InitSingleIOPlugin(pname)
                End Select
                WriteMon("Setup", "Interface " & pname & " enabled.", "")
        End Select
        ' The button has already written its settings, so the page counts as saved and no edit is
        ' pending.
        bConfigSaved = True
        bChanged = False
    End Sub

#End Region

#Region "Device types"

    ''' <summary>
    ''' Fills the list of device types (DeviceTypes): every type a device names is listed once,
    ''' with the attributes of the first device of that type (the same bits the device page gives
    ''' a new type: dimming styles, status requests, SmartLinc, status only, thermostat).
    ''' </summary>
    Friend Sub LoadDeviceTypes()
        ' Names already in the list are collected case-insensitively, so existing entries stay
        ' untouched. Each new name is added once: devices typed "Lamp" and "lamp" give one entry
        ' with the first device's attributes.
        Dim known As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each dt As DeviceType In Global_Lists.DeviceTypes
            If dt IsNot Nothing AndAlso dt.dev_type IsNot Nothing Then known.Add(dt.dev_type.Trim)
        Next
        ' No device enumerator means no device types are added.
        Dim devs As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
        If devs Is Nothing Then Exit Sub
        Do While Not devs.Finished
            Dim dv As DeviceClass = devs.GetNext
            If dv Is Nothing Then Continue Do
            ' Devices without a type name are skipped, and so are types already listed.
            Dim t As String = If(dv.dev_type_string, "").Trim
            If t = "" OrElse known.Contains(t) Then Continue Do
            Dim ndt As New DeviceType
            ndt.dev_type = t
            ndt.script = ""
            ' The attributes are built bit by bit, with can_dim, status_support and each tested
            ' misc bit adding one DevAttr flag. For example, a dimmable device with misc = &H41
            ' gets CanDim, CanDim_PresetDim and CanThermostat.
            Dim a As Integer = 0
            If dv.can_dim Then a = a Or Enums.DevAttr.CanDim
            If (dv.misc And &H1) <> 0 Then a = a Or Enums.DevAttr.CanDim_PresetDim
            If (dv.misc And &H2) <> 0 Then a = a Or Enums.DevAttr.CanDimExtended
            If (dv.misc And &H2000) <> 0 Then a = a Or Enums.DevAttr.CanDimDirect
            If dv.status_support Then a = a Or Enums.DevAttr.CanStatusOnly
            If (dv.misc And &H4) <> 0 Then a = a Or Enums.DevAttr.SmartLincProtocol
            If (dv.misc And &H10) <> 0 Then a = a Or Enums.DevAttr.StatusOnly
            If (dv.misc And &H40) <> 0 Then a = a Or Enums.DevAttr.CanThermostat
            ndt.Attributes = a
            Global_Lists.DeviceTypes.Add(ndt)
            ' The name is recorded at once, so later devices of the same type are skipped.
            known.Add(t)
        Loop
    End Sub

    ''' <summary>Picks the device type the page edits (dtsel): a copy of it goes into TdvW.</summary>
    Private Sub SelectDeviceType(ByVal v As String)
        ' The choice is trimmed. The list entry "(New Device Type)" and its bare form both start a
        ' new type.
        v = If(v, "").Trim
        Dim current As String = If(TdvW Is Nothing, "", TdvW.dev_type)
        If v = "(New Device Type)" Then v = "New Device Type"
        ' Picking the type already being edited keeps the edits in TdvW, the pending name and the
        ' delete flag. The comparison ignores case.
        If String.Equals(v, current, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        ' Any other choice replaces the working type with a fresh one and drops a pending rename
        ' or delete.
        TdvW = New DeviceType
        TdvW.dev_type = ""
        TdvW.script = ""
        TdvWOriginal = ""
        TdvNewName = ""
        TdvDelete = False
        If v = "New Device Type" Then
            TdvW.dev_type = v
        ElseIf v <> "" Then
            ' The matching entry's fields are copied into the new TdvW object, so edits stay out
            ' of the list until SaveDeviceType. A name that is not found leaves dev_type empty,
            ' which the later steps treat as nothing selected.
            For Each dt As DeviceType In TdvDeviceTypes
                If String.Equals(dt.dev_type, v, StringComparison.OrdinalIgnoreCase) Then
                    TdvW.dev_type = dt.dev_type
                    TdvW.Attributes = dt.Attributes
                    TdvW.script = If(dt.script, "")
                    TdvW.ref = dt.ref
                    ' TdvWOriginal keeps the name the list entry has, and SaveDeviceType finds the
                    ' entry by it. A new type keeps "", which matches no entry.
                    TdvWOriginal = dt.dev_type
                    Exit For
                End If
            Next
        End If
        ' Picking a type always marks the page as changed.
        bChanged = True
    End Sub

    ''' <summary>
    ''' The feature boxes of the selected type: a box that is not posted is not ticked. A
    ''' thermostat type shows only its thermostat box.
    ''' </summary>
    Private Sub ApplyDeviceTypeChecks(ByVal checks As List(Of String))
        ' Without a selected type there are no boxes to apply.
        If TdvW Is Nothing OrElse If(TdvW.dev_type, "") = "" Then Exit Sub
        ' A box counts as ticked exactly when its dv name was posted.
        Dim has As Func(Of String, Boolean) = Function(n) checks.Contains(n)
        Dim a As Integer = TdvW.Attributes
        ' The page shows a thermostat type with only its thermostat box. Unticking that box clears
        ' CanThermostat and leaves every other bit as it was.
        If (a And Enums.DevAttr.CanThermostat) <> 0 Then
            If Not has("dvTherm") Then a = a And Not Enums.DevAttr.CanThermostat
        Else
            ' For other types, all editable bits are cleared and rebuilt from the posted boxes,
            ' and bits outside this mask are kept. For example, dvPresetDim plus dvStatReq give
            ' CanDim, CanDim_PresetDim and CanStatusOnly, since each dim style also adds CanDim.
            Dim editable As Integer = Enums.DevAttr.CanThermostat Or Enums.DevAttr.StatusOnly Or Enums.DevAttr.CanStatusOnly Or Enums.DevAttr.CompProtocol Or
                Enums.DevAttr.SmartLincProtocol Or Enums.DevAttr.CanDim Or Enums.DevAttr.CanDim_PresetDim Or Enums.DevAttr.CanDimExtended Or Enums.DevAttr.CanDimDirect
            a = a And Not editable
            If has("dvTherm") Then a = a Or Enums.DevAttr.CanThermostat
            If has("dvStatusOnly") Then a = a Or Enums.DevAttr.StatusOnly
            If has("dvStatReq") Then a = a Or Enums.DevAttr.CanStatusOnly
            If has("dvCompose") Then a = a Or Enums.DevAttr.CompProtocol
            If has("dvSmartLinc") Then a = a Or Enums.DevAttr.SmartLincProtocol
            If has("dvStdDim") Then a = a Or Enums.DevAttr.CanDim
            If has("dvPresetDim") Then a = a Or Enums.DevAttr.CanDim Or Enums.DevAttr.CanDim_PresetDim
            If has("dvExtDim") Then a = a Or Enums.DevAttr.CanDim Or Enums.DevAttr.CanDimExtended
            If has("dvDirDim") Then a = a Or Enums.DevAttr.CanDim Or Enums.DevAttr.CanDimDirect
        End If
        ' bChanged is raised only when the rebuilt attributes differ from the current ones.
        If a <> TdvW.Attributes Then
            TdvW.Attributes = a
            bChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Saves the edited device type: deleted, added (a new type under its new name), or changed
    ''' (attributes, script, and a new name, which the devices of that type take too).
    ''' </summary>
    Private Sub SaveDeviceType()
        ' Without a selected type there is nothing to save.
        If TdvW Is Nothing OrElse If(TdvW.dev_type, "").Trim = "" Then Exit Sub
        Dim list As Collection = Global_Lists.DeviceTypes
        Dim idx As Integer = 0
        ' The Collection is 1-based, so idx stays 0 when TdvWOriginal names no entry, as it does
        ' for a new type.
        For i As Integer = 1 To list.Count
            If String.Equals(CType(list(i), DeviceType).dev_type, TdvWOriginal, StringComparison.OrdinalIgnoreCase) Then idx = i : Exit For
        Next
        Dim newName As String = TdvNewName.Trim
        ' Delete wins over any rename. With idx 0 nothing is removed, but the message is still
        ' logged.
        If TdvDelete Then
            If idx > 0 Then list.Remove(idx)
            WriteMon("Setup", "Device type " & TdvWOriginal & " deleted.", "")
        ElseIf TdvW.dev_type = "New Device Type" Then
            ' A new type needs a name. Without one, nothing is saved, and the pending name and
            ' delete flag stay set because this exits before they are reset.
            If newName = "" Then Exit Sub
            Dim ndt As New DeviceType
            ndt.dev_type = newName
            ndt.Attributes = TdvW.Attributes
            ndt.script = If(TdvW.script, "")
            list.Add(ndt)
            ' After adding, TdvWOriginal and dev_type follow the new name, so the next save edits
            ' that entry instead of adding it again.
            TdvWOriginal = newName
            TdvW.dev_type = newName
        ElseIf idx > 0 Then
            Dim dt As DeviceType = CType(list(idx), DeviceType)
            dt.Attributes = TdvW.Attributes
            dt.script = If(TdvW.script, "")
            ' The rename compares case-sensitively, so "lamp" to "Lamp" still renames. Devices are
            ' matched case-insensitively on the old name, take the new name, and each is saved.
            If newName <> "" AndAlso Not String.Equals(newName, dt.dev_type, StringComparison.Ordinal) Then
                Dim oldName As String = dt.dev_type
                dt.dev_type = newName
                Dim devs As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
                Do While devs IsNot Nothing AndAlso Not devs.Finished
                    Dim dv As DeviceClass = devs.GetNext
                    If dv IsNot Nothing AndAlso String.Equals(dv.dev_type_string, oldName, StringComparison.OrdinalIgnoreCase) Then
                        dv.dev_type_string = newName
                        SaveConfigItem(DBSaveWhat.Devices, dv, False, 0)
                    End If
                Loop
                TdvWOriginal = newName
                TdvW.dev_type = newName
            End If
        End If
        ' The pending name and delete flag are cleared so the next save does not repeat them.
        TdvNewName = ""
        TdvDelete = False
    End Sub

#End Region

#Region "Phone"

    ''' <summary>Picks the modem whose line the phone page edits.</summary>
    Private Sub SelectModem(ByVal modem As String)
        ' Picking the modem already selected keeps the current line edits.
        If modem = TModemWorkOn Then Exit Sub
        TModemWorkOn = modem
        ' The line state is reset before any early exit. With no phone application or an empty
        ' modem, the page shows no line.
        TLineWorkOn = -1
        bLineConfigured = False
        TclsLineWork = New clsLineWork
        If gPhoneApp Is Nothing OrElse modem = "" Then Exit Sub
        ' A negative line number means the modem has no line yet. TLineWorkOn is then 0 with
        ' bLineConfigured False, so SavePhone does not write a line.
        Dim ln As Integer = gPhoneApp.GetLineNumber(modem)
        TclsLineWork.gModemName = modem
        If ln >= 0 Then
            TLineWorkOn = ln
            ' A line counts as configured only when the phone application holds a running line for
            ' that number.
            bLineConfigured = gPhoneApp.GetLineRef(ln) IsNot Nothing
        Else
            TLineWorkOn = 0
        End If
        ' the next page shows the line as it is (GetConfTempValues reads it again)
        bChanged = False
    End Sub

    ''' <summary>
    ''' A field of the line being edited (a field of clsLineWork of that name): the Yes/No choices
    ''' of the page are 1/0 (True/False; gNoResetCID is asked the other way round).
    ''' </summary>
    Private Function PhoneLineField(ByVal name As String, ByVal v As String) As Boolean
        ' Only names starting with "g" are tried. False tells ProcessPairs to go on to its Select.
        If TclsLineWork Is Nothing OrElse Not name.StartsWith("g") Then Return False
        ' Reflection looks for a public instance field of clsLineWork with exactly the posted
        ' name.
        Dim f As FieldInfo = GetType(clsLineWork).GetField(name, BindingFlags.Public Or BindingFlags.Instance)
        If f Is Nothing Then Return False
        Dim old As Object = f.GetValue(TclsLineWork)
        Dim nv As Object
        Dim u As String = v.Trim.ToUpper
        ' Boolean fields take PostedYes. gNoResetCID is inverted, so a ticked box stores False.
        If f.FieldType Is GetType(Boolean) Then
            nv = PostedYes(v)
            If name = "gNoResetCID" Then nv = Not CBool(nv)
        ElseIf f.FieldType Is GetType(Integer) Then
            ' Integer fields accept Yes/No as 1/0 and numbers otherwise. For example, "Yes" gives
            ' 1 and "30" gives 30.
            If u = "YES" OrElse u = "NO" Then nv = YesNo(v) Else nv = PostedInt(v)
            ' A volume of 0, which empty or non-numeric text also gives, keeps the old value.
            If name = "gVoiceVolume" AndAlso CInt(nv) = 0 Then nv = old
        ElseIf f.FieldType.IsEnum Then
            ' Enum fields are built from the posted number.
            nv = [Enum].ToObject(f.FieldType, PostedInt(v))
        Else
            nv = v
        End If
        ' Object.Equals compares the boxed values, so an unchanged field does not raise bChanged.
        ' The function still returns True, so the name never reaches the Select.
        If Not Object.Equals(old, nv) Then
            f.SetValue(TclsLineWork, nv)
            bChanged = True
        End If
        Return True
    End Function

    ''' <summary>The section of the phone settings that holds line n ("" when there is none).</summary>
    Private Function PhoneLineSection(ByVal n As Integer) As String
        ' The key "LineN" of the HSPhone section holds the name of that line's section. The ""
        ' default marks the slot as free.
        Return GetSettingWithFile("", "HSPhone", "Line" & n.ToString, "", PhoneApp.PHONE_INI)
    End Function

    ''' <summary>
    ''' Creates a line for the selected modem under the chosen line number and name; the phone
    ''' application opens it at the next start.
    ''' </summary>
    Private Sub PhoneAddLine()
        ' A line needs a selected modem. The error text is shown instead of creating one.
        If TModemWorkOn.Trim = "" Then
            sPhoneConfigError = "Select a modem first."
            Exit Sub
        End If
        Dim n As Integer = TclsLineWork.gLineNumber
        If n < 1 OrElse n > 9 OrElse PhoneLineSection(n) <> "" Then
            n = 0
            For k As Integer = 1 To 9
                If PhoneLineSection(k) = "" Then n = k : Exit For
            Next
        End If
        If n = 0 Then
            sPhoneConfigError = "All nine lines are in use."
            Exit Sub
        End If
        Dim section As String = If(TclsLineWork.gLineName, "").Trim
        If section = "" OrElse section = "Default Line" Then section = "Line " & n.ToString
        TclsLineWork.gLineNumber = n
        TclsLineWork.gLineName = section
        TclsLineWork.gModemName = TModemWorkOn
        ' The section name is recorded under LineN first, then every field of the working line is
        ' written into that section.
        SaveSettingWithFile("HSPhone", "Line" & n.ToString, section, PhoneApp.PHONE_INI)
        SavePhoneLineSettings(section)
        WriteMon("Setup", "Phone line " & n.ToString & " (" & section & ") created on " & TModemWorkOn & "; it opens at the next start.", "")
        ' The new line becomes the configured line being edited. A restart is requested because
        ' the phone application opens lines at start.
        TLineWorkOn = n
        bLineConfigured = True
        bRestartSystem = True
        bConfigSaved = True
        bChanged = False
    End Sub

    ''' <summary>Removes line n from the phone settings; the phone application drops it at the next start.</summary>
    Private Sub PhoneDeleteLine(ByVal n As Integer)
        ' Only slots 1 to 9 exist.
        If n < 1 OrElse n > 9 Then Exit Sub
        ' Writing "" under LineN frees the slot, so PhoneLineSection reports it empty and
        ' PhoneAddLine can reuse it.
        SaveSettingWithFile("HSPhone", "Line" & n.ToString, "", PhoneApp.PHONE_INI)
        WriteMon("Setup", "Phone line " & n.ToString & " deleted; it closes at the next start.", "")
        ' The page's working line and modem are reset because the line being edited is gone.
        TLineWorkOn = -1
        TModemWorkOn = ""
        bLineConfigured = False
        TclsLineWork = New clsLineWork
        bRestartSystem = True
        bConfigSaved = True
        bChanged = False
    End Sub

    ''' <summary>Writes the fields of the edited line into its section of the phone settings.</summary>
    Private Sub SavePhoneLineSettings(ByVal section As String)
        ' Each public field is written as text (ToString) under its own name. Fields holding
        ' Nothing are skipped.
        For Each f As FieldInfo In GetType(clsLineWork).GetFields(BindingFlags.Public Or BindingFlags.Instance)
            Dim o As Object = f.GetValue(TclsLineWork)
            If o Is Nothing Then Continue For
            SaveSettingWithFile(section, f.Name, o.ToString, PhoneApp.PHONE_INI)
        Next
    End Sub

    ''' <summary>Saves the phone settings common to all lines and the edited line (also to the running line).</summary>
    Private Sub SavePhone()
        ' The running phone application gets the shared values when it exists. The phone settings
        ' file is written either way.
        If gPhoneApp IsNot Nothing Then
            gPhoneApp.gSortByTimeAscending = TgSortByTimeAscending
            gPhoneApp.gMaxRecordTime = TgMaxRecordTime
            gPhoneApp.gMinRecordTime = TgMinRecordTime
            gPhoneApp.gEmailFrom = TgEmailFrom
            gPhoneApp.gEmailSubj = TgEmailSubj
            gPhoneApp.gEmailBody = TgEmailBody
            gPhoneApp.gLocalAC = TgLocalAC
            gPhoneApp.gExtExitPhrase = TgExtExitPhrase
            gPhoneApp.g10DigitDialing = Tg10DigitDialing
            gPhoneApp.gMessagePlaybackHost = TgMessagePlaybackHost
            gPhoneApp.gCustomLabel(1) = TgCustomLabel(1)
            gPhoneApp.gCustomLabel(2) = TgCustomLabel(2)
        End If
        Dim ini As String = PhoneApp.PHONE_INI
        SaveSettingWithFile("HSPhone", "gMaxRecordTime", TgMaxRecordTime.ToString, ini)
        SaveSettingWithFile("HSPhone", "gMinRecordTime", TgMinRecordTime.ToString, ini)
        SaveSettingWithFile("HSPhone", "gEmailFrom", If(TgEmailFrom, ""), ini)
        SaveSettingWithFile("HSPhone", "gEmailSubj", If(TgEmailSubj, ""), ini)
        SaveSettingWithFile("HSPhone", "gEmailBody", If(TgEmailBody, ""), ini)
        SaveSettingWithFile("HSPhone", "gLocalAC", If(TgLocalAC, ""), ini)
        SaveSettingWithFile("HSPhone", "gExtExitPhrase", If(TgExtExitPhrase, ""), ini)
        SaveSettingWithFile("HSPhone", "g10DigitDialing", Tg10DigitDialing.ToString, ini)
        SaveSettingWithFile("HSPhone", "gMessagePlaybackHost", If(TgMessagePlaybackHost, ""), ini)
        SaveSettingWithFile("HSPhone", "gCustomLabel1", If(TgCustomLabel(1), ""), ini)
        SaveSettingWithFile("HSPhone", "gCustomLabel2", If(TgCustomLabel(2), ""), ini)
        ' The microphone dialing choice goes to the main settings, not the phone settings file.
        SettingsManager.setVar("Settings", "gDialByMicrophone", TgDialByMicrophone, True)

        ' The line part runs only for a configured line while the phone application runs.
        If bLineConfigured AndAlso TLineWorkOn >= 0 AndAlso gPhoneApp IsNot Nothing Then
            Dim line As hspLine = gPhoneApp.GetLineRef(TLineWorkOn)
            ' The section comes from the LineN key, and the file is written only when that key
            ' names one.
            Dim section As String = PhoneLineSection(TLineWorkOn)
            If section <> "" Then SavePhoneLineSettings(section)
            If line IsNot Nothing Then
                ' Fields are copied by name onto the running hspLine. Fields the line lacks are
                ' skipped, gLineNumber keeps the running line's number, and enum targets are built
                ' from the integer.
                For Each f As FieldInfo In GetType(clsLineWork).GetFields(BindingFlags.Public Or BindingFlags.Instance)
                    Dim target As FieldInfo = GetType(hspLine).GetField(f.Name, BindingFlags.Public Or BindingFlags.Instance)
                    If target Is Nothing OrElse f.Name = "gLineNumber" Then Continue For
                    ' A field that fails to convert is skipped, and the remaining fields are still
                    ' copied.
                    Try
                        Dim o As Object = f.GetValue(TclsLineWork)
                        If target.FieldType.IsEnum Then o = [Enum].ToObject(target.FieldType, CInt(o))
                        target.SetValue(line, Convert.ChangeType(o, If(target.FieldType.IsEnum, GetType(Object), target.FieldType)))
                    Catch ex As Exception
                    End Try
                Next
            End If
            ' The phone application is told of the change after the running line has been updated.
            gPhoneApp.ConfigChange()
        End If
    End Sub

#End Region

#Region "Saving"

    ''' <summary>Saves a setting variable by its name (its key in the settings file).</summary>
    Private Sub SaveVar(ByVal name As String, ByVal value As Object, Optional ByVal section As String = "Settings")
        ' Every setting goes through setVar with True as its last argument. The section defaults
        ' to "Settings".
        SettingsManager.setVar(section, name, value, True)
    End Sub

    Private Function EncryptedSetting(ByVal text As String, ByVal key As String) As String
        ' Empty or Nothing text is stored as "" without calling the encryption. Otherwise the
        ' encrypted bytes are stored as hex text.
        If String.IsNullOrEmpty(text) Then Return ""
        Return EncodeHex(CryptoAPI.EncryptData(text, key, "", ""))
    End Function

    ''' <summary>
    ''' Saves the working copies of the setup page that was edited (gCurrentConfPage) into the
    ''' settings and the running program. Changes that take effect only at a start set
    ''' bRestartSystem.
    ''' </summary>
    Friend Sub ModConfigSettings_bConfigSaved()
        ' A refused stale post saves nothing.
        If bDoNotSaveData Then Exit Sub
        Try
            ' Only the page named by gCurrentConfPage is written. The working copies of other
            ' pages are left as they are.
            Select Case gCurrentConfPage
                Case CONF_GENERAL
                    SaveVar("gLogEnabled", TevLogFile)
                    SaveVar("gNewEventDisabled", TNewEventDisabled)
                    SaveVar("gAPIWarning", TAPIWarning)
                    SaveVar("gLogName", TevLogName)
                    SaveVar("gLogMemEnabled", TevLogView)
                    SaveVar("gLogOrderBottom", TevLogOrder)
                    SaveVar("gLogPrune", TLogPrune)
                    SaveVar("gLogDir", TevLogDir)
                    SaveVar("gLogPruneDays", TLogPruneDays)
                    SaveVar("gLogSize", TevMaxLogSize)
                    SaveVar("gNoScriptTimeout", TscrCannotTimeout)
                    SaveVar("gUseIEBrowser", TUseIEBrowser)
                    SaveVar("gLaunchWebStartup", TLaunchWebStartup)
                    SaveVar("gStartWithStartPage", TStartWithStartPage)
                    SaveVar("gAlwaysMinToTray", TssMinTray)
                    SaveVar("gSecurityOffset", TotSecOffset)
                    SaveVar("gUPNPDiscoverEnabled", TgUPNPDiscoverEnabled)
                    SaveVar("gGlobalTempScaleF", TgGlobalTempScaleF)
                    SaveVar("gSpeakCommands", TotSpeakCommands)
                    SaveVar("gVerifyAllCommands", TotVerifyAllCommands)
                    SaveVar("gVerifyDateTimeCommands", TotVerifyDateTimeCommands)
                    ' The restore choice is stored as 1 or 0.
                    SaveConfigSetting("BravoBex", "Settings", "restore", If(TotGoDefault, 1, 0))
                    ' Integer working copies become Booleans through <> 0.
                    SaveVar("gLogSpeech", TttsLogSpeech <> 0)
                    SaveVar("gSecurityMode", TsecMode)
                    SaveVar("gSWWatchdogEnabled", TSWWatchdogEnabled)
                    SaveVar("gLogShowBalloon", TevLogShowBalloon)
                    ' The speech port is compared with the running value before saving. A change
                    ' takes effect only after a restart.
                    If gSpeechPort <> TttsSpeakerPort Then bRestartSystem = True
                    SaveVar("gSpeechPort", TttsSpeakerPort)
                    SaveVar("gDefaultSpeakerClients", TDefaultSpeakerClients)
                    SaveVar("gDeviceVRInConfirm", TgDeviceVRInConfirm)
                    SaveVar("gDeviceVRConfirm", TgDeviceVRConfirm)
                    SaveVar("gEventInVRConfirm", TgEventInVRConfirm)
                    SaveVar("gEventVRConfirm", TgEventVRConfirm)
                    SaveVar("gEventInNameConfirm", TgEventInNameConfirm)
                    SaveVar("gEventNameConfirm", TgEventNameConfirm)
                    SaveVar("gRemindInVRConfirm", TgRemindInVRConfirm)
                    SaveVar("gRemindVRConfirm", TgRemindVRConfirm)
                    SaveVar("gRemoveDelayDeviceConfirm", TgRemoveDelayDeviceConfirm)
                    SaveVar("gRemoveDelayEventConfirm", TgRemoveDelayEventConfirm)
                    SaveVar("gRemoveDelayDeviceEx", TgRemoveDelayDeviceEx)
                    SaveVar("gRemoveDelayEventEx", TgRemoveDelayEventEx)
                    SaveVar("gDeviceVRInEx", TgDeviceVRInEx)
                    SaveVar("gDeviceVREx", TgDeviceVREx)
                    SaveVar("gEventInVREx", TgEventInVREx)
                    SaveVar("gEventVREx", TgEventVREx)
                    SaveVar("gEventInNameEx", TgEventInNameEx)
                    SaveVar("gEventNameEx", TgEventNameEx)
                    SaveVar("gRemindEx", TgRemindEx)
                    ' The culture flags are saved only when the post carried them, and the flag is
                    ' then cleared.
                    If bTimeDateVarPosted Then
                        SaveVar("gTimeVarUS_EN", TgTimeVarUS_EN)
                        SaveVar("gDateVarUS_EN", TgDateVarUS_EN)
                        bTimeDateVarPosted = False
                    End If

                Case CONF_LOCATION
                    ' The manual-entry choice is stored as an empty location, while
                    ' gLocationSelection keeps the choice as shown.
                    SaveConfigSetting("BravoBex", "Settings", "location", If(TlocLocation = "(Manually enter Latitude and Longitude)", "", TlocLocation))
                    SaveVar("gLocationSelection", TlocLocation)
                    SaveVar("gLatitude", TlocLatitude)
                    SaveVar("gLongitude", TlocLongitude)
                    ' Sunrise and sunset are worked out again from the new coordinates.
                    GetSunRiseSunSet()

                Case CONF_EMAIL
                    SaveVar("gSMTPDefSubj", TemSubject)
                    SaveVar("gSMTPDefMess", TemMessage)
                    SaveVar("gSMTPServer", TemSServer)
                    SaveVar("gSMTPFrom", TemFrom)
                    SaveVar("gSMTPUserName", TemSUsername)
                    SaveVar("gSMTPTo", TemTo)
                    SaveVar("gPOPServer", TemPServer)
                    SaveVar("gPOPUsername", TemPUsername)
                    SaveVar("gPOPCheckForMail", TemCheckForMail <> 0)
                    SaveVar("gPOPCheckTime", TemCheckTime)
                    SaveVar("gUseOutlook", TemUseMAPI)
                    ' the passwords are kept encrypted in the settings file
                    gSMTPPassword = TemSPassword
                    SaveConfigSetting("BravoBex", "Settings", "gSMTPPassword", EncryptedSetting(TemSPassword, CRYPTO_PW))
                    gPOPPassword = TemPPassword
                    SaveConfigSetting("BravoBex", "Settings", "gPOPPassword", EncryptedSetting(TemPPassword, CRYPTO_PW))

                Case CONF_WEBSERVER
                    ' The web server values are compared with the running ones before saving. Any
                    ' change to port, SSL or bind address requests a restart.
                    If TwsServerPort <> gWebSvrPort OrElse TwsSSLServerPort <> gWebSvrSSLPort OrElse TwsEnableSSLServer <> gWebSvrSSLEnabled OrElse
                       TwsEnableServer <> gWebSvrEnabled OrElse TwsServerIPBind <> gServerAddressBind Then bRestartSystem = True
                    SaveVar("gWebSvrEnabled", TwsEnableServer)
                    SaveVar("gWebSvrLogErrorsEnabled", TwsLogErrors)
                    SaveVar("gWebSvrLogLoginsEnabled", TwsLogLogins)
                    SaveVar("gNoPW192", TwsLocalNoPass <> 0)
                    SaveVar("gNoLogLocalLogins", TwsLocalNoLog)
                    SaveVar("gWebSubnets", TwsLocalNets)
                    SaveVar("gRefresh", TwsAutoRefresh)
                    SaveVar("gStatRefresh", TwsStatRefresh)
                    SaveVar("gInactivityLogin", TwsInactivityLogin)
                    SaveVar("gGuestAccessEvents", TwsGuestEvents)
                    SaveVar("gWebVoiceEnabled", TwsVWEnabled)
                    SaveVar("gWebVoiceDisplayDevices", TwsVWDevices)
                    SaveConfigSetting("BravoBex", "Settings", "gWebSvrPort", TwsServerPort)
                    SaveConfigSetting("BravoBex", "Settings", "gWebSvrSSLPort", TwsSSLServerPort)
                    SaveConfigSetting("BravoBex", "Settings", "gWebSvrSSLEnabled", TwsEnableSSLServer)
                    SaveConfigSetting("BravoBex", "Settings", "gServerAddressBind", TwsServerIPBind)
                    SaveConfigSetting("BravoBex", "Settings", "server_cert_file", TwsSSLCert)
                    SaveConfigSetting("BravoBex", "Settings", "gCertPW", TwsSSLCertPW)
                    ' IP blocking takes effect at once through the globals and is also saved.
                    IPBlock_Enabled = TwsIPBlockEnabled
                    IPBlock_BlockTimeMinutes = TwsIPBlockTime
                    IPBlock_Failures = TwsIPBlockFailCount
                    IPBlock_Fail_IntervalSeconds = TwsIPBlockInterval
                    SaveConfigSetting("BravoBex", "IPBlock", "IPBlock_Enabled", TwsIPBlockEnabled)
                    SaveConfigSetting("BravoBex", "IPBlock", "IPBlock_BlockTimeMinutes", TwsIPBlockTime)
                    SaveConfigSetting("BravoBex", "IPBlock", "IPBlock_Failures", TwsIPBlockFailCount)
                    SaveConfigSetting("BravoBex", "IPBlock", "IPBlock_Fail_IntervalSeconds", TwsIPBlockInterval)
                    SaveConfigSetting("BravoBex", "Settings", "wsDomainAccountUser", TwsDomainAccountUser)
                    ' The domain account password is stored encrypted.
                    SaveConfigSetting("BravoBex", "Settings", "wsDomainAccountPass", EncryptedSetting(TwsDomainAccountPass, TwsDomainAccountUser & "seed" & TwsDomainAccountUser))
                    SaveConfigSetting("BravoBex", "Settings", "DNSUpdateInterval", TwsDYDNSUpdateInterval)
                    SaveConfigSetting("BravoBex", "Settings", "wsDomainEmailTo", TwsDomainEmailTo)
                    ' The domain name is saved only when given, and a fixed suffix is appended.
                    If TwsDomainName <> "" Then SaveConfigSetting("BravoBex", "Settings", "wsDomainName", TwsDomainName & ".myconnect.example")

                Case CONF_WEBSITE
                    SaveVar("gWebPageTitle", TwsPageTitle)
                    SaveVar("gNavigationLoc", TwsNavigationLoc)
                    SaveVar("gCustomPageDesc1", TwsCustomPage(1))
                    SaveVar("gCustomPageDesc2", TwsCustomPage(2))
                    SaveVar("gCustomPageDesc3", TwsCustomPage(3))
                    SaveVar("gCustomPageDesc4", TwsCustomPage(4))
                    SaveVar("gCustomPageFile1", TwsCustomLink(1))
                    SaveVar("gCustomPageFile2", TwsCustomLink(2))
                    SaveVar("gCustomPageFile3", TwsCustomLink(3))
                    SaveVar("gCustomPageFile4", TwsCustomLink(4))
                    SaveVar("gStartWithCustom", TwsStartWithCustom)
                    SaveVar("gCustomNoPassword", TwsCustomNoPassword)
                    ' gCustomNoPassword gets the integer as it is. gCustomPassword is True exactly
                    ' when the value is not 1, that is, when the no-password box was ticked.
                    SaveVar("gCustomPassword", TwsCustomNoPassword <> 1)
                    SaveVar("BODY_OnLoad", TwsBodyOnload)
                    SaveVar("gColLastChange", TwsShowLastChange <> 0)
                    SaveVar("gColType", TwsShowType <> 0)
                    SaveVar("gColCode", TwsShowCode <> 0)
                    SaveConfigSetting("BravoBex", "Display", "DisplayEventLastRan", TwsShowEVLR.ToString)
                    SaveVar("gWebLinks", TwsShowLink)
                    SaveVar("gLocLabel", TgLocLabel)
                    SaveVar("gLocLabel2", TgLocLabel2)
                    SaveVar("bUseLocation2", TbUseLocation2)
                    SaveVar("bLocationFirst", TbLocationFirst)
                    SaveVar("bUseLocDrillDown", TbUseLocDrillDown)
                    ' The default request is cleared, and the location list is rebuilt for the new
                    ' labels.
                    TwsCustomDefault = False
                    SetLocationsList()

                Case CONF_WEBUSERS
                    SaveVar("gUserListScriptAccess", TwuWULScriptAccess = 0)
                    ' UserList is rebuilt from the working list, keyed by user name, before
                    ' SaveUsers writes it.
                    UserList = New HSCollections.HSCollection
                    For Each u As Users In TwuWebUsers
                        UserList.Add(u.username, u)
                    Next
                    SaveUsers()

                Case CONF_DEVTYPES
                    SaveDeviceType()

                Case CONF_INTERFACES
                    ' Port values below 0 are not written.
                    If TXComport >= 0 Then SaveVar("gComPort", TXComport)
                    If TIComport >= 0 Then SaveConfigSetting("BravoBex", "Settings", "ircomport", TIComport)
                    ' Each plug-in port is saved under "COMPort_" plus its key.
                    For Each de As DictionaryEntry In TOComport
                        SaveConfigSetting("BravoBex", "Settings", "COMPort_" & CStr(de.Key), CStr(de.Value))
                    Next
                    ' The interface settings are compared with the stored interface (default
                    ' "None") and the running port values. Any difference requests a restart.
                    If TgSelectedZwaveInterface <> GetConfigSetting("BravoBex", "Settings", "gSelectedZwaveInterface", "None").Trim OrElse
                       TgSelectedZwaveComPort <> gZwaveComPort OrElse TgZwaveEthernetPort <> gZwaveEthernetPort OrElse TgZwaveIPAddress <> gZwaveIPAddress Then
                        bRestartSystem = True
                    End If
                    SaveVar("gSelectedZwaveInterface", TgSelectedZwaveInterface)
                    SaveVar("gZwaveComPort", TgSelectedZwaveComPort)
                    SaveVar("gZwaveEthernetPort", TgZwaveEthernetPort)
                    SaveVar("gZwaveIPAddress", TgZwaveIPAddress)
                    SaveVar("gLogZWPollErrors", TgLogZWPollErrors)

                Case CONF_POWERFAIL
                    SaveVar("EnablePowerfail", TpwEventRecover)
                    SaveVar("PowerfailHours", TpwHours)
                    SaveVar("PowerfailNoScripts", TpwNoScripts)
                    SaveVar("PowerfailDelay", TpwDelay)

                Case CONF_PHONE
                    SavePhone()
            End Select
            ' This is logged even when gCurrentConfPage matched none of the pages.
            WriteMon("Setup", "Configuration saved.", "")
        Catch ex As Exception
            WriteMon("Error", "Saving the configuration: " & ex.Message, "")
        End Try
        bChanged = False
    End Sub

#End Region

End Module

Namespace Global.BravoBexAPI
    ''' <summary>
    ''' What an interface plug-in drives (IPlugInAPI.Capabilities, a bit mask): X10, infrared, or
    ''' other input/output devices (the bits the plug-ins give as CA_X10, CA_IR and CA_IO).
    ''' </summary>
    Public Enum ePlugInCapabilities As Integer
        ''' <summary>
        ''' The values are single bits, so they combine. For example, a plug-in reporting 3 has both
        ''' HS_CAP_X10 and HS_CAP_IR, and each is tested with And.
        ''' </summary>
        HS_CAP_X10 = 1
        HS_CAP_IR = 2
        HS_CAP_INTERFACE = 4
    End Enum
End Namespace
