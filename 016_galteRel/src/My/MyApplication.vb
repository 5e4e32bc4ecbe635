' Forwards the first command-line argument of any later launch to the main form of the instance
' that is already running.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            If e.CommandLine.Count > 0 Then
                Dim frm As Global.galteRel.frmMain = TryCast(My.Application.MainForm, Global.galteRel.frmMain)
                ' Any arguments after the first are ignored.
                frm.HandleCommandLine(e.CommandLine(0))
            End If
        End Sub

    End Class

End Namespace
