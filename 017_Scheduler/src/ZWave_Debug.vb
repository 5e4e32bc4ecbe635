Option Strict Off
Option Explicit On

' The Z-Wave debug trace. Bit 64 (&H40) of gDebug turns it on; the Z-Wave files test that bit
' under several names (DEBUG_Enum.DEBUG_ZWAVE, debug_flag.zwave_console, Debug.Z_Wave,
' DebugLevels.ZW, DebugTypes.eDebugType.Z_Wave, DebugVals.ZWV_Debug), each declared below where
' its file reads it.

Partial Module Global_Utils

    ''' <summary>
    ''' The value of the Z-Wave bit of gDebug.
    ''' </summary>
    Friend Const DEBUG_ZWAVE_BIT As Integer = 64

    ''' <summary>
    ''' Z-Wave trace line (bit 64 of gDebug).
    ''' </summary>
    Public Sub fDEBUG_ZW(ByVal txt As String)
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            WriteDebugLog(txt, DEBUG_ZWAVE_BIT)
        End If
    End Sub

    ''' <summary>
    ''' Z-Wave trace of the raw bytes sent and received.
    ''' </summary>
    Public Sub fDEBUG_ZW_RAW(ByVal txt As String)
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            WriteDebugLog(txt, DEBUG_ZWAVE_BIT, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Z-Wave trace of the worker threads (start, stop, waits).
    ''' </summary>
    Public Sub fDEBUG_ZW_THREAD(ByVal txt As String)
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            WriteDebugLog(txt, DEBUG_ZWAVE_BIT, False, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Z-Wave trace of the command queue (ExecThreadProc).
    ''' </summary>
    Public Sub fDEBUG_ZW_EXEC(ByVal txt As String)
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            WriteDebugLog(txt, DEBUG_ZWAVE_BIT, False, False, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Z-Wave trace of the serial/TCP link to the interface.
    ''' </summary>
    Public Sub fDEBUG_ZW_COMM(ByVal txt As String)
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            WriteDebugLog(txt, DEBUG_ZWAVE_BIT, False, False, False, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Trace of the Z-Wave security layer (keys, nonces, encapsulation), written with the Z-Wave
    ''' trace.
    ''' </summary>
    Public Sub WriteZWSecureLog(ByVal txt As String)
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then
            WriteDebugLog("SECURITY: " & txt, DEBUG_ZWAVE_BIT)
        End If
    End Sub

End Module

Partial Public Class clsZwave

    Friend Enum DEBUG_Enum As Integer
        DEBUG_ZWAVE = 64
    End Enum

    Friend Enum debug_flag As Integer
        zwave_console = 64
    End Enum

    ''' <summary>
    ''' Read as debug.Z_Wave inside clsZwave (clsZwave.LevelEvents).
    ''' </summary>
    Friend Enum Debug As Integer
        Z_Wave = 64
    End Enum

End Class

Partial Public Class ZwaveAPI

    Public Enum DebugLevels As Integer
        ZW = 64
    End Enum

    Friend NotInheritable Class DebugTypes
        Friend Enum eDebugType As Integer
            Z_Wave = 64
        End Enum
    End Class

    ''' <summary>
    ''' The type byte of a serial-API frame: a request (also the unsolicited frames and callbacks
    ''' from the controller) or the response to a request.
    ''' </summary>
    Friend Enum FrameTypes As Byte
        Request = 0
        Response = 1
    End Enum

End Class

Partial Module ZWave_Devices

    Friend Enum DebugVals As Integer
        ZWV_Debug = 64
    End Enum

End Module
