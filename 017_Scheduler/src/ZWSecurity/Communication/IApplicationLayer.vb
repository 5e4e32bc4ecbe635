' Supplies random bytes for a requested count and raises separate events for application, slave
' and unknown commands.
Namespace ZWSecurity.Communication
Public Interface IApplicationLayer

    Function ZWaveGetRandomNumber(ByVal randomBytes As Integer) As Byte()

    Event ApplicationCommandEvent As EventHandler(Of ApplicationCommandEventArgs)

    Event ApplicationSlaveCommandEvent As EventHandler(Of ApplicationSlaveCommandEventArgs)

    Event UnknownCommandEvent As EventHandler(Of UnknownCommandEventArgs)

End Interface
End Namespace
