''' <summary>
''' The connection to the server and the clipboard guard that the main window uses.
''' </summary>
Module Util

    ''' <summary>
    ''' The server's API, through the connection that frmConnect opened (frmMain.OpenHsConnection).
    ''' frmMain calls it as hs.
    ''' </summary>
    Friend hs As HomeSeerAPI.IHSApplication

    ''' <summary>
    ''' True while frmMain.UpdateClipboard writes to the clipboard; a nested call returns at once.
    ''' </summary>
    Friend WritingToClipBoard As Boolean = False

End Module
