Namespace Classes
    ''' <summary>
    ''' Bits of Global_Vars.gDebug (tested as gDebug And DebugType.X).
    ''' </summary>
    <Flags()>
    Public Enum DebugType
        ''' <summary>
        ''' Web server traces (fDEBUG_SERVER), the bit the web server also tests as 512.
        ''' </summary>
        DEBUG_SERVER = 512
    End Enum
End Namespace
