''' <summary>
''' A dialog that shows an error message in TxtMessage and lets the user close it, copy the whole
''' message to the clipboard, or open a support request web page in the default browser from either
''' the link label or the report button. Each handler wraps its work in Try with an empty Catch, so
''' any failure leaves the form as it was without a message.
''' </summary>
Public Class FrmError
    Private Sub OKButton_Click(sender As System.Object, e As System.EventArgs) Handles OKButton.Click
        Try
            Me.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GoToInstantHelpDeskRequest(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            System.Diagnostics.Process.Start("http://www.bravobex.com/support/instant_helpdesk_request.htm")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub CopyToClip_Click(sender As System.Object, e As System.EventArgs) Handles CopyToClip.Click
        Try
            Me.TxtMessage.Focus()
            ' Selects all the text so that Copy puts the whole message on the clipboard, then sets
            ' SelectionLength to 0 so the text is no longer highlighted.
            Me.TxtMessage.SelectAll()
            Me.TxtMessage.Copy()
            Me.TxtMessage.SelectionLength = 0
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ReportButton_Click(sender As System.Object, e As System.EventArgs) Handles ReportButton.Click
        Try
            System.Diagnostics.Process.Start("http://www.bravobex.com/support/instant_helpdesk_request.htm")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub FrmError_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
        Try
            ' Once the form is visible, gives the copy button the initial focus.
            Me.CopyToClip.Focus()
        Catch ex As Exception
        End Try
    End Sub
End Class
