''' <summary>
''' The list of devices whose full name contains the text of the main window's search box
''' (frmMain.txtSearch_TextChanged fills it and shows the form). Choosing an entry shows that
''' device in the main window.
''' </summary>
Public Class frmSearch

    ''' <summary>
    ''' Must be set by the owner before an entry is chosen, since choosing writes to its combo boxes.
    ''' </summary>
    Friend MainForm As frmMain

    Private Sub lstSearchResults_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSearchResults.SelectedIndexChanged
        ' Refilling the list clears the selection, which reports index -1.
        If lstSearchResults.SelectedIndex < 0 Then Exit Sub
        ShowDevice(lstSearchResults.SelectedItem.ToString)
    End Sub

    ''' <summary>
    ''' Selects the device of this G.colDevices key in the main window's Location2, Location and
    ''' Name lists, each of which refills the next (frmMain's combo chain). A key that is not in the
    ''' list, or a value that a list does not hold, leaves the selection as it is.
    ''' </summary>
    Friend Sub ShowDevice(ByVal key As String)
        Dim fields As String() = Nothing
        If Not G.colDevices.TryGetValue(key, fields) Then Exit Sub

        Dim i As Integer = MainForm.cboLocation2.FindStringExact(fields(1))
        If i < 0 Then Exit Sub
        MainForm.cboLocation2.SelectedIndex = i
        i = MainForm.cboLocation1.FindStringExact(fields(0))
        If i < 0 Then Exit Sub
        MainForm.cboLocation1.SelectedIndex = i
        i = MainForm.cboName.FindStringExact(fields(2))
        If i < 0 Then Exit Sub
        MainForm.cboName.SelectedIndex = i
    End Sub

    ''' <summary>
    ''' Each time the list is shown it is placed below the main window's search box, so it does not
    ''' cover the box that is being typed into.
    ''' </summary>
    Private Sub frmSearch_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Not Me.Visible OrElse MainForm Is Nothing Then Exit Sub
        Me.Location = MainForm.txtSearch.PointToScreen(New Point(0, MainForm.txtSearch.Height))
    End Sub

    Private Sub frmSearch_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing with the [X] only hides the form, so it is reused for the next search.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

End Class
