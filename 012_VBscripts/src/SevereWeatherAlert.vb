' Announces a fixed severe weather warning through SpeakEx, whatever Parms holds and whatever the
' time of day.
#Region "Imports"
Imports System
Imports System.Data.SqlClient
Imports Scheduler
Imports System.Exception
Imports HomeSeerAPI
#End Region

Class SevereWeatherAlert

    Sub Main(Parms As String)
        'MainBrain/SevereWeatherAlert.vb
        Dim IsNight As Boolean = Now.TimeOfDay < CDate(hs.Sunrise).TimeOfDay Or Now.TimeOfDay > CDate(hs.Sunset).TimeOfDay
        '
        hs.SpeakEx(37, ("warning,,severe weather alert"), True, "")

    End Sub


End Class
