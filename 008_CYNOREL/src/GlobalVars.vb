''' <summary>
''' Shares one program-wide gscmain field, which is Nothing until it is assigned.
''' </summary>
Public Module GlobalVars
    Public gscmain As Scheduler.SC_Main
End Module
