' Declares delegate signatures for GUI callbacks. The text ones take a single String, the progress
' bar ones take a single Integer, and the rest take no arguments.
Imports System

Delegate Sub UpdateTrialMessageDelegate(ByVal msg As String)
Delegate Sub ShutdownDelegate()
Delegate Sub StartUpCompleteDelegate()
Delegate Sub LogEntryDelegate(ByVal entry As String)
Delegate Sub SetRegisterButtonTextDelegate(ByVal txt As String)
Delegate Sub EnableRegisterButtonDelegate()
Delegate Sub EnableProButtonDelegate()
Delegate Sub EnableContinueButtonDelegate()
Delegate Sub EnableButtonsDelegate()
Delegate Sub DisplayLicenseIDDelegate()
Delegate Sub ProgressBarMaxDelegate(max As Integer)
Delegate Sub ProgressBarValueDelegate(value As Integer)
Delegate Sub SetSplashDelegate()
Delegate Sub SetTextCallback(ByVal txt As String)
