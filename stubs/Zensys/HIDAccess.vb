' Stand-in for the USB-HID access class (USBHID.HIDAccess) through which the core talks to a
' Z-Wave controller of the HID kind. No such device is reachable here: Connect fails, and so do
' reads and writes, as nothing is ever connected; the receive loop (zwaveapi_usb_COM) catches
' that and retries later.

Namespace Scheduler.USBHID

    Public Class HIDAccess

        ''' <summary>
        ''' The last report read; its payload starts at offset 2.
        ''' </summary>
        Public RcvBuffer() As Byte = New Byte(63) {}

        ''' <summary>Opens the controller; throws as none is attached.</summary>
        Public Sub Connect()
            Throw New System.IO.IOException("No USB HID Z-Wave controller is attached.")
        End Sub

        ''' <summary>Reads one report into RcvBuffer and returns its payload length.</summary>
        Public Function ReadData() As Integer
            Throw New InvalidOperationException("The USB HID device is not connected.")
        End Function

        ''' <summary>Sends count bytes of buf as one report.</summary>
        Public Sub WriteData(ByVal buf() As Byte, ByVal count As Integer)
            Throw New InvalidOperationException("The USB HID device is not connected.")
        End Sub

    End Class

End Namespace
