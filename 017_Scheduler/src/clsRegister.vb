Imports System.IO
Imports System.Net
Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq

''' <summary>
''' The licence class: the registration state of the program and of its plug-ins and add-ons, and
''' the requests to the licence server.
'''
''' A licence is known only through the licence server. A registration the server accepts is kept
''' for the run and its licence ID and password are written to the product's licence file
''' (Config\&lt;product&gt;.lf); the file holds nothing else, and at the next start (InitLF, or the
''' first status request of the product) the licence is checked with the server again, so a licence
''' file on its own licenses nothing. Without a licence file, or when the server does not confirm
''' it, the product is unregistered (REG_UNREG), with no licence ID, password, trial or edition.
'''
''' The program's own licence is asked for as "hs4" by some callers and by its licence file name
''' "hslicensepro.lf" by others; both name the same licence.
'''
''' The licence server: the URL in the setting gLicenseServer ([Settings] of settings.ini). Every
''' request is an HTTP POST of one JSON object, {"action": ..., "product": ..., "license_id": ...,
''' "password": ..., and the request's other fields}; the answer is one JSON object:
''' {"result": "success" | "fail", "code": n, "message": text, "license": {"license_id", "password",
''' "mode": "licensed" | "trial" | "expired", "edition": "standard" | "pro", "days_left"},
''' "subscription": {"has_subscription", "at_system_limit", "primary_license"}}.
''' Codes: 0 done; 100 owner's details registered; 101 no licence ID (or e-mail) for the owner's
''' details; 103 owner's details already registered; 300 an upgrade licence, the licence it upgrades
''' from is needed; 301 the same for an upgrade from the older product line; any other code is a
''' refusal, its message says why.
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
    ''' The licence states by the names the start-up code uses; the numbers are those of
    ''' Enums.REGISTRATION_MODES, which GetRegistrationStatus returns.
    ''' </summary>
    Public Enum REGISTRATION_MODES
        REG_UNREG = Enums.REGISTRATION_MODES.REG_UNREG
        REG_TRIAL = Enums.REGISTRATION_MODES.REG_TRIAL
        REG_REGISTERED = Enums.REGISTRATION_MODES.REG_REGISTERED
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

    ''' <summary>
    ''' The program's licence, under the name most callers use.
    ''' </summary>
    Private Const PROGRAM_PRODUCT As String = "hs4"
    Private Const PROGRAM_LICENSE_FILE As String = "hslicensepro.lf"

    ''' <summary>
    ''' Where the licence server is when the setting gLicenseServer is not set.
    ''' </summary>
    Private Const DEFAULT_LICENSE_SERVER As String = "http://127.0.0.1:8741/license"
    Private Const REQUEST_TIMEOUT_MS As Integer = 15000

    ' Server answer codes (see the class summary).
    Private Const CODE_OK As Integer = 0
    Private Const CODE_USERINFO_OK As Integer = 100
    Private Const CODE_NO_LICENSE_ID As Integer = 101
    Private Const CODE_UPGRADE_NEEDS_OLD As Integer = 300
    Private Const CODE_UPGRADE_NEEDS_OLDER_LINE As Integer = 301
    ''' <summary>
    ''' What DoRegisterInternetOld returns when no answer came from the licence server.
    ''' </summary>
    Private Const CODE_NO_ANSWER As Integer = -1

    ''' <summary>
    ''' A licence the licence server has confirmed in this run.
    ''' </summary>
    Private Class LicenseRecord
        Public LicenseID As Integer
        Public Password As String = ""
        Public Mode As Enums.REGISTRATION_MODES = Enums.REGISTRATION_MODES.REG_UNREG
        Public Edition As editions = editions.NONE
        ''' <summary>
        ''' End of a trial; Date.MaxValue for a full licence.
        ''' </summary>
        Public Expires As Date = Date.MaxValue
    End Class

    ''' <summary>
    ''' The reason the last request failed, "" after a success (callers clear it once shown).
    ''' </summary>
    Public Shared LastErrorString As String = ""

    ''' <summary>
    ''' The licence server's answer code to the last RegisterUserInfo ("100" registered, "101" no
    ''' licence ID, "103" already registered, anything else an error).
    ''' </summary>
    Public Shared UserInfoRegistrationStatusText As String = ""

    Private Shared ReadOnly LicenseLock As New Object
    ''' <summary>
    ''' Confirmed licences by product key (case ignored).
    ''' </summary>
    Private Shared ReadOnly Confirmed As New Dictionary(Of String, LicenseRecord)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Products whose licence file has been looked at in this run.
    ''' </summary>
    Private Shared ReadOnly Checked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly UserInfoStatus As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' A message about the owner's details of a product, shown once by the registration page
    ''' (which clears it).
    ''' </summary>
    Public Shared Property UserInfoRegistrationStatus(ByVal Product As String) As String
        Get
            SyncLock UserInfoStatus
                Dim s As String = ""
                If Product IsNot Nothing AndAlso UserInfoStatus.TryGetValue(ProductKey(Product), s) Then Return s
                Return ""
            End SyncLock
        End Get
        Set(ByVal value As String)
            If Product Is Nothing Then Exit Property
            SyncLock UserInfoStatus
                UserInfoStatus(ProductKey(Product)) = If(value, "")
            End SyncLock
        End Set
    End Property

#Region "Licence state"

    ''' <summary>
    ''' The key under which a product's licence is kept: the program's two names are one key.
    ''' </summary>
    Private Shared Function ProductKey(ByVal Product As String) As String
        If Product Is Nothing Then Return ""
        Dim p As String = Product.Trim
        If String.Equals(p, PROGRAM_LICENSE_FILE, StringComparison.OrdinalIgnoreCase) Then Return PROGRAM_PRODUCT
        Return p
    End Function

    ''' <summary>
    ''' The licence file of a product, Config\&lt;product&gt;.lf (the program's is hslicensepro.lf).
    ''' </summary>
    Private Shared Function LicenseFile(ByVal Key As String) As String
        Dim name As String
        If String.Equals(Key, PROGRAM_PRODUCT, StringComparison.OrdinalIgnoreCase) Then
            name = PROGRAM_LICENSE_FILE
        ElseIf Key.ToLower.EndsWith(".lf") Then
            name = Key
        Else
            name = Key & ".lf"
        End If
        For Each c As Char In Path.GetInvalidFileNameChars
            name = name.Replace(c, "_"c)
        Next
        Return FixPath(gExePath & "\Config\" & name)
    End Function

    ''' <summary>
    ''' Loads the licence of a licence file's product: when the file names a licence, the licence
    ''' server is asked to confirm it, and only a confirmed licence counts.
    ''' </summary>
    Public Shared Sub InitLF(ByVal LicenseFileName As String)
        Dim key As String = ProductKey(LicenseFileName)
        If key = "" Then Exit Sub
        SyncLock LicenseLock
            Checked.Add(key)
            Confirmed.Remove(key)
        End SyncLock

        Dim id As String = ""
        Dim pw As String = ""
        Try
            Dim f As String = LicenseFile(key)
            If Not File.Exists(f) Then Exit Sub
            Dim o As JObject = JObject.Parse(File.ReadAllText(f))
            id = Field(o, "license_id", "")
            pw = Field(o, "password", "")
        Catch ex As Exception
            LastErrorString = "The licence file of " & key & " could not be read: " & ex.Message
            Exit Sub
        End Try
        If id = "" Then Exit Sub

        Dim answer As JObject = Request(mdlComm.eHSJSON_Action.check_lic, key, id, pw, Nothing)
        If answer IsNot Nothing AndAlso AnswerCode(answer) = CODE_OK Then Keep(key, id, pw, answer, False)
    End Sub

    ''' <summary>
    ''' The licence state of a product or plug-in (by its name or its plug-in ID). Recheck asks the
    ''' licence server again; ShowMessage logs why a product is not licensed.
    ''' </summary>
    Public Shared Function GetRegistrationStatus(ByVal Product As String, Optional ByVal ShowMessage As Boolean = False, Optional ByVal Recheck As Boolean = False,
                                                 Optional ByVal HSOwned As Boolean = False, Optional ByVal PluginID As String = "") As Enums.REGISTRATION_MODES
        Dim key As String = ProductKey(Product)
        If key = "" Then Return Enums.REGISTRATION_MODES.REG_UNREG
        Dim needInit As Boolean
        SyncLock LicenseLock
            needInit = Recheck OrElse Not Checked.Contains(key)
        End SyncLock
        If needInit Then InitLF(key)

        Dim r As LicenseRecord = Find(key)
        If r Is Nothing AndAlso Not String.IsNullOrEmpty(PluginID) Then r = Find(ProductKey(PluginID))
        If r Is Nothing Then
            If ShowMessage AndAlso LastErrorString <> "" Then WriteMon("Warning", "Licence of " & key & ": " & LastErrorString)
            Return Enums.REGISTRATION_MODES.REG_UNREG
        End If
        If r.Mode = Enums.REGISTRATION_MODES.REG_TRIAL AndAlso Now >= r.Expires Then Return Enums.REGISTRATION_MODES.Expired
        Return r.Mode
    End Function

    Private Shared Function Find(ByVal Key As String) As LicenseRecord
        SyncLock LicenseLock
            Dim r As LicenseRecord = Nothing
            If Confirmed.TryGetValue(Key, r) Then Return r
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' True while a product runs on a trial licence.
    ''' </summary>
    Public Shared Function IsDemo(ByVal Product As String) As Boolean
        Return GetRegistrationStatus(Product) = Enums.REGISTRATION_MODES.REG_TRIAL
    End Function

    ''' <summary>
    ''' Whole days left of a product's trial; 0 when it has none.
    ''' </summary>
    Public Shared Function DaysLeftOnTrial(ByVal Product As String) As Integer
        If GetRegistrationStatus(Product) <> Enums.REGISTRATION_MODES.REG_TRIAL Then Return 0
        Dim r As LicenseRecord = Find(ProductKey(Product))
        If r Is Nothing Then Return 0
        Return Math.Max(0, CInt(Math.Ceiling(r.Expires.Subtract(Now).TotalDays)))
    End Function

    ''' <summary>
    ''' The licence ID of a product; 0 when it has no licence.
    ''' </summary>
    Public Shared Function GetLicenseID(ByVal Product As String) As Integer
        If GetRegistrationStatus(Product) = Enums.REGISTRATION_MODES.REG_UNREG Then Return 0
        Dim r As LicenseRecord = Find(ProductKey(Product))
        If r Is Nothing Then Return 0
        Return r.LicenseID
    End Function

    ''' <summary>
    ''' The licence password of a product; "" when it has no licence.
    ''' </summary>
    Public Shared Function GetRegPassword(ByVal Product As String) As String
        If GetRegistrationStatus(Product) = Enums.REGISTRATION_MODES.REG_UNREG Then Return ""
        Dim r As LicenseRecord = Find(ProductKey(Product))
        If r Is Nothing Then Return ""
        Return r.Password
    End Function

    ''' <summary>
    ''' The edition of the program's licence; NONE without one.
    ''' </summary>
    Public Shared Function GetHSEdition() As editions
        If GetRegistrationStatus(PROGRAM_PRODUCT) = Enums.REGISTRATION_MODES.REG_UNREG Then Return editions.NONE
        Dim r As LicenseRecord = Find(PROGRAM_PRODUCT)
        If r Is Nothing Then Return editions.NONE
        Return r.Edition
    End Function

    Public Shared Function GetHSEditionString() As String
        Select Case GetHSEdition()
            Case editions.HS4PRO : Return "Pro"
            Case editions.HS4STANDARD : Return "Standard"
            Case Else : Return "Unlicensed"
        End Select
    End Function

    ''' <summary>
    ''' Keeps a licence the server has confirmed (its "license" part says the mode, the edition and
    ''' the trial's days) and, when it is new, writes the licence file.
    ''' </summary>
    Private Shared Sub Keep(ByVal Key As String, ByVal LicenseID As String, ByVal Password As String, ByVal Answer As JObject, ByVal WriteFile As Boolean)
        Dim lic As JObject = TryCast(Answer("license"), JObject)
        If lic Is Nothing Then lic = New JObject
        Dim r As New LicenseRecord
        Dim idText As String = Field(lic, "license_id", LicenseID)
        If Not Integer.TryParse(idText, r.LicenseID) Then Integer.TryParse(LicenseID, r.LicenseID)
        r.Password = Field(lic, "password", Password)
        Select Case Field(lic, "mode", "licensed").ToLower
            Case "trial"
                r.Mode = Enums.REGISTRATION_MODES.REG_TRIAL
                Dim days As Integer = 0
                Integer.TryParse(Field(lic, "days_left", "0"), days)
                r.Expires = Now.AddDays(days)
            Case "expired"
                r.Mode = Enums.REGISTRATION_MODES.Expired
            Case Else
                r.Mode = Enums.REGISTRATION_MODES.REG_REGISTERED
        End Select
        Select Case Field(lic, "edition", "").ToLower
            Case "pro" : r.Edition = editions.HS4PRO
            Case "standard" : r.Edition = editions.HS4STANDARD
        End Select
        SyncLock LicenseLock
            Confirmed(Key) = r
            Checked.Add(Key)
        End SyncLock
        If WriteFile Then
            Try
                Dim o As New JObject
                o("product") = Key
                o("license_id") = r.LicenseID.ToString
                o("password") = r.Password
                File.WriteAllText(LicenseFile(Key), o.ToString)
            Catch ex As Exception
                WriteMon("Error", "Writing the licence file of " & Key & ": " & ex.Message)
            End Try
        End If
    End Sub

#End Region

#Region "Licence server"

    ''' <summary>
    ''' The licence server's URL (setting gLicenseServer).
    ''' </summary>
    Private Shared Function ServerURL() As String
        Dim url As String = ""
        Try
            url = GetConfigSetting("BravoBex", "Settings", "gLicenseServer", DEFAULT_LICENSE_SERVER).Trim
        Catch ex As Exception
        End Try
        If url = "" Then url = DEFAULT_LICENSE_SERVER
        Return url
    End Function

    ''' <summary>
    ''' Sends one request to the licence server and returns its answer; Nothing, with the reason in
    ''' LastErrorString, when no answer came. A refusal sets LastErrorString to the server's message,
    ''' a success clears it.
    ''' </summary>
    Private Shared Function Request(ByVal Action As mdlComm.eHSJSON_Action, ByVal Product As String, ByVal LicenseID As String, ByVal Password As String,
                                    ByVal Fields As Dictionary(Of String, Object)) As JObject
        Dim body As New JObject
        body("action") = Action.ToString
        body("product") = If(Product, "")
        body("license_id") = If(LicenseID, "")
        body("password") = If(Password, "")
        body("version") = If(EXEVersion, "")
        If Fields IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, Object) In Fields
                body(kv.Key) = JToken.FromObject(If(kv.Value, ""))
            Next
        End If

        Dim url As String = ServerURL()
        Dim text As String = ""
        Try
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json"
            req.Timeout = REQUEST_TIMEOUT_MS
            req.ReadWriteTimeout = REQUEST_TIMEOUT_MS
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body.ToString(Newtonsoft.Json.Formatting.None))
            req.ContentLength = bytes.Length
            Using s As Stream = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
            Using resp As WebResponse = req.GetResponse()
                Using sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    text = sr.ReadToEnd
                End Using
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            ' An answer with an error status may still carry the server's JSON reason.
            Try
                Using sr As New StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8)
                    text = sr.ReadToEnd
                End Using
            Catch ex2 As Exception
            End Try
            If text = "" Then
                LastErrorString = "The licence server (" & url & ") answered: " & ex.Message
                Return Nothing
            End If
        Catch ex As Exception
            LastErrorString = "The licence server (" & url & ") could not be reached: " & ex.Message
            Return Nothing
        End Try

        Dim answer As JObject
        Try
            answer = JObject.Parse(text)
        Catch ex As Exception
            LastErrorString = "The licence server (" & url & ") sent an answer that could not be read."
            Return Nothing
        End Try
        If AnswerCode(answer) = CODE_OK OrElse AnswerCode(answer) = CODE_USERINFO_OK Then
            LastErrorString = ""
        Else
            Dim msg As String = Field(answer, "message", "")
            If msg = "" Then msg = "The licence server refused the request (code " & AnswerCode(answer).ToString & ")."
            LastErrorString = msg
        End If
        Return answer
    End Function

    ''' <summary>
    ''' The text of a field of a JSON object; Default when the field is missing or null.
    ''' </summary>
    Private Shared Function Field(ByVal o As JObject, ByVal Name As String, ByVal [Default] As String) As String
        If o Is Nothing Then Return [Default]
        Dim t As JToken = o(Name)
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return [Default]
        Return t.ToString()
    End Function

    ''' <summary>
    ''' The answer's code; a "fail" result without a code counts as a refusal.
    ''' </summary>
    Private Shared Function AnswerCode(ByVal Answer As JObject) As Integer
        Dim code As Integer
        If Integer.TryParse(Field(Answer, "code", ""), code) Then Return code
        If String.Equals(Field(Answer, "result", ""), "success", StringComparison.OrdinalIgnoreCase) Then Return CODE_OK
        Return Integer.MaxValue
    End Function

    ''' <summary>
    ''' Sends a registration, licence check, transfer or account request to the licence server. A
    ''' registration or check the server accepts becomes the product's licence.
    ''' </summary>
    Public Shared Function DoRegisterInternet(ByVal Action As mdlComm.eHSJSON_Action, ByVal Product As String, ByVal LicenseID As String, ByVal Password As String,
                                              ByVal Version As String, ByVal UpFromLicenseID As String, ByVal UpFromPassword As String,
                                              ByVal OldLicenseIDs As String, ByVal OldPassword As String, ByVal PluginID As String, ByVal AccessLevel As Integer,
                                              Optional ByVal ChangeSecurity As Boolean = False, Optional ByVal UserName As String = "",
                                              Optional ByVal UserPassword As String = "", Optional ByRef Response As Object = Nothing) As ProcessRegResponse
        Dim fields As New Dictionary(Of String, Object)
        fields("plugin_version") = If(Version, "")
        fields("upfrom_license_id") = If(UpFromLicenseID, "")
        fields("upfrom_password") = If(UpFromPassword, "")
        fields("old_license_ids") = If(OldLicenseIDs, "")
        fields("old_password") = If(OldPassword, "")
        fields("plugin_id") = If(PluginID, "")
        fields("access_level") = AccessLevel
        fields("change_security") = ChangeSecurity
        fields("user_name") = If(UserName, "")
        fields("user_password") = If(UserPassword, "")

        Dim key As String = ProductKey(Product)
        Dim answer As JObject = Request(Action, key, LicenseID, Password, fields)
        If answer Is Nothing Then Return ProcessRegResponse.fail_generic

        Select Case AnswerCode(answer)
            Case CODE_OK
                Select Case Action
                    Case mdlComm.eHSJSON_Action.register, mdlComm.eHSJSON_Action.register_upgrade, mdlComm.eHSJSON_Action.register_plugin, mdlComm.eHSJSON_Action.check_lic
                        Keep(key, LicenseID, Password, answer, True)
                    Case mdlComm.eHSJSON_Action.login_my_homeseer
                        Dim sub1 As JObject = TryCast(answer("subscription"), JObject)
                        Dim s As clsHSJSON.clsResponse.clsSubscription = TryCast(Response, clsHSJSON.clsResponse.clsSubscription)
                        If s Is Nothing Then s = New clsHSJSON.clsResponse.clsSubscription
                        If sub1 IsNot Nothing Then
                            s.HasSubscription = (Field(sub1, "has_subscription", "False").ToLower = "true")
                            s.AtSystemLimit = (Field(sub1, "at_system_limit", "False").ToLower = "true")
                            s.PrimaryLicense = Field(sub1, "primary_license", "")
                        End If
                        Response = s
                End Select
                Return ProcessRegResponse.success
            Case CODE_UPGRADE_NEEDS_OLD
                Return ProcessRegResponse.fail_hs4_lic_needed
            Case CODE_UPGRADE_NEEDS_OLDER_LINE
                Return ProcessRegResponse.fail_cynorel_lic_needed
            Case Else
                Return ProcessRegResponse.fail_generic
        End Select
    End Function

    ''' <summary>
    ''' The older registration request (an upgrade when the old licence is given). Returns the
    ''' server's code: 0 registered, 101 the owner's e-mail is needed, 300 an upgrade licence that
    ''' needs the licence it upgrades from, another code a refusal (LastErrorString says why), -1
    ''' when the server could not be asked.
    ''' </summary>
    Public Shared Function DoRegisterInternetOld(ByVal Product As String, ByVal LicenseID As String, ByVal Password As String,
                                                 Optional ByVal Version As String = "", Optional ByVal UpFromLicenseID As String = "",
                                                 Optional ByVal UpFromPassword As String = "") As Integer
        Dim action As mdlComm.eHSJSON_Action = mdlComm.eHSJSON_Action.register
        If Not String.IsNullOrEmpty(UpFromLicenseID) Then action = mdlComm.eHSJSON_Action.register_upgrade
        Dim fields As New Dictionary(Of String, Object)
        fields("plugin_version") = If(Version, "")
        fields("upfrom_license_id") = If(UpFromLicenseID, "")
        fields("upfrom_password") = If(UpFromPassword, "")

        Dim key As String = ProductKey(Product)
        Dim answer As JObject = Request(action, key, LicenseID, Password, fields)
        If answer Is Nothing Then Return CODE_NO_ANSWER
        Dim code As Integer = AnswerCode(answer)
        If code = CODE_OK Then
            Keep(key, LicenseID, Password, answer, True)
        ElseIf code = CODE_UPGRADE_NEEDS_OLDER_LINE Then
            code = CODE_UPGRADE_NEEDS_OLD
        End If
        Return code
    End Function

    ''' <summary>
    ''' Asks the licence server for a licence of a plug-in under the program's licence: "" when it
    ''' was issued (the plug-in is then licensed), otherwise the reason.
    ''' </summary>
    Public Shared Function CreatePluginLicense(ByVal PluginName As String) As String
        Dim id As Integer = GetLicenseID(PROGRAM_PRODUCT)
        If id = 0 Then
            LastErrorString = "The program has no licence, so no plug-in licence can be asked for."
            Return LastErrorString
        End If
        If DoRegisterInternet(mdlComm.eHSJSON_Action.register_plugin, PluginName, id.ToString, GetRegPassword(PROGRAM_PRODUCT), "", "", "", "", "", "", 0) = ProcessRegResponse.success Then
            Return ""
        End If
        Return LastErrorString
    End Function

    ''' <summary>
    ''' Sends the owner's details of a licence to the licence server. Without a licence ID the
    ''' answer is "101" at once; otherwise UserInfoRegistrationStatusText is the server's code.
    ''' </summary>
    Public Shared Sub RegisterUserInfo(ByVal Product As String, ByVal Company As String, ByVal FirstName As String, ByVal LastName As String,
                                       ByVal Address As String, ByVal Address2 As String, ByVal Address3 As String, ByVal Email As String,
                                       ByVal State As String, ByVal City As String, ByVal Zip As String, ByVal Country As String,
                                       ByVal Telephone As String, ByVal Notify As Object, ByVal Password As String, ByVal LicenseKey As String)
        Dim key As String = ProductKey(Product)
        Dim id As String = If(LicenseKey, "").Trim
        If id = "" OrElse id = "0" Then
            Dim known As Integer = GetLicenseID(key)
            If known <> 0 Then id = known.ToString
        End If
        If id = "" OrElse id = "0" Then
            UserInfoRegistrationStatusText = CODE_NO_LICENSE_ID.ToString
            Exit Sub
        End If

        Dim fields As New Dictionary(Of String, Object)
        fields("company") = If(Company, "")
        fields("first_name") = If(FirstName, "")
        fields("last_name") = If(LastName, "")
        fields("address") = If(Address, "")
        fields("address2") = If(Address2, "")
        fields("address3") = If(Address3, "")
        fields("email") = If(Email, "")
        fields("state") = If(State, "")
        fields("city") = If(City, "")
        fields("zip") = If(Zip, "")
        fields("country") = If(Country, "")
        fields("telephone") = If(Telephone, "")
        fields("notify") = If(Notify Is Nothing, "", Notify.ToString)

        Dim answer As JObject = Request(mdlComm.eHSJSON_Action.user_info, key, id, If(Password, ""), fields)
        If answer Is Nothing Then
            UserInfoRegistrationStatusText = CODE_NO_ANSWER.ToString
        Else
            UserInfoRegistrationStatusText = AnswerCode(answer).ToString
        End If
        If UserInfoRegistrationStatusText = CODE_USERINFO_OK.ToString Then
            UserInfoRegistrationStatus(key) = "Your information has been registered."
        Else
            UserInfoRegistrationStatus(key) = "Your information could not be registered: " & LastErrorString
        End If
    End Sub

#End Region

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
        ''' <summary>
        ''' The owner's details of a licence (RegisterUserInfo).
        ''' </summary>
        user_info = 10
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
