' Takes a numeric license ID and password, passes them to gscmain.RegisterLicense and acts on the
' integer result. Zero means registered. A result of 300 hands the same credentials to
' DlgLicenseUp. Any other value shows gscmain.RegistrationErrorString with the code. On success it
' sets gscmain.NeedToDisplayRegistrationPage and closes with DialogResult.OK.
Imports System.Windows.Forms
Imports System.Diagnostics

Public Class DlgLicense

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The buttons are disabled and Refresh repaints before the blocking call, so every path
        ' that leaves the dialog open must re-enable them.
        OK_Button.Enabled = False
        Cancel_Button.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Refresh()
        ' Empty or non-numeric text such as "12A4" is rejected before anything is sent.
        If IsNumeric(TxtID.Text) = False Then
            OK_Button.Enabled = True
            Cancel_Button.Enabled = True
            Me.Cursor = Cursors.Default
            MsgBox("License ID is not in the correct format, it must be a number.", MsgBoxStyle.Exclamation, "Entry Error")
            Exit Sub
        End If

        ' The last two arguments carry an existing license, which only the upgrade dialog
        ' supplies.
        Dim ret As Integer = gscmain.RegisterLicense(TxtID.Text, TxtPW.Text, "", "")
        If ret <> 0 Then
            If ret = 300 Then
                'it was an upgrade license
                Dim LicUpg As New DlgLicenseUp
                LicUpg.NewLic = TxtID.Text
                LicUpg.NewPass = TxtPW.Text
                LicUpg.ShowDialog()
                OK_Button.Enabled = True
                Cancel_Button.Enabled = True
                ' If the upgrade was cancelled or failed, this dialog stays open for another try.
                If LicUpg.Registered = True Then
                    'it worked close this guy
                    Me.Cursor = Cursors.Default
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            Else
                'got an error
                MsgBox("Error verifying license: " & gscmain.RegistrationErrorString & " Code:" & ret.ToString, MsgBoxStyle.Exclamation, "Registration Error")
                OK_Button.Enabled = True
                Cancel_Button.Enabled = True
            End If
            Me.Cursor = Cursors.Default
        Else
            Me.Cursor = Cursors.Default
            Dim trailmsg As String = ""
            If gscmain.IsTrial = True Then trailmsg = " trial"
            If gscmain.IsStandardEdition = True Then
                MsgBox("Registration successful, registered as CYNOREL STANDARD version " & trailmsg, MsgBoxStyle.Information, "Registration Successful")
            Else
                MsgBox("Registration successful, registered as CYNOREL PRO version " & trailmsg, MsgBoxStyle.Information, "Registration Successful")
            End If

            gscmain.NeedToDisplayRegistrationPage = True
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Try
            ' Any failure to start the browser is caught, so the dialog stays usable.
            Diagnostics.Process.Start("https://shop.vendor.example/collections/home-control-software")
        Catch ex As Exception

        End Try
    End Sub
End Class
