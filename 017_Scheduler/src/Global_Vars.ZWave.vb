Imports System.Threading

''' <summary>
''' The shared state of the Z-Wave controller replication (ZWave_ControllerFunc) and of the
''' handheld remote's location table, beside the Z-Wave globals in Global_Vars.vb.
''' </summary>
Partial Module Global_Vars

#Region "Z-Wave controller replication"
    ''' <summary>
    ''' True while a replication to a handheld remote exchanges its application data (the device,
    ''' scene and location tables) with the program, not only the node list.
    ''' </summary>
    Friend Cooper_Controller_Exchange As Boolean
    ''' <summary>
    ''' The thread that finishes a replication (Replicate_Finish); while it runs no other
    ''' replication starts.
    ''' </summary>
    Friend ReplicateFinishThread As Thread
    ''' <summary>
    ''' The standard location names the remote offers besides the device locations (index 0 is
    ''' the whole house); Nothing when no list was loaded.
    ''' </summary>
    Friend FixedLocations As String()
#End Region

End Module
