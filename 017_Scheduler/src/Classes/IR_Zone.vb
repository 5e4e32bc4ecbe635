' Serializable name for one zone number on an IR interface.
Namespace Classes
    <Serializable()> _
    Public Class IR_Zone
        Public IR_Interface As String = ""
        Public Zone As Integer = -1
        Public Zone_Name As String = ""
    End Class
End Namespace
