Imports System.Net.Sockets
Imports System.Runtime.InteropServices

''' <summary>
''' The joins the other pieces of the window leave open: the operating-system call of the edition
''' check where it cannot be made, the service found through its admin link where the system has
''' no service control, the two SC_main events nothing else handles, and the licence registration
''' dialogs (CYNOREL) opened from the Help menu.
''' </summary>
Partial Public NotInheritable Class HS_main1
    Inherits System.Windows.Forms.Form
    Implements Scheduler.IAdminMessageReceiver

    ''' <summary>
    ''' The port of the service's admin link (StartAdminRemoting in the core, ConnectToService).
    ''' </summary>
    Private Const SERVICE_ADMIN_PORT As Integer = 8739

    ''' <summary>
    ''' GetVersionEx as the load routine calls it. Where kernel32 does not exist (or lacks the entry
    ''' point) the call cannot be made, which counts as the call failing: 0, so the edition check is
    ''' skipped as it is for any failed call and start-up goes on.
    ''' </summary>
    Private Function GetVersionEx(ByRef osvi As OSVERSIONINFOEX) As Integer
        Try
            Return Kernel32GetVersionEx(osvi)
        Catch ex As DllNotFoundException
            Return 0
        Catch ex As EntryPointNotFoundException
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' True when the service's admin link answers on this machine, i.e. the core runs as the
    ''' service here. Only a core started as a service opens this port, so this is how the window
    ''' finds the running service where the service controller is not available.
    ''' </summary>
    Private Function ServiceAnswers() As Boolean
        Try
            Using probe As New TcpClient
                Dim ar As IAsyncResult = probe.BeginConnect("127.0.0.1", SERVICE_ADMIN_PORT, Nothing, Nothing)
                If ar.AsyncWaitHandle.WaitOne(1000) AndAlso probe.Connected Then
                    probe.EndConnect(ar)
                    Return True
                End If
            End Using
        Catch ex As Exception
        End Try
        Return False
    End Function

#Region "SwitchTab, ForceFront"

    ''' <summary>
    ''' The core asks the window to show one of its views. The log is the window's only view, so the
    ''' window is shown with it, in front.
    ''' </summary>
    Private Sub gSC_main_SwitchTab(ByVal tab As Short) Handles gSC_main.SwitchTab
        If Me.InvokeRequired Then
            Me.Invoke(New ForceFormFrontDelegate(AddressOf ForceFormFront), New Object() {0})
        Else
            ForceFormFront(0)
        End If
    End Sub

    ''' <summary>
    ''' The core asks the window to come to the front.
    ''' </summary>
    Private Sub gSC_main_ForceFront(ByVal hwnd As Integer) Handles gSC_main.ForceFront
        If Me.InvokeRequired Then
            Me.Invoke(New ForceFormFrontDelegate(AddressOf ForceFormFront), New Object() {hwnd})
        Else
            ForceFormFront(hwnd)
        End If
    End Sub

    ''' <summary>
    ''' Shows the window (also from the tray), restored to its normal size, and activates it.
    ''' </summary>
    Private Sub ForceFormFront(ByVal hwnd As Integer)
        Try
            Me.Show()
            If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
            Me.BringToFront()
            Me.Activate()
        Catch ex As Exception
            WriteMonLocal("Error", "Bringing the window to the front: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Licence registration"

    ''' <summary>
    ''' Help menu item that opens the licence registration dialog; added to the Help menu the first
    ''' time the menu opens, above About.
    ''' </summary>
    Private WithEvents SubMenuRegister As New ToolStripMenuItem("Register License ...")

    Private Sub MenuHelp_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelp.DropDownOpening
        If MenuHelp.DropDownItems.Contains(SubMenuRegister) Then Exit Sub
        Dim at As Integer = MenuHelp.DropDownItems.IndexOf(SubMenuAbout)
        If at < 0 Then at = MenuHelp.DropDownItems.Count
        MenuHelp.DropDownItems.Insert(at, SubMenuRegister)
    End Sub

    Private Sub SubMenuRegister_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SubMenuRegister.Click
        ShowLicenseDialog()
    End Sub

    ''' <summary>
    ''' Opens the licence dialog on the running core (local or the service). After a registration
    ''' that went through, the core's registration page is opened for the owner's details.
    ''' </summary>
    Friend Function ShowLicenseDialog() As DialogResult
        Dim result As DialogResult = DialogResult.Cancel
        If gSC_main Is Nothing Then Return result
        Try
            CYNOREL.GlobalVars.gscmain = gSC_main
            Using dlg As New CYNOREL.DlgLicense
                result = dlg.ShowDialog(Me)
            End Using
            If result = DialogResult.OK AndAlso gSC_main.NeedToDisplayRegistrationPage Then
                gSC_main.NeedToDisplayRegistrationPage = False
                LaunchBrowser("/registration?page=userinfo")
            End If
        Catch ex As Exception
            WriteMonLocal("Error", "Licence registration: " & ex.Message)
        End Try
        Return result
    End Function

#End Region

End Class
