' Stand-in for the System.Data.SQLite ADO.NET provider: the data adapter. Filling runs through
' the framework's DbDataAdapter over this provider's command and reader.
Imports System.Data.Common

Namespace System.Data.SQLite

    Public NotInheritable Class SQLiteDataAdapter
        Inherits DbDataAdapter

        Public Sub New(ByVal selectCommand As SQLiteCommand)
            Me.SelectCommand = selectCommand
        End Sub

    End Class

End Namespace
