Public Class HsTouchParms
    'Srings calling this format can only pass 3 parms

    Public Sub Main(ByVal ParmArray() As String)
        ' ParmArray must hold at least three elements or indexing fails.
        Dim aString As String = ParmArray(0)
        Dim bString As String = ParmArray(1)
        Dim cString As String = ParmArray(2)
    End Sub
End Class
