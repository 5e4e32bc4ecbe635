''' <summary>
''' Picks the device flag for a copied snippet (frmMain.GetMiscField fills cboMiscFields, selects
''' the first and opens this as a dialog). The chosen position is read from cboMiscFields after the
''' dialog closes.
''' </summary>
Public Class frmMiscFields

    ''' <summary>
    ''' The main window, set by its owner.
    ''' </summary>
    Friend MainForm As frmMain

End Class
