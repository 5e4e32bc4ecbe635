' Stand-in for the System.Data.SQLite ADO.NET provider: a command parameter and the command's
' parameter list. Each parameter hands on to a Mono.Data.Sqlite parameter.
Imports System.Collections
Imports System.Data
Imports System.Data.Common
Imports M = Mono.Data.Sqlite

Namespace System.Data.SQLite

    Public NotInheritable Class SQLiteParameter
        Inherits DbParameter

        Friend ReadOnly Inner As M.SqliteParameter

        Public Sub New()
            Inner = New M.SqliteParameter()
        End Sub

        Public Sub New(ByVal parameterName As String)
            Inner = New M.SqliteParameter(parameterName)
        End Sub

        ''' <summary>
        ''' System.Data.SQLite makes this constructor public, but here it is Friend. Code outside
        ''' this assembly can get a named parameter with a value only through AddWithValue.
        ''' </summary>
        Friend Sub New(ByVal parameterName As String, ByVal value As Object)
            Inner = New M.SqliteParameter(parameterName, value)
        End Sub

        Public Overrides Property DbType As DbType
            Get
                Return Inner.DbType
            End Get
            Set(ByVal value As DbType)
                Inner.DbType = value
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            Inner.ResetDbType()
        End Sub

        Public Overrides Property Direction As ParameterDirection
            Get
                Return Inner.Direction
            End Get
            Set(ByVal value As ParameterDirection)
                Inner.Direction = value
            End Set
        End Property

        Public Overrides Property IsNullable As Boolean
            Get
                Return Inner.IsNullable
            End Get
            Set(ByVal value As Boolean)
                Inner.IsNullable = value
            End Set
        End Property

        Public Overrides Property ParameterName As String
            Get
                Return Inner.ParameterName
            End Get
            Set(ByVal value As String)
                Inner.ParameterName = value
            End Set
        End Property

        Public Overrides Property Size As Integer
            Get
                Return Inner.Size
            End Get
            Set(ByVal value As Integer)
                Inner.Size = value
            End Set
        End Property

        Public Overrides Property SourceColumn As String
            Get
                Return Inner.SourceColumn
            End Get
            Set(ByVal value As String)
                Inner.SourceColumn = value
            End Set
        End Property

        Public Overrides Property SourceColumnNullMapping As Boolean
            Get
                Return Inner.SourceColumnNullMapping
            End Get
            Set(ByVal value As Boolean)
                Inner.SourceColumnNullMapping = value
            End Set
        End Property

        Public Overrides Property Value As Object
            Get
                Return Inner.Value
            End Get
            Set(ByVal value As Object)
                Inner.Value = value
            End Set
        End Property

    End Class

    Public NotInheritable Class SQLiteParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _items As New List(Of SQLiteParameter)

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Both Add overloads, and AddWithValue through this one, always append. A second parameter
        ''' with the same name therefore sits beside the first. System.Data.SQLite instead puts a
        ''' named parameter in the place of one already listed under that name.
        ''' </summary>
        Public Overloads Function Add(ByVal parameter As SQLiteParameter) As SQLiteParameter
            _items.Add(parameter)
            Return parameter
        End Function

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SQLiteParameter
            Return Add(New SQLiteParameter(parameterName, value))
        End Function

        Public Overloads Overrides Function Add(ByVal value As Object) As Integer
            _items.Add(DirectCast(value, SQLiteParameter))
            Return _items.Count - 1
        End Function

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each value As Object In values
                Add(value)
            Next
        End Sub

        Public Overrides Sub Clear()
            _items.Clear()
        End Sub

        Public Overrides Function Contains(ByVal value As Object) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            DirectCast(_items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return DirectCast(_items, ICollection).SyncRoot
            End Get
        End Property

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _items.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return _items(index)
        End Function

        Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Return _items(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(ByVal value As Object) As Integer
            Return _items.IndexOf(TryCast(value, SQLiteParameter))
        End Function

        Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return _items.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            _items.Insert(index, DirectCast(value, SQLiteParameter))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            _items.Remove(DirectCast(value, SQLiteParameter))
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(ByVal parameterName As String)
            _items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            _items(index) = DirectCast(value, SQLiteParameter)
        End Sub

        Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            _items(IndexOf(parameterName)) = DirectCast(value, SQLiteParameter)
        End Sub

    End Class

End Namespace
