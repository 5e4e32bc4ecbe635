Namespace Classes
    ' used to populate device sort fields
    Public Class clsSortFields
        Public FieldName As String
        Public FieldLabel As String
        Public FieldNumber As Short
    End Class
End Namespace
