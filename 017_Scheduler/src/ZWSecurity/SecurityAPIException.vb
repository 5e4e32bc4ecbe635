' Exception type for the security API, deriving directly from Exception, with three constructors
' forwarding message and inner exception.
Option Strict On
Namespace ZWSecurity
Public Class SecurityAPIException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal describe As String)
        MyBase.New(describe)
    End Sub

    Public Sub New(ByVal describe As String, ByVal innerException As Exception)
        MyBase.New(describe, innerException)
    End Sub

End Class
End Namespace
