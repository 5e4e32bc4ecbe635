' Stand-in for the System.Data.SQLite ADO.NET provider: the error it throws. Made from the
' Mono.Data.Sqlite error, whose SQLite result code becomes ErrorCode.
Imports System.Data.Common
Imports M = Mono.Data.Sqlite

Namespace System.Data.SQLite

    <Serializable>
    Public NotInheritable Class SQLiteException
        Inherits DbException

        Private ReadOnly _errorCode As Integer

        Private Sub New(ByVal errorCode As Integer, ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
            _errorCode = errorCode
        End Sub

        ''' <summary>The SQLite result code (1 error, 5 busy, 19 constraint …).</summary>
        Public Overrides ReadOnly Property ErrorCode As Integer
            Get
                Return _errorCode
            End Get
        End Property

        Friend Shared Function From(ByVal ex As M.SqliteException) As SQLiteException
            Return New SQLiteException(CInt(ex.ErrorCode), ex.Message, ex)
        End Function

    End Class

End Namespace
