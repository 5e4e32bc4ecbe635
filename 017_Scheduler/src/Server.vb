Imports System.IO

''' <summary>
''' Provides server-side utility methods.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class Server
    Private mvarScriptTimeout As Short
    ''' <summary>
    ''' Placeholder for URL encoding; does nothing.
    ''' </summary>
    Public Sub URLEncode(ByRef stringval As String)
    End Sub
    ''' <summary>
    ''' Placeholder for transferring execution to a page; does nothing.
    ''' </summary>
    Public Sub Transfer(ByRef Path As String)
    End Sub
    ''' <summary>
    ''' Returns the html folder of the program for ".", otherwise the path unchanged.
    ''' </summary>
    Function MapPath(ByRef Path As String) As String
        ' Only the exact string "." is mapped to the html folder under gExePath. Every other path,
        ' relative or absolute, comes back as it was passed in.
        If Path = "." Then
            Return gExePath & "\html"
        Else
            Return Path
        End If
    End Function
    ''' <summary>
    ''' Returns the string unchanged.
    ''' </summary>
    Function HTMLEncode(ByRef stringval As String) As String
        Return stringval
    End Function
    ''' <summary>
    ''' Placeholder for error information; does nothing.
    ''' </summary>
    Sub GetLastError()
    End Sub
    ''' <summary>
    ''' Placeholder for executing a page; does nothing.
    ''' </summary>
    Sub Execute(ByRef Path As String)
    End Sub
    ''' <summary>
    ''' The value is only stored and returned here. Nothing in this class reads it or enforces a
    ''' timeout.
    ''' </summary>
    Public Property ScriptTimeout() As Short
        Get
            ScriptTimeout = mvarScriptTimeout
        End Get
        Set(ByVal Value As Short)
            mvarScriptTimeout = Value
        End Set
    End Property

End Class
