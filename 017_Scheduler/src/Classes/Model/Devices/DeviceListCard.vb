' Declares DeviceListCard as an empty class with no members.
Namespace Classes.Model.Devices
    Public Class DeviceListCard

    End Class
End Namespace
