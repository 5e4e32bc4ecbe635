Imports System.IO
Imports Scheduler.Classes

''' <summary>
''' Steps of SC_main.StartUp that the start-up chain calls (settings file, log, device state) and
''' the licence registration calls of the licence dialogs (CYNOREL.DlgLicense, DlgLicenseUp).
''' </summary>
Partial Public Class SC_main

#Region "Start-up steps"

    ''' <summary>
    ''' The hidden form that plug-in menus and configuration windows are opened from (SC_SelectMenu).
    ''' </summary>
    Private objDisplayForm As New DisplayForm

    ''' <summary>
    ''' Opens the settings file, Config\settings.ini beside the program, as the shared settings
    ''' object (gSettingsINI) that every setting is read from and saved to.
    ''' </summary>
    Private Sub StartUp_OpenSettings()
        Try
            Dim exeDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
            If Not Directory.Exists(exeDir & "\Config") Then Directory.CreateDirectory(exeDir & "\Config")
            ' The start-up log (Logs\Startup.log) is written from the first log line on.
            If Not Directory.Exists(FixPath(gExePath & "\Logs")) Then Directory.CreateDirectory(FixPath(gExePath & "\Logs"))
            Dim ini As New CiniFile
            ini.INIFile = exeDir & "\Config\settings.ini"
            gSettingsINI = ini
            ' Logging follows its setting from the start, not only once all settings are restored.
            gLogEnabled = CBool(GetConfigSetting("BravoBex", "Settings", "gLogEnabled", "True"))
        Catch ex As Exception
            gLogEnabled = True
            WriteMon("Error", "Opening the settings file: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the log database (Logs\Log.hsd) and the log (gLogSystem) that keeps the entries in
    ''' memory for the log pages and writes them to the database.
    ''' </summary>
    Private Sub StartUp_OpenLog()
        Try
            If Not Directory.Exists(FixPath(gExePath & "\Logs")) Then Directory.CreateDirectory(FixPath(gExePath & "\Logs"))
            HSDBLog = New AlvoTra.LogDatabase(FixPath(gExePath & "\Logs\Log.hsd"))
        Catch ex As Exception
            WriteMon("Error", "Opening the log database: " & ex.Message)
        End Try
        Try
            gLogSystem = New clsLogging(gLogSize)
        Catch ex As Exception
            WriteMon("Error", "Starting the log: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The devices come back from the configuration with the value, string and time of their last
    ''' change. The X10 status table, cleared by StartUp_InitDeviceStatus, is filled again from the
    ''' devices that have an X10 code (house code A-P, unit 0-16).
    ''' </summary>
    Private Sub StartUp_RestoreDeviceState()
        Dim restored As Integer = 0
        Try
            Dim en As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
            If en Is Nothing Then Exit Sub
            Do While Not en.Finished
                Dim dv As DeviceClass = en.GetNext
                If dv Is Nothing Then Continue Do
                Dim code As String = If(dv.HSCode, "").Trim.ToUpper
                If code.Length < 2 Then Continue Do
                Dim house As Integer = Asc(code.Chars(0)) - Asc("A"c)
                Dim unit As Integer
                If Not Integer.TryParse(code.Substring(1), unit) Then Continue Do
                If house < 0 OrElse house > UBound(x10codes, 1) OrElse unit < 0 OrElse unit > UBound(x10codes, 2) Then Continue Do
                x10codes(house, unit).InUse = True
                x10codes(house, unit).Value = CInt(dv.HSdevValue)
                x10codes(house, unit).Str = dv.HSdevString
                x10codes(house, unit).Last_Change = dv.HSLast_Change
                x10codes(house, unit).DevObj = dv
                x10codes_temp(house, unit) = x10codes(house, unit)
                restored += 1
            Loop
            WriteMon("Startup", "Device states restored (" & restored.ToString & " X10 units).")
        Catch ex As Exception
            WriteMon("Error", "Restoring the device states: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Sentry"

    ''' <summary>
    ''' The process ID of the Sentry (HS2Sentry.exe) this program started, 0 while it started none; the
    ''' window ends that process, and no other, when the program stops (KillSentry).
    ''' </summary>
    Public ReadOnly Property SentryProcessID() As Integer
        Get
            Return IxteNorProcessID
        End Get
    End Property

#End Region

#Region "Configuration files (File menu of the window)"

    ''' <summary>
    ''' Loads a configuration (File, Open of the window): a store folder or an older .hsd
    ''' configuration database, which the configuration store imports. With Import its devices and
    ''' events are added to the present configuration instead (File, Import). The store logs why a
    ''' file it cannot read (such as an Access .mdb database) was not loaded.
    ''' </summary>
    Private Function LoadConfigDB(ByVal ConfigFile As String, Optional ByVal Import As Boolean = False) As Boolean
        If String.IsNullOrEmpty(ConfigFile) Then Return False
        If Not Import Then Return AlvoTra.Database_Utils.LoadConfig(ConfigFile)
        Try
            If HSDB Is Nothing Then HSDB = New JsonDatabase
            Return HSDB.LoadConfig(ConfigFile, False)
        Catch ex As Exception
            WriteMon("Error", "Importing the configuration " & ConfigFile & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads an XML configuration of the oldest versions (File, Open). The configuration store has
    ''' no reader for that format, so it is refused with a log line.
    ''' </summary>
    Private Function LoadConfigXML(ByVal ConfigFile As String) As Boolean
        WriteMon("Error", "The XML configuration " & ConfigFile & " cannot be loaded: the configuration store reads store folders and .hsd configuration databases only.")
        Return False
    End Function

#End Region

#Region "Remote access link"

    Private mMyHSRunning As Boolean

    ''' <summary>
    ''' A link that is told of every device value change (DeviceChange(dv, new, old)); Nothing
    ''' while no such link is attached.
    ''' </summary>
    Public alink As Object = Nothing

    ''' <summary>
    ''' Starts or stops the remote-access link (myhs). It runs only when remote access is enabled
    ''' (gMyHomeSeerEnabled); a start asks the server for the account's subscription, a stop drops
    ''' what the link knew of it.
    ''' </summary>
    Public Sub MyHSStartStop(ByVal Start As Boolean)
        Try
            If Start Then
                If Not gMyHomeSeerEnabled Then Exit Sub
                If myhs Is Nothing Then myhs = New MYHS_Client
                mMyHSRunning = True
                myhs.MyHSConnection.SubscriptionRequest(False)
                WriteMon("Startup", "Remote access link started.")
            Else
                If Not mMyHSRunning Then Exit Sub
                mMyHSRunning = False
                If myhs IsNot Nothing Then myhs.MyHSConnection.SubscriptionReturn = Nothing
                WriteMon("Shutdown", "Remote access link stopped.")
            End If
        Catch ex As Exception
            WriteMon("Error", "Starting or stopping the remote access link: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A device value changed: the remote-access link passes device changes on to the server while
    ''' it runs and has a connection. The link's client here never connects, so it has nothing to
    ''' pass on.
    ''' </summary>
    Public Sub MYHS_ReportDeviceChange(ByVal dv As DeviceClass, ByVal NewValue As Double, ByVal OldValue As Double)
        If Not mMyHSRunning OrElse myhs Is Nothing OrElse dv Is Nothing Then Exit Sub
    End Sub

#End Region

#Region "Licence registration (licence dialogs)"

    Private mNeedToDisplayRegistrationPage As Boolean

    ''' <summary>
    ''' Registers the program's licence with the licence server: 0 when registered, 300 when the
    ''' licence is an upgrade and the licence it upgrades from must be given (OldID, OldPW), another
    ''' code when the server refused it (RegistrationErrorString says why), -1 when the server could
    ''' not be asked.
    ''' </summary>
    Public Function RegisterLicense(ByVal NewID As String, ByVal NewPW As String, ByVal OldID As String, ByVal OldPW As String) As Integer
        Dim ret As Integer = clsRegister.DoRegisterInternetOld("hs4", NewID, NewPW, EXEVersion, OldID, OldPW)
        If ret = 0 Then
            gLicenseID = clsRegister.GetLicenseID("hs4").ToString
            gPassword = clsRegister.GetRegPassword("hs4")
            WriteMon("Startup", "Licence " & gLicenseID & " registered (" & clsRegister.GetHSEditionString & " edition).")
        Else
            WriteMon("Warning", "Licence registration failed: " & clsRegister.LastErrorString)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Why the last registration failed.
    ''' </summary>
    Public ReadOnly Property RegistrationErrorString() As String
        Get
            Return clsRegister.LastErrorString
        End Get
    End Property

    ''' <summary>
    ''' True while the program runs on a trial licence.
    ''' </summary>
    Public ReadOnly Property IsTrial() As Boolean
        Get
            Return clsRegister.GetRegistrationStatus("hs4") = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_TRIAL
        End Get
    End Property

    ''' <summary>
    ''' True when the program's licence is of the standard edition.
    ''' </summary>
    Public ReadOnly Property IsStandardEdition() As Boolean
        Get
            Return clsRegister.GetHSEdition = clsRegister.editions.HS4STANDARD
        End Get
    End Property

    ''' <summary>
    ''' Set by the licence dialogs after a registration: the owner's details are to be asked for on
    ''' the registration page.
    ''' </summary>
    Public Property NeedToDisplayRegistrationPage() As Boolean
        Get
            Return mNeedToDisplayRegistrationPage
        End Get
        Set(ByVal value As Boolean)
            mNeedToDisplayRegistrationPage = value
        End Set
    End Property

#End Region

End Class
