' Declares ThermostatGridCard as an empty class with no members.
Namespace Classes.Model.Devices
    Public Class ThermostatGridCard
    End Class
End Namespace
