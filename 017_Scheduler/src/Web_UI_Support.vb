Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' Reads and writes the plain-variable settings (the fields of Global_Vars and Global_Vars2 that
''' keep the names of their keys in the settings file) by name, for the setup pages.
''' </summary>
Friend Module SettingsManager

    Private Function FindField(ByVal name As String) As FieldInfo
        If String.IsNullOrEmpty(name) Then Return Nothing
        Dim flags As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase
        For Each t As Type In New Type() {GetType(Global_Vars), GetType(Global_Vars2)}
            Dim f As FieldInfo = t.GetField(name.Trim, flags)
            If f IsNot Nothing AndAlso Not f.IsLiteral AndAlso Not f.IsInitOnly Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>True when name is a setting variable.</summary>
    Public Function checkIsVar(ByVal name As String) As Boolean
        Dim f As FieldInfo = FindField(name)
        If f Is Nothing Then Return False
        Dim tc As TypeCode = Type.GetTypeCode(f.FieldType)
        Return tc <> TypeCode.Object AndAlso tc <> TypeCode.Empty AndAlso tc <> TypeCode.DBNull
    End Function

    ''' <summary>The value of the setting variable (Nothing when there is none).</summary>
    Public Function getVar(ByVal name As String) As Object
        Dim f As FieldInfo = FindField(name)
        If f Is Nothing Then Return Nothing
        Return f.GetValue(Nothing)
    End Function

    ''' <summary>
    ''' Sets the setting variable (the value converted to its type) and, with save, writes it to
    ''' the settings file (section, or the given ini file). Returns False when name is no setting
    ''' or the value does not convert.
    ''' </summary>
    Public Function setVar(ByVal section As String, ByVal name As String, ByVal value As Object, Optional ByVal save As Boolean = True, Optional ByVal inifile As String = "") As Boolean
        Dim f As FieldInfo = FindField(name)
        Dim v As Object = value
        If f IsNot Nothing Then
            Try
                If f.FieldType Is GetType(Boolean) AndAlso TypeOf value Is String Then
                    Dim s As String = CStr(value).Trim.ToLower
                    v = (s = "true" OrElse s = "1" OrElse s = "on" OrElse s = "checked" OrElse s = "yes")
                ElseIf f.FieldType.IsEnum Then
                    v = [Enum].ToObject(f.FieldType, CInt(Val(CStr(value))))
                Else
                    v = Convert.ChangeType(value, f.FieldType, System.Globalization.CultureInfo.InvariantCulture)
                End If
                f.SetValue(Nothing, v)
            Catch ex As Exception
                WriteMon("Warning", "Setting " & name & " could not take the value " & CStr(value) & ": " & ex.Message)
                Return False
            End Try
        End If
        If save Then
            If String.IsNullOrEmpty(section) Then section = "Settings"
            ' the mail passwords are kept encrypted in the settings file, as the start reads them
            If {"gsmtppassword", "gpoppassword"}.Contains(name.Trim.ToLower) AndAlso CStr(v) <> "" Then v = EncodeHex(CryptoAPI.EncryptData(CStr(v), CRYPTO_PW, "", ""))
            SaveConfigSetting("BravoBex", section, name, v, False, If(inifile, ""))
        End If
        Return f IsNot Nothing
    End Function

End Module

''' <summary>User rights and page privileges as the setup pages name them (bits of Users.Rights and Users.page_access).</summary>
Friend Module Classes2

    Public Enum TAccessLevel As Integer
        User_Guest = 1
        User_Admin = 2
        User_Local = 4
        User_Normal = 8
    End Enum

    Public Enum TPagePrivilege As Integer
        EVENT_ACCESS = Users.ePAGE_ACCESS.PAGE_ACCESS_EVENTS
        COUNTER_ACCESS = Users.ePAGE_ACCESS.PAGE_ACCESS_COUNTERS_TIMERS
        LOG_ACCESS = Users.ePAGE_ACCESS.PAGE_ACCESS_LOG
        CAMERA_ACCESS = Users.ePAGE_ACCESS.PAGE_ACCESS_CAMERAS
        DEVICE_EXECUTE = Users.ePAGE_ACCESS.PAGE_ACCESS_DEVICE_CONTROL
        PLUGIN_ACCESS = Users.ePAGE_ACCESS.PAGE_ACCESS_PLUGIN_MANAGEMENT
    End Enum

End Module

''' <summary>User rights as the about page tests them (CheckUserAccess).</summary>
Friend Enum ePageAccess As Integer
    eGuest = USER_GUEST
    eAdmin = USER_ADMIN
    eNormal = USER_NORMAL
End Enum

''' <summary>User rights as the about page tests them (CheckUserAccess).</summary>
Friend Enum RightsType As Integer
    GUEST = USER_GUEST
    ADMIN = USER_ADMIN
    LOCAL = USER_LOCAL
    NORMALADMIN = USER_NORMAL
End Enum

''' <summary>
''' The rights below the administrator level that the interfaces page refuses: AdministratorLevel
''' is the guest right, SuperUser the normal user right (CheckUserAccess true for either means the
''' user is not an administrator).
''' </summary>
Friend Enum enumUserAccess As Integer
    AdministratorLevel = USER_GUEST
    SuperUser = USER_NORMAL
End Enum

''' <summary>User rights as the configuration page names them (bits of Users.Rights).</summary>
Friend Enum SecurityOptions As Integer
    Guest = USER_GUEST
    Administrator = USER_ADMIN
    LocalAdministrator = USER_LOCAL
    Normal = USER_NORMAL
End Enum

''' <summary>The quantities an energy graph shows on its Y axis (EnergyGraph.YAxis).</summary>
Friend Class clsEnergy
    Public Enum EnergyType As Integer
        kWh = 0
        Cost = 1
    End Enum
End Class

''' <summary>Repairs of the device list that the setup page offers.</summary>
Friend Module Labs

    ''' <summary>
    ''' Makes parents and their features agree: a feature lists its parent (Child), a parent
    ''' lists each feature whose only association is the parent, and a feature whose parent is
    ''' gone becomes a standalone device. Changed devices are saved.
    ''' </summary>
    Public Sub FixParentChild()
        Dim devs As List(Of DeviceClass) = AllDevices()
        Dim byRef1 As New Dictionary(Of Integer, DeviceClass)
        For Each d As DeviceClass In devs
            byRef1(d.HSRef) = d
        Next
        Dim fixed As Integer = 0
        For Each d As DeviceClass In devs
            Dim assoc() As Integer = d.HSAssociatedDevices
            If d.HSRelationship = Enums.eRelationship.Parent_Root Then
                If assoc Is Nothing Then Continue For
                For Each r As Integer In assoc
                    Dim c As DeviceClass = Nothing
                    If Not byRef1.TryGetValue(r, c) Then
                        d.HSAssociatedDevice_Remove(r)
                        fixed += 1
                        SaveDevice(d)
                        Continue For
                    End If
                    If c.HSRelationship <> Enums.eRelationship.Child Then
                        c.HSRelationship = Enums.eRelationship.Child
                        fixed += 1
                        SaveDevice(c)
                    End If
                    Dim ca() As Integer = c.HSAssociatedDevices
                    If ca Is Nothing OrElse Array.IndexOf(ca, d.HSRef) < 0 Then
                        c.HSAssociatedDevice_ClearAll()
                        c.HSAssociatedDevice_Add(d.HSRef)
                        fixed += 1
                        SaveDevice(c)
                    End If
                Next
            ElseIf d.HSRelationship = Enums.eRelationship.Child Then
                Dim parent As DeviceClass = Nothing
                If assoc IsNot Nothing AndAlso assoc.Length > 0 Then byRef1.TryGetValue(assoc(0), parent)
                If parent Is Nothing Then
                    d.HSAssociatedDevice_ClearAll()
                    d.HSRelationship = Enums.eRelationship.Standalone
                    fixed += 1
                    SaveDevice(d)
                Else
                    Dim pa() As Integer = parent.HSAssociatedDevices
                    If pa Is Nothing OrElse Array.IndexOf(pa, d.HSRef) < 0 Then
                        parent.HSAssociatedDevice_Add(d.HSRef)
                        If parent.HSRelationship <> Enums.eRelationship.Parent_Root Then parent.HSRelationship = Enums.eRelationship.Parent_Root
                        fixed += 1
                        SaveDevice(parent)
                    End If
                End If
            End If
        Next
        WriteMon("Info", "Device parent/child check done, " & fixed.ToString & " change(s)")
    End Sub

End Module

''' <summary>
''' Requests of the camera page. Panning needs a camera that can be moved by the program; the
''' cameras known here (HSTouch camera access) take pictures and recordings only, so a pan is
''' logged as not supported.
''' </summary>
Friend NotInheritable Class clsJSON

    Private Sub New()
    End Sub

    Public Shared Sub PanCamera(ByVal parts As Specialized.NameValueCollection)
        Dim cam As String = ""
        Dim dir As String = ""
        If parts IsNot Nothing Then
            cam = If(parts("camid"), If(parts("camera_id"), ""))
            dir = If(parts("direction"), "")
        End If
        WriteMon("Warning", "Camera " & cam & ": moving the camera (" & dir & ") is not supported")
    End Sub

End Class

''' <summary>The page objects other code reaches by name, and page helpers.</summary>
Friend Module Web_UI_Pages

    ''' <summary>The energy page object (created with the web server's pages).</summary>
    Friend WebUIEnergyPage As WebUIEnergyPageBuilder

    ''' <summary>
    ''' A page that shows message and counts down seconds, then goes to page (e.g. while the
    ''' program restarts).
    ''' </summary>
    Friend Function RedirectWithCountdown(ByVal page As String, ByVal seconds As Integer, ByVal message As String) As String
        If seconds < 1 Then seconds = 1
        Dim sb As New StringBuilder
        sb.Append("<!DOCTYPE html>" & vbCrLf & "<html><head><meta http-equiv='Content-Type' content='text/html; charset=utf-8'>")
        sb.Append("<title>" & HttpUtility.HtmlEncode(Global_Vars.sOEMProduct) & "</title>")
        sb.Append(Web_UI_Util.AppendStyleSheets(""))
        sb.Append("</head><body>" & vbCrLf)
        sb.Append("<div class='countdown'><p>" & HttpUtility.HtmlEncode(If(message, "")) & "</p>")
        sb.Append("<p><span id='countdown'>" & seconds.ToString & "</span> s</p></div>" & vbCrLf)
        sb.Append("<script type='text/javascript'>var n=" & seconds.ToString & ";var t=setInterval(function(){n--;if(n<=0){clearInterval(t);location.href=" &
                  clsJQuery.JsStr("/" & If(page, "").TrimStart("/"c)) & ";}else{document.getElementById('countdown').innerHTML=n;}},1000);</script>" & vbCrLf)
        sb.Append("</body></html>")
        Return sb.ToString
    End Function

End Module

''' <summary>Conversions the energy page uses on its enums and on date intervals.</summary>
Friend Module WebUIEnumExtensions

    ''' <summary>The enum value as an integer.</summary>
    <Extension()>
    Public Function ToInt(ByVal e As [Enum]) As Integer
        Return Convert.ToInt32(e)
    End Function

    ''' <summary>The Description attribute of the enum value, or its name with _ as spaces.</summary>
    <Extension()>
    Public Function Description(ByVal e As [Enum]) As String
        Dim name As String = e.ToString
        Dim fi As FieldInfo = e.GetType.GetField(name)
        If fi IsNot Nothing Then
            Dim a() As Object = fi.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False)
            If a IsNot Nothing AndAlso a.Length > 0 Then Return CType(a(0), ComponentModel.DescriptionAttribute).Description
        End If
        Return name.Replace("_", " ")
    End Function

End Module

''' <summary>The key parts of the development page's string encryption (placeholders).</summary>
Partial Public Class ToolsPageBuilder
    Private Const s1 As String = "TOOLS_KEY_PART1_PLACEHOLDER"
    Private Const s2 As String = "TOOLS_KEY_PART2_PLACEHOLDER"
    Private Const s3 As String = "TOOLS_KEY_PART3_PLACEHOLDER"
    Private Const s4 As String = "TOOLS_KEY_PART4_PLACEHOLDER"
    Private Const s5 As String = "TOOLS_KEY_PART5_PLACEHOLDER"
    Private Const s6 As String = "TOOLS_KEY_PART6_PLACEHOLDER"
    Private Const s7 As String = "TOOLS_KEY_PART7_PLACEHOLDER"
    Private Const s8 As String = "TOOLS_KEY_PART8_PLACEHOLDER"
    Private Const s9 As String = "TOOLS_KEY_PART9_PLACEHOLDER"
End Class

''' <summary>The graph kinds of an energy graph (EnergyGraphData.Type; for the Y axis Line is usage, Bar cost).</summary>
Partial Public Class WebUIEnergyPageBuilder
    Public Enum eGraphType As Integer
        Line = 0
        Bar = 1
        Pie = 2
        CandleStick = 3
    End Enum
End Class

Partial Public Class Web_UI_BootstrapDefault
    ''' <summary>Text a postback answers with instead of the queued updates (e.g. a device's note), when set.</summary>
    Private RawData As String = Nothing
End Class

Namespace CSAlvoTra
    ''' <summary>The statistics of the energy records, as the energy page asks for them (values of AlvoTra.EnergyDatabase.eGraphStat).</summary>
    Public Class EnergyRecord
        Public Enum enumEnergyStatsType As Integer
            LastHour = AlvoTra.EnergyDatabase.eGraphStat.LastHour
            Today = AlvoTra.EnergyDatabase.eGraphStat.Today
            Yesterday = AlvoTra.EnergyDatabase.eGraphStat.Yesterday
            ThisMonth = AlvoTra.EnergyDatabase.eGraphStat.ThisMonth
            LastMonth = AlvoTra.EnergyDatabase.eGraphStat.LastMonth
            ThisYear = AlvoTra.EnergyDatabase.eGraphStat.ThisYear
            TodayProjected = AlvoTra.EnergyDatabase.eGraphStat.ProjectedDay
            ThisMonthProjected = AlvoTra.EnergyDatabase.eGraphStat.ProjectedMonth
            Current = AlvoTra.EnergyDatabase.eGraphStat.Current
        End Enum
    End Class
End Namespace
