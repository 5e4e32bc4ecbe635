' Stand-in for the System.Data.SQLite ADO.NET provider: a transaction. Hands on to the
' Mono.Data.Sqlite transaction; disposing one that was not committed rolls it back.
Imports System.Data
Imports System.Data.Common
Imports M = Mono.Data.Sqlite

Namespace System.Data.SQLite

    Public NotInheritable Class SQLiteTransaction
        Inherits DbTransaction

        Friend ReadOnly Inner As M.SqliteTransaction
        Private ReadOnly _connection As SQLiteConnection

        Friend Sub New(ByVal connection As SQLiteConnection, ByVal inner As M.SqliteTransaction)
            _connection = connection
            Me.Inner = inner
        End Sub

        Public Overrides Sub Commit()
            Try
                Inner.Commit()
            Catch ex As M.SqliteException
                Throw SQLiteException.From(ex)
            End Try
        End Sub

        Public Overrides Sub Rollback()
            Try
                Inner.Rollback()
            Catch ex As M.SqliteException
                Throw SQLiteException.From(ex)
            End Try
        End Sub

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property

        ''' <summary>
        ''' The connection stays set after Commit or Rollback. System.Data.SQLite's transaction
        ''' returns null here once it has committed or rolled back.
        ''' </summary>
        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
        End Property

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
