Option Strict On
Option Explicit On


Namespace My

    ''' <summary>
    ''' The speaker's start: FrmSpeaker is the main window (it puts itself in the tray); the program
    ''' ends when it closes. Several copies may run, one per instance name given on the command line.
    ''' </summary>
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Speaker.FrmSpeaker
        End Sub
    End Class
End Namespace
