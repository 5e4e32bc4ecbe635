''' <summary>
''' Error dialog whose buttons close the form, open the support request page in the default browser,
''' or copy the whole message to the clipboard. Every handler swallows any exception, so the dialog
''' never raises one itself.
''' </summary>
Public Class FrmError

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Try
            Me.Close()
        Catch
        End Try
    End Sub

    Private Sub GoToInstantHelpDeskRequest(ByVal sender As System.Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            System.Diagnostics.Process.Start("http://www.bravobex.com/support/instant_helpdesk_request.htm")
        Catch
        End Try
    End Sub

    Private Sub CopyToClip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToClip.Click
        Try
            ' Focus and SelectAll come first so that Copy takes the entire text. Setting
            ' SelectionLength to 0 afterwards leaves the text unhighlighted.
            TxtMessage.Focus()
            TxtMessage.SelectAll()
            TxtMessage.Copy()
            TxtMessage.SelectionLength = 0
        Catch
        End Try
    End Sub

    Private Sub ReportButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReportButton.Click
        Try
            System.Diagnostics.Process.Start("http://www.bravobex.com/support/instant_helpdesk_request.htm")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Focus is set in Shown rather than Load because controls can only take focus once the form is
    ''' visible.
    ''' </summary>
    Private Sub FrmError_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Try
            Me.CopyToClip.Focus()
        Catch
        End Try
    End Sub
End Class
