#If False Then ' Out of the build: HomeSeerAPI.RemoteHost (Api/LegacyTypes.vb) is the copy in use: the same fields, with the speaker callback (IFromSpeaker) as client.
Public Class RemoteHost
   Public uri As String = ""
   Public hostname As String = ""
   Public instance As String = ""
   Public client As IMessageReceiver
   Public vr As clsVR
   Public ipaddr As String = ""
   Public SpeakingCount As Integer
   Public LastBusyCheck As DateTime
   Public valid As Boolean
   ''' <summary>
   ''' A per-host object that callers can use with SyncLock.
   ''' </summary>
   Public Lock As New Object
End Class
#End If
