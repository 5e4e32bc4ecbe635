' Serializable pair of name and value strings. Each property just stores and returns its backing
' field with no checks, so either one may be Nothing.
Namespace Classes
    <Serializable()> _
    Public Class clsPair

        Private mvarName As String 'local copy
        Private mvarValue As String
        Public Property Name() As String
            Get
                Name = mvarName
            End Get
            Set(ByVal Value As String)
                mvarName = Value
            End Set
        End Property
        Public Property Value() As String
            Get
                Value = mvarValue
            End Get
            Set(ByVal _value As String)
                mvarValue = _value
            End Set
        End Property
    End Class
End Namespace
