''' <summary>
''' Enums of the older condition and device pages that the callers read from Global_Enums.
''' </summary>
Partial Public Module Global_Enums

    ''' <summary>
    ''' Day and month choices of the "day is" condition (cond_parm2 day, cond_parm3 month). The days
    ''' keep the System.DayOfWeek numbers (Sunday 0 to Saturday 6) because the page casts them to
    ''' DayOfWeek; the months run from January 1 to December 12.
    ''' </summary>
    Public Enum CD_DAY_IS_DOW
        SUNDAY = 0
        SATURDAY = 6
        DOW_WEEKDAY = 7
        DOW_WEEKEND = 8
        JANUARY = 1
        DECEMBER = 12
        ALLMONTHS = 13
    End Enum

    ''' <summary>
    ''' Bits of a status parameter of an older device page entry.
    ''' </summary>
    <Flags()>
    Public Enum enumStatusValues
        PARM_EV_SUBTITLE = &H1
    End Enum

    ''' <summary>
    ''' Bits of an event's misc value used by the older e-mail and recurring trigger pages; above the
    ''' bits of Classes.evMISC so the two never share a bit.
    ''' </summary>
    <Flags()>
    Public Enum enumMisc As UInteger
        Email_All = &H1000
        Ref_Hour = &H2000
    End Enum

    ''' <summary>
    ''' Bits of a device's misc value used by the older device list: Z_Wave is dvMISC.ZWAVE;
    ''' Device_Push takes the first unused dvMISC bit.
    ''' </summary>
    <Flags()>
    Public Enum Enum_Misc
        Z_Wave = dvMISC.ZWAVE
        Device_Push = dvMISC.MISC_UNUSED_02
    End Enum

    ''' <summary>
    ''' The bits of gDebug (tested as gDebug And DebugFlags.X), one per area whose trace they turn
    ''' on (the fDEBUG_* helpers): scripts 1, events and triggers 2, conditions 4, device status 8,
    ''' trace 16, Z-Wave 64 (the thread-pool trace shares it), plug-in calls 128, database 256,
    ''' web server and its pages 512, voice recognition 1024, e-mail 4096. Not named Debug, so
    ''' Debug.Print keeps meaning System.Diagnostics.Debug.
    ''' </summary>
    <Flags()>
    Public Enum DebugFlags As Integer
        DebugScripts = 1
        dbTrig = 2
        DebugConditions = 4
        DebugStatus = 8
        DebugTrace = 16
        ZWave = 64
        DebugPlugins = 128
        DebugDatabase = 256
        DebugServer = 512
        DebugASP = 512
        DebugVR = 1024
        DebugEmail = 4096
    End Enum

End Module
