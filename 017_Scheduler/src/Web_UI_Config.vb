' Holds the working settings for the web configuration pages and builds each page's HTML by page
' number. GetConfPage picks a page builder from the CONF_ constants and always appends a hidden
' field stamped with the program start time. FixLocalUser edits the user objects in TwuWebUsers in
' place, then rebuilds the global UserList from them and saves. Every field is module-level, so
' values persist between calls for the life of the program and are shared by every caller of this
' module.
Option Strict Off
Option Explicit On
Imports Scheduler.Classes
Partial Module Web_UI_Config
    Private TwuNewUser As Users 'Used to set additional properties for new web users
    Private TwuUser As Users 'Used to hold web user to be changed
    Private TwuWULScriptAccess As Integer 'Friendly name access level on form
    Private bwuAddUser As Boolean 'True if new user is to be added
    Private TwuWebUsers As New Collection 'Stores working data
    Private TwsNavigationLoc As String  'URL base
    Private TwsPageTitle As String   'Browser title
    Private TgSelectedZwaveComPort As Integer
    Private TgZwaveEthernetPort As Integer
    Private TgZwaveIPAddress As String
    ''' <summary>
    ''' Declared with upper bound 2, so it holds three labels at indices 0, 1 and 2.
    ''' </summary>
    Private TgCustomLabel(2) As String  'Current custom state labels
    Private TgLogZWPollErrors As Boolean
    Private TgGlobalTempScaleF As Boolean
    Private TgSelectedZwaveInterface As String = ""
    Private TgZWaveInterface_Add As String = ""
    ''' <summary>
    ''' These remote-interface arrays are declared without bounds, so each is Nothing until it is
    ''' sized or assigned; reading an element before that throws.
    ''' </summary>
    Private TgZWComPortRemote() As Integer
    Private TgZWEthernetPortRemote() As Integer
    Private TgZWIPAddressRemote() As String
    Private TgZWInterfaceRemote() As String
    Private TgZWInterfaceFriendlyRemote() As String
    Private TGZWAPIRemote() As ZwaveAPI
    Private TgZWInterfaceRemoteChanged() As Boolean
    Private TgMessagePlaybackHost As String = ""
    Private TgLocalAC As String
    Private TIComport As Integer = -1
    Private TXComport As Integer = -1
    ''' <summary>
    ''' SortedList keeps its entries ordered by key whatever order they are added in.
    ''' </summary>
    Private TOComport As New SortedList
    Private TgEmailFrom As String = ""
    Private TgEmailBody As String = ""
    Private TgEmailSubj As String = ""
    Private TgDeviceVRInConfirm As String = ""
    Private TgDeviceVRConfirm As String = ""
    Private TgEventInVRConfirm As String = ""
    Private TgEventVRConfirm As String = ""
    Private TgEventInNameConfirm As String = ""
    Private TgEventNameConfirm As String = ""
    Private TgRemindInVRConfirm As String = ""
    Private TgRemindVRConfirm As String = ""
    Private TgRemoveDelayDeviceConfirm As String = ""
    Private TgRemoveDelayEventConfirm As String = ""
    Private TgRemoveDelayDeviceEx As String = ""
    Private TgRemoveDelayEventEx As String = ""
    Private TgDeviceVRInEx As String = ""
    Private TgDeviceVREx As String = ""
    Private TgEventInVREx As String = ""
    Private TgEventVREx As String = ""
    Private TgEventInNameEx As String = ""
    Private TgEventNameEx As String = ""
    Private TgRemindEx As String = ""
    ''' <summary>
    ''' Public, so code outside this module can read and set the current and previous page numbers.
    ''' </summary>
    Public gPreviousConfPage As Integer
    Public gCurrentConfPage As Integer
    Public bConfigSaved As Boolean
    Public bRestartSystem As Boolean
    Public bChanged As Boolean
    ''' <summary>
    ''' Both names take the As Boolean clause, so bInitIR and bInitX10 are each Boolean.
    ''' </summary>
    Public bInitIR, bInitX10 As Boolean
    Private bLineConfigured As Boolean
    Public bWarned As Boolean
    ''' <summary>
    ''' Page numbers matched by GetConfPage; 2, 7 and 8 have no case there, so asking for those
    ''' pages yields only the hidden session field.
    ''' </summary>
    Public Const CONF_ASR As Integer = 8
    Public Const CONF_DEVTYPES As Integer = 6
    Public Const CONF_EMAIL As Integer = 3
    Public Const CONF_GENERAL As Integer = 0
    Public Const CONF_INTERFACES As Integer = 9
    Public Const CONF_LOCATION As Integer = 1
    Public Const CONF_PHONE As Integer = 12
    Public Const CONF_POWERFAIL As Integer = 10
    Public Const CONF_TTS As Integer = 7
    Public Const CONF_TVGAME As Integer = 2
    Public Const CONF_WEBSERVER As Integer = 4
    Public Const CONF_WEBSITE As Integer = 5
    Public Const CONF_WEBUSERS As Integer = 11

    ''' <summary>
    ''' Ensures no user other than suser keeps the USER_LOCAL right; it clears that right from
    ''' others but never sets it on suser. If suser matches no username, every user loses the flag.
    ''' </summary>
    Private Sub FixLocalUser(ByRef suser As String)
        Dim user As Users
        Dim cleared As Boolean = False
        For Each user In TwuWebUsers
            If user.username <> suser Then
                ' Masks Rights with USER_LOCAL; any nonzero overlap counts as local.
                Dim isLocal As Boolean = (user.Rights And USER_LOCAL) > 0
                If isLocal Then
                    ' And Not removes only the USER_LOCAL bits and keeps the rest, e.g. Rights =
                    ' USER_LOCAL Or X becomes X.
                    user.Rights = user.Rights And Not USER_LOCAL
                    cleared = True
                End If
            End If
        Next
        ' Rebuilding and saving happen only when a flag was actually cleared, so an unchanged user
        ' set causes no write.
        If cleared Then
            ' UserList is replaced, not patched, so its entries and their order match TwuWebUsers
            ' exactly, keyed by username.
            UserList = New HSCollections.HSCollection
            For Each user In TwuWebUsers
                UserList.Add(user.username, user)
            Next
            ' Persists the changed rights; this call is not reached when nothing was cleared.
            SaveUsers()
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on pagetype to one page builder and returns its HTML followed by the hidden
    ''' session field. The Short argument is compared against Integer constants after widening, so
    ''' e.g. 9 selects the interfaces page.
    ''' </summary>
    Friend Function GetConfPage(ByRef pagetype As Short) As String
        Dim s As New clsString
        Dim hr As String

        ' With Resume Next, an error inside a page builder is skipped: hr stays unassigned and the
        ' hidden field is still appended, so the caller gets a page rather than an exception.
        On Error Resume Next
        ' Any value without a matching case, including undefined numbers such as 13 or -1, falls
        ' through and produces only the hidden field.
        Select Case pagetype
            Case Web_UI_Config.CONF_GENERAL
                hr = GetConfPage_General(pagetype)
                s.Add(hr)
            Case Web_UI_Config.CONF_LOCATION
                hr = GetConfPage_Location(pagetype)
                s.Add(hr)
            Case Web_UI_Config.CONF_EMAIL
                hr = GetConfPage_Email(pagetype)
                s.Add(hr)
            Case Web_UI_Config.CONF_WEBSERVER
                hr = GetConfPage_Webserver(pagetype)
                s.Add(hr)
            Case Web_UI_Config.CONF_WEBSITE
                hr = GetConfPage_Website(pagetype)
                s.Add(hr)
            Case Web_UI_Config.CONF_WEBUSERS
                hr = GetConfPage_Webusers(pagetype)
                s.Add(hr)
            Case Web_UI_Config.CONF_DEVTYPES
                hr = GetConfPage_Devtypes(pagetype)
                s.Add(hr)
            Case Web_UI_Config.CONF_INTERFACES
                hr = GetConfPage_Interfaces(pagetype)
                s.Add(hr)

            Case Web_UI_Config.CONF_POWERFAIL
                hr = GetConfPage_Powerfail(pagetype)
                s.Add(hr)
            Case Web_UI_Config.CONF_PHONE
                hr = GetConfPage_Phone(pagetype)
                s.Add(hr)
        End Select

        'This line is necessary to make sure MS Explorer 5.0 and above will have a unique session
        'and will be presented with an up to date web page, not a cached version
        s.Add("<input type='hidden' value='" & CStr(gProgStartTime.Ticks) & "' name='uniqueHSSession'>" & vbCrLf)

        ' Returns everything accumulated in the clsString buffer as one string.
        Return s.value
    End Function

    Private sPhoneConfigError As String
    Private TAPIWarning As Boolean
    Private TbLocationFirst As Boolean
    Private TbUseLocation2 As Boolean
    Private TbUseLocDrillDown As Boolean
    Private TgDialByMicrophone As Boolean
    Private Tdv As DeviceType
    Private TemCheckForMail As Integer
    Private TemCheckTime As Integer
    Private TemUseMAPI As Integer
    Private TevLogFile As Boolean
    Private TevLogOrder As Boolean
    Private TevLogShowBalloon As Boolean
    Private TevLogView As Boolean
    Private TevMaxLogSize As Integer
    Private Tg10DigitDialing As Boolean
    Private TgExtExitPhrase As String
    ''' <summary>
    ''' Both names share the As String clause, so TgLocLabel and TgLocLabel2 are each String.
    ''' </summary>
    Private TgLocLabel, TgLocLabel2 As String
    Private TgMaxRecordTime As Integer
    Private TgMinRecordTime As Integer
    Private TgUPNPDiscoverEnabled As Boolean
    Private TgSortByTimeAscending As Boolean
    Private TLaunchWebStartup As Boolean
    Private TLogPrune As Boolean
    Private TLogPruneDays As Short
    Private TModemWorkOn As String
    Private TNewEventDisabled As Boolean
    Private TotGoDefault As Boolean
    Private TotSecOffset As Integer
    Private TotSpeakCommands As Boolean
    Private TotVerifyAllCommands As Boolean
    Private TotVerifyDateTimeCommands As Boolean
    Private TpwDelay As Short
    Private TpwEventRecover As Integer
    ''' <summary>
    ''' Single, unlike the Integer and Short power-fail fields around it, so it can hold fractional
    ''' hours.
    ''' </summary>
    Private TpwHours As Single
    Private TpwNoScripts As Integer  'Number of time scripts to run on power fail
    Private TscrCannotTimeout As Boolean
    Private TsecMode As Boolean
    Private THWWatchdogTimeout As Integer  'Hardware timeout 2 minutes after we restart
    Private TSWWatchdogEnabled As Boolean
    Private TssCloseIsMin As Integer
    Private TssMinTray As Boolean
    Private TssTrayStart As Integer
    Private TStartWithStartPage As Boolean
    Private TttsLogSpeech As Integer
    Private TttsSpeakerPort As Integer
    Private TUseIEBrowser As Boolean
    Private TwsAccessFile As Integer
    Private TwsAutoRefresh As Integer
    Private TwsBodyOnload As String
    Private TwsCustomDefault As Boolean
    Private TwsCustomNoPassword As Integer  'Flags to determine if local network devices have to use password even thought they are on LAN
    Private TwsDomainAccountPass As String
    Private TwsDomainAccountUser As String
    Private TwsDomainName As String
    Private TwsDYDNSUpdateInterval As Integer
    Private TwsDYNDNSUseUPNP As Boolean
    Private TwsDomainEmailTo As String
    Private TwsEnableServer As Boolean
    Private TwsEnableSSLServer As Boolean
    Private TwsGuestEvents As Boolean
    Private TwsInactivityLogin As Boolean  'Determine if we force logins after inactivity
    Private TwsIPBlockTime As Integer
    Private TwsIPBlockFailCount As Integer
    Private TwsIPBlockInterval As Integer
    Private TwsIPBlockEnabled As Boolean
    Private TwsLocalNoLog As Integer
    Private TwsLocalNoPass As Integer
    Private TwsLogErrors As Boolean  'Determine if we want to log HTTP and FTP errors
    Private TwsLogLogins As Boolean
    Private TwsServerPort As Integer
    Private TwsShowCode As Integer
    Private TwsShowEVLR As Boolean
    Private TwsShowLastChange As Integer  'List of last change properties to show to guests
    Private TwsShowLink As Integer  'Show link file in web browser
    Private TwsShowType As Integer
    Private TwsSSLServerPort As Integer  'TCP port for SSL non secure page server
    Private TwsStartWithCustom As Boolean
    Private TwsStatRefresh As Boolean
    Private TwsVWDevices As Boolean
    Private TwsVWEnabled As Boolean

    ''' <summary>
    ''' Public and unsized, so it stays Nothing until some code assigns or sizes it.
    ''' </summary>
    Public LocPairs() As Global_Enums.pair

    ''' <summary>
    ''' Starts False, so saving is not suppressed unless something sets this flag.
    ''' </summary>
    Private bDoNotSaveData As Boolean = False
    ''' <summary>
    ''' These lists start as empty strings rather than Nothing, so concatenation or comparison works
    ''' before any value is assigned.
    ''' </summary>
    Public sIOList As String = ""
    Public sIRList As String = ""
    Public sX10List As String = ""
    ''' <summary>
    ''' Created when the module is initialized, so the instance exists before any page uses it.
    ''' </summary>
    Private TclsLineWork As New clsLineWork
    Private TdvDelete As Boolean = False
    Private TdvDeviceTypes As New Collection
    Private TdvNewName As String = ""
    Private TdvW As New DeviceType
    Private TemFrom As String = ""
    Private TemMessage As String = ""
    Private TemPPassword As String = ""
    Private TemPServer As String = ""
    Private TemPUsername As String = ""
    Private TemSPassword As String = ""
    Private TemSServer As String = ""
    Private TemSubject As String = ""
    Private TemSUsername As String = ""
    Private TemTo As String = ""
    Private TevLogDir As Boolean = False
    Private TevLogName As String = ""
    ''' <summary>
    ''' Starts at -1 rather than the Integer default of 0.
    ''' </summary>
    Private TLineWorkOn As Integer = -1
    Private TlocLatitude As String = ""
    Private TlocLocation As String = ""
    Private TlocLongitude As String = ""
    Private TDefaultSpeakerClients As String = ""
    ''' <summary>
    ''' Upper bound 4 gives five slots, indices 0 through 4; TwsCustomPage below has the same size.
    ''' </summary>
    Private TwsCustomLink(4) As String
    Private TwsCustomPage(4) As String
    Private TwsLocalNets As String = ""
    Private TwsServerIPBind As String = ""
    Private TwsSSLCert As String = ""
    Private TwsSSLCertPW As String = ""

End Module
