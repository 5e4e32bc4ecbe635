Namespace Classes
    Public Class clsNoLog
        ' used to tell HIF/Misc routines not to log events
        Public bNoLog As Boolean
        Public dteDate As Date
    End Class
End Namespace
