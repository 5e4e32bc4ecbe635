' Collects text pieces in one StringBuilder and exposes them to COM callers. Callers add text with
' Add, read the joined result through value, and clear the buffer with Reset or Empty.
Imports System.Text
Namespace Classes
''' <summary>
''' The ComVisible attribute lets COM clients create this class and call its members.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> Public Class clsString
    Private m_arrString As StringBuilder

    Public Sub New()
        MyBase.New()
        m_arrString = New StringBuilder
    End Sub
    <Runtime.InteropServices.ComVisible(True)> Public Sub Reset()
        ' Setting Length to zero clears the text but keeps the builder's allocated capacity for
        ' reuse.
        m_arrString.Length = 0
    End Sub
    <Runtime.InteropServices.ComVisible(True)> Public Sub Empty()
        ' Does the same as Reset.
        m_arrString.Length = 0
    End Sub
    <Runtime.InteropServices.ComVisible(True)> ReadOnly Property value() As String
        Get
            Return m_arrString.ToString
        End Get
    End Property
    <Runtime.InteropServices.ComVisible(True)> Public Sub Add(ByVal strValue As String)
        ' Appends in call order, so value returns the pieces joined with no separators.
        m_arrString.Append(strValue)
    End Sub

End Class
End Namespace
