''' <summary>
''' Completes an upgrade registration started by DlgLicense. The caller sets NewLic and NewPass to
''' the new license before ShowDialog. The user enters the ID and password of the existing license,
''' which RegisterLicense receives as its third and fourth arguments. Registered reports the outcome
''' to the caller after the dialog closes.
''' </summary>
Public Class DlgLicenseUp
    Public NewLic As String = ""
    Public NewPass As String = ""
    Public Registered As Boolean = False

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.Cursor = Cursors.WaitCursor
        Refresh()
        ' Zero means success. Any other code leaves the dialog open so the old credentials can be
        ' retyped.
        Dim ret As Integer = gscmain.RegisterLicense(NewLic, NewPass, TxtID.Text, TxtPass.Text)
        If ret <> 0 Then
            'got an error
            MsgBox("Error verifying license: " & gscmain.RegistrationErrorString & " Code:" & ret.ToString, MsgBoxStyle.Exclamation, "Registration Error")
            OK_Button.Enabled = True
            Cancel_Button.Enabled = True
            Registered = False
            Me.Cursor = Cursors.Default
        Else
            ' everything registered ok
            Me.Cursor = Cursors.Default
            Dim trailmsg As String = ""
            If gscmain.IsTrial = True Then trailmsg = " trial"
            If gscmain.IsStandardEdition = True Then
                MsgBox("Registration successful, registered as CYNOREL STANDARD version " & trailmsg, MsgBoxStyle.Information, "Registration Successful")
            Else
                MsgBox("Registration successful, registered as CYNOREL PRO version " & trailmsg, MsgBoxStyle.Information, "Registration Successful")
            End If
            ' This is set before Close because DlgLicense reads it as soon as ShowDialog returns.
            Registered = True
            gscmain.NeedToDisplayRegistrationPage = True
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
