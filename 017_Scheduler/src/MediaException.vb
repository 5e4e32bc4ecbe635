''' <summary>
''' Exception with only a message constructor; ToString gives a labelled message followed by the
''' stack trace.
''' </summary>
Public Class MediaException
Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Overrides Function ToString() As String
        Return "MediaException: " & MyBase.Message & " " & MyBase.StackTrace
    End Function

End Class
