Imports HomeSeerAPI

''' <summary>
''' The licence class: the registration state of the program ("hs4", licence files such as
''' "hslicensepro.lf" and "hsphone.lf") and of the plug-ins, and the registration requests to the
''' vendor's licence server. A licence becomes known only through a registration that the licence
''' server accepts; no licence is made, shipped or read from anywhere else. Here the server is not
''' reachable (its stand-in refuses every request), so every product stays unregistered: the status
''' is REG_UNREG, there is no licence ID, password, trial or edition, and every request fails with
''' LastErrorString set. The callers' licence gates therefore stay closed.
''' </summary>
Public Class clsRegister

    ''' <summary>
    ''' The program's edition. NONE is what an unlicensed program reports.
    ''' </summary>
    Public Enum editions
        NONE = 0
        HS4STANDARD = 1
        HS4PRO = 2
    End Enum

    ''' <summary>
    ''' Outcome of a request to the licence server.
    ''' </summary>
    Public Enum ProcessRegResponse
        fail_generic = 0
        success = 1
        fail_hs4_lic_needed = 2
        fail_cynorel_lic_needed = 3
    End Enum

    ''' <summary>
    ''' The plug-in licence badges of the interfaces page, compared with GetRegistrationStatus; the
    ''' numbers are those of the matching Enums.REGISTRATION_MODES.
    ''' </summary>
    Public Enum LicensingStatus
        Unregistered = Enums.REGISTRATION_MODES.Unregistered
        Trial = Enums.REGISTRATION_MODES.Trial
        Registered = Enums.REGISTRATION_MODES.Registered
        Expired = Enums.REGISTRATION_MODES.Expired
    End Enum

    Private Const REFUSED As String = "The licence server refused the request; no licence is available."

    ''' <summary>
    ''' The reason the last request failed, "" after a success (callers clear it once shown).
    ''' </summary>
    Public Shared LastErrorString As String = ""

    ''' <summary>
    ''' The licence server's answer code to the last RegisterUserInfo ("100" registered, "101" no
    ''' licence ID, "103" already registered, anything else an error).
    ''' </summary>
    Public Shared UserInfoRegistrationStatusText As String = ""

    ''' <summary>
    ''' Licences that the licence server has confirmed in this run, by product (case ignored).
    ''' Filled only by an accepted registration.
    ''' </summary>
    Private Shared ReadOnly Confirmed As New Dictionary(Of String, Enums.REGISTRATION_MODES)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly UserInfoStatus As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' A message about the user information registration of a product, shown once by the
    ''' registration page (which clears it).
    ''' </summary>
    Public Shared Property UserInfoRegistrationStatus(ByVal Product As String) As String
        Get
            SyncLock UserInfoStatus
                Dim s As String = ""
                If Product IsNot Nothing AndAlso UserInfoStatus.TryGetValue(Product, s) Then Return s
                Return ""
            End SyncLock
        End Get
        Set(ByVal value As String)
            If Product Is Nothing Then Exit Property
            SyncLock UserInfoStatus
                UserInfoStatus(Product) = If(value, "")
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Prepares the licence state of a licence file's product; nothing is known about it until
    ''' the licence server confirms a registration.
    ''' </summary>
    Public Shared Sub InitLF(ByVal LicenseFile As String)
    End Sub

    ''' <summary>
    ''' The licence state of a product or plug-in; REG_UNREG unless the licence server has
    ''' confirmed a licence for it.
    ''' </summary>
    Public Shared Function GetRegistrationStatus(ByVal Product As String, Optional ByVal ShowMessage As Boolean = False, Optional ByVal Recheck As Boolean = False,
                                                 Optional ByVal HSOwned As Boolean = False, Optional ByVal PluginID As String = "") As Enums.REGISTRATION_MODES
        If Product Is Nothing Then Return Enums.REGISTRATION_MODES.REG_UNREG
        SyncLock Confirmed
            Dim m As Enums.REGISTRATION_MODES
            If Confirmed.TryGetValue(Product, m) Then Return m
            If Not String.IsNullOrEmpty(PluginID) AndAlso Confirmed.TryGetValue(PluginID, m) Then Return m
        End SyncLock
        Return Enums.REGISTRATION_MODES.REG_UNREG
    End Function

    ''' <summary>
    ''' True while a product runs as a demo (trial) licence; there is none without the licence
    ''' server.
    ''' </summary>
    Public Shared Function IsDemo(ByVal Product As String) As Boolean
        Return GetRegistrationStatus(Product) = Enums.REGISTRATION_MODES.REG_TRIAL
    End Function

    ''' <summary>
    ''' Days left of a product's trial; 0 when it has none.
    ''' </summary>
    Public Shared Function DaysLeftOnTrial(ByVal Product As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The licence ID of a product; 0 when it has no licence.
    ''' </summary>
    Public Shared Function GetLicenseID(ByVal Product As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The licence password of a product; "" when it has no licence.
    ''' </summary>
    Public Shared Function GetRegPassword(ByVal Product As String) As String
        Return ""
    End Function

    Public Shared Function GetHSEdition() As editions
        Return editions.NONE
    End Function

    Public Shared Function GetHSEditionString() As String
        Select Case GetHSEdition()
            Case editions.HS4PRO : Return "Pro"
            Case editions.HS4STANDARD : Return "Standard"
            Case Else : Return "Unlicensed"
        End Select
    End Function

    ''' <summary>
    ''' Sends a registration, licence check, transfer or account request to the licence server.
    ''' The server refuses: fail_generic, with the reason in LastErrorString.
    ''' </summary>
    Public Shared Function DoRegisterInternet(ByVal Action As mdlComm.eHSJSON_Action, ByVal Product As String, ByVal LicenseID As String, ByVal Password As String,
                                              ByVal Version As String, ByVal UpFromLicenseID As String, ByVal UpFromPassword As String,
                                              ByVal OldLicenseIDs As String, ByVal OldPassword As String, ByVal PluginID As String, ByVal AccessLevel As Integer,
                                              Optional ByVal ChangeSecurity As Boolean = False, Optional ByVal UserName As String = "",
                                              Optional ByVal UserPassword As String = "", Optional ByRef Response As Object = Nothing) As ProcessRegResponse
        LastErrorString = REFUSED
        Return ProcessRegResponse.fail_generic
    End Function

    ''' <summary>
    ''' The older registration request; the answer code of the licence server, -1 when it refused.
    ''' </summary>
    Public Shared Function DoRegisterInternetOld(ByVal Product As String, ByVal LicenseID As String, ByVal Password As String,
                                                 Optional ByVal Version As String = "", Optional ByVal UpFromLicenseID As String = "",
                                                 Optional ByVal UpFromPassword As String = "") As Integer
        LastErrorString = REFUSED
        Return -1
    End Function

    ''' <summary>
    ''' Asks the licence server for a licence of a plug-in: "" when one was issued, else the reason.
    ''' </summary>
    Public Shared Function CreatePluginLicense(ByVal PluginName As String) As String
        LastErrorString = REFUSED
        Return REFUSED
    End Function

    ''' <summary>
    ''' Sends the owner's details for a licence to the licence server. Without a licence ID the
    ''' answer is "101"; otherwise the server refuses.
    ''' </summary>
    Public Shared Sub RegisterUserInfo(ByVal Product As String, ByVal Company As String, ByVal FirstName As String, ByVal LastName As String,
                                       ByVal Address As String, ByVal Address2 As String, ByVal Address3 As String, ByVal Email As String,
                                       ByVal State As String, ByVal City As String, ByVal Zip As String, ByVal Country As String,
                                       ByVal Telephone As String, ByVal Notify As Object, ByVal Password As String, ByVal LicenseKey As String)
        If GetLicenseID(Product) = 0 AndAlso String.IsNullOrEmpty(LicenseKey) Then
            UserInfoRegistrationStatusText = "101"
        Else
            UserInfoRegistrationStatusText = "refused"
            LastErrorString = REFUSED
        End If
    End Sub

End Class

''' <summary>
''' The licence server's request kinds.
''' </summary>
Public Module mdlComm
    Public Enum eHSJSON_Action
        register = 1
        register_plugin = 2
        register_upgrade = 3
        check_lic = 4
        transfer_token = 5
        service_transfer = 6
        account_link = 7
        change_primary = 8
        login_my_homeseer = 9
    End Enum
End Module

''' <summary>
''' The licence server's JSON answers.
''' </summary>
Public Class clsHSJSON
    Public Class clsResponse
        ''' <summary>
        ''' The account subscription part of a login answer.
        ''' </summary>
        Public Class clsSubscription
            Public HasSubscription As Boolean
            Public AtSystemLimit As Boolean
            Public PrimaryLicense As String = ""
        End Class
    End Class
End Class
