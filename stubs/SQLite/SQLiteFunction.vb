' Stand-in for the System.Data.SQLite ADO.NET provider: user-defined SQL functions. A registered
' function is handed on to Mono.Data.Sqlite, which binds it on every connection opened after.
Imports System.Reflection
Imports M = Mono.Data.Sqlite

Namespace System.Data.SQLite

    Public Enum FunctionType
        Scalar = 0
    End Enum

    <AttributeUsage(AttributeTargets.Class, Inherited:=False, AllowMultiple:=True)>
    Public NotInheritable Class SQLiteFunctionAttribute
        Inherits Attribute

        Public Property Name As String
        Public Property Arguments As Integer
        Public Property FuncType As FunctionType
    End Class

    Public MustInherit Class SQLiteFunction

        ''' <summary>Computes a scalar function's result from its SQL arguments.</summary>
        Public Overridable Function Invoke(ByVal args() As Object) As Object
            Return Nothing
        End Function

        ''' <summary>Makes each SQLiteFunction attribute of the class a function of the connections opened after.</summary>
        Public Shared Sub RegisterFunction(ByVal typ As Type)
            Dim adapter As Type = GetType(FunctionAdapter(Of )).MakeGenericType(typ)
            For Each att As SQLiteFunctionAttribute In typ.GetCustomAttributes(GetType(SQLiteFunctionAttribute), False)
                M.SqliteFunction.RegisterFunction(New AttributedType(adapter, att))
            Next
        End Sub

    End Class

    ' The function as Mono.Data.Sqlite calls it: one instance of the caller's class per connection.
    Friend NotInheritable Class FunctionAdapter(Of T As {SQLiteFunction, New})
        Inherits M.SqliteFunction

        Private ReadOnly _function As New T

        ' A Boolean result goes back as SQL's 1 or 0.
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim result As Object = _function.Invoke(args)
            If TypeOf result Is Boolean Then Return If(CBool(result), 1L, 0L)
            Return result
        End Function

    End Class

    ' Shows Mono.Data.Sqlite's registration the caller's attribute as its own.
    Friend NotInheritable Class AttributedType
        Inherits TypeDelegator

        Private ReadOnly _attribute As M.SqliteFunctionAttribute

        Public Sub New(ByVal adapter As Type, ByVal att As SQLiteFunctionAttribute)
            MyBase.New(adapter)
            _attribute = New M.SqliteFunctionAttribute()
            _attribute.Name = att.Name
            _attribute.Arguments = att.Arguments
            _attribute.FuncType = CType(att.FuncType, M.FunctionType)
        End Sub

        Public Overrides Function GetCustomAttributes(ByVal attributeType As Type, ByVal inherit As Boolean) As Object()
            If attributeType Is GetType(M.SqliteFunctionAttribute) Then Return New Object() {_attribute}
            Return MyBase.GetCustomAttributes(attributeType, inherit)
        End Function

    End Class

End Namespace
