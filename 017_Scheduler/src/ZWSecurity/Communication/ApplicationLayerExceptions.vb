' Declares two exception types for the communication layer that each derive directly from
' Exception rather than from each other, so catching one never catches the other; each forwards
' its message and inner exception unchanged to the base constructors.
Option Strict On

Namespace ZWSecurity.Communication
Public Class ApplicationLayerException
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

Public Class ApplicationLayerNotSupportedException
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
