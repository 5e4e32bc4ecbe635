' Stand-in for the PCI voice card's driver (one object per phone line on the card). All of its
' behaviour is that of PhoneLineDriver: driven over the loopback control port, WAV audio.
Public Class hspci
    Inherits PhoneLineDriver

    Public Sub New()
        MyBase.New("hspci")
    End Sub
End Class
