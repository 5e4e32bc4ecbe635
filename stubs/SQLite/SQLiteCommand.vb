' Stand-in for the System.Data.SQLite ADO.NET provider: the command. Hands on to Mono's own
' Mono.Data.Sqlite command, with this provider's parameters bound at each execution.
Imports System.Data
Imports System.Data.Common
Imports M = Mono.Data.Sqlite

Namespace System.Data.SQLite

    Public NotInheritable Class SQLiteCommand
        Inherits DbCommand

        Private ReadOnly _inner As New M.SqliteCommand()
        Private ReadOnly _parameters As New SQLiteParameterCollection()
        Private _connection As SQLiteConnection
        Private _transaction As SQLiteTransaction

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Besides the empty constructor, only this text-and-connection form exists here.
        ''' System.Data.SQLite also has constructors taking just the text, just the connection, or
        ''' the text, connection and transaction.
        ''' </summary>
        Public Sub New(ByVal commandText As String, ByVal connection As SQLiteConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return _inner.CommandText
            End Get
            Set(ByVal value As String)
                _inner.CommandText = value
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return _inner.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                _inner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return _inner.CommandType
            End Get
            Set(ByVal value As CommandType)
                _inner.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean
            Get
                Return _inner.DesignTimeVisible
            End Get
            Set(ByVal value As Boolean)
                _inner.DesignTimeVisible = value
            End Set
        End Property

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return _inner.UpdatedRowSource
            End Get
            Set(ByVal value As UpdateRowSource)
                _inner.UpdatedRowSource = value
            End Set
        End Property

        Public Shadows Property Connection As SQLiteConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As SQLiteConnection)
                _connection = value
                _inner.Connection = If(value Is Nothing, Nothing, value.Inner)
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As DbConnection)
                Connection = DirectCast(value, SQLiteConnection)
            End Set
        End Property

        ''' <summary>
        ''' No public Transaction property typed as SQLiteTransaction is declared here, unlike
        ''' System.Data.SQLite, so callers set and read the transaction as a DbTransaction through
        ''' DbCommand.Transaction.
        ''' </summary>
        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _transaction
            End Get
            Set(ByVal value As DbTransaction)
                _transaction = DirectCast(value, SQLiteTransaction)
                _inner.Transaction = If(_transaction Is Nothing, Nothing, _transaction.Inner)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As SQLiteParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SQLiteParameter()
        End Function

        Public Overrides Sub Cancel()
            _inner.Cancel()
        End Sub

        Public Overrides Sub Prepare()
            Try
                Bind()
                _inner.Prepare()
            Catch ex As M.SqliteException
                Throw SQLiteException.From(ex)
            End Try
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Try
                Bind()
                Return _inner.ExecuteNonQuery()
            Catch ex As M.SqliteException
                Throw SQLiteException.From(ex)
            End Try
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Try
                Bind()
                Return _inner.ExecuteScalar()
            Catch ex As M.SqliteException
                Throw SQLiteException.From(ex)
            End Try
        End Function

        Public Shadows Function ExecuteReader() As SQLiteDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As SQLiteDataReader
            Try
                Bind()
                Return New SQLiteDataReader(_inner.ExecuteReader(behavior))
            Catch ex As M.SqliteException
                Throw SQLiteException.From(ex)
            End Try
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then _inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ' The parameters as they stand now go to the command that runs.
        Private Sub Bind()
            _inner.Parameters.Clear()
            For Each p As SQLiteParameter In _parameters
                _inner.Parameters.Add(p.Inner)
            Next
        End Sub

    End Class

End Namespace
