''' <summary>
''' Empty class: its constructor only calls the base constructor.
''' </summary>
Public Class ClsHSPI
    Public Sub New()
        MyBase.New()
    End Sub

End Class
