' Reacts to a new weather alert by logging Parms and asking SendToTablet.vb to send
' "DisplayWeatherAlerts". It speaks an announcement only when the hour is from 9 through 21, so
' nothing is spoken at 8:59 or at 22:00.
#Region "Imports"
Imports System
Imports System.Data.SqlClient
Imports Scheduler
Imports System.Exception
Imports HomeSeerAPI
#End Region

Class WeatherAlert

    Sub Main(Parms As String)

        Dim IsNight As Boolean = Now.TimeOfDay < CDate(hs.Sunrise).TimeOfDay Or Now.TimeOfDay > CDate(hs.Sunset).TimeOfDay
        '
        '
        Dim WxAlerts As String = hs.CAPIGetStatus(hs.GetDeviceRefByName("weather Alerts weatherXML Saint Louis Last Alert")).Status
        Dim WxAlertsOld As String = hs.DeviceStringByName("weather Alerts weatherXML Saint Louis Last Alert")

        hs.WriteLog("WeatherAlert.vb", Parms)
        hs.RunScriptFunc("SendToTablet.vb", "Main", "DisplayWeatherAlerts", True, True)
        '
        If Now.Hour > 8 And Now.Hour < 22 Then hs.SpeakEx(37, ("There is a new weather alert"), True, "")

    End Sub


End Class
