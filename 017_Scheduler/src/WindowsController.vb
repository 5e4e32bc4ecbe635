Option Strict On
Option Explicit On

' Stands in for the Windows session helper that the API's WindowsShutdownSystem,
' WindowsRebootSystem and WindowsLogoffSystem call (Org.Mentalis.Utilities.WindowsController).
' Ending the Windows session or shutting the machine down is a Windows call that cannot be made
' here, so it counts as failing; the callers then go on as after a failed call.

Namespace Org.Mentalis.Utilities

    ''' <summary>
    ''' How the session ends.
    ''' </summary>
    Public Enum RestartOptions
        LogOff = 0
        ShutDown = 1
        Reboot = 2
    End Enum

    Public NotInheritable Class WindowsController

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Ends the session or shuts the machine down (Force: without asking the running programs);
        ''' False when it could not be done, as always here.
        ''' </summary>
        Public Shared Function ExitWindows(ByVal how As RestartOptions, ByVal Force As Boolean) As Boolean
            Return False
        End Function

    End Class

End Namespace
