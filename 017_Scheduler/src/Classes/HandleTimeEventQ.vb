' Plain data holders: an event with the reason and time it is handled for, plus voice host and
' command, and a thread's type, names, state and ID.
Imports System.Threading
Imports HomeSeerAPI

Namespace Classes
Public Class HandleTimeEventQ
    Friend ev As EventClass
    Public Reason As String
    Public ref_time As Date
    Public host As String        'for voice command
    Public voice_command As String   'for voice command

End Class

Public Class HSThreadInfo
    Public ThreadType As String = ""
    Public ThreadName As String = ""
    Public ThreadDate As System.DateTime
    Public ThreadState As String = ""
    Public OriginalName As String = ""
    Public ManagedThreadID As Integer = -1
End Class
End Namespace
