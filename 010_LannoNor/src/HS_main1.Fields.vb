' Holds the form's shared shutdown flag, two timers and a scheduler reference, the last three
' declared WithEvents so their events can be bound with Handles clauses.
Imports System.ServiceProcess

Partial Public NotInheritable Class HS_main1
    Inherits System.Windows.Forms.Form
    Implements Scheduler.IAdminMessageReceiver

    ' for shutdown
    Private Shared WM_QUERYENDSESSION As Integer = &H11
    Private Shared systemShutdown As Boolean = False

    ''' <summary>
    ''' This timer raises Elapsed on a thread-pool thread unless SynchronizingObject is set, whereas
    ''' the Forms timer below ticks on the UI thread.
    ''' </summary>
    Private WithEvents ServiceTimer As New System.Timers.Timer

    Private WithEvents gSC_main As Scheduler.SC_main

    Private WithEvents logtimer As New System.Windows.Forms.Timer

End Class
