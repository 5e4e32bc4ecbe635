' Starts a Sentry, then runs its check on a timer whose interval is CheckInterval seconds, while
' the main thread sleeps forever.
Imports System.Diagnostics.Process

Module Module1
    Private WithEvents CheckTimer As New Timers.Timer
    Private sn As Sentry


    Sub Main()
        CheckTimer.Enabled = False
        sn = New Sentry()
        sn.Init()
        CheckTimer.Interval = sn.CheckInterval * 1000
        CheckTimer.Enabled = True
        While True
            Threading.Thread.Sleep(500)
        End While
    End Sub

    Private Sub CheckTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles CheckTimer.Elapsed
        ' The timer is stopped during each check so runs never overlap. Finally restarts it even
        ' if the check throws.
        CheckTimer.Enabled = False
        Try
            sn.CheckFromTimer()
        Finally
            CheckTimer.Enabled = True
        End Try
    End Sub

    Function FixPath(path As String) As String
        ' Returns the path unchanged.
        Return path
    End Function

End Module
