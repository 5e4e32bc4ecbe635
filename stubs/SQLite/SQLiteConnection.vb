' Stand-in for the System.Data.SQLite ADO.NET provider: the connection. Hands on to Mono's own
' Mono.Data.Sqlite, which opens the database through the system libsqlite3.
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports M = Mono.Data.Sqlite

Namespace System.Data.SQLite

    ''' <summary>
    ''' Only the parameterless constructor exists here, so ConnectionString must be set before Open;
    ''' System.Data.SQLite also has a constructor that takes the connection string.
    ''' </summary>
    Public NotInheritable Class SQLiteConnection
        Inherits DbConnection

        Friend ReadOnly Inner As New M.SqliteConnection()
        Private _connectionString As String = ""

        Public Shared Sub CreateFile(ByVal databaseFileName As String)
            M.SqliteConnection.CreateFile(NativePath(databaseFileName))
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                ' Nothing is stored as an empty string here, whereas System.Data.SQLite throws
                ' ArgumentNullException.
                _connectionString = If(value, "")
                Inner.ConnectionString = ForNative(_connectionString)
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub

        Public Overrides Sub Open()
            Try
                Inner.Open()
            Catch ex As M.SqliteException
                Throw SQLiteException.From(ex)
            End Try
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Shadows Function CreateCommand() As SQLiteCommand
            Return New SQLiteCommand("", Me)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        Public Shadows Function BeginTransaction() As SQLiteTransaction
            Return DirectCast(BeginDbTransaction(IsolationLevel.Unspecified), SQLiteTransaction)
        End Function

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Try
                If isolationLevel = IsolationLevel.Unspecified Then
                    Return New SQLiteTransaction(Me, Inner.BeginTransaction())
                End If
                Return New SQLiteTransaction(Me, Inner.BeginTransaction(isolationLevel))
            Catch ex As M.SqliteException
                Throw SQLiteException.From(ex)
            End Try
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ' The callers write Windows paths; libsqlite3 opens files itself, past Mono's path mapping,
        ' so on Unix the data source gets forward slashes.
        Private Shared Function NativePath(ByVal fileName As String) As String
            If fileName Is Nothing OrElse Path.DirectorySeparatorChar = "\"c Then Return fileName
            Return fileName.Replace("\"c, "/"c)
        End Function

        ' Hands the connection string on unquoted, key by key, with the data source made native.
        ' UseUTF16Encoding stays behind: Mono's UTF-16 open ignores the open flags (read only);
        ' SQLite hands back the same text either way.
        Private Shared Function ForNative(ByVal connectionString As String) As String
            Dim parsed As New DbConnectionStringBuilder()
            parsed.ConnectionString = connectionString
            Dim parts As New List(Of String)
            For Each key As String In parsed.Keys
                Dim value As String = Convert.ToString(parsed(key))
                ' A database file first opened here therefore keeps SQLite's default UTF-8 text
                ' encoding. System.Data.SQLite, given UseUTF16Encoding=True, opens through
                ' sqlite3_open16, which gives a new database UTF-16 encoding.
                If String.Equals(key, "useutf16encoding", StringComparison.OrdinalIgnoreCase) Then Continue For
                If String.Equals(key, "data source", StringComparison.OrdinalIgnoreCase) Then value = NativePath(value)
                parts.Add(key & "=" & value)
            Next
            Return String.Join(";", parts)
        End Function

    End Class

End Namespace
