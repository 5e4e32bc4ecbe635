' Declares DeviceGridCard as an empty class with no members.
Namespace Classes.Model.Devices
    Public Class DeviceGridCard

    End Class

End Namespace
