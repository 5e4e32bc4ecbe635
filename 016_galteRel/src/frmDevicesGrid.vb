Option Explicit On 
Imports System
Imports System.IO


Public Class frmDevicesGrid
    ''' <summary>
    ''' Must be set by the owner before any row is clicked, since the cell click writes to its combo
    ''' boxes.
    ''' </summary>
    Friend MainForm As frmMain

    Private Sub btnCloseDevicesForm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseDevicesForm.Click
        Me.Hide()
    End Sub

    Private Sub grdDevices_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdDevices.CellClick
        'select row based on string matching in combo box lists
        Dim r As Integer
        Dim s As String
        r = e.RowIndex
        ' A header click reports row index -1.
        If r < 0 Then
            Exit Sub            'not on an actual row
        End If
        'set each selction based on coresponding cell in the row
        s = Convert.ToString(grdDevices.Rows(r).Cells(0).Value)       'column 0
        ' FindStringExact returns -1 when there is no match, which clears that combo's selection.
        MainForm.cboLocation2.SelectedIndex = MainForm.cboLocation2.FindStringExact(s.Trim)
        s = Convert.ToString(grdDevices.Rows(r).Cells(1).Value)       'column 1
        System.Threading.Thread.Sleep(100)
        MainForm.cboLocation1.SelectedIndex = MainForm.cboLocation1.FindStringExact(s.Trim)
        System.Threading.Thread.Sleep(100)
        s = Convert.ToString(grdDevices.Rows(r).Cells(2).Value)       'column 2
        MainForm.cboName.SelectedIndex = MainForm.cboName.FindStringExact(s.Trim)

    End Sub

    Private Sub frmDevicesGrid_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing with the [X] only hides the form, so it and its grid stay alive for the next
        ' show. Other close reasons, such as shutdown, let it be destroyed.
        If e.CloseReason = CloseReason.UserClosing Then
            'user clicked on the [X] for the window
            'we just want to hide the GUI
            e.Cancel = True
            Me.Hide()
            Exit Sub
        End If
        'other events will permit the window to be destroyed
    End Sub

    Private Sub btnSaveDevices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDevices.Click
        'save list of all devices to file, using long form name for column headers
        Dim sBuff As String
        Dim sFolder As String
        Dim fwNewCsv As System.IO.StreamWriter = Nothing
        Dim col As DataGridViewColumn
        Dim row As DataGridViewRow
        Dim cell As DataGridViewCell

        Try
            If dlgCsvFolder.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            sFolder = dlgCsvFolder.SelectedPath
            ' False means any existing HSdevices.csv in that folder is overwritten, not appended
            ' to.
            fwNewCsv = My.Computer.FileSystem.OpenTextFileWriter(sFolder & "\HSdevices.csv", False)
            'first write Column names for first line
            sBuff = ""
            'dump each column heading to buffer
            For Each col In grdDevices.Columns
                sBuff = sBuff & Chr(34) & col.HeaderText & Chr(34) & ","
            Next
            'trim last comma
            sBuff = sBuff.Substring(0, sBuff.Length - 1)
            ' Columns and row.Cells both run in index order, so headers line up with values
            ' whatever the display order.
            fwNewCsv.WriteLine(sBuff)
            'now dump each line of grid to file
            For Each row In grdDevices.Rows
                'dump a line to buffer
                sBuff = ""
                For Each cell In row.Cells
                    sBuff = sBuff & Chr(34) & Convert.ToString(cell.Value).Replace("""", """""") & Chr(34) & ","
                Next
                'trim last comma
                sBuff = sBuff.Substring(0, sBuff.Length - 1)
                'write to file
                fwNewCsv.WriteLine(sBuff)
            Next row
            fwNewCsv.Close()
        Catch ex As Exception
            If fwNewCsv IsNot Nothing Then
                Try
                    fwNewCsv.Close()
                Catch
                End Try
            End If
            MsgBox("Exception writing CSV file." & vbCrLf & vbCrLf & ex.Message, , "galteRel")
        End Try

    End Sub

    Private Sub frmDevicesGrid_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        grdDevices.Width = Me.Width - 25
    End Sub

End Class
