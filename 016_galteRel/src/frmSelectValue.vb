''' <summary>
''' Picks the value for a control with a range (frmMain.GetRange fills cboValues with the range's
''' steps, selects the first and opens this as a dialog). The choice is read from cboValues after
''' the dialog closes.
''' </summary>
Public Class frmSelectValue

    ''' <summary>
    ''' The main window, set by its owner.
    ''' </summary>
    Friend MainForm As frmMain

End Class
