''' <summary>
''' Program-wide state: the start-up flag that keeps frmMain_Move from saving the window position,
''' the debug log, the main window, and what frmConnect leaves behind when it has connected (the
''' connection flag and the device list).
''' </summary>
Module G

    ''' <summary>
    ''' Set in frmMain_Load and cleared in tmrStartup_Tick once the window is placed and shown.
    ''' </summary>
    Friend ProgramStartingUp As Boolean = False

    ''' <summary>
    ''' The debug log (galteRelDEBUG.txt in the user's application data folder) that frmMain.Log
    ''' writes to while the Debug setting is on.
    ''' </summary>
    Friend DebugFile As String = ""
    Friend DebugWriter As System.IO.StreamWriter

    ''' <summary>
    ''' The main window; set before frmConnect opens, which connects through it.
    ''' </summary>
    Friend mf As frmMain

    ''' <summary>
    ''' Set by frmConnect when a connection was made and the device list was read. frmMain ends the
    ''' program when it is still False after the dialog.
    ''' </summary>
    Friend HsConnected As Boolean = False

    ''' <summary>
    ''' Every device of the server, keyed by its full name (Location2, Location and Name joined by
    ''' spaces and trimmed, the name the device is looked up by). The value holds eight fields:
    ''' 0 Location, 1 Location2, 2 Name, 3 device ref, 4 Address, 5 Code, 6 Type String,
    ''' 7 Interface.
    ''' </summary>
    Friend colDevices As New Dictionary(Of String, String())

End Module
