' Serializable speaker client record: host, instance, IP address and an HSTouch flag.
Namespace Classes
    <Serializable()> _
    Public Class clsSpeakerClientInfo
        Public Host As String = ""
        Public Instance As String = ""
        Public IPAddress As String = ""
        Public HSTouch As Boolean = False
    End Class
End Namespace
