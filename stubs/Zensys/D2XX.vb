' Stand-in for the USB-serial chip driver module (D2XX_Unit_NET) through which the core talks to
' a USB Z-Wave stick when its COM port setting is 0. No such driver or device exists here: the
' device list is empty, so opening fails as the driver reports a missing device, and every call
' on a handle reports the handle as invalid.

Public Module D2XX_Unit_NET

    ' Status values of the driver.
    Private Const FT_OK As Integer = 0
    Private Const FT_INVALID_HANDLE As Integer = 1
    Private Const FT_DEVICE_NOT_FOUND As Integer = 2

    ''' <summary>Handle of the open device; -1 while none is open.</summary>
    Public FT_Handle As Integer = -1
    Public FT_Status As Integer
    Public FT_Device_Count As Integer
    Public FT_Description As String = ""
    Public FT_RxQ_Bytes As Integer
    Public FT_In_Buffer() As Byte = New Byte(4095) {}

    ''' <summary>Number of attached devices: none.</summary>
    Public Function FT_GetNumberOfDevices(ByRef count As Integer, ByVal arg2 As String, ByVal flags As Integer) As Integer
        count = 0
        Return FT_OK
    End Function

    ''' <summary>Description of the device at index: there is no device at any index.</summary>
    Public Function FT_GetDeviceString(ByVal index As Integer, ByRef description As String, ByVal flags As Integer) As Integer
        Return FT_DEVICE_NOT_FOUND
    End Function

    Public Function FT_OpenByIndex(ByVal index As Integer, ByRef handle As Integer) As Integer
        handle = -1
        Return FT_DEVICE_NOT_FOUND
    End Function

    Public Function FT_Close(ByVal handle As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_ResetDevice(ByVal handle As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_Purge(ByVal handle As Integer, ByVal mask As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetBaudRate(ByVal handle As Integer, ByVal baudRate As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetDataCharacteristics(ByVal handle As Integer, ByVal wordLength As Byte, ByVal stopBits As Byte, ByVal parity As Byte) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetFlowControl(ByVal handle As Integer, ByVal flowControl As Integer, ByVal xon As Byte, ByVal xoff As Byte) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetRts(ByVal handle As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetDtr(ByVal handle As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_SetTimeouts(ByVal handle As Integer, ByVal readTimeout As Integer, ByVal writeTimeout As Integer) As Integer
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_GetQueueStatus(ByVal handle As Integer, ByRef rxBytes As Integer) As Integer
        rxBytes = 0
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_Read_Bytes(ByVal handle As Integer, ByRef buffer() As Byte, ByVal count As Integer, ByRef bytesReturned As Integer) As Integer
        bytesReturned = 0
        Return FT_INVALID_HANDLE
    End Function

    Public Function FT_Write_Bytes(ByVal handle As Integer, ByVal buffer() As Byte, ByVal count As Integer, ByRef bytesWritten As Integer) As Integer
        bytesWritten = 0
        Return FT_INVALID_HANDLE
    End Function

End Module
